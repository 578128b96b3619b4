' A screen for building and printing labels. It keeps a list of articles, each with a label count,
' and lets the user pick a label design and, for sheet formats, the place of the first label on
' the sheet. The constructor lays out the controls and posts StartAsync. StartAsync loads the
' designs and selects the remembered one, which fires OntwerpGekozenAsync. That handler loads the
' articles the first time, or fetches only new prices when the design uses another price type, and
' then calls Gewijzigd. Gewijzigd updates the count and, after a debounce, asks for a preview
' image. The list, `_start`, `_geladenPrijs`, `_wacht` and `_png` are shared by all these steps.
Imports System.IO
Imports System.Threading
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Controls.Primitives
Imports Avalonia.Input
Imports Avalonia.Interactivity
Imports Avalonia.Layout
Imports Avalonia.Media
Imports Avalonia.Media.Imaging
Imports Avalonia.Threading
Imports PrivoNix.Afdrukken
Imports PrivoNix.Etiketten

Public Class EtikettenView
    Inherits UserControl

    ' Etiketten aanmaken en afdrukken. Het scherm houdt een lijst artikels
    ' bij, met per artikel een aantal. Je kiest een ontwerp en, bij vellen,
    ' de plaats van het eerste etiket op het vel.

    Private ReadOnly _diensten As Diensten
    ''' <summary>
    ''' Taken once from NeemTerug at construction; when it is Nothing the back button is hidden.
    ''' </summary>
    Private ReadOnly _terugNaar As Control
    ' Ophaalfunctie voor de artikels, met de prijssoort van het ontwerp.
    Private ReadOnly _laad As Func(Of Integer, Task(Of List(Of EtiketArtikel)))
    ' Bestelbonnen waaruit de artikels komen. Alleen dan is de keuze van
    ' de werkwijze zichtbaar.
    Private ReadOnly _bestelbonnen As List(Of String)

    ''' <summary>
    ''' One list feeds the grid, the totals, the preview and the PDF. A plain List raises no change
    ''' events, so every change is followed by Lijst to rebind the grid.
    ''' </summary>
    Private ReadOnly _artikels As New List(Of EtiketArtikel)()
    Private _ontwerpen As New List(Of EtiketOntwerp)()
    ' Positie (1-gebaseerd) van het eerste etiket op het vel.
    Private _start As Integer = 1
    ' Annuleert een lopende voorbeeld-aanvraag wanneer er opnieuw iets
    ' verandert.
    Private _wacht As CancellationTokenSource
    ''' <summary>
    ''' Path of the preview PNG now on screen. It is deleted when a newer preview replaces it or
    ''' when the view leaves the visual tree.
    ''' </summary>
    Private _png As String = ""
    ' Met welke prijssoort `_artikels` is gevuld; -1 zolang er niets is geladen.
    Private _geladenPrijs As Integer = -1

    Private ReadOnly _grid As New DataGrid With {
        .AutoGenerateColumns = False,
        .SelectionMode = DataGridSelectionMode.Extended,
        .IsReadOnly = False,
        .MinHeight = 240}
    Private ReadOnly _zoek As New TextBox With {
        .Watermark = "Artikel toevoegen: code, EAN of omschrijving + Enter",
        .MinWidth = 300}
    Private ReadOnly _telling As TextBlock = Kaart.CreateTextBlock("", "Muted")
    Private ReadOnly _ontwerp As New ComboBox With {.MinWidth = 320}
    ' Werkwijze: één etiket per lijn of één etiket per besteld stuk.
    Private ReadOnly _perStuk As New ComboBox With {
        .ItemsSource = New String() {"Eén etiket per lijn", "Eén etiket per besteld stuk"},
        .SelectedIndex = 0,
        .MinWidth = 220}
    ''' <summary>
    ''' Holds the drawn sheet built by BouwVel; `_velVak` wraps it with its labels and is hidden for
    ''' printer formats.
    ''' </summary>
    Private ReadOnly _vel As New WrapPanel
    Private ReadOnly _velVak As New StackPanel With {.Spacing = 6}
    Private ReadOnly _info As TextBlock = Kaart.CreateTextBlock("", "Muted")
    Private ReadOnly _beeld As New Image With {
        .Stretch = Stretch.Uniform,
        .MaxHeight = 520,
        .HorizontalAlignment = HorizontalAlignment.Left}
    Private ReadOnly _melding As TextBlock = Kaart.CreateTextBlock("", "Muted")

    Public Sub New(diensten As Diensten, laad As Func(Of Integer, Task(Of List(Of EtiketArtikel))),
                   Optional bron As String = "", Optional bestelbonnen As List(Of String) = Nothing)
        _diensten = diensten
        _terugNaar = diensten.NeemTerug()
        _laad = laad
        _bestelbonnen = bestelbonnen

        Dim terug As New Button With {
            .Content = "← Terug",
            .VerticalAlignment = VerticalAlignment.Top,
            .Margin = New Thickness(0, 0, 12, 0),
            .IsVisible = (_terugNaar IsNot Nothing)}
        terug.Classes.Add("Secondary")
        AddHandler terug.Click, Sub(s, e) _diensten.Ga(_terugNaar)

        Dim titel As New StackPanel With {.Spacing = 4}
        titel.Children.Add(Kaart.CreateTextBlock("Etiketten afdrukken", "PageTitle"))
        Dim ondertitel = Kaart.CreateTextBlock(If(bron <> "", bron & " · ", "") &
            Vt("Typ per artikel hoeveel etiketten (0 = geen), kies een ontwerp en waar het eerste etiket op het vel komt."), "PageSubtitle")
        ondertitel.TextWrapping = TextWrapping.Wrap
        titel.Children.Add(ondertitel)

        Dim kop As New DockPanel With {.Margin = New Thickness(0, 0, 0, 12)}
        DockPanel.SetDock(terug, Dock.Left)
        kop.Children.Add(terug)
        kop.Children.Add(titel)

        ' Alleen de aantal-kolom is bewerkbaar.
        _grid.Columns.Add(Kolom.Tekst("Artikel", "Code", 130, 0, Nothing))
        _grid.Columns.Add(Kolom.Lang("Omschrijving", "Omschrijving", 200, Nothing, 3, True))
        _grid.Columns.Add(Kolom.Tekst("Plaats", "Plaats", 150, 0, Nothing))
        Dim aantalKolom = Kolom.Bewerkbaar("Aantal ✎", "AantalTekst", 90, True, 0)
        _grid.Columns.Add(aantalKolom)
        For Each kol As DataGridColumn In _grid.Columns
            ' Compared by reference, so exactly the one count column stays editable and every
            ' other column is made read-only.
            kol.IsReadOnly = Not ReferenceEquals(kol, aantalKolom)
        Next
        ' Every finished cell edit goes through Gewijzigd, so a typed count updates the totals and
        ' schedules a new preview.
        AddHandler _grid.CellEditEnded, Sub(s, e) Gewijzigd()
        ' Eén klik in de aantal-kolom begint meteen met bewerken.
        AddHandler _grid.CellPointerPressed,
            Sub(s, e)
                ' Clicks with a modifier key are left to the grid for extended selection, and only
                ' a plain click starts editing.
                If ReferenceEquals(e.Column, aantalKolom) AndAlso
                   e.PointerPressedEventArgs.KeyModifiers = KeyModifiers.None Then
                    ' Posted at Input priority so the grid has handled the press and moved its
                    ' current column first. The column is checked again before BeginEdit because
                    ' the press may not have landed there.
                    Dispatcher.UIThread.Post(
                        Sub()
                            If ReferenceEquals(_grid.CurrentColumn, aantalKolom) Then _grid.BeginEdit()
                        End Sub, DispatcherPriority.Input)
                End If
            End Sub

        ' Enter in het zoekveld voegt het artikel toe.
        AddHandler _zoek.KeyDown,
            Async Sub(s, e)
                If e.Key = Key.Enter Then Await ToevoegenAsync()
            End Sub

        Dim knopToevoegen As New Button With {.Content = "Toevoegen"}
        knopToevoegen.Classes.Add("Secondary")
        AddHandler knopToevoegen.Click, Async Sub(s, e) Await ToevoegenAsync()

        Dim knopAlles1 As New Button With {.Content = "Alle op 1"}
        knopAlles1.Classes.Add("Secondary")
        AddHandler knopAlles1.Click, Sub(s, e) ZetAlle(1)

        Dim knopAlles0 As New Button With {.Content = "Alle op 0"}
        knopAlles0.Classes.Add("Ghost")
        AddHandler knopAlles0.Click, Sub(s, e) ZetAlle(0)

        Dim knopVerwijdKies As New Button With {.Content = "Gekozen weg"}
        knopVerwijdKies.Classes.Add("Ghost")
        ToolTip.SetTip(knopVerwijdKies, "De gekozen lijnen uit deze lijst halen.")
        AddHandler knopVerwijdKies.Click,
            Sub(s, e)
                ' The selection is copied with ToList before anything is removed. Lijst then
                ' rebinds the grid and recounts, but it does not schedule a new preview.
                For Each id In _grid.SelectedItems.OfType(Of EtiketArtikel)().ToList
                    _artikels.Remove(id)
                Next
                Lijst()
            End Sub

        Dim lijnKnoppen As New WrapPanel With {.Margin = New Thickness(0, 0, 0, 8)}
        For Each element As Control In New Control() {_zoek, knopToevoegen, knopAlles1, knopAlles0, knopVerwijdKies}
            element.Margin = New Thickness(0, 0, 8, 4)
            lijnKnoppen.Children.Add(element)
        Next

        ' De werkwijze is alleen zinvol als de artikels uit bestelbonnen komen.
        If _bestelbonnen IsNot Nothing AndAlso _bestelbonnen.Count > 0 Then
            _perStuk.Margin = New Thickness(0, 0, 8, 4)
            lijnKnoppen.Children.Add(_perStuk)
            ' The handler is attached only when order forms are given. Switching the method
            ' reloads the whole list with opnieuw set to True, so a preview follows.
            AddHandler _perStuk.SelectionChanged, Async Sub(s, e) Await LaadAsync(True)
        End If

        Dim linker As New DockPanel With {.Margin = New Thickness(0, 0, 16, 0)}
        DockPanel.SetDock(lijnKnoppen, Dock.Top)
        DockPanel.SetDock(_telling, Dock.Bottom)
        _telling.Margin = New Thickness(0, 6, 0, 0)
        linker.Children.Add(lijnKnoppen)
        linker.Children.Add(_telling)
        linker.Children.Add(_grid)

        AddHandler _ontwerp.SelectionChanged, Async Sub(s, e) Await OntwerpGekozenAsync()

        Dim knopLayouts As New Button With {.Content = "Ontwerpen…"}
        knopLayouts.Classes.Add("Ghost")
        ToolTip.SetTip(knopLayouts, "Etiketten ontwerpen in Beheer › Lay-outs.")
        ' Shown only for an administrator or for a user whose Mag check passes for 21 with
        ' Wijzigen.
        knopLayouts.IsVisible = (_diensten.Gebruiker IsNot Nothing) AndAlso
                (_diensten.Gebruiker.IsAdministrator OrElse
                 _diensten.Mag(21, Aanmelding.Toegang.Wijzigen))
        AddHandler knopLayouts.Click,
            Sub(s, e)
                _diensten.GaMetTerug(Function() New LayoutsView(_diensten, "etiketten"), Me)
            End Sub

        Dim ontwerpRij As New StackPanel With {
            .Orientation = Orientation.Horizontal,
            .Spacing = 8}
        ontwerpRij.Children.Add(_ontwerp)
        ontwerpRij.Children.Add(knopLayouts)

        Dim uitleg = Kaart.CreateTextBlock("Klik op de plaats van het eerste etiket (grijs = al gebruikt).", "Muted")
        uitleg.TextWrapping = TextWrapping.Wrap
        _velVak.Children.Add(Kaart.CreateTextBlock("Eerste etiket op", "FieldLabel"))
        _velVak.Children.Add(uitleg)
        _velVak.Children.Add(_vel)

        Dim knopPdf As New Button With {.Content = "PDF maken en openen"}
        knopPdf.Classes.Add("Primary")
        AddHandler knopPdf.Click, Async Sub(s, e) Await PdfAsync()

        _melding.TextWrapping = TextWrapping.Wrap
        _info.TextWrapping = TextWrapping.Wrap

        Dim beeldRand As New Border With {
            .Child = _beeld,
            .BoxShadow = BoxShadows.Parse("0 2 10 0 #33000000"),
            .Background = Brushes.White,
            .HorizontalAlignment = HorizontalAlignment.Left,
            .Margin = New Thickness(0, 4, 0, 0)}

        Dim rechter As New StackPanel With {.Spacing = 10, .Width = 440}
        rechter.Children.Add(Kaart.CreateTextBlock(Vt("Ontwerp", "etiket"), "FieldLabel"))
        rechter.Children.Add(ontwerpRij)
        rechter.Children.Add(_velVak)
        rechter.Children.Add(_info)
        rechter.Children.Add(knopPdf)
        rechter.Children.Add(_melding)
        rechter.Children.Add(beeldRand)

        ' The header spans both columns. The article list takes the star column, and the design
        ' panel sits in a scroller in the auto-width column.
        Dim rooster As New Grid With {
            .ColumnDefinitions = New ColumnDefinitions("*,Auto"),
            .RowDefinitions = New RowDefinitions("Auto,*")}
        Grid.SetColumnSpan(kop, 2)
        rooster.Children.Add(kop)
        Grid.SetRow(linker, 1)
        rooster.Children.Add(linker)
        Dim ontwerpScroller As New ScrollViewer With {.Content = rechter}
        Grid.SetRow(ontwerpScroller, 1)
        Grid.SetColumn(ontwerpScroller, 1)
        rooster.Children.Add(ontwerpScroller)

        Content = rooster

        ' Het laatste voorbeeld opruimen wanneer het scherm verdwijnt.
        AddHandler DetachedFromVisualTree, Sub(s, e) VerwijderStil(_png)

        ' Posted rather than awaited, because a constructor cannot await. Loading starts once the
        ' view is built, and the selection StartAsync makes sets off the rest of the chain.
        Dispatcher.UIThread.Post(Async Sub() Await StartAsync())
    End Sub

    ' Het geselecteerde ontwerp; Nothing zolang er niets is gekozen.
    Private ReadOnly Property Ontwerp() As EtiketOntwerp
        Get
            ' An index of -1 or one past the end of the design list gives Nothing, never an
            ' exception.
            Dim gekozen = _ontwerp.SelectedIndex
            Return If(gekozen >= 0 AndAlso gekozen < _ontwerpen.Count, _ontwerpen(gekozen), Nothing)
        End Get
    End Property

    ''' <summary>
    ''' Sets every article to the same count, rebinds, and schedules a preview.
    ''' </summary>
    Private Sub ZetAlle(n As Integer)
        For Each a In _artikels
            a.Aantal = n
        Next
        Lijst()
        Gewijzigd()
    End Sub

    Private Sub Lijst()
        ' The grid is cleared first because assigning the same list instance again may not make it
        ' rebind.
        _grid.ItemsSource = Nothing
        _grid.ItemsSource = _artikels
        Telling()
    End Sub

    Private Sub Telling()
        ' Negative counts add nothing: counts 2, -1 and 3 give 5 labels.
        Dim aantal = _artikels.Sum(Function(a) Math.Max(0, a.Aantal))
        _telling.Text = VtF($"{_artikels.Count} artikel(s), {aantal} etiket(ten)")
        Dim huidig = Me.Ontwerp
        If huidig Is Nothing Then
            _info.Text = ""
        ElseIf huidig.Formaat.Printer Then
            _info.Text = VtF($"{aantal} etiket(ten) op de etikettenprinter ({huidig.Formaat.Breedte:0.#} × {huidig.Formaat.Hoogte:0.#} mm).")
        Else
            ' The sheet count is the highest Pagina plus one, so places reaching Pagina 1 report 2
            ' sheets; an empty result gives 0.
            Dim vel = Etiketvel.Plekken(huidig.Formaat, _start, aantal)
            Dim pagina = If(vel.Count = 0, 0, vel.Max(Function(p) p.Pagina) + 1)
            _info.Text = VtF($"{aantal} etiket(ten) op {pagina} vel(len) van {huidig.Formaat.PerVel}, te beginnen op plaats {_start}.")
        End If
    End Sub

    ' Teken het vel als vakjes: de plaatsen vóór het eerste etiket zijn
    ' grijs, het eerste etiket heeft de accentkleur en de rest is licht.
    ' Een klik op een vakje zet het eerste etiket daar.
    Private Sub BouwVel()
        Dim huidig = Me.Ontwerp
        _vel.Children.Clear()
        _velVak.IsVisible = (huidig IsNot Nothing) AndAlso
                            Not huidig.Formaat.Printer
        ' Printer formats and the no-design case end here with the sheet panel hidden and emptied.
        If huidig Is Nothing OrElse huidig.Formaat.Printer Then Return

        Dim formaat = huidig.Formaat
        ' Fits the page in a 220 by 300 box and keeps its shape: a 210 by 297 page gives
        ' min(1.048, 1.010) = 1.010, so about 212 by 300.
        Dim schaal = Math.Min(220.0 / formaat.PaginaBreedte,
                              300.0 / formaat.PaginaHoogte)
        Dim pagina As New Canvas With {
            .Width = formaat.PaginaBreedte * schaal,
            .Height = formaat.PaginaHoogte * schaal,
            .Background = Brushes.White}

        ' Draws every place of one full sheet starting at place 1, whatever `_start` is, so each
        ' place can be clicked.
        For Each p In Etiketvel.Plekken(formaat, 1, formaat.PerVel)
            ' The 1-based place number runs row by row: with 3 columns, row 2 and column 1 give
            ' 2*3+1+1 = 8. It is compared with `_start` to pick the colour.
            Dim nummer = p.Rij * formaat.Kolommen + p.Kolom + 1
            Dim vakje As New Border With {
                .Width = Math.Max(4, formaat.Breedte * schaal - 2),
                .Height = Math.Max(4, formaat.Hoogte * schaal - 2),
                .CornerRadius = New CornerRadius(2),
                .Background = If(nummer < _start, Thema.Borstel("#D1D5DB"),
                                 If(nummer = _start, Thema.Borstel("#0A72C2"), Thema.Borstel("#EAF2FB"))),
                .BorderBrush = Thema.Borstel("#9CA3AF"),
                .BorderThickness = New Thickness(1),
                .Cursor = New Cursor(StandardCursorType.Hand)}
            ToolTip.SetTip(vakje, VtF($"Plaats {nummer} (rij {p.Rij + 1}, kolom {p.Kolom + 1})"))
            ' Each box captures its own number. A click moves the first label there, redraws the
            ' sheet to recolour it, and schedules a preview.
            AddHandler vakje.PointerPressed, Sub(s, e)
                                                 _start = nummer
                                                 BouwVel()
                                                 Gewijzigd()
                                             End Sub
            Canvas.SetLeft(vakje, p.X * schaal)
            Canvas.SetTop(vakje, p.Y * schaal)
            pagina.Children.Add(vakje)
        Next
        _vel.Children.Add(New Border With {
            .Child = pagina,
            .BorderBrush = Thema.Borstel("#9CA3AF"),
            .BorderThickness = New Thickness(1)})
    End Sub

    ' Iets is veranderd: de telling bijwerken en, na 400 ms zonder nieuwe
    ' wijziging, een nieuw voorbeeld opvragen. Een lopende wachttijd
    ' wordt geannuleerd.
    Private Sub Gewijzigd()
        Telling()
        ' Every call cancels the previous wait and starts its own source. Only the last change
        ' within 400 ms reaches VoorbeeldAsync, and a cancelled Delay throws and ends quietly.
        _wacht?.Cancel()
        Dim bron As New CancellationTokenSource
        _wacht = bron
        Dispatcher.UIThread.Post(Async Sub()
                                     Try
                                         Await Task.Delay(400, bron.Token)
                                     Catch
                                         Return
                                     End Try
                                     ' The same token goes to VoorbeeldAsync, so an answer that
                                     ' comes back after a newer change is dropped.
                                     Await VoorbeeldAsync(bron.Token)
                                 End Sub)
    End Sub

    Private Shared Sub VerwijderStil(pad As String)
        If Not String.IsNullOrEmpty(pad) Then
            Try
                ' Errors are swallowed: the file may already be gone or still be in use.
                System.IO.File.Delete(pad)
            Catch
            End Try
        End If
    End Sub

    Private Async Function StartAsync() As Task
        ' De ontwerpen laden en het laatst gekozen ontwerp opnieuw selecteren.
        Try
            _ontwerpen = Await _diensten.Etiketten.OntwerpenAsync()
        Catch ex As Exception
            ' On failure the design list stays empty, so nothing further is loaded.
            _melding.Text = Vt("De ontwerpen laden lukte niet: ") & ex.Message
            Return
        End Try

        _ontwerp.ItemsSource = _ontwerpen.Select(Function(o) o.Naam & " · " & o.Formaat.Naam).ToList

        Dim gekozen As String = Nothing
        ' The name saved by OntwerpGekozenAsync is looked up. If the settings panel or the name is
        ' missing, FindIndex gives -1 and the first design is chosen.
        Instellingen.Huidig.OpenPaneel?.TryGetValue("etiket:ontwerp", gekozen)
        Dim index = _ontwerpen.FindIndex(Function(o) o.Naam = gekozen)
        ' Setting SelectedIndex raises SelectionChanged, which runs OntwerpGekozenAsync.
        _ontwerp.SelectedIndex = If(index < 0, 0, index)
    End Function

    ' Nieuw ontwerp: de keuze onthouden, het eerste etiket binnen het vel
    ' houden, het vel herbouwen en zo nodig de artikels of de prijzen
    ' opnieuw laden.
    Private Async Function OntwerpGekozenAsync() As Task
        Dim huidig = Me.Ontwerp
        If huidig Is Nothing Then Return

        ' The choice is saved only while Program.Schermafdruk is empty.
        If Program.Schermafdruk = "" Then Instellingen.BewaarOpenPaneel("etiket:ontwerp", huidig.Naam)
        ' Keeps the first label on the sheet: a start of 30 becomes 24 when the new design has 24
        ' places per sheet.
        _start = Math.Min(_start, huidig.Formaat.PerVel)
        BouwVel()
        ' The first design loads the articles. A later design with another price type refreshes
        ' only the prices, which keeps counts and added articles. The same price type reloads
        ' nothing.
        If _geladenPrijs = -1 Then
            Await LaadAsync()
        ElseIf _geladenPrijs <> huidig.Prijs Then
            Await PrijzenAsync(huidig.Prijs)
        End If
        Gewijzigd()
    End Function

    ' De artikels uit de bron, met de prijssoort van het ontwerp. Bij de
    ' werkwijze per besteld stuk komen de artikels uit de bestelbonnen.
    Private Async Function LaadAsync(Optional opnieuw As Boolean = False) As Task
        Dim huidig = Me.Ontwerp
        ' Price type 1 is used when no design is selected.
        Dim prijs = If(huidig?.Prijs, 1)
        _telling.Text = "Artikels laden…"
        Try
            Dim nieuw = Await _laad(prijs)
            ' In per-piece mode the result of `_laad` is discarded, and the articles are gathered
            ' from each order form in turn.
            If _bestelbonnen IsNot Nothing AndAlso _bestelbonnen.Count > 0 AndAlso _perStuk.SelectedIndex = 1 Then
                ' De artikels uit de bestelbonnen, bon per bon.
                nieuw = New List(Of EtiketArtikel)()
                For Each bon In _bestelbonnen
                    nieuw.AddRange(Await _diensten.Etiketten.VanBestelbonAsync(bon, True, prijs))
                Next
            End If
            ' The list is replaced only after every load has succeeded. A failure keeps the old
            ' list and the old `_geladenPrijs`.
            _artikels.Clear()
            _artikels.AddRange(nieuw)
            _geladenPrijs = prijs
        Catch ex As Exception
            _telling.Text = Vt("Laden lukte niet: ") & ex.Message
            Return
        End Try
        Lijst()
        ' Only the method switch passes opnieuw; OntwerpGekozenAsync calls Gewijzigd itself after
        ' loading.
        If opnieuw Then Gewijzigd()
    End Function

    ' Alleen de prijzen opnieuw ophalen voor de artikels in de lijst; de
    ' rest van de artikels blijft staan.
    Private Async Function PrijzenAsync(prijs As Integer) As Task
        Try
            ' One request for all articles in the list, each asked with count 1.
            Dim vers = Await _diensten.Etiketten.ArtikelsAsync(
                _artikels.Select(Function(a) New EtiketVraag With {.ArtId = a.ArtId, .Aantal = 1}).ToList,
                prijs)
            ' GroupBy and First keep one answer per ArtId, because an article can appear twice and
            ' ToDictionary would fail on a duplicate key.
            Dim perArtikel = vers.GroupBy(Function(a) a.ArtId).ToDictionary(Function(gr) gr.Key, Function(gr) gr.First)
            For Each a In _artikels
                Dim nieuw As EtiketArtikel = Nothing
                If perArtikel.TryGetValue(a.ArtId, nieuw) Then
                    ' Only the three price values are overwritten. Counts and other values stay,
                    ' and articles missing from the answer keep their old prices.
                    For Each sleutel As String In {"prijs_excl", "prijs_incl", "prijs_eenheid"}
                        a.Waarden(sleutel) = nieuw.Waarde(sleutel)
                    Next
                End If
            Next
            ' Set only on success, so a later design switch with this price type tries again.
            _geladenPrijs = prijs
        Catch ex As Exception
            _melding.Text = Vt("De prijzen ophalen lukte niet: ") & ex.Message
        End Try
    End Function

    ' Een artikel toevoegen: code, EAN of omschrijving. Een treffer op
    ' code of EAN is meteen genoeg; anders kies je uit een lijstje.
    Private Async Function ToevoegenAsync() As Task
        Dim query = If(_zoek.Text, "").Trim
        If query = "" Then Return
        Try
            ' Up to 20 hits are fetched, priced with the current design's price type or type 1.
            Dim treffers = Await _diensten.Etiketten.ZoekAsync(query, If(Ontwerp?.Prijs, 1), 20)
            If treffers.Count = 0 Then
                _melding.Text = VtF($"Geen artikel gevonden met '{query}'.")
                Return
            End If
            Dim artikel As EtiketArtikel = treffers(0)
            ' An exact first hit is added at once: for the query "1234", a first hit with code
            ' "1234" (any case) or EAN "1234" skips the chooser, even among several hits.
            If treffers.Count > 1 AndAlso
               Not treffers(0).Code.Equals(query, StringComparison.OrdinalIgnoreCase) AndAlso
               Not treffers(0).Waarde("ean").Equals(query) Then
                Dim keuze As New ListBox With {
                    .ItemsSource = treffers.Select(Function(a) $"{a.Code}  ·  {a.Omschrijving}").ToList,
                    .SelectedIndex = 0,
                    .MaxHeight = 360}
                ' Anything other than 1 from the dialog, or no row selected, adds nothing.
                If Await Dialoog.ToonAsync(Me, "Welk artikel?", keuze, 620,
                                           "Annuleren", "Toevoegen") <> 1 OrElse
                   keuze.SelectedIndex < 0 Then Return
                artikel = treffers(keuze.SelectedIndex)
            End If

            ' The article is added with count 1. The list is not checked for the same article
            ' already being there.
            artikel.Aantal = 1
            _artikels.Add(artikel)
            _zoek.Text = ""
            _melding.Text = ""
            Lijst()
            Gewijzigd()
        Catch ex As Exception
            _melding.Text = Vt("Zoeken lukte niet: ") & ex.Message
        End Try
    End Function

    ' Het voorbeeld van het ontwerp ophalen en tonen. Is er intussen
    ' opnieuw iets veranderd, dan wordt het antwoord weggegooid.
    Private Async Function VoorbeeldAsync(token As CancellationToken) As Task
        Dim huidig = Me.Ontwerp
        If huidig Is Nothing Then Return
        Dim voorbeeld As LayoutVoorbeeld
        Try
            ' A failed request becomes a preview carrying only Fout, so the checks below handle
            ' both cases.
            voorbeeld = Await _diensten.Etiketten.VoorbeeldAsync(huidig, _artikels, _start)
        Catch ex As Exception
            voorbeeld = New LayoutVoorbeeld With {.Fout = ex.Message}
        End Try
        ' A stale answer deletes its own PNG, and the image on screen stays as it was.
        If token.IsCancellationRequested Then
            VerwijderStil(voorbeeld.Png)
            Return
        End If
        If voorbeeld.Fout <> "" Then
            _melding.Text = voorbeeld.Fout
            Return
        End If
        Try
            ' The bytes are read into memory first, so the Bitmap holds no handle on the file and
            ' the file can be deleted later.
            Dim geheugen As New MemoryStream(Await File.ReadAllBytesAsync(voorbeeld.Png))
            Using geheugen
                _beeld.Source = New Bitmap(geheugen)
            End Using
            _beeld.MaxWidth = If(huidig.Formaat.Printer, 360, 430)
        Catch ex As Exception
            _melding.Text = Vt("Voorbeeld tonen lukte niet: ") & ex.Message
        End Try
        ' The previous file is deleted only after the new preview has been taken over.
        VerwijderStil(_png)
        _png = voorbeeld.Png
    End Function

    ' Een PDF maken met de artikels in de lijst en die openen.
    Private Async Function PdfAsync() As Task
        Dim huidig = Me.Ontwerp
        If huidig Is Nothing Then Return
        _melding.Text = "PDF maken…"
        ' Builds from the list as it stands now, with the same design and start place as the
        ' preview.
        Dim uitkomst = Await _diensten.Etiketten.PdfAsync(huidig, _artikels, _start, "")
        If uitkomst.Fout <> "" Then
            _melding.Text = uitkomst.Fout
        Else
            _melding.Text = Vt("Klaar: ") & Path.GetFileName(uitkomst.Pdf)
            ContactLinks.Open(uitkomst.Pdf)
        End If
    End Function
End Class
