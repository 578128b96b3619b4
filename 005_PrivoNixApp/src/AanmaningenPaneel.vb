' Shows each customer with overdue invoices as one grid row and sends each chosen customer a
' single reminder mail, either sent directly or opened in the mail program. LaadAsync fills the
' grid, the summary cards and the automatic-status line from the reminder service. The per-row
' check boxes write into Rij.Kies, which VerstuurAsync later reads. Two dialogs edit settings: one
' for the per-level terms, interest and letter templates, and one for unattended sending, which
' can do a dry run or an immediate run. The cached _instellingen and _auto are shared by these
' paths, and every save or send ends by reloading through LaadAsync.
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Controls.Primitives
Imports Avalonia.Controls.Templates
Imports Avalonia.Layout
Imports Avalonia.Media
Imports Avalonia.Threading
Imports Avalonia.VisualTree
Imports PrivoNix.Documenten
Imports PrivoNix.Aanmelding

Public Class AanmaningenPaneel
    Inherits UserControl

    ''' <summary>
    ''' Service access used for every load, save and permission check; the write permission on the
    ''' documents menu decides whether buttons and dialog fields can be used.
    ''' </summary>
    Private ReadOnly _diensten As Diensten
    ''' <summary>
    ''' Single selection, so a double tap acts on exactly one customer through SelectedItem.
    ''' </summary>
    Private ReadOnly _grid As New DataGrid With {.AutoGenerateColumns = False, .SelectionMode = DataGridSelectionMode.Single}
    Private ReadOnly _melding As TextBlock = Kaart.CreateTextBlock("", "Muted")
    ' Overzichtskaartjes (zoals op het dashboard): hoeveel klaar, hoeveel nog even wachten.
    Private ReadOnly _kpis As New UniformGrid With {.Columns = 3, .Margin = New Thickness(0, 0, -12, 4)}
    ''' <summary>
    ''' Read by VerstuurAsync both for the confirmation text and to decide per customer whether
    ''' invoice PDFs are fetched.
    ''' </summary>
    Private ReadOnly _bijlagen As New CheckBox With {.Content = "Facturen als bijlage (PDF)", .IsChecked = True,
                                                     .VerticalAlignment = VerticalAlignment.Center, .Margin = New Thickness(0, 0, 12, 0)}
    Private ReadOnly _verstuur As New Button With {.Content = "Nu versturen (Outlook)"}
    Private ReadOnly _open As New Button With {.Content = "Openen in mailprogramma", .Margin = New Thickness(0, 0, 8, 0)}
    ''' <summary>
    ''' Per-level settings passed to Aanmanen.MaakMailAsync for every manual mail; replaced by
    ''' LaadAsync and after a successful save in TermijnenAsync.
    ''' </summary>
    Private _instellingen As New AanmaningInstellingen
    ''' <summary>
    ''' Cached automatic-sending settings; the Auto column reads its Uitgesloten list and the status
    ''' line is built from it, so it is only replaced after a successful save or load.
    ''' </summary>
    Private _auto As New AanmaningAutomatisch
    Private ReadOnly _autoStatus As TextBlock = Kaart.CreateTextBlock("", "Muted")
    ''' <summary>
    ''' Called with the customer name on a double tap, so the caller can show that customer's
    ''' invoices.
    ''' </summary>
    Private ReadOnly _toonFacturen As Action(Of String)
    Private ReadOnly _voortgang As New Voortgangsbalk
    ''' <summary>
    ''' The button bar, disabled while mails are being sent so a second send cannot start in
    ''' parallel.
    ''' </summary>
    Private _knoppen As Control

    Public Sub New(diensten As Diensten, toonFacturen As Action(Of String))
        _diensten = diensten
        _toonFacturen = toonFacturen
        ' Een vinkje per rij.
        _grid.Columns.Add(New DataGridTemplateColumn With {.Header = "", .Width = New DataGridLength(44), .IsReadOnly = True, .CellTemplate = New FuncDataTemplate(Of Rij)(Function(r, ns)
                                                                                                                                                                                      Dim vinkje As New CheckBox With {.HorizontalAlignment = HorizontalAlignment.Center}
                                                                                                                                                                                      If r IsNot Nothing Then
                                                                                                                                                                                          vinkje.IsChecked = r.Kies
                                                                                                                                                                                          AddHandler vinkje.IsCheckedChanged, Sub(s, e) r.Kies = vinkje.IsChecked.GetValueOrDefault()
                                                                                                                                                                                      End If
                                                                                                                                                                                      Return vinkje
                                                                                                                                                                                  End Function, False)})
        ' The remaining columns bind to the read-only formatted properties of Rij by name.
        _grid.Columns.Add(Kolom.Lang("Klant", "Naam", 180, Nothing, 2, True))
        _grid.Columns.Add(Kolom.Lang("E-mail", "Email", 160, Nothing, 1, False))
        _grid.Columns.Add(Kolom.Rechts("Facturen", "Aantal", "{0:N0}", 80, False))
        ' Three-part format: positive, negative with a minus sign, and zero shown as plain zero
        ' euro.
        _grid.Columns.Add(Kolom.Rechts("Te betalen", "Totaal", "{0:€ #,##0.00;−€ #,##0.00;€ 0}", 120, False))
        _grid.Columns.Add(Kolom.Rechts("Te laat", "TeLaat", "{0}", 80, False))
        _grid.Columns.Add(Kolom.Tekst("Vorige", "Vorige", 135, 0, Nothing))
        _grid.Columns.Add(Kolom.Tekst("Volgende", "Volgende", 250, 0, Nothing))
        ' Toestand als badge, zoals bij de facturen.
        _grid.Columns.Add(Kolom.Badge(Of Rij)("Toestand", Function(r) r.Toestand, 110))
        ' Per klant of hij automatisch aangemaand mag worden.
        _grid.Columns.Add(New DataGridTemplateColumn With {.Header = "Auto", .Width = New DataGridLength(60), .IsReadOnly = True,
            .CellTemplate = New FuncDataTemplate(Of Rij)(Function(r, ns)
                                                             Dim autoVak As New CheckBox With {.HorizontalAlignment = HorizontalAlignment.Center}
                                                             If r IsNot Nothing Then
                                                                 ' Checked means the customer's relation id is not in
                                                                 ' the cached exclusion list; the box is read-only
                                                                 ' for users without write permission.
                                                                 autoVak.IsChecked = Not _auto.Uitgesloten.Contains(r.Klant.RelatieId)
                                                                 autoVak.IsEnabled = _diensten.Mag(TaltenixMenu.Documenten, Aanmelding.Toegang.Schrijf)
                                                                 ToolTip.SetTip(autoVak, "Aangevinkt: deze klant mag automatisch een aanmaning krijgen.")
                                                                 ' Async Sub because event handlers cannot return a
                                                                 ' task; errors are caught inside ZetAutoAsync and
                                                                 ' shown in the message line.
                                                                 AddHandler autoVak.IsCheckedChanged, Async Sub(s, e) Await ZetAutoAsync(r.Klant, autoVak.IsChecked.GetValueOrDefault())
                                                             End If
                                                             Return autoVak
                                                         End Function, False)})
        ' Assumed to let the Enter key open the selected row the same way a double tap does.
        EnterOpent.Aan(_grid)
        AddHandler _grid.DoubleTapped, Sub(s, e)
                                           Dim rij = TryCast(_grid.SelectedItem, Rij)
                                           If rij Is Nothing Then Return
                                           ' Een klik op het vinkje duidt alleen aan mee te sturen, opent de facturen niet.
                                           If TypeOf e.Source Is CheckBox Then Return
                                           If TypeOf e.Source Is Visual AndAlso DirectCast(e.Source, Visual).FindAncestorOfType(Of CheckBox)() IsNot Nothing Then Return
                                           _toonFacturen(rij.Klant.Klant)
                                       End Sub
        _verstuur.Classes.Add("Primary")
        _open.Classes.Add("Secondary")
        ' Tooltip for the attachment box; past that many invoices the mail lists them without
        ' PDFs.
        ToolTip.SetTip(_bijlagen, VtF($"Klanten met meer dan {10} facturen krijgen geen bijlagen: de mail somt de facturen wel op."))
        ' The direct-send button only shows when the mail program can send directly; opening in
        ' the mail program stays available.
        _verstuur.IsVisible = Mailprogramma.KanDirectVersturen()
        ' Both buttons share one send routine; True sends directly, False only opens each mail for
        ' review.
        AddHandler _verstuur.Click, Async Sub(s, e) Await VerstuurAsync(True)
        AddHandler _open.Click, Async Sub(s, e) Await VerstuurAsync(False)
        Dim alles As New Button With {.Content = "Alle klare aanvinken", .Margin = New Thickness(0, 0, 8, 0)}
        alles.Classes.Add("Secondary")
        ' Selects the same rows that Rij picks by default: ready customers with an e-mail address.
        AddHandler alles.Click, Sub(s, e) Kies(Function(r) r.Klant.IsKlaar AndAlso r.Klant.Email <> "")
        Dim geen As New Button With {.Content = "Niets", .Margin = New Thickness(0, 0, 8, 0)}
        geen.Classes.Add("Secondary")
        AddHandler geen.Click, Sub(s, e) Kies(Function(r) False)
        Dim automatisch As New Button With {.Content = "Automatisch…", .Margin = New Thickness(0, 0, 8, 0)}
        automatisch.Classes.Add("Secondary")
        AddHandler automatisch.Click, Async Sub(s, e) Await AutomatischAsync()
        Dim termijnen As New Button With {.Content = "Termijnen…", .Margin = New Thickness(0, 0, 8, 0)}
        termijnen.Classes.Add("Secondary")
        ToolTip.SetTip(termijnen, "Per niveau: hoeveel dagen tot de volgende aanmaning en de verwijlintrest. Dezelfde instellingen als in TALTENIX (Aanmaningen › termijnen).")
        AddHandler termijnen.Click, Async Sub(s, e) Await TermijnenAsync()
        Dim knoppen As New StackPanel With {.Orientation = Orientation.Horizontal}
        ' Order of the buttons from left to right in the bar.
        For Each k In New Control() {termijnen, automatisch, alles, geen, _bijlagen, _open, _verstuur}
            knoppen.Children.Add(k)
        Next
        Dim knoppenRij As New DockPanel
        ' The buttons dock right and the status text fills the space left over, trimmed with an
        ' ellipsis when too long.
        DockPanel.SetDock(knoppen, Dock.Right)
        knoppenRij.Children.Add(knoppen)
        _autoStatus.VerticalAlignment = VerticalAlignment.Center
        _autoStatus.TextTrimming = TextTrimming.CharacterEllipsis
        knoppenRij.Children.Add(_autoStatus)

        Dim uitleg As TextBlock = Kaart.CreateTextBlock("Per klant één aanmaning met al zijn vervallen facturen. 'Klaar' = de termijn sinds de vorige aanmaning is voorbij (knop Termijnen…, dezelfde instelling als in TALTENIX). Dubbelklik toont de facturen van de klant. De tekst pas je aan in Beheer › Bedrijfsinstellingen › E-mailteksten › Aanmaning.", "Muted")
        uitleg.TextWrapping = TextWrapping.Wrap
        ' Five rows: summary cards, explanation, button bar, progress with message, and the grid
        ' taking the remaining height.
        Dim auto As New Grid With {.RowDefinitions = New RowDefinitions("Auto,Auto,Auto,Auto,*")}
        auto.Children.Add(_kpis)
        Grid.SetRow(uitleg, 1) : uitleg.Margin = New Thickness(0, 0, 0, 8) : auto.Children.Add(uitleg)
        Grid.SetRow(knoppenRij, 2) : knoppenRij.Margin = New Thickness(0, 0, 0, 8) : auto.Children.Add(knoppenRij)
        ' Melding dicht bij de knoppen, niet bovenaan het scherm.
        _melding.Margin = New Thickness(0, 0, 0, 6)
        _melding.TextWrapping = TextWrapping.Wrap
        Dim meldRij As New StackPanel
        meldRij.Children.Add(_voortgang)
        meldRij.Children.Add(_melding)
        Grid.SetRow(meldRij, 3) : auto.Children.Add(meldRij)
        _knoppen = knoppen
        Grid.SetRow(_grid, 4) : auto.Children.Add(_grid)
        Content = auto
        ' Without write permission both send buttons stay disabled; the dialogs also switch to
        ' read-only using the same check.
        Dim mag = _diensten.Mag(TaltenixMenu.Documenten, Aanmelding.Toegang.Schrijf)
        _verstuur.IsEnabled = mag : _open.IsEnabled = mag
    End Sub

    ' Vinkt de rijen aan volgens wat en toont de grid opnieuw.
    Private Sub Kies(wat As Func(Of Rij, Boolean))
        ' Works only once LaadAsync has set a List(Of Rij); before that nothing happens.
        Dim rijen = TryCast(_grid.ItemsSource, List(Of Rij))
        If rijen Is Nothing Then Return
        For Each r In rijen
            r.Kies = wat(r)
        Next
        ' Rij raises no change notifications, so the source is detached and reattached to make the
        ' row templates read the new Kies values.
        _grid.ItemsSource = Nothing
        _grid.ItemsSource = rijen
    End Sub
    ' Een klantrij in de grid.
    Public Class Rij
        ''' <summary>
        ''' The underlying customer record; all display properties below are derived from it.
        ''' </summary>
        Public ReadOnly Property Klant As AanmaningKlant
        Public Sub New(k As AanmaningKlant)
            _Klant = k
            ' Default selection: only ready customers with an address, matching the "Alle klare
            ' aanvinken" button.
            Kies = k.IsKlaar AndAlso k.Email <> ""      ' alleen wie klaar is en een adres heeft
        End Sub
        Public ReadOnly Property Naam As String
            Get
                Return Klant.Klant
            End Get
        End Property
        Public ReadOnly Property Email As String
            Get
                Return If(Klant.Email <> "", Klant.Email, Vt("(geen e-mailadres)"))
            End Get
        End Property
        Public ReadOnly Property Aantal As Integer
            Get
                ' Counts only entries of kind Factuur; other kinds in the list are not counted,
                ' although Totaal comes from the customer record as a whole.
                Return Klant.Facturen.Where(Function(f) f.Soort = FactuurSoort.Factuur).Count()
            End Get
        End Property
        Public ReadOnly Property Totaal As Double
            Get
                Return Klant.Totaal
            End Get
        End Property
        Public ReadOnly Property TeLaat As String
            Get
                Return VtF($"{Klant.MeestTeLaat} d")
            End Get
        End Property
        Public ReadOnly Property Volgende As String
            Get
                ' Second argument picks the language variant of the level name: 2 in French,
                ' otherwise 1.
                Return Aanmanen.NiveauNaam(Klant.VolgendNiveau, If(Vertaling.IsFrans, 2, 1))
            End Get
        End Property
        Public ReadOnly Property Vorige As String
            Get
                ' A dash when the customer has never been reminded, otherwise the last reminder
                ' date as day/month/year.
                Return If(Klant.LaatsteAanmaning Is Nothing, "—", Klant.LaatsteAanmaning.Value.ToString("dd/MM/yyyy"))
            End Get
        End Property
        Public ReadOnly Property Toestand As String
            Get
                ' A missing address takes priority over readiness; a waiting customer with
                ' WachtNog 4 shows "Nog 4 d".
                Return If(Klant.Email = "", "Geen e-mail", If(Klant.IsKlaar, "Klaar", VtF($"Nog {Klant.WachtNog} d")))
            End Get
        End Property
        Public Property Kies As Boolean
    End Class

    ''' <summary>
    ''' Loads settings, automatic settings and the customer list in that order, rebuilds the rows
    ''' and cards, and sets the message line; any failure puts the error in the message line
    ''' instead.
    ''' </summary>
    Public Async Function LaadAsync() As Task
        Try
            _instellingen = Await _diensten.Aanmaningen.InstellingenAsync()
            _auto = Await _diensten.Aanmaningen.AutomatischAsync()
            _autoStatus.Text = AutoSamenvatting(_auto)
            Dim lijst = Await _diensten.Aanmaningen.LijstAsync()
            ' New Rij objects are made on each load, so every check box falls back to its default
            ' selection.
            _grid.ItemsSource = lijst.Select(Function(k) New Rij(k)).ToList()
            ' Overzichtskaartjes bovenaan, als op het dashboard.
            ' Hoeveel klaar om een mail te krijgen, hoeveel nog even in de aanmaningstermijn.
            Dim klaar = lijst.Where(Function(k) k.IsKlaar).ToList()
            _kpis.Children.Clear()
            _kpis.Children.Add(Kaart.KpiCard("Klaar om te versturen", klaar.Count.ToString("N0"),
                                         VtF($"klanten · {Fmt.Euro(klaar.Sum(Function(k) k.Totaal))}"),
                                         "Klanten met vervallen facturen waarvoor de termijn sinds de vorige aanmaning voorbij is.",
                                         "#5F6773", "#D64545"))
            _kpis.Children.Add(Kaart.KpiCard("Nog even wachten", (lijst.Count - klaar.Count).ToString("N0"),
                                         VtF($"klanten · {Fmt.Euro(lijst.Where(Function(k) Not k.IsKlaar).Sum(Function(k) k.Totaal))}"),
                                         "Al aangemaand; de volgende mag pas na de termijn van dat niveau.",
                                         "#5F6773", "#E3A21A"))
            ' Customers without an address are counted separately and may also appear in either
            ' card above.
            Dim zonderMail = lijst.Where(Function(k) k.Email = "").Count()
            _kpis.Children.Add(Kaart.KpiCard("Zonder e-mailadres", zonderMail.ToString("N0"),
                                         "klanten: vul een adres in bij de klant (contactpersoon voor aanmaningen)",
                                         "Deze klanten kunnen niet per e-mail aangemaand worden.",
                                         If(zonderMail > 0, "#C53030", "#5F6773"), "#B8C0CA"))
            ' Clears any earlier message, or says there is nothing to remind; callers that want to
            ' keep a message set it again afterwards.
            _melding.Text = If(lijst.Count = 0, "Er zijn geen vervallen facturen om aan te manen.", "")
            ' Voor schermafdrukken: TALTENIX_AUTOMATISCH "proef" toont de proef, een andere waarde het venster Automatisch….
            Dim doorgeven = If(Environment.GetEnvironmentVariable("TALTENIX_AUTOMATISCH"), "")
            ' Only when a screenshot run is active and the variable is set; the dialog is posted
            ' to the UI thread so it opens after this load has finished.
            If Program.Schermafdruk <> "" AndAlso doorgeven <> "" Then
                If doorgeven = "proef" Then
                    Dispatcher.UIThread.Post(Async Sub() Await ToonProefAsync(_auto))
                Else
                    Dispatcher.UIThread.Post(Async Sub() Await AutomatischAsync())
                End If
            End If
        Catch ex As Exception
            _melding.Text = Vt("Aanmaningen laden lukte niet: ") & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Adds or removes the customer in the exclusion list of the automatic settings and saves it.
    ''' </summary>
    Private Async Function ZetAutoAsync(k As AanmaningKlant, mag As Boolean) As Task
        ' Nothing to do when the cached list already matches the requested state, so no save
        ' happens for an unchanged box.
        If mag = Not _auto.Uitgesloten.Contains(k.RelatieId) Then Return
        Try
            ' Works on a freshly loaded copy rather than on the cached _auto, and adopts it into
            ' _auto only after the save succeeded.
            Dim i = Await _diensten.Aanmaningen.AutomatischAsync()
            If mag Then i.Uitgesloten.Remove(k.RelatieId) Else i.Uitgesloten.Add(k.RelatieId)
            Await _diensten.Aanmaningen.BewaarAutomatischAsync(i)
            _auto = i
            _melding.Text = If(mag,
                               VtF($"{k.Klant} mag weer automatisch aangemaand worden."),
                               VtF($"{k.Klant} krijgt nooit automatisch een aanmaning (wel vermeld in het rapport)."))
        Catch ex As Exception
            _melding.Text = Vt("Bewaren lukte niet: ") & ex.Message
        End Try
    End Function

    ' Enkel de instellingen, zoals in TALTENIX: per niveau de termijn in dagen (na hoeveel dagen mag de
    ' volgende aanmaning) en de verwijlintrest.
    Private Async Function TermijnenAsync() As Task
        Dim i As AanmaningInstellingen
        Try
            i = Await _diensten.Aanmaningen.InstellingenAsync()
        Catch ex As Exception
            _melding.Text = Vt("Instellingen laden lukte niet: ") & ex.Message
            Return
        End Try
        Dim mag = _diensten.Mag(TaltenixMenu.Documenten, Aanmelding.Toegang.Schrijf)
        ' Shows interest with up to two decimals in the current culture, e.g. 8.5 as "8,5" under a
        ' Dutch culture and 10 as "10".
        Dim intrest = Function(v As Double) v.ToString("0.##", Globalization.CultureInfo.CurrentCulture)
        Dim raster As New Grid With {.ColumnDefinitions = New ColumnDefinitions("240,Auto,Auto"),
                                     .RowDefinitions = New RowDefinitions(String.Join(",", Enumerable.Repeat("Auto", 6)))}
        Dim koppen = Sub(tekst As String, kolom As Integer)
                         Dim t = Kaart.CreateTextBlock(tekst, "FieldLabel")
                         t.Margin = New Thickness(0, 0, 16, 4)
                         Grid.SetColumn(t, kolom)
                         raster.Children.Add(t)
                     End Sub
        koppen("Niveau", 0) : koppen("Termijn (dagen)", 1) : koppen("Verwijlintrest (% per jaar)", 2)
        ' Five boxes each, index n standing for level n + 1.
        Dim termijnen(4), intresten(4) As TextBox
        For n = 0 To 4
            Dim naam = Kaart.CreateTextBlock($"{n + 1}. {Aanmanen.NiveauNaam(n + 1, If(Vertaling.IsFrans, 2, 1))}")
            naam.VerticalAlignment = VerticalAlignment.Center
            Grid.SetRow(naam, n + 1) : raster.Children.Add(naam)
            ' Users without write permission see the values but cannot edit them.
            termijnen(n) = New TextBox With {.Text = i.Termijnen(n).ToString(), .Width = 90,
                                             .HorizontalContentAlignment = HorizontalAlignment.Right, .Margin = New Thickness(0, 2, 16, 2),
                                             .IsReadOnly = Not mag}
            Grid.SetRow(termijnen(n), n + 1) : Grid.SetColumn(termijnen(n), 1) : raster.Children.Add(termijnen(n))
            intresten(n) = New TextBox With {.Text = intrest(i.Intresten(n)), .Width = 90,
                                             .HorizontalContentAlignment = HorizontalAlignment.Right, .Margin = New Thickness(0, 2, 16, 2),
                                             .IsReadOnly = Not mag}
            Grid.SetRow(intresten(n), n + 1) : Grid.SetColumn(intresten(n), 2) : raster.Children.Add(intresten(n))
        Next
        Dim uitleg = Kaart.CreateTextBlock(Vt("Termijn: zoveel dagen na deze aanmaning mag de volgende (dan staat de klant op ‘Klaar’). De eerste herinnering mag als de oudste factuur de termijn van niveau 1 vervallen is. De verwijlintrest komt in de mail van dat niveau.") _
                           & If(i.Bestaat, "", Vt(" Nog niets ingesteld: dit zijn de standaarden van TALTENIX.")), "Muted")
        uitleg.TextWrapping = TextWrapping.Wrap
        ' De teksten: één Word-sjabloon per niveau, en taal. TALTENIX drukt de Word-brief,
        ' de ERP de mail. De tekst van die mail pas je aan in Beheer › Bedrijfsinstellingen.
        Dim documenten = i.Documenten.Select(Function(t) t.ToArray()).ToArray()
        Dim taal As New ComboBox With {.ItemsSource = {"Nederlands", "Frans", "Duits", "Engels"},
                                       .SelectedIndex = 0, .MinWidth = 150}
        Dim sjabloonRij As Grid
        Dim sjablonen(4) As TextBox
        ' Per niveau zijn eigen Word-sjabloon; die van de gekozen taal zit in het raster.
        sjabloonRij = New Grid With {.ColumnDefinitions = New ColumnDefinitions("240,*"),
                                     .RowDefinitions = New RowDefinitions(String.Join(",", Enumerable.Repeat("Auto", 5)))}
        For n = 0 To 4
            Dim naam = Kaart.CreateTextBlock($"{n + 1}. {Aanmanen.NiveauNaam(n + 1, If(Vertaling.IsFrans, 2, 1))}")
            naam.VerticalAlignment = VerticalAlignment.Center
            Grid.SetRow(naam, n) : sjabloonRij.Children.Add(naam)
            sjablonen(n) = New TextBox With {.Text = If(documenten(0)(n), ""), .Margin = New Thickness(0, 2), .IsReadOnly = Not mag,
                                             .Watermark = "pad naar het Word-document (leeg = geen)"}
            Grid.SetRow(sjablonen(n), n) : Grid.SetColumn(sjablonen(n), 1) : sjabloonRij.Children.Add(sjablonen(n))
        Next
        ' Index of the language whose templates are currently in the text boxes.
        Dim taalNu = 0
        ' On a language change the shown boxes are first stored under the old language, then
        ' filled from the new one; e.g. editing a Dutch template and switching to French keeps the
        ' Dutch edit in documenten(0).
        AddHandler taal.SelectionChanged, Sub(s, e)
                                              For n = 0 To 4
                                                  documenten(taalNu)(n) = If(sjablonen(n).Text, "")
                                              Next
                                              ' SelectedIndex can be -1, which is clamped to the
                                              ' first language.
                                              taalNu = Math.Max(0, taal.SelectedIndex)
                                              For n = 0 To 4
                                                  sjablonen(n).Text = If(documenten(taalNu)(n), "")
                                              Next
                                          End Sub
        ' De Word-brief is enkel voor TALTENIX (het drukt de brieven af); de ERP mailt de
        ' aanmaning, met de tekst uit Beheer › Bedrijfsinstellingen › E-mailteksten.
        Dim uitleg2 = Kaart.CreateTextBlock("Enkel voor TALTENIX, dat per niveau een Word-brief afdrukt. De ERP mailt de aanmaning (tekst: Beheer › Bedrijfsinstellingen › E-mailteksten › Aanmaning).", "Muted")
        uitleg2.TextWrapping = TextWrapping.Wrap
        Dim brieven As New StackPanel With {.Spacing = 8}
        Dim taalRij As New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 8}
        taalRij.Children.Add(New TextBlock With {.Text = "Taal", .VerticalAlignment = VerticalAlignment.Center})
        taalRij.Children.Add(taal)
        brieven.Children.Add(uitleg2)
        brieven.Children.Add(taalRij)
        brieven.Children.Add(sjabloonRij)
        Dim wordBrieven As New Expander With {.Header = "Word-brieven van TALTENIX", .Content = brieven,
                                              .HorizontalAlignment = HorizontalAlignment.Stretch}
        ' Error line inside the dialog, hidden until validation fails.
        Dim fout = Kaart.CreateTextBlock("", New String() {})
        fout.Foreground = Thema.Borstel("#C53030") : fout.TextWrapping = TextWrapping.Wrap : fout.IsVisible = False
        Dim inhoud As New StackPanel With {.Spacing = 10}
        For Each k In New Control() {uitleg, raster, wordBrieven, fout}
            inhoud.Children.Add(k)
        Next
        ' Button index 1 is "Bewaren" only with write permission; read-only users get just
        ' "Sluiten".
        Dim aanpassen = If(mag, New String() {"Annuleren", "Bewaren"}, New String() {"Sluiten"})
        ' The same content is shown again after a validation error, so the user's entries and the
        ' error line stay in place.
        Do
            Dim uitkomst = Await Dialoog.ToonAsync(Me, "Termijnen van de aanmaningen", inhoud, 720, aanpassen)
            If Not mag OrElse uitkomst <> 1 Then Exit Do
            ' Bestaat marks the settings as explicitly stored, which switches off the note about
            ' defaults on the next opening.
            Dim nieuw As New AanmaningInstellingen With {.Bestaat = True}
            Dim fouten As New List(Of String)
            For n = 0 To 4
                Dim d As Integer
                ' Terms must be whole numbers of zero or more; "-3" or "abc" adds the level to the
                ' error list.
                If Integer.TryParse(If(termijnen(n).Text, "").Trim(), d) AndAlso d >= 0 Then
                    nieuw.Termijnen(n) = d
                Else
                    fouten.Add(VtF($"termijn van niveau {n + 1}"))
                End If
                ' A trailing percent sign is stripped, so "8,5 %" becomes "8,5" and is parsed in
                ' the current culture; an empty box means 0.
                Dim t = If(intresten(n).Text, "").Trim().TrimEnd("%"c).Trim()
                Dim r As Double
                If t = "" Then
                    nieuw.Intresten(n) = 0
                ElseIf Double.TryParse(t, Globalization.NumberStyles.Float, Globalization.CultureInfo.CurrentCulture, r) AndAlso r >= 0 Then
                    nieuw.Intresten(n) = r
                Else
                    fouten.Add(VtF($"intrest van niveau {n + 1}"))
                End If
            Next
            ' With any error nothing is saved and the dialog opens again with the error listed.
            If fouten.Count > 0 Then
                fout.Text = Vt("Kijk na: ") & String.Join(", ", fouten) & Vt(" (een getal, 0 of meer).")
                fout.IsVisible = True
                Continue Do
            End If
            ' The language shown last has not gone through the selection handler yet, so its boxes
            ' are stored here before saving.
            For n = 0 To 4
                documenten(taalNu)(n) = If(sjablonen(n).Text, "")
            Next
            nieuw.Documenten = documenten
            Try
                Await _diensten.Aanmaningen.BewaarInstellingenAsync(nieuw)
                _instellingen = nieuw
                _melding.Text = "Termijnen bewaard (ook in TALTENIX)."
                ' LaadAsync resets the message line, so the confirmation is set again after the
                ' reload.
                Await LaadAsync()
                _melding.Text = "Termijnen bewaard (ook in TALTENIX)."
            Catch ex As Exception
                _melding.Text = Vt("Bewaren lukte niet: ") & ex.Message
            End Try
            Exit Do
        Loop
    End Function

    ' Het venster Automatisch…: instellingen opmaken, een proef voorleggen (wie krijgt wat, zonder iets
    ' te sturen) en dan uitvoeren of bewaren.
    Private Async Function AutomatischAsync() As Task
        Dim i As AanmaningAutomatisch
        Try
            i = Await _diensten.Aanmaningen.AutomatischAsync()
        Catch ex As Exception
            _melding.Text = Vt("Instellingen laden lukte niet: ") & ex.Message
            Return
        End Try

        ' Builds one labelled row with a fixed-width label so the fields line up.
        Dim rijVak = Function(label As String, cellen As Control()) As Control
                         Dim rij As New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 8}
                         rij.Children.Add(New TextBlock With {.Text = label, .Width = 190, .VerticalAlignment = VerticalAlignment.Center})
                         For Each c In cellen
                             c.VerticalAlignment = VerticalAlignment.Center
                             rij.Children.Add(c)
                         Next
                         Return rij
                     End Function

        Dim aan As New CheckBox With {.Content = "Aanmaningen automatisch versturen", .IsChecked = i.Aan,
                                      .FontWeight = FontWeight.SemiBold}
        Dim frequentie As New ComboBox With {.ItemsSource = {"elke werkdag", "wekelijks op"},
                                             .SelectedIndex = If(i.Frequentie = 1, 0, 1), .MinWidth = 150}
        Dim dag As New ComboBox With {.ItemsSource = Weekdagen,
                                      .SelectedIndex = Math.Max(0, Math.Min(4, i.Weekdag - 1)), .MinWidth = 130}
        ' The weekday picker is only shown for the weekly choice.
        AddHandler frequentie.SelectionChanged, Sub(s, e) dag.IsVisible = (frequentie.SelectedIndex = 1)
        dag.IsVisible = (frequentie.SelectedIndex = 1)
        Dim niveaus = Enumerable.Range(1, 5).Select(Function(n) $"{n} – {Aanmanen.NiveauNaam(n, If(Vertaling.IsFrans, 2, 1))}").ToList()
        Dim tot As New ComboBox With {.ItemsSource = niveaus,
                                      .SelectedIndex = Math.Max(0, Math.Min(4, i.MaxNiveau - 1)), .MinWidth = 230}
        Dim bedrag As New TextBox With {.Text = i.MinBedrag.ToString("0.##", Globalization.CultureInfo.CurrentCulture), .Width = 90}
        Dim perRun As New TextBox With {.Text = i.MaxPerRun.ToString(), .Width = 90}
        Dim bijlagen As New CheckBox With {.Content = VtF($"Facturen als bijlage (PDF, tot {10} facturen)"),
                                           .IsChecked = i.Bijlagen}
        Dim rapport As New TextBox With {.Text = i.Rapport, .Watermark = "bv. boekhouding@firma.be (leeg = geen rapport)", .MinWidth = 320}
        Dim testadres As New TextBox With {.Text = i.TestAdres, .Watermark = "leeg = echt naar de klanten", .MinWidth = 320}
        Dim uitleg = Kaart.CreateTextBlock("Wie 'Klaar' is, een e-mailadres heeft en 'Auto' aangevinkt heeft, krijgt zijn aanmaning zonder dat iemand iets moet doen; daarna staan de facturen als aangemaand, net als bij versturen vanuit dit scherm. Hogere niveaus, klanten zonder e-mail en uitgesloten klanten komen in het rapport om zelf op te volgen.", "Muted")
        uitleg.TextWrapping = TextWrapping.Wrap
        ' Shows the command line to schedule, built from the program path and the current server
        ' and database, with the log file named by Aanmanen.
        Dim taakUitleg = Kaart.CreateTextBlock(Vt("Plan in Windows Taakplanner elke werkdag (bv. om 8u) op een pc met Outlook:") & vbLf &
                $"""{Environment.ProcessPath}"" --aanmaningen --server ""{Instellingen.Huidig.Server}"" --db {Instellingen.Huidig.Database}" & vbLf &
                Vt("Het programma kijkt zelf of het tijd is; wat het deed staat in ") & Aanmanen.Logbestand & ".", "Muted")
        taakUitleg.TextWrapping = TextWrapping.Wrap : taakUitleg.FontSize = 12
        Dim inhoud As New StackPanel With {.Spacing = 8}
        For Each k In New Control() {uitleg, aan, rijVak("Wanneer", {frequentie, dag}), rijVak("Automatisch tot en met", {tot}),
                       rijVak("Pas vanaf (open bedrag)", {bedrag, Kaart.CreateTextBlock("€", "Muted")}),
                       rijVak("Hoogstens per run", {perRun, Kaart.CreateTextBlock("klanten (grootste bedragen eerst; de rest volgt de volgende run)", "Muted")}),
                       rijVak("", {bijlagen}), rijVak("Rapport naar", {rapport}), rijVak("Testadres", {testadres}), taakUitleg}
            inhoud.Children.Add(k)
        Next
        ' Reads the dialog fields into a new settings object; the exclusion list and last-run time
        ' are carried over from the loaded settings because the dialog does not edit them.
        Dim haalInstellingen =
            Function() As AanmaningAutomatisch
                Dim j As New AanmaningAutomatisch With {.Aan = aan.IsChecked.GetValueOrDefault(),
                                                        .Frequentie = If(frequentie.SelectedIndex = 0, 1, 2),
                                                        .Weekdag = dag.SelectedIndex + 1, .MaxNiveau = tot.SelectedIndex + 1,
                                                        .Bijlagen = bijlagen.IsChecked.GetValueOrDefault(),
                                                        .MinBedrag = i.MinBedrag, .Rapport = If(rapport.Text, "").Trim(),
                                                        .TestAdres = If(testadres.Text, "").Trim(),
                                                        .Uitgesloten = i.Uitgesloten, .LaatstUitgevoerd = i.LaatstUitgevoerd}
                Dim getal As Double
                ' An unreadable amount keeps the loaded minimum; a negative one becomes 0.
                If Double.TryParse(bedrag.Text, Globalization.NumberStyles.Float, Globalization.CultureInfo.CurrentCulture, getal) Then j.MinBedrag = Math.Max(0, getal)
                Dim aantal As Integer
                ' At least one customer per run; "0" becomes 1 and unreadable text keeps the
                ' loaded value.
                j.MaxPerRun = If(Integer.TryParse(perRun.Text, aantal), Math.Max(1, aantal), i.MaxPerRun)
                Return j
            End Function
        Dim mag = _diensten.Mag(TaltenixMenu.Documenten, Aanmelding.Toegang.Schrijf)
        ' Button indexes: 0 cancel or close, 1 dry run, 2 run now, 3 save; read-only users only
        ' get the first two, which the mag checks below guard.
        Dim knoppen = If(mag, New String() {"Annuleren", "Proef: wie krijgt wat?", "Nu uitvoeren", "Bewaren"},
                              New String() {"Sluiten", "Proef: wie krijgt wat?"})
        Do
            Dim uitkomst = Await Dialoog.ToonAsync(Me, "Aanmaningen automatisch versturen", inhoud, 720, knoppen)
            If uitkomst = 1 Then
                ' After the dry run the loop shows the dialog again with the same entries.
                Await ToonProefAsync(haalInstellingen())
            ElseIf uitkomst = 2 AndAlso mag Then
                Dim keuze = haalInstellingen()
                Dim lijst = Await _diensten.Aanmaningen.LijstAsync()
                ' The selection is run on a fresh list so the count in the confirmation matches
                ' what a run would send now; Item1 holds the customers to send to.
                Dim s = AanmaningRegels.Selectie(lijst, keuze)
                ' With nobody to send to, the user is told and returned to the dialog.
                If s.Item1.Count = 0 Then
                    Await Dialoog.VraagAsync(Me, "Niets te versturen", "Er is nu geen enkele klant die automatisch een aanmaning krijgt. 'Proef' toont waarom.", "Terug")
                    Continue Do
                End If
                ' The confirmation names the test address when set, since then nothing is marked
                ' as reminded.
                If Await Dialoog.VraagAsync(Me, VtF($"{s.Item1.Count} aanmaning(en) nu versturen?"),
                        If(keuze.TestAdres <> "",
                           VtF($"Alles gaat naar het testadres {keuze.TestAdres}; de facturen worden niet als aangemaand gemarkeerd."),
                           Vt("Elke klant krijgt meteen zijn aanmaning via Outlook; daarna staan de facturen als aangemaand.")) _
                        & If(keuze.Rapport <> "", VtF($" Het rapport gaat naar {keuze.Rapport}."), ""),
                        "Terug", "Versturen") <> 1 Then Continue Do
                ' Only after confirmation; the run itself saves these settings first.
                Await NuUitvoerenAsync(keuze)
                Exit Do
            ElseIf uitkomst = 3 AndAlso mag Then
                Try
                    Dim j = haalInstellingen()
                    Await _diensten.Aanmaningen.BewaarAutomatischAsync(j)
                    _auto = j
                    _autoStatus.Text = AutoSamenvatting(j)
                    _melding.Text = If(j.Aan,
                        "Automatisch aanmanen staat aan. Vergeet de taak in Taakplanner niet (zie de uitleg in Automatisch…).",
                        "Automatisch aanmanen staat uit.")
                Catch ex As Exception
                    _melding.Text = Vt("Bewaren lukte niet: ") & ex.Message
                End Try
                Exit Do
            Else
                Exit Do
            End If
        Loop
    End Function

    ' De automatische aanmaning nu uitvoeren: de gekozen instellingen eerst bewaren, dan de run met
    ' een voortgangsbalk, en tot slot de melding.
    Private Async Function NuUitvoerenAsync(n As AanmaningAutomatisch) As Task
        Dim sw = System.Diagnostics.Stopwatch.StartNew()
        _knoppen.IsEnabled = False
        _melding.Text = ""
        ' Starts at -1 so the first progress callback always starts the bar; a callback with a
        ' different total restarts it.
        Dim totaal As Integer = -1
        Try
            Await _diensten.Aanmaningen.BewaarAutomatischAsync(n)
            _auto = n
            Dim r = Await Aanmanen.VoerUitAsync(_diensten, n, False,
                                            Sub(gedaan, totaal2, klant, stap)
                                                If totaal2 <> totaal Then
                                                    _voortgang.Start("Automatische aanmaningen", totaal2)
                                                    totaal = totaal2
                                                End If
                                                _voortgang.Bezig(gedaan, klant, stap)
                                            End Sub)
            ' The run time is stored only after the run itself returned without an exception.
            Await _diensten.Aanmaningen.AutomatischUitgevoerdAsync(DateTime.Now)
            ' Reloading refreshes the grid and the status line with the new last-run time.
            Await LaadAsync()
            Dim verloop = VtF($"{r.Verstuurd.Count} aanmaning(en) verstuurd in {Duur(sw.Elapsed)}") _
                        & If(r.TestAdres <> "", VtF($" (naar het testadres {r.TestAdres})"), "") & "."
            ' Optional extra lines for bank payments booked beforehand, customers to follow up by
            ' hand, customers left for a later run and the report; empty lines are filtered out.
            Dim extra = String.Join(vbLf, New String() {
                      If(r.BankGeboekt > 0, VtF($"Vooraf {r.BankGeboekt} betaling(en) uit de bankafschriften geboekt ({Fmt.Prijs(r.BankBedrag)})."), ""),
                      If(r.Manueel.Count > 0, VtF($"{r.Manueel.Count} klant(en) manueel op te volgen: {String.Join(", ", r.Manueel.Select(Function(x) x.Item1.Klant))}."), ""),
                      If(r.Later > 0, VtF($"{r.Later} klant(en) volgen bij een volgende run."), ""),
                      If(n.Rapport <> "", VtF($"Rapport verstuurd naar {n.Rapport}."), "")}.Where(Function(x) x <> ""))
            ' Any failed customer switches the progress bar to its error state, listing each
            ' customer with the reason.
            If r.Mislukt.Count = 0 Then
                _voortgang.Klaar(verloop, extra)
            Else
                _voortgang.Fout(verloop & VtF($" {r.Mislukt.Count} niet gelukt."),
                                String.Join(vbLf, r.Mislukt.Select(Function(x) $"{x.Item1.Klant}: {x.Item2}")) & vbLf & extra)
            End If
        Catch ex As Exception
            _voortgang.Fout("Uitvoeren lukte niet.", ex.Message)
        Finally
            ' The buttons come back even when saving or running failed.
            _knoppen.IsEnabled = True
        End Try
    End Function

    ' Enkel de proef: wie zou er een aanmaning krijgen. Verstuurt of bewaart niets.
    Private Async Function ToonProefAsync(i As AanmaningAutomatisch) As Task
        Dim lijst = Await _diensten.Aanmaningen.LijstAsync()
        Dim s = AanmaningRegels.Selectie(lijst, i)
        Dim b As New System.Text.StringBuilder()
        b.AppendLine(VtF($"Bij een run nu: {s.Item1.Count} aanmaning(en), samen {Fmt.Euro(s.Item1.Sum(Function(k) k.Totaal))}") _
                   & If(i.TestAdres <> "", VtF($" — allemaal naar het testadres {i.TestAdres}, zonder iets te markeren."), "."))
        ' At most 15 customers to send to are listed, with a count of the rest.
        For Each k In s.Item1.Take(15)
            b.AppendLine($"  • {k.Klant}: {Aanmanen.NiveauNaam(k.VolgendNiveau, If(Vertaling.IsFrans, 2, 1))}, {Fmt.Prijs(k.Totaal)} → {k.Email}")
        Next
        If s.Item1.Count > 15 Then b.AppendLine(VtF($"  … en nog {s.Item1.Count - 15}"))
        ' Item3 is the number of customers beyond the per-run limit, who would follow in later
        ' runs.
        If s.Item3 > 0 Then b.AppendLine(VtF($"Daarna nog {s.Item3} klant(en) bij volgende runs (hoogstens {i.MaxPerRun} per run)."))
        ' Item2 pairs each customer for manual follow-up with its reason; at most 10 are listed.
        If s.Item2.Count > 0 Then
            b.AppendLine().AppendLine(VtF($"Manueel op te volgen (in het rapport): {s.Item2.Count}"))
            For Each k In s.Item2.Take(10)
                b.AppendLine($"  • {k.Item1.Klant}: {k.Item2}")
            Next
            If s.Item2.Count > 10 Then b.AppendLine(VtF($"  … en nog {s.Item2.Count - 10}"))
        End If
        ' Counts customers that pass every other condition but whose open total is below the
        ' minimum; with a minimum of 50, a ready customer with 30 open is counted here.
        Dim wacht = lijst.Where(Function(k) k.IsKlaar AndAlso k.Email <> "" AndAlso Not i.Uitgesloten.Contains(k.RelatieId) _
                                        AndAlso k.VolgendNiveau <= i.MaxNiveau AndAlso k.Totaal < i.MinBedrag).Count()
        If wacht > 0 Then b.AppendLine().AppendLine(VtF($"{wacht} klant(en) wachten nog: minder dan {Fmt.Prijs(i.MinBedrag)} open."))
        Await Dialoog.VraagAsync(Me, "Proef: wie krijgt wat?", b.ToString().TrimEnd(), "Terug")
    End Function

    Private Shared ReadOnly Weekdagen As String() = {"maandag", "dinsdag", "woensdag", "donderdag", "vrijdag"}

    ''' <summary>
    ''' One-line summary for the status text beside the buttons.
    ''' </summary>
    Private Shared Function AutoSamenvatting(i As AanmaningAutomatisch) As String
        If Not i.Aan Then Return "Automatisch aanmanen: uit"
        ' The weekday is clamped to 1 to 5 before indexing, so Weekdag 3 gives "woensdag".
        Return VtF($"Automatisch: {If(i.Frequentie = 1, Vt("elke werkdag"), Vt("elke ") & Vt(Weekdagen(Math.Max(1, Math.Min(5, i.Weekdag)) - 1)))}, tot {Aanmanen.NiveauNaam(i.MaxNiveau, If(Vertaling.IsFrans, 2, 1)).ToLowerInvariant()}") _
             & If(i.TestAdres <> "", Vt(" · TESTADRES"), "") _
             & If(i.LaatstUitgevoerd.HasValue, VtF($" · laatst {i.LaatstUitgevoerd.Value:dd/MM HH:mm}"), "")
    End Function

    Private Shared Function Duur(t As TimeSpan) As String
        ' Under a minute shows whole seconds, e.g. "42 s"; 125 seconds shows as "2 min 5 s".
        Return If(t.TotalSeconds < 60, $"{t.TotalSeconds:0} s", $"{Math.Floor(t.TotalMinutes)} min {t.Seconds} s")
    End Function

    ''' <summary>
    ''' Sends or opens one mail per checked customer and marks that customer's invoices as reminded
    ''' at the next level, collecting failures per customer.
    ''' </summary>
    Private Async Function VerstuurAsync(direct As Boolean) As Task
        ' Commits a pending cell edit so the last toggled check box is counted.
        _grid.CommitEdit()
        ' De aangevinkte klanten.
        Dim rijen = TryCast(_grid.ItemsSource, List(Of Rij)), alles = If(rijen, New List(Of Rij))
        Dim klanten = alles.Where(Function(r) r.Kies).ToList()
        If klanten.Count = 0 Then
            _melding.Text = "Vink eerst de klanten aan die een aanmaning krijgen."
            Return
        End If
        Dim zonderMail = klanten.Where(Function(k) k.Klant.Email = "").ToList()
        ' Direct sending needs an address for every chosen customer; opening in the mail program
        ' allows missing addresses, which can be filled in there.
        If direct AndAlso zonderMail.Count > 0 Then
            _melding.Text = VtF($"{zonderMail.Count} gekozen klant(en) hebben geen e-mailadres: vink ze uit of vul een adres in.")
            Return
        End If
        ' Opening more than 10 mails at once needs an extra confirmation.
        If Not direct AndAlso klanten.Count > 10 Then
            If Await Dialoog.VraagAsync(Me, "Zoveel mails openen?",
                        VtF($"Er openen {klanten.Count} mails in je mailprogramma. Meteen versturen gaat sneller."),
                        "Annuleren", "Toch openen") <> 1 Then Return
        End If
        If direct Then
            ' Wanneer de bankafschriften laatst ingelezen zijn, is enkel informatie; geen blokkade.
            Dim kaart = ""
            ' The last bank import date only adds a note to the confirmation; if reading it fails
            ' the note is left out.
            Try
                Dim laatsteInlezing = Await _diensten.Coda.LaatsteInlezingAsync()
                kaart = If(laatsteInlezing Is Nothing,
                           Vt(" Er zijn nog geen bankafschriften ingelezen in de ERP (Facturen › Bankafschriften)."),
                           VtF($" Betalingen uit de bank laatst geboekt op {laatsteInlezing.Value:dd/MM/yyyy HH:mm}."))
            Catch
            End Try
            If Await Dialoog.VraagAsync(Me, VtF($"{klanten.Count} aanmaning(en) versturen?"),
                            VtF($"Elke klant krijgt meteen één mail via Outlook met zijn vervallen facturen{If(_bijlagen.IsChecked.GetValueOrDefault(), Vt(" (en de facturen als bijlage)"), "")}. Daarna staan de facturen als aangemaand.{kaart}"),
                            "Annuleren", "Versturen") <> 1 Then Return
        End If
        _knoppen.IsEnabled = False
        _melding.Text = ""
        Dim sw = System.Diagnostics.Stopwatch.StartNew()
        ' The bar counts customers, so its total is the number of checked rows.
        _voortgang.Start(If(direct, "Aanmaningen versturen", "Aanmaningen klaarzetten"), klanten.Count)
        Await Mailprogramma.KlaarVoorAsync(direct)
        Dim gelukt = 0, mislukt As New List(Of String)
        Try
            For Each rij In klanten
                ' Customers handled so far, failed ones included, used as the progress position.
                Dim nr = gelukt + mislukt.Count
                Dim stap = Sub(t As String) _voortgang.Bezig(nr, rij.Klant.Klant, t)
                stap("mail opmaken")
                Try
                    Dim mail = Await Aanmanen.MaakMailAsync(_diensten, _instellingen, rij.Klant)
                    ' Attachments are only fetched when the box is checked; the step callback
                    ' keeps the progress text current while they are made.
                    Dim bijlagen = If(_bijlagen.IsChecked.GetValueOrDefault(), Await Aanmanen.BijlagenAsync(_diensten, rij.Klant, stap), New List(Of String)())
                    stap(If(direct, "versturen via Outlook", "openen in je mailprogramma"))
                    If direct Then
                        Mailprogramma.Verstuur(mail, bijlagen)
                    Else
                        Mailprogramma.Open(mail, bijlagen)
                    End If
                    ' Invoices are marked as reminded at the customer's next level only after the
                    ' mail was handed over; an exception in any step puts the customer in the
                    ' failure list and leaves the invoices unmarked.
                    Await _diensten.Aanmaningen.VerstuurdAsync(rij.Klant.Facturen.Select(Function(f) (f.Nummer, f.Soort)), rij.Klant.VolgendNiveau)
                    gelukt += 1
                Catch ex As Exception
                    mislukt.Add($"{rij.Klant.Klant}: {ex.Message}")
                End Try
            Next
        Finally
            ' The buttons are re-enabled even if something escapes the per-customer handling.
            _knoppen.IsEnabled = True
        End Try
        ' Reloading shows the new levels and readiness; since LaadAsync clears the message line,
        ' the outcome goes to the progress bar.
        Await LaadAsync()
        Dim verloop = VtF($"{gelukt} aanmaning(en) {Vt(If(direct, "verstuurd", "klaargezet in je mailprogramma"), "aanmaning")} in {Duur(sw.Elapsed)}.")
        If mislukt.Count = 0 Then
            _voortgang.Klaar(verloop, "")
        Else
            _voortgang.Fout(verloop & VtF($" {mislukt.Count} niet gelukt:"), String.Join(vbLf, mislukt))
        End If
    End Function

End Class
