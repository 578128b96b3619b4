' Connects the billing program to Exact Online in three directions: it sends sales invoices and
' credit notes, pulls purchase entries with their attachments, and reads receivables and booked
' sales back. Every operation goes through one lazily built `Api`, whose sign-in keeps its tokens
' in a shared token store. Settings are read once from `Ctx.Koppeling`. Sales run `VerkoopAsync` →
' `VerkoopEenAsync`, which validates, checks numbering and looks up the customer, → `StuurAsync`,
' which posts the customer, document, attachments, invoice and processed mark in that order.
' Purchases are two steps: `AankopenAsync` serializes each entry into `Extra("boekstuk")` and
' remembers its PDF in a shared dictionary, and `BinnenhalenAsync` later deserializes that entry,
' downloads its attachments into a temp folder and books it.
Imports System.Collections.Concurrent
Imports System.Globalization
Imports System.IO
Imports System.Net.Http
Imports System.Text
Imports System.Text.Json
Imports System.Text.Json.Nodes
Imports PrivoNix.Boekhouding
Imports Dapper
Imports Microsoft.Data.SqlClient

Namespace Boekhouding
''' <summary>Exact Online: verkoop (facturen en creditnota's) naar Exact, aankopen en openstaande posten uit Exact, met één aanmelding.</summary>
Public Class ExactStekker
    Inherits StekkerBasis

    ''' <summary>
    ''' Builds a plain settings field whose key is "exact." plus `s`; the explanation and the
    ''' default are empty unless given. For example, `V("dagboek", …, , "700")` gives key
    ''' "exact.dagboek" with default "700".
    ''' </summary>
    Private Shared Function V(s As String, l As String, Optional u As String = "", Optional std As String = "") As PakketVeld
        Return New PakketVeld With {.Sleutel = "exact." & s, .Label = l, .Uitleg = u, .Standaard = std}
    End Function

    ''' <summary>
    ''' Same as `V` but marks the field as a yes/no switch; the default is required here and is
    ''' passed as the text "0" or "1" throughout `Info`.
    ''' </summary>
    Private Shared Function Jn(s As String, l As String, std As String, Optional u As String = "") As PakketVeld
        Return New PakketVeld With {.Sleutel = "exact." & s, .Label = l, .Uitleg = u, .Standaard = std, .JaNee = True}
    End Function

    ''' <summary>De beschrijving en de velden van de koppeling met Exact Online.</summary>
    Public Shared Function Info() As PakketBeschrijving
        ' `Kan` combines the three capabilities as flags with `Or`. The fields appear in the list
        ' order. The secret and the sign-in code are built directly with `Geheim = True` and are
        ' later read through `Ctx.Geheim` rather than through the settings object.
        Return New PakketBeschrijving With {
            .Soort = Boekhoudpakket.Exact,
            .Naam = "Exact Online",
            .Kan = Mogelijkheden.Verkoop Or Mogelijkheden.Aankopen Or Mogelijkheden.Openstaand,
            .Uitleg = "Zoals EXAFCA: verkoopfacturen en creditnota's naar Exact (met de klant en de PDF), aankopen uit Exact naar TALTENIX (met UBL, leverancier en bestelbon), openstaande posten. Gebruik dezelfde waarden als in CONFIG van EXAFCA. De tokens staan in SettingsExact en worden gedeeld met EXAFCA: beide mogen naast elkaar draaien. Laat EXAFCA niet dezelfde facturen doorboeken (zet in EXAFCA NO SALES SILENTLY = 1 voor dit bedrijf).",
            .Velden = New List(Of PakketVeld) From {
                V("clientid", "Client ID (EXACT CLIENT ID)"),
                New PakketVeld With {.Sleutel = "exact.secret", .Label = "Client secret (EXACT CLIENT SECRET)", .Geheim = True},
                V("divisie", "Divisie (EXACT DIVISION)", "Het nummer van de administratie in Exact voor dit facturatiebedrijf."),
                New PakketVeld With {.Sleutel = "exact.aanmeldcode", .Label = "Aanmeldcode (eerste keer of opnieuw aanmelden)", .Geheim = True, .Uitleg = "Klik op 'Verbinding testen' zonder aanmelding: de melding geeft de link naar Exact (…/api/oauth2/auth?client_id=…). Meld aan, en plak het adres waarop je terechtkomt (https://portaal.example/?code=…) hier. Bewaren, dan opnieuw 'Verbinding testen': de code wordt omgewisseld voor tokens in SettingsExact (ook voor EXAFCA) en daarna leeggemaakt. Niet nodig als EXAFCA al aangemeld is."},
                V("redirect", "Redirect URI", "Zoals de app in Exact geregistreerd is.", "https://portaal.example"),
                V("basisurl", "Adres van Exact", , "https://start.exactonline.be"),
                V("extradivisies", "Extra administraties (EXTRA ADMINISTRATIES)", "Enkel voor aankopen: div:Naam:Prefix;div:Naam:Prefix, bv. 30857:Energy:AFE;30823:Agro:AFA. Met een prefix krijgt de aankoop een nummer PREFIX_n in TALTENIX, anders Exact's boekstuknummer."),
                V("tokendatabases", "Ook tokens in deze databases (MULTIPLE TALTENIX DB FOR 1 EXACT LICENSE)", "Databases op dezelfde server, gescheiden door ;. Leeg = enkel deze database."),
                V("dagboek", "Verkoopdagboek (EXACT SALES JOURNAL)", , "700"),
                V("dagboekcn", "Verkoopdagboek creditnota's (EXACT SALES JOURNAL CN)", "Leeg = het verkoopdagboek."),
                Jn("verkoopboeking", "Als verkoopboeking (SALESENTRIES? = 1) in plaats van verkoopfactuur", "0", "Aan: salesentry/SalesEntries (zoals het scherm SALES ENTRIES). Uit: salesinvoice/SalesInvoices."),
                V("artikel", "Standaardartikel, GUID (DAFAULT GUID ITEM)", "Verplicht voor verkoopfacturen (niet voor verkoopboekingen)."),
                V("gl.6", "Grootboekrekening 6 %, GUID (EXACT Guid_VK_6%)"),
                V("gl.12", "Grootboekrekening 12 %, GUID (EXACT Guid_VK_12%)"),
                V("gl.21", "Grootboekrekening 21 %, GUID (EXACT Guid_VK_21%)"),
                V("gl.mc", "Grootboekrekening medecontractant, GUID (EXACT Guid_VK_MC)"),
                V("gl.ic", "Grootboekrekening intracommunautair, GUID (EXACT Guid_VK_IC)"),
                V("gl.icd", "Grootboekrekening intracommunautair diensten, GUID (EXACT Guid_VK_ICD)"),
                V("gl.ec", "Grootboekrekening buiten de EU, GUID (EXACT Guid_VK_EC)"),
                V("gl.standaard", "Grootboekrekening standaard, GUID (EXACT Guid_VK_Default)", "Voor btw-code 0 en wat niet in de tabel staat."),
                V("gl.recupel", "Grootboekrekening Recupel, GUID", "Enkel met 'Taksen apart'."),
                V("gl.auvibel", "Grootboekrekening Auvibel, GUID", "Enkel met 'Taksen apart'."),
                V("gl.bebat", "Grootboekrekening Bebat, GUID", "Enkel met 'Taksen apart'."),
                Jn("btwmapping", "Btw-code en rekening uit de tabel ExactVatMapping (USE VAT MAPPING?)", "0", "De tabel van het scherm VAT MAPPING in EXAFCA, zoals ze is."),
                Jn("taksenapart", "Taksen apart (TAX SEPARATELY?)", "0", "Recupel, Auvibel en Bebat als eigen lijnen op de verkoopfactuur."),
                Jn("verwerkt", "Na het boeken als verwerkt markeren (PROCESSED?)", "0"),
                Jn("pdf", "De PDF van de factuur meesturen", "1"),
                Jn("bijlageextra1", "Ook het bestand in extra 1 van de factuur meesturen (ATTACH EXTRA1?)", "0"),
                Jn("nummercontrole", "Nummer moet aansluiten op het hoogste in Exact (zonder SALES NO NUMBER CHECK)", "1", "Een factuur gaat enkel als ze het volgende nummer is (laatste 4 cijfers; 0001 en 001 mogen altijd)."),
                Jn("bestelbon", "Aankopen koppelen aan de bestelbon B+6 cijfers (BESTELBON KOPPELEN?)", "0"),
                V("goedkeurder2", "Tweede goedkeurder aankopen (APPROVE PURCHASE 2)", "Enkel voor divisie 1131720, zoals EXAFCA."),
                V("startdatum", "Openstaande posten vanaf (START DATE, jjjjmmdd)", , "20240101")
            }
        }
    End Function

    ''' <summary>
    ''' Built from `Info` once per instance, when the instance is created.
    ''' </summary>
    Dim _Beschrijving As PakketBeschrijving = Info()
    Public Overrides ReadOnly Property Beschrijving As PakketBeschrijving
        Get
            Return _Beschrijving
        End Get
    End Property

    Public Sub New(ctx As StekkerContext)
        MyBase.New(ctx)
    End Sub

    Dim _inst As ExactInstellingen
    ''' <summary>De instellingen van deze koppeling.</summary>
    Public ReadOnly Property Instellingen As ExactInstellingen
        Get
            ' Read from `Ctx.Koppeling` on first use and cached, so this instance does not see
            ' later changes to the link.
            If _inst Is Nothing Then _inst = ExactInstellingen.Uit(Ctx.Koppeling)
            Return _inst
        End Get
    End Property

    ''' <summary>
    ''' When set before `Api` is first read, this store replaces the SQL token store; setting it
    ''' afterwards has no effect because `Api` is cached.
    ''' </summary>
    Public Property Tokenopslag As IExactTokenOpslag

    ''' <summary>
    ''' Optional delay function handed to both the sign-in and the API object; when Nothing, those
    ''' keep their own.
    ''' </summary>
    Public Property Wacht As Func(Of TimeSpan, Threading.CancellationToken, Task)

    Dim _api As ExactApi
    ''' <summary>Eén aanmelding in Exact voor dit facturatiebedrijf, waarvan de verkoop en de aankopen gebruikmaken.</summary>
    Public ReadOnly Property Api As ExactApi
        Get
            ' Built on first use and shared by every operation of this instance, so all of them
            ' use one sign-in and one token store.
            If _api Is Nothing Then
                Dim inst = Instellingen
                ' Without an injected store, tokens go to the SQL store on `Ctx.Db`, also covering
                ' the databases listed in `TokenDatabases`, separated by ';'.
                Dim opslag As IExactTokenOpslag = If(Tokenopslag, New SqlExactTokenOpslag(Ctx.Db, inst.TokenDatabases.Split(";"c)))
                ' The client secret is read from the secret store at this moment; a changed secret
                ' needs a new instance.
                Dim aanmelding As New ExactAanmelding(Ctx.Http, opslag, inst.BasisUrl, inst.ClientId, Ctx.Geheim("exact.secret"), inst.Redirect) With {
                    .Log = Ctx.Log}
                If Wacht IsNot Nothing Then aanmelding.Wacht = Wacht
                _api = New ExactApi(Ctx.Http, aanmelding, inst.BasisUrl)
                If Wacht IsNot Nothing Then _api.Wacht = Wacht
            End If
            Return _api
        End Get
    End Property

    ''' <summary>
    ''' Name of the database user, or empty when there is none; handed to `ExactAankopen` when
    ''' booking purchases.
    ''' </summary>
    Private ReadOnly Property Wie As String
        Get
            Return If(Ctx.Db.Gebruiker, "")
        End Get
    End Property

    ''' <summary>
    ''' For invoices (kind 1), only the last four digits are compared, and numbers of at most three
    ''' digits are compared whole. Example: mine 20250042 after highest 20240041 gives 42 = 41 + 1,
    ''' so true; mine 10000 after 9999 gives 0 vs 10000, so false. Other kinds need the exact
    ''' successor, e.g. 101 after 100. With highest 0 (nothing found), only a number ending in 0001
    ''' or equal to 1 fits.
    ''' </summary>
    Public Shared Function NummerSluitAan(soort As Integer, mijn As Long, hoogste As Long) As Boolean
        If soort = 1 Then
            Dim laatste = Function(x As Long) As Long
                              Dim s = x.ToString(CultureInfo.InvariantCulture)
                              Return If(s.Length <= 3, x, Long.Parse(s.Substring(s.Length - 4), CultureInfo.InvariantCulture))
                          End Function
            Return laatste(mijn) = laatste(hoogste) + 1
        Else
            Return mijn = hoogste + 1
        End If
    End Function

    Private Shared Function AlsDouble(waarde As Decimal?) As Double?
        ' A missing amount stays Nothing instead of becoming 0.
        Return If(waarde.HasValue, Convert.ToDouble(waarde.Value), New Double?)
    End Function

#Region "Test"

    ''' <summary>
    ''' Returns "" on success, otherwise one readable message. Required settings are checked first
    ''' without any network call. Then a pasted sign-in code is exchanged, `current/Me` proves the
    ''' token works, and each administration is probed. Only `ExactFout` becomes a message; other
    ''' exceptions reach the caller.
    ''' </summary>
    Public Overrides Async Function TestAsync(annuleer As Threading.CancellationToken) As Task(Of String)
        Dim inst = Instellingen
        If inst.ClientId = "" Then Return "Vul de client ID van de Exact-app in (EXACT CLIENT ID in EXAFCA)."
        If Ctx.Geheim("exact.secret") = "" Then Return "Vul het client secret van de Exact-app in."
        If inst.Divisie = "" Then Return "Vul de divisie (administratie) van Exact in."
        Try
            ' Takes the code out of whatever was pasted (the full redirect address or the code
            ' alone); empty means no new sign-in.
            Dim code = ExactAanmelding.CodeUit(Ctx.Geheim("exact.aanmeldcode"))
            If code <> "" Then
                Dim bewaarAanmeldcode = Await Api.Aanmelding.AanmeldenAsync(code, annuleer)
                ' `Item2` tells whether the pasted code is used up; it is cleared only when the
                ' context can store secrets. `Item1` is an error message, empty on success.
                If bewaarAanmeldcode.Item2 AndAlso Ctx.BewaarGeheimAsync IsNot Nothing Then Await Ctx.BewaarGeheimAsync("exact.aanmeldcode", "")
                If bewaarAanmeldcode.Item1 <> "" Then Return bewaarAanmeldcode.Item1
            End If
            Dim antwoord = Await Api.LijstAsync($"{Api.Basis}/api/v1/current/Me?$select=CurrentDivision,FullName", annuleer)
            If antwoord.Count = 0 Then Return "Exact gaf geen gebruiker terug (current/Me)."
            For Each admin In inst.Administraties()
                ' `$top=1` with only the ID keeps the probe small; what matters is whether the
                ' division answers.
                Dim a = Await Api.StuurAsync(HttpMethod.Get, Api.Url(admin.Divisie, "crm/Accounts?$top=1&$select=ID"), Nothing, "application/json", annuleer)
                If Not a.Gelukt Then Return $"Divisie {admin.Divisie} ({admin.Naam}) is niet bereikbaar met deze aanmelding: {a.Fout}"
            Next
            Return ""
        Catch ex As ExactFout
            Return ex.Message
        End Try
    End Function

#End Region

#Region "Verkoop"

    ''' <summary>
    ''' Placeholders in the shown JSON; the `Finally` in `VerkoopEenAsync` replaces them with the
    ''' GUIDs Exact actually returned.
    ''' </summary>
    Private Const NieuweKlant As String = "(GUID van de nieuwe klant)"
    Private Const NieuwDocument As String = "(GUID van het document)"

    Public Overrides Async Function VerkoopAsync(documenten As IList(Of Documentsleutel), proef As Boolean, voortgang As IProgress(Of String), annuleer As Threading.CancellationToken) As Task(Of List(Of BoekhoudResultaat))
        Dim inst = Instellingen
        ' Invoices come before credit notes, and each kind is ordered by Id, so the numbering
        ' check can compare each document with the one booked just before it through the shared
        ' `hoogste` cache.
        Dim alle = documenten.OrderBy(Function(d) d.Soort).ThenBy(Function(d) d.Id, StringComparer.Ordinal).ToList
        ' Highest number per kind (1 or 2), fetched at most once per run and advanced after each
        ' success.
        Dim hoogste As New Dictionary(Of Integer, Long)
        Dim resultaten As New List(Of BoekhoudResultaat)
        Dim n = 0
        For Each d In alle
            ' Cancellation stops before the next document; only the documents already handled get
            ' a result.
            If annuleer.IsCancellationRequested Then Exit For
            n += 1
            voortgang?.Report($"{n}/{alle.Count}: {d}")
            Dim r As New BoekhoudResultaat With {.Sleutel = d.Id, .Soort = d.Soort}
            Try
                Await VerkoopEenAsync(d, proef, inst, hoogste, r, annuleer)
            Catch ex As OperationCanceledException When annuleer.IsCancellationRequested
                r.Ok = False : r.Melding = "Afgebroken voor het sturen."
            Catch ex As ExactFout
                r.Ok = False : r.Melding = ex.Message
            Catch ex As Exception
                r.Ok = False : r.Melding = "Fout: " & ex.Message
            End Try
            resultaten.Add(r)
        Next
        Return resultaten
    End Function

    ''' <summary>
    ''' Collects every reason that blocks posting in `vragen` and every non-blocking failure in
    ''' `opmerkingen`. It also builds the JSON to show in `r.Inhoud`. In proof mode it stops there
    ''' with a report. Otherwise it sends only when `vragen` is empty.
    ''' </summary>
    Private Async Function VerkoopEenAsync(d As Documentsleutel, proef As Boolean, inst As ExactInstellingen, hoogste As Dictionary(Of Integer, Long), r As BoekhoudResultaat, annuleer As Threading.CancellationToken) As Task

        Dim boeking = inst.Verkoopboeking
        Dim data = Await ExactVerkoop.LeesAsync(Ctx.Db, d.Id, d.Soort, inst, annuleer)
        ' An unknown document returns with just this message; nothing else is checked.
        If data Is Nothing Then r.Melding = "Niet gevonden in TALTENIX (nummer en type)." : Return
        Dim factuur = data.Factuur

        Dim vragen As New List(Of String)         ' wat het doorboeken tegenhoudt
        Dim opmerkingen As New List(Of String)    ' wat mislukte zonder het doorboeken tegen te houden

        If d.Soort <> 1 AndAlso d.Soort <> 2 Then vragen.Add("Enkel facturen en creditnota's.")
        If data.Reden <> "" Then vragen.Add(data.Reden)
        If inst.Divisie = "" Then vragen.Add("Geen divisie ingesteld.")
        ' Looks up the journal configured for this document kind; a credit note journal that is
        ' left empty is handled inside the settings.
        If inst(d.Soort) = "" Then vragen.Add("Geen verkoopdagboek ingesteld.")
        ' Exact receives only the digits of the number, so a number with no digits cannot be
        ' posted.
        If ExactJson.Cijfers(factuur.Id) = "" Then vragen.Add("Het factuurnummer heeft geen cijfers (Exact krijgt de cijfers als nummer).")
        ' Only the invoice path needs the default item; sales entries don't use it.
        If Not boeking AndAlso Not ExactVerkoop.IsGuid(inst.Artikel) Then vragen.Add("Vul het standaardartikel (GUID) in; zonder stuurde EXAFCA niets.")
        If data.Groepen.Count = 0 Then vragen.Add("De factuur heeft geen lijnen.")
        For Each g In data.Groepen
            If Not ExactVerkoop.IsGuid(g.ExactGl) Then vragen.Add($"Geen grootboekrekening (GUID) voor Exact-btw-code {g.ExactCode} (TALTENIX vat_code {g.BtwCode}, vat_type {g.BtwType}){If(inst.BtwMapping, " in ExactVatMapping", "")}: '{g.ExactGl}'.")
            ' Separate tax lines exist only on invoices without VAT mapping, and an account is
            ' needed only for a tax with a positive amount in some group.
            If inst.TaksenApart AndAlso Not boeking AndAlso Not inst.BtwMapping Then
                For Each tak In {(Naam:="Recupel", Bedrag:=g.Recupel), (Naam:="Auvibel", Bedrag:=g.Auvibel), (Naam:="Bebat", Bedrag:=g.Bebat)}
                    If tak.Bedrag > 0 AndAlso Not ExactVerkoop.IsGuid(inst.Rekening(tak.Naam)) Then vragen.Add($"Geen grootboekrekening (GUID) voor {tak.Naam}.")
                Next
            End If
        Next
        If factuur.RelatieId = 0 OrElse data.Klant Is Nothing Then
            vragen.Add("Geen klant aan de factuur gekoppeld in TALTENIX (EXAFCA maakte dan zelf een relatie en paste de factuur aan; de ERP niet).")
        ElseIf ExactJson.Cijfers(data.Klant.Ref) = "" Then
            ' The customer is found in Exact by a code built from the digits of its reference, so
            ' those digits are required.
            vragen.Add("De klant heeft geen klantnummer met cijfers (relation.ref): Exact zoekt de klant op die cijfers. Geef de klant eerst een klantnummer.")
        End If
        ' Removes repeated messages, e.g. the same missing Recupel account reported by several VAT
        ' groups.
        vragen = vragen.Distinct.ToList

        ' het factuurnummer moet aansluiten op het hoogste in Exact
        Dim mijn As Long = 0
        ' Digits only, so `NumberStyles.None` is enough; on overflow `mijn` stays 0 and the number
        ' check is skipped.
        Long.TryParse(ExactJson.Cijfers(factuur.Id), NumberStyles.None, CultureInfo.InvariantCulture, mijn)
        ' Skipped for sales entries, when switched off, when the number has no digits, when other
        ' problems already block, and for the first number of a series: an invoice ending in 0001
        ' or a credit note ending in 001.
        If Not boeking AndAlso inst.Nummercontrole AndAlso mijn > 0 AndAlso vragen.Count = 0 _
            AndAlso Not (If(d.Soort = 1, factuur.Id.EndsWith("0001"), factuur.Id.EndsWith("001"))) Then
            Try
                Dim hoogsteExact As Long
                ' Queried once per kind. Because `hoogste` is advanced after each success, a batch
                ' 41, 42, 43 passes against a highest of 40 without new queries.
                If Not hoogste.TryGetValue(d.Soort, hoogsteExact) Then
                    hoogsteExact = Await HoogsteAsync(inst, d.Soort, annuleer)
                    hoogste(d.Soort) = hoogsteExact
                End If
                If Not NummerSluitAan(d.Soort, mijn, hoogsteExact) Then
                    vragen.Add($"Het nummer sluit niet aan: het hoogste {If(d.Soort = 1, "factuurnummer", "creditnotanummer")} in Exact is {hoogsteExact}, dit is {mijn} (nummercontrole).")
                End If
            Catch ex As ExactFout When proef
                opmerkingen.Add("nummercontrole niet gedaan: " & ex.Message)
            End Try
        End If

        ' de klant opzoeken in Exact op zijn code
        Dim klantId As String = ""
        Dim bestaat = False
        Dim opgezocht = False
        ' In proof mode the lookup runs even when something already blocks, so the report can
        ' still say whether the customer exists.
        If proef OrElse vragen.Count = 0 Then
            If data.Klant IsNot Nothing AndAlso ExactJson.Cijfers(data.Klant.Ref) <> "" AndAlso inst.Divisie <> "" Then
                Dim code = ExactVerkoop.Klantcode(data.Klant.Ref)
                Try
                    Dim klanten = Await Api.LijstAsync(Api.Url(inst.Divisie, $"crm/Accounts?$filter=Code eq '{code}'&$select=*"), annuleer)
                    opgezocht = True
                    If klanten.Count > 0 Then
                        bestaat = True
                        ' The filter can return more than one account; an exact Code match is
                        ' preferred, otherwise the first is used.
                        Dim zichzelf = klanten.FirstOrDefault(Function(k) ExactJson.Tekst(k, "Code") = code)
                        ' A `FirstOrDefault` without a match yields a default `JsonElement`, whose
                        ' `ValueKind` is `Undefined`.
                        klantId = ExactJson.Tekst(If(zichzelf.ValueKind = JsonValueKind.Undefined, klanten(0), zichzelf), "ID")
                    End If
                Catch ex As ExactFout When proef
                    opmerkingen.Add("klant niet opgezocht in Exact: " & ex.Message)
                End Try
            End If
        End If

        ' het document en de factuur
        Dim pdf As Byte() = Nothing
        ' A missing PDF blocks posting, but because it is added after the number check and the
        ' lookup, it doesn't stop those.
        If inst.Pdf Then
            pdf = Await Ctx.FactuurPdfAsync(factuur.Id, d.Soort)
            If pdf Is Nothing OrElse pdf.Length = 0 Then vragen.Add("De PDF van de factuur kon niet gemaakt worden.") : pdf = Nothing
        End If
        Dim extraNaam As String = ""
        Dim extra As Byte() = Nothing
        ' `Param1` is read as a file path, and only on the invoice path. A directory or a missing
        ' file is ignored silently; a read error becomes a note instead of blocking.
        If inst.BijlageExtra1 AndAlso Not boeking AndAlso Not String.IsNullOrEmpty(factuur.Param1) Then
            Try
                If File.Exists(factuur.Param1) AndAlso Not Directory.Exists(factuur.Param1) Then
                    extra = File.ReadAllBytes(factuur.Param1)
                    extraNaam = Path.GetFileName(factuur.Param1)
                End If
            Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException
                opmerkingen.Add("extra 1 niet leesbaar: " & ex.Message)
            End Try
        End If
        ' The second argument is true when the customer must be created.
        Dim klantJson = If(data.Klant Is Nothing, Nothing, ExactVerkoop.MaakKlant(data, Not bestaat))
        Dim klantJsonId = If(bestaat, klantId, NieuweKlant)
        ' A document is only made when there is a PDF; otherwise the invoice refers to no
        ' document.
        Dim docJson = If(pdf Is Nothing, Nothing, ExactVerkoop.MaakDocument(data, klantJsonId))
        Dim pad = If(boeking, "salesentry/SalesEntries", "salesinvoice/SalesInvoices")
        Dim inhoud As New StringBuilder
        Dim voegToe = Sub(titel As String, j As JsonNode)
                          inhoud.AppendLine(titel)
                          inhoud.AppendLine(ExactJson.Tekst(j, True))
                          inhoud.AppendLine()
                      End Sub
        ' The title shows PUT for an existing customer, POST for a new one, or says the lookup
        ' wasn't done.
        If klantJson IsNot Nothing Then voegToe(If(opgezocht AndAlso bestaat, $"KLANT bijwerken: PUT crm/Accounts(guid'{klantId}')", If(opgezocht, "KLANT aanmaken: POST crm/Accounts", "KLANT (niet opgezocht in Exact; zo bij aanmaken): POST crm/Accounts")), klantJson)
        If docJson IsNot Nothing Then
            voegToe("DOCUMENT: POST documents/Documents", docJson)
            ' The attachment is built without bytes, and `Toonbaar` puts a size text in place of
            ' the file content.
            voegToe("BIJLAGE: POST documents/DocumentAttachments", ExactVerkoop.Toonbaar(ExactVerkoop.MaakBijlage(NieuwDocument, factuur.Id & ".pdf", Nothing), $"[PDF {pdf.Length} bytes]"))
            If extra IsNot Nothing Then voegToe("BIJLAGE (extra 1): POST documents/DocumentAttachments", ExactVerkoop.Toonbaar(ExactVerkoop.MaakBijlage(NieuwDocument, extraNaam, Nothing), $"[bestand {extra.Length} bytes]"))
        End If
        ' Built here only for display, with placeholder IDs; `StuurAsync` builds it again with the
        ' real GUIDs.
        Dim factuurJson = If(boeking, ExactVerkoop.MaakBoeking(data, inst, klantJsonId, If(docJson Is Nothing, Nothing, NieuwDocument)), ExactVerkoop.MaakFactuur(data, inst, klantJsonId, If(docJson Is Nothing, Nothing, NieuwDocument)))
        voegToe(If(boeking, "VERKOOPBOEKING: POST salesentry/SalesEntries", "VERKOOPFACTUUR: POST salesinvoice/SalesInvoices"), factuurJson)
        If Not boeking AndAlso inst.Verwerkt Then voegToe("VERWERKT: POST salesinvoice/PrintedSalesInvoices", ExactVerkoop.MaakVerwerkt("(GUID van de factuur)", data))
        r.Inhoud = inhoud.ToString.TrimEnd()

        Dim wat = $"{If(d.Soort = 2, "creditnota", "factuur")} {ExactJson.Cijfers(factuur.Id)} als {If(boeking, "verkoopboeking", "verkoopfactuur")}, " &
                  $"{data.Groepen.Count} lijn(en), klant {ExactJson.Cijfers(data.Klant?.Ref)} {If(opgezocht AndAlso bestaat, "bestaat in Exact", If(opgezocht, "wordt aangemaakt", "niet opgezocht"))}"
        Dim noot = If(opmerkingen.Count > 0, " (" & String.Join("; ", opmerkingen) & ")", "")
        If proef Then
            ' In proof mode `Ok` means the document would be posted. The highest number is then
            ' advanced so the next document in the same proof run is checked as if this one were
            ' sent.
            r.Proef = True : r.Ok = vragen.Count = 0
            r.Melding = If(r.Ok, "Proef, niets gestuurd: ", "Zou niet doorgeboekt worden: ") & If(r.Ok, wat, String.Join(" ", vragen)) & noot
            If r.Ok AndAlso mijn > 0 Then hoogste(d.Soort) = mijn
            Return
        End If

        ' A real run with any blocking reason sends nothing at all.
        If vragen.Count > 0 Then r.Melding = String.Join(" ", vragen) : Return

        Dim docId As String = Nothing
        Dim factuurId As String = ""
        Try
            ' The callback reports each GUID as soon as Exact gives it, so the `Finally` below can
            ' fill the shown JSON even when sending stops halfway.
            Await StuurAsync(d, data, inst, boeking, bestaat, klantJson, klantId, pdf, extra, extraNaam, pad, opmerkingen, mijn, hoogste, r,
                             Sub(k, dc, x)
                                 klantId = k
                                 docId = dc
                                 factuurId = x
                             End Sub)
        Finally
            ' de GUID's die Exact gaf, in de getoonde inhoud
            r.Inhoud = r.Inhoud.Replace(NieuweKlant, If(ExactVerkoop.IsGuid(klantId), klantId, NieuweKlant)).
                                Replace(NieuwDocument, If(ExactVerkoop.IsGuid(docId), docId, NieuwDocument)).
                                Replace("(GUID van de factuur)", If(factuurId <> "", factuurId, "(GUID van de factuur)"))
        End Try
    End Function

    ''' <summary>
    ''' Sends in a fixed order: customer, document, attachments, invoice or entry, processed mark. A
    ''' failure before the invoice returns before the invoice is sent; attachment and processed-mark
    ''' failures only add notes. Nothing already created is removed.
    ''' </summary>
    Private Async Function StuurAsync(d As Documentsleutel, data As ExactVerkoopData, inst As ExactInstellingen, boeking As Boolean, bestaat As Boolean, klantJson As JsonObject, klantId As String, pdf As Byte(), extra As Byte(), extraNaam As String, pad As String, notities As List(Of String), mijn As Long, hoogste As Dictionary(Of Integer, Long), r As BoekhoudResultaat, ids As Action(Of String, String, String)) As Task

        Dim factuur = data.Factuur
        ' The caller's token is not passed on, so once sending starts, each request runs to
        ' completion regardless of cancellation.
        Dim annuleer = System.Threading.CancellationToken.None
        Dim docId As String = Nothing

        ' — de klant —
        If bestaat Then
            ' An existing customer is updated with PUT; if that fails, nothing else is sent.
            Dim antwoord = Await Api.PutAsync(Api.Url(inst.Divisie, $"crm/Accounts(guid'{klantId}')"), klantJson, annuleer)
            If Not antwoord.Gelukt Then r.Melding = "De klant bijwerken in Exact lukte niet: " & antwoord.Fout : Return
        Else
            Dim antwoord = Await Api.PostAsync(Api.Url(inst.Divisie, "crm/Accounts"), klantJson, annuleer)
            ' The new customer's ID counts only from a 201 response.
            klantId = If(antwoord.Status = 201, antwoord.Id("ID"), "")
            ' Reported before the GUID check, so the shown JSON reflects how far sending got.
            ids(klantId, Nothing, "")
            If Not ExactVerkoop.IsGuid(klantId) Then r.Melding = "De klant aanmaken in Exact lukte niet: " & antwoord.Fout : Return
        End If
        ids(klantId, Nothing, "")

        ' — het document met de PDF —
        If pdf IsNot Nothing Then
            Dim docJson = ExactVerkoop.MaakDocument(data, klantId)
            Dim aDoc = Await Api.PostAsync(Api.Url(inst.Divisie, "documents/Documents"), docJson, annuleer)
            ' When the reply contains this fragment (it matches "Error" and "error"), the same
            ' request is sent one more time.
            If aDoc.Tekst.Contains("rror processing request stream") Then aDoc = Await Api.PostAsync(Api.Url(inst.Divisie, "documents/Documents"), docJson, annuleer)
            docId = If(aDoc.Status = 201, aDoc.Id("ID"), "")
            ids(klantId, docId, "")
            ' Without a document GUID, the invoice is not sent, because it would have to refer to
            ' that document.
            If Not ExactVerkoop.IsGuid(docId) Then r.Melding = "Het document aanmaken in Exact lukte niet (de factuur is niet gestuurd): " & aDoc.Fout : Return
            Dim aFile = Await Api.PostAsync(Api.Url(inst.Divisie, "documents/DocumentAttachments"), ExactVerkoop.MaakBijlage(docId, factuur.Id & ".pdf", pdf), annuleer)
            ' A missing PDF attachment does not stop the invoice.
            If aFile.Status <> 201 Then notities.Add("PDF niet bijgevoegd: " & aFile.Fout)
            If extra IsNot Nothing Then
                Dim aExtra = Await Api.PostAsync(Api.Url(inst.Divisie, "documents/DocumentAttachments"), ExactVerkoop.MaakBijlage(docId, extraNaam, extra), annuleer)
                If aExtra.Status <> 201 Then notities.Add("extra 1 niet bijgevoegd: " & aExtra.Fout)
            End If
        End If

        ' — de factuur of de boeking —
        Dim factuurJson = If(boeking, ExactVerkoop.MaakBoeking(data, inst, klantId, docId), ExactVerkoop.MaakFactuur(data, inst, klantId, docId))
        ' `pad` selects sales entries or sales invoices, as chosen in `VerkoopEenAsync`.
        Dim antwoordFactuur = Await Api.PostAsync(Api.Url(inst.Divisie, pad), factuurJson, annuleer)
        ' Same single retry as for the document.
        If antwoordFactuur.Tekst.Contains("rror processing request stream") Then
            antwoordFactuur = Await Api.PostAsync(Api.Url(inst.Divisie, pad), factuurJson, annuleer)
        End If
        ' Entries return their GUID in `EntryID`, invoices in `InvoiceID`.
        Dim factuurId = If(antwoordFactuur.Status <> 201, "", antwoordFactuur.Id(If(boeking, "EntryID", "InvoiceID")))
        ids(klantId, docId, factuurId)
        ' At this point the customer and the document may already exist in Exact.
        If antwoordFactuur.Status <> 201 OrElse factuurId = "" Then r.Melding = $"Exact weigerde de {If(boeking, "verkoopboeking", "verkoopfactuur")}: " & antwoordFactuur.Fout : Return

        ' — als verwerkt markeren —
        If Not boeking AndAlso inst.Verwerkt Then
            ' The processed mark is only for invoices; a failure becomes a note.
            Dim aVerwerkt = Await Api.PostAsync(Api.Url(inst.Divisie, "salesinvoice/PrintedSalesInvoices"), ExactVerkoop.MaakVerwerkt(factuurId, data), annuleer)
            If Not aVerwerkt.Gelukt Then notities.Add("niet als verwerkt gemarkeerd: " & aVerwerkt.Fout)
        End If

        ' The highest number is advanced only after the invoice was accepted, so a failure does
        ' not shift the numbering check for the next document.
        If mijn > 0 Then hoogste(d.Soort) = mijn
        r.Ok = True
        r.ExternId = factuurId
        r.Melding = $"In Exact: {If(d.Soort = 2, "creditnota", "factuur")} {ExactJson.Cijfers(factuur.Id)}, klant {If(bestaat, "bijgewerkt", "aangemaakt")}" & If(notities.Count > 0, " (" & String.Join("; ", notities) & ")", "")
    End Function

    ''' <summary>Het hoogste nummer van verkoopfactuur (soort 1) of verkoopcreditnota in Exact, de laatste 40 of 300 dagen.</summary>
    Private Async Function HoogsteAsync(inst As ExactInstellingen, soort As Integer, annuleer As Threading.CancellationToken) As Task(Of Long)
        ' Invoices look back 40 days and credit notes 300 days. The newest number by
        ' `InvoiceNumber desc` with `$top=1` counts as the highest.
        Dim vanaf = DateTime.Now.AddDays(If(soort = 1, -40, -300))
        Dim van = vanaf.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)
        Dim recent = Await Api.LijstAsync(Api.Url(inst.Divisie, $"salesinvoice/SalesInvoices?$filter=Type eq {If(soort = 1, 8020, 8021)} and InvoiceDate ge datetime'{van}'&$orderby=InvoiceNumber desc&$top=1&$select=*"), annuleer)
        ' With no invoice in the window the result is 0; `NummerSluitAan` then accepts only a
        ' first number (last four digits 0001 for invoices, exactly 1 otherwise).
        If recent.Count = 0 Then Return 0
        Dim hoogsteNummer As Long
        ' A non-numeric number also gives 0.
        Long.TryParse(ExactJson.Tekst(recent(0), "InvoiceNumber"), NumberStyles.Integer, CultureInfo.InvariantCulture, hoogsteNummer)
        Return hoogsteNummer
    End Function

