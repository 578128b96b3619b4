' Builds the whole settings page in code, without markup. PopulateView places a scroll viewer in
' the view, with one left-aligned column of cards: display theme, language, mail signature, and a
' long connection card. The connection card holds the database fields, the external-service blocks
' and the test and save buttons. Every control that later code must reach is given a name and
' registered in one new NameScope, which is then attached to the view and completed. Each Friend
' WithEvents field carries the same name as one of the registered controls, but PopulateView
' itself never assigns these fields. So the name strings passed to register and the field names
' must be kept identical.
Imports System.Net.Http
Imports System.Text.Json
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Interactivity
Imports Avalonia.Layout
Imports Avalonia.Media
Imports PrivoNix.Afdrukken
Imports PrivoNix.Data

Partial Public Class InstellingenView
    Inherits UserControl

    ''' <summary>
    ''' The header fields come first: the version text and the manuals button. Each field name below
    ''' matches exactly one string passed to register in PopulateView, so renaming a field also
    ''' means renaming that string.
    ''' </summary>
    Friend WithEvents TxtVersie As TextBlock
    Friend WithEvents BtnHandleiding As Button
    Friend WithEvents BtnLicht As Button
    Friend WithEvents BtnDonker As Button
    Friend WithEvents BtnSysteem As Button
    Friend WithEvents BtnTaalTaltenix As Button
    Friend WithEvents BtnTaalNl As Button
    Friend WithEvents BtnTaalFr As Button
    Friend WithEvents BtnHandtekening As Button
    Friend WithEvents TxtHandtekening As TextBlock
    ''' <summary>
    ''' Server and database name of the TALTENIX company database. They sit in the connection card
    ''' next to the search and test-environment buttons.
    ''' </summary>
    Friend WithEvents TxtServer As TextBox
    Friend WithEvents TxtDatabase As TextBox
    Friend WithEvents BtnTaltenixZoeken As Button
    Friend WithEvents BtnTestomgeving As Button
    ''' <summary>
    ''' ChkWindows starts checked and PanelSql starts hidden. The SQL user and password fields
    ''' inside PanelSql therefore only become relevant once Windows sign-in is switched off.
    ''' </summary>
    Friend WithEvents ChkWindows As CheckBox
    Friend WithEvents PanelSql As StackPanel
    Friend WithEvents TxtGebruiker As TextBox
    ''' <summary>
    ''' The password box masks what it shows, but its Text still holds the typed value as plain
    ''' text.
    ''' </summary>
    Friend WithEvents TxtWachtwoord As TextBox
    Friend WithEvents TxtLayoutMap As TextBox
    ''' <summary>
    ''' Peppol sign-in box, which is masked, and a status line that PopulateView leaves empty.
    ''' </summary>
    Friend WithEvents TxtPeppolAanmelding As TextBox
    Friend WithEvents TxtPeppolStaat As TextBlock
    ''' <summary>
    ''' The TaltenixMobile sign-in fields: company, user, key, password and service address, plus a
    ''' status line. The key and password boxes are masked, and their watermarks say an empty value
    ''' means unchanged.
    ''' </summary>
    Friend WithEvents TxtCmBedrijf As TextBox
    Friend WithEvents TxtCmGebruiker As TextBox
    Friend WithEvents TxtCmSleutel As TextBox
    Friend WithEvents TxtCmWachtwoord As TextBox
    Friend WithEvents TxtCmUrl As TextBox
    Friend WithEvents TxtCmStaat As TextBlock
    ''' <summary>
    ''' The cloud-database block. Unlike ChkWindows, ChkCloudWindows is left unchecked and
    ''' GridCloudSql is left visible, so the cloud SQL user and password show from the start.
    ''' </summary>
    Friend WithEvents TxtCloudServer As TextBox
    Friend WithEvents TxtCloudDatabase As TextBox
    Friend WithEvents ChkCloudWindows As CheckBox
    Friend WithEvents GridCloudSql As Grid
    Friend WithEvents TxtCloudGebruiker As TextBox
    Friend WithEvents TxtCloudWachtwoord As TextBox
    ''' <summary>
    ''' CmbCloudRoute gets exactly two items, in a fixed order: index 0 reads directly from the
    ''' cloud database, and index 1 goes through the ErpExport.ashx endpoint. No item is selected
    ''' when the page is built.
    ''' </summary>
    Friend WithEvents CmbCloudRoute As ComboBox
    Friend WithEvents ChkPlanbordTaltenixMobile As CheckBox
    Friend WithEvents BtnCloudTest As Button
    Friend WithEvents TxtCloudStaat As TextBlock
    ''' <summary>
    ''' HubSpot block: an on/off box, a masked token, a button to take the token over from
    ''' BingoSync, and a status line.
    ''' </summary>
    Friend WithEvents ChkHubspot As CheckBox
    Friend WithEvents TxtHubspotToken As TextBox
    Friend WithEvents BtnHubspotBingo As Button
    Friend WithEvents TxtHubspotStaat As TextBlock
    ''' <summary>
    ''' Slack block: an on/off box, a masked bot token and webhook, three buttons and a status line.
    ''' </summary>
    Friend WithEvents ChkSlack As CheckBox
    Friend WithEvents TxtSlackToken As TextBox
    Friend WithEvents TxtSlackWebhook As TextBox
    Friend WithEvents BtnSlackTest As Button
    Friend WithEvents BtnSlackMeldingen As Button
    Friend WithEvents BtnSlackUitleg As Button
    Friend WithEvents TxtSlackStaat As TextBlock
    ''' <summary>
    ''' Test and save buttons, plus the result line. These are the last controls in the connection
    ''' card.
    ''' </summary>
    Friend WithEvents BtnTest As Button
    Friend WithEvents BtnBewaar As Button
    Friend WithEvents TxtResultaat As TextBlock

    ''' <summary>
    ''' Builds a fresh control tree for the given view and replaces whatever was in view.Content.
    ''' Each call creates its own NameScope, so building the same view twice yields a new tree and a
    ''' new scope; it does not extend the old ones.
    ''' </summary>
    Private Shared Sub PopulateView(serviceProvider As IServiceProvider, view As InstellingenView)
        ' Every named control is entered here. Avalonia's NameScope rejects a name that is already
        ' bound to a different element, so each string passed to register must be unique within
        ' this method.
        Dim scope As New NameScope()
        ' Sets the element's Name and registers it in the scope in one step. This keeps both ways
        ' of finding a control, by its Name property or by scope lookup, in agreement.
        Dim register = Sub(element As StyledElement, name As String)
                           element.Name = name
                           scope.Register(name, element)
                       End Sub

        ' The page is taller than most windows, so the scroll viewer provides vertical scrolling
        ' over the whole column.
        Dim scroll As New ScrollViewer()
        view.Content = scroll
        Dim root As New StackPanel()
        scroll.Content = root
        ' The 14 pixels of spacing separate the cards. With MaxWidth 620 and left alignment, a
        ' wide window leaves empty space on the right rather than stretching the fields.
        root.Spacing = 14
        root.MaxWidth = 620
        root.HorizontalAlignment = Avalonia.Layout.HorizontalAlignment.Left

        Dim kop As New StackPanel()
        root.Children.Add(kop)
        kop.Spacing = 4
        Dim titel As New TextBlock()
        kop.Children.Add(titel)
        titel.Classes.Add("PageTitle")
        titel.Text = "Instellingen"
        Dim ondertitel As New TextBlock()
        kop.Children.Add(ondertitel)
        ondertitel.Classes.Add("PageSubtitle")
        ondertitel.TextWrapping = TextWrapping.Wrap
        ondertitel.Text = "Met welke TALTENIX-database werkt deze app? Dezelfde database als TALTENIX zelf: je kan met beide tegelijk werken."
        ' Horizontal row that puts the version text and the manuals button side by side. The
        ' version text is registered but gets no text here.
        Dim versieRij As New StackPanel()
        kop.Children.Add(versieRij)
        versieRij.Orientation = Orientation.Horizontal
        versieRij.Spacing = 12
        Dim versie As New TextBlock()
        versieRij.Children.Add(versie)
        register(versie, "TxtVersie")
        versie.Classes.Add("Muted")
        versie.TextWrapping = TextWrapping.Wrap
        versie.VerticalAlignment = Avalonia.Layout.VerticalAlignment.Center
        Dim handleiding As New Button()
        versieRij.Children.Add(handleiding)
        register(handleiding, "BtnHandleiding")
        handleiding.Classes.Add("Secondary")
        handleiding.Content = "Handleidingen"
        ' Vertical padding of 3 keeps this button low enough to sit on the same line as the muted
        ' version text.
        handleiding.Padding = New Thickness(12, 3, 12, 3)
        ToolTip.SetTip(handleiding, "Stap voor stap: installeren, bijwerken, invoeren bij een bedrijf en het dagelijks werk.")

        ' Every card follows the same pattern: a Border with the Card class, a StackPanel as its
        ' only child, a SectionTitle and a muted explanation.
        Dim weergaveKaart As New Border()
        root.Children.Add(weergaveKaart)
        weergaveKaart.Classes.Add("Card")
        Dim weergave As New StackPanel()
        weergaveKaart.Child = weergave
        weergave.Spacing = 8
        Dim weergaveTitel As New TextBlock()
        weergave.Children.Add(weergaveTitel)
        weergaveTitel.Classes.Add("SectionTitle")
        weergaveTitel.Text = "Weergave"
        Dim weergaveUitleg As New TextBlock()
        weergave.Children.Add(weergaveUitleg)
        weergaveUitleg.Classes.Add("Muted")
        weergaveUitleg.TextWrapping = TextWrapping.Wrap
        weergaveUitleg.Text = "Licht, donker, of zoals ingesteld in Windows. Werkt meteen en wordt onthouden op deze pc."
        Dim themaRij As New StackPanel()
        weergave.Children.Add(themaRij)
        themaRij.Orientation = Orientation.Horizontal
        themaRij.Spacing = 6
        ' The three theme buttons only get names and the Secondary style here. The label text says
        ' the choice applies at once and is remembered on this PC.
        Dim licht As New Button()
        themaRij.Children.Add(licht)
        register(licht, "BtnLicht")
        licht.Classes.Add("Secondary")
        licht.Content = "☀  Licht"
        Dim donker As New Button()
        themaRij.Children.Add(donker)
        register(donker, "BtnDonker")
        donker.Classes.Add("Secondary")
        donker.Content = "☾  Donker"
        Dim systeem As New Button()
        themaRij.Children.Add(systeem)
        register(systeem, "BtnSysteem")
        systeem.Classes.Add("Secondary")
        systeem.Content = "Zoals Windows"

        Dim taalKaart As New Border()
        root.Children.Add(taalKaart)
        taalKaart.Classes.Add("Card")
        Dim taal As New StackPanel()
        taalKaart.Child = taal
        taal.Spacing = 8
        Dim taalTitel As New TextBlock()
        taal.Children.Add(taalTitel)
        taalTitel.Classes.Add("SectionTitle")
        taalTitel.Text = "Taal van de ERP"
        Dim taalUitleg As New TextBlock()
        taal.Children.Add(taalUitleg)
        taalUitleg.Classes.Add("Muted")
        taalUitleg.TextWrapping = TextWrapping.Wrap
        taalUitleg.Text = "Standaard de taal van je gebruiker in TALTENIX. Kies hier een andere voor deze pc. Werkt meteen."
        Dim taalRij As New StackPanel()
        taal.Children.Add(taalRij)
        taalRij.Orientation = Orientation.Horizontal
        taalRij.Spacing = 6
        ' Language buttons. The first one follows the TALTENIX user's language; the other two
        ' force Dutch or French for this PC.
        Dim taalTaltenix As New Button()
        taalRij.Children.Add(taalTaltenix)
        register(taalTaltenix, "BtnTaalTaltenix")
        taalTaltenix.Classes.Add("Secondary")
        taalTaltenix.Content = "Zoals in TALTENIX"
        Dim taalNl As New Button()
        taalRij.Children.Add(taalNl)
        register(taalNl, "BtnTaalNl")
        taalNl.Classes.Add("Secondary")
        taalNl.Content = "Nederlands"
        Dim taalFr As New Button()
        taalRij.Children.Add(taalFr)
        register(taalFr, "BtnTaalFr")
        taalFr.Classes.Add("Secondary")
        taalFr.Content = "Français"

        Dim handtekeningKaart As New Border()
        root.Children.Add(handtekeningKaart)
        handtekeningKaart.Classes.Add("Card")
        Dim handtekening As New StackPanel()
        handtekeningKaart.Child = handtekening
        handtekening.Spacing = 8
        Dim handtekeningTitel As New TextBlock()
        handtekening.Children.Add(handtekeningTitel)
        handtekeningTitel.Classes.Add("SectionTitle")
        handtekeningTitel.Text = "Handtekening onder mails"
        Dim handtekeningUitleg As New TextBlock()
        handtekening.Children.Add(handtekeningUitleg)
        handtekeningUitleg.Classes.Add("Muted")
        handtekeningUitleg.TextWrapping = TextWrapping.Wrap
        handtekeningUitleg.Text = "Komt onder elke mail die het ERP in de nieuwe Outlook (of een ander mailprogramma) opent: die zetten hun eigen handtekening er niet onder. De klassieke Outlook zet zelf je handtekening. Wordt onthouden op deze pc."
        Dim handtekeningRij As New StackPanel()
        handtekening.Children.Add(handtekeningRij)
        handtekeningRij.Orientation = Orientation.Horizontal
        handtekeningRij.Spacing = 8
        ' The signature button sits next to TxtHandtekening, which is registered but left empty
        ' here, so it shows nothing until text is set.
        Dim handtekeningKnop As New Button()
        handtekeningRij.Children.Add(handtekeningKnop)
        register(handtekeningKnop, "BtnHandtekening")
        handtekeningKnop.Classes.Add("Secondary")
        handtekeningKnop.Content = "Handtekening…"
        Dim handtekeningTekst As New TextBlock()
        handtekeningRij.Children.Add(handtekeningTekst)
        register(handtekeningTekst, "TxtHandtekening")
        handtekeningTekst.Classes.Add("Muted")
        handtekeningTekst.VerticalAlignment = Avalonia.Layout.VerticalAlignment.Center

        ' Everything from the server field down to the save button and result line is stacked
        ' inside this single card, with 10 pixels between entries.
        Dim verbindingKaart As New Border()
        root.Children.Add(verbindingKaart)
        verbindingKaart.Classes.Add("Card")
        Dim verbinding As New StackPanel()
        verbindingKaart.Child = verbinding
        verbinding.Spacing = 10

        Dim serverLabel As New TextBlock()
        verbinding.Children.Add(serverLabel)
        serverLabel.Classes.Add("FieldLabel")
        serverLabel.Text = "Server (bv. SERVER\CAFCADATA)"
        Dim server As New TextBox()
        verbinding.Children.Add(server)
        register(server, "TxtServer")
        Dim databaseLabel As New TextBlock()
        verbinding.Children.Add(databaseLabel)
        databaseLabel.Classes.Add("FieldLabel")
        databaseLabel.Text = "Database (de bedrijfsdatabase van TALTENIX, bv. DC)"
        Dim database As New TextBox()
        verbinding.Children.Add(database)
        register(database, "TxtDatabase")

        ' The column string gives five columns: column 0 sized to the search button, an 8 pixel
        ' gap, column 2 sized to the test-environment button, a 10 pixel gap, and column 4 taking
        ' the rest. For example, with 600 pixels available and buttons of 130 and 110 wide, the
        ' wrapping text in column 4 gets 600 − 130 − 8 − 110 − 10 = 342 pixels.
        Dim zoekRij As New Grid()
        verbinding.Children.Add(zoekRij)
        zoekRij.ColumnDefinitions = New ColumnDefinitions("Auto,8,Auto,10,*")
        Dim taltenixZoeken As New Button()
        ' No column is set for the search button, so it stays in column 0, the grid default.
        zoekRij.Children.Add(taltenixZoeken)
        register(taltenixZoeken, "BtnTaltenixZoeken")
        taltenixZoeken.Classes.Add("Secondary")
        taltenixZoeken.Content = "TALTENIX zoeken…"
        ToolTip.SetTip(taltenixZoeken, "De TALTENIX-installatie op deze pc zoeken (sqlserver.loc): bedrijven kiezen, iconen op het bureaublad en een testomgeving.")
        Dim testomgeving As New Button()
        zoekRij.Children.Add(testomgeving)
        register(testomgeving, "BtnTestomgeving")
        Grid.SetColumn(testomgeving, 2)
        testomgeving.Classes.Add("Secondary")
        testomgeving.Content = "Testomgeving…"
        ToolTip.SetTip(testomgeving, "Een verse kopie van deze database (en haar systeemdatabase) om veilig op te testen, of terug naar de echte database.")
        Dim testomgevingUitleg As New TextBlock()
        zoekRij.Children.Add(testomgevingUitleg)
        Grid.SetColumn(testomgevingUitleg, 4)
        testomgevingUitleg.Classes.Add("Muted")
        testomgevingUitleg.VerticalAlignment = Avalonia.Layout.VerticalAlignment.Center
        testomgevingUitleg.TextWrapping = TextWrapping.Wrap
        testomgevingUitleg.Text = "Een kopie om veilig op te testen (bv. bij een klant), of terug naar de echte database."

        ' Checked by default, which matches PanelSql being hidden below. If either default changes
        ' alone, the page opens with the SQL fields in the wrong state.
        Dim windows As New CheckBox()
        verbinding.Children.Add(windows)
        register(windows, "ChkWindows")
        windows.Content = "Aanmelden met mijn Windows-account"
        windows.IsChecked = True

        ' Registered so its visibility can be switched by name. It holds both the SQL user and the
        ' password.
        Dim sqlPaneel As New StackPanel()
        verbinding.Children.Add(sqlPaneel)
        register(sqlPaneel, "PanelSql")
        sqlPaneel.Spacing = 10
        sqlPaneel.IsVisible = False
        Dim gebruikerLabel As New TextBlock()
        sqlPaneel.Children.Add(gebruikerLabel)
        gebruikerLabel.Classes.Add("FieldLabel")
        gebruikerLabel.Text = "SQL-gebruiker"
        Dim gebruiker As New TextBox()
        sqlPaneel.Children.Add(gebruiker)
        register(gebruiker, "TxtGebruiker")
        Dim wachtwoordLabel As New TextBlock()
        sqlPaneel.Children.Add(wachtwoordLabel)
        wachtwoordLabel.Classes.Add("FieldLabel")
        wachtwoordLabel.Text = "Wachtwoord (wordt versleuteld bewaard, enkel leesbaar voor jouw Windows-account)"
        Dim wachtwoord As New TextBox()
        sqlPaneel.Children.Add(wachtwoord)
        register(wachtwoord, "TxtWachtwoord")
        ' PasswordChar only changes how the characters are drawn, not the stored Text.
        wachtwoord.PasswordChar = "●"c

        Dim layoutLabel As New TextBlock()
        verbinding.Children.Add(layoutLabel)
        layoutLabel.Classes.Add("FieldLabel")
        layoutLabel.Text = "Map met lay-outs (.rpt) — leeg = zoals ingesteld in TALTENIX"
        ' The label states that an empty value means the folder configured in TALTENIX is used.
        ' The watermark shows an example path without filling in a value.
        Dim layoutMap As New TextBox()
        verbinding.Children.Add(layoutMap)
        register(layoutMap, "TxtLayoutMap")
        layoutMap.Watermark = "bv. Z:\TALTENIX\SQLReport"

        Dim peppolLabel As New TextBlock()
        verbinding.Children.Add(peppolLabel)
        peppolLabel.Classes.Add("FieldLabel")
        peppolLabel.TextWrapping = TextWrapping.Wrap
        peppolLabel.Text = "Peppol: aanmelding bij de Peppol-dienst van TALTENIX (de getlogontoken-URL; wordt versleuteld bewaard)"
        Dim peppolAanmelding As New TextBox()
        verbinding.Children.Add(peppolAanmelding)
        register(peppolAanmelding, "TxtPeppolAanmelding")
        peppolAanmelding.PasswordChar = "●"c
        ' For the secret boxes, the watermark marks an empty box as keeping the stored value. This
        ' convention repeats for the TaltenixMobile key and password, the cloud password, and the
        ' HubSpot and Slack tokens.
        peppolAanmelding.Watermark = "leeg laten = ongewijzigd"
        Dim peppolStaat As New TextBlock()
        verbinding.Children.Add(peppolStaat)
        register(peppolStaat, "TxtPeppolStaat")
        peppolStaat.Classes.Add("Muted")
        peppolStaat.TextWrapping = TextWrapping.Wrap

        Dim mobileLabel As New TextBlock()
        verbinding.Children.Add(mobileLabel)
        mobileLabel.Classes.Add("FieldLabel")
        mobileLabel.TextWrapping = TextWrapping.Wrap
        ' The 8 pixel top margin separates each external service block (TaltenixMobile, cloud,
        ' HubSpot, Slack) from the fields above it.
        mobileLabel.Margin = New Thickness(0, 8, 0, 0)
        mobileLabel.Text = "TaltenixMobile: aanmelding zoals in de synctool (om tijdsregistraties op te halen; sleutel en wachtwoord worden versleuteld bewaard)"
        ' Columns "*,8,*" split the row into two equal halves around an 8 pixel gap. With 600
        ' pixels available, each box gets (600 − 8) / 2 = 296 pixels.
        Dim mobileRij1 As New Grid()
        verbinding.Children.Add(mobileRij1)
        mobileRij1.ColumnDefinitions = New ColumnDefinitions("*,8,*")
        Dim cmBedrijf As New TextBox()
        mobileRij1.Children.Add(cmBedrijf)
        register(cmBedrijf, "TxtCmBedrijf")
        cmBedrijf.Watermark = "bedrijfsnaam"
        Dim cmGebruiker As New TextBox()
        mobileRij1.Children.Add(cmGebruiker)
        register(cmGebruiker, "TxtCmGebruiker")
        ' Only the right-hand box needs a column set: column 2 skips the gap column, and the left
        ' box stays in column 0 by default.
        Grid.SetColumn(cmGebruiker, 2)
        cmGebruiker.Watermark = "gebruiker"
        Dim mobileRij2 As New Grid()
        verbinding.Children.Add(mobileRij2)
        mobileRij2.ColumnDefinitions = New ColumnDefinitions("*,8,*")
        Dim cmSleutel As New TextBox()
        mobileRij2.Children.Add(cmSleutel)
        register(cmSleutel, "TxtCmSleutel")
        cmSleutel.PasswordChar = "●"c
        cmSleutel.Watermark = "bedrijfssleutel (leeg = ongewijzigd)"
        Dim cmWachtwoord As New TextBox()
        mobileRij2.Children.Add(cmWachtwoord)
        register(cmWachtwoord, "TxtCmWachtwoord")
        Grid.SetColumn(cmWachtwoord, 2)
        cmWachtwoord.PasswordChar = "●"c
        cmWachtwoord.Watermark = "wachtwoord (leeg = ongewijzigd)"
        ' Full-width service address. The watermark says an empty value falls back to the TALTENIX
        ' default.
        Dim cmUrl As New TextBox()
        verbinding.Children.Add(cmUrl)
        register(cmUrl, "TxtCmUrl")
        cmUrl.Watermark = "adres van de dienst (leeg = standaard van TALTENIX)"
        ' Status line for TaltenixMobile, empty when built. The Peppol, cloud, HubSpot and Slack
        ' blocks each have a similar line.
        Dim cmStaat As New TextBlock()
        verbinding.Children.Add(cmStaat)
        register(cmStaat, "TxtCmStaat")
        cmStaat.Classes.Add("Muted")
        cmStaat.TextWrapping = TextWrapping.Wrap

        Dim cloudLabel As New TextBlock()
        verbinding.Children.Add(cloudLabel)
        cloudLabel.Classes.Add("FieldLabel")
        cloudLabel.TextWrapping = TextWrapping.Wrap
        cloudLabel.Margin = New Thickness(0, 8, 0, 0)
        cloudLabel.Text = "Clouddatabase van TaltenixMobile (enkel voor de testmodus: het ERP maakt zelf een back-up en zet alles terug; wachtwoord wordt versleuteld bewaard)"
        Dim cloudRij As New Grid()
        verbinding.Children.Add(cloudRij)
        cloudRij.ColumnDefinitions = New ColumnDefinitions("*,8,*")
        Dim cloudServer As New TextBox()
        cloudRij.Children.Add(cloudServer)
        register(cloudServer, "TxtCloudServer")
        cloudServer.Watermark = "server (bv. sql.planning.example)"
        Dim cloudDatabase As New TextBox()
        cloudRij.Children.Add(cloudDatabase)
        register(cloudDatabase, "TxtCloudDatabase")
        Grid.SetColumn(cloudDatabase, 2)
        cloudDatabase.Watermark = "database"
        ' IsChecked is not set, so this box starts unchecked, while ChkWindows starts checked.
        Dim cloudWindows As New CheckBox()
        verbinding.Children.Add(cloudWindows)
        register(cloudWindows, "ChkCloudWindows")
        cloudWindows.Content = "Windows-aanmelding"
        ' A Grid rather than a StackPanel, so user and password share one row. It is registered so
        ' the pair can be shown or hidden as a unit.
        Dim cloudSql As New Grid()
        verbinding.Children.Add(cloudSql)
        register(cloudSql, "GridCloudSql")
        cloudSql.ColumnDefinitions = New ColumnDefinitions("*,8,*")
        Dim cloudGebruiker As New TextBox()
        cloudSql.Children.Add(cloudGebruiker)
        register(cloudGebruiker, "TxtCloudGebruiker")
        cloudGebruiker.Watermark = "SQL-gebruiker"
        Dim cloudWachtwoord As New TextBox()
        cloudSql.Children.Add(cloudWachtwoord)
        register(cloudWachtwoord, "TxtCloudWachtwoord")
        Grid.SetColumn(cloudWachtwoord, 2)
        cloudWachtwoord.PasswordChar = "●"c
        cloudWachtwoord.Watermark = "wachtwoord (leeg = ongewijzigd)"

        Dim routeLabel As New TextBlock()
        verbinding.Children.Add(routeLabel)
        routeLabel.Classes.Add("FieldLabel")
        routeLabel.Text = "Tikkingen ophalen"
        ' Only 4 pixels of top margin, smaller than the 8 used between service blocks, because the
        ' route choice belongs to the cloud block above.
        routeLabel.Margin = New Thickness(0, 4, 0, 0)
        Dim cloudRoute As New ComboBox()
        verbinding.Children.Add(cloudRoute)
        register(cloudRoute, "CmbCloudRoute")
        cloudRoute.HorizontalAlignment = Avalonia.Layout.HorizontalAlignment.Stretch
        ' The item order defines the indices of CmbCloudRoute, so inserting or reordering items
        ' changes what each index means.
        Dim rechtstreeks As New ComboBoxItem()
        cloudRoute.Items.Add(rechtstreeks)
        rechtstreeks.Content = "Rechtstreeks uit de clouddatabase hierboven (via VPN)"
        Dim viaEindpunt As New ComboBoxItem()
        cloudRoute.Items.Add(viaEindpunt)
        viaEindpunt.Content = "Via het eindpunt ErpExport.ashx op planning.example (zoals bij klanten)"
        ' Planning-board option. It sits inside the cloud block, after the route choice.
        Dim planbord As New CheckBox()
        verbinding.Children.Add(planbord)
        register(planbord, "ChkPlanbordTaltenixMobile")
        planbord.Content = "Planning van TaltenixMobile op het planbord tonen (enkel lezen, met de borden als filter)"
        Dim cloudTestRij As New StackPanel()
        verbinding.Children.Add(cloudTestRij)
        cloudTestRij.Orientation = Orientation.Horizontal
        cloudTestRij.Spacing = 8
        ' The test button and its status text share a horizontal row, with the text centred
        ' vertically beside the button.
        Dim cloudTest As New Button()
        cloudTestRij.Children.Add(cloudTest)
        register(cloudTest, "BtnCloudTest")
        cloudTest.Classes.Add("Secondary")
        cloudTest.Content = "Clouddatabase testen"
        Dim cloudStaat As New TextBlock()
        cloudTestRij.Children.Add(cloudStaat)
        register(cloudStaat, "TxtCloudStaat")
        cloudStaat.Classes.Add("Muted")
        cloudStaat.TextWrapping = TextWrapping.Wrap
        cloudStaat.VerticalAlignment = Avalonia.Layout.VerticalAlignment.Center

        Dim hubspotLabel As New TextBlock()
        verbinding.Children.Add(hubspotLabel)
        hubspotLabel.Classes.Add("FieldLabel")
        hubspotLabel.TextWrapping = TextWrapping.Wrap
        hubspotLabel.Margin = New Thickness(0, 8, 0, 0)
        hubspotLabel.Text = "HubSpot op deze pc (optioneel): stel HubSpot liefst één keer in voor het hele bedrijf in Beheer › Bedrijfsinstellingen › Extensies. Dit token op deze pc geldt enkel zolang het bedrijf dat niet doet."
        Dim hubspot As New CheckBox()
        verbinding.Children.Add(hubspot)
        register(hubspot, "ChkHubspot")
        hubspot.Content = "HubSpot-extensie aan"
        Dim hubspotRij As New Grid()
        verbinding.Children.Add(hubspotRij)
        ' "*,8,Auto" lets the token box take the remaining width while the BingoSync button keeps
        ' its natural size. For example, with 600 pixels available and a 180 pixel button, the box
        ' gets 412 pixels.
        hubspotRij.ColumnDefinitions = New ColumnDefinitions("*,8,Auto")
        Dim hubspotToken As New TextBox()
        hubspotRij.Children.Add(hubspotToken)
        register(hubspotToken, "TxtHubspotToken")
        hubspotToken.PasswordChar = "●"c
        hubspotToken.Watermark = "private-app-token (leeg = ongewijzigd)"
        Dim hubspotBingo As New Button()
        hubspotRij.Children.Add(hubspotBingo)
        register(hubspotBingo, "BtnHubspotBingo")
        Grid.SetColumn(hubspotBingo, 2)
        hubspotBingo.Classes.Add("Secondary")
        hubspotBingo.Content = "Uit BingoSync overnemen…"
        Dim hubspotStaat As New TextBlock()
        verbinding.Children.Add(hubspotStaat)
        register(hubspotStaat, "TxtHubspotStaat")
        hubspotStaat.Classes.Add("Muted")
        hubspotStaat.TextWrapping = TextWrapping.Wrap

        Dim slackLabel As New TextBlock()
        verbinding.Children.Add(slackLabel)
        slackLabel.Classes.Add("FieldLabel")
        slackLabel.TextWrapping = TextWrapping.Wrap
        slackLabel.Margin = New Thickness(0, 8, 0, 0)
        slackLabel.Text = "Slack-extensie (optioneel): meldingen in Slack, en per klant een kanaal lezen en erin posten. Token en webhook worden versleuteld bewaard"
        Dim slack As New CheckBox()
        verbinding.Children.Add(slack)
        register(slack, "ChkSlack")
        slack.Content = "Slack-extensie aan"
        Dim slackRij As New Grid()
        verbinding.Children.Add(slackRij)
        slackRij.ColumnDefinitions = New ColumnDefinitions("*,8,*")
        Dim slackToken As New TextBox()
        slackRij.Children.Add(slackToken)
        register(slackToken, "TxtSlackToken")
        slackToken.PasswordChar = "●"c
        slackToken.Watermark = "bot-token xoxb-… (leeg = ongewijzigd)"
        Dim slackWebhook As New TextBox()
        slackRij.Children.Add(slackWebhook)
        register(slackWebhook, "TxtSlackWebhook")
        Grid.SetColumn(slackWebhook, 2)
        slackWebhook.PasswordChar = "●"c
        slackWebhook.Watermark = "webhook https://hooks.slack.com/… (optioneel)"
        ' Three Slack buttons in one row: test, notifications, and the app-creation explanation.
        ' Each has its own registered name.
        Dim slackKnoppen As New StackPanel()
        verbinding.Children.Add(slackKnoppen)
        slackKnoppen.Orientation = Orientation.Horizontal
        slackKnoppen.Spacing = 8
        Dim slackTest As New Button()
        slackKnoppen.Children.Add(slackTest)
        register(slackTest, "BtnSlackTest")
        slackTest.Classes.Add("Secondary")
        slackTest.Content = "Slack testen"
        Dim slackMeldingen As New Button()
        slackKnoppen.Children.Add(slackMeldingen)
        register(slackMeldingen, "BtnSlackMeldingen")
        slackMeldingen.Classes.Add("Secondary")
        slackMeldingen.Content = "Meldingen…"
        Dim slackUitleg As New Button()
        slackKnoppen.Children.Add(slackUitleg)
        register(slackUitleg, "BtnSlackUitleg")
        slackUitleg.Classes.Add("Secondary")
        slackUitleg.Content = "Hoe maak ik de Slack-app?"
        Dim slackStaat As New TextBlock()
        verbinding.Children.Add(slackStaat)
        register(slackStaat, "TxtSlackStaat")
        slackStaat.Classes.Add("Muted")
        slackStaat.TextWrapping = TextWrapping.Wrap

        Dim knoppen As New StackPanel()
        verbinding.Children.Add(knoppen)
        knoppen.Orientation = Orientation.Horizontal
        knoppen.Spacing = 8
        ' The extra 6 pixels on top of the card's 10 pixel spacing set the save row apart from the
        ' Slack block above.
        knoppen.Margin = New Thickness(0, 6, 0, 0)
        Dim test As New Button()
        knoppen.Children.Add(test)
        register(test, "BtnTest")
        test.Classes.Add("Secondary")
        test.Content = "Verbinding testen"
        Dim bewaar As New Button()
        knoppen.Children.Add(bewaar)
        register(bewaar, "BtnBewaar")
        ' Gets both the Primary and Bewaar classes, so styles targeting either one apply to this
        ' button.
        bewaar.Classes.Add("Primary")
        bewaar.Classes.Add("Bewaar")
        bewaar.Content = "Bewaren"
        ' The result line comes last in the card and wraps, so longer messages stay within the 620
        ' pixel column.
        Dim resultaat As New TextBlock()
        verbinding.Children.Add(resultaat)
        register(resultaat, "TxtResultaat")
        resultaat.TextWrapping = TextWrapping.Wrap

        ' Attaching the scope to the view makes name lookups that start from the view resolve the
        ' names registered above.
        NameScope.SetNameScope(view, scope)
        ' Avalonia does not accept further registrations once the scope is complete, so this must
        ' run after the last register call.
        scope.Complete()
    End Sub
End Class
