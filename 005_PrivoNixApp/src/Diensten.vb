' Holds one service object per data area, most of them built in the constructor on the single
' TaltenixDatabase, and hands them out through read-only properties. Assigning Gebruiker passes
' the user's name and price-hiding flags on to Database and to the Sql document services, so what
' those services write and show follows the signed-in user. After construction, LaadExtensiesAsync
' has to run once to set KasboekActief, the extension key and KboActief, and to build, keep or
' drop the HubSpot client. Screens are shown through Ga, which sends them to the target window set
' during NieuwVenster, otherwise to the active extra window, otherwise to the main window through
' the Navigeer delegate. GaMetTerug and NeemTerug hand a return screen to the next screen through
' a field that holds a value only while one call runs.
Imports PrivoNix.Afdrukken
Imports PrivoNix.Gebruikers
Imports PrivoNix.Relaties
Imports Avalonia.VisualTree


''' <summary>
''' Holds one instance of every data service, all sharing one TaltenixDatabase. It also holds the
''' signed-in user, the loaded extensions and the window navigation state.
''' </summary>
Public Class Diensten

    ' De centraal gedeelde services worden geopend op deze manier:
    ' 1. het instellingenbestand wordt ingelezen in Instellingen
    ' 2. met deze Instellingen wordt het object Diensten aangemaakt: New Diensten(instellingen)
    ' 3. Diensten geeft toegang tot alle services, bv. Diensten.Relaties

    Private _Database As Data.TaltenixDatabase
    ''' <summary>
    ''' Set once in the constructor and never replaced. Every Sql service below receives this same
    ''' instance, and the Gebruiker setter writes its price-hiding flags onto it.
    ''' </summary>
    Public ReadOnly Property Database As Data.TaltenixDatabase
        Get
            Return _Database
        End Get
    End Property

    ''' <summary>Naam van de bedrijfsdatabank (de database waar per bedrijf alle gegevens uit wordt geopend).
    ''' Het serverdeel wordt dus niet getoond.</summary>
    Public ReadOnly Property Bedrijfsdatabank As String
        Get
            ' Only the catalog part of the connection string is returned. For example, "Data
            ' Source=srv;Initial Catalog=Bedrijf1" gives "Bedrijf1". A connection string that the
            ' builder cannot parse gives the empty string instead of an exception.
            Try : Return New Microsoft.Data.SqlClient.SqlConnectionStringBuilder(Database.ConnectionString).InitialCatalog : Catch : Return "" : End Try
        End Get
    End Property

    Private _Aanmelding As Aanmelding.IAanmelding
    Public ReadOnly Property Aanmelding As Aanmelding.IAanmelding
        Get
            Return _Aanmelding
        End Get
    End Property

    Private _Relaties As Relaties.IRelaties
    Public ReadOnly Property Relaties As IRelaties
        Get
            Return _Relaties
        End Get
    End Property

    Private _RelatieGroepen As IRelatieGroepen
    Public ReadOnly Property RelatieGroepen As IRelatieGroepen
        Get
            Return _RelatieGroepen
        End Get
    End Property

    Private _RelatieDetails As IRelatieDetails
    Public ReadOnly Property RelatieDetails As IRelatieDetails
        Get
            Return _RelatieDetails
        End Get
    End Property

    Private _Relatiedocumenten As IRelatiedocumenten
    Public ReadOnly Property Relatiedocumenten As IRelatiedocumenten
        Get
            Return _Relatiedocumenten
        End Get
    End Property

    Private _Bedrijfsgegevens As Relaties.IBedrijfsgegevens
    Public ReadOnly Property Bedrijfsgegevens As IBedrijfsgegevens
        Get
            Return _Bedrijfsgegevens
        End Get
    End Property
    Private _Artikelen As Documenten.IArtikelen
    Public ReadOnly Property Artikelen As Documenten.IArtikelen
        Get
            Return _Artikelen
        End Get
    End Property

    Private _Leveringsbonnen As Documenten.ILeveringsbonnen
    Public ReadOnly Property Leveringsbonnen As Documenten.ILeveringsbonnen
        Get
            Return _Leveringsbonnen
        End Get
    End Property

    Private _Facturen As Documenten.IFacturen
    Public ReadOnly Property Facturen As Documenten.IFacturen
        Get
            Return _Facturen
        End Get
    End Property

    Private _Werkbonnen As Documenten.IWerkbonnen
    Public ReadOnly Property Werkbonnen As Documenten.IWerkbonnen
        Get
            Return _Werkbonnen
        End Get
    End Property

    Private _Verkoopoffertes As Documenten.IVerkoopoffertes
    Public ReadOnly Property Verkoopoffertes As Documenten.IVerkoopoffertes
        Get
            Return _Verkoopoffertes
        End Get
    End Property

    Private _Prijsafspraken As Documenten.IPrijsafspraken
    Public ReadOnly Property Prijsafspraken As Documenten.IPrijsafspraken
        Get
            Return _Prijsafspraken
        End Get
    End Property

    Private _Orderbevestigingen As Documenten.IOrderbevestigingen
    Public ReadOnly Property Orderbevestigingen As Documenten.IOrderbevestigingen
        Get
            Return _Orderbevestigingen
        End Get
    End Property

    ''' <summary>
    ''' Typed as IOrderbevestigingen and built from the same SqlOrderbevestigingen class as
    ''' Orderbevestigingen. The constructor passes True as the second argument instead of False, and
    ''' that argument is the only difference.
    ''' </summary>
    Private _Werkvoorbereidingen As Documenten.IOrderbevestigingen
    Public ReadOnly Property Werkvoorbereidingen As Documenten.IOrderbevestigingen
        Get
            Return _Werkvoorbereidingen
        End Get
    End Property

    Private _Dossiers As Dossiers.IDossiers
    Public ReadOnly Property Dossiers As Dossiers.IDossiers
        Get
            Return _Dossiers
        End Get
    End Property

    Private _Projecten As Projecten.IProjecten
    Public ReadOnly Property Projecten As Projecten.IProjecten
        Get
            Return _Projecten
        End Get
    End Property

    Private _Vorderingen As Projecten.IVorderingen
    Public ReadOnly Property Vorderingen As Projecten.IVorderingen
        Get
            Return _Vorderingen
        End Get
    End Property

    Private _Onderaanneming As Projecten.IOnderaanneming
    Public ReadOnly Property Onderaanneming As Projecten.IOnderaanneming
        Get
            Return _Onderaanneming
        End Get
    End Property

    Private _Kasboek As Documenten.IKasboek
    Public ReadOnly Property Kasboek As Documenten.IKasboek
        Get
            Return _Kasboek
        End Get
    End Property

    ''' <summary>Of de kasboek-module actief is. Wordt gezet bij het laden van de extensies.</summary>
    Public Property KasboekActief As Boolean

    Private _Kbo As Kbo.IKbo
    Public ReadOnly Property Kbo As Kbo.IKbo
        Get
            Return _Kbo
        End Get
    End Property

    ''' <summary>
    ''' Set by LaadExtensiesAsync. It is True only when the loaded key holds the "KBO" extension and
    ''' Kbo.InstellingenAsync reports Aan; any exception there leaves it False.
    ''' </summary>
    Public Property KboActief As Boolean

    Private _Favorieten As Favorieten.IFavorieten
    ''' <summary>Lijst met sterren voor bestaande en nog niet aangemaakte relaties.</summary>
    Public ReadOnly Property Favorieten As Favorieten.IFavorieten
        Get
            Return _Favorieten
        End Get
    End Property

    ''' <summary>De geladen extensiesleutel, of <c>Nothing</c> als er geen (geldige) sleutel is.
    ''' Lees de sleutel met <see cref="LaadExtensiesleutelAsync"/>, vaak al bij de opstart, zodat menu's hierop kunnen reageren.</summary>
    Public Property Extensiesleutel As Extensies.Extensiesleutel

    ''' <summary>Reden waarom er geen sleutel geladen is. Empty = er was geen sleutel ingesteld in het systeem.</summary>
    Public Property ExtensiesleutelReden As String = ""

    ''' <summary>Kijkt na of de geladen sleutel de extensie met deze code bevat.</summary>
    Public Function HeeftExtensie(code As String) As Boolean
        ' With no loaded key every code gives False. The key stays Nothing until
        ' LaadExtensiesleutelAsync has read one that passes both Lees and Geldig.
        Return Extensiesleutel IsNot Nothing AndAlso Extensiesleutel.HeeftExtensie(code)
    End Function

    Private _Onderhoud As Onderhoud.IOnderhoud
    Public ReadOnly Property Onderhoud As Onderhoud.IOnderhoud
        Get
            Return _Onderhoud
        End Get
    End Property

    Private _Zoekbalk As Zoeken.IZoekbalk
    ''' <summary>Lijst met de zoekopdrachten.</summary>
    Public ReadOnly Property Zoekbalk As Zoeken.IZoekbalk
        Get
            Return _Zoekbalk
        End Get
    End Property

    Private _Offertes As Offertes.IOffertes
    ''' <summary>Interface voor de uitgeprijsde verkoopoffertes.</summary>
    Public ReadOnly Property Offertes As Offertes.IOffertes
        Get
            Return _Offertes
        End Get
    End Property

    Private _Bloklijsten As Offertes.IBloklijsten
    ''' <summary>Alle bloklijsten en hun artikels.</summary>
    Public ReadOnly Property Bloklijsten As Offertes.IBloklijsten
        Get
            Return _Bloklijsten
        End Get
    End Property

    ''' <summary>
    ''' Nothing whenever no HubSpot token applies. The constructor builds it from the local
    ''' settings, and LaadExtensiesAsync later rebuilds or drops it once the company setting is
    ''' known.
    ''' </summary>
    Private _hubspot As PrivoNix.Relaties.IHubspot
    ''' <summary>
    ''' The HubSpot client gets a lambda that reads this field each time it needs the token.
    ''' LaadExtensiesAsync compares each newly found token against this field to decide whether a
    ''' new client is needed.
    ''' </summary>
    Private _hubspotToken As String = ""
    ''' <summary>HubSpot CRM-koppeling. <c>Nothing</c> als de koppeling uitstaat.</summary>
    Public ReadOnly Property Hubspot As IHubspot
        Get
            Return _hubspot
        End Get
    End Property

    ''' <summary>True als de HubSpot-instelling uit de bedrijfsdatabase komt.</summary>
    Public Property HubspotVanBedrijf As Boolean

    Private _Bedrijfsinstellingen As Beheer.IBedrijfsinstellingen
    ''' <summary>API waarmee de bedrijfsinstellingen kunnen gelezen worden.</summary>
    Public ReadOnly Property Bedrijfsinstellingen As Beheer.IBedrijfsinstellingen
        Get
            Return _Bedrijfsinstellingen
        End Get
    End Property

    Private _Documentacties As Data.Documenten.SqlDocumentacties
    ''' <summary>Alle acties die op een document worden uitgevoerd en samen de gebeurtenissen opleveren rond dit document</summary>
    Public ReadOnly Property Documentacties As Data.Documenten.SqlDocumentacties
        Get
            Return _Documentacties
        End Get
    End Property

    Private _Chat As Chat.IChat
    Public ReadOnly Property Chat As Chat.IChat
        Get
            Return _Chat
        End Get
    End Property

    Private _Taken As Taken.ITaken
    Public ReadOnly Property Taken As Taken.ITaken
        Get
            Return _Taken
        End Get
    End Property

    Private _Wensen As Wensen.IWensen
    ''' <summary>De Online Wensenlijst</summary>
    Public ReadOnly Property Wensen As Wensen.IWensen
        Get
            Return _Wensen
        End Get
    End Property

    Public Property MenuVernieuwen As Action

    ''' <summary>
    ''' Read from the company database by LaadExtensiesAsync. An empty value there lets the local
    ''' settings decide. "1" switches HubSpot on, using the encrypted token stored under
    ''' HubspotTokenSleutel. Any other value switches it off.
    ''' </summary>
    Public Const HubspotAanSleutel As String = "Extensies\Hubspot\Aan"
    Public Const HubspotTokenSleutel As String = "Extensies\Hubspot\Token"

    Private _Slack As Relaties.ISlack
    ''' <summary>Berichten naar Slack, of Nothing als er geen koppeling is.</summary>
    Public ReadOnly Property Slack As Relaties.ISlack
        Get
            Return _Slack
        End Get
    End Property
    ''' <summary>
    ''' Read-only auto-property. The constructor fills its backing field _SlackInstellingen directly
    ''' and always does so, whether or not the Slack link itself is built.
    ''' </summary>
    Public ReadOnly Property SlackInstellingen As Relaties.ISlackInstellingen

    Private _Bestelbonnen As Aankoop.IBestelbonnen
    Public ReadOnly Property Bestelbonnen As Aankoop.IBestelbonnen
        Get
            Return _Bestelbonnen
        End Get
    End Property

    Private _Documentmappen As Documenten.IDocumentmappen
    Public ReadOnly Property Documentmappen As Documenten.IDocumentmappen
        Get
            Return _Documentmappen
        End Get
    End Property

    Private _Projectkoppeling As Documenten.IProjectkoppeling
    Public ReadOnly Property Projectkoppeling As Documenten.IProjectkoppeling
        Get
            Return _Projectkoppeling
        End Get
    End Property

    Private _Versies As Documenten.IVersies
    Public ReadOnly Property Versies As Documenten.IVersies
        Get
            Return _Versies
        End Get
    End Property

    Private _Exports As Lijsten.IExports
    Public ReadOnly Property Exports As Lijsten.IExports
        Get
            Return _Exports
        End Get
    End Property

    Private _Lijstacties As Lijsten.ILijstacties
    Public ReadOnly Property Lijstacties As Lijsten.ILijstacties
        Get
            Return _Lijstacties
        End Get
    End Property

    Private _Handtekeningen As Documenten.IHandtekeningen
    Public ReadOnly Property Handtekeningen As Documenten.IHandtekeningen
        Get
            Return _Handtekeningen
        End Get
    End Property

    Private _Orderkoppeling As Aankoop.IOrderkoppeling
    Public ReadOnly Property Orderkoppeling As Aankoop.IOrderkoppeling
        Get
            Return _Orderkoppeling
        End Get
    End Property

    Private _Aankoopfacturen As Aankoop.IAankoopfacturen
    Public ReadOnly Property Aankoopfacturen As Aankoop.IAankoopfacturen
        Get
            Return _Aankoopfacturen
        End Get
    End Property

    Private _Voorraad As Documenten.IVoorraad
    Public ReadOnly Property Voorraad As Documenten.IVoorraad
        Get
            Return _Voorraad
        End Get
    End Property

    Private _Aanmaningen As Documenten.IAanmaningen
    Public ReadOnly Property Aanmaningen As Documenten.IAanmaningen
        Get
            Return _Aanmaningen
        End Get
    End Property

    Private _Coda As Documenten.ICodaBetalingen
    Public ReadOnly Property Coda As Documenten.ICodaBetalingen
        Get
            Return _Coda
        End Get
    End Property

    Private _Betaalbestanden As Aankoop.IBetaalbestanden
    Public ReadOnly Property Betaalbestanden As Aankoop.IBetaalbestanden
        Get
            Return _Betaalbestanden
        End Get
    End Property

    Private _Documentspoor As Documenten.IDocumentspoor
    Public ReadOnly Property Documentspoor As Documenten.IDocumentspoor
        Get
            Return _Documentspoor
        End Get
    End Property

    Private _Boekhouding As Boekhouding.IBoekhouding
    Public ReadOnly Property Boekhouding As Boekhouding.IBoekhouding
        Get
            Return _Boekhouding
        End Get
    End Property

    Private _EigenTabellen As Eigen.IEigenTabellen
    Public ReadOnly Property EigenTabellen As Eigen.IEigenTabellen
        Get
            Return _EigenTabellen
        End Get
    End Property

    Private _EigenKnoppen As Eigen.IEigenKnoppen
    Public ReadOnly Property EigenKnoppen As Eigen.IEigenKnoppen
        Get
            Return _EigenKnoppen
        End Get
    End Property

    Private _Dashboards As Dashboards.IDashboards
    Public ReadOnly Property Dashboards As Dashboards.IDashboards
        Get
            Return _Dashboards
        End Get
    End Property

    Private _Importprofielen As Importeren.IImportprofielen
    Public ReadOnly Property Importprofielen As Importeren.IImportprofielen
        Get
            Return _Importprofielen
        End Get
    End Property

    Private _DocumentInstellingen As Afdrukken.IDocumentInstellingen
    Public ReadOnly Property DocumentInstellingen As Afdrukken.IDocumentInstellingen
        Get
            Return _DocumentInstellingen
        End Get
    End Property

    Private _Versturen As Afdrukken.IVersturen
    Public ReadOnly Property Versturen As Afdrukken.IVersturen
        Get
            Return _Versturen
        End Get
    End Property

    Private _Instellingen As Instellingen
    Public ReadOnly Property Instellingen As Instellingen
        Get
            Return _Instellingen
        End Get
    End Property

    Private _Afdrukken As Afdrukken.IAfdrukken
    Public ReadOnly Property Afdrukken As Afdrukken.IAfdrukken
        Get
            Return _Afdrukken
        End Get
    End Property

    Private _Huisstijlen As Afdrukken.IHuisstijlen
    Public ReadOnly Property Huisstijlen As Afdrukken.IHuisstijlen
        Get
            Return _Huisstijlen
        End Get
    End Property

    Private _Etiketten As Etiketten.IEtiketten
    Public ReadOnly Property Etiketten As Etiketten.IEtiketten
        Get
            Return _Etiketten
        End Get
    End Property

    Private _Beheer As Beheer.IBeheer
    Public ReadOnly Property Beheer As Beheer.IBeheer
        Get
            Return _Beheer
        End Get
    End Property

    Private _ArtikelLeveranciers As Beheer.IArtikelLeveranciers
    Public ReadOnly Property ArtikelLeveranciers As Beheer.IArtikelLeveranciers
        Get
            Return _ArtikelLeveranciers
        End Get
    End Property

    Private _Gebruikers As Gebruikers.IGebruikers
    Public ReadOnly Property Gebruikers As Gebruikers.IGebruikers
        Get
            Return _Gebruikers
        End Get
    End Property

    Private _Codes As Beheer.ICodes
    Public ReadOnly Property Codes As Beheer.ICodes
        Get
            Return _Codes
        End Get
    End Property

    Private _DatabaseControle As Beheer.IDatabaseControle
    ''' <summary>Hulpfuncties voor herstellingen en aanpassingen aan de database</summary>
    Public ReadOnly Property DatabaseControle As Beheer.IDatabaseControle
        Get
            Return _DatabaseControle
        End Get
    End Property

    Private _Automatisatie As Automatisatie.IAutomatisatie
    Public ReadOnly Property Automatisatie As Automatisatie.IAutomatisatie
        Get
            Return _Automatisatie
        End Get
    End Property

    ' Peppol
    Private _Peppol As PrivoNix.Peppol.IPeppol
    Public ReadOnly Property Peppol As PrivoNix.Peppol.IPeppol
        Get
            Return _Peppol
        End Get
    End Property

    Private _Voorraadbeheer As Voorraad.IVoorraadbeheer
    Public ReadOnly Property Voorraadbeheer As Voorraad.IVoorraadbeheer
        Get
            Return _Voorraadbeheer
        End Get
    End Property

    Private _VoorraadProject As Voorraad.IVoorraadProject
    Public ReadOnly Property VoorraadProject As Voorraad.IVoorraadProject
        Get
            Return _VoorraadProject
        End Get
    End Property

    Private _Scannen As Voorraad.IScannen
    Public ReadOnly Property Scannen As Voorraad.IScannen
        Get
            Return _Scannen
        End Get
    End Property

    Private _Personeel As Personeel.IPersoneel
    Public ReadOnly Property Personeel As Personeel.IPersoneel
        Get
            Return _Personeel
        End Get
    End Property

    Private _Uren As Uren.IUren
    Public ReadOnly Property Uren As Uren.IUren
        Get
            Return _Uren
        End Get
    End Property

    Private _TaltenixMobile As Uren.ITaltenixMobileUren
    Public ReadOnly Property TaltenixMobile As Uren.ITaltenixMobileUren
        Get
            Return _TaltenixMobile
        End Get
    End Property

    Private _UrenVerwerking As Uren.IUrenVerwerking
    Public ReadOnly Property UrenVerwerking As Uren.IUrenVerwerking
        Get
            Return _UrenVerwerking
        End Get
    End Property

    Private _UrenOverzicht As Uren.IUrenOverzicht
    ''' <summary>Urenoverzicht op datum en per week</summary>
    Public ReadOnly Property UrenOverzicht As Uren.IUrenOverzicht
        Get
            Return _UrenOverzicht
        End Get
    End Property

    Private _Verlof As Uren.IVerlof
    Public ReadOnly Property Verlof As Uren.IVerlof
        Get
            Return _Verlof
        End Get
    End Property

    Private _LoonExport As Uren.ILoonExport
    Public ReadOnly Property LoonExport As Uren.ILoonExport
        Get
            Return _LoonExport
        End Get
    End Property

    Private _Planning As Uren.IPlanning
    Public ReadOnly Property Planning As Uren.IPlanning
        Get
            Return _Planning
        End Get
    End Property

    Private _Planbord As Uren.IPlanbord
    Public ReadOnly Property Planbord As Uren.IPlanbord
        Get
            Return _Planbord
        End Get
    End Property

    ''' <summary>
    ''' Created by the field initializer, so it exists before the constructor body runs and gets no
    ''' Database. The constructor replaces its Url only when TaltenixMobileExportUrl is not empty.
    ''' </summary>
    Private _TaltenixMobilePlanning As Uren.ITaltenixMobilePlanning = New Data.Uren.TaltenixMobilePlanningLezer()
    Public ReadOnly Property TaltenixMobilePlanning As Uren.ITaltenixMobilePlanning
        Get
            Return _TaltenixMobilePlanning
        End Get
    End Property

    Private _Voorkeuren As GebruikerVoorkeuren
    Public Property Voorkeuren As GebruikerVoorkeuren
        Get
            Return _Voorkeuren
        End Get
        Set(value As GebruikerVoorkeuren)
            _Voorkeuren = value
        End Set
    End Property

    ''' <summary>
    ''' Assign only through the Gebruiker setter, because the setter is what keeps Database and the
    ''' services in step with the user.
    ''' </summary>
    Private _gebruiker As Aanmelding.Gebruiker

    ''' <summary>Geselecteerde gebruikersrechten, beschikbaar voor alle modules en controls.</summary>
    Public Property Gebruiker As Aanmelding.Gebruiker
        Get
            Return _gebruiker
        End Get
        Set(value As Aanmelding.Gebruiker)
            _gebruiker = value

            ' A Nothing user gives False for both flags, so after signing out the database level
            ' no longer hides cost or purchase prices.
            Database.KostprijzenVerborgen = If(value?.KostprijzenVerborgen, False)
            Database.AankoopprijzenVerborgen = If(value?.AankoopprijzenVerborgen, False)

            ' TryCast yields Nothing when a service is not the expected Sql class, so that
            ' assignment is skipped instead of throwing. When value is Nothing, each service
            ' receives an empty name.
            Dim lb = TryCast(Leveringsbonnen, Data.Documenten.SqlLeveringsbonnen)
            If lb IsNot Nothing Then lb.GebruikerNaam = If(value?.Naam, "")
            Dim fa = TryCast(Facturen, Data.Documenten.SqlFacturen)
            If fa IsNot Nothing Then fa.GebruikerNaam = If(value?.Naam, "")
            Dim wb = TryCast(Werkbonnen, Data.Documenten.SqlWerkbonnen)
            If wb IsNot Nothing Then wb.GebruikerNaam = If(value?.Naam, "")
            Dim vo = TryCast(Verkoopoffertes, Data.Documenten.SqlVerkoopoffertes)
            If vo IsNot Nothing Then vo.GebruikerNaam = If(value?.Naam, "")
            Dim pa = TryCast(Prijsafspraken, Data.Documenten.SqlPrijsafspraken)
            If pa IsNot Nothing Then pa.GebruikerNaam = If(value?.Naam, "")
            Dim ob = TryCast(Orderbevestigingen, Data.Documenten.SqlOrderbevestigingen)
            If ob IsNot Nothing Then ob.GebruikerNaam = If(value?.Naam, "")
            ' Werkvoorbereidingen is a separate SqlOrderbevestigingen instance from
            ' Orderbevestigingen, so it needs its own assignment of the name.
            Dim wv = TryCast(Werkvoorbereidingen, Data.Documenten.SqlOrderbevestigingen)
            If wv IsNot Nothing Then wv.GebruikerNaam = If(value?.Naam, "")
            Dim ofs = TryCast(Offertes, Data.Offertes.SqlOffertes)
            If ofs IsNot Nothing Then ofs.GebruikerNaam = If(value?.Naam, "")
            Dim bb = TryCast(Bestelbonnen, Data.Aankoop.SqlBestelbonnen)
            If bb IsNot Nothing Then bb.GebruikerNaam = If(value?.Naam, "")
            Dim af = TryCast(Aankoopfacturen, Data.Aankoop.SqlAankoopfacturen)
            If af IsNot Nothing Then
                af.GebruikerNaam = If(value?.Naam, "")
                ' True only for a signed-in user who is not an administrator and whose EnkelEigen
                ' contains 79. Administrators and a Nothing user always get False.
                af.EnkelEigen = value IsNot Nothing AndAlso Not value.IsAdministrator AndAlso value.EnkelEigen.Contains(79)
            End If
            Dim vb = TryCast(Voorraadbeheer, Data.Voorraad.SqlVoorraadbeheer)
            If vb IsNot Nothing Then vb.GebruikerNaam = If(value?.Naam, "")
            Dim ur = TryCast(Uren, Data.Uren.SqlUren)
            If ur IsNot Nothing Then ur.GebruikerNaam = If(value?.Naam, "")
            Dim oh = TryCast(Onderhoud, Data.Onderhoud.SqlOnderhoud)
            If oh IsNot Nothing Then oh.GebruikerNaam = If(value?.Naam, "")
            Dim tk = TryCast(Taken, Data.Taken.SqlTaken)
            If tk IsNot Nothing Then tk.GebruikerNaam = If(value?.Naam, "")
        End Set
    End Property

    ''' <summary>Toont een scherm in het hoofdvenster.</summary>
    Public Property Navigeer As Action(Of Avalonia.Controls.Control)

    ''' <summary>Toont het scherm in het doelvenster of het actieve extra venster, anders in het hoofdvenster.</summary>
    Public Sub Ga(scherm As Avalonia.Controls.Control)
        ' The explicit target window set during NieuwVenster comes first, then whichever extra
        ' window is active. Only when neither exists does the main window get the screen.
        Dim v = If(_doelVenster, _vensters.FirstOrDefault(Function(x) x.IsActive))
        If v IsNot Nothing Then
            v.Toon(scherm)
            Return
        End If
        ' If Navigeer has not been assigned, the screen is quietly not shown anywhere.
        Navigeer?.Invoke(scherm)
    End Sub

    ''' <summary>Toont de fiche van deze relatie.</summary>
    Public Sub OpenRelatie(id As Integer)
        ' Goes through Ga, so the relation card opens in whichever window Ga picks: the target
        ' window, the active extra window or the main window.
        Ga(New RelatieFicheView(Me, id))
    End Sub

    ''' <summary>
    ''' NieuwVenster adds each new window here and the window's Closed handler removes it again. Ga,
    ''' ActiefExtraVenster and SluitVensters therefore only see windows that have not been closed.
    ''' </summary>
    Private ReadOnly _vensters As New List(Of ExtraVenster)

    ''' <summary>Hoofdvenster naast de geopende extra vensters.</summary>
    Public Property Hoofdvenster As Avalonia.Controls.Window

    ''' <param name="openen">Optioneel. Actie die het nieuwe venster als doel heeft.</param>
    Public Function NieuwVenster(Optional openen As Action = Nothing) As ExtraVenster
        ' The window is shown before openen runs, so any navigation inside openen lands in a
        ' window that is already on screen.
        Dim venster = New ExtraVenster(Me, Hoofdvenster)
        _vensters.Add(venster)
        ' Without this handler, closed windows would stay in _vensters and SluitVensters would try
        ' to close them again.
        AddHandler venster.Closed, Sub(s, e) _vensters.Remove(venster)
        venster.Show()

        If openen IsNot Nothing Then
            ' Expliciet doelvenster: alle navigatie binnen <openen> gaat naar dit nieuwe extra venster.
            _doelVenster = venster
            Try
                openen.Invoke()
            Finally
                _doelVenster = Nothing
            End Try
        End If

        ' Activate runs after openen, so the new window is brought forward only once its first
        ' screen is in place.
        venster.Activate()
        Return venster
    End Function

    ''' <returns>Het open extra venster dat momenteel afgebeeld wordt, of Nothing.</returns>
    Public ReadOnly Property ActiefExtraVenster As ExtraVenster
        Get
            ' Uses the same order as Ga, so this returns the window that Ga would show a screen
            ' in, or Nothing when the main window would be used.
            Return If(_doelVenster, _vensters.FirstOrDefault(Function(x) x.IsActive))
        End Get
    End Property

    Public Sub SluitVensters()
        ' Closing a window raises its Closed handler, which removes it from _vensters. Looping
        ' over a ToList copy keeps the loop from walking a list that shrinks under it.
        For Each venster In _vensters.ToList()
            venster.Close()
        Next
    End Sub

