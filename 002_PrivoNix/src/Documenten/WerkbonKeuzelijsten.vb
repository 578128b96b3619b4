' Groups the lookup lists for workorders and defines the element types in them: employees with an
' hourly rate and kilometre figures, labour items with up to three alternative descriptions, hour
' types with a percentage surcharge, and contracts. Every list, dictionary and string property
' starts out as an empty instance rather than Nothing. Each element type overrides ToString to
' produce its display text.
Namespace Documenten

Public Class WerkbonKeuzelijsten

    ''' <summary>
    ''' Lookup values for workorder document statuses. 
    ''' </summary>
    Public Property Statussen As List(Of Relaties.Keuze) = New List(Of Relaties.Keuze)

    Public Property BtwCodes As List(Of BtwCode) = New List(Of BtwCode)

    Public Property Werknemers As List(Of Werknemer) = New List(Of Werknemer)

    Public Property Arbeid As List(Of Arbeid) = New List(Of Arbeid)

    Public Property Uursoorten As List(Of Uursoort) = New List(Of Uursoort)

    Public Property Contracten As List(Of Contract) = New List(Of Contract)

End Class


''' <summary>
''' Tewerkgestelde persoon. 
''' </summary>
Public Class Werknemer

    Public Property Id As Integer

    Public Property Naam As String = ""

    Public Property Uurprijs As Double

    Public Property ArbeidId As Integer

    Public Property StandaardVervoer As Integer

    Public Property KmBestuurder As Double

    Public Property KmPassagier As Double

    Public Property KmEigenWagen As Double

    Public Property KmBestuurderAlleen As Double


    Public Overrides Function ToString() As String
        Return Naam
    End Function

End Class


Public Class Arbeid

    Public Property Id As Integer

    Public Property Code As String = ""

    Public Property Omschrijving As String = ""

    Public Property Eenheid As String = ""

    Public Property Prijs As Double

    Public Property BtwCode As Integer

    Public Property Omschrijving2 As String = ""

    Public Property Omschrijving3 As String = ""

    Public Property Omschrijving4 As String = ""

    ''' <summary>
    ''' Documenttaal.OfNederlands maps the language number first. Results 2, 3 and 4 pick the
    ''' matching alternative description, and any other result yields none. A missing or
    ''' whitespace-only text falls back to Omschrijving: for example, a language mapped to 3 with an
    ''' empty Omschrijving3 returns Omschrijving.
    ''' </summary>
    Public Function OmschrijvingIn(taal As Integer) As String
        Dim vertaling As String
        Select Case Documenttaal.OfNederlands(taal)
            Case 4
                vertaling = Omschrijving4
            Case 3
                vertaling = Omschrijving3
            Case 2
                vertaling = Omschrijving2
            Case Else
                vertaling = ""
        End Select

        If Not String.IsNullOrWhiteSpace(vertaling) Then
            Return vertaling
        End If
        Return Omschrijving
    End Function

    Public Overrides Function ToString() As String
        ' The separator is added only when Code is not empty, giving "A12 · Plaatsen", or just
        ' "Plaatsen" without a code.
        Return $"{Code}{If(Code = "", "", " · ")}{Omschrijving}"
    End Function

End Class


Public Class Uursoort

    Public Property Id As Integer

    Public Property Naam As String = ""

    Public Property Opslag As Double

    Public Overrides Function ToString() As String
        ' The custom format always shows a sign and at most two decimals, for example Opslag 12.5
        ' gives "Nacht (+12.5 %)" with the current culture's decimal separator. An Opslag of zero
        ' adds no suffix.
        Return Naam & If(Opslag <> 0, $" ({Opslag:+0.##;-0.##} %)", "")
    End Function

End Class


Public Class Contract

    Public Property Id As Integer

    Public Property Naam As String = ""

    Public Property Werknemers As Dictionary(Of Integer, (Double, Double)) = New Dictionary(Of Integer, (Double, Double))

    Public Property Opslagen As Dictionary(Of Integer, Double) = New Dictionary(Of Integer, Double)


    Public Overrides Function ToString() As String
        Return Naam
    End Function

End Class

End Namespace
