' Builds the KBO prospecting screen: a tree of checkable activities on the left and a filterable
' grid of companies on the right, with period, region, province, name, follow-up and legal-person
' filters above the grid. Most filter controls call FilterGewijzigd; the name box and the
' follow-up choice call LijstOpnieuw directly. Three dispatcher timers collapse bursts of input
' into single runs of FilterBoom, TellingenAsync and LijstAsync. The constructor only creates and
' wires the controls, then posts RunStartupAsync to the UI thread, so loading starts after
' construction has finished.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Controls.Primitives
Imports Avalonia.Controls.Templates
Imports Avalonia.Data
Imports Avalonia.Input
Imports Avalonia.Layout
Imports Avalonia.Media
Imports Avalonia.Styling
Imports Avalonia.Threading
Imports AvaloniaEdit
Imports PrivoNix.Aanmelding
Imports PrivoNix.Contract
Imports PrivoNix.Kbo

Partial Public Class KboView
    Inherits UserControl
    Implements ILaadbaar

    ''' <summary>
    ''' ReadOnly, so this view keeps a single completion source and anything awaiting it sees one
    ''' completion only.
    ''' </summary>
    Private ReadOnly _klaar As New TaskCompletionSource(Of Boolean)()
    ''' <summary>
    ''' Starts empty; it wraps and sits under the page subtitle in the header.
    ''' </summary>
    Private ReadOnly _stand As TextBlock = Kaart.CreateTextBlock("", "PageSubtitle")
    ''' <summary>
    ''' Each keystroke restarts _zoekKlok, so the tree is filtered only once typing pauses for 250
    ''' ms.
    ''' </summary>
    Private ReadOnly _zoekActiviteit As New TextBox With {.Name = "TxtKboActiviteit", .Watermark = "Zoek een activiteit: elektr, dakwerk, 43211…", .MinHeight = 34}
    Private ReadOnly _enkelHoofd As New CheckBox With {.Content = "Enkel hoofdactiviteit"}
    Private ReadOnly _gekozenTekst As TextBlock = Kaart.CreateTextBlock("", "Muted")
    ''' <summary>
    ''' Its items come from _wortels, and the template below takes each node's children from
    ''' Zichtbaar.
    ''' </summary>
    Private ReadOnly _boom As New TreeView()
    Private ReadOnly _wortels As New ObservableCollection(Of KboKnoop)()
    ''' <summary>
    ''' The "Alles uit" handler also walks this dictionary's parentless nodes, so roots can be held
    ''' here as well as in _wortels.
    ''' </summary>
    Private ReadOnly _knopen As New Dictionary(Of String, KboKnoop)()
    Private ReadOnly _keuzes As New Button With {.Content = "Bewaarde keuzes ▾"}
    Private ReadOnly _van As New CalendarDatePicker With {.Width = 140}
    Private ReadOnly _tot As New CalendarDatePicker With {.Width = 140}
    Private ReadOnly _regio As New TextBox With {.Watermark = "Postcode of gemeente: 2440, Mol, 39…", .Width = 250}
    ''' <summary>
    ''' "Alle provincies" is prepended at index 0 and selected by default, so each province sits one
    ''' index higher than in KboProvincies.Namen: index 3 is Namen(2).
    ''' </summary>
    Private ReadOnly _provincie As New ComboBox With {.Width = 170, .SelectedIndex = 0,
        .ItemsSource = (New List(Of String) From {"Alle provincies"}).Concat(KboProvincies.Namen).ToList()}
    Private ReadOnly _zoek As New TextBox With {.Watermark = "Naam of ondernemingsnummer", .Width = 220}
    Private ReadOnly _rechtspersonen As New CheckBox With {.Content = "Enkel rechtspersonen", .IsChecked = True}
    Private ReadOnly _nieuw As New CheckBox With {.Content = "Enkel wie nog niet in TALTENIX staat"}
    ''' <summary>
    ''' Changing this selection calls LijstOpnieuw directly, not FilterGewijzigd.
    ''' </summary>
    Private ReadOnly _opvolging As New ComboBox With {.Width = 190, .SelectedIndex = 0,
        .ItemsSource = New List(Of String) From {"Alle bedrijven", "Opgevolgd (prospectenlijst)", "Mijn opvolging", "Vandaag te bellen", "Nog geen contact"}}
    Private ReadOnly _aantal As TextBlock = Kaart.CreateTextBlock("", "Muted")
    Private ReadOnly _prospect As New Button With {.Content = "Als prospect toevoegen…"}
    Private ReadOnly _zoekWeb As New Button With {.Content = "Zoek op internet ↗", .IsEnabled = False}
    Private ReadOnly _companyweb As New Button With {.Content = "Companyweb ↗", .IsEnabled = False}
    ''' <summary>
    ''' Extended selection lets Ctrl+click and Shift+click pick several companies for the prospect
    ''' button, while the context menu items act on SelectedItem only.
    ''' </summary>
    Private ReadOnly _grid As New DataGrid With {.AutoGenerateColumns = False, .IsReadOnly = True, .SelectionMode = DataGridSelectionMode.Extended, .CanUserSortColumns = True}
    Private ReadOnly _inhoud As New ContentControl()
    ''' <summary>
    ''' Not ReadOnly, so the whole dictionary can be swapped for another instance.
    ''' </summary>
    Private _nace As New Dictionary(Of String, String)()
    ''' <summary>
    ''' The tick handlers below stop their timer before doing any work, so each restart yields at
    ''' most one run, 400, 350 or 250 ms after the last restart.
    ''' </summary>
    Private ReadOnly _tellingenKlok As New DispatcherTimer With {.Interval = TimeSpan.FromMilliseconds(400)}
    Private ReadOnly _lijstKlok As New DispatcherTimer With {.Interval = TimeSpan.FromMilliseconds(350)}
    Private ReadOnly _zoekKlok As New DispatcherTimer With {.Interval = TimeSpan.FromMilliseconds(250)}

    Public Sub New(diensten As Diensten)
        _services = diensten
        ' The result both hides the prospect button and gates its enabling on selection.
        _magRelaties = diensten.Mag(11, Toegang.Bewerken)
        ' Stored as 1 when Vertaling.IsFrans is true, otherwise 2.
        _taal = If(Vertaling.IsFrans, 1, 2)
        Dim kop = New StackPanel With {.Spacing = 4}
        kop.Children.Add(Kaart.CreateTextBlock("Prospectie (KBO)", "PageTitle"))
        Dim ondertitel = Kaart.CreateTextBlock("Vink links de activiteiten aan; rechts staan de bedrijven die er minstens één van hebben (hoofd- of nevenactiviteit), nieuwste eerst. Dubbelklik opent de relatie als ze al in TALTENIX staat, anders de onderneming in de KBO.", "PageSubtitle")
        ondertitel.TextWrapping = TextWrapping.Wrap
        kop.Children.Add(ondertitel)
        _stand.TextWrapping = TextWrapping.Wrap
        kop.Children.Add(_stand)

        ' De lay-out: de boom links (de activiteiten te zoeken bovenaan), de lijst bedrijven
        ' die zo'n activiteiten hebben rechts.
        Dim stijl = New Style(Function(x) x.OfType(Of TreeViewItem)())
        ' Two-way, so expanding a row by hand sets IsOpen on the node, and setting IsOpen from
        ' code expands or collapses the row.
        stijl.Setters.Add(New Setter(TreeViewItem.IsExpandedProperty, New Binding("IsOpen") With {.Mode = BindingMode.TwoWay}))
        _boom.Styles.Add(stijl)
        ' With horizontal scrolling off, long labels are cut by the ellipsis trimming below
        ' instead of widening the tree.
        ScrollViewer.SetHorizontalScrollBarVisibility(_boom, ScrollBarVisibility.Disabled)
        _boom.ItemsSource = _wortels
        ' The second function supplies the child items, so only the nodes in a node's Zichtbaar
        ' collection appear under it.
        _boom.ItemTemplate = New FuncTreeDataTemplate(Of KboKnoop)(
            Function(k, ns)
                ' Not three-state, so a click only toggles between checked and unchecked; the
                ' two-way binding writes that back to the node's IsChecked.
                Dim vink = New CheckBox With {.IsThreeState = False, .VerticalAlignment = VerticalAlignment.Center,
                                              .Margin = New Thickness(0, 0, 6, 0), .MinWidth = 0}
                vink.Bind(ToggleButton.IsCheckedProperty, New Binding("IsChecked") With {.Mode = BindingMode.TwoWay})
                Dim lbl = New TextBlock With {.VerticalAlignment = VerticalAlignment.Center,
                                              .TextTrimming = TextTrimming.CharacterEllipsis}
                lbl.Bind(TextBlock.TextProperty, New Binding("Label"))
                lbl.Bind(ToolTip.TipProperty, New Binding("Label"))
                ' Right-aligned, tabular figures with a 48-pixel minimum keep the counts lined up
                ' from row to row.
                Dim aantal = New TextBlock With {.VerticalAlignment = VerticalAlignment.Center,
                                                 .Margin = New Thickness(0, 0, 10, 0), .FontFeatures = Kolom.Tabulair,
                                                 .MinWidth = 48, .TextAlignment = TextAlignment.Right}
                aantal.Classes.Add("Muted")
                aantal.Bind(TextBlock.TextProperty, New Binding("AantalTekst"))
                ' Checkbox and count take their natural width; the label gets the rest, which is
                ' what lets its trimming apply.
                Dim rij = New Grid With {.ColumnDefinitions = New ColumnDefinitions("Auto,Auto,*")}
                rij.Bind(Visual.OpacityProperty, New Binding("Doorzichtig"))
                rij.Children.Add(vink)
                Grid.SetColumn(aantal, 1)
                rij.Children.Add(aantal)
                Grid.SetColumn(lbl, 2)
                rij.Children.Add(lbl)
                Return rij
            End Function, Function(k) k.Zichtbaar)
        ToolTip.SetTip(_enkelHoofd, "Uit: hoofd- én nevenactiviteiten tellen mee (standaard). Aan: enkel de hoofdactiviteit.")
        ' De knoppen "Bewaarde keuzes" en "Alles uit" boven de boom, naast "Enkel hoofdactiviteit".
        _keuzes.Classes.Add("Secondary")
        Dim alles = New Button With {.Content = "Alles uit"}
        alles.Classes.Add("Secondary")
        AddHandler alles.Click, Sub(s, e)
                                    ' Walks a snapshot of _wortels plus every parentless node in
                                    ' _knopen, unchecking each one and everything beneath it; a
                                    ' node in both sets is simply cleared twice.
                                    For Each k In CType(_wortels.ToList(), IEnumerable(Of KboKnoop)).Concat(_knopen.Values.Where(Function(n) n.Ouder Is Nothing))
                                        k.ZetOmlaag(False)
                                    Next
                                    ' Called once after all nodes have been cleared.
                                    Gekozen()
                                End Sub
        AddHandler _keuzes.Click, AddressOf ToonKeuzesClick

        ' Zoekveld + knoppen staan volledig in de linkerkolom.
        Dim rechts = New WrapPanel With {.Orientation = Orientation.Horizontal}
        For Each btn In New Control() {_enkelHoofd, alles, _keuzes}
            btn.Margin = New Thickness(0, 0, 10, 6)
            btn.VerticalAlignment = VerticalAlignment.Center
            rechts.Children.Add(btn)
        Next

        ' The tree sits in the only star row, so it takes whatever height the title, search box,
        ' buttons and chosen-text rows leave.
        Dim links = New Grid With {.RowDefinitions = New RowDefinitions("Auto,Auto,Auto,*,Auto")}
        Dim titel = Kaart.CreateTextBlock("Activiteiten (NACE 2025)", "SectionTitle")
        titel.Margin = New Thickness(0, 0, 0, 8)
        links.Children.Add(titel)
        Grid.SetRow(_zoekActiviteit, 1)
        links.Children.Add(_zoekActiviteit)
        rechts.Margin = New Thickness(0, 8, 0, 4)
        Grid.SetRow(rechts, 2)
        links.Children.Add(rechts)
        Grid.SetRow(_boom, 3)
        links.Children.Add(_boom)
        _gekozenTekst.Margin = New Thickness(0, 6, 0, 0)
        _gekozenTekst.TextWrapping = TextWrapping.Wrap
        Grid.SetRow(_gekozenTekst, 4)
        links.Children.Add(_gekozenTekst)
        Dim linkskaart = New Border With {.Child = links, .Padding = New Thickness(14), .CornerRadius = New CornerRadius(10), .BorderThickness = New Thickness(1)}
        linkskaart.Classes.Add("Card")

        ' De periode (standaard de laatste 12 maanden) met snelknoppen: een rij controls onder de koptekst.
        Dim periodeRij = New WrapPanel With {.Orientation = Orientation.Horizontal}
        Dim van = Kaart.CreateTextBlock("Gestart van", "FieldLabel")
        Dim tot = Kaart.CreateTextBlock("tot", "FieldLabel")
        For Each ctl In New Control() {van, _van, tot, _tot}
            ctl.Margin = New Thickness(0, 0, 8, 6)
            ctl.VerticalAlignment = VerticalAlignment.Center
            periodeRij.Children.Add(ctl)
        Next
        ' Each button carries its period code in Tag; button clicks pass True to ZetPeriode, while
        ' the startup call passes False.
        For Each periode In {("Deze week", "week"), ("Deze maand", "maand"), ("3 maanden", "3m"), ("Dit jaar", "jaar"), ("12 maanden", "12m"), ("Alles", "alles")}
            Dim b = New Button With {.Content = periode.Item1, .Tag = periode.Item2, .Margin = New Thickness(0, 0, 6, 6), .Padding = New Thickness(10, 4)}
            b.Classes.Add("Ghost")
            AddHandler b.Click, Sub(s, e) ZetPeriode(CType(CType(s, Button).Tag, String), True)
            periodeRij.Children.Add(b)
        Next

        Dim filterRij = New WrapPanel With {.Orientation = Orientation.Horizontal}
        ToolTip.SetTip(_rechtspersonen, "De voorwaarden van de FOD Economie: persoonsgegevens (ook van eenmanszaken) mogen niet gebruikt worden voor direct marketing.")
        ToolTip.SetTip(_nieuw, "Zonder de bedrijven die al als klant, leverancier of andere relatie in TALTENIX staan (zelfde btw-nummer).")
        For Each ctl In New Control() {_regio, _provincie, _zoek, _opvolging, _rechtspersonen, _nieuw}
            ctl.Margin = New Thickness(0, 0, 12, 6)
            ctl.VerticalAlignment = VerticalAlignment.Center
            filterRij.Children.Add(ctl)
        Next

        ' Each column binds a KboOnderneming property by name, so renaming a property there
        ' silently empties its column.
        _grid.Columns.Add(Kolom.Tekst("Gestart", "Startdatum", 100, 0, "{0:dd/MM/yyyy}"))
        _grid.Columns.Add(Kolom.Lang("Naam", "Naam", 180, Nothing, 3, False))
        _grid.Columns.Add(Kolom.Badge(Of KboOnderneming)("Status", Function(o) o.Status, 120))
        _grid.Columns.Add(Kolom.Tekst("Opvolgen", "OpvolgenOp", 96, 0, "{0:dd/MM/yyyy}"))
        _grid.Columns.Add(TelefoonKolom())
        _grid.Columns.Add(Kolom.Lang("Gemeente", "Gemeente", 110, Nothing, 1, False))
        _grid.Columns.Add(Kolom.Tekst("Provincie", "Provincie", 130, 0, Nothing))
        _grid.Columns.Add(Kolom.Lang("Hoofdactiviteit", "Hoofdactiviteit", 200, Nothing, 3, False))
        _grid.Columns.Add(Kolom.Lang("Laatste contact", "LaatsteContactTekst", 140, Nothing, 2, False))
        _grid.Columns.Add(Kolom.Lang("In TALTENIX", "InTaltenix", 120, Nothing, 2, False))
        _grid.Columns.Add(Kolom.Tekst("Rechtsvorm", "Rechtsvorm", 150, 0, Nothing))
        _grid.Columns.Add(Kolom.Tekst("Postcode", "Postcode", 80, 0, Nothing))
        ' Right-aligned count of the company's activities.
        _grid.Columns.Add(Kolom.Rechts("Act.", "AantalActiviteiten", "{0}", 56, False))
        _grid.Columns.Add(Kolom.Tekst("Website", "Website", 150, 0, Nothing))
        _grid.Columns.Add(Kolom.Tekst("E-mail", "Email", 170, 0, Nothing))
        _grid.Columns.Add(Kolom.Tekst("Ondernemingsnr.", "Nummer", 120, 0, Nothing))
        _grid.Columns.Add(Kolom.Lang("Adres", "Adres", 200, Nothing, 2, False))
        ' LoadingRow fires again whenever a row is reused for another item, so each row's tooltip
        ' is rebuilt for its current company.
        AddHandler _grid.LoadingRow, Sub(o, e)
                                         Dim onderneming = TryCast(e.Row.DataContext, KboOnderneming)
                                         If onderneming IsNot Nothing Then
                                             ' For example, Activiteiten "43211, 43221" gives the
                                             ' lines "43211  " plus its description and "43221  "
                                             ' plus its description, under the name-and-number
                                             ' line and the translated heading.
                                             Dim regels = onderneming.Activiteiten.Split(", ", StringSplitOptions.RemoveEmptyEntries).Select(Function(c) c & "  " & Omschrijving(c))
                                             ToolTip.SetTip(e.Row, String.Join(vbLf, {onderneming.Naam & " (" & onderneming.Nummer & ")",
                                                                                      VertaalFuncties.Vt("Activiteiten:")}.Concat(regels)))
                                         End If
                                     End Sub
        EnterOpent.Aan(_grid)
        AddHandler _grid.DoubleTapped, Sub(s, e) Open()
        Dim snelmenu = New ContextMenu()
        Dim openItem = New MenuItem With {.Header = "Relatie openen"}
        Dim kboItem = New MenuItem With {.Header = "Openen in de KBO ↗"}
        Dim websiteItem = New MenuItem With {.Header = "Website openen ↗"}
        AddHandler openItem.Click, AddressOf Open
        AddHandler kboItem.Click, Sub()
                                         ' Acts on the focused SelectedItem only, even when
                                         ' several rows are selected.
                                         Dim o = TryCast(_grid.SelectedItem, KboOnderneming)
                                         If o IsNot Nothing Then ContactLinks.Open(KboAdres(o))
                                     End Sub
        AddHandler websiteItem.Click, Sub()
                                          Dim o = TryCast(_grid.SelectedItem, KboOnderneming)
                                          If o IsNot Nothing AndAlso o.Website <> "" Then ContactLinks.Open(If(o.Website.StartsWith("http", StringComparison.OrdinalIgnoreCase), o.Website, "https://" & o.Website))
                                      End Sub
        Dim prospectItem = New MenuItem With {.Header = "Als prospect toevoegen…"}
        AddHandler prospectItem.Click, AddressOf OnProspectToevoegenClick
        Dim zoekItem = New MenuItem With {.Header = "Zoek op internet ↗"}
        Dim companywebItem = New MenuItem With {.Header = "Openen in Companyweb ↗"}
        Dim belItem = New MenuItem With {.Header = "Bellen"}
        AddHandler zoekItem.Click, Sub() ZoekOpInternet()
        AddHandler companywebItem.Click, Sub() OpenCompanyweb()
        AddHandler belItem.Click, AddressOf OnBelClick
        Dim notitieItem = New MenuItem With {.Header = "Contact noteren…"}
        AddHandler notitieItem.Click, AddressOf OnContactClick
        Dim statusItem = New MenuItem With {.Header = "Status"}
        For Each s In KboOpvolging.Statussen
            ' The status text is copied into a per-item variable, so each submenu item passes its
            ' own status to ZetStatusAsync.
            Dim status = s
            Dim opt = New MenuItem With {.Header = s}
            ' An Async Sub lets the click handler await the status change without blocking the UI
            ' thread.
            AddHandler opt.Click, Async Sub() Await ZetStatusAsync(status)
            statusItem.Items.Add(opt)
        Next
        snelmenu.Items.Add(prospectItem)
        snelmenu.Items.Add(New Separator())
        snelmenu.Items.Add(belItem)
        snelmenu.Items.Add(notitieItem)
        snelmenu.Items.Add(statusItem)
        snelmenu.Items.Add(New Separator())
        snelmenu.Items.Add(zoekItem)
        snelmenu.Items.Add(companywebItem)
        snelmenu.Items.Add(New Separator())
        snelmenu.Items.Add(openItem)
        snelmenu.Items.Add(kboItem)
        snelmenu.Items.Add(websiteItem)
        ' BijOpenen keeps the menu closed while no row is selected.
        AddHandler snelmenu.Opening, AddressOf BijOpenen
        _grid.ContextMenu = snelmenu
        _prospect.Classes.Add("Primary")
        ToolTip.SetTip(_prospect, "De gekozen bedrijven (Ctrl+klik, Shift+klik) als relatie in TALTENIX zetten, " &
                                  "met naam, adres, btw-nummer en contact uit de KBO. Wie al in TALTENIX staat, " &
                                  "wordt overgeslagen.")
        AddHandler _prospect.Click, AddressOf OnProspectToevoegenClick
        AddHandler _grid.SelectionChanged, Sub(s, e)
                                               ' Requires the right from the constructor and at
                                               ' least one entry from NieuweGekozen in the current
                                               ' selection; the two web buttons need only a
                                               ' selected row.
                                               _prospect.IsEnabled = _magRelaties AndAlso NieuweGekozen().Count > 0
                                               _zoekWeb.IsEnabled = _grid.SelectedItem IsNot Nothing
                                               _companyweb.IsEnabled = _grid.SelectedItem IsNot Nothing
                                           End Sub
        ' Disabled until a selection qualifies, and hidden altogether when the user lacks the
        ' right.
        _prospect.IsEnabled = False
        _prospect.IsVisible = _magRelaties
        _aantal.Margin = New Thickness(0, 2, 0, 6)
        _aantal.TextWrapping = TextWrapping.Wrap
        _aantal.VerticalAlignment = VerticalAlignment.Center
        _zoekWeb.Classes.Add("Secondary")
        _companyweb.Classes.Add("Secondary")
        ToolTip.SetTip(_zoekWeb, "Zoekt de gekozen onderneming (naam en gemeente) op internet in je browser, bv. voor een telefoonnummer of website.")
        ToolTip.SetTip(_companyweb, "Opent de gekozen onderneming op companyweb.be in je browser (cijfers, personeel, bestuurders; met je eigen Companyweb-account voor meer).")
        AddHandler _zoekWeb.Click, Sub() ZoekOpInternet()
        AddHandler _companyweb.Click, Sub() OpenCompanyweb()
        Dim acties = New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 8}
        acties.Children.Add(_zoekWeb)
        acties.Children.Add(_companyweb)
        acties.Children.Add(_prospect)

        ' The count text stretches over the free width while the action buttons stay
        ' right-aligned.
        Dim tweede = New Grid With {.ColumnDefinitions = New ColumnDefinitions("*,Auto")}
        tweede.Margin = New Thickness(0, 0, 0, 6)
        tweede.Children.Add(_aantal)
        Grid.SetColumn(acties, 1)
        tweede.Children.Add(acties)
        ' Periods, filters and the action bar take their natural height; the star row holds
        ' _inhoud, whose content is swapped between the loading card and the grid.
        _lijst = New Grid With {.RowDefinitions = New RowDefinitions("Auto,Auto,Auto,*")}
        _lijst.Children.Add(periodeRij)
        Grid.SetRow(filterRij, 1)
        _lijst.Children.Add(filterRij)
        Grid.SetRow(tweede, 2)
        _lijst.Children.Add(tweede)
        Grid.SetRow(_inhoud, 3)
        _lijst.Children.Add(_inhoud)
        ' A loading card is shown until the startup work puts something else in _inhoud.
        _inhoud.Content = Kaart.Laden("De activiteiten laden…")
        ' Fixed 400-pixel left card, a 16-pixel gap, and the list in the remaining width.
        Dim hoofdRij = New Grid With {.ColumnDefinitions = New ColumnDefinitions("400,16,*")}
        hoofdRij.Children.Add(linkskaart)
        Grid.SetColumn(_lijst, 2)
        hoofdRij.Children.Add(_lijst)
        Dim raam = New Grid With {.RowDefinitions = New RowDefinitions("Auto,*")}
        kop.Margin = New Thickness(0, 0, 0, 12)
        raam.Children.Add(kop)
        Grid.SetRow(hoofdRij, 1)
        raam.Children.Add(hoofdRij)
        raam.Margin = New Thickness(24, 20, 24, 16)
        Content = raam

        ' Called before the SelectedDateChanged handlers are attached, so setting the default
        ' 12-month period here does not trigger FilterGewijzigd.
        ZetPeriode("12m", False)
        ' Gewijzigd is reached through the type, so it is a shared event and would keep this view
        ' referenced; the handler is therefore removed when the view leaves the visual tree.
        AddHandler KboKnoop.Gewijzigd, AddressOf KnoopGewijzigd
        AddHandler DetachedFromVisualTree, Sub()
                                               RemoveHandler KboKnoop.Gewijzigd, AddressOf KnoopGewijzigd
                                           End Sub
        ' The checkboxes, dates, region and province all go through FilterGewijzigd, while the
        ' name search at 298 calls LijstOpnieuw directly.
        AddHandler _enkelHoofd.IsCheckedChanged, Sub() FilterGewijzigd()
        AddHandler _rechtspersonen.IsCheckedChanged, Sub() FilterGewijzigd()
        AddHandler _nieuw.IsCheckedChanged, Sub() FilterGewijzigd()
        AddHandler _opvolging.SelectionChanged, Sub() LijstOpnieuw()
        ToolTip.SetTip(_opvolging, "Opgevolgd: de bedrijven in jullie prospectenlijst (gebeld, genoteerd of als prospect toegevoegd). " &
                                   "Mijn opvolging en Vandaag te bellen tonen ze ook zonder aangevinkte activiteiten en los van de periode.")
        AddHandler _van.SelectedDateChanged, Sub() FilterGewijzigd()
        AddHandler _tot.SelectedDateChanged, Sub() FilterGewijzigd()
        AddHandler _regio.TextChanged, Sub() FilterGewijzigd()
        AddHandler _provincie.SelectionChanged, Sub() FilterGewijzigd()
        ToolTip.SetTip(_provincie, "Enkel bedrijven in deze provincie (volgens de postcode van de zetel).")
        AddHandler _zoek.TextChanged, Sub() LijstOpnieuw()
        ' Stop then Start restarts the 250 ms wait, so only the pause after the last keystroke
        ' runs FilterBoom.
        AddHandler _zoekActiviteit.TextChanged, Sub()
                                                    _zoekKlok.Stop()
                                                    _zoekKlok.Start()
                                                End Sub
        AddHandler _zoekKlok.Tick, Sub()
                                       _zoekKlok.Stop()
                                       FilterBoom()
                                   End Sub
        ' The timer is stopped before the await, so a restart during a long count schedules a new
        ' run instead of being lost.
        AddHandler _tellingenKlok.Tick, Async Sub(s, e)
                                            _tellingenKlok.Stop()
                                            Await TellingenAsync()
                                        End Sub
        ' Same pattern for the company list: a single LijstAsync run per 350 ms quiet period.
        AddHandler _lijstKlok.Tick, Async Sub(s, e)
                                        _lijstKlok.Stop()
                                        Await LijstAsync()
                                    End Sub
        ' Posting defers the startup work until after the constructor has returned, still on the
        ' UI thread.
        Dispatcher.UIThread.Post(AddressOf RunStartupAsync)
    End Sub

    Private Sub BijOpenen(sender As Object, e As CancelEventArgs)
        ' Every item acts on the chosen company, so without one the menu stays closed.
        e.Cancel = _grid.SelectedItem Is Nothing
    End Sub
End Class