#End Region

#Region "Aankopen"

    ''' <summary>
    ''' For each administration, four bulk queries (suppliers, transaction lines, documents,
    ''' attachments) are joined in memory. One purchase is built per entry, with the entry itself
    ''' serialized into `Extra` for `BinnenhalenAsync`. The result is sorted by entry number across
    ''' all administrations.
    ''' </summary>
    Public Overrides Async Function AankopenAsync(vanaf As Date, annuleer As Threading.CancellationToken) As Task(Of List(Of PakketAankoop))
        Dim inst = Instellingen
        If inst.Divisie = "" Then Throw New ExactFout("Vul de divisie van Exact in.", 0)
        ' Lines are filtered on the exact timestamp, while documents are filtered on the day only,
        ' so documents changed earlier that same day are included too.
        Dim tijd = vanaf.ToString("yyyy-MM-ddTHH:mm:ss", CultureInfo.InvariantCulture)
        Dim datum = vanaf.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)
        Dim lijst As New List(Of (Nummer As Long, Aankoop As PakketAankoop))
        For Each admin In inst.Administraties()
            Dim divisie = admin.Divisie
            Dim leveranciers = (Await Api.LijstAsync(Api.Url(divisie, "bulk/CRM/Accounts?$filter=IsSupplier eq true&$select=ID,Name,VATNumber,AddressLine1,AddressLine2,City,Country,Email,Phone"), annuleer)).Select(AddressOf ExactLeverancier.Uit).ToList
            ' Only lines of type 30 or 31 with status 50 that were changed since `vanaf`.
            Dim regels = (Await Api.LijstAsync(Api.Url(divisie, $"bulk/Financial/TransactionLines?$filter=(Type eq 30 or Type eq 31) and Status eq 50 and Modified ge datetime'{tijd}'&$select=*"), annuleer)).Select(AddressOf ExactRegel.Uit).ToList
            Dim documenten = (Await Api.LijstAsync(Api.Url(divisie, $"bulk/Documents/Documents?$filter=Modified ge datetime'{datum}'&$select=*"), annuleer)).Select(AddressOf ExactDocumentInfo.Uit).ToList
            Dim alleBijlagen = (Await Api.LijstAsync(Api.Url(divisie, "bulk/Documents/DocumentAttachments?$select=*"), annuleer)).Select(AddressOf ExactBijlage.Uit).ToList
            ' Attachments without a document are dropped; grouping ignores case, like the GUID
            ' comparisons below.
            Dim bijlagenPerDocument = alleBijlagen.Where(Function(x) x.Document <> "").GroupBy(Function(x) x.Document, StringComparer.OrdinalIgnoreCase).ToDictionary(Function(g) g.Key, Function(g) g.ToList, StringComparer.OrdinalIgnoreCase)

            ' één aankoop per boekstuk
            For Each groep In regels.Where(Function(t) t.Boekstuk <> "").GroupBy(Function(t) t.Boekstuk, StringComparer.OrdinalIgnoreCase)
                Dim eerste = groep.First
                Dim document = documenten.FirstOrDefault(Function(x) String.Equals(x.Boekstuk, groep.Key, StringComparison.OrdinalIgnoreCase))
                Dim bijlagen As New List(Of ExactBijlage)
                ' When the bulk list has no attachments for this document, it is queried on its
                ' own; a failed query leaves an empty list.
                If document IsNot Nothing AndAlso Not bijlagenPerDocument.TryGetValue(document.Id, bijlagen) Then
                    Try
                        bijlagen = (Await Api.LijstAsync(Api.Url(divisie, $"documents/DocumentAttachments?$filter=Document eq guid'{document.Id}'"), annuleer)).Select(AddressOf ExactBijlage.Uit).ToList
                    Catch ex As ExactFout
                        bijlagen = New List(Of ExactBijlage)
                    End Try
                End If
                ' The supplier comes from the first line's relation; with no match, the name and
                ' VAT number become empty.
                Dim leverancier = leveranciers.FirstOrDefault(Function(s) String.Equals(s.Id, eerste.Relatie, StringComparison.OrdinalIgnoreCase))
                Dim boekstuk As New ExactBoekstuk With {.Divisie = divisie, .Administratie = admin.Naam, .Boekstuk = groep.Key, .Regels = groep.ToList, .Leverancier = leverancier, .Document = document, .Bijlagen = bijlagen}
                Dim factuur = ExactAankopen.UitRegels(boekstuk)
                Dim pdf = bijlagen.FirstOrDefault(Function(x) x.Bestandsnaam.EndsWith(".pdf", StringComparison.OrdinalIgnoreCase) AndAlso x.Url <> "")
                ' Remembered in the shared dictionary for `AankoopPdfAsync`; a later load
                ' overwrites the entry.
                If pdf IsNot Nothing Then PdfBijBoekstuk(groep.Key) = (divisie, pdf)
                ' Amounts come from `ExactAankopen.UitRegels`, and type 31 on the first line marks
                ' a credit note. A purchase order is only searched when linking is on or the main
                ' division equals one fixed number.
                Dim aankoop As New PakketAankoop With {
                    .ExternId = groep.Key,
                    .Leverancier = If(leverancier?.Naam, ""),
                    .LeverancierBtw = If(leverancier?.Btw, ""),
                    .Factuurnummer = eerste.UwRef,
                    .Datum = eerste.Datum,
                    .Vervaldatum = eerste.Vervaldatum,
                    .Excl = Convert.ToDouble(factuur.Excl),
                    .Btw = Convert.ToDouble(factuur.Btw),
                    .Incl = Convert.ToDouble(factuur.Incl),
                    .IsCreditnota = eerste.Soort = 31,
                    .Ogm = eerste.Betaalreferentie,
                    .Omschrijving = eerste.Omschrijving,
                    .Dagboek = eerste.Dagboek,
                    .HeeftPdf = pdf IsNot Nothing,
                    .Bestelbon = If(inst.BestelbonKoppelen OrElse inst.Divisie = "1010889", ExactAankopen.ZoekBestelbon(boekstuk), "")}
                aankoop.Extra("divisie") = divisie
                aankoop.Extra("administratie") = admin.Naam
                aankoop.Extra("boekstuknummer") = eerste.Boekstuknummer
                ' "1" when any attachment is an XML file.
                aankoop.Extra("ubl") = If(bijlagen.Any(Function(x) x.Bestandsnaam.EndsWith(".xml", StringComparison.OrdinalIgnoreCase)), "1", "0")
                ' The whole entry travels along as JSON, so booking it later needs no new queries.
                aankoop.Extra("boekstuk") = boekstuk.NaarJson()
                Dim nummer As Long
                ' A non-numeric entry number gives 0, which sorts first.
                Long.TryParse(eerste.Boekstuknummer, NumberStyles.Integer, CultureInfo.InvariantCulture, nummer)
                lijst.Add((nummer, aankoop))
            Next
        Next
        Return lijst.OrderBy(Function(x) x.Nummer).Select(Function(x) x.Aankoop).ToList
    End Function

    ''' <summary>De map voor de aankoopfacturen (purchase_path in de systeemtabel).</summary>
    Private Async Function AankoopmapAsync() As Task(Of String)
        Using db = Await Ctx.Db.OpenAsync(Threading.CancellationToken.None)
            ' First row of the system table; NULL becomes empty, and the result is trimmed.
            Return If(Await db.ExecuteScalarAsync(Of String)($"SELECT TOP (1) ISNULL(purchase_path, N'') FROM {Ctx.Db.Sys}[system]"), "").Trim()
        End Using
    End Function

    ''' <summary>
    ''' Downloads each attachment that has a name and a URL once per Id into `temp`, and returns the
    ''' failures as text. Only `ExactFout` is collected; file errors reach the caller. An entry
    ''' without a document gets nothing.
    ''' </summary>
    Private Async Function HaalBijlagenAsync(b As ExactBoekstuk, temp As String, annuleer As Threading.CancellationToken) As Task(Of List(Of String))
        Dim fouten As New List(Of String)
        If b.Document Is Nothing Then Return fouten
        For Each bijlage In b.Bijlagen.Where(Function(x) x.Bestandsnaam <> "" AndAlso x.Url <> "").GroupBy(Function(x) x.Id).Select(Function(x) x.First)
            ' The temp name comes from the entry and the file name; an existing file is taken as
            ' already downloaded.
            Dim pad = Path.Combine(temp, ExactAankopen.TempNaam(b.Document.Boekstuk, bijlage.Bestandsnaam))  ' bestaat ze al, dan is het hetzelfde bestand
            If File.Exists(pad) Then Continue For
            Try
                ' `Download=1` is added with "&" when the URL already has a query, otherwise with
                ' "?".
                Dim bytesBestand = Await Api.BytesAsync(bijlage.Url & If(bijlage.Url.Contains("?"), "&Download=1", "?Download=1"), annuleer)
                If bytesBestand IsNot Nothing Then
                    File.WriteAllBytes(pad, bytesBestand)
                Else
                    fouten.Add($"{bijlage.Bestandsnaam} niet gedownload")
                End If
            Catch ex As ExactFout
                fouten.Add($"{bijlage.Bestandsnaam}: {ex.Message}")
            End Try
        Next
        Return fouten
    End Function

    ''' <summary>
    ''' The purchase folder is checked once; when it is missing, every purchase gets the same
    ''' message and nothing is booked. Each purchase is rebuilt from the JSON that `AankopenAsync`
    ''' stored and booked by `ExactAankopen`, which supplies the result; the key is set back to the
    ''' external Id.
    ''' </summary>
    Public Overrides Async Function BinnenhalenAsync(aankopen As IList(Of PakketAankoop), voortgang As IProgress(Of String), annuleer As Threading.CancellationToken) As Task(Of List(Of BoekhoudResultaat))

        Dim inst = Instellingen
        Dim resultaten As New List(Of BoekhoudResultaat)

        Dim aankoopmap = Await AankoopmapAsync()
        Dim fout As String = ""
        If aankoopmap = "" OrElse Not Directory.Exists(aankoopmap) Then
            fout = $"De map voor aankoopfacturen bestaat niet: '{aankoopmap}' (purchase_path in de systeemdatabase)."
        End If

        Dim administraties = inst.Administraties()
        Dim n = 0
        For Each p In aankopen
            If annuleer.IsCancellationRequested Then Exit For
            n += 1
            voortgang?.Report($"{n}/{aankopen.Count}: {p.Factuurnummer}")
            Dim r As New BoekhoudResultaat With {.Sleutel = p.ExternId, .Soort = If(p.IsCreditnota, 2, 1)}
            Try
                ' het boekstuk is bij het lezen van de aankopen als JSON meegegeven
                Dim json As String = Nothing
                ' Without `Extra("boekstuk")`, e.g. a purchase not loaded by `AankopenAsync`, this
                ' stays Nothing.
                Dim boekstuk = If(p.Extra.TryGetValue("boekstuk", json), ExactBoekstuk.VanJson(json), Nothing)
                ' `Exit Try` still reaches `resultaten.Add`, so the purchase is reported with this
                ' message.
                If fout <> "" Then r.Melding = fout : Exit Try
                If boekstuk Is Nothing Then r.Melding = "Geen gegevens van Exact bij deze aankoop: laad de aankopen opnieuw." : Exit Try

                Dim temp = Path.Combine(aankoopmap, "temp")
                Directory.CreateDirectory(temp)
                ' Attachment failures don't stop booking; they are appended to the message below.
                Dim fouten = Await HaalBijlagenAsync(boekstuk, temp, annuleer)

                ' Falls back to the first line's division when the entry itself has none.
                Dim divisie = If(boekstuk.Divisie = "", If(boekstuk.Regels.FirstOrDefault()?.Divisie, ""), boekstuk.Divisie)
                ' The prefix is empty unless the division is an administration configured with
                ' one.
                Dim opties As New ExactAankoopOpties With {
                   .Prefix = If(administraties.FirstOrDefault(Function(x) x.Divisie = divisie)?.Prefix, ""),
                   .HoofdDivisie = inst.Divisie,
                   .BestelbonKoppelen = inst.BestelbonKoppelen,
                   .Goedkeurder2 = inst.Goedkeurder2}

                r = Await New ExactAankopen(Ctx.Db, Wie).BoekInAsync(boekstuk, aankoopmap, opties, annuleer)
                r.Sleutel = p.ExternId
                If fouten.Count > 0 Then r.Melding &= " (bijlagen: " & String.Join("; ", fouten) & ")"
            Catch ex As OperationCanceledException When annuleer.IsCancellationRequested
                r.Ok = False : r.Melding = "Afgebroken."
            Catch ex As Exception
                r.Ok = False : r.Melding = "Fout: " & ex.Message
            End Try
            resultaten.Add(r)
        Next
        Return resultaten
    End Function

    ''' <summary>De PDF-bijlage per boekstuk, onthouden bij het lezen van de aankopen.</summary>
    Private Shared ReadOnly PdfBijBoekstuk As New ConcurrentDictionary(Of String, (Divisie As String, Bijlage As ExactBijlage))(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' `externId` must be a GUID. Sources are tried in order: a file already in the temp folder,
    ''' the PDF remembered by `AankopenAsync`, and finally a search through every administration. A
    ''' download is kept in the temp folder when the purchase folder exists, so the next call reads
    ''' it from disk.
    ''' </summary>
    Public Overrides Async Function AankoopPdfAsync(externId As String, annuleer As Threading.CancellationToken) As Task(Of Byte())

        Dim boekstukId As Guid
        If Not Guid.TryParse(externId, boekstukId) Then Return Nothing
        Dim aankoopmap = Await AankoopmapAsync()
        Dim temp = If(aankoopmap = "", "", Path.Combine(aankoopmap, "temp"))
        ' Found by the external Id and the .pdf extension in the temp folder.
        Dim oud = If(temp = "", "", ExactAankopen.ZoekBestand(temp, externId, ".pdf"))
        If oud <> "" Then Return File.ReadAllBytes(oud)
        ' eerst het geheugen, anders de administraties in Exact doorzoeken
        Dim gevonden As (Divisie As String, Bijlage As ExactBijlage) = Nothing
        If Not PdfBijBoekstuk.TryGetValue(externId, gevonden) Then
            For Each admin In Instellingen.Administraties()
                ' The document is found through the transaction entry ID; administrations without
                ' one are skipped.
                Dim groep = Await Api.LijstAsync(Api.Url(admin.Divisie, $"bulk/Documents/Documents?$filter=FinancialTransactionEntryID eq guid'{boekstukId}'&$select=ID"), annuleer)
                If groep.Count = 0 Then Continue For
                Dim bijlagen = Await Api.LijstAsync(Api.Url(admin.Divisie, $"documents/DocumentAttachments?$filter=Document eq guid'{ExactJson.Tekst(groep(0), "ID")}'"), annuleer)
                Dim gevonden1 = bijlagen.Select(AddressOf ExactBijlage.Uit).FirstOrDefault(Function(x) x.Bestandsnaam.EndsWith(".pdf", StringComparison.OrdinalIgnoreCase) AndAlso x.Url <> "")
                If gevonden1 IsNot Nothing Then gevonden = (admin.Divisie, gevonden1) : Exit For
            Next
            ' A default tuple has no attachment, so no PDF was found anywhere.
            If gevonden.Bijlage Is Nothing Then Return Nothing
        End If
        Dim url = gevonden.Bijlage.Url
        Dim bytes = Await Api.BytesAsync(url & If(url.Contains("?"), "&Download=1", "?Download=1"), annuleer)
        If bytes IsNot Nothing AndAlso temp <> "" AndAlso Directory.Exists(aankoopmap) Then
            Try
                Directory.CreateDirectory(temp)
                Dim naam = Path.Combine(temp, ExactAankopen.TempNaam(externId, gevonden.Bijlage.Bestandsnaam))
                ' An existing file is kept as it is.
                If Not File.Exists(naam) Then File.WriteAllBytes(naam, bytes)
            Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException
                ' niet bewaard: volgende keer opnieuw uit Exact
            End Try
        End If
        Return bytes
    End Function

#End Region

#Region "Openstaand"

    ''' <summary>
    ''' Reads receivables from Exact since the start date and gives each one the matching local
    ''' invoice number and kind where the digits match. `Saldo` is 0 when Exact marks the item fully
    ''' paid, otherwise the full amount.
    ''' </summary>
    Public Overrides Async Function OpenstaandAsync(annuleer As Threading.CancellationToken) As Task(Of List(Of PakketOpenPost))
        Dim inst = Instellingen
        If inst.Divisie = "" Then Throw New ExactFout("Vul de divisie van Exact in.", 0)

        Dim vanaf As DateTime
        ' An unreadable start date falls back to one year ago.
        If Not Date.TryParseExact(inst.Startdatum, "yyyyMMdd", CultureInfo.InvariantCulture, DateTimeStyles.None, vanaf) Then vanaf = Date.Today.AddYears(-1)
        ' de debiteuren in Exact vanaf de startdatum
        Dim rijen = Await Api.LijstAsync(Api.Url(inst.Divisie,
            "bulk/Cashflow/Receivables?$select=Document,EntryDate,EntryID,AmountDC,InvoiceNumber,EntryNumber,Journal,AccountName,AccountCode,DueDate,InvoiceDate,InvoiceNumber,IsFullyPaid,DocumentSubject,YourRef,OrderNumber,ID" &
            $"&$filter=EntryDate ge datetime'{vanaf.ToString("yyyy-MM-ddTHH:mm:ss", CultureInfo.InvariantCulture)}'"), annuleer)

        ' de facturen in TALTENIX, om het nummer en de soort te vinden
        Dim paar As List(Of (Id As String, Type As Integer))
        Using db = Await Ctx.Db.OpenAsync(annuleer)
            ' The lowest company id counts as the default company; with an empty table,
            ' `If(standaard, 1)` makes it 1.
            Dim standaard = Await db.ExecuteScalarAsync(Of Integer?)("SELECT MIN(id) FROM TALTENIX.invoice_companies")
            ' Active invoices and credit notes from one year before the start date, belonging to
            ' this company, plus unassigned invoices when this company is the default.
            Dim open As IEnumerable(Of (Id As String, Type As Integer)) = Await db.QueryAsync(Of (Id As String, Type As Integer))(New CommandDefinition("
SELECT LTRIM(RTRIM(i.id)), ISNULL(i.type, 1) FROM TALTENIX.invoice AS i
WHERE ISNULL(i.fl_active, 0) <> 0 AND ISNULL(i.type, 1) IN (1, 2) AND i.[date] >= DATEADD(year, -1, @sinds)
  AND (ISNULL(i.invoice_company, 0) = @bedrijf OR (ISNULL(i.invoice_company, 0) = 0 AND @standaard = 1))",
                New With {.sinds = vanaf, .bedrijf = Ctx.Koppeling.Bedrijf, .standaard = If(Ctx.Koppeling.Bedrijf = If(standaard, 1), 1, 0)}, Nothing, Nothing, Nothing, CommandFlags.Buffered, annuleer))
            paar = open.ToList
        End Using
        ' Keyed by digits only, so Exact's numeric invoice number meets a local id with letters or
        ' separators; several local ids can share one key.
        Dim bijNummer = paar.Where(Function(x) ExactJson.Cijfers(x.Id) <> "").GroupBy(Function(x) ExactJson.Cijfers(x.Id)).ToDictionary(Function(x) x.Key, Function(x) x.ToList)
        ' Credit notes are recognized by journal only when their journal is set and differs from
        ' the sales journal.
        Dim creditnotas = If(inst.DagboekCN <> "" AndAlso inst.DagboekCN <> inst.Dagboek, inst.DagboekCN, "")

        Dim lijst As New List(Of PakketOpenPost)
        For Each rij In rijen
            ' Falls back to the order number when the invoice number has no digits.
            Dim nummer = ExactJson.Cijfers(ExactJson.Tekst(rij, "InvoiceNumber"))
            If nummer = "" Then nummer = ExactJson.Cijfers(ExactJson.Tekst(rij, "OrderNumber"))
            Dim dagboek = ExactJson.Tekst(rij, "Journal").Trim()
            Dim soort = If(creditnotas <> "" AndAlso dagboek = creditnotas, 2, 1)
            Dim uidTaltenix = nummer
            Dim andereZijde As List(Of (Id As String, Type As Integer)) = Nothing
            ' A local invoice of the same kind is preferred, otherwise the first one with those
            ' digits; the local id and kind then replace Exact's.
            If nummer <> "" AndAlso bijNummer.TryGetValue(nummer, andereZijde) Then
                ' zelfde soort eerst, anders de eerste
                Dim treffer = andereZijde.FirstOrDefault(Function(x) x.Type = soort)
                If treffer.Id Is Nothing Then treffer = andereZijde(0)
                uidTaltenix = treffer.Id
                soort = treffer.Type
            End If
            ' The amount is made positive, so a credit note shows as a positive number of kind 2.
            Dim bedrag = Math.Abs(Convert.ToDouble(ExactJson.Getal(rij, "AmountDC").GetValueOrDefault()))
            lijst.Add(New PakketOpenPost With {
                .Factuurnummer = uidTaltenix,
                .Soort = soort,
                .Klant = ExactJson.Tekst(rij, "AccountName"),
                .Bedrag = bedrag,
                .Saldo = If(ExactJson.JaNee(rij, "IsFullyPaid"), 0, bedrag),
                .Vervaldatum = ExactJson.Datum(rij, "DueDate")
            })
        Next
        Return lijst
    End Function

