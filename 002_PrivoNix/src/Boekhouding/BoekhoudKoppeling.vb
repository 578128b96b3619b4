Namespace Boekhouding
''' <summary>
''' Een rij uit de tabel Boekhouding: welke connector, welk bedrijf, welke inloggegevens.
''' </summary>
Public Class BoekhoudKoppeling
    Public Property Bedrijf As Integer
    Public Property BedrijfNaam As String = ""

    ''' <summary>Welk boekhoudpakket er onder de motorkap gebruikt wordt.</summary>
    Public Property Pakket As Boekhoudpakket
    Public Property Proef As Boolean = True
    ''' <summary>
    ''' Keys match regardless of case, so "Pad" and "pad" are the same setting.
    ''' </summary>
    Public Property Waarden As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Public Property GeheimIngevuld As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

    Public Function Waarde(sleutel As String, Optional standaard As String = "") As String
        Dim v As String = Nothing
        ' A missing key and a stored Nothing both give the default; an empty string is returned as
        ' it is.
        If Not Waarden.TryGetValue(sleutel, v) OrElse v Is Nothing Then Return standaard
        Return v
    End Function

    Public Overrides Function ToString() As String
        If BedrijfNaam <> "" Then Return BedrijfNaam
        Return VtF($"Bedrijf {Bedrijf}")
    End Function
End Class

End Namespace  ' PrivoNix.Boekhouding
