' Stand-in for the TaltenixMobile cloud (the SOAP service's GetTable of time and job registrations, ErpExport.ashx's
' planning, clockings and appointment actions), not that service. Sign-in: company, companykey, login and password of
' Data/klanten.csv. Employees, labels and boards per company: Data/mobiel.csv. What the phones post (app/registratie,
' app/tikking) and the appointments are kept in taltenixmobile.json; GetTable hands each registration over once.
Public Class TaltenixMobile
    Implements IDienst

    Public ReadOnly Property Prefix As String = "/taltenixmobile/" Implements IDienst.Prefix

    Private Shared ReadOnly Opslag As New Opslag("taltenixmobile")
    Private Shared ReadOnly Gegevens As List(Of Dictionary(Of String, String)) = Register.LeesCsv("mobiel.csv")
    Private Const Tijd As String = "yyyy-MM-ddTHH:mm:ss"

    Public Async Function BehandelAsync(ctx As HttpListenerContext, pad As String) As Task Implements IDienst.BehandelAsync
        If pad.EndsWith(".asmx", StringComparison.OrdinalIgnoreCase) Then
            Await SoapAsync(ctx)
            Return
        End If
        Dim f = Await Http.LeesFormulierAsync(ctx)
        Dim klant = Klanten.Bedrijf(f)
        Dim status = 200
        Dim antwoord As JsonObject
        If klant Is Nothing Then
            status = 401
            antwoord = New JsonObject From {{"ok", False}, {"error", "Aanmelding geweigerd (bedrijf, sleutel, login of wachtwoord)."}}
        Else
            SyncLock Opslag
                Try
                    Dim rijen = If(pad.StartsWith("app/"), App(pad.Substring(4), f, klant("bedrijf")),
                                If(f("query") IsNot Nothing, Query(f, klant("bedrijf")), Actie(f, klant("bedrijf"))))
                    Opslag.Bewaar()
                    antwoord = New JsonObject From {{"ok", True}, {"rows", rijen}}
                Catch ex As ArgumentException
                    status = 400
                    antwoord = New JsonObject From {{"ok", False}, {"error", ex.Message}}
                End Try
            End SyncLock
        End If
        Await Http.JsonAsync(ctx, status, antwoord)
    End Function

    Private Shared Function Van(soort As String, bedrijf As String) As IEnumerable(Of Dictionary(Of String, String))
        Return Gegevens.Where(Function(g) g("soort") = soort AndAlso g("bedrijf") = bedrijf)
    End Function

    Private Shared Function Medewerker(bedrijf As String, cloudId As String) As Dictionary(Of String, String)
        Dim m = Van("medewerker", bedrijf).FirstOrDefault(Function(g) g("id") = If(cloudId, "").Trim())
        If m Is Nothing Then Throw New ArgumentException($"Ongeldige medewerker: {cloudId}.")
        Return m
    End Function

    Private Shared Function Moment(s As String, naam As String) As Date
        Dim d As Date
        If Not Date.TryParseExact(If(s, ""), {"yyyy-MM-ddTHH:mm", Tijd, "yyyy-MM-dd"}, CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then Throw New ArgumentException($"Ongeldige datum voor {naam}: {s}.")
        Return d
    End Function

    Private Shared Function Erp(m As Dictionary(Of String, String)) As JsonNode
        Return If(m("erpid") = "", Nothing, JsonValue.Create(CInt(m("erpid"))))
    End Function

    ''' <summary>ErpExport.ashx queries: planning, planningborden, planninglabels, planningmedewerkers, tikkingen.</summary>
    Private Shared Function Query(f As Specialized.NameValueCollection, bedrijf As String) As JsonArray
        Dim rijen As New JsonArray()
        Dim vanaf = Moment(f("van"), "van"), tot = Moment(f("tot"), "tot").AddDays(1)
        Select Case f("query")
            Case "planning"
                For Each a In Opslag.Lijst("afspraken").Where(Function(x) CStr(x("bedrijf")) = bedrijf AndAlso Moment(CStr(x("van")), "van") < tot AndAlso Moment(CStr(x("tot")), "tot") >= vanaf)
                    Dim m = Medewerker(bedrijf, CStr(a("medewerker")))
                    Dim label = Van("label", bedrijf).FirstOrDefault(Function(l) l("id") = a("label").ToString())
                    rijen.Add(New JsonObject From {
                        {"Id", CInt(a("id"))}, {"CloudMedewerker", CInt(m("id"))}, {"Werknemer", m("naam")}, {"MedewerkerId", Erp(m)}, {"Firma", 0},
                        {"Van", CStr(a("van"))}, {"Tot", CStr(a("tot"))}, {"HeleDag", CBool(a("heledag"))}, {"Onderwerp", CStr(a("onderwerp"))},
                        {"Omschrijving", CStr(a("omschrijving"))}, {"Locatie", CStr(a("locatie"))}, {"Label", If(label?("naam"), "")},
                        {"Kleur", If(label?("kleur"), "")}, {"LabelId", CInt(a("label"))}, {"CloudProject", 0}, {"CloudWerkbon", 0},
                        {"Verlof", label?("naam") = "Verlof"}, {"Herhaling", False}})
                Next
            Case "planningborden"
                For Each b In Van("bord", bedrijf)
                    Dim leden = b("leden").Split(","c)
                    For i = 0 To leden.Length - 1
                        Dim m = Medewerker(bedrijf, leden(i))
                        rijen.Add(New JsonObject From {{"Bord", CInt(b("id"))}, {"Code", "BORD" & b("id")}, {"Naam", b("naam")}, {"CloudMedewerker", CInt(m("id"))},
                            {"MedewerkerId", Erp(m)}, {"Firma", 0}, {"Volgorde", i + 1}, {"Kleur", b("kleur")}, {"AllesBehalve", False}})
                    Next
                Next
            Case "planninglabels"
                For Each l In Van("label", bedrijf)
                    rijen.Add(New JsonObject From {{"Id", CInt(l("id"))}, {"Naam", l("naam")}, {"Kleur", l("kleur")}})
                Next
            Case "planningmedewerkers"
                For Each m In Van("medewerker", bedrijf)
                    rijen.Add(New JsonObject From {{"CloudMedewerker", CInt(m("id"))}, {"MedewerkerId", Erp(m)}, {"Werknemer", m("naam")}, {"Firma", If(m("erpid") = "", 1, 0)}})
                Next
            Case "tikkingen"
                For Each t In Opslag.Lijst("tikkingen").Where(Function(x) CStr(x("bedrijf")) = bedrijf AndAlso Moment(CStr(x("Moment")), "moment") >= vanaf AndAlso Moment(CStr(x("Moment")), "moment") < tot)
                    Dim m = Medewerker(bedrijf, CStr(t("medewerker")))
                    Dim rij = t.DeepClone().AsObject()
                    For Each weg In {"bedrijf", "medewerker"}
                        rij.Remove(weg)
                    Next
                    rij("Werknemer") = m("naam")
                    rij("MedewerkerId") = If(Erp(m), JsonValue.Create(0))
                    rijen.Add(rij)
                Next
            Case Else
                Throw New ArgumentException("Onbekende query: " & f("query") & ".")
        End Select
        Return rijen
    End Function

    ''' <summary>ErpExport.ashx actions: afspraak (new when id is 0, else changed) and afspraakweg.</summary>
    Private Shared Function Actie(f As Specialized.NameValueCollection, bedrijf As String) As JsonArray
        Dim lijst = Opslag.Lijst("afspraken")
        Dim id As Integer
        Integer.TryParse(f("id"), id)
        Dim bestaand = lijst.FirstOrDefault(Function(x) CStr(x("bedrijf")) = bedrijf AndAlso CInt(x("id")) = id)
        Select Case f("actie")
            Case "afspraak"
                Medewerker(bedrijf, f("medewerker"))
                If If(f("onderwerp"), "").Trim() = "" Then Throw New ArgumentException("Ongeldige afspraak: geen onderwerp.")
                Dim heledag = f("heledag") = "1"
                Dim begin = Moment(f("van"), "van"), einde = Moment(f("tot"), "tot")
                If If(heledag, einde.Date < begin.Date, einde <= begin) Then Throw New ArgumentException("Ongeldige afspraak: het einde ligt voor het begin.")
                If id <> 0 AndAlso bestaand Is Nothing Then Throw New ArgumentException($"Onbekende afspraak: {id}.")
                If bestaand Is Nothing Then
                    id = lijst.Select(Function(x) CInt(x("id"))).DefaultIfEmpty(1000).Max() + 1
                    bestaand = New JsonObject From {{"bedrijf", bedrijf}, {"id", id}}
                    lijst.Add(bestaand)
                End If
                bestaand("medewerker") = f("medewerker").Trim()
                bestaand("van") = If(heledag, begin.Date, begin).ToString(Tijd)
                bestaand("tot") = If(heledag, einde.Date.AddDays(1), einde).ToString(Tijd)
                bestaand("heledag") = heledag
                bestaand("onderwerp") = f("onderwerp").Trim()
                bestaand("omschrijving") = If(f("omschrijving"), "")
                bestaand("locatie") = If(f("locatie"), "")
                bestaand("label") = If(Integer.TryParse(f("label"), Nothing), CInt(f("label")), 0)
                Return New JsonArray(New JsonObject From {{"Id", id}})
            Case "afspraakweg"
                If bestaand Is Nothing Then Throw New ArgumentException($"Onbekende afspraak: {id}.")
                lijst.Remove(bestaand)
                Return New JsonArray()
            Case Else
                Throw New ArgumentException("Onbekende actie: " & f("actie") & ".")
        End Select
    End Function

    ''' <summary>What the phone app posts: a registration (soort TC or JR) or a clocking.</summary>
    Private Shared Function App(wat As String, f As Specialized.NameValueCollection, bedrijf As String) As JsonArray
        Dim m = Medewerker(bedrijf, f("medewerker"))
        Dim begin = Moment(f("van"), "van")
        Dim einde As Date? = If(If(f("tot"), "") = "", Nothing, CType(Moment(f("tot"), "tot"), Date?))
        Select Case wat
            Case "registratie"
                If f("soort") <> "TC" AndAlso f("soort") <> "JR" Then Throw New ArgumentException("Ongeldige soort (TC of JR).")
                Dim lijst = Opslag.Lijst("registraties")
                Dim id = lijst.Select(Function(x) CInt(x("id"))).DefaultIfEmpty(5000).Max() + 1
                lijst.Add(New JsonObject From {{"bedrijf", bedrijf}, {"soort", f("soort")}, {"id", id}, {"medewerker", m("id")},
                    {"van", begin.ToString(Tijd)}, {"tot", einde?.ToString(Tijd)}, {"project", If(f("project"), "")}, {"omschrijving", If(f("omschrijving"), "")},
                    {"opmerking", If(f("opmerking"), "")}, {"pauze", f("pauze") = "1"}, {"gesynchroniseerd", False}})
                Return New JsonArray(New JsonObject From {{"Id", id}})
            Case "tikking"
                Opslag.Lijst("tikkingen").Add(New JsonObject From {{"bedrijf", bedrijf}, {"medewerker", m("id")}, {"Badge", "B" & m("id")},
                    {"Moment", begin.ToString(Tijd)}, {"Tot", einde?.ToString(Tijd)}, {"ProjectId", If(f("project"), "")},
                    {"Werfmelding", f("werfmelding") = "1"}, {"Thuis", f("thuis") = "1"}, {"OpFirma", f("opfirma") = "1"}, {"IsPauze", f("pauze") = "1"},
                    {"Adres", If(f("adres"), "")}, {"Omschrijving", If(f("omschrijving"), "")}})
                Return New JsonArray()
            Case Else
                Throw New ArgumentException("Onbekende app-actie: " & wat & ".")
        End Select
    End Function

    ''' <summary>SOAP GetTable: the registrations not handed over yet, as a DataSet; they count as synchronised after.</summary>
    Private Async Function SoapAsync(ctx As HttpListenerContext) As Task
        Dim soap As XNamespace = "http://schemas.xmlsoap.org/soap/envelope/", tns As XNamespace = "http://tempuri.org/"
        Dim vraag = Peppol.LeesXml(Await Http.LeesTekstAsync(ctx), "")
        Dim lees = Function(naam As String) If(vraag?.Descendants().FirstOrDefault(Function(e) e.Name.LocalName = naam)?.Value, "")
        Dim velden As New Specialized.NameValueCollection From {{"company", lees("company")}, {"companykey", lees("companykey")}, {"login", lees("login")}, {"password", lees("password")}}
        Dim klant = Klanten.Bedrijf(velden)
        Dim tabel = lees("table")
        Dim fout = If(vraag Is Nothing OrElse vraag.Descendants().All(Function(e) e.Name.LocalName <> "GetTable"), "Server did not recognize the request.",
                   If(klant Is Nothing, "Login failed for this company.", If(tabel <> "BO_TimeClocks" AndAlso tabel <> "BO_JobRegistrations", $"Unknown table {tabel}.", "")))
        Dim body As XElement
        If fout <> "" Then
            body = New XElement(soap + "Fault", New XElement("faultcode", "soap:Server"), New XElement("faultstring", fout))
        Else
            Dim soort = If(tabel = "BO_TimeClocks", "TC", "JR"), voor = If(soort = "TC", "TimeClock", "JobRegistration")
            Dim dataset As New XElement("NewDataSet")
            SyncLock Opslag
                For Each r In Opslag.Lijst("registraties").Where(Function(x) CStr(x("bedrijf")) = klant("bedrijf") AndAlso CStr(x("soort")) = soort AndAlso Not CBool(x("gesynchroniseerd")))
                    Dim m = Medewerker(klant("bedrijf"), CStr(r("medewerker")))
                    Dim begin = Moment(CStr(r("van")), "van")
                    Dim einde = If(r("tot") Is Nothing, begin, Moment(CStr(r("tot")), "tot"))
                    dataset.Add(New XElement("Table",
                        New XElement(voor & "ID", CInt(r("id"))), New XElement(voor & "Date", begin.ToString("yyyy-MM-dd")),
                        New XElement(voor & "Start", begin.ToString(Tijd)), New XElement(voor & "End", einde.ToString(Tijd)),
                        New XElement(voor & "Hours", Math.Round((einde - begin).TotalHours, 2).ToString(CultureInfo.InvariantCulture)),
                        New XElement(voor & "EmployeeName", m("naam")), New XElement(voor & "ErpEmployeeID", If(m("erpid") = "", "0", m("erpid"))),
                        New XElement(voor & "ErpProjectID", CStr(r("project"))), New XElement(voor & "Description", CStr(r("omschrijving"))),
                        New XElement(voor & "Remark", CStr(r("opmerking"))), New XElement(voor & "IsPause", If(CBool(r("pauze")), "true", "false"))))
                    r("gesynchroniseerd") = True
                Next
                Opslag.Bewaar()
            End SyncLock
            Dim diffgr As XNamespace = "urn:schemas-microsoft-com:xml-diffgram-v1"
            ' The xs:schema element is written empty here, with only its id, whereas a DataSet
            ' that .NET serializes carries its full table schema inline before the diffgram.
            body = New XElement(tns + "GetTableResponse", New XElement(tns + "GetTableResult",
                New XElement(XNamespace.Get("http://www.w3.org/2001/XMLSchema") + "schema", New XAttribute("id", "NewDataSet")),
                New XElement(diffgr + "diffgram", New XAttribute(XNamespace.Xmlns + "diffgr", diffgr.NamespaceName), dataset)))
        End If
        Dim antwoord As New XDocument(New XElement(soap + "Envelope", New XAttribute(XNamespace.Xmlns + "soap", soap.NamespaceName), New XElement(soap + "Body", body)))
        Await Http.TekstAsync(ctx, If(fout = "", 200, 500), antwoord.ToString(), "text/xml; charset=utf-8")
    End Function
End Class
