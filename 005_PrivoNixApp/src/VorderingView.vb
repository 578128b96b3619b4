' Edits one progress claim (vordering) of a project: the quantity per line item, the header fields
' and the price revision, and shows the totals that follow from them. The constructor only wires
' controls. LaadAsync is posted to the UI thread, loads the dossier and the claim, and then calls
' Bouw, which fills every field and builds the layout the first time only. Cell, header and index
' edits go through Gewijzigd, which marks the claim unsaved and records a step, and through
' Herreken, which recomputes the revision and redraws the outcome and totals panels. The flag
' _vullen keeps handlers quiet while Bouw fills controls from code. Saving and invoicing reload
' the claim from the services and call Bouw again.
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Controls.Primitives
Imports Avalonia.Controls.Templates
Imports Avalonia.Data
Imports Avalonia.Input
Imports Avalonia.Interactivity
Imports Avalonia.Layout
Imports Avalonia.Media
Imports Avalonia.Threading
Imports PrivoNix.Afdrukken
Imports PrivoNix.Documenten
Imports PrivoNix.Projecten

''' <summary>
'''   De vorderingsstaat: één rij per post, met de hoeveelheden Vorig (de
'''   vorige vorderingen), Nu (deze vordering) en Cumul (tot nu). Enkel deze
'''   vordering wordt bewaard; de ‘Vorig’- en ‘Cumul’-kolom zijn afgeleid uit
'''   de vorige vorderingen.
''' </summary>
Public Class VorderingView
    Inherits UserControl

    ''' <summary>
    ''' Culture used to format coefficients, indices and working days in this view, so they show
    ''' with a comma decimal separator whatever the machine's culture is.
    ''' </summary>
    Private Shared ReadOnly Be As Globalization.CultureInfo = Globalization.CultureInfo.GetCultureInfo("nl-BE")

    Private ReadOnly _diensten As Diensten
    Private ReadOnly _projectId As String
    Private ReadOnly _terugNaar As Control
    ''' <summary>
    ''' Number of the claim being edited. 0 means a new claim, which LaadAsync gets from
    ''' NieuweVorderingAsync. BewaarAsync replaces it with the number the save returns, so later
    ''' reloads fetch the stored claim.
    ''' </summary>
    Private _nr As Integer
    Private _dossier As Vorderingsdossier
    ''' <summary>
    ''' The claim model. It stays Nothing until LaadAsync succeeds, which is why most handlers
    ''' return early on Nothing. It is swapped for a freshly loaded instance after saving and after
    ''' invoicing.
    ''' </summary>
    Private _v As Vordering
    ''' <summary>
    ''' True while there are unsaved edits. Gewijzigd sets it, and Bouw's deferred callback resets
    ''' it to whether the claim is new, so a claim that has never been stored counts as unsaved.
    ''' Invoicing, printing and leaving check it.
    ''' </summary>
    Private _gewijzigd As Boolean
    ''' <summary>
    ''' Guard while controls are filled from code. Gewijzigd, IndexGewijzigd, KopGewijzigd and the
    ''' recompute in WerkdagenGewijzigd do nothing while it is set, so programmatic assignments
    ''' neither mark the claim modified nor record a step.
    ''' </summary>
    Private _vullen As Boolean
    ''' <summary>
    ''' One row wrapper per line of _v, rebuilt in Bouw. The grid only gets a filtered copy from
    ''' Filter, so rows hidden by the search keep their handlers and their values.
    ''' </summary>
    Private ReadOnly _rijen As New List(Of VorderingRij)

    ''' <summary>
    ''' The grid is editable in principle. Bouw makes it read-only when editing is not allowed, and
    ''' the BeginningEdit handler cancels edits on rows that are not posts.
    ''' </summary>
    Private ReadOnly _grid As New DataGrid() _
        With {.AutoGenerateColumns = False, .IsReadOnly = False,
              .SelectionMode = DataGridSelectionMode.Single, .CanUserSortColumns = False,
              .MinHeight = 260}
    Private ReadOnly _zoek As New TextBox() _
        With {.Watermark = "Zoek een post (positie of omschrijving)…", .MinWidth = 280}
    Private ReadOnly _enkelBeweging As New CheckBox() _
        With {.Content = "Enkel posten met een hoeveelheid deze periode"}
    Private ReadOnly _titel As TextBlock = Kaart.CreateTextBlock("Vordering", "PageTitle")
    Private ReadOnly _onder As TextBlock = Kaart.CreateTextBlock("", "PageSubtitle")
    ''' <summary>
    ''' Holds the status badge of a stored claim. It stays empty for a new claim.
    ''' </summary>
    Private ReadOnly _toestand As New ContentControl() With {.VerticalAlignment = VerticalAlignment.Center}
    Private ReadOnly _nietBewaard As TextBlock = Kaart.CreateTextBlock("niet bewaard", "Muted")
    Private ReadOnly _bewaar As New Button() _
        With {.Content = "Bewaren  (Ctrl+S)"}
    Private ReadOnly _goed As New CheckBox() _
        With {.Content = "Goedgekeurd", .VerticalAlignment = VerticalAlignment.Center}
    ''' <summary>
    ''' Hidden until Bouw decides, from the claim's state and the permission check, whether
    ''' invoicing is offered.
    ''' </summary>
    Private ReadOnly _factureren As New Button() _
        With {.Content = "Factureren…", .IsVisible = False}
    ''' <summary>
    ''' Hidden until Bouw finds that the claim is stored, because printing needs a claim number.
    ''' </summary>
    Private ReadOnly _afdrukken As New Button() _
        With {.Content = "Afdrukken  ▾", .IsVisible = False}

    'Kop: periode, datum, werkdagen, opmerking, eindstaat.
    Private _opgebouwd As Boolean
    Private ReadOnly _van As New CalendarDatePicker() With {.SelectedDateFormat = CalendarDatePickerFormat.Short, .HorizontalAlignment = HorizontalAlignment.Stretch}
    Private ReadOnly _tot As New CalendarDatePicker() With {.SelectedDateFormat = CalendarDatePickerFormat.Short, .HorizontalAlignment = HorizontalAlignment.Stretch}
    Private ReadOnly _datum As New CalendarDatePicker() With {.SelectedDateFormat = CalendarDatePickerFormat.Short, .HorizontalAlignment = HorizontalAlignment.Stretch}
    Private ReadOnly _werkdagen As New TextBox() With {.HorizontalContentAlignment = HorizontalAlignment.Right}
    Private ReadOnly _opmerking As New TextBox() With {.MaxLength = 30}
    Private ReadOnly _eindstaat As New CheckBox() With {.Content = "Eindstaat"}
    ''' <summary>
    ''' Its content is set once in the constructor. BouwHerzieningInvoer and ToonHerzieningUitkomst
    ''' refill the two panels inside it.
    ''' </summary>
    Private ReadOnly _herzieningVak As New ContentControl()
    ''' <summary>
    ''' ToonTotalen replaces its whole content on every recompute.
    ''' </summary>
    Private ReadOnly _totalenVak As New ContentControl()
    Private ReadOnly _melding As TextBlock = New TextBlock() _
        With {.TextWrapping = TextWrapping.Wrap, .FontWeight = FontWeight.SemiBold}
    ''' <summary>
    ''' Shown only while Melding holds a non-empty text.
    ''' </summary>
    Private ReadOnly _meldingKader As Border = New Border() _
        With {.IsVisible = False, .Margin = New Thickness(0, 0, 0, 12)}

    'Prijsherziening: het concept van de herziening (met fase a/b bij
    'formule 4).
    Private _concept As Herziening
    'De getypte indexen: elke term met zijn vak (Extra voor de oude
    'I-index). Ze rekenen als het vak verlaten wordt of bij Enter.
    Private ReadOnly _indexVakken As New List(Of (Term As HerzieningsTerm, Extra As Boolean, Vak As TextBox))
    Private ReadOnly _herzInvoer As New StackPanel() With {.Spacing = 6}
    Private ReadOnly _herzUitkomst As New StackPanel() With {.Spacing = 6}
    ''' <summary>
    ''' Receives LijnenStand and ZetLijnenStand as the reader and writer of a step snapshot, plus
    ''' the header fields, so one step covers both the lines and the header.
    ''' </summary>
    Private ReadOnly _stappen As Stappen
    ''' <summary>
    ''' Every concept object seen since the last Begin. A snapshot stores only a concept's position
    ''' in this list, so restoring a step gets back the same object with its settings. Bouw's
    ''' deferred callback clears it before Begin.
    ''' </summary>
    Private ReadOnly _concepten As New List(Of Herziening)

    'Een stap: de lijnhoeveelheden, de herzien-vinkjes en het concept met
    'zijn indexen.
    Private Class VorderingStand
        Public Property Nu As List(Of Double)
        Public Property Herzien As List(Of Boolean)
        Public Property Concept As Integer = -1
        Public Property Indexen As List(Of Double)
    End Class

    ''' <summary>
    ''' Only wiring happens here. Loading is posted to the dispatcher, so the constructor returns
    ''' and the loading placeholder is shown first.
    ''' </summary>
    Public Sub New(diensten As Diensten, projectId As String, nr As Integer)
        _diensten = diensten
        _projectId = projectId
        _nr = nr
        ' The view to return to is taken from the services once, at construction. TerugAsync goes
        ' there, or falls back to the project fiche when it is Nothing.
        _terugNaar = diensten.NeemTerug()
        _bewaar.Classes.Add("Primary")
        _bewaar.Classes.Add("Bewaar")
        _meldingKader.Classes.Add("Uitleg")
        _meldingKader.Child = _melding
        _nietBewaard.IsVisible = False
        _nietBewaard.VerticalAlignment = VerticalAlignment.Center
        ' Mag makes steps depend on the same permission as editing. VoorHerstel commits an open
        ' cell edit before a snapshot is applied. NaHerstel sends any message to the message
        ' banner.
        _stappen = New Stappen(AddressOf LijnenStand, AddressOf ZetLijnenStand) _
            With {.Mag = Function() MagWijzigen,
                  .VoorHerstel = Sub() _grid.CommitEdit(),
                  .NaHerstel = AddressOf Melding}
        ' The header controls are registered with the step stack as well, so a step includes their
        ' values.
        _stappen.Velden(_van, _tot, _datum, _werkdagen, _opmerking, _eindstaat,
            _goed)
        _stappen.KoppelToetsen(Me)
        MaakKolommen()
        ' Placeholder until LaadAsync replaces Content with the page or with an error text.
        Content = Kaart.Laden("Vordering laden…")
        AddHandler _bewaar.Click, Async Sub()
                                      Await BewaarAsync()
                                  End Sub
        _factureren.Classes.Add("Secondary")
        ToolTip.SetTip(_factureren, "Een factuur maken met de lijnen Totaal BASIS / MEER / EXTRA, zoals TALTENIX.")
        AddHandler _factureren.Click, Async Sub()
                                          Await FacturerenAsync()
                                      End Sub
        _afdrukken.Classes.Add("Secondary")
        AddHandler _afdrukken.Click, Sub() ToonAfdrukMenu()
        ' e.Handled is set before the await, so the key press is not handled again further up the
        ' visual tree while the save runs.
        AddHandler KeyDown, Async Sub(s, e)
                                If e.Key = Key.S AndAlso
                                   e.KeyModifiers.HasFlag(KeyModifiers.Control) Then
                                    e.Handled = True
                                    Await BewaarAsync()
                                End If
                            End Sub
        AddHandler _zoek.TextChanged, Sub() Filter()
        AddHandler _enkelBeweging.Click, Sub() Filter()
        ' All three pickers mark the claim modified, but only Van and Tot pass True. Only a change
        ' of the period recounts working days and can fetch new indices.
        For Each d In {_van, _tot, _datum}
            AddHandler d.SelectedDateChanged,
                Sub(s, e) KopGewijzigd(s Is _van OrElse s Is _tot)
        Next
        ' Working days has two handlers: this one marks the claim modified, and WerkdagenGewijzigd
        ' copies the value into the model and recomputes a Pk revision.
        For Each x In {_werkdagen, _opmerking}
            AddHandler x.TextChanged, Sub() Gewijzigd()
        Next
        AddHandler _eindstaat.Click, Sub() Gewijzigd()
        AddHandler _goed.Click, Sub() Gewijzigd()
        AddHandler _werkdagen.TextChanged, Sub() WerkdagenGewijzigd()
        Dim linkerZijde As New StackPanel() With {.Spacing = 6}
        linkerZijde.Children.Add(_herzInvoer)
        linkerZijde.Children.Add(_herzUitkomst)
        _herzieningVak.Content = linkerZijde
        ' Posted rather than awaited, because a constructor can't await. Loading starts after the
        ' control exists.
        Dispatcher.UIThread.Post(Async Sub() Await LaadAsync())
    End Sub

    'Wijzigen enkel op een opgemaakte vordering, en niet na facturatie.
    Private ReadOnly Property MagWijzigen As Boolean
        Get
            Return _diensten.Mag(49, Aanmelding.Toegang.Bewerken) AndAlso _v IsNot Nothing AndAlso Not _v.Gefactureerd
        End Get
    End Property

    ''' <summary>
    ''' Fills every control from _v. It runs after loading, after a save and after invoicing.
    ''' _vullen is set here and cleared only in a background-priority callback, so change events
    ''' raised by the assignments below are still ignored when they arrive later.
    ''' </summary>
    Private Sub Bouw()
        _vullen = True
        ' Paired with _stappen.Begin in the deferred callback, so the filling itself is not
        ' recorded as a step.
        _stappen.Uit()
        Dim v = _v
        _titel.Text = If(v.Nieuw, "Nieuwe vordering", VertaalFuncties.VtF($"Vordering {v.Nr}"))
        _onder.Text = VertaalFuncties.VtF($"Project {_projectId}  ·  {_dossier.ProjectNaam}") &
            If(v.Gefactureerd, VertaalFuncties.Vt("  ·  gefactureerd: enkel lezen"), "")
        ' The badge state is derived by building a VorderingKort from the three flags and reading
        ' its Toestand.
        _toestand.Content =
            If(v.Nieuw, Nothing, Kaart.Badge((New VorderingKort With {
                .Goedgekeurd = v.Goedgekeurd, .Gefactureerd = v.Gefactureerd,
                .Afgesloten = v.Afgesloten}).Toestand))
        _van.SelectedDate = v.Van
        _tot.SelectedDate = v.Tot
        _datum.SelectedDate = v.Datum
        _werkdagen.Text = v.Werkdagen.ToString()
        _opmerking.Text = v.Opmerking
        _eindstaat.IsChecked = v.Eindstaat
        _goed.IsChecked = v.Goedgekeurd
        ' Every header input and the save button follow the same edit permission, so an invoiced
        ' claim shows read-only.
        For Each x In New Control() {_van, _tot, _datum, _werkdagen, _opmerking, _eindstaat, _goed, _bewaar}
            x.IsEnabled = MagWijzigen
        Next
        _grid.IsReadOnly = Not MagWijzigen
        ' Offered only for a stored claim that is not invoiced and for which the second permission
        ' check passes.
        _factureren.IsVisible = Not v.Nieuw AndAlso Not v.Gefactureerd AndAlso _diensten.Mag(14, Aanmelding.Toegang.Wijzigen)
        _afdrukken.IsVisible = Not v.Nieuw

        ' Rows are rebuilt from the fresh model. Each row's change marks the claim modified and
        ' recomputes, so the totals follow every cell edit.
        _rijen.Clear()
        For Each l In v.Lijnen
            Dim rij As New VorderingRij(l)
            AddHandler rij.Gewijzigd, Sub()
                                          Gewijzigd()
                                          Herreken()
                                      End Sub
            _rijen.Add(rij)
        Next
        ' Re-applies the current search and filter to the new rows.
        Filter()
        If Not _opgebouwd Then BouwOpmaak()
        _opgebouwd = True

        'De prijsherziening: de bewaarde herziening, anders een nieuw
        'concept volgens de formule van het project.
        Dim formule = _dossier.Formule
        ' Order of choice: a stored revision wins. With no formula, or a formula that can't be
        ' computed, there is no concept. Otherwise an existing concept with the same code is kept,
        ' for example the one LaadAsync fetched. Only then is a new concept made with the previous
        ' claim's phase.
        If v.Herziening IsNot Nothing Then
            _concept = v.Herziening
        ElseIf formule.Code = 0 OrElse Not formule.Rekenbaar Then
            _concept = Nothing
        ElseIf _concept Is Nothing OrElse _concept.Code <> formule.Code Then
            _concept = formule.NieuweHerziening(v.VorigeFaseA)
        End If
        ' The input is redrawn before Herreken, because Herreken reads _concept and the outcome
        ' panel relies on it.
        BouwHerzieningInvoer()
        Herreken()
        'Pas na de vulling het vullen beëindigen en de eerste stap beginnen.
        Dispatcher.UIThread.Post(Sub()
                                     _vullen = False
                                     _gewijzigd = v.Nieuw
                                     _nietBewaard.IsVisible = v.Nieuw
                                     _concepten.Clear()
                                     _stappen.Begin()
                                 End Sub, DispatcherPriority.Background)
        ' A new claim comes with an explanation, because its quantities are prefilled and it is
        ' not stored yet.
        If v.Nieuw Then Melding(VertaalFuncties.VtF($"Nieuwe vordering vanaf {v.Van:dd/MM/yyyy}: de hoeveelheden van de vorige vorderingen staan bij ‘Vorig’. Vul in wat er nu bijkwam en bewaar."))
    End Sub

    ''' <summary>
    ''' Wraps a control in a border with the Card style class.
    ''' </summary>
    Private Shared Function Kaartje(c As Control) As Border
        Dim b As New Border()
        b.Child = c
        b.Classes.Add("Card")
        Return b
    End Function

    ''' <summary>
    ''' Stacks a field label above its control.
    ''' </summary>
    Private Shared Function Veld(label As String, c As Control) As Control
        Dim p As New StackPanel() With {.Spacing = 4, .Margin = New Thickness(0, 0, 0, 4)}
        p.Children.Add(Kaart.CreateTextBlock(label, "FieldLabel"))
        p.Children.Add(c)
        Return p
    End Function

    ''' <summary>
    ''' Built once, from the first Bouw. Rows from top to bottom: header bar, message banner, three
    ''' cards side by side, and the grid card, which takes the remaining height.
    ''' </summary>
    Private Sub BouwOpmaak()
        Dim terug As New Button() With {.Content = "← Terug naar het project",
                                        .VerticalAlignment = VerticalAlignment.Top,
                                        .Margin = New Thickness(-10, 0, 8, 0)}
        terug.Classes.Add("Terug")
        AddHandler terug.Click, Async Sub()
                                    Await TerugAsync()
                                End Sub
        Dim titelRij As New StackPanel() With {.Orientation = Orientation.Horizontal, .Spacing = 12}
        titelRij.Children.Add(Ouder.Los(_titel))
        titelRij.Children.Add(_toestand)
        Dim titels As New StackPanel() With {.Spacing = 4}
        titels.Children.Add(titelRij)
        titels.Children.Add(Ouder.Los(_onder))
        Dim knoppen As New StackPanel() With {.Orientation = Orientation.Horizontal, .Spacing = 12,
                                              .VerticalAlignment = VerticalAlignment.Top}
        knoppen.Children.Add(Ouder.Los(_nietBewaard))
        knoppen.Children.Add(Ouder.Los(_goed))
        knoppen.Children.Add(Ouder.Los(_afdrukken))
        knoppen.Children.Add(Ouder.Los(_factureren))
        ' The step buttons come from the step stack itself, between print/invoice and save.
        knoppen.Children.Add(_stappen.Knoppen())
        knoppen.Children.Add(Ouder.Los(_bewaar))
        Dim kop As New Grid() With {.ColumnDefinitions = New ColumnDefinitions("Auto,*,Auto"),
                                    .Margin = New Thickness(0, 0, 0, 14)}
        kop.Children.Add(terug)
        Grid.SetColumn(titels, 1)
        kop.Children.Add(titels)
        Grid.SetColumn(knoppen, 2)
        kop.Children.Add(knoppen)

        Dim periode As New StackPanel() With {.Spacing = 6}
        periode.Children.Add(Kaart.CreateTextBlock("Periode", "SectionTitle"))
        Dim rij1 As New Grid() With {.ColumnDefinitions = New ColumnDefinitions("*,10,*")}
        rij1.Children.Add(Veld("Van", _van))
        Dim totVeld = Veld("Tot en met", _tot)
        Grid.SetColumn(totVeld, 2)
        rij1.Children.Add(totVeld)
        periode.Children.Add(rij1)
        Dim rij2 As New Grid() With {.ColumnDefinitions = New ColumnDefinitions("*,10,*")}
        rij2.Children.Add(Veld("Datum", _datum))
        Dim dagenVeld = Veld("Werkdagen", _werkdagen)
        Grid.SetColumn(dagenVeld, 2)
        rij2.Children.Add(dagenVeld)
        periode.Children.Add(rij2)
        periode.Children.Add(Veld("Opmerking", _opmerking))
        periode.Children.Add(Ouder.Los(_eindstaat))
        Dim periodeKaart = Kaartje(periode)
        Dim herzieningKaart = Kaartje(_herzieningVak)
        Dim totalenKaart = Kaartje(_totalenVak)
        ' Two 14-pixel gutters, and the rest is split 5:5:9. At 1928 pixels wide, 1900 remain,
        ' giving 500, 500 and 900 for period, revision and totals.
        Dim kaarten As New Grid() With {.ColumnDefinitions = New ColumnDefinitions("5*,14,5*,14,9*"),
                                        .Margin = New Thickness(0, 0, 0, 14)}
        kaarten.Children.Add(periodeKaart)
        Grid.SetColumn(herzieningKaart, 2)
        kaarten.Children.Add(herzieningKaart)
        Grid.SetColumn(totalenKaart, 4)
        kaarten.Children.Add(totalenKaart)

        Dim zoekRij As New StackPanel() With {.Orientation = Orientation.Horizontal, .Spacing = 16,
                                              .Margin = New Thickness(0, 0, 0, 8)}
        zoekRij.Children.Add(Ouder.Los(_zoek))
        zoekRij.Children.Add(Ouder.Los(_enkelBeweging))
        ' The help text names the three editable columns. Nu, Cumul and % are three ways to enter
        ' the same quantity of the period.
        Dim hulp = Kaart.CreateTextBlock("Vul per post in wat er déze periode uitgevoerd werd: als aantal (Nu), als totaal tot nu (Cumul) of als % van de post. Vink ‘Herz.’ uit voor een post die niet herzien wordt.", "Muted")
        hulp.TextWrapping = TextWrapping.Wrap
        hulp.Margin = New Thickness(0, 0, 0, 8)
        ' Search row and help take their natural height. The grid gets the rest, so it can scroll.
        Dim lijst As New Grid() With {.RowDefinitions = New RowDefinitions("Auto,Auto,*")}
        lijst.Children.Add(zoekRij)
        Grid.SetRow(hulp, 1)
        lijst.Children.Add(hulp)
        Grid.SetRow(_grid, 2)
        lijst.Children.Add(Ouder.Los(_grid))
        Dim lijstKaart = Kaartje(lijst)

        Dim pagina As New Grid() With {.RowDefinitions = New RowDefinitions("Auto,Auto,Auto,*")}
        pagina.Children.Add(kop)
        Grid.SetRow(_meldingKader, 1)
        pagina.Children.Add(Ouder.Los(_meldingKader))
        Grid.SetRow(kaarten, 2)
        pagina.Children.Add(kaarten)
        Grid.SetRow(lijstKaart, 3)
        pagina.Children.Add(lijstKaart)
        Content = pagina
    End Sub

    ''' <summary>
    ''' Called once from the constructor. Every later Bouw only swaps ItemsSource.
    ''' </summary>
    Private Sub MaakKolommen()
        _grid.Columns.Add(New DataGridTemplateColumn() _
                   With {.Header = "Post", .Width = New DataGridLength(1, DataGridLengthUnitType.Star),
                         .MinWidth = 260, .IsReadOnly = True,
                         .CellTemplate = New FuncDataTemplate(Of VorderingRij)(Function(r, ns)
                              If r Is Nothing Then Return New TextBlock()
                              Dim t As New TextBlock() With {.TextTrimming = TextTrimming.CharacterEllipsis,
                                                             .VerticalAlignment = VerticalAlignment.Center,
                                                             .Margin = New Thickness(10, 6, 10, 6)}
                              ' Title rows marked T are bold and rows marked S are semibold. Other
                              ' rows are normal weight.
                              t.FontWeight = If(r.Lijn.Titel = "T", FontWeight.Bold,
                                            If(r.Lijn.Titel = "S", FontWeight.SemiBold, FontWeight.Normal))
                              t.Foreground = Thema.Borstel(If(r.Lijn.IsPost, "#1F2933", "#3D4752"))
                              ToolTip.SetTip(t, r.Lijn.Omschrijving)
                              ' The position and type are drawn as a grey first run, followed by
                              ' the short description. The full description is in the tooltip.
                              t.Inlines.Add(New Documents.Run(r.PositieSoort & "   ") With {
                                       .Foreground = Thema.Borstel("#5F6773"), .FontWeight = FontWeight.Normal})
                              t.Inlines.Add(New Documents.Run(r.OmschrijvingKort))
                              Return t
                          End Function, False)})
        ' Read-only value columns bound to VorderingRij properties by name. Only the three columns
        ' made with Kolom.Bewerkbaar can be edited.
        _grid.Columns.Add(Kolom.Rechts("Hoeveelheid", "HoeveelheidEenheid", "{0}", 110, False))
        _grid.Columns.Add(Kolom.Rechts("Prijs", "Prijs", "{0}", 86, False))
        _grid.Columns.Add(Kolom.Rechts("Vorig", "Vorig", "{0}", 72, False))
        _grid.Columns.Add(Kolom.Bewerkbaar(VertaalFuncties.Vt("Nu", "vordering"), "Nu", 72, True, 0))
        _grid.Columns.Add(Kolom.Bewerkbaar("Cumul", "Cumul", 76, True, 0))
        _grid.Columns.Add(Kolom.Bewerkbaar("%", "Procent", 58, True, 0))
        _grid.Columns.Add(Kolom.Rechts("Bedrag", "BedragTekst", "{0}", 104, False))
        'Herz.: of een post herzien wordt.
        _grid.Columns.Add(New DataGridTemplateColumn() _
            With {.Header = "Herz.", .Width = New DataGridLength(50),
                  .CellTemplate = New FuncDataTemplate(Of VorderingRij)(Function(r, ns)
                       ' Only post rows get a checkbox. The two-way binding writes Herzienbaar
                       ' straight into the row, and IsEnabled is read when the cell is created.
                       If r Is Nothing OrElse Not r.Lijn.IsPost Then Return New TextBlock()
                       Dim c As New CheckBox() With {.HorizontalAlignment = HorizontalAlignment.Center,
                                                     .VerticalAlignment = VerticalAlignment.Center,
                                                     .IsEnabled = MagWijzigen}
                       ToolTip.SetTip(c, "Wordt deze post herzien? (extra werk nooit)")
                       c.Bind(ToggleButton.IsCheckedProperty, New Binding("Herzienbaar") With {.Mode = BindingMode.TwoWay})
                       Return c
                   End Function, False)})
        ' Rows are recycled while scrolling, so the background is set explicitly, to Nothing for
        ' rows that are not titles, or a reused row would keep the title shading.
        AddHandler _grid.LoadingRow,
            Sub(s, e)
                Dim r = TryCast(e.Row.DataContext, VorderingRij)
                e.Row.Background = If(r IsNot Nothing AndAlso r.Lijn.Titel = "T",
                                      Thema.Borstel("#F3F6F9"), Nothing)
            End Sub
        ' Cancels edits on title rows and on a read-only claim, even where a column allows
        ' editing.
        AddHandler _grid.BeginningEdit,
            Sub(s, e)
                Dim r = TryCast(e.Row.DataContext, VorderingRij)
                If r Is Nothing OrElse Not r.Lijn.IsPost OrElse Not MagWijzigen Then e.Cancel = True
            End Sub
    End Sub

    ''' <summary>
    ''' Builds a new filtered list each time, so the grid redraws. Text search is a case-insensitive
    ''' substring match on "Positie Omschrijving". For example, position 01.02 with description
    ''' Metselwerk gives "01.02 metselwerk", which matches the search "02 met" because the joining
    ''' space is included.
    ''' </summary>
    Private Sub Filter()
        Dim tekst = If(_zoek.Text, "").Trim().ToLowerInvariant()
        Dim enkelBeweging = _enkelBeweging.IsChecked.GetValueOrDefault()
        _grid.ItemsSource = _rijen.Where(
            Function(r) (tekst = "" OrElse
                         (r.Lijn.Positie & " " & r.Lijn.Omschrijving).ToLowerInvariant().Contains(tekst)) AndAlso
                        (Not enkelBeweging OrElse (r.Lijn.IsPost AndAlso r.Lijn.Nu <> 0))).ToList()
    End Sub

    ''' <summary>
    '''   Rekent na een wijziging de herziening (bij een Pk-formule het hele
    '''   concept opnieuw) en toont daarna de uitkomst en de totalen.
    ''' </summary>
    Private Sub Herreken()
        If _v Is Nothing Then Return
        If _concept IsNot Nothing AndAlso _concept.IsPk Then
            ProbeerHerziening()
        Else
            _v.HerrekenHerziening()
        End If
        ToonHerzieningUitkomst()
        ToonTotalen()
        _stappen.LegStraks()
    End Sub

    'De stand van de lijnen en de herzieningsinvoer zelf: de NU-kolom, het
    'herzienbaar-vinkje en het concept met zijn indexen.
    Private Function LijnenStand() As String
        If _v Is Nothing Then Return ""
        Dim s As New VorderingStand() With {.Nu = _v.Lijnen.Select(Function(l) l.Nu).ToList(),
            .Herzien = _v.Lijnen.Select(Function(l) l.Herzienbaar).ToList()}
        If _concept IsNot Nothing Then
            ' A concept gets an index in _concepten the first time a snapshot sees it. Later
            ' snapshots of the same object reuse that index.
            If Not _concepten.Contains(_concept) Then _concepten.Add(_concept)
            s.Concept = _concepten.IndexOf(_concept)
            ' Two values per term, in the order Huidig and ExtraHuidig. Terms A and B give
            ' [A.Huidig, A.ExtraHuidig, B.Huidig, B.ExtraHuidig].
            s.Indexen = _concept.Termen.SelectMany(Function(t) {t.Huidig, t.ExtraHuidig}).ToList()
        End If
        Return System.Text.Json.JsonSerializer.Serialize(s)
    End Function

    ''' <summary>
    ''' Applies a snapshot from LijnenStand: quantities, revision checkboxes, the concept and its
    ''' indices. It then recomputes everything.
    ''' </summary>
    Private Sub ZetLijnenStand(tekst As String)
        Dim s = If(tekst = "", Nothing, System.Text.Json.JsonSerializer.Deserialize(Of VorderingStand)(tekst))
        If s Is Nothing OrElse _v Is Nothing Then Return
        ' Copies only up to the shorter of the two lists, so lines beyond the snapshot keep their
        ' current values instead of failing.
        For i = 0 To Math.Min(_v.Lijnen.Count, If(s.Nu?.Count, 0)) - 1
            _v.Lijnen(i).Nu = s.Nu(i)
            If s.Herzien IsNot Nothing AndAlso i < s.Herzien.Count Then
                _v.Lijnen(i).Herzienbaar = s.Herzien(i)
            End If
        Next
        ' The rows show derived columns, so they are refreshed after their lines change underneath
        ' them.
        For Each r In _rijen
            r.Ververs()
        Next
        ' The period is taken from the pickers, with the model's values used when a picker is
        ' empty. Period and indices are then consistent for the recompute below.
        _v.Van = If(_van.SelectedDate, _v.Van).Date
        _v.Tot = If(_tot.SelectedDate, _v.Tot).Date
        ' An index outside _concepten counts as no concept, the same as -1.
        If s.Concept >= 0 AndAlso s.Concept < _concepten.Count Then
            _concept = _concepten(s.Concept)
            Dim i = 0
            For Each t In _concept.Termen
                ' Term k, counted from 0, reads Indexen(2k) and Indexen(2k + 1). With 3 terms and
                ' 6 values all are restored. With 4 values the third term keeps its current
                ' values.
                If s.Indexen IsNot Nothing AndAlso i + 1 < s.Indexen.Count Then
                    t.Huidig = s.Indexen(i)
                    t.ExtraHuidig = s.Indexen(i + 1)
                End If
                i += 2
            Next
        Else
            _concept = Nothing
        End If
        ' The revision is linked to the model first, then the index boxes are redrawn with the
        ' restored values, and only then is the claim marked and recomputed.
        ProbeerHerziening()
        BouwHerzieningInvoer()
        Gewijzigd()
        Herreken()
    End Sub

    ''' <summary>
    '''   Rekent de herziening in het model door, maar enkel als ze compleet
    '''   is: bij een ontbrekende index krijgt de vordering geen herziening.
    ''' </summary>
    Private Sub ProbeerHerziening()
        If _v Is Nothing Then Return
        If _concept Is Nothing Then
            _v.Herziening = Nothing
        Else
            _concept.Fout = ""
            If _concept.IsPk Then
                'De Pk-formules herrekenen na alle index- en basiswijzigingen.
                _v.Herziening = _concept
                _v.HerrekenHerziening()
                If _concept.Fout <> "" Then _v.Herziening = Nothing
            Else
                Try
                    _concept.Reken()
                    _v.Herziening = _concept
                Catch x As InvalidOperationException
                    _concept.Fout = x.Message
                    _v.Herziening = Nothing
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    '''   Toont de rekenstap: coëfficiënt, basis en meerwerk.
    ''' </summary>
    Private Sub ToonHerzieningUitkomst()
        _herzUitkomst.Children.Clear()
        Dim formule = _dossier.Formule
        If formule.Code = 0 OrElse Not formule.Rekenbaar OrElse _concept Is Nothing Then Return
        Dim h = _v.Herziening
        Dim deel As String
        ' A coefficient of 0 is treated as no result. The panel then lists the error or the
        ' missing indices instead of the calculation.
        If h Is Nothing OrElse h.HC = 0 Then
            Dim ontbrekend = If(_concept.Fout <> "", _concept.Fout,
                                Herziening.Ontbrekend(_concept.Termen))
            ' Missing indices in a term that has a series can also be fetched from the monthly
            ' indices, so the hint mentions that route only in that case.
            Dim vanReeks = _concept.Termen.Any(
                Function(t) (t.Coef <> 0 OrElse _concept.IsPk) AndAlso t.Huidig = 0 AndAlso t.Reeks <> "")
            _herzUitkomst.Children.Add(Wrap(Kaart.CreateTextBlock(VertaalFuncties.Vt(
                If(ontbrekend = "", "De indexen van deze maand ontbreken nog.",
                   ontbrekend)) &
                VertaalFuncties.Vt(If(vanReeks,
                    " Vul ze hierboven in, of haal ze bij ‘Indexen per maand’.",
                    " Vul ze hierboven in.")), "Muted")))
            Return
        End If
        If h.IsPk Then
            ' Pk view: working days so far, the coefficient, base Mk with its three parts, and the
            ' base revision. Extra-work lines follow only when an extra-work Mk is non-zero.
            _herzUitkomst.Children.Add(
                Kaart.Regel("J0k (werkdagen tot nu)", h.J0k.ToString("0", Be),
                            If(h.J0Bereikt, "Meer werkdagen dan J0: J0k = J0, zoals TALTENIX.", Nothing)))
            _herzUitkomst.Children.Add(
                Kaart.Regel("Coëfficiënt", h.HC.ToString("0.00000", Be),
                            "1 − As + As × Σ(j × s) / (J0k × S0)"))
            _herzUitkomst.Children.Add(
                Kaart.Regel("Mk basis", Fmt.Prijs(h.MkBasis),
                            $"Mk0 {Fmt.Prijs(h.Mk0Basis)}, Mk-1 {Fmt.Prijs(h.MkVorigBasis)}, Pk {Fmt.Prijs(h.PkBasis)}"))
            _herzUitkomst.Children.Add(
                Kaart.Regel("Herziening basis", Fmt.Prijs(h.BedragBasis),
                            "Pk − wat deze periode herzienbaar uitgevoerd werd"))
            If h.Mk0Meerwerk <> 0 OrElse h.MkVorigMeerwerk <> 0 Then
                _herzUitkomst.Children.Add(
                    Kaart.Regel("Mk meerwerk", Fmt.Prijs(h.MkMeerwerk),
                                $"Mk0 {Fmt.Prijs(h.Mk0Meerwerk)}, Mk-1 {Fmt.Prijs(h.MkVorigMeerwerk)}, Pk {Fmt.Prijs(h.PkMeerwerk)}"))
                _herzUitkomst.Children.Add(
                    Kaart.Regel("Herziening meerwerk", Fmt.Prijs(h.BedragMeerwerk), Nothing))
            End If
        Else
            ' Shows the formula with its numbers and skips terms with a coefficient of 0. Terms of
            ' 0.4 × S/S0 and 0.4 × I/I0 with a fixed part of 0.2 display as "0,4 × S/S0 + 0,4 ×
            ' I/I0 + 0,2".
            deel = String.Join(" + ", h.Termen.Where(Function(t) t.Coef <> 0).
                Select(Function(t) $"{t.Coef.ToString("0.###", Be)} × {t.Label}/{t.BasisLabel}")) &
                $" + {h.Vast.ToString("0.###", Be)}"
            _herzUitkomst.Children.Add(
                Kaart.Regel("Coëfficiënt", h.HC.ToString("0.00000", Be), deel))
            _herzUitkomst.Children.Add(Kaart.Regel("Herziening basis", Fmt.Prijs(h.BedragBasis), Nothing))
            ' The extra-work revision is shown only when there is an extra-work amount to revise.
            If h.PMeerwerk <> 0 Then
                _herzUitkomst.Children.Add(Kaart.Regel("Herziening meerwerk", Fmt.Prijs(h.BedragMeerwerk), Nothing))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Sets wrapping and returns the same block, so it can be used inline in an Add call.
    ''' </summary>
    Private Shared Function Wrap(t As TextBlock) As TextBlock
        t.TextWrapping = TextWrapping.Wrap
        Return t
    End Function

    'Een gewijzigde index neemt de nieuwe stand over (en rekent opnieuw).
    Private Sub IndexGewijzigd()
        If _vullen OrElse _v Is Nothing OrElse _concept Is Nothing Then Return
        Dim enigWijzigde = False
        For Each vak In _indexVakken
            Dim waarde As Double
            If Not Fichevelden.LeesGetal(vak.Vak.Text, waarde) Then Return
            ' The extra box of a term holds the old I-index, so its value goes to ExtraHuidig, not
            ' to Huidig.
            If vak.Extra Then
                If vak.Term.ExtraHuidig <> waarde Then
                    vak.Term.ExtraHuidig = waarde
                    enigWijzigde = True
                End If
            ElseIf vak.Term.Huidig <> waarde Then
                vak.Term.Huidig = waarde
                enigWijzigde = True
            End If
        Next
        ' Leaving a box without changing it does not mark the claim modified or record a step.
        If enigWijzigde Then
            ProbeerHerziening()
            Gewijzigd()
            Herreken()
        End If
    End Sub

    'Een wijziging van de werkdagen rekent een Pk-herziening opnieuw.
    Private Sub WerkdagenGewijzigd()
        Dim waarde As Double
        If _v Is Nothing OrElse Not Fichevelden.LeesGetal(_werkdagen.Text, waarde) Then Return
        _v.Werkdagen = CInt(waarde)
        ' Only a Pk revision depends on working days, so other formulas do not recompute here.
        If _vullen OrElse Not _opgebouwd OrElse _concept Is Nothing OrElse Not _concept.IsPk Then Return
        Herreken()
    End Sub

    ''' <summary>
    '''   Toont het totaaloverzicht per soort: aanneming, tot nu (met %) en
    '''   deze vordering. Een herziening of aftrek op een soort staat er als
    '''   aparte regel bij; onderaan het te vorderen bedrag.
    ''' </summary>
    Private Sub ToonTotalen()
        Dim totalen = _v.Totalen(_dossier)
        Dim inhoud As New StackPanel() With {.Spacing = 4}
        inhoud.Children.Add(Kaart.CreateTextBlock("Totalen", "SectionTitle"))
        Dim tabel As New Grid() With {.ColumnDefinitions = New ColumnDefinitions("Auto,*,Auto,Auto")}
        Dim r = 0
        Dim cel As Action(Of String, Integer, Boolean, Boolean) =
            Sub(tekst, kol, vet, grijs)
                Dim t As New TextBlock() With {.Text = tekst, .FontSize = 13,
                    .Margin = New Thickness(10, 2, 0, 2)}
                t.HorizontalAlignment = If(kol = 0, HorizontalAlignment.Left, HorizontalAlignment.Right)
                t.FontWeight = If(vet, FontWeight.SemiBold, FontWeight.Normal)
                If grijs Then t.Foreground = Thema.Borstel("#5F6773")
                If kol = 0 Then t.Margin = New Thickness(0, 2, 0, 2)
                Grid.SetRow(t, r)
                Grid.SetColumn(t, kol)
                tabel.Children.Add(t)
            End Sub
        ' Row 0 is the header. Every data, revision or deduction row raises r and adds a row
        ' definition before its cells are placed.
        tabel.RowDefinitions.Add(New RowDefinition(GridLength.Auto))
        cel("", 0, True, False)
        cel("Aanneming", 1, True, True)
        cel("Tot nu", 2, True, True)
        cel("Deze vordering", 3, True, True)
        ' Only kinds with a contract, current or earlier amount are listed. When all are zero, the
        ' first entry is still shown, so the table is not empty.
        Dim uit = totalen.Where(Function(x) x.Aanneming <> 0 OrElse x.Nu <> 0 OrElse
                                            x.Vorig <> 0).ToList()
        If uit.Count = 0 Then uit = totalen.Take(1).ToList()
        For Each x In uit
            r += 1
            tabel.RowDefinitions.Add(New RowDefinition(GridLength.Auto))
            Dim soort = If(x.Soort = WerkSoort.Basis, "Basis",
                        If(x.Soort = WerkSoort.Meerwerk, "Meerwerk", "Extra"))
            cel(VertaalFuncties.Vt(soort), 0, True, False)
            cel(Fmt.Prijs(x.Aanneming), 1, False, True)
            ' Progress as a share of the contract: a contract of 20000 with 5000 done so far shows
            ' 25%. A contract of 0 shows 0% instead of dividing by zero.
            cel($"{Fmt.Prijs(x.Cumul)} ({If(x.Aanneming = 0, 0, x.Cumul / x.Aanneming * 100):0}%)",
                2, False, False)
            cel(Fmt.Prijs(x.Nu), 3, True, False)
            If x.Herziening <> 0 Then
                r += 1
                tabel.RowDefinitions.Add(New RowDefinition(GridLength.Auto))
                cel("   + herziening", 0, False, True)
                cel(Fmt.Prijs(x.Herziening), 3, False, False)
            End If
            If x.Aftrek <> 0 Then
                r += 1
                tabel.RowDefinitions.Add(New RowDefinition(GridLength.Auto))
                ' The deduction is shown negated in the current column, with its percentage in the
                ' label.
                cel(VertaalFuncties.VtF($"   − aftrek {x.AftrekPerc:0.##}%"), 0, False, True)
                cel(Fmt.Prijs(-x.Aftrek), 3, False, False)
            End If
        Next
        inhoud.Children.Add(tabel)
        inhoud.Children.Add(New Border() With {.Height = 1, .Background = Thema.Borstel("#E3E7EB"),
                                               .Margin = New Thickness(0, 6)})
        Dim totaal As New Grid() With {.ColumnDefinitions = New ColumnDefinitions("*,Auto")}
        totaal.Children.Add(New TextBlock() With {.Text = "Te vorderen, excl. btw",
            .FontWeight = FontWeight.SemiBold, .FontSize = 15, .VerticalAlignment = VerticalAlignment.Center})
        ' Sums Excl over every entry of totalen, not only over the rows shown above.
        Dim getal As New TextBlock() With {.Text = Fmt.Prijs(totalen.Sum(Function(x) x.Excl)),
            .FontWeight = FontWeight.Bold, .FontSize = 22}
        Grid.SetColumn(getal, 1)
        totaal.Children.Add(getal)
        inhoud.Children.Add(totaal)
        _totalenVak.Content = inhoud
    End Sub

    ''' <summary>
    ''' Does nothing while filling. Otherwise it shows the unsaved marker and queues a step.
    ''' </summary>
    Private Sub Gewijzigd()
        If _vullen Then Return
        _gewijzigd = True
        _nietBewaard.IsVisible = True
        _stappen.LegStraks()
    End Sub

    ''' <summary>
    ''' Copies the header into the model before saving. An empty date falls back to the model's
    ''' period or, for Datum, to today. Unreadable working days leave the model's value as it is.
    ''' The remark is trimmed.
    ''' </summary>
    Private Sub LeesKop()
        _v.Van = If(_van.SelectedDate, _v.Van).Date
        _v.Tot = If(_tot.SelectedDate, _v.Tot).Date
        _v.Datum = If(_datum.SelectedDate, Date.Today).Date
        Dim waarde As Double
        If Fichevelden.LeesGetal(_werkdagen.Text, waarde) Then _v.Werkdagen = CInt(waarde)
        _v.Opmerking = If(_opmerking.Text, "").Trim()
        _v.Eindstaat = _eindstaat.IsChecked.GetValueOrDefault()
        _v.Goedgekeurd = _goed.IsChecked.GetValueOrDefault()
    End Sub

    ''' <summary>
    '''   De afdruk-knop toont een menu met de documenten van de vorderings-
    '''   staat: schuldvordering, verletstaat, en per soort met posten het
    '''   voorblad, de detailstaat en het totaaloverzicht (ook over alle
    '''   vorderingen). De vordering moet bestaan.
    ''' </summary>
    Private Sub ToonAfdrukMenu()
        If _v Is Nothing OrElse _v.Nieuw Then Return
        Dim menu As New MenuFlyout()
        Dim punt As Action(Of String, DocumentSoort, AfdrukOpties) =
            Sub(tekst, soort, opties)
                Dim m As New MenuItem() With {.Header = tekst}
                AddHandler m.Click, Async Sub()
                                        Await AfdrukkenAsync(soort, opties, tekst)
                                    End Sub
                menu.Items.Add(m)
            End Sub
        punt("Schuldvordering", DocumentSoort.Schuldvordering, New AfdrukOpties())
        punt("Verletstaat", DocumentSoort.Verletstaat, New AfdrukOpties())
        For Each soort In {WerkSoort.Basis, WerkSoort.Meerwerk, WerkSoort.Extra}
            ' A copy per pass, so each lambda in this pass sees its own kind.
            Dim s = soort
            ' Kinds without any post get no section in the menu.
            If Not _v.Lijnen.Any(Function(l) l.IsPost AndAlso l.Soort = s) Then Continue For
            menu.Items.Add(New Separator())
            Dim tekst = VertaalFuncties.Vt(
                If(s = WerkSoort.Basis, "basis", If(s = WerkSoort.Meerwerk, "meerwerk", "extra werk")))
            Dim opties = New AfdrukOpties() With {.VorderingSoort = CInt(s)}
            punt(VertaalFuncties.VtF($"Voorblad {tekst}"), DocumentSoort.Vorderingsvoorblad, opties)
            punt(VertaalFuncties.VtF($"Detailstaat {tekst}"), DocumentSoort.Vorderingsdetailstaat, opties)
            ' The same detail statement, but with the option to print only posts that changed.
            punt(VertaalFuncties.VtF($"Detailstaat {tekst}, enkel posten met beweging"),
                DocumentSoort.Vorderingsdetailstaat,
                New AfdrukOpties() With {.VorderingSoort = CInt(s), .EnkelGewijzigdePosten = True})
            punt(VertaalFuncties.VtF($"Totaaloverzicht {tekst}"), DocumentSoort.Vorderingstotaaloverzicht, opties)
            punt(VertaalFuncties.VtF($"Totaaloverzicht {tekst}, alle vorderingen"), DocumentSoort.Vorderingstotaaloverzicht_alle, opties)
        Next
        menu.ShowAt(_afdrukken)
    End Sub

    ''' <summary>
    '''   Laadt het dossier en de vordering (een nieuwe als het nummer 0 is)
    '''   en bouwt daarna het scherm.
    ''' </summary>
    Private Async Function LaadAsync() As Task
        Try
            _dossier = Await _diensten.Vorderingen.DossierAsync(_projectId)
            _v = If(_nr = 0, Await _diensten.Vorderingen.NieuweVorderingAsync(_projectId),
                    Await _diensten.Vorderingen.VorderingAsync(_projectId, _nr))
        Catch ex As Exception
            Content = Kaart.CreateTextBlock(VertaalFuncties.Vt("Laden mislukt: ") & ex.Message, "Muted")
            Return
        End Try
        If _v Is Nothing Then
            Content = Kaart.CreateTextBlock(VertaalFuncties.VtF($"Vordering {_nr} van project {_projectId} bestaat niet (meer)."), "Muted")
            Return
        End If
        Dim formule = _dossier.Formule
        ' A new claim with a computable formula gets a concept with the indices of its month right
        ' away, without a message. A failed fetch ends loading like a load error.
        _concept = _v.Herziening
        If _concept Is Nothing AndAlso formule.Code <> 0 AndAlso formule.Rekenbaar AndAlso
           _v.Nieuw Then
            'Een nieuwe vordering krijgt meteen een concept met de indexen
            'van haar maand.
            Try
                Await ZetHerzieningAsync(False)
            Catch ex As Exception
                Content = Kaart.CreateTextBlock(VertaalFuncties.Vt("Laden mislukt: ") & ex.Message, "Muted")
                Return
            End Try
        End If
        Bouw()
    End Function

    ''' <summary>
    '''   Maakt een nieuw concept volgens de formule van het project (met de
    '''   gekozen of vorige fase) en haalt de indexen van de maand op. Termen
    '''   zonder reeks houden de getypte waarde van het vorige concept.
    ''' </summary>
    Private Async Function ZetHerzieningAsync(melden As Boolean, Optional fase As Boolean? = Nothing) As Task
        Dim formule = _dossier.Formule
        If formule.Code = 0 OrElse Not formule.Rekenbaar Then
            _concept = Nothing
            _v.Herziening = Nothing
            Return
        End If
        Dim h = formule.NieuweHerziening(
            If(fase, If(_concept IsNot Nothing AndAlso _concept.Code = formule.Code,
                        _concept.FaseA, _v.VorigeFaseA)))
        ' Terms without a series can't be fetched, so they take the typed value of the term with
        ' the same key in the old concept.
        If _concept IsNot Nothing Then
            For Each t In h.Termen.Where(Function(x) x.Reeks = "")
                Dim stuk = _concept.Term(t.Sleutel)
                If stuk IsNot Nothing Then t.Huidig = stuk.Huidig
            Next
        End If
        Dim maand = _v.IndexMaand
        Dim gevonden As New List(Of String)()
        ' Fetches only the terms that count: those with a coefficient, or all of them for a Pk
        ' formula. LOON stands for the project's wage series. The month is shifted per term, so a
        ' shift of -1 uses the month before the index month.
        For Each t In h.Termen.Where(Function(x) x.Reeks <> "" AndAlso (x.Coef <> 0 OrElse h.IsPk))
            Dim maandX = maand.AddMonths(t.MaandVerschuiving)
            Dim reeks = If(t.Reeks = "LOON", formule.LoonReeks, t.Reeks)
            Dim w = Await _diensten.Vorderingen.ReeksWaardeAsync(reeks, maandX.Year, maandX.Month)
            ' A missing value becomes 0, which the outcome panel and the input treat as missing.
            t.Huidig = w.GetValueOrDefault()
            If w.HasValue Then _
                gevonden.Add(VertaalFuncties.VtF($"{t.Label} van {maandX:MM/yyyy} = {w.Value.ToString("0.###", Be)}"))
            'De oude I-index (offertes van vóór 2023), voor termen met een
            'extra basis.
            If t.HeeftExtra AndAlso t.ExtraBasis <> 0 Then
                Dim w2 = Await _diensten.Vorderingen.ReeksWaardeAsync("I_OUD", maand.Year, maand.Month)
                t.ExtraHuidig = w2.GetValueOrDefault()
            End If
        Next
        ' The new concept replaces the old one. It is linked to the model only if it can be
        ' computed, and the boxes are redrawn with the fetched values.
        _concept = h
        ProbeerHerziening()
        BouwHerzieningInvoer()
        If Not melden Then Return
        ' With a result the message lists the indices found. Without one it names the error or the
        ' missing indices.
        If _v.Herziening IsNot Nothing Then
            Melding(If(gevonden.Count = 0, VertaalFuncties.Vt("Coëfficiënten en basiswaarden van het project genomen."),
            VertaalFuncties.VtF($"Indexen genomen: {String.Join(", ", gevonden)}.")))
        Else
            Melding(VertaalFuncties.Vt(If(_concept.Fout <> "", _concept.Fout,
                            Herziening.Ontbrekend(_concept.Termen))) &
                VertaalFuncties.Vt(" Vul ze in bij ‘Indexen per maand’, of typ ze hier."))
        End If
    End Function

    ''' <summary>
    '''   Een gewijzigde kop markeert de vordering als gewijzigd. Een andere
    '''   periode telt de werkdagen opnieuw en haalt, bij een andere
    '''   indexmaand, de indexen van die maand op.
    ''' </summary>
    Private Async Sub KopGewijzigd(periode As Boolean)
        If _vullen OrElse _v Is Nothing OrElse _stappen.Herstelt Then Return
        Using _stappen.Houd()
            Gewijzigd()
            If periode Then
                Dim van = If(_van.SelectedDate, _v.Van)
                Dim tot = If(_tot.SelectedDate, _v.Tot)
                ' Computed before _v.Van changes. It compares the first day of the new start month
                ' with the current index month, so moving Van into another month triggers a new
                ' fetch.
                Dim indexOud = New Date(van.Year, van.Month, 1) <> _v.IndexMaand
                _v.Van = van
                _v.Tot = tot
                ' Working days are recounted only for a valid period. They are written under
                ' _vullen, so WerkdagenGewijzigd copies the value into the model but skips its own
                ' recompute, which follows below.
                If tot >= van Then
                    _vullen = True
                    _werkdagen.Text = PrivoNix.Projecten.Vordering.TelWerkdagen(van, tot).ToString()
                    _vullen = False
                End If
                ' A new index month fetches new indices and reports them. Otherwise only a Pk
                ' revision needs a recompute, because of the new working days.
                If indexOud AndAlso _dossier.Formule.Code <> 0 AndAlso _dossier.Formule.Rekenbaar Then
                    Await ZetHerzieningAsync(True)
                    Herreken()
                ElseIf _concept IsNot Nothing AndAlso _concept.IsPk Then
                    Herreken()
                End If
            End If
        End Using
    End Sub

    ''' <summary>
    '''   Bewaart de vordering (enkel de hoeveelheden; de kolommen Vorig en
    '''   Cumul zijn afgeleid). Sluit de actieve bewerking eerst af. Geeft of
    '''   de bewaring lukte.
    ''' </summary>
    Private Async Function BewaarAsync() As Task(Of Boolean)
        If _v Is Nothing OrElse Not MagWijzigen Then Return False
        _grid.CommitEdit()
        LeesKop()
        If _v.Tot < _v.Van Then
            Melding("De einddatum ligt vóór de begindatum.")
            Return False
        End If
        ' Disabled during the save against a second click. Finally re-enables it according to
        ' MagWijzigen.
        _bewaar.IsEnabled = False
        Try
            Dim nieuw = _v.Nieuw
            ' A new claim gets its number here, so the reload below and later saves refer to the
            ' stored claim.
            _nr = Await _diensten.Vorderingen.BewaarVorderingAsync(_v)
            _v = Await _diensten.Vorderingen.VorderingAsync(_projectId, _nr)
            Bouw()
            Melding(If(nieuw, VertaalFuncties.VtF($"Bewaard als vordering {_nr}. Ook te zien in TALTENIX."), VertaalFuncties.Vt("Bewaard.")) &
                    VertaalFuncties.VtF($" Te vorderen: {Fmt.Prijs(_v.Totaal(_dossier))} excl. btw."))
            Return True
        Catch ex As Exception
            Melding(VertaalFuncties.Vt("Bewaren lukte niet: ") & ex.Message)
            Return False
        Finally
            _bewaar.IsEnabled = MagWijzigen
        End Try
    End Function

    ''' <summary>
    '''   Factureert deze vordering na bevestiging: er komt een factuur voor de
    '''   klant van het project, met de lijnen Totaal BASIS/MEER/EXTRA van
    '''   deze vordering. Nadien is de vordering gefactureerd en niet meer te
    '''   wijzigen.
    ''' </summary>
    Private Async Function FacturerenAsync() As Task
        If _v Is Nothing OrElse _v.Nieuw OrElse _v.Gefactureerd Then Return
        'Eerst alle wijzigingen bewaren: de factuur volgt de bewaarde stand,
        'niet die op scherm.
        If _gewijzigd AndAlso Not Await BewaarAsync() Then Return
        Dim totalen = _v.Totalen(_dossier)
        Dim inhoud As New StackPanel() With {.Spacing = 6}
        Dim uitleg = Kaart.CreateTextBlock(VertaalFuncties.Vt("Er komt een nieuwe factuur voor de klant van het project, " &
            "met de btw-code, referenties en het werfadres van het project. " &
            "Daarna is de vordering gefactureerd en kan ze niet meer gewijzigd worden."), "Muted")
        uitleg.TextWrapping = TextWrapping.Wrap
        inhoud.Children.Add(uitleg)
        inhoud.Children.Add(Kaart.Regel($"{_projectId} / {_dossier.ProjectNaam}", "", Nothing))
        inhoud.Children.Add(Kaart.Regel($"Uitgevoerde werken volgens vorderingsstaat nr. {_v.Nr}", "", Nothing))
        ' Only kinds with a non-zero amount excluding VAT become invoice lines in the preview.
        For Each t In totalen.Where(Function(x) x.Excl <> 0)
            inhoud.Children.Add(Kaart.Regel(
                If(t.Soort = WerkSoort.Basis, "Totaal BASIS",
                   If(t.Soort = WerkSoort.Meerwerk, "Totaal MEER", "Totaal EXTRA")),
                Fmt.Prijs(t.Excl), Nothing))
        Next
        inhoud.Children.Add(New Border() With {.Height = 1, .Background = Thema.Borstel("#E3E7EB"),
                                               .Margin = New Thickness(0, 4)})
        inhoud.Children.Add(Kaart.Regel("Excl. btw",
                                        Fmt.Prijs(totalen.Sum(Function(x) x.Excl)), Nothing))
        If Await Dialoog.ToonAsync(Me, VertaalFuncties.VtF($"Vordering {_v.Nr} factureren?"), inhoud,
                                   560, "Annuleren", "Factuur maken") <> 1 Then Return
        _factureren.IsEnabled = False
        Try
            Dim resultaat = Await _diensten.Facturen.VorderingFacturerenAsync(_projectId, _v.Nr)
            If resultaat.Fout <> "" Then
                Melding(VertaalFuncties.Vt("Factureren lukte niet: ") & VertaalFuncties.Vt(resultaat.Fout))
                Return
            End If
            ' Reloads and rebuilds, so the view now shows the invoiced claim as read-only and
            ' hides the invoice button.
            _v = Await _diensten.Vorderingen.VorderingAsync(_projectId, _nr)
            Bouw()
            Dim wens = Await Dialoog.VraagAsync(Me, VertaalFuncties.VtF($"Factuur {resultaat.Nummer} gemaakt"),
                VertaalFuncties.VtF($"Vordering {_v.Nr} is gefactureerd. De factuur staat klaar om na te kijken, af te drukken of te versturen."),
                "Hier blijven", "Factuur openen")
            Melding(VertaalFuncties.VtF($"Gefactureerd: factuur {resultaat.Nummer}."))
            ' Opens the invoice with this view as the way back.
            If wens = 1 Then _
                _diensten.GaMetTerug(Function() VerkoopdocumentView.Factuur(_diensten, resultaat.Nummer, FactuurSoort.Factuur), Me)
        Catch ex As Exception
            Melding(VertaalFuncties.Vt("Factureren lukte niet: ") & ex.Message)
        Finally
            _factureren.IsEnabled = True
        End Try
    End Function

    ''' <summary>
    '''   Bewaart eerst de wijzigingen, maakt het gekozen vorderingsdocument
    '''   als PDF en opent die.
    ''' </summary>
    Private Async Function AfdrukkenAsync(soort As DocumentSoort, opties As AfdrukOpties, wat As String) As Task
        If _gewijzigd AndAlso MagWijzigen AndAlso Not Await BewaarAsync() Then Return
        _afdrukken.IsEnabled = False
        _afdrukken.Content = "PDF maken…"
        Try
            Dim afdruk = Await _diensten.Afdrukken.PdfAsync(soort, $"{_projectId}/{_v.Nr}", opties)
            If afdruk.Fout <> "" Then
                Melding(VertaalFuncties.VtF($"{VertaalFuncties.Vt(wat)} afdrukken lukte niet: {VertaalFuncties.Vt(afdruk.Fout)}"))
                Return
            End If
            Melding(VertaalFuncties.VtF($"{VertaalFuncties.Vt(wat)}: PDF gemaakt ({afdruk.AantalPaginas} pagina's)."))
            ' The PDF path is opened through the shell, so the system's default viewer shows it.
            Process.Start(New ProcessStartInfo(afdruk.PdfPad) With {.UseShellExecute = True})
        Catch ex As Exception
            Melding(VertaalFuncties.VtF($"{VertaalFuncties.Vt(wat)} afdrukken lukte niet: {ex.Message}"))
        Finally
            _afdrukken.Content = "Afdrukken  ▾"
            _afdrukken.IsEnabled = True
        End Try
    End Function

    ''' <summary>
    ''' Dialog result 0 or lower cancels. 2 saves and leaves only if the save works. 1 leaves
    ''' without saving.
    ''' </summary>
    Private Async Function TerugAsync() As Task
        If _gewijzigd AndAlso MagWijzigen Then
            Select Case Await Dialoog.VraagAsync(Me, "Wijzigingen bewaren?",
                    "Deze vordering heeft wijzigingen die nog niet bewaard zijn.",
                    "Annuleren", "Niet bewaren", "Bewaren")
                Case Is <= 0
                    Return
                Case 2
                    If Not Await BewaarAsync() Then Return
            End Select
        End If
        ' Falls back to the project fiche when no return view was handed over.
        _diensten.Ga(If(_terugNaar, New ProjectFicheView(_diensten, _projectId, Nothing)))
    End Function

    ''' <summary>
    ''' An empty text hides the banner.
    ''' </summary>
    Private Sub Melding(t As String)
        _melding.Text = t
        _meldingKader.IsVisible = t <> ""
    End Sub

    ''' <summary>
    '''   Toont het gedeelte ‘Prijsherziening’ van de invoer. Voor een project
    '''   zonder herziening verwijst het ernaar; anders schrijft het de formule
    '''   en de indexen uit (getypte of die uit ‘Indexen per maand’); elke
    '''   wijziging rekent door.
    ''' </summary>
    Private Sub BouwHerzieningInvoer()
        _herzInvoer.Children.Clear()
        _indexVakken.Clear()
        _herzInvoer.Children.Add(Kaart.CreateTextBlock("Prijsherziening", "SectionTitle"))
        Dim formule = _dossier.Formule
        If formule.Code = 0 Then
            _herzInvoer.Children.Add(Wrap(Kaart.CreateTextBlock(
                "Dit project heeft geen prijsherziening (te kiezen in de tab Vorderingen van het project).", "Muted")))
            Return
        End If
        If Not formule.Rekenbaar OrElse _concept Is Nothing Then
            _herzInvoer.Children.Add(Wrap(Kaart.CreateTextBlock(VertaalFuncties.VtF(
                $"Dit project gebruikt een onbekende formule ({formule.Naam.ToLowerInvariant()}): die herziening maak je in TALTENIX."), "Muted")))
            Return
        End If
        Dim h = _concept
        _herzInvoer.Children.Add(Wrap(Kaart.CreateTextBlock(
            VertaalFuncties.VtF($"{VertaalFuncties.Vt(Herzieningsformule.NaamVan(h.Code))}:  {Herzieningsformule.FormuleTekst(h.Code, h.FaseA)}"), "Muted")))
        'De fasekeuze (enkel bij formule 4) maakt een nieuw concept.
        If h.Code = 4 Then
            Dim fase As New ComboBox() _
                With {.ItemsSource = {"Fase a", "Fase b"}, .SelectedIndex = If(h.FaseA, 0, 1),
                      .IsEnabled = MagWijzigen, .MinWidth = 120}
            AddHandler fase.SelectionChanged,
                Async Sub(o, e)
                    ' Parsed as (SelectedIndex = 0) = FaseA. The handler returns when the
                    ' selection already matches the concept's phase. A real change makes a new
                    ' concept with the chosen phase and recomputes.
                    If fase.SelectedIndex = 0 = _concept.FaseA Then Return
                    Await ZetHerzieningAsync(True, fase.SelectedIndex = 0)
                    Gewijzigd()
                    Herreken()
                End Sub
            _herzInvoer.Children.Add(fase)
        End If
        Dim datum = _v.IndexMaand
        ' Adds one row: label, input box and base value. The box stays empty for 0, so a missing
        ' index looks blank, and shows up to five decimals.
        Dim indexVak As Action(Of String, String, Double, String,
                                 HerzieningsTerm, Boolean) =
            Sub(label, uitleg, waarde, basis, term, extra)
                Dim r As New Grid() With {.ColumnDefinitions = New ColumnDefinitions("*,Auto,Auto"),
                                          .Margin = New Thickness(0, 0, 0, 2)}
                Dim naam As New TextBlock() With {.Text = label, .VerticalAlignment = VerticalAlignment.Center}
                If uitleg <> "" Then ToolTip.SetTip(naam, uitleg)
                r.Children.Add(naam)
                Dim vak As New TextBox() With {.Width = 86, .HorizontalContentAlignment = HorizontalAlignment.Right,
                                               .IsEnabled = MagWijzigen,
                                               .Text = If(waarde = 0, "", waarde.ToString("0.#####", Be))}
                ' Recomputes on leaving the box or on Enter, not on every keystroke.
                AddHandler vak.LostFocus, Sub() IndexGewijzigd()
                AddHandler vak.KeyDown, Sub(s, e) If e.Key = Key.Enter Then IndexGewijzigd()
                Grid.SetColumn(vak, 1)
                r.Children.Add(vak)
                Dim b = Kaart.CreateTextBlock($"  / {basis}", "Muted")
                b.VerticalAlignment = VerticalAlignment.Center
                Grid.SetColumn(b, 2)
                r.Children.Add(b)
                _indexVakken.Add((term, extra, vak))
                _herzInvoer.Children.Add(r)
            End Sub
        ' Same term selection as in ZetHerzieningAsync, so there is a box for each index that was
        ' fetched.
        For Each t In h.Termen.Where(Function(x) x.Coef <> 0 OrElse h.IsPk)
            Dim iDatum = datum.AddMonths(t.MaandVerschuiving)
            Dim uitleg = If(t.Reeks = "", "Met de hand in te vullen (TALTENIX haalt deze index niet op).",
                VertaalFuncties.VtF($"Uit ‘Indexen per maand’ ({VertaalFuncties.Vt(If(t.Reeks = "LOON", IndexReeks.Van(formule.LoonReeks).Naam, IndexReeks.Van(t.Reeks).Naam))}), of typ hem hier."))
            indexVak($"{t.Label}  {iDatum:MM/yy}", uitleg, t.Huidig, $"{t.BasisLabel} {t.Basis.ToString("0.###", Be)}",
                     t, False)
            ' Terms with an extra base get a second box for the old I-index, for the unshifted
            ' index month.
            If t.HeeftExtra AndAlso t.ExtraBasis <> 0 Then _
                indexVak(VertaalFuncties.VtF($"i oud  {datum:MM/yy}"), "De oude I-index (offertes van vóór 2023).",
                         t.ExtraHuidig, $"I {t.ExtraBasis.ToString("0.###", Be)}", t, True)
        Next
        ' A Pk formula also shows J0 from the concept, the reference for J0k in the outcome.
        If h.IsPk Then _
            _herzInvoer.Children.Add(Kaart.Regel("J0 (werkdagen van het project)", h.J0.ToString("0", Be), Nothing))
        Dim invullen As New Button() With {.Content = "Indexen van de maand nemen", .IsEnabled = MagWijzigen}
        invullen.Classes.Add("Secondary")
        ' Fetches the month's indices again into a new concept, reports them and recomputes.
        AddHandler invullen.Click,
            Async Sub(o, e)
                Await ZetHerzieningAsync(True)
                Gewijzigd()
                Herreken()
            End Sub
        _herzInvoer.Children.Add(invullen)
    End Sub

End Class
