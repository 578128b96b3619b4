' Builds a one-screen action plan for an approved quote, then carries out the ticked steps in a
' fixed order: approval, dossier, project, a task and chat message for a project leader, order
' confirmation, work preparation, stock reservation, purchase orders per supplier and the customer
' mail. LaadAsync fetches a GoedkeurPlan and the task choices. Toon turns the plan into step
' checkboxes and a material grid, and UitvoerenAsync reads those controls back to call the
' services. Steps for documents that already exist are shown disabled, and WvNodig keeps the work
' preparation ticked because reserving and ordering depend on it. After a run the plan is fetched
' again and the screen rebuilt, while the result lines are kept.
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Controls.Primitives
Imports Avalonia.Layout
Imports Avalonia.Media
Imports PrivoNix.Afdrukken
Imports PrivoNix.Aanmelding
Imports PrivoNix.Documenten
Imports PrivoNix.Relaties
Imports PrivoNix.Taken

''' <summary>Het scherm 'goedgekeurde offerte': op één scherm (met aan- en
''' uitvinkjes) uitzetten wat je doet — dossier, project (als basisofferte),
''' orderbevestiging, werkvoorbereiding, reserveren, bestellen per leverancier
''' en de mail.</summary>
Public Class OfferteGoedgekeurdView
    Inherits UserControl

    ''' <summary>
    ''' nl-BE culture, used by Getal to parse typed quantities and by the grid to format them, so
    ''' input and display both use comma decimals.
    ''' </summary>
    Private Shared ReadOnly Be As Globalization.CultureInfo =
        Globalization.CultureInfo.GetCultureInfo("nl-BE")
    Private ReadOnly _diensten As Diensten
    Private ReadOnly _id As String
    ''' <summary>
    ''' Filled by LaadAsync and replaced after each run of UitvoerenAsync. Toon and the step methods
    ''' read it, so none of them may run before it is set.
    ''' </summary>
    Private _plan As GoedkeurPlan
    Private ReadOnly _inhoud As New ContentControl()
    ''' <summary>
    ''' Kept across rebuilds. Toon detaches it from its previous parent before placing it again.
    ''' </summary>
    Private ReadOnly _melding As TextBlock = Kaart.CreateTextBlock("", "Muted")
    Private _goedkeuren As CheckBox, _dossier As CheckBox, _project As CheckBox,
        _order As CheckBox, _wv As CheckBox, _reserveren As CheckBox
    Private _mail As CheckBox
    Private _leider As CheckBox
    Private _leiderKeuze As ComboBox
    Private _leiderTekst As TextBox
    Private _leiderTegen As CalendarDatePicker
    ''' <summary>
    ''' Starts as an empty set, so Toon can still build the leader step when loading the choices
    ''' fails in LaadAsync.
    ''' </summary>
    Private _taakKeuzes As New TaakKeuzes()
    ''' <summary>
    ''' User Id preselected in the project-leader combo box. A value of 0, or an Id that is not in
    ''' the list, leaves the box empty.
    ''' </summary>
    Private _leiderStandaard As Integer
    ''' <summary>
    ''' Shared, so the leader picked in ProjectleiderAsync becomes the fallback default for every
    ''' later instance of this screen during the session.
    ''' </summary>
    Private Shared _laatsteLeider As Integer
    Private _perTitel As RadioButton, _bestelTekort As RadioButton, _bestelAlles As RadioButton,
        _bestelNiets As RadioButton, _mailNakijken As RadioButton
    Private _lever As CalendarDatePicker
    Private _refKlant As TextBox
    ''' <summary>
    ''' One entry per material line of the plan, rebuilt by Toon. Bestelling, BestelAantallen and
    ''' Samenvatting all read their controls.
    ''' </summary>
    Private ReadOnly _rijen As New List(Of MateriaalRij)
    Private ReadOnly _samenvatting As TextBlock = Kaart.CreateTextBlock("", "Muted")
    ''' <summary>
    ''' Result rows added by Resultaat. Kept across rebuilds in the same way as _melding.
    ''' </summary>
    Private ReadOnly _resultaat As New StackPanel With {.Spacing = 6}
    Private _uitvoeren As Button

    Public Sub New(diensten As Diensten, offerteId As String)
        _diensten = diensten
        _id = offerteId
        Content = _inhoud
        ' Loading is posted to the UI thread so it starts after construction returns. Until it
        ' finishes, _inhoud shows the loading text.
        Avalonia.Threading.Dispatcher.UIThread.Post(Async Sub() Await LaadAsync())
    End Sub

    ''' <summary>
    ''' Loads the plan, then the task choices and the default project leader, and only then calls
    ''' Toon. The default leader is, in order: the user whose WerknemerId equals the project's
    ''' ProjectleiderId, the leader picked last in this session, the logged-in user, or 0. For
    ''' example, with no project and _laatsteLeider 7, the combo box preselects user 7.
    ''' </summary>
    Private Async Function LaadAsync() As Task
        _inhoud.Content = Kaart.CreateTextBlock("Laden…", "Muted")
        Try
            _plan = Await _diensten.Orderbevestigingen.GoedkeurPlanAsync(_id)
            ' This inner Try swallows any failure of the task choices or the project lookup, so
            ' the screen still opens with an empty leader list. It also absorbs the error from
            ' reading ProjectId when the plan came back Nothing, which is then reported just
            ' below.
            Try
                _taakKeuzes = Await _diensten.Taken.KeuzesAsync()
                Dim projectleider = 0
                If _plan.ProjectId <> "" Then
                    ' The null-conditional turns a missing project into 0, meaning no preferred
                    ' leader.
                    projectleider = If((Await _diensten.Projecten.HaalAsync(_plan.ProjectId))?.Kort.ProjectleiderId, 0)
                End If
                Dim kies = If(projectleider = 0, Nothing,
                              _taakKeuzes.Gebruikers.FirstOrDefault(Function(u) u.WerknemerId = projectleider))
                _leiderStandaard = If(kies IsNot Nothing, kies.Id,
                                      If(_laatsteLeider <> 0, _laatsteLeider,
                                         If(_diensten.Gebruiker?.Id, 0)))
            Catch
            End Try
            ' Checked after the inner block, since GoedkeurPlanAsync can return Nothing for the
            ' quote.
            If _plan Is Nothing Then
                _inhoud.Content = Kaart.CreateTextBlock(VtF($"Offerte {_id} bestaat niet (meer)."), "Muted")
                Return
            End If
            Toon()
        Catch ex As Exception
            _inhoud.Content = Kaart.CreateTextBlock(Vt("Laden lukte niet: ") & ex.Message, "Muted")
        End Try
    End Function

    ''' <summary>
    ''' Counts forward n weekdays, skipping Saturday and Sunday; the start day itself never counts.
    ''' From a Friday with n = 3 it returns the next Wednesday (Monday 1, Tuesday 2, Wednesday 3).
    ''' With n = 0 the start date is returned as is, even on a weekend.
    ''' </summary>
    Private Shared Function Werkdagen(vanaf As Date, n As Integer) As Date
        Dim d = vanaf
        While n > 0
            d = d.AddDays(1)
            If d.DayOfWeek <> DayOfWeek.Saturday AndAlso d.DayOfWeek <> DayOfWeek.Sunday Then n -= 1
        End While
        Return d
    End Function

    ''' <summary>
    ''' Reads a quantity box as a number. Dots become commas before parsing with nl-BE, so "2.5" and
    ''' "2,5" both give 2.5. Empty or unparseable text gives 0, which every caller treats as nothing
    ''' to order.
    ''' </summary>
    Private Shared Function Getal(t As TextBox) As Double
        Dim v As Double
        If Not Double.TryParse((If(t.Text, "")).Trim().Replace(".", ","),
                               Globalization.NumberStyles.Float, Be, v) Then Return 0
        Return v
    End Function

    ''' <summary>
    ''' Builds one step as a checkbox whose content holds the bold title, the optional muted
    ''' explanation and an optional extra control. A step that cannot run (kan False) is disabled,
    ''' unticked and greyed whatever aan says. Both tuple items are the same CheckBox: callers keep
    ''' Item1 to read the choice and add Item2 to the panel.
    ''' </summary>
    Private Shared Function Stap(titel As String, uitleg As String, aan As Boolean, kan As Boolean,
                                 Optional extra As Control = Nothing) As (CheckBox, Control)
        Dim vink As New CheckBox With {.IsChecked = aan AndAlso kan, .IsEnabled = kan,
                                       .VerticalAlignment = Avalonia.Layout.VerticalAlignment.Top}
        Dim tekst As New StackPanel With {.Spacing = 2}
        tekst.Children.Add(New TextBlock With {.Text = titel, .FontWeight = Avalonia.Media.FontWeight.SemiBold,
                                               .TextWrapping = TextWrapping.Wrap,
                                               .Foreground = Thema.Borstel(If(kan, "#1F2937", "#6B7280"))})
        If uitleg <> "" Then
            Dim u = Kaart.CreateTextBlock(uitleg, "Muted")
            u.TextWrapping = TextWrapping.Wrap
            tekst.Children.Add(u)
        End If
        If extra IsNot Nothing Then tekst.Children.Add(extra)
        vink.Content = tekst
        Return (vink, vink)
    End Function

    ''' <summary>
    ''' Detaches a control from the Panel, Decorator or ContentControl that holds it, so Toon can
    ''' place it under a new parent when rebuilding; an Avalonia control can have only one parent.
    ''' Other parent types, and a control with no parent, are left as they are.
    ''' </summary>
    Private Shared Sub Los(c As Control)
        Select Case True
            Case TypeOf c.Parent Is Panel
                DirectCast(c.Parent, Panel).Children.Remove(c)
            Case TypeOf c.Parent Is Decorator
                DirectCast(c.Parent, Decorator).Child = Nothing
            Case TypeOf c.Parent Is ContentControl
                DirectCast(c.Parent, ContentControl).Content = Nothing
        End Select
    End Sub

    ''' <summary>Zonder werkvoorbereiding moet die mee aangevinkt staan zodra
    ''' er gereserveerd of besteld wordt.</summary>
    Private Sub WvNodig()
        ' Nothing to enforce before Toon has built the checkboxes, or when a work preparation
        ' already exists.
        If _wv Is Nothing OrElse _plan.Werkvoorbereiding <> "" Then Return
        ' Only ever ticks the step and never unticks it, so the user can still turn it off. In
        ' that case UitvoerenAsync reports reserving and ordering as not done, because there is no
        ' work preparation.
        If _reserveren.IsChecked.GetValueOrDefault() OrElse Not _bestelNiets.IsChecked.GetValueOrDefault() Then _wv.IsChecked = True
    End Sub

    ''' <summary>Bij 'enkel wat niet op voorraad is' / 'alles bestellen' vult
    ''' elke lijn zijn (nog te bestellen) aantal en vinkt ze aan; met
    ''' 'niets bestellen' alles leeg.</summary>
    Private Sub BestelAantallen()
        ' Returns early when called before Toon has created the radio buttons.
        If _bestelTekort Is Nothing Then Return
        For Each r In _rijen
            ' Chooses the base quantity per mode: 0 for niets, Nodig for alles, and in the
            ' shortage mode Tekort on stock articles but Nodig on non-stock articles. What was
            ' already ordered is then subtracted and the result floored at 0. Example: Nodig 10,
            ' Tekort 4 and AlBesteld 1 on a stock article give 3 in shortage mode and 9 in alles
            ' mode.
            Dim aantal = If(_bestelNiets.IsChecked.GetValueOrDefault(), 0,
                            If(_bestelAlles.IsChecked.GetValueOrDefault(), r.Materiaal.Nodig,
                               If(r.Materiaal.IsVoorraadartikel, r.Materiaal.Tekort, r.Materiaal.Nodig)))
            aantal = Math.Max(0, aantal - r.Materiaal.AlBesteld)
            ' Zero shows as an empty box. Setting Text fires TextChanged, which reruns
            ' Samenvatting for each row.
            r.Aantal.Text = If(aantal = 0, "", aantal.ToString("0.##", Be))
            ' Lines without any supplier are never ticked, since Bestelling needs a selected
            ' LeverancierPrijs.
            r.Kies.IsChecked = aantal > 0 AndAlso r.Materiaal.Leveranciers.Count > 0
        Next
        ' One final refresh after all rows are set.
        Samenvatting()
    End Sub

    ''' <summary>
    ''' A line is ordered only when the user may make purchase orders, and it is ticked, has a
    ''' quantity above 0 and has a LeverancierPrijs selected.
    ''' </summary>
    Private Function Bestelling() As List(Of (Rij As MateriaalRij, Aantal As Double, Lev As LeverancierPrijs))
        ' Quantities are parsed by Getal, so a box whose text does not parse counts as 0 and its
        ' line is left out.
        Return _rijen.Where(Function(r) _diensten.Mag(35, Toegang.Bewerken) AndAlso r.Kies.IsChecked.GetValueOrDefault() AndAlso Getal(r.Aantal) > 0 AndAlso
                   TypeOf r.Lev.SelectedItem Is LeverancierPrijs) _
            .Select(Function(r) (r, Getal(r.Aantal), CType(r.Lev.SelectedItem, LeverancierPrijs))).ToList()
    End Function

    ''' <summary>
    ''' Refreshes each row's amount and the summary line under the grid. It runs whenever a row
    ''' checkbox, quantity or supplier changes.
    ''' </summary>
    Private Sub Samenvatting()
        ' Met verborgen aankoopprijzen blijven de bedragen leeg.
        Dim verborgen = _diensten.AankoopprijzenVerborgen
        For Each r In _rijen
            Dim lev = TryCast(r.Lev.SelectedItem, LeverancierPrijs)
            ' The price falls back to the article's own Kostprijs when no supplier is selected or
            ' the supplier price is 0. The per-supplier totals below use the same rule.
            Dim kost = If(lev IsNot Nothing AndAlso lev.Kostprijs <> 0, lev.Kostprijs, r.Materiaal.Kostprijs)
            ' Amounts appear only for ticked rows with a positive quantity.
            r.Bedrag.Text = If(Not verborgen AndAlso r.Kies.IsChecked.GetValueOrDefault() AndAlso Getal(r.Aantal) > 0,
                               Fmt.Euro(Getal(r.Aantal) * kost), "")
        Next
        ' Supplier Id decides the purchase orders: one per distinct supplier among the lines
        ' Bestelling returns. Example: two lines at supplier A and one at B give "2
        ' bestelbon(nen)", then A with 2 lines and B with 1 line, each with its summed cost unless
        ' purchase prices are hidden.
        Dim bestelLijnen = Bestelling()
        ' Counts rows that have a quantity but no known supplier, whether or not they are ticked,
        ' so the user can be pointed to the article card.
        Dim zonderLev = _rijen.Where(Function(r) Getal(r.Aantal) > 0 AndAlso r.Materiaal.Leveranciers.Count = 0).Count()
        _samenvatting.Text =
            If(bestelLijnen.Count <> 0,
               VtF($"{bestelLijnen.Select(Function(x) x.Lev.Id).Distinct().Count()} bestelbon(nen): ") &
               String.Join(" · ", bestelLijnen.GroupBy(Function(x) x.Lev.Id).Select(
                    Function(g) VtF($"{g.First().Lev.Naam} ({g.Count()} lijn{VerkoopTaal.PluralSuffix(g.Count(), "en")}") &
                    If(verborgen, ")", $", {Fmt.Euro(g.Sum(Function(x) x.Aantal * If(x.Lev.Kostprijs <> 0, x.Lev.Kostprijs, x.Rij.Materiaal.Kostprijs)))})"))),
               "Er wordt niets besteld.") &
            If(zonderLev > 0,
               VtF($" — {zonderLev} artikel{VerkoopTaal.PluralSuffix(zonderLev, "s")} zonder leverancier: vul de leverancier aan in de artikelfiche."),
               "")
    End Sub

    ''' <summary>
    ''' Appends one result line: a green tick or red cross, the text and optionally a button. The
    ''' button is added only when both a label and a view factory are given. The factory runs only
    ''' on click, so the target view is built at that moment, and GaMetTerug receives this screen to
    ''' return to.
    ''' </summary>
    Private Sub Resultaat(ok As Boolean, tekst As String, Optional knop As String = Nothing,
                          Optional naar As Func(Of Control) = Nothing)
        Dim lijn As New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 8}
        lijn.Children.Add(New TextBlock With {.Text = If(ok, "✓", "✕"),
                                         .FontWeight = Avalonia.Media.FontWeight.Bold,
                                         .Foreground = Thema.Borstel(If(ok, "#1E6B3A", "#C53030")),
                                         .VerticalAlignment = Avalonia.Layout.VerticalAlignment.Center})
        lijn.Children.Add(New TextBlock With {.Text = tekst, .TextWrapping = TextWrapping.Wrap,
                                              .VerticalAlignment = Avalonia.Layout.VerticalAlignment.Center,
                                              .MaxWidth = 900})
        If knop IsNot Nothing AndAlso naar IsNot Nothing Then
            Dim b As New Button With {.Content = knop, .Padding = New Thickness(8, 2)}
            b.Classes.Add("Secondary")
            AddHandler b.Click, Sub(s, e) _diensten.GaMetTerug(naar, Me)
            lijn.Children.Add(b)
        End If
        _resultaat.Children.Add(lijn)
    End Sub

    ''' <summary>
    ''' Builds the whole screen from _plan. It runs once after loading and again after each
    ''' execution, so it first detaches the three controls that survive rebuilds, and it clears
    ''' _rijen before refilling it. Steps for things that already exist, or that the user lacks
    ''' permission for, are created disabled and unticked.
    ''' </summary>
    Private Sub Toon()
        Los(_melding)
        Los(_samenvatting)
        Los(_resultaat)
        Dim p = _plan
        ' The same permission that Bestelling checks; here it greys out the ordering options.
        Dim mogen As Boolean = _diensten.Mag(35, Toegang.Bewerken)
        Dim terug As New Button With {.Content = "← Offerte", .VerticalAlignment = Avalonia.Layout.VerticalAlignment.Top,
                                      .Margin = New Thickness(0, 0, 12, 0)}
        terug.Classes.Add("Terug")
        ' The back button replaces this screen with a fresh quote view.
        AddHandler terug.Click, Sub(s, e) _diensten.Ga(New OfferteView(_diensten, _id, False))
        Dim kop As New StackPanel With {.Spacing = 4}
        kop.Children.Add(Kaart.CreateTextBlock(VtF($"Offerte {p.OfferteId} goedgekeurd"), "PageTitle"))
        kop.Children.Add(Kaart.CreateTextBlock(VtF($"{p.Klant} · {p.Omschrijving} · {Fmt.Euro(p.Totaal)} excl. btw"),
                                 "PageSubtitle"))
        _uitvoeren = New Button With {.Content = "Uitvoeren", .VerticalAlignment = Avalonia.Layout.VerticalAlignment.Top}
        _uitvoeren.Classes.Add("Primary")
        ' UitvoerenAsync disables this button while it runs.
        AddHandler _uitvoeren.Click, Async Sub(s, e) Await UitvoerenAsync(True)
        Dim rand As New Grid() With {.ColumnDefinitions = New ColumnDefinitions("Auto,*,Auto"),
                                     .Margin = New Thickness(0, 0, 0, 10)}
        rand.Children.Add(terug)
        Grid.SetColumn(kop, 1)
        rand.Children.Add(kop)
        Grid.SetColumn(_uitvoeren, 2)
        rand.Children.Add(_uitvoeren)
        ' De stappen.
        Dim stappen As New StackPanel With {.Spacing = 10}
        ' Ticked and enabled only while the quote is not yet approved.
        Dim sGoed = Stap(If(p.Goedgekeurd, "Offerte is goedgekeurd", "Offerte als goedgekeurd zetten"),
                         "", True, Not p.Goedgekeurd)
        _goedkeuren = sGoed.Item1
        stappen.Children.Add(sGoed.Item2)
        ' The title covers three cases: no dossier yet, a dossier where the customer is already
        ' requester (step disabled), or a dossier where the customer still has to be added.
        Dim sDossier = Stap(If(p.DossierId = "",
                               VtF($"Dossier maken met {p.Klant} als aanvrager"),
                               If(p.KlantIsAanvrager,
                               VtF($"Dossier {p.DossierId} ({p.Klant} is aanvrager)"),
                               VtF($"{p.Klant} toevoegen als aanvrager van dossier {p.DossierId}"))),
                            "De offerte wordt aan die aanvrager gekoppeld.",
                            True, p.DossierId = "" OrElse Not p.KlantIsAanvrager)
        _dossier = sDossier.Item1
        stappen.Children.Add(sDossier.Item2)
        Dim sProject = Stap(If(p.ProjectId = "", "Project maken", VtF($"Project {p.ProjectId}")),
                            If(p.ProjectId = "", "Met de offerte als basisofferte en het dossier.", ""),
                            True, p.ProjectId = "" AndAlso _diensten.Mag(38, Toegang.Bewerken))
        _project = sProject.Item1
        stappen.Children.Add(sProject.Item2)
        ' De werknemer die als projectleider het project krijgt én die
        ' later de taak (en dus het ticket) krijgt.
        Dim namen As List(Of String) = _taakKeuzes.Gebruikers.Select(Function(u) u.Naam).ToList()
        _leiderKeuze = New ComboBox With {.ItemsSource = namen, .Width = 260, .Margin = New Thickness(0, 0, 8, 0),
                                          .PlaceholderText = "kies de projectleider",
                                          .SelectedIndex = _taakKeuzes.Gebruikers.FindIndex(Function(u) u.Id = _leiderStandaard)}
        _leiderTegen = New CalendarDatePicker With {
            .SelectedDateFormat = CalendarDatePickerFormat.Short,
            .Watermark = "tegen", .Width = 150, .SelectedDate = Werkdagen(Date.Today, 3)}
        ToolTip.SetTip(_leiderTegen, "Tegen wanneer (einddatum van het ticket)")
        _leiderTekst = New TextBox With {.Text = VtF($"Starten met project: {p.Omschrijving}"),
                                         .Width = 560, .HorizontalAlignment = Avalonia.Layout.HorizontalAlignment.Left}
        Dim keuze As New StackPanel With {.Orientation = Orientation.Horizontal, .Margin = New Thickness(0, 4, 0, 0)}
        keuze.Children.Add(_leiderKeuze)
        keuze.Children.Add(_leiderTegen)
        Dim uitleg As New StackPanel With {.Spacing = 6}
        uitleg.Children.Add(keuze)
        uitleg.Children.Add(_leiderTekst)
        ' Needs the task permission and at least one user to choose from; otherwise the step is
        ' disabled.
        Dim sLeider = Stap("Projectleider verwittigen: taak (ticket) en chatbericht",
                           "De projectleider komt in het project, krijgt een taak (een ticket, " &
                           "ook in TALTENIX) en een chatbericht in de ERP.",
                           True, _diensten.Mag(93, Toegang.Bewerken) AndAlso _taakKeuzes.Gebruikers.Count > 0, uitleg)
        _leider = sLeider.Item1
        stappen.Children.Add(sLeider.Item2)
        Dim allePosten As New RadioButton With {.Content = "alle posten met titels", .GroupName = "vorm",
                                                .IsChecked = True, .Margin = New Thickness(0, 0, 12, 0)}
        ' Math.Max shows at least 1 in the label, even when the plan reports no titles.
        _perTitel = New RadioButton With {.Content = VtF($"één lijn per titel ({Math.Max(1, p.Titels)})"),
                                          .GroupName = "vorm"}
        Dim soorten As New WrapPanel()
        soorten.Children.Add(allePosten)
        soorten.Children.Add(_perTitel)
        _lever = New CalendarDatePicker With {
            .SelectedDateFormat = CalendarDatePickerFormat.Short,
            .Watermark = "leverdatum", .Width = 150, .Margin = New Thickness(0, 0, 8, 0)}
        _refKlant = New TextBox With {.Watermark = "referentie van de klant (bestelbon)", .Width = 260}
        Dim rijOrder As New StackPanel With {.Orientation = Orientation.Horizontal,
                                             .Margin = New Thickness(0, 4, 0, 0)}
        rijOrder.Children.Add(_lever)
        rijOrder.Children.Add(_refKlant)
        Dim optieOrder As New StackPanel With {.Spacing = 4}
        optieOrder.Children.Add(soorten)
        optieOrder.Children.Add(rijOrder)
        Dim sOrder = Stap(If(p.Orderbevestiging = "", "Orderbevestiging maken",
                             VtF($"Orderbevestiging {p.Orderbevestiging}")),
                          If(p.Orderbevestiging = "", VtF($"{p.Posten} goedgekeurde posten."), ""),
                          True, p.Orderbevestiging = "" AndAlso _diensten.Mag(36, Toegang.Bewerken),
                          If(p.Orderbevestiging = "", optieOrder, Nothing))
        _order = sOrder.Item1
        stappen.Children.Add(sOrder.Item2)
        Dim sWv = Stap(If(p.Werkvoorbereiding = "", "Werkvoorbereiding (materiaallijst)",
                          VtF($"Werkvoorbereiding {p.Werkvoorbereiding}")),
                       If(p.Werkvoorbereiding = "",
                          VtF($"{p.Materialen.Count} artikels: de elementen opgesplitst in hun materialen. Nodig om te reserveren en te bestellen."), ""),
                       True, p.Werkvoorbereiding = "" AndAlso _diensten.Mag(89, Toegang.Bewerken))
        _wv = sWv.Item1
        stappen.Children.Add(sWv.Item2)
        ' Only stock articles with free stock count. When there are none, the reserve step is
        ' unticked and disabled, so UitvoerenAsync skips it.
        Dim voorraad = p.Materialen.Where(Function(m) m.IsVoorraadartikel AndAlso m.Vrij > 0).Count()
        Dim sRes = Stap("Reserveren wat op voorraad is",
                        If(voorraad = 0, "Niets van deze artikels ligt vrij op voorraad.",
                           VtF($"{voorraad} artikel{VerkoopTaal.PluralSuffix(voorraad, "s")} (deels) vrij op voorraad: opzij leggen voor het project (14 dagen).")),
                        voorraad > 0, voorraad > 0)
        _reserveren = sRes.Item1
        stappen.Children.Add(sRes.Item2)
        _bestelTekort = New RadioButton With {.Content = "enkel wat niet (genoeg) op voorraad is",
                                          .GroupName = "bestel", .IsChecked = True, .Margin = New Thickness(0, 0, 12, 0)}
        _bestelAlles = New RadioButton With {.Content = "alles bestellen", .GroupName = "bestel",
                                     .Margin = New Thickness(0, 0, 12, 0)}
        _bestelNiets = New RadioButton With {.Content = "niets bestellen", .GroupName = "bestel"}
        Dim bestelSoort As New WrapPanel()
        bestelSoort.Children.Add(_bestelTekort)
        bestelSoort.Children.Add(_bestelAlles)
        bestelSoort.Children.Add(_bestelNiets)
        ' Each change of order mode refills the quantities. IsCheckedChanged fires on both the
        ' newly checked and the unchecked button, so the refill can run twice with the same
        ' outcome.
        For Each rb In New RadioButton() {_bestelTekort, _bestelAlles, _bestelNiets}
            AddHandler rb.IsCheckedChanged, Sub(s, e) BestelAantallen()
        Next
        Dim bestelBon As New StackPanel With {.Spacing = 2}
        bestelBon.Children.Add(New TextBlock With {.Text = "Bestelbonnen maken (per leverancier)",
                                                   .FontWeight = Avalonia.Media.FontWeight.SemiBold})
        bestelBon.Children.Add(Kaart.CreateTextBlock(
            "Ze worden gemaakt, niet gemaild: nakijken en versturen doe je op de bestelbon.", "Muted"))
        bestelBon.Children.Add(bestelSoort)
        ' The order section has no checkbox of its own. It is disabled without permission or
        ' without materials, and what gets ordered follows from the ticked grid rows.
        bestelBon.IsEnabled = mogen AndAlso p.Materialen.Count > 0
        bestelBon.Margin = New Thickness(28, 0, 0, 0)
        stappen.Children.Add(bestelBon)
        _mailNakijken = New RadioButton With {.Content = "eerst nakijken", .GroupName = "mail",
                                              .IsChecked = True, .Margin = New Thickness(0, 0, 12, 0)}
        Dim mailModus As New RadioButton With {.Content = "meteen versturen", .GroupName = "mail"}
        Dim mailSoort As New WrapPanel()
        mailSoort.Children.Add(_mailNakijken)
        mailSoort.Children.Add(mailModus)
        Dim sMail = Stap(
            VtF($"Klant mailen: bedankt voor de goedkeuring, met de orderbevestiging (PDF)"),
            If(p.KlantEmail = "",
               "De klant heeft geen e-mailadres: vul het aan bij de offerte of de klant.",
               VtF($"Naar {p.KlantEmail}. De tekst stel je in bij de mailteksten (Orderbevestiging).")),
            p.KlantEmail <> "", p.KlantEmail <> "", mailSoort)
        _mail = sMail.Item1
        stappen.Children.Add(sMail.Item2)
        ' Zolang er geen werkvoorbereiding is, hangt al wat erop volgt
        ' er wél van af: reserveren en bestellen gaan via de materialen.
        AddHandler _reserveren.IsCheckedChanged, Sub(s, e) WvNodig()
        For Each rb In New RadioButton() {_bestelTekort, _bestelAlles, _bestelNiets}
            AddHandler rb.IsCheckedChanged, Sub(s, e) WvNodig()
        Next
        ' De materialen: eerst wat tekort is, dan de rest, met per lijn
        ' het aantal en de leverancier (standaard de eerste die te
        ' bestellen is).
        Dim matenKaart As New StackPanel With {.Margin = New Thickness(0, 0, 18, 0)}
        ' One column layout shared by the header and every row so the cells line up: tick, code,
        ' description, needed, free, status, order quantity, supplier and amount.
        Dim kolommen = "28,120,*,70,90,110,90,220,100"
        Dim tab As New Grid() With {.ColumnDefinitions = New ColumnDefinitions(kolommen)}
        Dim kopjes = {"", "Code", "Omschrijving", "Nodig", "Vrij", "Voorraad", "Bestellen",
                      "Leverancier", "Bedrag"}
        ' Starts at 1 because column 0 holds the row checkboxes and has no header. The numeric
        ' columns are right-aligned.
        For k = 1 To kopjes.Length - 1
            Dim h = Kaart.CreateTextBlock(kopjes(k), "FieldLabel")
            If k = 3 OrElse k = 4 OrElse k = 6 OrElse k = 8 Then _
                h.HorizontalAlignment = Avalonia.Layout.HorizontalAlignment.Right
            If k = 5 Then h.Margin = New Thickness(10, 0, 0, 0)
            If k = 6 Then h.Margin = New Thickness(0, 0, 8, 0)
            If k = 7 Then h.Margin = New Thickness(4, 0, 0, 0)
            Grid.SetColumn(h, k)
            tab.Children.Add(h)
        Next
        matenKaart.Children.Add(tab)
        _rijen.Clear()
        ' Rows with a shortage come first, then the rest, each group sorted by code.
        For Each m In p.Materialen.OrderBy(Function(x) If(x.Tekort > 0, 0, 1)).ThenBy(Function(x) x.Code)
            Dim r = New Grid() With {.ColumnDefinitions = New ColumnDefinitions(kolommen),
                                     .Margin = New Thickness(0, 2)}
            Dim rij As New MateriaalRij With {.Materiaal = m, .Kies = New CheckBox()}
            rij.Aantal = New TextBox With {.HorizontalContentAlignment = Avalonia.Layout.HorizontalAlignment.Right,
                                           .Margin = New Thickness(6, 0)}
            ' The default supplier is the first one marked TeBestellen, else the first in the
            ' list. With no suppliers the box stays empty and the row cannot be ordered.
            Dim lev = New ComboBox With {.ItemsSource = m.Leveranciers,
                                         .HorizontalAlignment = Avalonia.Layout.HorizontalAlignment.Stretch,
                                         .PlaceholderText = "geen leverancier",
                                         .SelectedItem = If(m.Leveranciers.FirstOrDefault(Function(x) x.TeBestellen),
                                                            m.Leveranciers.FirstOrDefault())}
            rij.Lev = lev
            rij.Bedrag = New TextBlock With {.HorizontalAlignment = Avalonia.Layout.HorizontalAlignment.Right,
                                            .VerticalAlignment = Avalonia.Layout.VerticalAlignment.Center}
            ' Picks the status pill as (background, foreground, label). The checks run in order
            ' and the first match wins: fully ordered, fully reserved, non-stock article, enough
            ' free stock, some free stock, none. The 0.0001 tolerance absorbs rounding, so
            ' AlBesteld 4.99995 against Nodig 5 counts as ordered. Example: a stock article with
            ' Nodig 5, Vrij 2 and nothing ordered or reserved shows "deels".
            Dim toestand = If(m.AlBesteld >= m.Nodig - 0.0001, ("#DCE9FB", "#1E4F99", "besteld"),
                              If(m.AlGereserveerd >= m.Nodig - 0.0001, ("#DCE9FB", "#1E4F99", "gereserveerd"),
                                 If(Not m.IsVoorraadartikel, ("#F3F4F6", "#4B5563", "geen voorraad"),
                                    If(m.Vrij >= m.Nodig, ("#DFF3E4", "#1E6B3A", "op voorraad"),
                                       If(m.Vrij > 0, ("#FDEBD3", "#8A5300", "deels"),
                                          ("#FCE3E3", "#9B2C2C", "niet op voorraad"))))))
            Dim pil As New Border With {.Background = Thema.Borstel(toestand.Item1), .CornerRadius = New CornerRadius(4),
                                        .Padding = New Thickness(6, 2), .HorizontalAlignment = Avalonia.Layout.HorizontalAlignment.Left,
                                        .VerticalAlignment = Avalonia.Layout.VerticalAlignment.Center,
                                        .Child = New TextBlock With {.Text = toestand.Item3, .FontSize = 11.5,
                                                                      .Foreground = Thema.Borstel(toestand.Item2)}}
            ' Places a cell in column k of the current row grid, vertically centred.
            Dim rijDef = Sub(c As Control, k As Integer)
                             c.VerticalAlignment = Avalonia.Layout.VerticalAlignment.Center
                             Grid.SetColumn(c, k)
                             r.Children.Add(c)
                         End Sub
            rijDef(rij.Kies, 0)
            Dim code = Kaart.CreateTextBlock(m.Code, "Muted")
            code.TextTrimming = TextTrimming.CharacterEllipsis
            rijDef(code, 1)
            Dim oms = New TextBlock With {.Text = m.Omschrijving, .TextTrimming = TextTrimming.CharacterEllipsis}
            ToolTip.SetTip(oms, m.Omschrijving)
            rijDef(oms, 2)
            Dim nodig = New TextBlock With {.Text = $"{m.Nodig.ToString("0.##", Be)} {m.Eenheid}",
                                            .HorizontalAlignment = Avalonia.Layout.HorizontalAlignment.Right}
            rijDef(nodig, 3)
            Dim vrij = New TextBlock With {.Text = If(m.IsVoorraadartikel, m.Vrij.ToString("0.##", Be), "—"),
                                            .HorizontalAlignment = Avalonia.Layout.HorizontalAlignment.Right}
            ' The tooltip explains a free amount that is lower than the stock because part of it
            ' is reserved for other documents.
            If m.GereserveerdAnders > 0 Then _
                ToolTip.SetTip(vrij, VtF($"{m.OpVoorraad.ToString("0.##", Be)} op voorraad, {m.GereserveerdAnders.ToString("0.##", Be)} al gereserveerd voor andere documenten"))
            rijDef(vrij, 4)
            pil.Margin = New Thickness(10, 0, 0, 0)
            rijDef(pil, 5)
            rijDef(rij.Aantal, 6)
            rijDef(rij.Lev, 7)
            rijDef(rij.Bedrag, 8)
            ' Any change in a row refreshes the amounts and the summary.
            AddHandler rij.Kies.IsCheckedChanged, Sub(s, e) Samenvatting()
            AddHandler rij.Aantal.TextChanged, Sub(s, e) Samenvatting()
            AddHandler rij.Lev.SelectionChanged, Sub(s, e) Samenvatting()
            _rijen.Add(rij)
            matenKaart.Children.Add(r)
        Next
        ' Fills the default quantities for the preselected shortage mode, now that all rows exist.
        BestelAantallen()
        Dim inhoud As New StackPanel With {.Spacing = 10}
        inhoud.Children.Add(rand)
        _melding.TextWrapping = TextWrapping.Wrap
        inhoud.Children.Add(Ouder.Los(_melding))
        inhoud.Children.Add(Projectoverzicht.Kaartje("Actieplan",
                                                     "Zet uit wat je (nog) niet wil. Wat al bestaat, staat grijs.", stappen))
        ' Materialen — de artikels met wat ze kosten (aan te passen per
        ' lijn), daaronder wat nog te regelen valt en wat het kost.
        If p.Materialen.Count > 0 Then
            Dim materialen As New StackPanel With {.Spacing = 8}
            materialen.Children.Add(New ScrollViewer With {.Content = matenKaart, .MaxHeight = 520})
            materialen.Children.Add(Ouder.Los(_samenvatting))
            inhoud.Children.Add(
                Projectoverzicht.Kaartje("Materialen",
                "Wat nodig is, wat vrij op voorraad ligt, en wat besteld wordt bij welke leverancier." &
                " Aantallen en leveranciers kan je per lijn aanpassen.",
                materialen))
        End If
        inhoud.Children.Add(Projectoverzicht.Kaartje("Resultaat", "", _resultaat))
        ' Placeholder shown until the first run; UitvoerenAsync clears it.
        _resultaat.Children.Add(Kaart.CreateTextBlock("Nog niets uitgevoerd.", "Muted"))
        _inhoud.Content = New ScrollViewer With {.Content = inhoud}
        ' Applies the work preparation dependency to the initial defaults, for example when
        ' reserving starts ticked.
        WvNodig()
    End Sub

    ''' <summary>
    ''' Runs the plan without the confirmation dialog and without mail, and returns the result lines
    ''' as text, one per line. Each line joins its TextBlocks with spaces, as in "✓ Offerte
    ''' goedgekeurd."; button captions are not TextBlocks and are left out.
    ''' </summary>
    Friend Async Function ProefUitvoerenAsync() As Task(Of String)
        _mail.IsChecked = False
        Await UitvoerenAsync(False)
        Return String.Join(Environment.NewLine,
                           _resultaat.Children.OfType(Of StackPanel)().Select(
                               Function(r) String.Join(" ", r.Children.OfType(Of TextBlock)().Select(Function(t) t.Text))))
    End Function

    ''' <summary>Voert de aangevinkte stappen uit, na bevestiging als vragen
    ''' aanstaat; elk resultaat komt als regel in de resultaatkaart.</summary>
    Private Async Function UitvoerenAsync(Optional vragen As Boolean = True) As Task
        Dim p = _plan
        ' The order lines are read before the dialog, so the count asked about is the count that
        ' gets ordered.
        Dim bestelLijnen = Bestelling()
        ' Any answer other than 1 from the dialog cancels the whole run before anything is made.
        If vragen AndAlso Await Dialoog.VraagAsync(Me, "Uitvoeren",
                        Vt("Alles wat aangevinkt is, wordt nu gemaakt") &
                        If(bestelLijnen.Count > 0,
                           VtF($", ook {bestelLijnen.Select(Function(x) x.Lev.Id).Distinct().Count()} bestelbon(nen)"),
                           "") &
                        Vt(". Verder?"),
                        "Annuleren", "Uitvoeren") <> 1 Then Return
        _uitvoeren.IsEnabled = False
        _resultaat.Children.Clear()
        ' These start from the plan and are replaced by newly made documents. This is why the
        ' steps run in this order: the leader task gets a new project, reserving and ordering use
        ' a new work preparation, and the mail uses a new order confirmation.
        Dim orderId As String = p.Orderbevestiging, wvId As String = p.Werkvoorbereiding,
            projectId As String = p.ProjectId, dossierId As String = p.DossierId
        ' Set when the project, order confirmation or work preparation fails. Every later step is
        ' then skipped.
        Dim misging As Boolean = False
        Try
            ' De offerte goedkeuren.
            If _goedkeuren.IsEnabled AndAlso _goedkeuren.IsChecked.GetValueOrDefault() Then
                Await _diensten.Orderbevestigingen.OfferteGoedkeurenAsync(_id)
                Resultaat(True, "Offerte goedgekeurd.")
            End If
            ' Het dossier (en de klant als aanvrager).
            If _dossier.IsEnabled AndAlso _dossier.IsChecked.GetValueOrDefault() Then
                ' Item1 is the dossier Id. Item2 is an optional message that replaces the default
                ' text, after its first letter is capitalised and a period is added. An empty Id
                ' is reported as a failure, without a button.
                Dim dossierUit = Await _diensten.Orderbevestigingen.DossierVoorOfferteAsync(_id, True)
                dossierId = dossierUit.Item1
                ' A fixed copy for the lambda, which VB captures by variable, so the button opens
                ' the dossier made at this point.
                Dim nieuwDossier = dossierId
                Resultaat(dossierId <> "",
                          If(dossierUit.Item2 <> "",
                             Char.ToUpper(dossierUit.Item2(0)) & dossierUit.Item2.Substring(1) & ".",
                             VtF($"Dossier {dossierId}.")),
                          If(dossierId <> "", "Dossier", Nothing),
                          Function() New DossierView(_diensten, nieuwDossier))
            End If
            ' Het project, met deze offerte als basisofferte.
            If _project.IsEnabled AndAlso _project.IsChecked.GetValueOrDefault() Then
                Try
                    projectId = Await _diensten.Offertes.NaarProjectAsync(_id)
                    Dim nieuwProject = projectId
                    Resultaat(True, VtF($"Project {projectId} gemaakt."),
                              "Project", Function() New ProjectFicheView(_diensten, nieuwProject, Nothing))
                Catch ex As InvalidOperationException
                    Resultaat(False, Vt("Project niet gemaakt: ") & ex.Message)
                    misging = True
                End Try
            End If
            ' De projectleider krijgt een taak (ticket) en een chatbericht.
            If Not misging AndAlso _leider IsNot Nothing AndAlso _leider.IsEnabled AndAlso
               _leider.IsChecked.GetValueOrDefault() Then
                ' Receives the possibly new project and dossier ids.
                Await ProjectleiderAsync(projectId, dossierId)
            End If
            ' De orderbevestiging, de werkvoorbereiding, de reservering en
            ' de bestelbonnen.
            If Not misging AndAlso _order.IsEnabled AndAlso _order.IsChecked.GetValueOrDefault() Then
                ' Dossier and project creation are switched off here because the earlier steps
                ' handle them. Approval is passed along from the approve checkbox.
                Dim uit = Await _diensten.Orderbevestigingen.UitOfferteAsync(_id,
                               New DoorboekOpties With {.ArtikelnrDoorboeken = OfferteOpties.Lees("TransferCallId"),
                                                        .PerTitel = _perTitel.IsChecked.GetValueOrDefault(), .DossierMaken = False,
                                                        .ProjectMaken = False, .Goedkeuren = _goedkeuren.IsChecked.GetValueOrDefault(),
                                                        .Leverdatum = _lever.SelectedDate,
                                                        .ReferentieKlant = If(_refKlant.Text, "").Trim()})
                If uit.Fout <> "" Then
                    Resultaat(False, Vt("Orderbevestiging niet gemaakt: ") & uit.Fout)
                    misging = True
                Else
                    orderId = uit.Nummer
                    Dim nieuweOrder = orderId
                    Resultaat(True, VtF($"Orderbevestiging {orderId} gemaakt ({uit.Lijnen} lijnen)."),
                      "Orderbevestiging", Function() VerkoopdocumentView.Orderbevestiging(_diensten, nieuweOrder))
                End If
            End If
            If Not misging AndAlso _wv.IsEnabled AndAlso _wv.IsChecked.GetValueOrDefault() Then
                ' Made with Materiaallijst set, the material list that reserving and ordering work
                ' from.
                Dim uitWv = Await _diensten.Werkvoorbereidingen.UitOfferteAsync(_id,
                                New DoorboekOpties With {.ArtikelnrDoorboeken = OfferteOpties.Lees("TransferCallId"), .Materiaallijst = True,
                                                         .DossierMaken = False, .ProjectMaken = False, .Goedkeuren = False,
                                                         .Leverdatum = _lever.SelectedDate,
                                                         .ReferentieKlant = If(_refKlant.Text, "").Trim()})
                If uitWv.Fout <> "" Then
                    Resultaat(False, Vt("Werkvoorbereiding niet gemaakt: ") & uitWv.Fout)
                    misging = True
                Else
                    wvId = uitWv.Nummer
                    Dim nieuweWv = wvId
                    Resultaat(True, VtF($"Werkvoorbereiding {wvId} gemaakt ({uitWv.Lijnen - 1} lijnen)."),
                          "Werkvoorbereiding", Function() VerkoopdocumentView.Werkvoorbereiding(_diensten, nieuweWv))
                End If
            End If
            ' Only IsChecked is tested here, since the reserve checkbox is disabled only when it
            ' is also unticked.
            If Not misging AndAlso _reserveren.IsChecked.GetValueOrDefault() Then
                If wvId = "" Then
                    Resultaat(False, "Niet gereserveerd: er is geen werkvoorbereiding.")
                Else
                    Dim r = Await _diensten.Werkvoorbereidingen.ReserverenAsync(wvId, True)
                    ' The third item carries the error text, and Item1 counts the reserved
                    ' articles.
                    Resultaat(r.Item3 = Vt(""), If(r.Item3 <> "", "Niet gereserveerd: " & r.Item3,
                     VtF($"{r.Item1} artikel{VerkoopTaal.PluralSuffix(r.Item1, "s")} gereserveerd (14 dagen).")))
                End If
            End If
            If Not misging AndAlso bestelLijnen.Count > 0 Then
                If wvId = "" Then
                    Resultaat(False, "Niet besteld: er is geen werkvoorbereiding.")
                Else
                    ' The chosen grid lines are matched by ArtId and ArtType to what the work
                    ' preparation still has to order. The quantity is capped at that line's
                    ' amount, so typing 12 against an open 9 orders 9. Unmatched lines are dropped
                    ' and counted below.
                    Dim werkvoorbereiding = Await _diensten.Werkvoorbereidingen.HaalAsync(wvId)
                    Dim artikelen = Await _diensten.Werkvoorbereidingen.TeBestellenAsync(wvId)
                    Dim lijnen As New List(Of (Artikel As TeBestellenLijn, Aantal As Double, Lev As LeverancierPrijs))()
                    For Each b In bestelLijnen
                        Dim lijn = artikelen.FirstOrDefault(Function(x) x.ArtId = b.Rij.Materiaal.ArtId AndAlso
                                                             x.ArtType = b.Rij.Materiaal.ArtType)
                        If lijn IsNot Nothing Then lijnen.Add((lijn, Math.Min(b.Aantal, lijn.Aantal), b.Lev))
                    Next
                    Dim bestellen = Await OrderUitvoeren.MaakBestelbonnenAsync(_diensten,
                                      werkvoorbereiding, _diensten.Werkvoorbereidingen, lijnen)
                    For Each nummer In bestellen.Item1
                        ' The returned text can hold more than the number. The first
                        ' space-separated part is used to open the purchase order.
                        Dim bonNr = nummer.Split(" "c)(0)
                        Resultaat(True, VtF($"Bestelbon {nummer} gemaakt (nog niet verstuurd)."),
                                  "Bestelbon", Function() New BestelbonView(_diensten, bonNr, 0, ""))
                    Next
                    ' Item2 holds the error text from making the purchase orders, if any.
                    If bestellen.Item2 <> "" Then Resultaat(False, bestellen.Item2)
                    If lijnen.Count < bestelLijnen.Count Then
                        Resultaat(False, VtF($"{bestelLijnen.Count - lijnen.Count} artikel(s) stonden al besteld op de werkvoorbereiding."))
                    End If
                End If
            End If
            ' De mail met de orderbevestiging.
            If Not misging AndAlso _mail.IsEnabled AndAlso _mail.IsChecked.GetValueOrDefault() Then
                ' Needs an order confirmation id, either from the plan or made above.
                If orderId = "" Then
                    Resultaat(False, "Geen mail: er is geen orderbevestiging.")
                Else
                    Await MailAsync(orderId)
                End If
            End If
        Catch ex As Exception
            Resultaat(False, Vt("Gestopt: ") & ex.Message)
        End Try
        _uitvoeren.IsEnabled = True
        ' Het plan opnieuw opbouwen: wat gemaakt is, staat nu grijs; de
        ' resultaatregels blijven staan.
        Dim uitgevoerd = _resultaat.Children.ToList()
        ' Reloaded so that steps done in this run show as existing and greyed.
        _plan = Await _diensten.Orderbevestigingen.GoedkeurPlanAsync(_id)
        Toon()
        _resultaat.Children.Clear()
        For Each l In uitgevoerd
            _resultaat.Children.Add(l)
        Next
    End Function

    ''' <summary>Aan de projectleider: een taak (ticket) op zijn naam en een
    ''' chatbericht. Zonder project of zonder gekozen projectleider komt er
    ''' enkel een melding in het resultaat.</summary>
    Private Async Function ProjectleiderAsync(project As String, dossier As String) As Task
        Dim index = _leiderKeuze.SelectedIndex
        ' Guards both -1 (nothing picked) and an index outside the user list.
        If index < 0 OrElse index >= _taakKeuzes.Gebruikers.Count Then
            Resultaat(False, "Geen projectleider gekozen: geen taak gemaakt.")
            Return
        End If
        If project = "" Then
            Resultaat(False, "Geen taak voor de projectleider: er is (nog) geen project.")
            Return
        End If
        Dim gekozen = _taakKeuzes.Gebruikers(index)
        ' Remembered as the default for the next time this screen opens.
        _laatsteLeider = gekozen.Id
        Dim projectleiderMelding = ""
        Try
            ' In het project zelf komt deze werknemer als projectleider;
            ' de taak krijgt hem als uitvoerder.
            If gekozen.WerknemerId <> 0 Then
                Await _diensten.Projecten.ProjectleiderAsync(project, gekozen.WerknemerId)
                projectleiderMelding = ", projectleider in het project"
            Else
                projectleiderMelding = VtF($" (niet als projectleider in het project: koppel eerst een werknemer aan {gekozen.Naam} bij Beheer › Gebruikers)")
            End If
        Catch ex As Exception
            ' A failure here only changes the note; the task is still created.
            projectleiderMelding = Vt(" (projectleider in het project zetten lukte niet: ") & ex.Message & ")"
        End Try
        ' Looks up a choice by its text, ignoring case, and gives 0 when none matches.
        Dim waardeVan = Function(lijst As List(Of Keuze), tekst As String) _
            If(lijst.FirstOrDefault(Function(k) String.Equals(k.Tekst, tekst, StringComparison.OrdinalIgnoreCase))?.Waarde, 0)
        ' The user's text forms the first line, followed by the approval line.
        Dim taak = New Taak() With
            {
                .Omschrijving = If(_leiderTekst.Text, "").Trim() & vbCrLf &
                                VtF($"Offerte {_plan.OfferteId} ({_plan.Omschrijving}) is goedgekeurd door {_plan.Klant}."),
                .Einddatum = _leiderTegen.SelectedDate,
                .ProjectId = project, .OfferteId = _plan.OfferteId, .DossierId = dossier,
                .RelatieId = _plan.RelatieId, .InternId = gekozen.Id, .Medewerker1 = TaakMelding.Kort(gekozen.Naam),
                .Status = If(_taakKeuzes.Statussen.FirstOrDefault()?.Waarde, 0),
                .Prioriteit = waardeVan(_taakKeuzes.Prioriteiten, "Medium"), .Categorie = waardeVan(_taakKeuzes.Categorieen, "Te doen")}
        ' An empty first line leaves the description starting with a line break, so a default
        ' first line is put in front. For project 42 it becomes "Starten met project 42", followed
        ' by the approval line.
        If taak.Omschrijving.StartsWith(vbCrLf) Then _
            taak.Omschrijving = VtF($"Starten met project {project}") & taak.Omschrijving
        Dim r = Await _diensten.Taken.BewaarAsync(taak)
        ' A non-empty Fout means the task was not saved, and then no chat message is sent.
        If r.Fout <> "" Then
            Resultaat(False, Vt("Taak voor de projectleider niet gemaakt: ") & r.Fout)
            Return
        End If
        taak.Id = r.Nummer
        Dim gemeld = ""
        Try
            ' The saved task is fetched again for the message, falling back to the local object
            ' when that returns Nothing. A positive count means a message went out; otherwise the
            ' note only explains the case where the leader is the current user.
            gemeld = If(Await TaakMelding.VerwittigAsync(_diensten, If(Await _diensten.Taken.HaalAsync(r.Nummer), taak),
                                                  {gekozen.Id}, "Project om te starten") > 0,
                        " Chatbericht verstuurd.",
                        If(gekozen.Id = _diensten.Gebruiker?.Id,
                           " (jij bent het zelf: geen chatbericht)", ""))
        Catch ex As Exception
            gemeld = Vt(" Het chatbericht lukte niet: ") & ex.Message
        End Try
        Dim ticket = r.Nummer
        Resultaat(True, VtF($"Taak (ticket {ticket}) voor {gekozen.Naam}{projectleiderMelding}.{gemeld}"),
                  "Taak", Function() New TakenlijstView(_diensten, ticket))
    End Function

    ''' <summary>De orderbevestiging mailen, zoals op de documenttoolbar:
    ''' eerst nakijken of meteen versturen, met de PDF als bijlage.</summary>
    Private Async Function MailAsync(order As String) As Task
        ' Walks from the mail proposal through an optional review and the PDF to sending or
        ' opening the mail, stopping with a result line at the first failure.
        Dim soort = DocumentSoort.Orderbevestiging
        Dim mail = Await _diensten.Versturen.VoorstelAsync(soort, order)
        If mail Is Nothing Then
            Resultaat(False, "Geen mail: de orderbevestiging bestaat niet meer.")
            Return
        End If
        ' Without review the mail is sent directly. A review can return send, cancel or another
        ' choice, and any other choice opens the mail in the mail program.
        Dim keuze = MailDialoog.MailKeuze.Versturen
        If _mailNakijken.IsChecked.GetValueOrDefault() Then
            keuze = Await MailDialoog.NakijkenAsync(Me, mail)
            If keuze = MailDialoog.MailKeuze.Annuleren Then
                Resultaat(False, "Mail niet verstuurd (geannuleerd).")
                Return
            End If
        End If
        Dim afdrukken = Await _diensten.Afdrukken.PdfAsync(soort, order, Documentopties.Afdrukopties(soort))
        If afdrukken.Fout <> Vt("") Then
            Resultaat(False, "Mail niet verstuurd: de PDF lukte niet (" & afdrukken.Fout & ").")
            Return
        End If
        ' A new folder under the temp path for each mail, named with a GUID, so the copied PDF can
        ' carry mail.Bestandsnaam without clashing with earlier attachments.
        Dim bijlageMap = IO.Path.Combine(IO.Path.GetTempPath(), "PrivoNix", "bijlage-" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(bijlageMap)
        Dim pdf = IO.Path.Combine(bijlageMap, mail.Bestandsnaam & ".pdf")
        ' Overwrites an existing file with that name.
        IO.File.Copy(afdrukken.PdfPad, pdf, True)
        Await Mailprogramma.KlaarVoorAsync(keuze = MailDialoog.MailKeuze.Versturen)
        ' The returned text is appended to the result line.
        Dim opgeslagen = Await AutomatischBewaren.NaVersturenAsync(_diensten, soort, order, pdf)
        If keuze = MailDialoog.MailKeuze.Versturen Then
            Mailprogramma.Verstuur(mail, {pdf}.Concat(mail.ExtraBijlagen))
            Resultaat(True, VtF($"Mail verstuurd naar {mail.Aan}, met orderbevestiging {order}.{opgeslagen}"))
        Else
            Dim programma = Mailprogramma.Open(mail, {pdf}.Concat(mail.ExtraBijlagen))
            Resultaat(True, VtF($"Mail staat klaar in {programma}, met orderbevestiging {order}.{opgeslagen}"))
        End If
        ' Marked as sent in both branches, including when the mail was only opened in the mail
        ' program.
        Await _diensten.Versturen.AlsVerstuurdAsync(soort, order)
    End Function

    ''' <summary>
    ''' Ties one plan material to the controls of its grid row. Bestelling and Samenvatting read the
    ''' user's choices back from these.
    ''' </summary>
    Private Class MateriaalRij
        Public Property Materiaal As PlanMateriaal
        Public Property Kies As CheckBox
        Public Property Aantal As TextBox
        Public Property Lev As ComboBox
        Public Property Bedrag As TextBlock
    End Class
End Class
