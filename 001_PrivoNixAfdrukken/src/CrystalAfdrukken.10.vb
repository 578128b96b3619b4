Imports System.IO
Imports System.Text.Json

Partial Public Class CrystalAfdrukken
    Implements IAfdrukken

    ''' <summary>De uitvoerder voert de opdracht uit; de afdrukmodule maakt de opdracht klaar</summary>
    Private Async Function VoerUitAsync(o As CrystalOpdracht) As Task(Of CrystalResultaat)
        Dim resultaat As CrystalResultaat

        ' Opdracht klaarmaken
        Directory.CreateDirectory(Path.GetDirectoryName(o.Pdf))
        Dim bestand = Path.Combine(Path.GetTempPath, "PrivoNix", $"opdracht-{Guid.NewGuid:N}.json")
        ' This is written before Try, so a failed write leaves nothing for Finally to delete.
        File.WriteAllText(bestand, JsonSerializer.Serialize(o))

        Try
            ' Uitvoerder aanroepen
            Dim start = New ProcessStartInfo(_hulpprogramma) With {.RedirectStandardOutput = True, .RedirectStandardError = True, .UseShellExecute = False, .CreateNoWindow = True}
            start.ArgumentList.Add(bestand)
            Using proces = Process.Start(start)
                ' Output is read to the end before waiting for exit, because waiting first could
                ' leave the helper blocked on a full pipe.
                Dim uitvoer = Await proces.StandardOutput.ReadToEndAsync()
                Dim fout = Await proces.StandardError.ReadToEndAsync()
                Await proces.WaitForExitAsync()

                ' Blank output becomes a result with Fout set, including any error-stream text.
                If String.IsNullOrWhiteSpace(uitvoer) Then
                    resultaat = New CrystalResultaat With {.Fout = $"Het afdrukprogramma gaf geen antwoord. {fout}"}
                Else
                    resultaat = JsonSerializer.Deserialize(Of CrystalResultaat)(uitvoer)
                End If
            End Using

            ' Opruimen
        Finally
            If File.Exists(bestand) Then File.Delete(bestand)
        End Try

        Return resultaat
    End Function

End Class

''' <summary>
''' Serialized to JSON as the helper's input file. Property names are the keys it reads, so renaming
''' one breaks that contract.
''' </summary>
Public Class CrystalOpdracht
    Public Property Rpt As String = ""
    Public Property Pdf As String = ""
    Public Property Server As String = ""
    Public Property Database As String = ""
    Public Property SysteemDatabase As String = ""
    Public Property Gebruiker As String = ""
    Public Property Wachtwoord As String = ""
    Public Property Systeemtabellen As New List(Of String)
    Public Property Selectie As String = ""
    Public Property Sortering As String = ""
    Public Property Formules As New Dictionary(Of String, String)
    Public Property Subformules As New Dictionary(Of String, Dictionary(Of String, String))
    Public Property Parameters As New Dictionary(Of String, String)
    Public Property QrTekst As String = ""
    Public Property QrBestand As String = ""
    Public Property LogoRpt As String = ""
End Class

''' <summary>
''' Parsed from the helper's standard output, so property names must match the JSON keys it writes.
''' </summary>
Public Class CrystalResultaat
    Public Property Pdf As String = ""
    Public Property Paginas As Integer
    Public Property Fout As String = ""
    Public Property Logboek As New List(Of String)
End Class
