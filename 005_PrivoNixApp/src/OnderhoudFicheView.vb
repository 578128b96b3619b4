' Builds the maintenance-contract form: editor controls for the contract's fields, a components
' tab, and a favourite entry for the open contract. The input helpers are disabled when `_mag` is
' false, and each one reports edits through `Gewijzigd`. `Kaartje`, `Naast` and `Midden` lay those
' editors out. The components tab reads `_contract.Componenten` when it is built, so `_contract`
' must be set before `ComponentenPaneel` is called. Callers can await `Geladen` to wait until
' loading is done.
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Controls.Primitives
Imports Avalonia.Interactivity
Imports Avalonia.Media
Imports Avalonia.Layout
Imports Avalonia.Threading
Imports PrivoNix
Imports PrivoNix.Onderhoud
Imports PrivoNix.Relaties
Imports PrivoNix.Favorieten
Imports PrivoNix.Data
Imports PrivoNix.Documenten
Imports PrivoNix.Beheer

Partial Public Class OnderhoudFicheView
    Inherits UserControl
    Implements IHerkenbaar, ILaadbaar

    Private ReadOnly _diensten As Diensten
    Private ReadOnly _terugNaar As Control
    ''' <summary>
    ''' Edit permission: it sets `IsEnabled` on every editor made by the helpers below, and it
    ''' decides whether the component actions are shown and wired.
    ''' </summary>
    Private ReadOnly _mag As Boolean
    Private _id As String
    Private _contract As Onderhoudscontract
    Private _keuzes As OnderhoudKeuzes
    Private _vullen As Boolean
    Private _gewijzigd As Boolean
    Private _nietBewaard As TextBlock
    Private _bewaar As Button
    Private _klantNaam As TextBlock
    Private _adres As ComboBox
    Private _projectadres As TextBlock
    Private _contactNaam As TextBox
    Private _contactEmail As TextBox
    Private _contactGsm As TextBox
    Private _route As ComboBox
    Private _btwCode As ComboBox
    Private _btwType As ComboBox
    Private _startFacturatie As CalendarDatePicker
    Private _startUitvoering As CalendarDatePicker
    Private _opgezegd As CalendarDatePicker
    Private _factuurOmschrijving As TextBox
    Private _eenheid As TextBox
    Private _rekening As TextBox
    Private _reden As TextBox
    Private _bedrag As TextBox
    Private _facturenPerJaar As TextBox
    Private _beurtenPerJaar As TextBox
    Private _duurtijd As TextBox
    Private _afstand As TextBox
    Private _afstandMelding As TextBlock
    Private _metNummer As CheckBox
    Private _metDatum As CheckBox
    Private _metPeriode As CheckBox
    Private _indexeren As CheckBox
    Private _actief As CheckBox
    Private _geblokkeerd As CheckBox
    Private _statistiek As CheckBox

    Private ReadOnly _stappen As Stappen

    Public Function Herkenning() As Favoriet Implements IHerkenbaar.Herkenning
        ' No favourite without a loaded contract and a non-empty id, so an unsaved or empty form
        ' cannot be bookmarked.
        If _contract Is Nothing OrElse String.IsNullOrEmpty(_id) Then Return Nothing
        ' The key is prefixed with "contract:" so it differs from favourites of other kinds that
        ' may share the same id.
        Return New Favoriet With {.Sleutel = "contract:" & _id, .Titel = _id & " - " & _contract.Naam,
                                  .Icoon = "werkbon", .Soort = "Onderhoudscontract",
                                  .Onder = _contract.Omschrijving}
    End Function

    ''' <summary>
    ''' Het tabblad "Componenten". Een component komt van een element uit de bibliotheek
    ''' (met zijn materiaal en materieel) of is een middel zonder element: materiaal,
    ''' materieel of vrije tekst. De som van aantal × verkoopprijs kan als factuurbedrag
    ''' worden overgenomen.
    ''' </summary>
    Private Function ComponentenPaneel() As Control
        ' `rijen` is the contract's own list, so the grid shows the same objects that the add,
        ' edit and delete actions work on.
        Dim rijen = _contract.Componenten
        Dim tabel As New DataGrid With {.AutoGenerateColumns = False, .IsReadOnly = True,
                                        .MaxHeight = 420, .ItemsSource = rijen, .SelectionMode = DataGridSelectionMode.Single}
        tabel.Columns.Add(Kolom.Lang("Element", "Element", 140, Nothing, 1, True))
        tabel.Columns.Add(Kolom.Lang("Middel", "Middel", 160, Nothing, 2, True))
        tabel.Columns.Add(Kolom.Rechts("Aantal", "Aantal", "{0:0.##}", 70, False))
        tabel.Columns.Add(Kolom.Rechts("Verkoopprijs", "Verkoopprijs", "{0:€ #,##0.00;−€ #,##0.00;€ 0}", 105, False))
        tabel.Columns.Add(Kolom.Tekst("Nazicht", "Nazicht", 100, 0, "{0:dd/MM/yyyy}"))
        tabel.Columns.Add(Kolom.Tekst("Vervangen op", "VervangenOp", 110, 0, "{0:dd/MM/yyyy}"))
        tabel.Columns.Add(Kolom.Tekst("Serienummer", "Serienummer", 110, 0, Nothing))
        tabel.Columns.Add(Kolom.Badge(Of OnderhoudComponent)(VertaalFuncties.Vt("Werkbon", "badge"), Function(m) If(m.Werkbon, "Werkbon", ""), 90))
        ' Double-tap editing is only wired when editing is allowed; without `_mag` the grid stays
        ' view-only.
        If _mag Then
            AddHandler tabel.DoubleTapped, Async Sub() Await WijzigComponent(tabel)
        End If

        Dim acties As New WrapPanel With {.Margin = New Thickness(0, 8, 0, 8), .IsVisible = _mag}
        ' Helper that makes a toolbar button and adds it straight to `acties`, so the buttons
        ' appear in the order they are created.
        Dim actieknop = Function(tekst As String, uitleg As String) As Button
                            Dim knop As Button = Toolbar.Knop(tekst, Nothing, Nothing, uitleg)
                            acties.Children.Add(knop)
                            Return knop
                        End Function
        Dim toevoegen = actieknop("+ Middel", "Een middel zonder element: een artikel (materiaal of materieel) of vrije tekst.")
        AddHandler toevoegen.Click, Async Sub(s, e)
                                        VoegMiddelToe(s, e)
                                    End Sub
        ' Een element uit de bibliotheek kiezen: zijn materiaal en materieel komen er als
        ' componenten bij, met hun prijzen.
        Dim elementKeuze As New ZoekVak With {.Watermark = "+ Element uit de bibliotheek (code of omschrijving)…",
            .Width = 340, .Margin = New Thickness(0, 0, 8, 6)}
        ' The search receives the typed text and the cancellation token of the search box.
        elementKeuze.Snel = Async Function(t, annuleer) Await ZoekElementenAsync(t, annuleer)
        ' Each search hit is shown through `Kandidaat`; the cost price is left out when
        ' `_diensten.KostprijzenVerborgen` is set.
        elementKeuze.Weergave = Function(o) Kandidaat(DirectCast(o, ElementKandidaat), _diensten.KostprijzenVerborgen)
        ToolTip.SetTip(elementKeuze, "Zoals in TALTENIX: het materiaal en materieel van het element komen er als componenten bij, met hun prijzen.")
        AddHandler elementKeuze.Gekozen, Async Sub(o) Await ElementToevoegen(o)
        acties.Children.Add(elementKeuze)
        Dim wijzigen = actieknop("Wijzigen", "De gekozen component wijzigen (of dubbelklik).")
        AddHandler wijzigen.Click, Async Sub() Await WijzigComponent(tabel)
        Dim verwijderen = actieknop("Verwijderen", "De gekozen component verwijderen.")
        AddHandler verwijderen.Click, Async Sub() Await VerwijderComponent(tabel)
        ' Computed once, when the panel is built, for the button caption and the footnote; the
        ' click handler below sums again from the contract.
        Dim totaal = rijen.Sum(Function(m) m.Totaal)
        Dim berekenen = actieknop(VertaalFuncties.VtF($"Factuurbedrag = som ({Fmt.Prijs(totaal)})"),
                                  "TALTENIX 'Bereken factuurbedrag': som van aantal × verkoopprijs van de componenten als bedrag per factuur. Daarna nog bewaren.")
        ' With no components there is nothing to sum, so the button starts disabled; the handler
        ' checks the count again.
        berekenen.IsEnabled = rijen.Count > 0
        AddHandler berekenen.Click, Sub()
                                        If _contract.Componenten.Count = 0 Then Exit Sub
                                        ' Rounded to 2 decimals; for example, row totals 25 and
                                        ' 7.333 give 32.333, which is stored as 32.33.
                                        _contract.Bedrag = Math.Round(_contract.Componenten.Sum(Function(m) m.Totaal), 2)
                                        ' The field text is written with "0.##" in the current
                                        ' culture, so 32.33 shows with the local decimal sign and
                                        ' 32.00 shows as "32".
                                        _bedrag.Text = _contract.Bedrag.ToString("0.##", Globalization.CultureInfo.CurrentCulture)
                                        Melding(VertaalFuncties.VtF($"Bedrag per factuur op {Fmt.Prijs(_contract.Bedrag)} gezet (som van de componenten). Vergeet niet te bewaren."))
                                        ' Only marks the form as changed; the amount reaches
                                        ' storage only when the user saves.
                                        Gewijzigd()
                                    End Sub

        Dim paneel As New StackPanel
        paneel.Children.Add(acties)
        ' An empty list shows a hint text instead of an empty grid and footnote.
        If rijen.Count = 0 Then
            paneel.Children.Add(Kaart.CreateTextBlock("Nog geen componenten: voeg een element uit de bibliotheek of een middel toe.", "Muted"))
        Else
            paneel.Children.Add(tabel)
            Dim samenvatting As String = VertaalFuncties.VtF($"{rijen.Count} componenten · samen {Fmt.Prijs(totaal)} verkoop · {rijen.Where(Function(m) m.Werkbon).Count()} gaan altijd mee naar de werkbon")
            ' The replacement part is added only when at least one component has a `VervangenOp`
            ' date of today or earlier; otherwise it stays an empty string, so nothing is
            ' appended.
            Dim teVervangen As String = If(Not rijen.Any(Function(m) m.VervangenOp.HasValue AndAlso m.VervangenOp.Value <= Date.Today), "",
                VertaalFuncties.VtF($" · {rijen.Where(Function(m) m.VervangenOp.HasValue AndAlso m.VervangenOp.Value <= Date.Today).Count()} te vervangen"))
            Dim voetnoot As TextBlock = Kaart.CreateTextBlock(samenvatting & teVervangen, "Muted")
            voetnoot.Margin = New Thickness(0, 6, 0, 0)
            voetnoot.TextWrapping = TextWrapping.Wrap
            paneel.Children.Add(voetnoot)
        End If
        Return paneel
    End Function

    ''' <summary>Wijzigt de component die in de tabel gekozen is; zonder keuze gebeurt er niets.</summary>
    Private Async Function WijzigComponent(tabel As DataGrid) As Task
        ' `SelectedItem` is cast with `TryCast`, so no selection (or a non-component item) returns
        ' without doing anything.
        Dim m = TryCast(tabel.SelectedItem, OnderhoudComponent)
        If m IsNot Nothing Then Await ComponentBewerkenAsync(m)
    End Function

    ''' <summary>Verwijdert de gekozen component van de tabel, na bevestiging (ComponentenPaneelScope doet het werk).</summary>
    Private Function VerwijderComponent(tabel As DataGrid) As Task
        ' A new scope object is made for each click and given the grid, so it can read the
        ' selected row.
        Call New ComponentenPaneelScope With {.ComponentGrid = tabel, .View = Me}.OnDeleteComponentClicked(tabel, Nothing)
        Return Task.CompletedTask
    End Function

    ''' <summary>Voegt het materiaal en materieel van het gekozen element toe (ComponentenPaneelScope doet het werk).</summary>
    Private Function ElementToevoegen(o As Object) As Task
        Call New ComponentenPaneelScope With {.View = Me}.AddSelectedElementAsync(o)
        Return Task.CompletedTask
    End Function

    ''' <summary>
    ''' Een lijn in de keuzelijst: de code en de omschrijving half vet, het type en de
    ''' kostprijs klein.
    ''' </summary>
    Private Shared Function Kandidaat(k As ElementKandidaat, geenKostprijs As Boolean) As Control
        Dim rij As New StackPanel With {.Margin = New Thickness(4, 2)}
        rij.Children.Add(New TextBlock With {.Text = $"{k.Code}  {k.Omschrijving}", .FontWeight = FontWeight.SemiBold})
        ' The second line shows the translated type, followed by " · price" only when cost prices
        ' may be shown.
        rij.Children.Add(New TextBlock With {.Text = VertaalFuncties.Vt(k.TypeNaam) & If(geenKostprijs, "", $" · {Fmt.Prijs(k.Kostprijs)}"), .FontSize = 11, .Foreground = Thema.Borstel("#5F6773")})
        Return rij
    End Function

    ''' <summary>
    ''' Returns `True` for a blank box, with the value left at 0, so empty numeric fields count as
    ''' valid zero; other text is parsed by `Fichevelden.LeesGetal`. `g` is reset to 0 first, so it
    ''' never keeps an earlier value.
    ''' </summary>
    Private Shared Function LeesGetal(t As TextBox, ByRef g As Double) As Boolean
        g = 0
        Return String.IsNullOrWhiteSpace(t.Text) OrElse Fichevelden.LeesGetal(t.Text, g)
    End Function

    Public ReadOnly Property Geladen As Task Implements ILaadbaar.Geladen
        Get
            ' Exposes the task held by `_klaar`, so other code can await the end of loading.
            Return _klaar.Task
        End Get
    End Property

    ''' <summary>
    ''' De toestand van het contract, zoals <see cref="OnderhoudKort"/> ze bepaalt uit de
    ''' gegevens van de fiche en de nog niet gefactureerde facturen.
    ''' </summary>
    Private Function Toestand() As String
        Dim kort As New OnderhoudKort With {.Actief = _contract.Actief, .Opgezegd = _contract.Opgezegd,
                                            .Geblokkeerd = _contract.Geblokkeerd, .FacturenPerJaar = _contract.FacturenPerJaar}
        ' Invoices that are not yet billed and are dated today or earlier count as due.
        kort.TeFactureren = _contract.Facturen.Where(Function(f) Not f.Gefactureerd AndAlso f.Datum <= Date.Today).Count()
        ' The cast to `Date?` makes `FirstOrDefault` return `Nothing` when there is no unbilled
        ' invoice, instead of `Date.MinValue`. The first match is taken in list order, with no
        ' sorting here.
        kort.VolgendeFactuur = _contract.Facturen.Where(Function(f) Not f.Gefactureerd).Select(Function(f) CType(f.Datum, Date?)).FirstOrDefault()
        Return kort.Toestand
    End Function

    ''' <summary>
    ''' Sets vertical centring and returns the same control, so it can be used inline while building
    ''' a layout.
    ''' </summary>
    Private Shared Function Midden(c As Control) As Control
        c.VerticalAlignment = VerticalAlignment.Center
        Return c
    End Function

    Private Shared Function Naast(links As Control, rechts As Control) As Control
        ' Two equal star columns with a 12-pixel gap column between them; the left control keeps
        ' the default column 0.
        Dim rij As New Grid With {.ColumnDefinitions = New ColumnDefinitions("*,12,*")}
        rij.Children.Add(links)
        Grid.SetColumn(rechts, 2)
        rij.Children.Add(rechts)
        Return rij
    End Function

    ''' <summary>
    ''' Een kaartje met een titel en velden in een raster van even brede kolommen. Elk veld
    ''' heeft een label boven zich; een veld dat het hele raster beslaat begint op een
    ''' nieuwe rij.
    ''' </summary>
    Private Function Kaartje(titel As String, kolommen As Integer,
                             ParamArray velden As (Tekst As String, Vak As Control, Hele As Boolean)()) As Control
        Dim g As New Grid
        ' Field columns are stars with 12-pixel spacer columns between them; field number n goes
        ' in grid column n*2. For 2 columns: star, 12 px, star, so 3 grid columns.
        For k = 0 To kolommen - 1
            If k > 0 Then g.ColumnDefinitions.Add(New ColumnDefinition(12, GridUnitType.Pixel))
            g.ColumnDefinitions.Add(New ColumnDefinition(1, GridUnitType.Star))
        Next
        ' `veldNr` is the next free field slot in the current row, and `r` is that row's label
        ' row; the field box goes in r+1.
        Dim veldNr = 0, r = 0
        g.RowDefinitions.Add(New RowDefinition(GridLength.Auto))
        Dim kop As TextBlock = Kaart.CreateTextBlock(titel, "SectionTitle")
        kop.Margin = New Thickness(0, 0, 0, 6)
        ' The title spans all field and spacer columns: kolommen*2-1, which is 3 for 2 columns.
        Grid.SetColumnSpan(kop, kolommen * 2 - 1)
        g.Children.Add(kop)
        ' Starts a new pair of rows, one for labels and one for boxes, and goes back to the first
        ' column.
        Dim nieuweRij = Sub()
                            veldNr = 0
                            r += 2
                            g.RowDefinitions.Add(New RowDefinition(GridLength.Auto))
                            g.RowDefinitions.Add(New RowDefinition(GridLength.Auto))
                        End Sub
        ' This first call adds rows 1 and 2 under the title row 0; `r` is then set to 1, so the
        ' first labels go in row 1 and the boxes in row 2.
        nieuweRij()
        r = 1
        For Each v In velden
            ' A full-width field never shares a row: if the current row already has a field, a new
            ' row is started.
            If v.Hele AndAlso veldNr > 0 Then nieuweRij()
            ' Example with 2 columns and fields A, B, C (full width), D: A and B fill rows 1-2, C
            ' gets rows 3-4 alone, and D starts rows 5-6.
            If veldNr >= kolommen Then nieuweRij()
            ' An empty label text adds no label, but the box still goes in the box row.
            If v.Tekst <> "" Then
                Dim label As TextBlock = Kaart.CreateTextBlock(v.Tekst, "FieldLabel")
                Grid.SetColumn(label, veldNr * 2)
                Grid.SetRow(label, r)
                g.Children.Add(label)
            End If
            v.Vak.Margin = New Thickness(0, 2, 0, 8)
            Grid.SetColumn(v.Vak, veldNr * 2)
            Grid.SetRow(v.Vak, r + 1)
            If v.Hele Then
                Grid.SetColumnSpan(v.Vak, kolommen * 2 - 1)
                ' Marking the row as full makes the next field start a new row.
                veldNr = kolommen
            Else
                veldNr += 1
            End If
            g.Children.Add(v.Vak)
        Next
        Dim rand As New Border With {.Child = g}
        rand.Classes.Add("Card")
        Return rand
    End Function

    Private Function Tekstvak(waarde As String, Optional meerdere As Boolean = False) As TextBox
        Dim vak As TextBox = New TextBox With {.Text = waarde, .IsEnabled = _mag}
        With vak
            If meerdere Then
                .AcceptsReturn = True
                .TextWrapping = TextWrapping.Wrap
                .MinHeight = 64
            End If
            AddHandler .TextChanged, Sub(s, e) Gewijzigd()
        End With
        Return vak
    End Function

    Private Function Getalvak(waarde As Double, formaat As String) As TextBox
        ' Shows the number in the given format and right-aligns it; reading it back uses
        ' `LeesGetal`.
        Dim vak = Tekstvak(waarde.ToString(formaat), False)
        vak.TextAlignment = TextAlignment.Right
        Return vak
    End Function

    Private Function Datumvak(waarde As DateTime?) As CalendarDatePicker
        Dim vak As New CalendarDatePicker With {.SelectedDate = waarde, .SelectedDateFormat = CalendarDatePickerFormat.Short,
            .HorizontalAlignment = HorizontalAlignment.Stretch, .IsEnabled = _mag}
        AddHandler vak.SelectedDateChanged, Sub(s, e) Gewijzigd()
        Return vak
    End Function

    Private Function Keuzevak(lijst As IEnumerable(Of Keuze), waarde As Integer, Optional leeg As String = Nothing) As ComboBox
        Dim keuzes As List(Of Keuze) = lijst.ToList()
        ' The optional empty choice has value 0 and comes first, so a stored 0 selects it.
        If leeg IsNot Nothing Then keuzes.Insert(0, New Keuze With {.Waarde = 0, .Tekst = VertaalFuncties.Vt(leeg)})
        ' A stored value missing from the list gets a placeholder item "(value)", for example
        ' "(7)". This keeps it visible and lets `First` below always find a match.
        If Not keuzes.Any(Function(k) k.Waarde = waarde) Then keuzes.Add(New Keuze With {.Waarde = waarde, .Tekst = $"({waarde})"})
        Dim vak As New ComboBox With {.ItemsSource = keuzes, .SelectedItem = keuzes.First(Function(k) k.Waarde = waarde),
            .HorizontalAlignment = HorizontalAlignment.Stretch, .IsEnabled = _mag}
        AddHandler vak.SelectionChanged, Sub(s, e) Gewijzigd()
        Return vak
    End Function

    Private Function Vinkje(tekst As String, waarde As Boolean, Optional uitleg As String = Nothing) As CheckBox
        Dim vak As New CheckBox With {.Content = tekst, .IsChecked = waarde, .IsEnabled = _mag}
        If uitleg IsNot Nothing Then ToolTip.SetTip(vak, uitleg)
        ' Every editor helper reports changes through `Gewijzigd`, so ticking or unticking marks
        ' the form as changed.
        AddHandler vak.IsCheckedChanged, Sub(s, e) Gewijzigd()
        Return vak
    End Function

    Private Shared Function Waarde(cb As ComboBox) As Integer
        ' Returns 0 when nothing is selected or the item is not a `Keuze`. This is the same value
        ' as the optional empty choice.
        Return If(TryCast(cb.SelectedItem, Keuze)?.Waarde, 0)
    End Function
End Class
