Option Strict Off
Imports System.Text.Json
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Input
Imports Avalonia.Interactivity
Imports Avalonia.Layout
Imports Avalonia.VisualTree
Imports PrivoNix.Lijsten
Imports PrivoNix.Zoeken

#Disable Warning BC42105, BC42106

''' <summary>Balk met een Filter-knop boven een lijst/tabel: een <see cref="Flyout"/> onder de knop met per veld de waarden
''' om aan te vinken, eventueel een periode en een bedrag. Herbruikbaar in elke lijst (facturen, projecten,
''' bestelbonnen, …).<para/>
''' De toegepaste filters staan als labels naast de Filter-knop, elk met een ✕-je, en worden per lijst
''' bewaard in het profiel.</summary>
Public Class Lijstfilterbalk

  Private Const FilterMerk As String = "filter"  ' Tag op de filterwaarde-items in de contextmenu's

  Private Shared ReadOnly Periodes() As (Waarde As String, Naam As String) = {
    ("", "Altijd"),
    ("vandaag", "Vandaag"),
    ("week", "Deze week"),
    ("maand", "Deze maand"),
    ("vorigemaand", "Vorige maand"),
    ("jaar", "Dit jaar"),
    ("eigen", "Van … tot …")}

  Private Shared ReadOnly Actieve As New List(Of WeakReference(Of Lijstfilterbalk))
  Private Shared ReadOnly MetPassief As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
    "Facturen", "Leveringsbonnen", "Werkbonnen", "Verkoopoffertes", "Orderbevestigingen",
    "Werkvoorbereidingen", "Offertes", "Projecten", "Bestelbonnen", "Aankoopfacturen"}
  Private Shared ReadOnly Bedragen As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
    {"Facturen", "incl. btw"},
    {"Verkoopoffertes", "incl. btw"},
    {"Aankoopfacturen", "incl. btw"},
    {"Werkbonnen", "excl. btw"},
    {"Offertes", "excl. btw"},
    {"Leveringsbonnen", "excl. btw"},
    {"Orderbevestigingen", "excl. btw"},
    {"Werkvoorbereidingen", "excl. btw"},
    {"Bestelbonnen", "besteld, excl. btw"}}

  Private ReadOnly _sleutel As String
  Private ReadOnly _velden As List(Of FilterVeld)
  Private ReadOnly _keuzes As Func(Of Task(Of List(Of FilterKeuze)))
  Private ReadOnly _metPeriode As Boolean

  Private ReadOnly _paneel As StackPanel = New StackPanel() With {.Spacing = 10, .Width = 340}
  Private ReadOnly _venster As Flyout

  Public ReadOnly Property Knop As Button = New Button() With {
    .Content = "Filter",
    .VerticalAlignment = VerticalAlignment.Stretch}
  Public ReadOnly Property WisKnop As Button = New Button() With {
    .Content = "✕  Filters wissen",
    .VerticalAlignment = VerticalAlignment.Stretch,
    .Margin = New Thickness(0, 0, 8, 0),
    .IsVisible = False}
  Public ReadOnly Property Knoppen As StackPanel = New StackPanel() With {
    .Orientation = Orientation.Horizontal,
    .Margin = New Thickness(10, 0, 0, 0)}
  Public ReadOnly Property Labels As WrapPanel = New WrapPanel() With {
    .Orientation = Orientation.Horizontal,
    .Margin = New Thickness(0, 0, 0, 8),
    .IsVisible = False}

  Public Shared Property OpenPaneel As Control

  Public Event Gewijzigd As EventHandler

  Public Shared Sub OpenLaatste()
    ' de meest recent gebruikte lijstfilter op het huidige scherm openen (ctrl+F)
    Dim laatste As Lijstfilterbalk = Nothing
    For Each w In Actieve
      Dim f As Lijstfilterbalk = Nothing
      If w.TryGetTarget(f) AndAlso f.Knop.IsEffectivelyVisible Then laatste = f
    Next
    laatste?.Knop.Flyout?.ShowAt(laatste.Knop)
  End Sub

  Public Property Filter As Lijstfilter

  Public Sub New(sleutel As String, velden As IEnumerable(Of FilterVeld), keuzes As Func(Of Task(Of List(Of FilterKeuze))), metPeriode As Boolean)
    _sleutel = sleutel
    _velden = velden.ToList
    _keuzes = keuzes
    _metPeriode = metPeriode

    Filter = Lees(sleutel)

    Actieve.RemoveAll(Function(w)
                        Dim f As Lijstfilterbalk = Nothing
                        Return Not w.TryGetTarget(f)
                      End Function)
    Actieve.Add(New WeakReference(Of Lijstfilterbalk)(Me))

    Knop.Classes.Add("Secondary")
    WisKnop.Classes.Add("Secondary")

    ToolTip.SetTip(WisKnop, "Alle filters van deze lijst weghalen")
    AddHandler WisKnop.Click, Sub() Wis()
    Knoppen.Children.Add(WisKnop)
    Knoppen.Children.Add(Knop)

    Dim veldenLijst = String.Join(", ",
      _velden.Where(Function(v) v.InPaneel).
              Select(Function(v) Vt(v.Titel).ToLowerInvariant))
    Dim periodeHint = If(metPeriode, Vt(" of een periode"), "")
    ToolTip.SetTip(Knop, VtF($"Filteren op {veldenLijst}{periodeHint}. Of rechtsklik op een cel in de lijst."))

    ' de filter als een flyout aan de Filter-knop
    Dim scroll = New ScrollViewer() With {
      .Content = _paneel,
      .MaxHeight = 560,
      .HorizontalScrollBarVisibility = Avalonia.Controls.Primitives.ScrollBarVisibility.Disabled}
    _venster = New Flyout() With {
      .Content = scroll,
      .Placement = PlacementMode.BottomEdgeAlignedRight}
    _venster.FlyoutPresenterClasses.Add("Breed")
    Knop.Flyout = _venster
    AddHandler _venster.Opening, Async Sub(s, e) Await VulPaneelAsync()
    AddHandler _venster.Opened, Sub() OpenPaneel = scroll
    AddHandler _venster.Closed, Sub() OpenPaneel = Nothing
    ToonLabels()
  End Sub

  ''' <summary>Alle filters van deze lijst wissen</summary>
  Public Sub Wis()
    If Filter.IsLeeg AndAlso Filter.Periode = "" AndAlso Not Filter.OokPassief Then Exit Sub  ' niets te wissen
    Filter = New Lijstfilter
    Toegepast()
  End Sub

  ''' <summary>Enkel tonen: alle andere filters wissen, dan enkel dit veld met deze waarde tonen</summary>
  Public Sub ToonEnkel(veld As String, waarde As String, Optional vanaf As Date? = Nothing)
    Filter = New Lijstfilter
    Filter.ZetEnkel(veld, If(waarde, ""), True)
    ' eventueel een periode: vanaf die dag
    If vanaf.HasValue Then
      Filter.Periode = "eigen"
      Filter.Van = vanaf.Value.Date
    End If
    Toegepast()
  End Sub

  Private Sub Toegepast()
    Bewaar(_sleutel, Filter)
    ToonLabels()
    RaiseEvent Gewijzigd(Me, EventArgs.Empty)
  End Sub

  Private Function TitelVan(veld As String) As String
    Return Vt(If(_velden.FirstOrDefault(Function(v) String.Equals(v.Naam, veld, StringComparison.OrdinalIgnoreCase))?.Titel, veld))
  End Function

  Private Shared Function WaardeTekst(waarde As String) As String
    Return If(waarde <> "", waarde, Vt("(leeg)"))
  End Function

  Private Sub ToonLabels()
    ' de toegepaste filters als labeltjes naast de Filter-knop, elk met een ✕-je
    Labels.Children.Clear()
    Dim n = 0
    ' te tonen ...
    For Each v In Filter.Enkel.ToList
      For Each w In v.Value.ToList
        Dim veld = v.Key
        Dim waarde = w
        Labels.Children.Add(Label(VtF($"{TitelVan(veld)}: {WaardeTekst(waarde)}"), Sub() Filter.ZetEnkel(veld, waarde, False)))
        n += 1
      Next
    Next
    ' ... en te verbergen
    For Each v In Filter.Zonder.ToList
      For Each w In v.Value.ToList
        Dim veld = v.Key
        Dim waarde = w
        Labels.Children.Add(Label(VtF($"{TitelVan(veld)}: niet {WaardeTekst(waarde)}"), Sub() Filter.ZetZonder(veld, waarde, False)))
        n += 1
      Next
    Next
    ' periode
    Dim datums = Filter.Datums(Date.Today)
    If datums.Item1 IsNot Nothing OrElse datums.Item2 IsNot Nothing Then
      Dim eigen = Filter.Periode = "eigen"
      Dim datumTekst = If(eigen,
        VtF($"Datum: {If(datums.Item1 IsNot Nothing, datums.Item1.Value.ToString("dd/MM/yyyy"), "…")} – {If(datums.Item2 IsNot Nothing, datums.Item2.Value.ToString("dd/MM/yyyy"), "…")}"),
        VtF($"Datum: {Vt(Periodes.First(Function(p) p.Waarde = Filter.Periode).Naam).ToLowerInvariant}"))
      Labels.Children.Add(Label(datumTekst, Sub()
                                      Filter.Periode = ""
                                      Filter.Van = Nothing
                                      Filter.Tot = Nothing
                                    End Sub))
      n += 1
    End If
    ' bedrag
    If Filter.BedragVan IsNot Nothing OrElse Filter.BedragTot IsNot Nothing Then
      Labels.Children.Add(Label(BedragTekst(Filter.BedragVan, Filter.BedragTot),
        Sub()
          Filter.BedragVan = Nothing
          Filter.BedragTot = Nothing
        End Sub))
      n += 1
    End If
    If Filter.OokPassief AndAlso MetPassief.Contains(_sleutel) Then
      Labels.Children.Add(Label(Vt("Ook passieve"), Sub() Filter.OokPassief = False))
      n += 1
    End If
    Labels.IsVisible = (n > 0)
    WisKnop.IsVisible = (n > 0)
    Knop.Content = If(n = 0, "Filter", VtF($"Filter ({n})"))
    If n > 0 Then
      Knop.Classes.Add("Actief")
    Else
      Knop.Classes.Remove("Actief")
    End If
  End Sub

  Private Function Label(tekst As String, weg As Action) As Button
    Dim b = New Button() With {.Content = tekst & "   ✕", .Margin = New Thickness(0, 0, 6, 4)}
    b.Classes.Add("FilterLabel")
    ToolTip.SetTip(b, "Deze filter weghalen")
    AddHandler b.Click, Sub()
                          weg()
                          Toegepast()
                        End Sub
    Return b
  End Function

  ''' <summary>Lijsten met een bedrag (incl./excl. btw): ook een bedragenblok in het filterpaneel?</summary>
  Public Shared Function KanBedrag(sleutel As String) As Boolean
    Return Bedragen.ContainsKey(If(sleutel, ""))
  End Function

  Public Shared Function BedragTekst(van As Double?, tot As Double?) As String
    Dim g = Function(d As Double) "€ " & d.ToString("#,##0.##", Globalization.CultureInfo.GetCultureInfo("nl-BE"))
    Return If(van IsNot Nothing AndAlso tot IsNot Nothing,
      VtF($"Bedrag {g(van.Value)} – {g(tot.Value)}"),
      If(van IsNot Nothing, VtF($"Bedrag ≥ {g(van.Value)}"), VtF($"Bedrag ≤ {g(tot.GetValueOrDefault)}")))
  End Function

  Private Function BedragBlok() As Control
    Dim soort = Bedragen(_sleutel)

    Dim paneel = New StackPanel() With {.Spacing = 4}
    paneel.Children.Add(Kaart.CreateTextBlock(VtF($"Bedrag ({Vt(soort)})"), "FieldLabel"))

    Dim cultuur = Globalization.CultureInfo.GetCultureInfo("nl-BE")
    Dim leesbedrag = Function(t As String) As Double?
                       Dim w = (If(t, "")).Replace("€", "").Replace(" ", "").Replace(".", "").Trim
                       Dim d As Double
                       If w <> "" AndAlso Double.TryParse(w, Globalization.NumberStyles.Number, cultuur, d) Then Return d
                       Return Nothing
                     End Function
    Dim van = New TextBox() With {.Watermark = "vanaf", .Text = If(Filter.BedragVan Is Nothing, "", Filter.BedragVan.Value.ToString("0.##", cultuur))}
    Dim tot = New TextBox() With {.Watermark = "tot en met", .Text = If(Filter.BedragTot Is Nothing, "", Filter.BedragTot.Value.ToString("0.##", cultuur))}
    Dim rooster = New Grid() With {.ColumnDefinitions = New ColumnDefinitions("*,8,*")}
    rooster.Children.Add(van)
    Grid.SetColumn(tot, 2)
    rooster.Children.Add(tot)
    Dim toepassen = Sub()
                      Dim bv = leesbedrag(van.Text)
                      Dim bt = leesbedrag(tot.Text)
                      If Not Nullable.Equals(bv, Filter.BedragVan) OrElse Not Nullable.Equals(bt, Filter.BedragTot) Then
                        Filter.BedragVan = bv
                        Filter.BedragTot = bt
                        Toegepast()
                      End If
                    End Sub
    For Each t In {van, tot}
      AddHandler t.LostFocus, Sub() toepassen()
      AddHandler t.KeyDown, Sub(s, e)
                              If e.Key = Key.Enter Then toepassen()
                            End Sub
    Next
    paneel.Children.Add(rooster)
    Return paneel
  End Function

  Private Function PeriodeBlok() As Control
    Dim paneel = New StackPanel() With {.Spacing = 4}
    paneel.Children.Add(Kaart.CreateTextBlock("Datum", "FieldLabel"))
    Dim keuze = New ComboBox() With {.ItemsSource = Periodes.Select(Function(p) p.Naam).ToList,
                                     .HorizontalAlignment = HorizontalAlignment.Stretch,
                                     .SelectedIndex = Math.Max(0, Array.FindIndex(Periodes, Function(p) p.Waarde = Filter.Periode))}
    Dim van = New CalendarDatePicker() With {.SelectedDate = Filter.Van, .Watermark = "van", .HorizontalAlignment = HorizontalAlignment.Stretch}
    Dim tot = New CalendarDatePicker() With {.SelectedDate = Filter.Tot, .Watermark = "tot en met", .HorizontalAlignment = HorizontalAlignment.Stretch}
    Dim vanTot = New Grid() With {.ColumnDefinitions = New ColumnDefinitions("*,8,*"), .IsVisible = (Filter.Periode = "eigen")}
    vanTot.Children.Add(van)
    Grid.SetColumn(tot, 2)
    vanTot.Children.Add(tot)
    AddHandler keuze.SelectionChanged, Sub()
                                         Filter.Periode = Periodes(Math.Max(0, keuze.SelectedIndex)).Waarde
                                         vanTot.IsVisible = (Filter.Periode = "eigen")
                                         Toegepast()
                                       End Sub
    AddHandler van.SelectedDateChanged, Sub()
                                          Filter.Van = van.SelectedDate
                                          Toegepast()
                                        End Sub
    AddHandler tot.SelectedDateChanged, Sub()
                                          Filter.Tot = tot.SelectedDate
                                          Toegepast()
                                        End Sub
    paneel.Children.Add(keuze)
    paneel.Children.Add(vanTot)
    Return paneel
  End Function

  Public Property AllesOphalen As Func(Of Task(Of IEnumerable))

  Public Property Maximum As Integer = 200

  ''' <summary>Een <see cref="DataGrid"/> koppelen: rechtsklikken op een cel filtert op die waarde (op klant, gemeente, …)
  ''' of verbergt ze. Voegt ook een Excel-knop toe.</summary>
  Public Sub KoppelAan(grid As DataGrid)
    Dim bron As Avalonia.Visual = Nothing
    grid.AddHandler(InputElement.PointerPressedEvent,
      Sub(s As Object, e As PointerPressedEventArgs)
        If e.GetCurrentPoint(grid).Properties.IsRightButtonPressed Then bron = TryCast(e.Source, Avalonia.Visual)
      End Sub, RoutingStrategies.Tunnel, True)
    Dim cm = If(grid.ContextMenu, New ContextMenu)
    grid.ContextMenu = cm

    ' bij het openen van het contextmenu: bovenaan de filtermogelijkheden van de aangeklikte cel
    AddHandler cm.Opening, Sub(s, e)
                             For Each item In cm.Items.OfType(Of Control).Where(Function(c) Object.Equals(c.Tag, FilterMerk)).ToList
                               cm.Items.Remove(item)
                             Next
                             Dim items = FilterItems(grid, bron)
                             bron = Nothing
                             If items.Count = 0 Then Exit Sub
                             If cm.Items.Count > 0 Then items.Add(New Separator() With {.Tag = FilterMerk})
                             For i = 0 To items.Count - 1
                               cm.Items.Insert(i, items(i))
                             Next
                           End Sub

    ' knop toevoegen om de lijst naar Excel te exporteren (gefilterd)
    Dim excelKnop = New Button With {
      .Content = "Excel",
      .VerticalAlignment = VerticalAlignment.Stretch,
      .Margin = New Thickness(8, 0, 0, 0)}
    excelKnop.Classes.Add("Secondary")
    ToolTip.SetTip(excelKnop, "Deze lijst in Excel openen (met je filters). Ook: rechtsklik op eender welke tabel › Naar Excel.")
    AddHandler excelKnop.Click, Async Sub(s, e)
                            Dim rijen = grid.ItemsSource
                            Dim aantal = If(rijen Is Nothing, 0, rijen.Cast(Of Object).Count)
                            ' meer rijen aanwezig dan in de lijst getoond: eerst vragen of alles of enkel de getoonde
                            Dim alles As IEnumerable = Nothing
                            If AllesOphalen IsNot Nothing AndAlso aantal >= Maximum Then
                              Dim k = Await Dialoog.VraagAsync(grid, "Naar Excel",
                                       VtF($"De lijst toont de eerste {Maximum} rijen. Alle rijen (met je zoektekst en filters) naar Excel?"),
                                       New String() {"Annuleren", VtF($"Enkel deze {Maximum}"), "Alle rijen"})
                              If k <= 0 Then Exit Sub
                              If k = 2 Then
                                excelKnop.IsEnabled = False
                                Try
                                  alles = Await AllesOphalen.Invoke()
                                Finally
                                  excelKnop.IsEnabled = True
                                End Try
                              End If
                            End If
                            Await TabelExport.ExporteerAsync(grid, If(alles, grid.ItemsSource?.Cast(Of Object).ToList), Nothing)
                          End Sub
    Knoppen.Children.Add(excelKnop)
  End Sub

  Private Function FilterItems(grid As DataGrid, bron As Avalonia.Visual) As List(Of Control)
    Dim items As New List(Of Control)  ' de filtermogelijkheden van deze cel: enkel tonen / verbergen
    If bron Is Nothing Then Return items
    Dim rij = bron.GetSelfAndVisualAncestors.OfType(Of DataGridRow).FirstOrDefault
    If rij?.DataContext Is Nothing Then Return items
    ' de kolom waarin geklikt werd: de celinhoud die de aangeklikte visual bevat
    Dim kolom = grid.Columns.FirstOrDefault(Function(c)
                                              Dim inhoud = c.GetCellContent(rij)
                                              Return inhoud IsNot Nothing AndAlso bron.GetSelfAndVisualAncestors.Contains(inhoud)
                                            End Function)
    If kolom Is Nothing Then Return items
    Dim kop = TryCast(kolom.Header, String)
    ' het filterveld dat bij die kolom hoort
    Dim veld = _velden.FirstOrDefault(Function(v) v.Kolom <> "" AndAlso String.Equals(v.Kolom, kop, StringComparison.OrdinalIgnoreCase))
    If veld Is Nothing OrElse veld.Waarden Is Nothing Then Return items
    ' de waarden: getrimd en zonder dubbels; (leeg) kan ook
    Dim waarden = veld.Waarden.Invoke(rij.DataContext).
      Select(Function(w) (If(w, "")).Trim).
      Distinct(StringComparer.OrdinalIgnoreCase).ToList
    For Each waarde In waarden
      Dim w = waarde
      Dim tekst = WaardeTekst(w)
      Dim titel = Vt(veld.Titel)
      Dim enkel = New MenuItem With {.Header = VtF($"Enkel {titel.ToLowerInvariant} {tekst}"), .Tag = FilterMerk}
      AddHandler enkel.Click, Sub(s2, e2)
                                Filter.ZetEnkel(veld.Naam, w, True)
                                Toegepast()
                              End Sub
      Dim verberg = New MenuItem With {.Header = VtF($"{titel} {tekst} verbergen"), .Tag = FilterMerk}
      AddHandler verberg.Click, Sub(s2, e2)
                                  Filter.ZetZonder(veld.Naam, w, True)
                                  Toegepast()
                                End Sub
      ' tussen de waarden een scheidingslijn
      If items.Count > 0 Then items.Add(New Separator() With {.Tag = FilterMerk})
      items.Add(enkel)
      items.Add(verberg)
    Next
    Return items
  End Function

  Private Shared Function Alle() As Dictionary(Of String, Lijstfilter)
    Try
      Dim pad = Instellingen.ProfielBestand("lijstfilters")
      If IO.File.Exists(pad) Then
        Return If(JsonSerializer.Deserialize(Of Dictionary(Of String, Lijstfilter))(IO.File.ReadAllText(pad)),
                  New Dictionary(Of String, Lijstfilter))
      End If
    Catch
      Return Nothing  ' niet leesbaar: Nothing, zodat het bestand niet overschreven wordt
    End Try
    Return New Dictionary(Of String, Lijstfilter)
  End Function

  Private Shared Function Lees(sleutel As String) As Lijstfilter
    Dim f As Lijstfilter = Nothing
    If If(Alle(), New Dictionary(Of String, Lijstfilter)).TryGetValue(sleutel, f) AndAlso f IsNot Nothing Then
      ' een verse kopie: na het inlezen kunnen Periode, Enkel en Zonder Nothing zijn
      Dim kopie = New Lijstfilter With {
        .Periode = If(f.Periode, ""),
        .Van = f.Van,
        .Tot = f.Tot,
        .BedragVan = f.BedragVan,
        .BedragTot = f.BedragTot}
      For Each v In If(f.Enkel, New Dictionary(Of String, List(Of String)))
        kopie.Enkel(v.Key) = v.Value
      Next
      For Each v In If(f.Zonder, New Dictionary(Of String, List(Of String)))
        kopie.Zonder(v.Key) = v.Value
      Next
      Return kopie
    End If
    Return New Lijstfilter
  End Function

  Private Shared Sub Bewaar(sleutel As String, f As Lijstfilter)
    Try
      Dim filters = Alle()
      If filters Is Nothing Then Exit Sub
      filters(sleutel) = f
      Dim pad = Instellingen.ProfielBestand("lijstfilters")
      IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(pad))
      IO.File.WriteAllText(pad, JsonSerializer.Serialize(filters, New JsonSerializerOptions With {.WriteIndented = True}))
    Catch
    End Try
  End Sub

  ''' <summary>Waarden per veld als filter toepassen op de balk met deze sleutel (bij voorkeur op het gegeven scherm),
  ''' samen met een periode en bedrag. Geeft de waarden terug die niet konden worden toegepast.</summary>
  Public Shared Async Function VraagToepassenAsync(scherm As Control, sleutel As String, waarden As IDictionary(Of String, String),
    periode As String, van As Date?, tot As Date?,
    Optional bedragVan As Double? = Nothing, Optional bedragTot As Double? = Nothing) As Task(Of String)
    Dim balken = Actieve.Select(Function(w)
                             Dim b As Lijstfilterbalk = Nothing
                             w.TryGetTarget(b)
                             Return b
                           End Function).
            Where(Function(b) b IsNot Nothing AndAlso String.Equals(b._sleutel, sleutel, StringComparison.OrdinalIgnoreCase)).
            ToList
    Dim balk = balken.LastOrDefault(Function(b) scherm IsNot Nothing AndAlso scherm.IsVisualAncestorOf(b.Knop))
    If balk Is Nothing Then balk = balken.LastOrDefault
    If balk Is Nothing Then Return String.Join(", ", waarden.Values)
    Dim nieuw = New Lijstfilter With {
      .Periode = If(periode, ""), .Van = van, .Tot = tot,
      .BedragVan = bedragVan, .BedragTot = bedragTot}
    Dim genegeerd As New List(Of String)
    If waarden.Count > 0 Then
      Dim keuzes As List(Of FilterKeuze) = Nothing
      Try
        keuzes = Await balk._keuzes()
      Catch
        keuzes = New List(Of FilterKeuze)
      End Try
      For Each w In waarden
        Dim veld = w.Key
        Dim waarde = w.Value
        Dim geldig = keuzes.Where(Function(k) String.Equals(k.Veld, veld, StringComparison.OrdinalIgnoreCase) AndAlso k.Waarde <> "" AndAlso PrivoNix.Offertes.Offertevervangen.Past(k.Waarde, waarde)).
                            Select(Function(k) k.Waarde).Distinct.ToList
        If geldig.Count = 0 Then genegeerd.Add(waarde) Else nieuw.Enkel(veld) = geldig
      Next
    End If

    balk.Filter = nieuw
    balk.Toegepast()
    ' de waarden die niet konden worden toegepast
    Return String.Join(", ", genegeerd)
  End Function

  Private Async Function VulPaneelAsync() As Task
    _paneel.Children.Clear()
    _paneel.Children.Add(Kaart.CreateTextBlock("Filteren", "SectionTitle"))
    Dim wacht = Kaart.CreateTextBlock("Waarden ophalen…", "Muted")
    _paneel.Children.Add(wacht)

    ' eerst de keuzes ophalen
    Dim keuzes As List(Of FilterKeuze)
    Try
      keuzes = Await _keuzes()
    Catch ex As Exception
      wacht.Text = Vt("Ophalen mislukt: ") & ex.Message
      Exit Function
    End Try
    _paneel.Children.Remove(wacht)

    ' passieve documenten
    If MetPassief.Contains(_sleutel) Then
      Dim chk = New CheckBox() With {.Content = Vt("Ook passieve documenten tonen")}
      chk.IsChecked = Filter.OokPassief
      ToolTip.SetTip(chk, Vt("Passief = het vinkje Actief staat uit (op het document, of opgekuist in TALTENIX). Zoeken op het nummer vindt ze altijd."))
      AddHandler chk.IsCheckedChanged, Sub(s, e)
                                         Filter.OokPassief = chk.IsChecked.GetValueOrDefault
                                         Toegepast()
                                       End Sub
      _paneel.Children.Add(chk)
    End If
    If _metPeriode Then
      _paneel.Children.Add(PeriodeBlok())
    End If
    ' bedragen
    If Bedragen.ContainsKey(_sleutel) Then
      _paneel.Children.Add(BedragBlok())
    End If
    For Each veld In _velden.Where(Function(v) v.InPaneel)
      Dim naam = veld.Naam

      ' de keuzes van dit veld ...
      Dim perVeld = keuzes.Where(Function(k) String.Equals(k.Veld, naam, StringComparison.OrdinalIgnoreCase)).ToList
      ' ... plus de aangevinkte waarden die er niet (meer) tussen staan, met aantal 0
      Dim ingeschakeld As List(Of String) = Nothing
      If Filter.Enkel.TryGetValue(naam, ingeschakeld) Then
        For Each w In ingeschakeld.Where(Function(x) Not perVeld.Any(Function(k) String.Equals(k.Waarde, x, StringComparison.OrdinalIgnoreCase)))
          perVeld.Add(New FilterKeuze With {.Veld = naam, .Waarde = w, .Aantal = 0})
        Next
      End If
      If perVeld.Count = 0 Then Continue For
      ' per waarde een vinkje: aangevinkt = enkel die tonen
      Dim kolom = New StackPanel With {.Spacing = 2}
      kolom.Children.Add(Kaart.CreateTextBlock(veld.Titel, "FieldLabel"))
      For Each k In perVeld
        Dim waarde = k.Waarde
        Dim vink = New CheckBox() With {.Content = $"{WaardeTekst(waarde)}  ({k.Aantal})"}
        vink.IsChecked = (ingeschakeld IsNot Nothing AndAlso ingeschakeld.Any(Function(x) String.Equals(x, waarde, StringComparison.OrdinalIgnoreCase)))
        AddHandler vink.IsCheckedChanged, Sub(s, e)
                                            Filter.ZetEnkel(naam, waarde, vink.IsChecked.GetValueOrDefault)
                                            Toegepast()
                                          End Sub
        kolom.Children.Add(vink)
      Next
      _paneel.Children.Add(kolom)
    Next
    Dim uitleg = Kaart.CreateTextBlock("Aangevinkt = enkel die tonen. Rechtsklik op een cel in de lijst om op klant, gemeente, … te filteren of een waarde te verbergen.", "Muted")
    uitleg.TextWrapping = Media.TextWrapping.Wrap
    _paneel.Children.Add(uitleg)
    Dim allesWissen = New Button With {.Content = "Alle filters wissen", .HorizontalAlignment = HorizontalAlignment.Left}
    allesWissen.Classes.Add("Secondary")
    AddHandler allesWissen.Click, Sub(s, e)
                                    _venster.Hide()  ' filter wissen: het filtermenu sluiten
                                    Wis()
                                  End Sub
    _paneel.Children.Add(allesWissen)
  End Function
End Class
#Enable Warning BC42105, BC42106