#End Region

#Region "Verkocht"

    ''' <summary>De verkoopfacturen of verkoopboekingen in Exact tussen twee datums, met de klantcode.</summary>
    Public Overrides Async Function VerkoopInPakketAsync(van As Date, tot As Date, annuleer As Threading.CancellationToken) As Task(Of List(Of PakketVerkoop))
        ' Lists sales in Exact between two dates inclusive (the filter ends before the day after
        ' `tot`). It reads invoices or entries depending on the setting and keeps only rows from
        ' the configured journals, or all rows when none are configured. Customer codes are then
        ' added with batched account queries.
        Dim inst = Instellingen
        If inst.Divisie = "" Then Throw New ExactFout("Vul de divisie van Exact in.", 0)
        Dim datumTekst = Function(x As Date) x.ToString("yyyy-MM-ddTHH:mm:ss", CultureInfo.InvariantCulture)
        ' `inst(1)` and `inst(2)` are the journals for invoices and credit notes; empty ones are
        ' left out.
        Dim ccDagboeken As New HashSet(Of String)({inst(1), inst(2)}.Where(Function(x) x <> ""), StringComparer.OrdinalIgnoreCase)
        Dim boeking = inst.Verkoopboeking
        ' de boekdatum bij de boeking, de factuurdatum bij de factuur
        Dim pad = If(boeking,
            "salesentry/SalesEntries?$select=EntryID,EntryNumber,InvoiceNumber,Type,EntryDate,AmountDC,VATAmountDC,Customer,CustomerName,Journal,YourRef" & $"&$filter=EntryDate ge datetime'{datumTekst(van.Date)}' and EntryDate lt datetime'{datumTekst(tot.Date.AddDays(1))}'",
            "salesinvoice/SalesInvoices?$select=InvoiceID,InvoiceNumber,Type,InvoiceDate,AmountDC,VATAmountDC,InvoiceTo,InvoiceToName,Status,Journal" & $"&$filter=InvoiceDate ge datetime'{datumTekst(van.Date)}' and InvoiceDate lt datetime'{datumTekst(tot.Date.AddDays(1))}'")
        Dim rijen = Await Api.LijstAsync(Api.Url(inst.Divisie, pad), annuleer)

        Dim lijst As New List(Of PakketVerkoop)
        Dim relaties As New Dictionary(Of PakketVerkoop, String)  ' de GUID van de relatie, voor de code erbij
        For Each rij In rijen
            Dim dagboek = ExactJson.Tekst(rij, "Journal").Trim()
            If ccDagboeken.Count > 0 AndAlso Not ccDagboeken.Contains(dagboek) Then Continue For
            Dim exactType = Convert.ToInt32(ExactJson.Getal(rij, "Type").GetValueOrDefault())
            Dim vk As New PakketVerkoop With {
                .Dagboek = dagboek,
                .Incl = ExactStekker.AlsDouble(ExactJson.Getal(rij, "AmountDC")),
                .Btw = ExactStekker.AlsDouble(ExactJson.Getal(rij, "VATAmountDC"))
            }
            If boeking Then
                vk.Nummer = ExactJson.Tekst(rij, "InvoiceNumber")
                ' When the invoice number has no digits, the entry number is shown instead.
                If ExactJson.Cijfers(vk.Nummer) = "" Then vk.Nummer = ExactJson.Tekst(rij, "EntryNumber")  ' het boekstuknummer
                ' Entry type 20 maps to 1, type 21 to 2, anything else to 0.
                vk.Soort = If(exactType = 21, 2, If(exactType = 20, 1, 0))
                vk.Datum = ExactJson.Datum(rij, "EntryDate")
                vk.Klant = ExactJson.Tekst(rij, "CustomerName")
                vk.Status = "Verwerkt"
                vk.ExternId = ExactJson.Tekst(rij, "EntryID")
                relaties(vk) = ExactJson.Tekst(rij, "Customer")
            Else
                vk.Nummer = ExactJson.Tekst(rij, "InvoiceNumber")
                ' Invoice types 8020 and 8023 map to 1, types 8021 and 8024 to 2, anything else to
                ' 0.
                vk.Soort = If(exactType = 8021 OrElse exactType = 8024, 2, If(exactType = 8020 OrElse exactType = 8023, 1, 0))
                vk.Datum = ExactJson.Datum(rij, "InvoiceDate")
                vk.Klant = ExactJson.Tekst(rij, "InvoiceToName")
                ' Status 50 shows as processed, every other status as concept.
                vk.Status = If(Convert.ToInt32(ExactJson.Getal(rij, "Status").GetValueOrDefault()) = 50, "Verwerkt", "Concept")
                vk.ExternId = ExactJson.Tekst(rij, "InvoiceID")
                relaties(vk) = ExactJson.Tekst(rij, "InvoiceTo")
            End If

            ' Only the day is kept.
            If vk.Datum IsNot Nothing Then vk.Datum = vk.Datum.Value.Date
            lijst.Add(vk)
        Next

        ' de klantcode per relatie, per 20 opgevraagd
        Dim guids = relaties.Values.Where(AddressOf ExactVerkoop.IsGuid).Distinct(StringComparer.OrdinalIgnoreCase).ToList
        Dim codes As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        ' Queried 20 at a time with an OR filter; e.g. 45 customers take three queries of 20, 20
        ' and 5.
        For i = 0 To guids.Count - 1 Step 20
            Dim lijstjes = guids.Skip(i).Take(20).Select(Function(x) $"ID eq guid'{x}'")
            For Each rel In Await Api.LijstAsync(Api.Url(inst.Divisie, $"crm/Accounts?$select=ID,Code&$filter={String.Join(" or ", lijstjes)}"), annuleer)
                codes(ExactJson.Tekst(rel, "ID")) = ExactJson.Tekst(rel, "Code").Trim()
            Next
        Next
        For Each paar In relaties
            Dim code As String = Nothing
            ' Sales whose customer is missing from the answer keep no code.
            If codes.TryGetValue(paar.Value, code) Then paar.Key.KlantCode = code
        Next
        Return lijst
    End Function

#End Region

End Class
End Namespace
