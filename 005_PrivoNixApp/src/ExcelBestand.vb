Imports ClosedXML.Excel

''' <summary>
''' Een Excel-bestand (.xlsx) om te schrijven: bladen met rijen (de eerste rij is de kop, vet) en de
''' breedte van de kolommen (in tekens).
''' </summary>
Public Class ExcelBestand

    ''' <summary>Eén blad: de rijen met hun waarden (tekst, getal, datum, ja/nee of Nothing) en de kolombreedtes.</summary>
    Public Class Blad
        Public Property Naam As String
        Public ReadOnly Property Rijen As New List(Of Object())
        Public ReadOnly Property Breedtes As New List(Of Double)
    End Class

    Private ReadOnly _bladen As New List(Of Blad)

    Public Function NieuwBlad(naam As String) As Blad
        Dim b As New Blad With {.Naam = naam}
        _bladen.Add(b)
        Return b
    End Function

    Public Sub Bewaar(pad As String)
        Using boek As New XLWorkbook()
            For Each b In _bladen
                Dim blad = boek.Worksheets.Add(BladNaam(b.Naam, boek))
                For r = 0 To b.Rijen.Count - 1
                    Dim rij = b.Rijen(r)
                    If rij Is Nothing Then Continue For
                    For k = 0 To rij.Length - 1
                        blad.Cell(r + 1, k + 1).Value = XLCellValue.FromObject(rij(k))
                    Next
                Next
                If b.Rijen.Count > 0 Then blad.Row(1).Style.Font.Bold = True
                For k = 0 To b.Breedtes.Count - 1
                    blad.Column(k + 1).Width = b.Breedtes(k)
                Next
            Next
            ' Through a stream: the export writes under a temporary name (".bezig") that SaveAs(path) refuses.
            Using bestand = IO.File.Create(pad)
                boek.SaveAs(bestand)
            End Using
        End Using
    End Sub

    ' Excel allows at most 31 characters, none of : \ / ? * [ ], and no name twice in a workbook.
    Private Shared Function BladNaam(naam As String, boek As XLWorkbook) As String
        Dim schoon = New String(If(naam, "").Where(Function(c) ":\/?*[]".IndexOf(c) < 0).ToArray()).Trim()
        If schoon = "" Then schoon = "Blad"
        If schoon.Length > 31 Then schoon = schoon.Substring(0, 31)
        Dim uniek = schoon, i = 1
        While boek.Worksheets.Contains(uniek)
            i += 1
            uniek = schoon.Substring(0, Math.Min(schoon.Length, 31 - i.ToString().Length - 1)) & "-" & i
        End While
        Return uniek
    End Function

End Class
