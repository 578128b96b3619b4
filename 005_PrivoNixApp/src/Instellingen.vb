Imports System.IO
Imports System.Text.Json
Imports System.Security.Cryptography
Imports System.Text
Imports Microsoft.Data.SqlClient

''' <summary>
''' Aanmeldgegevens voor de database, opgeslagen als JSON in %AppData%\PrivoNix.
''' Bij het eerste gebruik bestaat het bestand niet en is <see cref="Huidig"/>
''' nog niet ingesteld. Het wachtwoord wordt versleuteld bewaard met Windows
''' DPAPI, gekoppeld aan de aangemelde Windows-gebruiker.
''' </summary>
Public Class Instellingen
    Public Property Server As String = ""
    Public Property Database As String = ""
    Public Property WindowsAanmelding As Boolean = True
    Public Property SqlGebruiker As String = ""

    Public Property SqlWachtwoordVersleuteld As String = ""

    ''' <summary>Naam van de systeemdatabase.</summary>
    Public Property SysteemDatabase As String = ""

    ''' <summary>Laatst gebruikte login, onthouden.</summary>
    Public Property LaatsteLogin As String = ""

    ''' <summary>Map met layout-sjablonen.</summary>
    Public Property LayoutMap As String = ""

    ''' <summary>
    ''' Aanmeldgegevens van de PEPPOL-koppeling. De aanmelding wordt versleuteld
    ''' bewaard (DPAPI). Leeg = Peppol niet gekoppeld.
    ''' </summary>
    Public Property PeppolUrl As String = ""
    Public Property PeppolAanmeldingVersleuteld As String = ""

    ''' <summary>
    ''' Aanmeldgegevens van de TaltenixMobile-service. Sleutel en wachtwoord worden
    ''' versleuteld bewaard.
    ''' </summary>
    Public Property TaltenixMobileUrl As String = ""
    Public Property TaltenixMobileBedrijf As String = ""
    Public Property TaltenixMobileGebruiker As String = ""
    Public Property TaltenixMobileSleutelVersleuteld As String = ""
    Public Property TaltenixMobileWachtwoordVersleuteld As String = ""
    ''' <summary>
    ''' Adressen van ErpExport.ashx (planning en tikkingen) en van Tekenen.ashx (digitaal tekenen)
    ''' op de TaltenixMobile-server. Leeg = het vaste adres in de code.
    ''' </summary>
    Public Property TaltenixMobileExportUrl As String = ""
    Public Property TekenenUrl As String = ""

    ''' <summary>
    ''' Adressen van de diensten buiten het ERP: VIES (tot en met /rest-api) en de map met de
    ''' indexbestanden van de FOD Economie. Leeg = het vaste adres in de code.
    ''' </summary>
    Public Property ViesUrl As String = ""
    Public Property IndexenUrl As String = ""

    ''' <summary>
    ''' De cloud-database (Azure SQL). CloudServer/Database leeg = niet gebruikt.
    ''' Het wachtwoord wordt onder Windows versleuteld bewaard (DPAPI);
    ''' <see cref="CloudConnectionString"/> geeft de verbindingsreeks.
    ''' </summary>
    Public Property CloudServer As String = ""
    Public Property CloudDatabase As String = ""
    Public Property CloudWindowsAanmelding As Boolean
    Public Property CloudGebruiker As String = ""
    Public Property CloudWachtwoordVersleuteld As String = ""

    ''' <summary>
    ''' True = gegevens via de webservice (eindpunt) naar de cloud, zonder rechtstreekse
    ''' verbinding met de databank. False = rechtstreeks op de databank.
    ''' </summary>
    Public Property CloudViaEindpunt As Boolean

    ''' <summary>Of de taltenix-mobile kolom op het planbord zichtbaar is.</summary>
    Public Property PlanbordTaltenixMobile As Boolean

    ''' <summary>
    ''' Of de automatisaties uitgevoerd worden; de gebruiker kan ze pauzeren.
    ''' Onthouden per profiel (zie <see cref="BewaarAutomatisaties"/>).
    ''' </summary>
    Public Property AutomatisatiesUitvoeren As Boolean

    ' Where SqlEigenKnoppen's and KnopDiensten' LokaalHttpToegestaan come from, per computer.
    ''' <summary>Of eigen knoppen een webhook met http:// naar deze computer (127.0.0.1, localhost) mogen sturen.</summary>
    Public Property LokaalHttpToegestaan As Boolean

    ''' <summary>
    ''' HubSpot, per bedrijf (server + database): ieder bedrijf heeft een eigen
    ''' aanmelding. De token wordt onder Windows versleuteld bewaard.
    ''' </summary>
    Public Class HubspotBedrijf
        Public Property Aan As Boolean
        Public Property TokenVersleuteld As String = ""
    End Class
    Public Property HubspotPerBedrijf As Dictionary(Of String, HubspotBedrijf) = New Dictionary(Of String, HubspotBedrijf)
    ''' <summary>Adres van de HubSpot-API; leeg: api.hubapi.com.</summary>
    Public Property HubspotUrl As String = ""

    ''' <summary>De vlakke HubSpot-velden van vroeger; bij het laden overgezet naar <see cref="HubspotPerBedrijf"/>.</summary>
    Public Property HubspotAan As Boolean
    Public Property HubspotTokenVersleuteld As String = ""

    ''' <summary>De sleutel (server|database) waaraan een HubSpot-aanmelding hangt.</summary>
    Public Shared Function BedrijfSleutel(serverNaam As String, databaseNaam As String) As String
        Return $"{If(serverNaam, "").Trim()}|{If(databaseNaam, "").Trim()}".ToLowerInvariant()
    End Function

    ''' <summary>De HubSpot-aanmelding van het huidige bedrijf.</summary>
    Public Function Hubspot() As HubspotBedrijf
        Dim h As HubspotBedrijf = Nothing
        If HubspotPerBedrijf IsNot Nothing AndAlso HubspotPerBedrijf.TryGetValue(BedrijfSleutel(Server, Database), h) AndAlso h IsNot Nothing Then Return h
        Return New HubspotBedrijf()
    End Function
    Public Function HubspotToken() As String
        Return Ontsleutel(Hubspot().TokenVersleuteld)
    End Function

    ''' <summary>Het vlakke HubSpot-veld van vroeger (een bedrijf lang) over in de profielstructuur.</summary>
    Private Sub ZetOudHubspotOver()
        If HubspotPerBedrijf Is Nothing Then HubspotPerBedrijf = New Dictionary(Of String, HubspotBedrijf)
        If HubspotTokenVersleuteld <> "" OrElse HubspotAan Then
            Dim sleutel = BedrijfSleutel(Server, Database)
            If Not HubspotPerBedrijf.ContainsKey(sleutel) Then HubspotPerBedrijf(sleutel) = New HubspotBedrijf With {.Aan = HubspotAan, .TokenVersleuteld = HubspotTokenVersleuteld}
            HubspotAan = False
            HubspotTokenVersleuteld = ""
        End If
    End Sub

    ''' <summary>Slack: een persoonlijke token en een webhook-URL, beide per gebruiker.</summary>
    Public Property SlackAan As Boolean
    Public Property SlackTokenVersleuteld As String = ""
    Public Property SlackWebhookVersleuteld As String = ""
    ''' <summary>Adres van Slack (Web-API onder api/, webhooks onder hooks/); leeg: slack.com.</summary>
    Public Property SlackUrl As String = ""
    Public Function SlackToken() As String
        Return If(SlackTokenVersleuteld <> "", Ontsleutel(SlackTokenVersleuteld), "")
    End Function
    Public Function SlackWebhook() As String
        Return If(SlackWebhookVersleuteld <> "", Ontsleutel(SlackWebhookVersleuteld), "")
    End Function

    ''' <summary>De gekozen weergave: "Licht", "Donker" of "Automatisch".</summary>
    Public Property Weergave As String = "Licht"

    ''' <summary>Het laatst zichtbare paneel per soort onderdeel.</summary>
    Public Property OpenPaneel As Dictionary(Of String, String) = New Dictionary(Of String, String)
    Public Shared Sub BewaarOpenPaneel(soort As String, paneel As String)
        Huidig.OpenPaneel(soort) = paneel
        Try
            Dim bewaard As Instellingen = If(System.IO.File.Exists(Pad), JsonSerializer.Deserialize(Of Instellingen)(File.ReadAllText(Pad)), Nothing)
            If bewaard Is Nothing Then Return
            If bewaard.OpenPaneel Is Nothing Then bewaard.OpenPaneel = New Dictionary(Of String, String)
            bewaard.OpenPaneel(soort) = paneel
            bewaard.Bewaar()
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' De rechtstreekse verbindingsreeks naar de cloud; via het eindpunt lege tekst,
    ''' dan komt er geen rechtstreekse databank-verbinding.
    ''' </summary>
    Public Function CloudRechtstreeks() As String
        Return If(Not CloudViaEindpunt, CloudConnectionString(), "")
    End Function

    Public Function CloudConnectionString() As String
        If CloudServer = "" OrElse CloudDatabase = "" Then Return ""
        Dim b As New Microsoft.Data.SqlClient.SqlConnectionStringBuilder With {
            .DataSource = CloudServer, .InitialCatalog = CloudDatabase, .Encrypt = SqlConnectionEncryptOption.Mandatory, .TrustServerCertificate = False, .ConnectTimeout = 15}
        If CloudWindowsAanmelding Then
            b.IntegratedSecurity = True
        Else
            b.UserID = CloudGebruiker
            b.Password = Ontsleutel(CloudWachtwoordVersleuteld)
        End If
        Return b.ConnectionString
    End Function

    ''' <summary>De reeds geladen instellingen van de lopende sessie.</summary>
    Public Shared Property Huidig As New Instellingen

    ''' <summary>
    ''' Het actieve aanmeldprofiel: de instellingen worden in een eigen bestand per
    ''' profiel bewaard; leeg houdt de gedeelde instellingen.
    ''' </summary>
    Public Shared Property Profiel As String = ""
    Private Shared ReadOnly Property Map As String
        Get
            Return System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "PrivoNix")
        End Get
    End Property

    Private Shared ReadOnly Property Pad As String
        Get
            Dim p As String = If(Profiel, "")
            Dim veilig As String = New String(p.Where(Function(c) Char.IsLetterOrDigit(c) OrElse c = "-"c OrElse c = "_"c).ToArray())
            Return System.IO.Path.Combine(Map, If(veilig = "", "instellingen.json", $"instellingen-{veilig}.json"))
        End Get
    End Property

    ''' <summary>Pad van een bestand in de vaste map (bv. geschiedenis) - mee met het profiel.</summary>
    Public Shared Function ProfielBestand(basis As String) As String
        Dim p As String = If(Profiel, "")
        Dim veilig As String = New String(p.Where(Function(c) Char.IsLetterOrDigit(c) OrElse c = "-"c OrElse c = "_"c).ToArray())
        Return System.IO.Path.Combine(Map, If(veilig = "", $"{basis}.json", $"{basis}-{veilig}.json"))
    End Function

    ''' <summary>
    ''' De koppelingen (Peppol, mobiele app, Cloud, HubSpot, Slack) leegmaken,
    ''' bv. bij een nieuw profiel.
    ''' </summary>
    Public Sub ZonderKoppelingen()
        PeppolAanmeldingVersleuteld = "" : PeppolUrl = ""
        TaltenixMobileBedrijf = "" : TaltenixMobileGebruiker = "" : TaltenixMobileUrl = ""
        TaltenixMobileSleutelVersleuteld = "" : TaltenixMobileWachtwoordVersleuteld = ""
        CloudServer = "" : CloudDatabase = "" : CloudGebruiker = "" : CloudWachtwoordVersleuteld = ""
        HubspotAan = False : HubspotTokenVersleuteld = "" : HubspotPerBedrijf = New Dictionary(Of String, HubspotBedrijf)
        SlackAan = False : SlackTokenVersleuteld = "" : SlackWebhookVersleuteld = ""
    End Sub

    ''' <summary>Bewaart de instellingen in het bestand van het opgegeven profiel.</summary>
    Public Shared Sub BewaarProfiel(profielNaam As String, inst As Instellingen)
        Dim p As String = If(profielNaam, "")
        Dim veilig As String = New String(p.Where(Function(c) Char.IsLetterOrDigit(c) OrElse c = "-"c OrElse c = "_"c).ToArray())
        Directory.CreateDirectory(Map)
        File.WriteAllText(System.IO.Path.Combine(Map, If(veilig = "", "instellingen.json", $"instellingen-{veilig}.json")), JsonSerializer.Serialize(inst, New JsonSerializerOptions With {.WriteIndented = True}))
    End Sub

    ''' <summary>
    ''' True als er minimaal een server en database zijn opgegeven, met Windows-aanmelding
    ''' of een SQL-gebruiker.
    ''' </summary>
    Public ReadOnly Property IsIngesteld As Boolean
        Get
            Return Server <> "" AndAlso Database <> "" AndAlso (WindowsAanmelding OrElse SqlGebruiker <> "")
        End Get
    End Property

    ''' <summary>Laadt Huidig uit het bestand (leeglaten bij eerste gebruik).</summary>
    Public Shared Sub Laad()
        Try
            If File.Exists(Pad) Then
                Huidig = JsonSerializer.Deserialize(Of Instellingen)(File.ReadAllText(Pad))
            ElseIf Profiel <> "" Then
                ' Een nieuw profiel (plus eigen bestand): de gedeelde instellingen
                ' als uitgangspunt, maar dan altijd gewone (sql)aanmelding.
                Dim basispad = System.IO.Path.Combine(Map, "instellingen.json")
                Huidig = If(File.Exists(basispad), JsonSerializer.Deserialize(Of Instellingen)(File.ReadAllText(basispad)), New Instellingen())
                Huidig.WindowsAanmelding = False
                Huidig.SqlGebruiker = "" : Huidig.SqlWachtwoordVersleuteld = "" : Huidig.SysteemDatabase = ""
                Huidig.ZonderKoppelingen()
            End If
        Catch
            Huidig = New Instellingen()
        End Try
        If Huidig Is Nothing Then Huidig = New Instellingen()
        Huidig.ZetOudHubspotOver()
    End Sub

    ''' <summary>Een onafhankelijke kopie via JSON (voor instellingenvenster).</summary>
    Public Function Kopie() As Instellingen
        Return If(JsonSerializer.Deserialize(Of Instellingen)(JsonSerializer.Serialize(Me)), New Instellingen())
    End Function

    Public Sub Bewaar()
        Directory.CreateDirectory(Path.GetDirectoryName(Pad))
        File.WriteAllText(Pad, JsonSerializer.Serialize(Me, New JsonSerializerOptions With {.WriteIndented = True}))
    End Sub

    ''' <summary>Bewaart deze instellingen en maakt ze de huidige.</summary>
    Public Sub Opslaan()
        Bewaar()
        Huidig = Me
    End Sub

    ''' <summary>
    ''' True als deze instellingen de database bereiken en die de tabel heeft; lukt de verbinding
    ''' niet, dan False.
    ''' </summary>
    Public Function BestaatAlsDatabaseEnTabel(tabel As String) As Boolean
        Try
            Using verbinding As New SqlConnection(ConnectionString())
                verbinding.Open()
                Using opdracht As New SqlCommand("SELECT CASE WHEN OBJECT_ID(@tabel) IS NULL THEN 0 ELSE 1 END", verbinding)
                    opdracht.Parameters.AddWithValue("@tabel", tabel)
                    Return CInt(opdracht.ExecuteScalar()) = 1
                End Using
            End Using
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Onthoudt alleen de laatst gebruikte login. In-place bijgewerkt (zonder de
    ''' overige instellingen te herscheppen) zodat alleen LaatsteLogin wijzigt.
    ''' </summary>
    Public Shared Sub BewaarLaatsteLogin(login As String)
        Huidig.LaatsteLogin = login
        Try
            Dim bewaard = If(File.Exists(Pad), JsonSerializer.Deserialize(Of Instellingen)(File.ReadAllText(Pad)), Nothing)
            If bewaard Is Nothing Then Return
            bewaard.LaatsteLogin = login
            bewaard.Bewaar()
        Catch
        End Try
    End Sub

    ''' <summary>De gebruiker kan de automatisaties pauzeren; onthouden, op dit profiel.</summary>
    Public Shared Sub BewaarAutomatisaties(aan As Boolean)
        Huidig.AutomatisatiesUitvoeren = aan
        Try
            Dim bewaard = If(File.Exists(Pad), JsonSerializer.Deserialize(Of Instellingen)(File.ReadAllText(Pad)), Nothing)
            If bewaard Is Nothing Then Return
            bewaard.AutomatisatiesUitvoeren = aan
            bewaard.Bewaar()
        Catch
        End Try
    End Sub

    ''' <summary>De HTML van de handtekening onder iedere uitgaande e-mail (Opties).</summary>
    Public Property Handtekening As String = ""
    Public Shared Sub BewaarHandtekening(html As String)
        Huidig.Handtekening = If(html, "")
        Try
            Dim bewaard = If(File.Exists(Pad), JsonSerializer.Deserialize(Of Instellingen)(File.ReadAllText(Pad)), Nothing)
            If bewaard Is Nothing Then Return
            bewaard.Handtekening = Huidig.Handtekening
            bewaard.Bewaar()
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' De taal van het programma: 1=Nederlands, 2=Frans; een andere waarde volgt
    ''' de taal van de aangemelde gebruiker.
    ''' </summary>
    Public Property ErpTaal As Integer
    Public Property LaatsteTaal As Integer = 1

    ''' <summary>
    ''' De actieve taal: expliciet gekozen onder Opties, en anders de taal van de
    ''' aangemelde gebruiker.
    ''' </summary>
    Public Shared Function TaalVoor(gebruikerTaal As Integer) As Integer
        If Huidig.ErpTaal = 1 OrElse Huidig.ErpTaal = 2 Then Return Huidig.ErpTaal
        Return If(gebruikerTaal = 2, 2, 1)
    End Function
    Public Shared Sub BewaarTaal(taal As Integer, laatste As Integer)
        Huidig.ErpTaal = taal : Huidig.LaatsteTaal = laatste
        Try
            ' In-place bijwerken (zoals BewaarLaatsteLogin): alleen de taal wijzigt.
            Dim bewaard = If(File.Exists(Pad), JsonSerializer.Deserialize(Of Instellingen)(File.ReadAllText(Pad)), Nothing)
            If bewaard Is Nothing Then Return
            bewaard.ErpTaal = taal : bewaard.LaatsteTaal = laatste : bewaard.Bewaar()
        Catch
        End Try
    End Sub

    ''' <summary>Licht, Donker of Automatisch - onthouden, op dit profiel.</summary>
    Public Shared Sub BewaarWeergave(keuze As String)
        Huidig.Weergave = keuze
        Try
            ' In-place bijwerken: alleen de weergave wijzigt.
            Dim bewaard = If(File.Exists(Pad), JsonSerializer.Deserialize(Of Instellingen)(File.ReadAllText(Pad)), Nothing)
            If bewaard Is Nothing Then Return
            bewaard.Weergave = keuze : bewaard.Bewaar()
        Catch
        End Try
    End Sub

