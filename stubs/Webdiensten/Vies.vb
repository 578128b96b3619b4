' Stand-in for VIES, the EU's VAT number check (REST: /ms/{CC}/vat/{nr}), not that service. It checks the number's
' form by the rules of its country (Belgium: mod 97), and answers name and address from Data/bedrijven.csv.
Public Class Vies
    Implements IDienst

    Public ReadOnly Property Prefix As String = "/vies/" Implements IDienst.Prefix

    ''' <summary>The form of a number per member state (without the country code).</summary>
    Private Shared ReadOnly Vormen As New Dictionary(Of String, String) From {
        {"BE", "^[01]\d{9}$"}, {"NL", "^\d{9}B\d{2}$"}, {"FR", "^[0-9A-Z]{2}\d{9}$"}, {"DE", "^\d{9}$"},
        {"LU", "^\d{8}$"}, {"EL", "^\d{9}$"}, {"ES", "^[0-9A-Z]\d{7}[0-9A-Z]$"}, {"IT", "^\d{11}$"},
        {"AT", "^U\d{8}$"}, {"DK", "^\d{8}$"}, {"PL", "^\d{10}$"}, {"PT", "^\d{9}$"}, {"IE", "^\d{7}[A-W][A-I]?$"}}

    ''' <summary>Valid by its country's rule: the form, and for Belgium 97 minus the first eight digits mod 97.</summary>
    Public Shared Function Geldig(land As String, nummer As String) As Boolean
        If Not Vormen.ContainsKey(land) OrElse Not Regex.IsMatch(nummer, Vormen(land)) Then Return False
        If land = "BE" Then Return 97 - CLng(nummer.Substring(0, 8)) Mod 97 = CInt(nummer.Substring(8))
        Return True
    End Function

    Public Async Function BehandelAsync(ctx As HttpListenerContext, pad As String) As Task Implements IDienst.BehandelAsync
        Dim m = Regex.Match(pad, "(?:^|/)ms/([A-Za-z]{2})/vat/([^/]+)$")
        If Not m.Success Then
            Await Http.TekstAsync(ctx, 404, "Not found")
            Return
        End If
        Dim land = m.Groups(1).Value.ToUpperInvariant()
        Dim nummer = Regex.Replace(Uri.UnescapeDataString(m.Groups(2).Value).ToUpperInvariant(), "[\s.\-]", "")
        Dim antwoord As New JsonObject From {{"countryCode", land}, {"vatNumber", nummer}, {"requestDate", Date.UtcNow.ToString("yyyy-MM-ddTHH:mm:ss.fffZ")}}
        ' GR is not a VIES code (Greece is EL), and unknown states can't be served.
        If Not Vormen.ContainsKey(land) Then
            antwoord("isValid") = False
            antwoord("userError") = "INVALID_INPUT"
            Await Http.JsonAsync(ctx, 200, antwoord)
            Return
        End If
        Dim bedrijf = If(Geldig(land, nummer), Register.Zoek(land, nummer), Nothing)
        antwoord("isValid") = bedrijf IsNot Nothing
        antwoord("userError") = If(bedrijf IsNot Nothing, "VALID", "INVALID")
        antwoord("name") = If(bedrijf Is Nothing, "---", $"{bedrijf("naam")} {bedrijf("rechtsvorm")}".Trim())
        antwoord("address") = If(bedrijf Is Nothing, "---", $"{bedrijf("straat")} {bedrijf("huisnummer")}" & vbLf & $"{bedrijf("postcode")} {bedrijf("gemeente")}")
        Await Http.JsonAsync(ctx, 200, antwoord)
    End Function
End Class

''' <summary>The stand-ins' small company register (Data/bedrijven.csv), shared by VIES and the KBO portal.</summary>
Public Module Register
    Public ReadOnly Property Bedrijven As List(Of Dictionary(Of String, String)) = LeesCsv("bedrijven.csv")

    Public Function Zoek(land As String, nummer As String) As Dictionary(Of String, String)
        Return Bedrijven.FirstOrDefault(Function(b) b("land") = land AndAlso b("nummer") = nummer)
    End Function

    ''' <summary>A ';'-separated data file of Data/ as rows of column → value.</summary>
    Public Function LeesCsv(naam As String) As List(Of Dictionary(Of String, String))
        Dim regels = File.ReadAllLines(Path.Combine(AppContext.BaseDirectory, "Data", naam)).Where(Function(r) r.Trim() <> "").ToList()
        Dim koppen = regels(0).Split(";"c)
        Return regels.Skip(1).Select(Function(r)
                                         Dim velden = r.Split(";"c)
                                         Return Enumerable.Range(0, koppen.Length).ToDictionary(Function(i) koppen(i), Function(i) If(i < velden.Length, velden(i).Trim(), ""))
                                     End Function).ToList()
    End Function
End Module