#Region " Module op tabblad "

    ''' <summary>Toont een module in het huidige venster, op een tabblad.</summary>
    Public Property ToonModule As Func(Of String, Avalonia.Controls.Control)

    ''' <summary>Levert alle beschikbare modules.</summary>
    Public Property Modules As Func(Of IEnumerable(Of IModule))

    ''' <summary>Maakt een nieuwe instantie van de module, zoals na klik op de +.
    ''' <para>Returns: Of de actie werd uitgevoerd.</para></summary>
    Public Property KlikNieuw As Func(Of Boolean)

    ''' <summary>Opent een tabblad met het scherm van de module bij deze sleutel, en selecteert tab <paramref name="tab"/> van dit scherm.</summary>
    Public Function ToonTabblad(sleutel As String, tab As Integer) As Avalonia.Controls.Control
        ' Nothing when ToonModule is unset or returns Nothing. In that case no tab is chosen and
        ' Nothing is returned.
        Dim scherm = ToonModule?.Invoke(sleutel)

        ' Takes the first TabControl among the screen's visual descendants. On a screen with
        ' nested tab controls, the index is set on the first one found.
        Dim tc = scherm?.GetVisualDescendants().OfType(Of Avalonia.Controls.TabControl)().FirstOrDefault()
        If tc Is Nothing AndAlso scherm IsNot Nothing Then
            ' De controls zijn nog niet geladen. Kies het tabblad zodra ze geladen zijn.
            Avalonia.Threading.Dispatcher.UIThread.Post(
                Sub()
                    ' Runs after the posted layout pass and searches again. If there is still no
                    ' TabControl, it gives up quietly.
                    Dim x = scherm.GetVisualDescendants().OfType(Of Avalonia.Controls.TabControl)().FirstOrDefault()
                    ' An index is applied only when it is below ItemCount. With three tabs, tab 2
                    ' selects the third tab, while tab 3 leaves the current selection unchanged.
                    If x IsNot Nothing AndAlso tab < x.ItemCount Then x.SelectedIndex = tab
                End Sub, Avalonia.Threading.DispatcherPriority.Background)

        ElseIf tc IsNot Nothing AndAlso tab < tc.ItemCount Then
            tc.SelectedIndex = tab
        End If

        Return scherm
    End Function

    ''' <summary>Opent de module met deze sleutel en voegt direct een nieuw exemplaar toe, zoals na klik op een + in een ribbonbar.</summary>
    Public Sub NieuwIn(sleutel As String)
        ' An active extra window takes precedence. Only without one does the module open on a tab
        ' through ToonModule.
        Dim v = ActiefExtraVenster
        If v IsNot Nothing Then
            ' Toon het scherm direct in het extra venster en voeg daarna een nieuw exemplaar toe.
            Dim gekozen = Modules?.Invoke()?.FirstOrDefault(Function(x) x.Sleutel = sleutel)
            ' A key that matches no module, or Modules being unset, leaves the extra window as it
            ' is and adds nothing.
            If gekozen IsNot Nothing Then
                v.Toon(gekozen.MaakScherm(Me))
                ' Posted at Background priority so the new screen is in place before its own
                ' KlikNieuw adds the new item.
                Avalonia.Threading.Dispatcher.UIThread.Post(Sub() v.KlikNieuw(), Avalonia.Threading.DispatcherPriority.Background)
            End If

        ElseIf ToonModule?.Invoke(sleutel) IsNot Nothing Then
            ' The new item is added only when ToonModule returned a screen. KlikNieuw may itself
            ' be unset, and its Boolean result is not used here.
            Avalonia.Threading.Dispatcher.UIThread.Post(Sub() KlikNieuw?.Invoke(), Avalonia.Threading.DispatcherPriority.Background)
        End If
    End Sub

    ''' <summary>Venster waarin de navigatie tijdens <see cref="NieuwVenster"/> terechtkomt.</summary>
    Private _doelVenster As ExtraVenster

#End Region

    ''' <summary>Het scherm waarnaar wordt teruggekeerd. Zie <see cref="GaMetTerug"/> en <see cref="NeemTerug"/>.</summary>
    Private _terugNaar As Avalonia.Controls.Control

    ''' <summary>Toont het scherm van <paramref name="maak"/>, met <paramref name="terug"/> als terugga-doelscherm. Het nieuwe scherm
    ''' kan dit terugga-doelscherm ophalen via <see cref="NeemTerug"/>.</summary>
    Public Sub GaMetTerug(maak As Func(Of Avalonia.Controls.Control), terug As Avalonia.Controls.Control)
        ' _terugNaar holds the target only while maak runs. A screen created inside maak must call
        ' NeemTerug during that time to receive it.
        _terugNaar = terug
        Try
            Dim nieuw = maak.Invoke()
            If nieuw IsNot Nothing Then Ga(nieuw)
        Finally
            ' Cleared in Finally so that no later screen picks up an old target, even when maak
            ' throws.
            _terugNaar = Nothing
        End Try
    End Sub

    ''' <summary>Neemt het door <see cref="GaMetTerug"/> ingestelde terugga-doelscherm weg (eenmalig), of Nothing.</summary>
    Public Function NeemTerug() As Avalonia.Controls.Control
        ' The field is cleared after it is read. A second NeemTerug within the same GaMetTerug
        ' therefore returns Nothing.
        Dim t = _terugNaar
        _terugNaar = Nothing
        Return t
    End Function

    ''' <summary>
    ''' Services are built in dependency order: Database first, Bedrijfsinstellingen before Kbo and
    ''' Dashboards, Werkbonnen and Artikelen before Scannen, and EigenTabellen and Projecten before
    ''' Dashboards. Moving a line above a property it reads would pass Nothing into that service.
    ''' </summary>
    Public Sub New(instellingen As Instellingen)
        _Instellingen = instellingen
        ' Every Sql service below receives this one instance, so they all work against the same
        ' connection string and the same price-hiding flags.
        _Database = New Data.TaltenixDatabase(instellingen.ConnectionString(), "", instellingen.SysteemDatabase)

        _Aanmelding = New Data.Aanmelding.SqlAanmelding(Database)
        _Relaties = New Data.Relaties.SqlRelaties(Database)
        _RelatieGroepen = New Data.Relaties.SqlRelatieGroepen(Database)
        _RelatieDetails = New Data.Relaties.SqlRelatieDetails(Database)
        _Relatiedocumenten = New Data.Relaties.SqlRelatiedocumenten(Database)

        ' Not tied to the database; company data comes from the service at ViesUrl.
        _Bedrijfsgegevens = New Data.Relaties.ViesBedrijfsgegevens(instellingen.ViesUrl)

        _Artikelen = New Data.Documenten.SqlArtikelen(Database)
        _Leveringsbonnen = New Data.Documenten.SqlLeveringsbonnen(Database)
        _Facturen = New Data.Documenten.SqlFacturen(Database)
        _Werkbonnen = New Data.Documenten.SqlWerkbonnen(Database)
        _Verkoopoffertes = New Data.Documenten.SqlVerkoopoffertes(Database)
        _Prijsafspraken = New Data.Documenten.SqlPrijsafspraken(Database)
        ' The Boolean argument is the only thing that makes this object differ from
        ' Werkvoorbereidingen on the next line.
        _Orderbevestigingen = New Data.Documenten.SqlOrderbevestigingen(Database, False)
        _Werkvoorbereidingen = New Data.Documenten.SqlOrderbevestigingen(Database, True)

        _Dossiers = New Data.Dossiers.SqlDossiers(Database)
        _Projecten = New Data.Projecten.SqlProjecten(Database)
        _Vorderingen = New Data.Projecten.SqlVorderingen(Database)
        ' Assigned on IndexBronnen itself rather than on an instance, so the value holds for every
        ' user of that type, not just this Diensten.
        Data.Projecten.IndexBronnen.Map = instellingen.IndexenUrl
        _Onderaanneming = New Data.Projecten.SqlOnderaanneming(Database)

        _Kasboek = New Data.Documenten.SqlKasboek(Database)

        _Onderhoud = New Data.Onderhoud.SqlOnderhoud(Database)
        _Zoekbalk = New Data.Lijsten.SqlZoekbalk(Database)

        ' Built only when HubSpot is on locally and an encrypted token is stored. Otherwise
        ' Hubspot stays Nothing until LaadExtensiesAsync has checked the company setting.
        If instellingen.Hubspot().Aan AndAlso instellingen.Hubspot().TokenVersleuteld <> "" Then
            _hubspotToken = instellingen.HubspotToken()
            ' The token is passed as a lambda over _hubspotToken, so the client reads whatever
            ' value that field holds at the moment it is called.
            _hubspot = New Data.Relaties.HubspotKoppeling(Function() _hubspotToken, Nothing, instellingen.HubspotUrl)
        End If

        _Bedrijfsinstellingen = New Data.Beheer.SqlBedrijfsinstellingen(Database)

        ' Kbo receives Bedrijfsinstellingen directly, which is why that property is filled one
        ' step above.
        _Kbo = New Data.Kbo.SqlKbo(Database, Bedrijfsinstellingen)
        _Favorieten = New Data.Beheer.SqlFavorieten(Database)

        _Documentacties = New Data.Documenten.SqlDocumentacties(Database)
        _Chat = New Data.Chat.SqlChat(Database)
        _Taken = New Data.Taken.SqlTaken(Database)
        ' The connection is fetched through a lambda on each use. It therefore reflects
        ' Bedrijfsinstellingen at that time rather than at construction.
        _Wensen = New Data.Wensen.HttpWensen(Function() WensenInstellingen.VerbindingAsync(Bedrijfsinstellingen))

        _SlackInstellingen = New Data.Relaties.SqlSlackInstellingen(Database)
        ' Slack is built when it is switched on and at least one of the encrypted token or webhook
        ' is stored; either one alone is enough.
        If instellingen.SlackAan AndAlso (instellingen.SlackTokenVersleuteld <> "" OrElse instellingen.SlackWebhookVersleuteld <> "") Then
            ' The token and webhook lambdas read Instellingen.Huidig on every call, while Adres is
            ' copied from it once, here. None of them use the instellingen argument.
            _Slack = New Data.Relaties.SlackKoppeling(Function() PrivoNix.App.Instellingen.Huidig.SlackToken(), Function() PrivoNix.App.Instellingen.Huidig.SlackWebhook(), Nothing) With {.Adres = PrivoNix.App.Instellingen.Huidig.SlackUrl}
        End If

        _Offertes = New Data.Offertes.SqlOffertes(Database)
        _Bloklijsten = New Data.Offertes.SqlBloklijsten(Database)

        _Bestelbonnen = New Data.Aankoop.SqlBestelbonnen(Database)
        _Orderkoppeling = New Data.Aankoop.SqlOrderkoppeling(Database)
        _Aankoopfacturen = New Data.Aankoop.SqlAankoopfacturen(Database)

        _Voorraad = New Data.Documenten.SqlVoorraad(Database)
        _Voorraadbeheer = New Data.Voorraad.SqlVoorraadbeheer(Database)
        _VoorraadProject = New Data.Voorraad.SqlVoorraadProject(Database)
        ' Scannen receives the Werkbonnen and Artikelen built above. Building it earlier would
        ' hand it Nothing for both.
        _Scannen = New Data.Voorraad.SqlScannen(Database, Werkbonnen, Artikelen)

        _Personeel = New Data.Personeel.SqlPersoneel(Database)
        _Uren = New Data.Uren.SqlUren(Database)
        ' A single SqlUren instance serves TaltenixMobile, UrenVerwerking, UrenOverzicht, Verlof,
        ' LoonExport and Planning/Planbord. Each CType throws InvalidCastException if that
        ' instance stops implementing the interface.
        _TaltenixMobile = CType(_Uren, Uren.ITaltenixMobileUren)
        ' The lambda looks up TaltenixMobile only when it is called. This makes the order against
        ' 861 harmless.
        _Handtekeningen = New Data.Documenten.SqlHandtekeningen(Database, Function() TaltenixMobile.SyncAanmeldingAsync())
        ' Kept in a local variable so that this same SqlDocumentmappen instance can be given to
        ' Handtekeningen as its Mappen further down.
        Dim mm = New Data.Documenten.SqlDocumentmappen(Database)
        _Documentmappen = mm
        _Projectkoppeling = New Data.Documenten.SqlProjectkoppeling(Database)
        _Versies = New Data.Documenten.SqlVersies(Database)
        _Exports = New Data.Lijsten.SqlExports(Database)
        _Lijstacties = New Data.Lijsten.SqlLijstacties(Database)
        CType(_Handtekeningen, Data.Documenten.SqlHandtekeningen).Mappen = mm
        ' Url is overwritten only when TekenenUrl is set. An empty setting leaves the instance's
        ' own Url unchanged; the next line applies the same rule to the planning reader.
        If instellingen.TekenenUrl <> "" Then CType(_Handtekeningen, Data.Documenten.SqlHandtekeningen).Url = instellingen.TekenenUrl
        If instellingen.TaltenixMobileExportUrl <> "" Then CType(_TaltenixMobilePlanning, Data.Uren.TaltenixMobilePlanningLezer).Url = instellingen.TaltenixMobileExportUrl
        ' These casts return the same object as Uren and TaltenixMobile. Setting GebruikerNaam on
        ' Uren in the Gebruiker setter therefore covers all of these interfaces at once.
        _UrenVerwerking = CType(_Uren, Uren.IUrenVerwerking)
        _UrenOverzicht = CType(_Uren, Uren.IUrenOverzicht)
        _Verlof = CType(_Uren, Uren.IVerlof)
        _LoonExport = CType(_Uren, Uren.ILoonExport)
        _Planning = CType(_Uren, Uren.IPlanning)
        _Planbord = CType(_Uren, Uren.IPlanbord)
        ' Replies are stored under the user's application-data folder. On Windows this resolves
        ' to, for example, %APPDATA%\PrivoNix\TaltenixMobile.
        CType(_Uren, Data.Uren.SqlUren).AntwoordMap = System.IO.Path.Combine(
            Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "PrivoNix", "TaltenixMobile")

        _Aanmaningen = New Data.Documenten.SqlAanmaningen(Database)
        _Coda = New Data.Documenten.SqlCodaBetalingen(Database)
        _Betaalbestanden = New Data.Aankoop.SqlBetaalbestanden(Database)
        _Documentspoor = New Data.Documenten.SqlDocumentspoor(Database)
        _Boekhouding = New Data.Boekhouding.SqlBoekhouding(Database)
        ' Gives the accounting service a callback that prints an invoice to PDF and returns the
        ' file's bytes.
        CType(_Boekhouding, Data.Boekhouding.SqlBoekhouding).FactuurPdfAsync =
            Async Function(id As String, soort As Integer)
                ' Afdrukken is assigned only near the end of this constructor, and the lambda
                ' reads it only when invoked, so the callback must not run before construction
                ' finishes. Soort 2 prints as Factuur_credit, and any other value prints as
                ' Factuur.
                Dim r = Await Afdrukken.PdfAsync(If(soort = 2, DocumentSoort.Factuur_credit, DocumentSoort.Factuur), id, Nothing)
                ' Returns Nothing both on a print error and when the PDF file is missing, so
                ' callers see one empty result for either case.
                Return If(r.Fout = "" AndAlso IO.File.Exists(r.PdfPad), IO.File.ReadAllBytes(r.PdfPad), Nothing)
            End Function

        _DocumentInstellingen = New Data.Afdrukken.SqlDocumentInstellingen(Database)
        _Versturen = New Data.Afdrukken.SqlVersturen(Database)

        _Beheer = New Data.Beheer.SqlBeheer(Database)
        _ArtikelLeveranciers = New Data.Beheer.SqlArtikelLeveranciers(Database)
        _Gebruikers = New Data.Gebruikers.SqlGebruikers(Database)
        _Codes = New Data.Beheer.SqlCodes(Database)
        _DatabaseControle = New Data.Beheer.SqlDatabaseControle(Database)
        _EigenTabellen = New Data.Eigen.SqlEigenTabellen(Database)
        ' LokaalHttpToegestaan is copied from the current settings when the object is created.
        _EigenKnoppen = New Data.Eigen.SqlEigenKnoppen(Database) With {.LokaalHttpToegestaan = Instellingen.Huidig.LokaalHttpToegestaan}
        ' Dashboards receives EigenTabellen, Projecten and Bedrijfsinstellingen as built above, so
        ' those three lines must stay before this one.
        _Dashboards = New Data.Dashboards.SqlDashboards(Database, EigenTabellen, Projecten, Bedrijfsinstellingen)
        _Importprofielen = New Data.Importeren.SqlImportprofielen(Database)
        _Automatisatie = New Data.Automatisatie.SqlAutomatisatie(Database)
        ' The factory builds a fresh PeppolVerbinding from Instellingen.Huidig on every call, so
        ' changed settings apply without rebuilding SqlPeppol.
        _Peppol = New Data.Peppol.SqlPeppol(Database,
            Function()
                Dim v As New Data.Peppol.PeppolVerbinding With {.TokenUrl = PrivoNix.App.Instellingen.Huidig.PeppolAanmelding()}
                ' Url is replaced only when PeppolUrl is set, and FoutUrl is then derived from
                ' that same Url. For example, "base/" and "base" both give
                ' "base/parsepeppolerror", because a trailing slash is trimmed first.
                If PrivoNix.App.Instellingen.Huidig.PeppolUrl <> "" Then v.Url = PrivoNix.App.Instellingen.Huidig.PeppolUrl
                ' The error explanation sits under the same address as the invoices.
                If PrivoNix.App.Instellingen.Huidig.PeppolUrl <> "" Then v.FoutUrl = v.Url.TrimEnd("/"c) & "/parsepeppolerror"
                Return v
            End Function)

        ' The PDF helper executable is expected in the CrystalPdf folder under the application's
        ' base directory, and LayoutMap comes from the settings.
        Dim crystal = New Afdrukken.CrystalAfdrukken(Database, System.IO.Path.Combine(AppContext.BaseDirectory, "CrystalPdf", "TaltenixCrystalPdf.exe"))
        crystal.LayoutMap = instellingen.LayoutMap
        ' SjabloonAfdrukken wraps the CrystalAfdrukken instance and is published as both Afdrukken
        ' and Huisstijlen, so those two properties are one object.
        Dim sjabloon = New Afdrukken.SjabloonAfdrukken(Database, crystal)
        _Afdrukken = sjabloon
        _Huisstijlen = sjabloon

        _Etiketten = New Afdrukken.EtiketAfdrukken(Database)
    End Sub

    ''' <summary>
    ''' True als de huidige gebruiker toegang heeft tot deze menu's.
    ''' </summary>
    Public Function Mag(menuId As Integer, nodig As Aanmelding.Toegang) As Boolean
        ' False when nobody is signed in; otherwise the user's own Mag decides.
        Return Gebruiker IsNot Nothing AndAlso Gebruiker.Mag(menuId, nodig)
    End Function

    ''' <summary>
    ''' Of de huidige gebruiker de kostprijzen niet te zien krijgt.
    ''' </summary>
    Public ReadOnly Property KostprijzenVerborgen As Boolean
        Get
            ' With no user, prices are shown. The Gebruiker setter writes the same flags onto
            ' Database, so the database level and these properties agree.
            Return If(Gebruiker?.KostprijzenVerborgen, False)
        End Get
    End Property

    Public ReadOnly Property AankoopprijzenVerborgen As Boolean
        Get
            Return If(Gebruiker?.AankoopprijzenVerborgen, False)
        End Get
    End Property

    ''' <summary>Of de huidige gebruiker de uurlonen en uurkosten te zien krijgt.</summary>
    Public ReadOnly Property PersoneelsprijzenTonen As Boolean
        Get
            Return If(Gebruiker?.PersoneelsprijzenTonen, False)
        End Get
    End Property

    ''' <summary>Of de actieve gebruiker met zijn licentie deze module mag gebruiken.</summary>
    Public Function HeeftModule(m As PrivoNix.Aanmelding.TaltenixModule) As Boolean
        ' Unlike Mag, this returns True when nobody is signed in, so module checks pass before
        ' sign-in.
        Return Gebruiker Is Nothing OrElse Gebruiker.Licentie.Heeft(m)
    End Function

    ''' <summary>
    ''' Kijkt na of de licentie van de aangemelde gebruiker de module Aankoop bevat; zo niet, dan
    ''' een uitzondering met de reden.
    ''' </summary>
    Public Function GeldigeAsync() As Task
        ' The function is not declared Async, so this exception is thrown straight to the caller
        ' instead of coming back in a faulted Task.
        If Not HeeftModule(PrivoNix.Aanmelding.TaltenixModule.Aankoop) Then
            Throw New InvalidOperationException(VertaalFuncties.Vt("De module Aankoop zit niet in je licentie van TALTENIX."))
        End If
        Return Task.CompletedTask
    End Function

    Public Function MagDetail(menuId As Integer, nodig As Aanmelding.Toegang) As Boolean
        ' False when nobody is signed in, just like Mag.
        Return Gebruiker IsNot Nothing AndAlso Gebruiker.MagDetail(menuId, nodig)
    End Function

    ''' <summary>Laadt de actieve extensies: het kasboek, de <see cref="Extensiesleutel"/>, KBO en de HubSpot-koppeling.
    ''' Laad één keer bij de opstart, zodat menu's hierop kunnen reageren.</summary>
    Public Async Function LaadExtensiesAsync() As Task

        ' Any exception counts as an inactive cash book rather than stopping startup.
        Try : KasboekActief = Await Kasboek.ActiefAsync() : Catch : KasboekActief = False : End Try
        ' Has to come before the KBO check below, because HeeftExtensie reads the Extensiesleutel
        ' that this call fills.
        Await LaadExtensiesleutelAsync()

        ' Kbo.InstellingenAsync is awaited only when the key holds "KBO", because AndAlso stops at
        ' False.
        Try : KboActief = HeeftExtensie("KBO") AndAlso (Await Kbo.InstellingenAsync()).Aan : Catch : KboActief = False : End Try

        ' Kijk of de HubSpot-instelling op de bedrijfsdatabase staat en herconfigureer
        ' het HubSpot-apiobject als het token wijzigt.
        Dim vanBedrijf As String = Await Bedrijfsinstellingen.ErpWaardeAsync(HubspotAanSleutel)
        ' Unlike the steps above, the ErpWaardeAsync calls in this part are not inside a Try, so
        ' their exceptions reach the caller of LaadExtensiesAsync.
        Dim lokaalToken As String
        ' An empty company value means the local settings decide, with the same test the
        ' constructor uses.
        If vanBedrijf = "" Then
            HubspotVanBedrijf = False
            Dim hs = Instellingen.Hubspot()
            lokaalToken = If(hs.Aan AndAlso hs.TokenVersleuteld <> "", Instellingen.HubspotToken(), "")
        Else
            HubspotVanBedrijf = True
            ' Only "1" counts as on. "0" or any other non-empty text gives an empty token, which
            ' switches HubSpot off even when the local settings have it on.
            lokaalToken = If(vanBedrijf = "1",
                Data.Beheer.Bedrijfsgeheim.Ontsleutel(Await Bedrijfsinstellingen.ErpWaardeAsync(HubspotTokenSleutel)),
                "")
        End If

        ' An empty token drops the client and clears the stored token. A changed token, or a
        ' client that is still missing, gets a new client. An unchanged token keeps the existing
        ' instance.
        If lokaalToken = "" Then
            _hubspot = Nothing
            _hubspotToken = ""
        ElseIf lokaalToken <> _hubspotToken OrElse _hubspot Is Nothing Then
            _hubspotToken = lokaalToken
            ' The URL comes from the settings object stored at construction, not from
            ' Instellingen.Huidig.
            _hubspot = New Data.Relaties.HubspotKoppeling(Function() _hubspotToken, Nothing, Instellingen.HubspotUrl)
        End If
    End Function

    ''' <summary>Instellingssleutel (groep "Extensies", sleutel "Sleutel") op de bedrijfsdatabase met de ondertekende extensiesleutel.</summary>
    Public Const ExtensiesleutelInstelling As String = "Extensies\Sleutel"

    ''' <summary>Leest en valideert de extensiesleutel van de huidige database.
    ''' Vult <see cref="Extensiesleutel"/> en <see cref="ExtensiesleutelReden"/>.</summary>
    Public Async Function LaadExtensiesleutelAsync() As Task
        Try
            Dim leesreden = ""
            ' An empty value means no key is configured. In that case ExtensiesleutelReden stays
            ' empty, which sets this case apart from a key that was rejected.
            Dim onderteken = Await Bedrijfsinstellingen.ErpWaardeAsync(ExtensiesleutelInstelling)
            ' leesreden is passed to Lees, then to Geldig, and finally becomes
            ' ExtensiesleutelReden.
            Dim sleutel = If(onderteken = "", Nothing, Extensies.Extensiesleutel.Lees(onderteken, leesreden, Nothing))

            If sleutel IsNot Nothing Then
                ' The key is checked against the VAT number of company 0 and today's date. A
                ' missing company or VAT number is passed as an empty string.
                Dim btw = If((Await Huisstijlen.BedrijfAsync(0))?.Btw, Nothing)
                If Not sleutel.Geldig(If(btw, ""), Date.Today, leesreden) Then sleutel = Nothing
            End If

            Extensiesleutel = sleutel
            ' The reason is kept only when a value was configured. For example, a stored key that
            ' fails Geldig leaves Extensiesleutel Nothing, with leesreden as the reason.
            ExtensiesleutelReden = If(onderteken = "", "", leesreden)
        Catch ex As Exception
            ' De sleutel mag nooit de opstart blokkeren: zonder geldige sleutel krijgt men gewoon de basisversie.
            Extensiesleutel = Nothing
            ' Any exception, including one from reading the setting or the company data, ends up
            ' here, with its message as the reason.
            ExtensiesleutelReden = ex.Message
        End Try
    End Function

End Class