#Region "Wachtwoord"
    Public Sub ZetWachtwoord(wachtwoordTekst As String)
        SqlWachtwoordVersleuteld = If(String.IsNullOrEmpty(wachtwoordTekst), "",
            Convert.ToBase64String(ProtectedData.Protect(Encoding.UTF8.GetBytes(wachtwoordTekst), Nothing, DataProtectionScope.CurrentUser)))
    End Sub

    Private Function Wachtwoord() As String
        If SqlWachtwoordVersleuteld = "" Then Return ""
        Return Encoding.UTF8.GetString(ProtectedData.Unprotect(Convert.FromBase64String(SqlWachtwoordVersleuteld), Nothing, DataProtectionScope.CurrentUser))
    End Function
#End Region

#Region "Peppol-aanmelding"
    Public Sub ZetPeppolAanmelding(url As String)
        PeppolAanmeldingVersleuteld = If(String.IsNullOrWhiteSpace(url), "",
            Convert.ToBase64String(ProtectedData.Protect(Encoding.UTF8.GetBytes(url.Trim()), Nothing, DataProtectionScope.CurrentUser)))
    End Sub

    ''' <summary>Versleutelt een tekst (token) onder Windows (DPAPI).</summary>
    Public Shared Function Versleutel(tekst As String) As String
        If String.IsNullOrEmpty(tekst) Then Return ""
        Return Convert.ToBase64String(ProtectedData.Protect(Encoding.UTF8.GetBytes(tekst), Nothing, DataProtectionScope.CurrentUser))
    End Function

    Public Shared Function Ontsleutel(versleuteld As String) As String
        If String.IsNullOrEmpty(versleuteld) Then Return ""
        Try
            Return Encoding.UTF8.GetString(ProtectedData.Unprotect(Convert.FromBase64String(versleuteld), Nothing, DataProtectionScope.CurrentUser))
        Catch
            Return ""
        End Try
    End Function

    Public Function PeppolAanmelding() As String
        If PeppolAanmeldingVersleuteld = "" Then Return ""
        Try
            Return Encoding.UTF8.GetString(ProtectedData.Unprotect(Convert.FromBase64String(PeppolAanmeldingVersleuteld), Nothing, DataProtectionScope.CurrentUser))
        Catch
            Return ""
        End Try
    End Function

#End Region

    Public Function ConnectionString() As String
        Dim b As New SqlConnectionStringBuilder With {
            .DataSource = Server, .InitialCatalog = Database, .TrustServerCertificate = True,
            .ApplicationName = "PRIVONIX", .ConnectTimeout = 10}

        If WindowsAanmelding Then
            b.IntegratedSecurity = True
        Else
            b.UserID = SqlGebruiker
            b.Password = Wachtwoord()
        End If
        Return b.ConnectionString
    End Function
End Class
