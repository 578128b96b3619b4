' Stand-in for the KBO Open Data portal (sign-in form with session cookie, the files page, the zip downloads), not
' that portal. Users: Data/kbo-gebruikers.csv. Each zip holds the open-data CSV files (meta, code, enterprise,
' establishment, branch, denomination, address, contact, activity) built from the Belgian companies of
' Data/bedrijven.csv: the full extract of this month, and an update with the companies started since last month.
Public Class KboPortaal
    Implements IDienst

    Public ReadOnly Property Prefix As String = "/kbo/" Implements IDienst.Prefix

    Private Shared ReadOnly Gebruikers As List(Of Dictionary(Of String, String)) = Register.LeesCsv("kbo-gebruikers.csv")
    ''' <summary>
    ''' Sessions are kept only in this process's memory and are never expired or removed, so a
    ''' JSESSIONID stays valid until the program stops, whereas a real servlet session times out
    ''' when idle.
    ''' </summary>
    Private Shared ReadOnly Sessies As New Concurrent.ConcurrentDictionary(Of String, String)

    Public Async Function BehandelAsync(ctx As HttpListenerContext, pad As String) As Task Implements IDienst.BehandelAsync
        Dim basis = "/kbo/kbo-open-data/"
        pad = If(pad.StartsWith("kbo-open-data/"), pad.Substring("kbo-open-data/".Length), pad)
        Dim sessie = ctx.Request.Cookies("JSESSIONID")?.Value
        Dim aangemeld = sessie IsNot Nothing AndAlso Sessies.ContainsKey(sessie)
        If pad = "login" Then
            Await Http.TekstAsync(ctx, 200, "<html><body><form method=""post"" action=""static/j_spring_security_check"">" &
                If(Http.Query(ctx)("error") IsNot Nothing, "<p>Ongeldige gebruikersnaam of wachtwoord.</p>", "") &
                "<input name=""j_username""><input type=""password"" name=""j_password""><button>Aanmelden</button></form></body></html>", "text/html; charset=utf-8")
        ElseIf pad = "static/j_spring_security_check" AndAlso ctx.Request.HttpMethod = "POST" Then
            Dim f = Await Http.LeesFormulierAsync(ctx)
            If Gebruikers.Any(Function(g) g("login") = f("j_username") AndAlso g("wachtwoord") = f("j_password")) Then
                Dim nieuw = Guid.NewGuid().ToString("N")
                Sessies(nieuw) = f("j_username")
                ctx.Response.Headers.Add("Set-Cookie", $"JSESSIONID={nieuw}; Path=/kbo/")
                ctx.Response.Redirect(basis & "affiliation/")
            Else
                ctx.Response.Redirect(basis & "login?error=true")
            End If
            ctx.Response.Close()
        ElseIf Not aangemeld Then
            ctx.Response.Redirect(basis & "login")
            ctx.Response.Close()
        ElseIf pad = "affiliation/" Then
            Await Http.TekstAsync(ctx, 200, "<html><body><a href=""xml/?files"">Bestanden</a></body></html>", "text/html; charset=utf-8")
        ElseIf pad = "affiliation/xml/" Then
            Dim links = Bestanden().Select(Function(b) $"<li><a href=""files/{b.Naam}"">{b.Naam}</a></li>")
            Await Http.TekstAsync(ctx, 200, "<html><body><ul>" & String.Join("", links) & "</ul></body></html>", "text/html; charset=utf-8")
        ElseIf pad.StartsWith("affiliation/xml/files/") Then
            Dim b = Bestanden().FirstOrDefault(Function(x) x.Naam = Path.GetFileName(pad))
            If b.Naam Is Nothing Then
                Await Http.TekstAsync(ctx, 404, "Not found")
            Else
                Await Http.SchrijfAsync(ctx, 200, Zip(b.Nummer, b.Volledig, b.Datum), "application/zip")
            End If
        Else
            Await Http.TekstAsync(ctx, 404, "Not found")
        End If
    End Function

    ''' <summary>The full extract of the first of this month and the update since the month before.</summary>
    Private Shared Function Bestanden() As List(Of (Naam As String, Nummer As Integer, Volledig As Boolean, Datum As Date))
        Dim maand = New Date(Date.Today.Year, Date.Today.Month, 1)
        Dim nummer = 100 + (maand.Year - 2020) * 12 + maand.Month
        Return New List(Of (Naam As String, Nummer As Integer, Volledig As Boolean, Datum As Date)) From {
            ($"KboOpenData_{nummer:0000}_{maand:yyyy_MM_dd}_Full.zip", nummer, True, maand),
            ($"KboOpenData_{nummer:0000}_{maand:yyyy_MM_dd}_Update.zip", nummer, False, maand)}
    End Function

    Private Shared Function Csv(koppen As String, rijen As IEnumerable(Of String())) As String
        Return koppen & vbCrLf & String.Concat(rijen.Select(Function(r) String.Join(",", r.Select(Function(v) """" & v.Replace("""", """""") & """")) & vbCrLf))
    End Function

    Private Shared Function Nummer(n As String) As String
        Return $"{n.Substring(0, 4)}.{n.Substring(4, 3)}.{n.Substring(7)}"
    End Function

    Private Shared Function Zip(extract As Integer, volledig As Boolean, datum As Date) As Byte()
        Dim d = Function(s As String) Date.ParseExact(s, "yyyy-MM-dd", CultureInfo.InvariantCulture).ToString("dd-MM-yyyy")
        ' The update picks companies only by start date from the month before the snapshot onward,
        ' so changed or stopped companies never appear in it and it uses the same file names as
        ' the full extract; the portal's real update extracts carry every change since the
        ' previous extract.
        Dim bedrijven = Register.Bedrijven.Where(Function(b) b("land") = "BE" AndAlso
            (volledig OrElse Date.ParseExact(b("begindatum"), "yyyy-MM-dd", CultureInfo.InvariantCulture) >= datum.AddMonths(-1))).ToList()
        Dim vormen As New Dictionary(Of String, String) From {{"NV", "014"}, {"BV", "610"}, {"SRL", "610"}, {"VZW", "017"}, {"CV", "706"}}
        Dim bestanden As New Dictionary(Of String, String) From {
            {"meta.csv", Csv("""Variable"",""Value""", New List(Of String()) From {
                New String() {"SnapshotDate", datum.ToString("dd-MM-yyyy")}, New String() {"ExtractTimestamp", Date.Now.ToString("dd-MM-yyyy HH:mm:ss")},
                New String() {"ExtractType", If(volledig, "full", "update")}, New String() {"ExtractNumber", extract.ToString()}, New String() {"Version", "1.0.0"}})},
            {"code.csv", Csv("""Category"",""Code"",""Language"",""Description""",
                vormen.Values.Distinct().SelectMany(Function(c) {({"JuridicalForm", c, "NL", vormen.First(Function(v) v.Value = c).Key})}).
                Concat(bedrijven.Select(Function(b) New String() {"Nace2025", b("nace"), "NL", "Activiteit " & b("nace")})).Distinct(New RijVergelijker()))},
            {"enterprise.csv", Csv("""EnterpriseNumber"",""Status"",""JuridicalSituation"",""TypeOfEnterprise"",""JuridicalForm"",""JuridicalFormCAC"",""StartDate""",
                bedrijven.Select(Function(b) New String() {Nummer(b("nummer")), "AC", "000", "2", If(vormen.GetValueOrDefault(b("rechtsvorm")), ""), "", d(b("begindatum"))}))},
            {"establishment.csv", Csv("""EstablishmentNumber"",""StartDate"",""EnterpriseNumber""",
                bedrijven.Select(Function(b, i) New String() {$"2.{(100000000 + i):000.000.000}", d(b("begindatum")), Nummer(b("nummer"))}))},
            {"branch.csv", Csv("""Id"",""StartDate"",""EnterpriseNumber""", New List(Of String()))},
            {"denomination.csv", Csv("""EntityNumber"",""Language"",""TypeOfDenomination"",""Denomination""",
                bedrijven.Select(Function(b) New String() {Nummer(b("nummer")), If(b("postcode").StartsWith("5") OrElse b("postcode").StartsWith("4"), "1", "2"), "001", b("naam")}))},
            {"address.csv", Csv("""EntityNumber"",""TypeOfAddress"",""CountryNL"",""CountryFR"",""Zipcode"",""MunicipalityNL"",""MunicipalityFR"",""StreetNL"",""StreetFR"",""HouseNumber"",""Box"",""ExtraAddressInfo"",""DateStrikingOff""",
                bedrijven.Select(Function(b) New String() {Nummer(b("nummer")), "REGO", "", "", b("postcode"), b("gemeente"), b("gemeente"), b("straat"), b("straat"), b("huisnummer"), "", "", ""}))},
            {"contact.csv", Csv("""EntityNumber"",""EntityContact"",""ContactType"",""Value""",
                bedrijven.SelectMany(Function(b) {("TEL", b("telefoon")), ("EMAIL", b("email")), ("WEB", b("website"))}.Where(Function(c) c.Item2 <> "").
                    Select(Function(c) New String() {Nummer(b("nummer")), "ENT", c.Item1, c.Item2})))},
            {"activity.csv", Csv("""EntityNumber"",""ActivityGroup"",""NaceVersion"",""NaceCode"",""Classification""",
                bedrijven.Select(Function(b) New String() {Nummer(b("nummer")), "001", "2025", b("nace"), "MAIN"}))}}
        Return Http.Zip(bestanden)
    End Function

    Private Class RijVergelijker
        Implements IEqualityComparer(Of String())
        Public Overloads Function Equals(a As String(), b As String()) As Boolean Implements IEqualityComparer(Of String()).Equals
            Return a.SequenceEqual(b)
        End Function
        Public Overloads Function GetHashCode(a As String()) As Integer Implements IEqualityComparer(Of String()).GetHashCode
            Return String.Join("|", a).GetHashCode()
        End Function
    End Class
End Class
