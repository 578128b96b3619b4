' Builds a three-tab screen that collects a recipient list from chosen relations or groups and
' sends it either as mails to the sender's own address with the recipients in BCC batches or, when
' subject or body hold merge fields, as one filled-in mail per address; it also manages relation
' groups and lists earlier mailings. Every change to the target, address or language choice goes
' through Herteken, which clears the current list and restarts a 400 ms timer whose tick runs
' TelAsync. TelAsync asks the group service for the recipients and stores them in _ontvangers,
' which viewing, exporting and sending all read. The counter _telNr lets a count that finishes
' late drop its result when a newer one has started. The group tab and the group checkboxes on the
' mailing tab share _groepen, and LaadGroepenAsync rebuilds both after every group change; the
' first load is posted to the UI thread and fills the own address, then the groups, then the first
' count.
Imports System.Net
Imports System.Text.RegularExpressions
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Controls.Primitives
Imports Avalonia.Controls.Templates
Imports Avalonia.Layout
Imports Avalonia.Media
Imports Avalonia.Platform.Storage
Imports Avalonia.Threading
Imports PrivoNix.Afdrukken
Imports PrivoNix.Aanmelding
Imports PrivoNix.Data
Imports PrivoNix.Relaties

''' <summary>
''' Mailing naar een groep, alle klanten, alle leveranciers of alle relaties: één mail naar
''' jezelf met iedereen in BCC, of met velden één persoonlijke mail per adres, via Outlook.
''' De groepen worden hier ook beheerd.
''' </summary>
Public Class MailingView
    Inherits UserControl

    ''' <summary>
    ''' Sending splits the address list into chunks of this size: 950 addresses give mails of 400,
    ''' 400 and 150 BCC addresses, and the count text announces Math.Ceiling(950 / 400) = 3 mails.
    ''' </summary>
    Private Const PerMail As Integer = 400          ' bcc-adressen per mail

    Private ReadOnly _diensten As Diensten
    Private ReadOnly _magGroepen As Boolean         ' groepen beheren
    ''' <summary>
    ''' Last successfully loaded group list; a failed load leaves it as it was. It feeds the group
    ''' tab and turns checked group ids back into names in DoelgroepTekst.
    ''' </summary>
    Private _groepen As New List(Of RelatieGroep)
    ''' <summary>
    ''' Kept so the group tab can switch back to the mailing tab, and so the tab handler can ignore
    ''' SelectionChanged events that bubble up from lists and combo boxes inside the tabs.
    ''' </summary>
    Private _tabs As TabControl

    Private ReadOnly _doel As New ComboBox() With {.MinWidth = 220, .HorizontalAlignment = HorizontalAlignment.Stretch}
    ''' <summary>
    ''' Holds one CheckBox per group with the group Id in Tag; Doelgroep and the group-mail button
    ''' read these Tags with CInt, so Tag must stay an Integer.
    ''' </summary>
    Private ReadOnly _groepKeuze As New StackPanel() With {.Spacing = 2}
    ''' <summary>
    ''' Only visible while the target is the fourth choice, index 3.
    ''' </summary>
    Private ReadOnly _groepKader As New Border() With {.MaxHeight = 220, .IsVisible = False}
    Private ReadOnly _relatieAdres As New CheckBox() With {.Content = "Het e-mailadres van de relatie", .IsChecked = True}
    Private ReadOnly _contacten As New CheckBox() With {.Content = "De contactpersonen"}
    ''' <summary>
    ''' Enabled only while the contacts box is checked; the handler in MailingPaneel keeps that in
    ''' step.
    ''' </summary>
    Private ReadOnly _optIn As New CheckBox() With {.Content = "Enkel contactpersonen die toestemming gaven (opt-in)",
                                                    .Margin = New Thickness(24, 0, 0, 0), .IsEnabled = False}
    ''' <summary>
    ''' The selected index goes into MailingDoelgroep.Taal as it is, and DoelgroepTekst mentions the
    ''' language only when it is above 0, so the order of these entries is part of that value.
    ''' </summary>
    Private ReadOnly _taal As New ComboBox() With {.ItemsSource = {"Alle talen", "Nederlandstalig", "Franstalig", "Engelstalig", "Duitstalig"},
                                                   .SelectedIndex = 0, .HorizontalAlignment = HorizontalAlignment.Stretch}
    ''' <summary>
    ''' Shows the number of addresses, or why there is none yet.
    ''' </summary>
    Private ReadOnly _telling As TextBlock = Kaart.CreateTextBlock("", "SectionTitle")
    ''' <summary>
    ''' Lists the excluded addresses per reason and, above PerMail addresses, how many BCC mails
    ''' that makes.
    ''' </summary>
    Private ReadOnly _uitleg As TextBlock = Kaart.CreateTextBlock("", "Muted")
    Private ReadOnly _aan As New TextBox() With {.Watermark = "Jouw e-mailadres (de mail gaat naar jou, de ontvangers in BCC)"}
    Private ReadOnly _onderwerp As New TextBox() With {.Watermark = "Onderwerp, bv. ""Prettige feestdagen"""}
    Private ReadOnly _editor As New HtmlEditor() With {.Height = 320}
    Private ReadOnly _bijlagen As New StackPanel() With {.Spacing = 2}
    ''' <summary>
    ''' Full local paths of the chosen attachments, without duplicates; every send passes this list
    ''' along, and ToonBijlagen redraws _bijlagen from it.
    ''' </summary>
    Private ReadOnly _bijlagenLijst As New List(Of String)
    ''' <summary>
    ''' Shared status line for sending, exporting and group-load errors.
    ''' </summary>
    Private ReadOnly _melding As TextBlock = Kaart.CreateTextBlock("", "Muted")
    ''' <summary>
    ''' Result of the last finished count. It is Nothing while a count is pending, which makes
    ''' viewing do nothing and sending report no recipients; it is an empty MailingOntvangers when
    ''' the choice itself cannot yield addresses.
    ''' </summary>
    Private _ontvangers As MailingOntvangers
    ''' <summary>
    ''' Raised by both Herteken and TelAsync; a running count compares its own copy with it to know
    ''' whether it is still the newest.
    ''' </summary>
    Private _telNr As Integer                       ' nummer van de laatste telling
    ''' <summary>
    ''' Debounce timer: every change restarts it, so quick clicks in a row lead to a single count
    ''' 400 ms after the last one.
    ''' </summary>
    Private ReadOnly _pauze As New DispatcherTimer() With {.Interval = TimeSpan.FromMilliseconds(400)}

    Private ReadOnly _groepLijst As New ListBox()
    ''' <summary>
    ''' Extended selection lets several members be taken out of a group at once.
    ''' </summary>
    Private ReadOnly _leden As New DataGrid() With {.AutoGenerateColumns = False, .IsReadOnly = True, .SelectionMode = DataGridSelectionMode.Extended}
    Private ReadOnly _groepTitel As TextBlock = Kaart.CreateTextBlock("", "SectionTitle")
    ''' <summary>
    ''' Hidden until a group is selected in the list.
    ''' </summary>
    Private ReadOnly _groepKnoppen As New StackPanel() With {.Orientation = Orientation.Horizontal, .Spacing = 6, .IsVisible = False}

    Public Sub New(diensten As Diensten)
        _diensten = diensten
        ' The group management buttons and the add-relation search box are only shown when this
        ' permission check passes.
        _magGroepen = diensten.Mag(11, Toegang.Eigen)

        Dim kop As StackPanel = New StackPanel() With {.Spacing = 4, .Margin = New Thickness(0, 0, 0, 8)}
        kop.Children.Add(Kaart.CreateTextBlock("Mailing en groepen", "PageTitle"))
        Dim uitleg As TextBlock = Kaart.CreateTextBlock("Eén mail aan een groep, alle klanten of alle relaties (bv. beste wensen of een actie): naar jezelf, met iedereen in BCC zodat de ontvangers elkaar niet zien. Zonder dubbels en zonder wie zich afmeldde. De groepen zijn die van TALTENIX.", "PageSubtitle")
        uitleg.TextWrapping = TextWrapping.Wrap
        kop.Children.Add(uitleg)

        Dim tabs = New TabControl() With {.Padding = New Thickness(0, 10, 0, 0)}
        _tabs = tabs
        tabs.Items.Add(New TabItem() With {.Header = "Mailing", .FontSize = 14, .Content = MailingPaneel()})
        tabs.Items.Add(New TabItem() With {.Header = "Groepen", .FontSize = 14, .Content = GroepenPaneel()})
        Dim verstuurdTab As TabItem = New TabItem() With {.Header = "Verstuurd", .FontSize = 14}
        tabs.Items.Add(verstuurdTab)
        Standaardtab.Koppel(tabs, "Mailing")
        ' Rebuilds the sent-mailings list every time that tab is opened, so a mailing just sent
        ' shows up; events whose Source is not the TabControl itself come from nested selectors
        ' and are ignored.
        AddHandler tabs.SelectionChanged, Async Sub(s, e)
                                              If Not ReferenceEquals(e.Source, _tabs) OrElse _tabs.SelectedItem IsNot verstuurdTab Then Exit Sub
                                              verstuurdTab.Content = Await VerstuurdAsync()
                                          End Sub

        Dim paneel As New DockPanel()
        DockPanel.SetDock(kop, Dock.Top)
        paneel.Children.Add(kop)
        paneel.Children.Add(_tabs)
        Content = paneel

        ' Stopping first makes the tick fire once per restart; the count itself then runs on the
        ' UI thread.
        AddHandler _pauze.Tick, Async Sub(s, e)
                                    _pauze.Stop()
                                    Await TelAsync()
                                End Sub
        ' Posted so it runs after construction; groups are loaded before the first count so the
        ' group checkboxes exist when Doelgroep reads them.
        Dispatcher.UIThread.Post(
            Async Sub()
                _aan.Text = OutlookMails.MijnAdres()
                Await LaadGroepenAsync()
                Await TelAsync()
            End Sub)
    End Sub

    ' --- mailing -----------------------------------------------------------
    Private Function MailingPaneel() As Control
        ' Doelgroep maps these four indexes, in this order, to klanten, leveranciers, alle and
        ' groepen; index 3 is the group choice that shows the group checkboxes.
        _doel.ItemsSource = {"Alle klanten", "Alle leveranciers", "Alle relaties", "Een of meer groepen"}
        _doel.SelectedIndex = 0
        _groepKader.Child = New ScrollViewer() With {.Content = _groepKeuze}
        _groepKader.BorderThickness = New Thickness(1)
        _groepKader.CornerRadius = New CornerRadius(6)
        _groepKader.Padding = New Thickness(8, 6)
        _groepKader.BorderBrush = Thema.Borstel("#D5DBE1")
        AddHandler _doel.SelectionChanged, Sub(s, e)
                                               _groepKader.IsVisible = (_doel.SelectedIndex = 3)
                                               Herteken()
                                           End Sub
        ' Any change among the three address boxes re-derives whether the opt-in box is usable and
        ' starts a new count.
        For Each cb As CheckBox In {_relatieAdres, _contacten, _optIn}
            AddHandler cb.IsCheckedChanged, Sub(s, e)
                                                _optIn.IsEnabled = _contacten.IsChecked.GetValueOrDefault()
                                                Herteken()
                                            End Sub
        Next
        AddHandler _taal.SelectionChanged, Sub(s, e) Herteken()
        Dim gegevens As New StackPanel() With {.Spacing = 8, .Width = 340, .Margin = New Thickness(0, 0, 24, 0)}
        gegevens.Children.Add(Kaart.CreateTextBlock("Aan wie", "SectionTitle"))
        gegevens.Children.Add(Ouder.Los(_doel))
        gegevens.Children.Add(Ouder.Los(_groepKader))
        gegevens.Children.Add(Kaart.CreateTextBlock("Welke adressen", "FieldLabel"))
        gegevens.Children.Add(Ouder.Los(_relatieAdres))
        gegevens.Children.Add(Ouder.Los(_contacten))
        gegevens.Children.Add(Ouder.Los(_optIn))
        gegevens.Children.Add(Kaart.CreateTextBlock("Taal van de relatie", "FieldLabel"))
        gegevens.Children.Add(Ouder.Los(_taal))
        Dim tip As TextBlock = Kaart.CreateTextBlock("Tip: per taal een eigen mail (bv. beste wensen in het Nederlands en het Frans).", "Muted")
        tip.TextWrapping = TextWrapping.Wrap
        gegevens.Children.Add(tip)
        gegevens.Children.Add(New Border() With {.Height = 6})
        gegevens.Children.Add(Ouder.Los(_telling))
        _uitleg.TextWrapping = TextWrapping.Wrap
        gegevens.Children.Add(Ouder.Los(_uitleg))
        Dim lijst As New Button() With {.Content = "Lijst bekijken"}
        lijst.Classes.Add("Secondary")
        AddHandler lijst.Click, Async Sub(s, e) Await BekijkAsync()
        Dim naarXls As New Button() With {.Content = "Naar Excel"}
        naarXls.Classes.Add("Secondary")
        ToolTip.SetTip(naarXls, "De adressen als Excel-bestand, bv. voor een mailingprogramma.")
        AddHandler naarXls.Click, Async Sub(s, e) Await ExportAsync()
        Dim lijstrij As New StackPanel() With {.Orientation = Orientation.Horizontal, .Spacing = 6}
        lijstrij.Children.Add(lijst)
        lijstrij.Children.Add(naarXls)
        gegevens.Children.Add(lijstrij)

        Dim mailen As New StackPanel() With {.Spacing = 8}
        mailen.Children.Add(Kaart.CreateTextBlock("De mail", "SectionTitle"))
        mailen.Children.Add(Veld("Aan (jijzelf; de ontvangers gaan in BCC)", _aan))
        ' Veldkeuze.Met adds the mailing field picker to the subject box, so the subject can hold
        ' fields too; MetVelden later checks subject and body alike.
        mailen.Children.Add(Veld("Onderwerp", Veldkeuze.Met(_onderwerp, MailVelden.Mailing)))
        _editor.Velden = MailVelden.Mailing
        mailen.Children.Add(_editor)
        Dim veldenTip As TextBlock = Kaart.CreateTextBlock(
            "Met een veld (bv. @CONTACTNAME, kies het in ‘@ Veld’ of ‘Veld invoegen…’) krijgt elk adres een eigen, persoonlijke mail in plaats van één mail in BCC.", "Muted")
        veldenTip.TextWrapping = TextWrapping.Wrap
        mailen.Children.Add(veldenTip)
        Dim bijvoegen As New Button() With {.Content = "+ Bijlage", .HorizontalAlignment = HorizontalAlignment.Left}
        bijvoegen.Classes.Add("Secondary")
        AddHandler bijvoegen.Click, Async Sub(s, e) Await BijlageAsync()
        mailen.Children.Add(bijvoegen)
        mailen.Children.Add(Ouder.Los(_bijlagen))
        Dim naarMij As New Button() With {.Content = "Testmail naar mezelf"}
        naarMij.Classes.Add("Secondary")
        ToolTip.SetTip(naarMij, "Enkel naar het adres bij Aan, zonder ontvangers: om na te kijken hoe de mail eruitziet.")
        ' The two arguments are test and tonen: a test mail goes only to the Aan address, while
        ' tonen opens the mails for review instead of sending them.
        AddHandler naarMij.Click, Async Sub(s, e) Await VerstuurAsync(True, False)
        Dim open As New Button() With {.Content = "Openen in Outlook"}
        open.Classes.Add("Secondary")
        ToolTip.SetTip(open, "De mail(s) klaarzetten in Outlook om zelf na te kijken en te versturen.")
        AddHandler open.Click, Async Sub(s, e) Await VerstuurAsync(False, True)
        Dim verstuur As New Button() With {.Content = "Versturen"}
        verstuur.Classes.Add("Primary")
        AddHandler verstuur.Click, Async Sub(s, e) Await VerstuurAsync(False, False)
        Dim acties As New StackPanel() With {.Orientation = Orientation.Horizontal, .Spacing = 8}
        acties.Children.Add(naarMij)
        acties.Children.Add(open)
        acties.Children.Add(verstuur)
        mailen.Children.Add(acties)
        _melding.TextWrapping = TextWrapping.Wrap
        mailen.Children.Add(Ouder.Los(_melding))

        Dim rij As New Grid() With {.ColumnDefinitions = New ColumnDefinitions("Auto,*")}
        rij.Children.Add(gegevens)
        Grid.SetColumn(mailen, 1)
        rij.Children.Add(mailen)
        ' Wrapped in a ScrollViewer so the two columns stay reachable in a small window.
        Return New ScrollViewer() With {.Content = rij}
    End Function

    ''' <summary>
    ''' Label stacked above a control; used for the mail fields here and for the name and code
    ''' fields in the group dialog.
    ''' </summary>
    Private Shared Function Veld(label As String, c As Control) As Control
        Dim stel As New StackPanel() With {.Spacing = 3}
        stel.Children.Add(Kaart.CreateTextBlock(label, "FieldLabel"))
        stel.Children.Add(c)
        Return stel
    End Function

    ''' <summary>
    ''' Runs on every choice change: marks the list stale, bumps the count number so a count still
    ''' awaiting its result is discarded, and restarts the debounce timer.
    ''' </summary>
    Private Sub Herteken()
        _telling.Text = "Tellen…"
        ' Until the new count is done there is no valid list; a count still running is discarded.
        _ontvangers = Nothing
        _telNr += 1
        _pauze.Stop()
        _pauze.Start()
    End Sub

    ''' <summary>
    ''' Reads the current screen choices into the query object that TelAsync passes to the group
    ''' service.
    ''' </summary>
    Private Function Doelgroep() As MailingDoelgroep
        Dim g As New MailingDoelgroep With {
            .Soort = (New String() {"klanten", "leveranciers", "alle", "groepen"})(Math.Max(0, _doel.SelectedIndex))}
        ' Only checked group boxes count; with none checked and the group target chosen, TelAsync
        ' stops before querying.
        g.GroepIds = (From cb As CheckBox In _groepKeuze.Children.OfType(Of CheckBox)() Where cb.IsChecked.GetValueOrDefault() Select CInt(cb.Tag)).ToList()
        g.RelatieAdres = _relatieAdres.IsChecked.GetValueOrDefault()
        g.Contacten = _contacten.IsChecked.GetValueOrDefault()
        g.EnkelOptIn = _optIn.IsChecked.GetValueOrDefault()
        g.Taal = Math.Max(0, _taal.SelectedIndex)
        Return g
    End Function

    ''' <summary>
    ''' Readable description of the target, translated for the screen or left raw for the mailing
    ''' log when scherm is False. Two checked groups A and B, relation address and contacts, opt-in
    ''' and language index 2 give "groep(en) A, B, relatie + contactpersonen (opt-in), franstalig".
    ''' </summary>
    Private Function DoelgroepTekst(Optional scherm As Boolean = True) As String
        Dim Vt = Function(x As String) If(scherm, VertaalFuncties.Vt(x), x)
        Dim g As MailingDoelgroep = Doelgroep()
        ' Group names follow the order of _groepen, not the order in which they were checked, and
        ' ids no longer in _groepen are left out.
        Dim naam As String = If(g.Soort = "groepen",
            Vt("groep(en) ") & String.Join(", ", (From x In _groepen Where g.GroepIds.Contains(x.Id) Select n = x.Naam)),
            Vt(CStr(_doel.SelectedItem)).ToLowerInvariant())
        Return naam & If(g.Contacten, If(g.RelatieAdres, Vt(", relatie + contactpersonen"), Vt(", contactpersonen")), "") &
               If(g.EnkelOptIn, " (opt-in)", "") & If(g.Taal > 0, ", " & Vt(CStr(_taal.SelectedItem)).ToLowerInvariant(), "")
    End Function

    Private Sub ToonBijlagen()
        _bijlagen.Children.Clear()
        ' Each row's remove button captures its own path, removes it from the list and redraws all
        ' rows.
        For Each p As String In _bijlagenLijst.ToList()
            Dim regel As New StackPanel() With {.Orientation = Orientation.Horizontal, .Spacing = 6}
            regel.Children.Add(New TextBlock() With {.Text = "📎 " & IO.Path.GetFileName(p), .VerticalAlignment = VerticalAlignment.Center})
            Dim weg As New Button() With {.Content = "✕"}
            weg.Classes.Add("Ghost")
            AddHandler weg.Click, Sub(s, e)
                                      _bijlagenLijst.Remove(p)
                                      ToonBijlagen()
                                  End Sub
            regel.Children.Add(weg)
            _bijlagen.Children.Add(regel)
        Next
    End Sub

    ''' <summary>
    ''' True when the text contains any known mailing field, compared case-insensitively; Nothing is
    ''' treated as empty text.
    ''' </summary>
    Private Shared Function MetVelden(t As String) As Boolean
        Return MailVelden.Mailing.Any(Function(v) (If(t, "")).Contains(v.Item1, StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>Velden invullen voor één ontvanger; @CONTACTNAME krijgt de naam van de contactpersoon
    ''' als die een eigen naam heeft, anders de naam van de relatie; @NAME de naam van de relatie.</summary>
    Private Shared Function Invullen(t As String, a As MailingAdres, html As Boolean) As String
        ' When the address row carries no relation name, its own name is used as the relation
        ' name.
        Dim relatienaam As String = If(a.Relatie <> "", a.Relatie, a.Naam)
        ' Example: a row with Herkomst "contact", Naam "N" and Relatie "R" gives N; the same row
        ' with an empty Naam, or any row of another origin, gives R.
        Dim ontvanger As String = If(a.Herkomst = "contact" AndAlso a.Naam <> "", a.Naam, relatienaam)
        Dim waarden As New Dictionary(Of String, String) From {
            {"@CONTACTNAME", ontvanger},
            {"@NAME", relatienaam},
            {"@EMAIL", a.Email},
            {"@DATUM", Date.Today.ToString("dd/MM/yyyy")}
        }
        Dim resultaat As String = If(t, "")
        ' het langste veld eerst
        For Each paar As KeyValuePair(Of String, String) In waarden.OrderByDescending(Function(x) x.Key.Length)
            ' In the HTML body the values are HTML-encoded so a name such as "A & B" cannot break
            ' the markup; the subject stays plain text.
            Dim vervanging As String = If(html, WebUtility.HtmlEncode(paar.Value), paar.Value)
            ' The key is escaped so it matches literally, and each "$" in the value is doubled
            ' because Regex.Replace reads "$" in a replacement as a substitution; a value "X $0"
            ' would otherwise insert the matched field name.
            resultaat = Regex.Replace(resultaat, Regex.Escape(paar.Key), vervanging.Replace("$", "$$"), RegexOptions.IgnoreCase)
        Next
        Return resultaat
    End Function
#Region "Groepen-tabblad"

    ''' <summary>
    ''' Builds the group tab: the group list on the left and, on the right, the selected group's
    ''' title, action buttons, a search box to add relations and the member grid. Every change goes
    ''' through the group service and then LaadGroepenAsync, which reselects the group so its
    ''' members reload.
    ''' </summary>
    Private Function GroepenPaneel() As Control
        ' lijst met groepen
        _groepLijst.ItemTemplate = New FuncDataTemplate(Of RelatieGroep)(
            Function(g, ns)
                Dim regel As New Grid() With {.ColumnDefinitions = New ColumnDefinitions("*,Auto")}
                regel.Children.Add(New TextBlock() With {.Text = g?.Naam, .TextTrimming = TextTrimming.CharacterEllipsis})
                Dim teller As TextBlock = Kaart.CreateTextBlock(If(g Is Nothing, "", g.Aantal.ToString("#,##0")), "Muted")
                teller.Margin = New Thickness(8, 0, 0, 0)
                Grid.SetColumn(teller, 1)
                regel.Children.Add(teller)
                Return regel
            End Function)
        ' Selecting a group, also when LaadGroepenAsync sets SelectedItem, loads its members.
        AddHandler _groepLijst.SelectionChanged, Async Sub(s, e) Await ToonLedenAsync()
        Dim nieuweGroep As New Button() With {.Content = "+ Nieuwe groep", .IsVisible = _magGroepen, .HorizontalAlignment = HorizontalAlignment.Stretch}
        nieuweGroep.Classes.Add("Primary")
        ' A new RelatieGroep has Id 0, which GroepBewerkenAsync treats as a new group for the
        ' dialog title.
        AddHandler nieuweGroep.Click, Async Sub(s, e) Await GroepBewerkenAsync(New RelatieGroep())
        Dim lijstKolom As New DockPanel() With {.Width = 280, .Margin = New Thickness(0, 0, 18, 0)}
        DockPanel.SetDock(nieuweGroep, Dock.Top)
        nieuweGroep.Margin = New Thickness(0, 0, 0, 8)
        lijstKolom.Children.Add(nieuweGroep)
        Dim lijstRand As New Border() With {.BorderBrush = Thema.Borstel("#D5DBE1"), .BorderThickness = New Thickness(1), .CornerRadius = New CornerRadius(8), .ClipToBounds = True}
        lijstRand.Child = _groepLijst
        lijstKolom.Children.Add(lijstRand)

        _leden.Columns.Add(Kolom.Tekst("Nummer", "Nummer", 100, 0, Nothing))
        _leden.Columns.Add(Kolom.Lang("Naam", "Naam", 220, Nothing, 2, True))
        _leden.Columns.Add(Kolom.Tekst("Gemeente", "Gemeente", 140, 0, Nothing))
        _leden.Columns.Add(Kolom.Lang("E-mail", "Email", 200, Nothing, 1, True))
        _leden.Columns.Add(Kolom.Tekst("Soort", "Soort", 130, 0, Nothing))
        EnterOpent.Aan(_leden)
        ' Double-tapping a member opens the relation card for that member's RelatieId through
        ' GaMetTerug.
        AddHandler _leden.DoubleTapped, Sub(s, e)
                                            Dim lid As RelatieLid = TryCast(_leden.SelectedItem, RelatieLid)
                                            If lid IsNot Nothing Then
                                                _diensten.GaMetTerug(Function() New RelatieFicheView(_diensten, lid.RelatieId, "", ""), Me)
                                            End If
                                        End Sub

        ' relatie toevoegen aan de gekozen groep
        Dim toevoegen As New ZoekVak() With {
            .Watermark = "Relatie toevoegen: zoek op naam, nummer of gemeente…",
            .MinWidth = 340, .IsVisible = _magGroepen}
        ' The typed text goes to the relation search over all relations, with the box's
        ' cancellation token passed on.
        toevoegen.Snel = Async Function(t, annuleer) CType(Await _diensten.Relaties.ZoekAsync(t, RelatieFilter.Alle, False, 20, annuleer), IList)
        ' Each hit shows the name in bold and, below it, number, municipality and e-mail joined
        ' with " · ", leaving out empty parts.
        toevoegen.Weergave = Function(x)
                                 Dim k As RelatieKort = CType(x, RelatieKort)
                                 Dim box As New StackPanel() With {.Margin = New Thickness(4, 2)}
                                 box.Children.Add(New TextBlock() With {.Text = k.Naam, .FontWeight = FontWeight.SemiBold})
                                 box.Children.Add(New TextBlock() With {
                                                  .Text = String.Join(" · ", {k.Klantnummer, k.Gemeente, k.Email}.Where(Function(v) v <> "")),
                                                  .FontSize = 11, .Foreground = Thema.Borstel("#5F6773")})
                                 Return box
                             End Function
        ' Picking a hit clears the box and adds the relation to the selected group; without a
        ' selected group nothing is added. Reloading with the group's Id keeps it selected, so its
        ' count and members refresh.
        AddHandler toevoegen.Gekozen, Async Sub(x)
                                          toevoegen.Leeg()
                                          Dim g As RelatieGroep = TryCast(_groepLijst.SelectedItem, RelatieGroep)
                                          If g Is Nothing Then Exit Sub
                                          Await _diensten.RelatieGroepen.ToevoegenAsync(g.Id, {CType(x, RelatieKort).Id})
                                          Await LaadGroepenAsync(g.Id)
                                      End Sub

        Dim uitVerwijderen As New Button() With {.Content = "Uit de groep halen"}
        uitVerwijderen.Classes.Add("Secondary")
        AddHandler uitVerwijderen.Click, Async Sub(s, e)
                                             Dim g As RelatieGroep = TryCast(_groepLijst.SelectedItem, RelatieGroep)
                                             ' The selection is copied before the dialog opens, so
                                             ' the removal handles exactly the members the
                                             ' question counted.
                                             Dim gekozenLeden As List(Of RelatieLid) = _leden.SelectedItems.OfType(Of RelatieLid)().ToList()
                                             If g Is Nothing OrElse gekozenLeden.Count = 0 Then Exit Sub
                                             ' Any answer other than 1 leaves the members in the
                                             ' group.
                                             If Await Dialoog.VraagAsync(Me, "Uit de groep halen?",
                                                    VertaalFuncties.VtF($"{gekozenLeden.Count} relatie(s) uit ""{g.Naam}"" halen? De relaties zelf blijven."),
                                                    {"Annuleren", "Uit de groep"}) <> 1 Then Exit Sub
                                             Await _diensten.RelatieGroepen.VerwijderenAsync(g.Id, gekozenLeden.Select(Function(l) l.RelatieId))
                                             Await LaadGroepenAsync(g.Id)
                                         End Sub
        Dim groepMailen As New Button() With {.Content = "Mailen naar deze groep"}
        groepMailen.Classes.Add("Primary")
        ' Switches to the mailing tab with the group target and only this group checked. Changing
        ' the boxes already triggers Herteken; the explicit call still starts a count when no box
        ' changed state.
        AddHandler groepMailen.Click, Sub(s, e)
                                          Dim g As RelatieGroep = TryCast(_groepLijst.SelectedItem, RelatieGroep)
                                          If g IsNot Nothing Then
                                              _doel.SelectedIndex = 3
                                              For Each cb As CheckBox In _groepKeuze.Children.OfType(Of CheckBox)()
                                                  cb.IsChecked = (CInt(cb.Tag) = g.Id)
                                              Next
                                              _tabs.SelectedIndex = 0
                                              Herteken()
                                          End If
                                      End Sub
        Dim hernoemen As New Button() With {.Content = "Naam wijzigen"}
        hernoemen.Classes.Add("Ghost")
        AddHandler hernoemen.Click, Async Sub(s, e)
                                        Dim g As RelatieGroep = TryCast(_groepLijst.SelectedItem, RelatieGroep)
                                        If g Is Nothing Then Exit Sub
                                        Await GroepBewerkenAsync(g)
                                    End Sub
        Dim verwijderen As New Button() With {.Content = "Groep verwijderen"}
        verwijderen.Classes.Add("Ghost")
        AddHandler verwijderen.Click, Async Sub(s, e)
                                          Dim g As RelatieGroep = TryCast(_groepLijst.SelectedItem, RelatieGroep)
                                          If g Is Nothing Then Exit Sub
                                          ' After deleting, the reload runs without an Id, so the
                                          ' current selection's Id is looked up; the deleted group
                                          ' is no longer in the list, so the selection clears.
                                          If Await Dialoog.VraagAsync(Me, "Groep verwijderen?",
                                                 VertaalFuncties.VtF($"""{g.Naam}"" verwijderen ({g.Aantal} relaties)? De relaties zelf blijven; enkel de groep verdwijnt, ook in TALTENIX."),
                                                 {"Annuleren", "Verwijderen"}) <> 1 Then Exit Sub
                                          Await _diensten.RelatieGroepen.VerwijderGroepAsync(g.Id)
                                          Await LaadGroepenAsync()
                                      End Sub
        _groepKnoppen.Children.Add(groepMailen)
        ' Mailing to the group is always offered; taking out members, renaming and deleting only
        ' with group rights.
        If _magGroepen Then
            _groepKnoppen.Children.Add(uitVerwijderen)
            _groepKnoppen.Children.Add(hernoemen)
            _groepKnoppen.Children.Add(verwijderen)
        End If

        ' kolom met naam + knoppen + toevoegvak + tip
        Dim ledenKolom As New StackPanel() With {.Spacing = 8, .Margin = New Thickness(0, 0, 0, 8)}
        ledenKolom.Children.Add(Ouder.Los(_groepTitel))
        ledenKolom.Children.Add(Ouder.Los(_groepKnoppen))
        ledenKolom.Children.Add(toevoegen)
        Dim verdeeltip As TextBlock = Kaart.CreateTextBlock("Ook in de lijst Klanten en leveranciers: kies er een of meer (Ctrl+klik, Shift+klik) en rechtsklik › Aan een groep toevoegen.", "Muted")
        verdeeltip.TextWrapping = TextWrapping.Wrap
        ledenKolom.Children.Add(verdeeltip)
        Dim ledenPaneel As New DockPanel()
        DockPanel.SetDock(ledenKolom, Dock.Top)
        ledenPaneel.Children.Add(ledenKolom)
        ledenPaneel.Children.Add(Ouder.Los(_leden))

        _groepTitel.Text = "Kies links een groep"
        Dim rij As New Grid() With {.ColumnDefinitions = New ColumnDefinitions("Auto,*")}
        rij.Children.Add(lijstKolom)
        Grid.SetColumn(ledenPaneel, 1)
        rij.Children.Add(ledenPaneel)
        Return rij
    End Function

    ''' <summary>
    ''' Reloads the groups from the service and rebuilds both the group checkboxes and the group
    ''' list. kies selects the group with that Id, while 0 keeps the current selection by its Id. On
    ''' a load error the previous _groepen stays and only a message is shown.
    ''' </summary>
    Private Async Function LaadGroepenAsync(Optional kies As Integer = 0) As Task
        Try
            _groepen = Await _diensten.RelatieGroepen.GroepenAsync()
        Catch ex As Exception
            _melding.Text = VertaalFuncties.Vt("Groepen laden lukte niet: ") & ex.Message
            Exit Function
        End Try
        ' Checked group Ids are remembered before the boxes are rebuilt and applied to the new
        ' ones, so a reload does not lose the mailing selection.
        Dim aangevinkt As HashSet(Of Integer) = (From cb As CheckBox In _groepKeuze.Children.OfType(Of CheckBox)() Where cb.IsChecked.GetValueOrDefault() Select CInt(cb.Tag)).ToHashSet()
        _groepKeuze.Children.Clear()
        For Each g In _groepen
            ' IsChecked is set in the initializer before the handler is attached, so rebuilding
            ' does not itself start a count.
            Dim cb As New CheckBox() With {.Content = String.Format("{0}  ({1})", g.Naam, g.Aantal), .Tag = g.Id, .IsChecked = aangevinkt.Contains(g.Id)}
            AddHandler cb.IsCheckedChanged, AddressOf Herteken
            _groepKeuze.Children.Add(cb)
        Next
        ' Placeholder text when there are no groups; Doelgroep only reads CheckBox children, so it
        ' is ignored there.
        If _groepen.Count = 0 Then _groepKeuze.Children.Add(Kaart.CreateTextBlock("Nog geen groepen (tabblad Groepen).", "Muted"))
        ' Resolved before ItemsSource is replaced, since replacing it can change SelectedItem.
        Dim teKiezen As Integer = If(kies = 0, If(TryCast(_groepLijst.SelectedItem, RelatieGroep)?.Id, 0), kies)
        _groepLijst.ItemsSource = _groepen
        ' Matching by Id picks the new object for the same group; no match, for example with Id 0,
        ' leaves nothing selected, and ToonLedenAsync then clears the members.
        _groepLijst.SelectedItem = _groepen.FirstOrDefault(Function(g) g.Id = teKiezen)
    End Function

    ''' <summary>
    ''' Shows the selected group's title and members; with no selection the buttons are hidden and
    ''' the grid is emptied.
    ''' </summary>
    Private Async Function ToonLedenAsync() As Task
        Dim g As RelatieGroep = TryCast(_groepLijst.SelectedItem, RelatieGroep)
        _groepKnoppen.IsVisible = (g IsNot Nothing)
        If g Is Nothing Then
            _leden.ItemsSource = Nothing
            _groepTitel.Text = "Kies links een groep"
            Exit Function
        End If
        ' The code is added only when it is filled in and differs from the name; a group
        ' "Nieuwjaar" with code "NJ" gets " · code NJ".
        _groepTitel.Text = VertaalFuncties.VtF($"{g.Naam} · {g.Aantal:#,##0} relaties") &
                           If(g.Code <> "" AndAlso g.Code <> g.Naam, String.Format(" · code {0}", g.Code), "")
        Try
            _leden.ItemsSource = Await _diensten.RelatieGroepen.LedenAsync(g.Id)
        Catch ex As Exception
            _groepTitel.Text = VertaalFuncties.Vt("Laden mislukt: ") & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Shows a name and code dialog until the user cancels or the save succeeds. The same text
    ''' boxes return each round, so typed values survive an error. Saving sends a new object with
    ''' the old Id, so the RelatieGroep in the list is left unchanged when saving fails.
    ''' </summary>
    Private Async Function GroepBewerkenAsync(g As RelatieGroep) As Task
        Dim naam As New TextBox() With {.Text = g.Naam, .Watermark = "Naam, bv. ""Nieuwjaarskaart"""}
        Dim code As New TextBox() With {.Text = g.Code, .Watermark = "Korte code (leeg = de naam)"}
        Dim stel As New StackPanel() With {.Spacing = 8}
        stel.Children.Add(Veld("Naam", naam))
        stel.Children.Add(Veld("Code", code))
        Do
            If Await Dialoog.ToonAsync(Me, If(g.Id = 0, "Nieuwe groep", "Groep wijzigen"), stel, 460, {"Annuleren", "Bewaren"}) <> 1 Then Exit Function
            Dim fout As String = ""
            Dim bewaardId As Integer = 0
            Try
                ' The returned value is passed to LaadGroepenAsync as the Id to select, so a newly
                ' created group ends up selected.
                bewaardId = Await _diensten.RelatieGroepen.BewaarGroepAsync(
                    New RelatieGroep With {.Id = g.Id, .Naam = naam.Text, .Code = code.Text})
            Catch ex As Exception
                fout = ex.Message
            End Try
            If fout = "" Then
                Await LaadGroepenAsync(bewaardId)
                Exit Function
            End If
            ' After the error is shown, the loop opens the edit dialog again.
            Await Dialoog.VraagAsync(Me, "Niet bewaard", fout, {"Terug"})
        Loop
    End Function

#End Region
    ''' <summary>
    ''' Gets the recipients for the current choice and fills the count and explanation texts. Two
    ''' choices cannot yield addresses and are answered without a query, with an empty list rather
    ''' than Nothing.
    ''' </summary>
    Private Async Function TelAsync() As Task
        ' Taking a new number here also makes any older count still waiting discard its result.
        _telNr += 1
        Dim nr As Integer = _telNr
        Dim g As MailingDoelgroep = Doelgroep()
        If g.Soort = "groepen" AndAlso g.GroepIds.Count = 0 Then
            _ontvangers = New MailingOntvangers()
            _telling.Text = "Kies een of meer groepen"
            _uitleg.Text = ""
            Exit Function
        End If
        If Not g.RelatieAdres AndAlso Not g.Contacten Then
            _ontvangers = New MailingOntvangers()
            _telling.Text = "Kies welke adressen"
            _uitleg.Text = ""
            Exit Function
        End If
        Try
            Dim resultaat As MailingOntvangers = Await _diensten.RelatieGroepen.OntvangersAsync(g)
            ' A newer count or change started in the meantime; only its result counts.
            If nr <> _telNr Then Exit Function
            _ontvangers = resultaat
            Dim aantal As Integer = _ontvangers.Adressen.Count
            _telling.Text = If(aantal = 1,
                VertaalFuncties.VtF($"{aantal:#,##0} e-mailadres"),
                VertaalFuncties.VtF($"{aantal:#,##0} e-mailadressen"))
            ' Exclusion reasons are grouped by their start: every reason beginning with "ongeldig"
            ' or "afgemeld" counts under that word, and others under their full text. Three
            ' "ongeldig …" and two "afgemeld …" entries give "3 ongeldig, 2 afgemeld".
            Dim uitgeslotenPerReden As IEnumerable(Of String) = _ontvangers.Uitgesloten.
                GroupBy(Function(u) If(u.Item2.StartsWith("ongeldig"), "ongeldig", If(u.Item2.StartsWith("afgemeld"), "afgemeld", u.Item2))).
                Select(Function(x) String.Format("{0:#,##0} {1}", x.Count(), VertaalFuncties.Vt(x.Key)))
            ' Division is floating point in Visual Basic, so Math.Ceiling rounds up: 401 addresses
            ' give 2 mails, and the note only appears above PerMail.
            _uitleg.Text = If(_ontvangers.Uitgesloten.Count = 0, VertaalFuncties.Vt("Iedereen heeft een geldig adres."),
                              VertaalFuncties.Vt("Niet erbij: ") & String.Join(", ", uitgeslotenPerReden) & ".") &
                           If(aantal > PerMail, VertaalFuncties.VtF($" Dat worden {Math.Ceiling(aantal / PerMail)} mails van maximaal {PerMail} adressen."), "")
        Catch ex As Exception
            ' An outdated count's failure is dropped too, so it cannot overwrite a newer result.
            If nr <> _telNr Then Exit Function
            _telling.Text = "Tellen lukte niet"
            _uitleg.Text = ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Shows the last counted addresses and the excluded names with their reasons in one dialog;
    ''' does nothing while a count is pending.
    ''' </summary>
    Private Async Function BekijkAsync() As Task
        If _ontvangers Is Nothing Then Exit Function
        Dim ontvangers As New DataGrid() With {.AutoGenerateColumns = False, .IsReadOnly = True, .Height = 300}
        ontvangers.ItemsSource = _ontvangers.Adressen
        ontvangers.Columns.Add(Kolom.Tekst("E-mail", "Email", 240, 0, Nothing))
        ontvangers.Columns.Add(Kolom.Tekst("Naam", "Naam", 200, 0, Nothing))
        ontvangers.Columns.Add(Kolom.Tekst("Relatie", "Relatie", 0, 160, Nothing))
        ontvangers.Columns.Add(Kolom.Tekst("Van", "Herkomst", 70, 0, Nothing))
        Dim uitlijst As New DataGrid() With {.AutoGenerateColumns = False, .IsReadOnly = True, .Height = 160}
        ' Excluded entries are name and reason pairs, turned into objects with Naam and Reden so
        ' the columns can bind to them.
        uitlijst.ItemsSource = _ontvangers.Uitgesloten.Select(Function(u) New With {.Naam = u.Item1, .Reden = u.Item2}).ToList()
        uitlijst.Columns.Add(Kolom.Tekst("Naam", "Naam", 0, 200, Nothing))
        uitlijst.Columns.Add(Kolom.Tekst("Waarom niet", "Reden", 260, 0, Nothing))
        Dim stel As New StackPanel() With {.Spacing = 8}
        stel.Children.Add(Kaart.CreateTextBlock(VertaalFuncties.VtF($"{_ontvangers.Adressen.Count:#,##0} adressen"), "FieldLabel"))
        stel.Children.Add(ontvangers)
        stel.Children.Add(Kaart.CreateTextBlock(VertaalFuncties.VtF($"Niet erbij ({_ontvangers.Uitgesloten.Count:#,##0})"), "FieldLabel"))
        stel.Children.Add(uitlijst)
        Await Dialoog.ToonAsync(Me, VertaalFuncties.Vt("Ontvangers: ") & DoelgroepTekst(True), stel, 900, {"Sluiten"})
    End Function

    ''' <summary>
    ''' Writes the current addresses to an Excel file: a header row, one row per address and four
    ''' column widths. Nothing happens without addresses.
    ''' </summary>
    Private Async Function ExportAsync() As Task
        If _ontvangers Is Nothing OrElse _ontvangers.Adressen.Count = 0 Then Exit Function
        Dim bestand As IStorageFile = Await TopLevel.GetTopLevel(Me).StorageProvider.SaveFilePickerAsync(
            New FilePickerSaveOptions() With {.Title = VertaalFuncties.Vt("Adressen bewaren"),
                                              .SuggestedFileName = $"mailing {Date.Today:yyyy-MM-dd}.xlsx",
                                              .DefaultExtension = "xlsx",
                                              .FileTypeChoices = {New FilePickerFileType("Excel") With {.Patterns = {"*.xlsx"}}}})
        ' A cancelled picker, or a file without a local path, ends the export without a message.
        Dim pad As String = If(bestand?.TryGetLocalPath(), Nothing)
        If String.IsNullOrEmpty(pad) Then Exit Function
        Try
            Dim xls As New ExcelBestand()
            Dim blad = xls.NieuwBlad("Adressen")
            blad.Rijen.Add(New Object() {"E-mail", "Naam", "Relatie", "Van"})
            For Each a In _ontvangers.Adressen
                blad.Rijen.Add(New Object() {a.Email, a.Naam, a.Relatie, a.Herkomst})
            Next
            blad.Breedtes.AddRange({36.0, 32.0, 36.0, 10.0})
            xls.Bewaar(pad)
            _melding.Text = VertaalFuncties.VtF($"{_ontvangers.Adressen.Count} adressen bewaard in {pad}.")
        Catch ex As Exception
            _melding.Text = VertaalFuncties.Vt("Bewaren lukte niet: ") & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Adds picked files by local path, skipping duplicates and files without one; a cancelled
    ''' picker returns Nothing, which is treated as no files.
    ''' </summary>
    Private Async Function BijlageAsync() As Task
        Dim bestanden = Await TopLevel.GetTopLevel(Me).StorageProvider.OpenFilePickerAsync(
            New FilePickerOpenOptions() With {.Title = VertaalFuncties.Vt("Bijlage"), .AllowMultiple = True})
        For Each f In If(bestanden, New List(Of IStorageFile)())
            Dim pad As String = f.TryGetLocalPath()
            If Not String.IsNullOrEmpty(pad) AndAlso Not _bijlagenLijst.Contains(pad) Then _bijlagenLijst.Add(pad)
        Next
        ToonBijlagen()
    End Function
    ''' <summary>
    ''' Entry point for the three send buttons. test sends one sample to Aan; otherwise fields in
    ''' the text lead to PersoonlijkAsync, and without fields the addresses go out in BCC chunks
    ''' addressed to Aan, opened for review when tonen is set.
    ''' </summary>
    Private Async Function VerstuurAsync(test As Boolean, tonen As Boolean) As Task
        Dim aan As String = If(_aan.Text, "").Trim()
        Dim onderwerp As String = If(_onderwerp.Text, "").Trim()
        Dim html As String = If(_editor.Html, "")
        ' Only an "@" is required here; the address is not checked further.
        If Not aan.Contains("@"c) Then _melding.Text = "Vul bij Aan je eigen e-mailadres in." : Exit Function
        If onderwerp = "" Then _melding.Text = "Vul een onderwerp in." : Exit Function
        ' Fields in either the subject or the body switch the whole mailing to one mail per
        ' address.
        Dim heeftVelden As Boolean = MetVelden(onderwerp) OrElse MetVelden(html)
        If test Then
            Try
                ' The test fills fields as for the first counted address; without a count it uses
                ' a sample row with the Aan address and "Voorbeeld" as names.
                Dim eerste As MailingAdres = If(_ontvangers?.Adressen.FirstOrDefault(), New MailingAdres() With {.Email = aan, .Naam = "Voorbeeld", .Relatie = "Voorbeeld"})
                ' The "[test] " prefix marks the sample, and the attachments go along as in the
                ' real run.
                Mailprogramma.Verstuur(New MailBericht() With {.Aan = aan, .Onderwerp = "[test] " & Invullen(onderwerp, eerste, False), .Html = Invullen(html, eerste, True)}, _bijlagenLijst)
                _melding.Text = VertaalFuncties.VtF($"Testmail verstuurd naar {aan}.") &
                                If(heeftVelden, VertaalFuncties.VtF($" Velden ingevuld zoals voor {If(eerste.Naam <> "", eerste.Naam, eerste.Email)}."), "")
            Catch ex As Exception
                _melding.Text = VertaalFuncties.Vt("Versturen lukte niet: ") & ex.Message
            End Try
            Exit Function
        End If
        ' A pending count also counts as no recipients here.
        If _ontvangers Is Nothing OrElse _ontvangers.Adressen.Count = 0 Then _melding.Text = "Er zijn geen ontvangers." : Exit Function
        ' met velden wordt elk adres een eigen mail, aan die ene ontvanger, want anders laten de velden zich niet invullen
        If heeftVelden Then
            Await PersoonlijkAsync(aan, onderwerp, html, tonen)
            Exit Function
        End If
        ' Chunk gives parts of at most PerMail addresses, the last part holding the rest.
        Dim delen As List(Of String()) = _ontvangers.Adressen.Select(Function(a) a.Email).Chunk(PerMail).ToList()
        ' Opening is limited to 5 mails; above that the user has to send directly or narrow the
        ' target. With PerMail at 400 that allows up to 2,000 addresses.
        If tonen AndAlso delen.Count > 5 Then
            _melding.Text = VertaalFuncties.VtF($"Dat zijn {delen.Count} mails: te veel om één voor één te openen. Gebruik Versturen (of maak de doelgroep kleiner).")
            Exit Function
        End If
        Dim tekst As String = If(delen.Count = 1,
            VertaalFuncties.VtF($"{_ontvangers.Adressen.Count:#,##0} adressen ({DoelgroepTekst(True)}) in BCC, {delen.Count} mail aan {aan}"),
            VertaalFuncties.VtF($"{_ontvangers.Adressen.Count:#,##0} adressen ({DoelgroepTekst(True)}) in BCC, {delen.Count} mails aan {aan}"))
        If Await Dialoog.VraagAsync(Me, If(tonen, "Openen in Outlook?", "Mailing versturen?"),
               VertaalFuncties.VtF($"""{onderwerp}"" naar {tekst}.") &
               If(_bijlagenLijst.Count > 0, VertaalFuncties.VtF($" Met {_bijlagenLijst.Count} bijlage(n)."), "") &
               If(tonen, VertaalFuncties.Vt(" Je verstuurt ze zelf vanuit Outlook."), VertaalFuncties.Vt(" De mails vertrekken meteen via Outlook.")),
               {"Annuleren", If(tonen, "Openen", "Versturen")}) <> 1 Then Exit Function
        ' Called once before the loop, with True when sending and False when only opening.
        Await Mailprogramma.KlaarVoorAsync(Not tonen)
        Dim verstuurd As Integer = 0
        Dim reden As String = ""
        ' Stops at the first failing mail; the mails before it stay counted.
        For Each groep In delen
            Dim mail As New MailBericht() With {.Aan = aan, .Bcc = String.Join(";", groep), .Onderwerp = onderwerp, .Html = html}
            Try
                If tonen Then Mailprogramma.Open(mail, _bijlagenLijst) Else Mailprogramma.Verstuur(mail, _bijlagenLijst)
                verstuurd += 1
            Catch ex As Exception
                reden = ex.Message
                Exit For
            End Try
        Next
        ' Every chunk but the last is full, so the product is exact until the last chunk and Min
        ' caps it at the total. With 950 addresses and all 3 sent: Min(950, 1200) = 950; stopped
        ' after 2: Min(950, 800) = 800.
        Dim bereikt As Integer = Math.Min(delen.Sum(Function(d) d.Length), verstuurd * PerMail)
        ' Only real sends are logged, with the untranslated target text; a logging failure is
        ' swallowed so the result message still appears.
        If verstuurd > 0 AndAlso Not tonen Then
            Try : Await _diensten.RelatieGroepen.MailingGelogdAsync(onderwerp, DoelgroepTekst(False), bereikt)
            Catch : End Try
        End If
        _melding.Text = If(reden = "",
            If(tonen, VertaalFuncties.VtF($"{verstuurd} mail(s) klaargezet in Outlook."),
                      VertaalFuncties.VtF($"Verstuurd: {verstuurd} mail(s), {bereikt:#,##0} adressen in BCC.")),
            VertaalFuncties.VtF($"Na {verstuurd} van {delen.Count} mails gestopt: {reden}"))
    End Function

    ''' <summary>Met velden: één mail per adres, elk aan de ontvanger zelf, met die velden
    ''' ingevuld; de bijlagen gaan telkens mee.</summary>
    Private Async Function PersoonlijkAsync(aan As String, onderwerp As String, html As String, tonen As Boolean) As Task
        ' Uses the counted list as it is; each address gets its own mail with subject and body
        ' filled in for it.
        Dim adressen As List(Of MailingAdres) = _ontvangers.Adressen
        ' The same limit of 5 as in BCC mode, but here it counts addresses, since each one becomes
        ' a separate mail.
        If tonen AndAlso adressen.Count > 5 Then
            _melding.Text = VertaalFuncties.VtF($"Met velden wordt het één mail per adres: {adressen.Count} mails, te veel om één voor één te openen. Gebruik Versturen (of maak de doelgroep kleiner).")
            Exit Function
        End If
        If Await Dialoog.VraagAsync(Me, If(tonen, "Openen in Outlook?", "Persoonlijke mailing versturen?"),
               VertaalFuncties.VtF($"""{onderwerp}"": {adressen.Count:#,##0} persoonlijke mails ({DoelgroepTekst(True)}), elk rechtstreeks aan de ontvanger met de velden ingevuld.") &
               If(_bijlagenLijst.Count > 0, VertaalFuncties.VtF($" Met {_bijlagenLijst.Count} bijlage(n)."), "") &
               If(tonen, VertaalFuncties.Vt(" Je verstuurt ze zelf vanuit Outlook."), VertaalFuncties.Vt(" De mails vertrekken via Outlook; bij veel adressen duurt dat even.")),
               {"Annuleren", If(tonen, "Openen", "Versturen")}) <> 1 Then Exit Function
        Await Mailprogramma.KlaarVoorAsync(Not tonen)
        Dim verstuurd As Integer = 0
        Dim reden As String = ""
        For Each a In adressen
            ' Fields are filled per address, HTML-encoded only in the body.
            Dim mail As New MailBericht() With {.Aan = a.Email, .Onderwerp = Invullen(onderwerp, a, False), .Html = Invullen(html, a, True)}
            Try
                If tonen Then Mailprogramma.Open(mail, _bijlagenLijst) Else Mailprogramma.Verstuur(mail, _bijlagenLijst)
                verstuurd += 1
                ' Every 25 mails the progress text is updated and Task.Delay(1) yields to the UI
                ' thread so the text can be drawn during a long run.
                If verstuurd Mod 25 = 0 Then
                    _melding.Text = VertaalFuncties.VtF($"Bezig: {verstuurd} van {adressen.Count}…")
                    Await Task.Delay(1)
                End If
            Catch ex As Exception
                ' The failing address is kept in the reason so the message shows where the run
                ' stopped.
                reden = String.Format("{0}: {1}", a.Email, ex.Message)
                Exit For
            End Try
        Next
        If verstuurd > 0 AndAlso Not tonen Then
            ' The logged count is the number of mails sent, one address each.
            Try : Await _diensten.RelatieGroepen.MailingGelogdAsync(onderwerp, DoelgroepTekst(False), verstuurd)
            Catch : End Try
        End If
        _melding.Text = If(reden = "",
            If(tonen, VertaalFuncties.VtF($"{verstuurd} mail(s) klaargezet in Outlook."),
                      VertaalFuncties.VtF($"Verstuurd: {verstuurd:#,##0} persoonlijke mails.")),
            VertaalFuncties.VtF($"Na {verstuurd} van {adressen.Count} mails gestopt bij {reden}"))
    End Function

#Region "Verstuurd"

    ''' <summary>
    ''' Builds the sent-mailings grid with time, sender, subject, target text and address count,
    ''' loaded from the service each time the tab opens; on an error a text block with the message
    ''' takes the grid's place.
    ''' </summary>
    Private Async Function VerstuurdAsync() As Task(Of Control)
        Dim lijst As New DataGrid() With {.AutoGenerateColumns = False, .IsReadOnly = True}
        lijst.Columns.Add(Kolom.Tekst("Wanneer", "Tijd", 140, 0, "{0:dd/MM/yyyy HH:mm}"))
        lijst.Columns.Add(Kolom.Tekst("Door", "Door", 110, 0, Nothing))
        lijst.Columns.Add(Kolom.Lang("Onderwerp", "Onderwerp", 220, Nothing, 2, True))
        lijst.Columns.Add(Kolom.Lang("Aan", "Doelgroep", 220, Nothing, 2, True))
        lijst.Columns.Add(Kolom.Rechts("Adressen", "Aantal", "{0:#,##0}", 90, False))
        Try
            lijst.ItemsSource = Await _diensten.RelatieGroepen.MailingsAsync(200)
        Catch ex As Exception
            Return Kaart.CreateTextBlock(VertaalFuncties.Vt("Laden mislukt: ") & ex.Message, "Muted")
        End Try
        Return lijst
    End Function

#End Region
End Class
