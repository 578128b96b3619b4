' Shows the planned maintenance invoices up to a chosen date in a grid, lets the user tick the
' ones that can be invoiced, and turns the ticked rows into invoices with one service call.
' LaadAsync fetches the rows, replaces the shared _rijen list and the grid source, then calls Tel.
' Tel rebuilds the button caption, the button's enabled state and the summary line from that list
' after every load and every tick. FacturerenAsync confirms, sends contract and planned-date pairs
' to the service, reports the result, reloads and then calls the gedaan callback.
' CoefficientenAsync edits the two indexation coefficients and reloads, because the indexed
' amounts depend on them.
Imports System.Globalization
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Controls.Primitives
Imports Avalonia.Input
Imports Avalonia.Interactivity
Imports Avalonia.Layout
Imports Avalonia.Media
Imports Avalonia.Threading
Imports Avalonia.VisualTree
Imports PrivoNix.Contract
Imports PrivoNix.Onderhoud

''' <summary>
''' "Te factureren" — de eindstand van de onderhoudsplanning: per geplande
''' factuur één rij, met bedrag (contract, ofwel gepland × indexatie) en
''' opmerking als het afwijkt. Aangevinkt geeft er één druk op factureren de
''' echte facturen (zie <see cref="IOnderhoud.FacturerenAsync"/>).
''' </summary>
Public Class TeFacturerenPaneel
    Inherits UserControl

    Private ReadOnly _diensten As Diensten
    ''' <summary>
    ''' Called after a successful invoicing run and its reload; it may be Nothing, which is why it
    ''' is invoked with ?.
    ''' </summary>
    Private ReadOnly _gedaan As Action
    Private ReadOnly _tot As CalendarDatePicker
    Private ReadOnly _grid As DataGrid
    Private ReadOnly _som As TextBlock
    Private ReadOnly _knop As Button
    Private ReadOnly _melding As TextBlock
    Private ReadOnly _meldingKader As Border
    ''' <summary>
    ''' Single source for the grid, Tel and both actions; LaadAsync replaces the whole list rather
    ''' than changing it in place.
    ''' </summary>
    Private _rijen As New List(Of TeFacturerenRij)

    Public Sub New(diensten As Diensten, gedaan As Action)
        _diensten = diensten
        _gedaan = gedaan
        _tot = New CalendarDatePicker With {.SelectedDate = Date.Today, .SelectedDateFormat = CalendarDatePickerFormat.Short, .Width = 150}
        _grid = New DataGrid With {.AutoGenerateColumns = False, .SelectionMode = DataGridSelectionMode.Single,
            .IsReadOnly = True, .CanUserSortColumns = True, .MaxHeight = 560}
        _som = Kaart.CreateTextBlock("", "Muted")
        _knop = New Button With {.Content = "Factureren"}
        _knop.Classes.Add("Primary")
        ' Tel enables it only once at least one ticked row can be invoiced.
        _knop.IsEnabled = False
        ' Visibility depends on admin access to invoices, and Tel never changes it, so users
        ' without that access never see the button.
        _knop.IsVisible = _diensten.Mag(Aanmelding.TaltenixMenu.Facturen, Aanmelding.Toegang.Admin)
        _melding = New TextBlock With {.TextWrapping = TextWrapping.Wrap, .FontWeight = FontWeight.SemiBold}
        _meldingKader = New Border With {.IsVisible = False, .Margin = New Thickness(0, 0, 0, 10)}
        _meldingKader.Classes.Add("Uitleg")
        _meldingKader.Child = _melding

        ' The tick column calls Tel on every change, so the button caption and the summary follow
        ' each tick.
        _grid.Columns.Add(Kolom.Vink("", "Gekozen", AddressOf Tel, 44))
        _grid.Columns.Add(Kolom.Tekst("Gepland", "Datum", 105, 0, "{0:dd/MM/yyyy}"))
        _grid.Columns.Add(Kolom.Tekst("Contract", "Contract", 115, 0, Nothing))
        _grid.Columns.Add(Kolom.Lang("Klant", "Klant", 180, Nothing, 2, True))
        _grid.Columns.Add(Kolom.Lang("Omschrijving", "Omschrijving", 160, Nothing, 2, True))
        ' Three format sections: positive amounts, negative amounts with a minus sign, and zero
        ' shown as "€ 0".
        _grid.Columns.Add(Kolom.Rechts("Basis", "Bedrag", "{0:€ #,##0.00;−€ #,##0.00;€ 0}", 95, False))
        _grid.Columns.Add(Kolom.Rechts("Te factureren", "TeFactureren", "{0:€ #,##0.00;−€ #,##0.00;€ 0}", 115, False))
        _grid.Columns.Add(Kolom.Lang("Opmerking", "OpmerkingTekst", 180, Nothing, 2, True))
        EnterOpent.Aan(_grid)
        ' Dubbelklik → het onderhoudscontract waar de factuur uit ontstond
        AddHandler _grid.DoubleTapped, Sub(s, e)
                                           Dim rij = TryCast(_grid.SelectedItem, TeFacturerenRij)
                                           If rij Is Nothing Then Exit Sub
                                           ' Opens the fiche of the row's contract, with the
                                           ' enclosing OnderhoudView as the place to return to.
                                           _diensten.GaMetTerug(Function() New OnderhoudFicheView(_diensten, rij.Contract, 0), Me.FindAncestorOfType(Of OnderhoudView)())
                                       End Sub

        Dim balk As New WrapPanel With {.Orientation = Orientation.Horizontal, .Margin = New Thickness(0, 0, 0, 10)}
        balk.Children.Add(Kaart.Detach(Kaart.CreateTextBlock("Gepland tot en met", "Muted")))
        _tot.Margin = New Thickness(8, 0, 16, 0)
        balk.Children.Add(_tot)
        Dim allesKnop As New Button With {.Content = "Alles aanvinken", .Margin = New Thickness(0, 0, 8, 0)}
        allesKnop.Classes.Add("Secondary")
        AddHandler allesKnop.Click, Sub()
                                        ' Works as a toggle over invoiceable rows only. With 3
                                        ' such rows of which 2 are ticked, All is False, so all 3
                                        ' get ticked; once all are ticked, the next click unticks
                                        ' them. With no invoiceable rows, All is True and nothing
                                        ' changes.
                                        Dim aanvinken As Boolean = Not _rijen.Where(Function(r) r.KanFactureren).All(Function(r) r.Gekozen)
                                        For Each i In _rijen.Where(Function(x) x.KanFactureren) : i.Gekozen = aanvinken : Next
                                        Tel()
                                    End Sub
        balk.Children.Add(allesKnop)
        Dim coefKnop As New Button With {.Content = "Coëfficiënten…", .Margin = New Thickness(0, 0, 8, 0), .IsVisible = _diensten.Mag(IndexenView.MenuIndexen, Aanmelding.Toegang.Beheerder)}
        coefKnop.Classes.Add("Secondary")
        ToolTip.SetTip(coefKnop, "a en b van de indexatie p = Po × (a × Sn/So + b), voor alle contracten (zoals TALTENIX).")
        AddHandler coefKnop.Click, Async Sub(s, e) Await CoefficientenAsync()
        balk.Children.Add(coefKnop)
        balk.Children.Add(_knop)

        Dim uitleg As TextBlock = Kaart.CreateTextBlock("Per geplande factuur komt er één factuur, met de klant, btw en omschrijving van het contract. Te indexeren contracten krijgen p = Po × (a × Sn/So + b): So = loonindex s van de maand van de contractdatum, Sn = die van de maand vóór de geplande datum (Projecten › Indexen per maand). Kan dat niet, dan staat de reden erbij en wordt die factuur niet gemaakt.", "Muted")
        uitleg.TextWrapping = TextWrapping.Wrap
        uitleg.Margin = New Thickness(0, 8, 0, 0)

        Dim centrum As New StackPanel()
        centrum.Children.Add(_meldingKader)
        centrum.Children.Add(balk)
        centrum.Children.Add(_grid)
        _som.Margin = New Thickness(0, 6, 0, 0)
        centrum.Children.Add(_som)
        centrum.Children.Add(uitleg)

        Content = New ScrollViewer With {.Content = centrum, .Padding = New Thickness(0, 0, 14, 0)}

        ' Every date change triggers a full reload, and LaadAsync catches its own errors, so this
        ' Async Sub handler never throws.
        AddHandler _tot.SelectedDateChanged, Async Sub(s, e) Await LaadAsync()
        AddHandler _knop.Click, Async Sub(s, e) Await FacturerenAsync()
        ' Posting the first load to the UI dispatcher runs it after the constructor has returned,
        ' not inside it.
        Dispatcher.UIThread.Post(Async Sub() Await LaadAsync())
    End Sub

    Private Sub Tel()
        ' A ticked row counts only while KanFactureren is True, and a missing amount counts as 0
        ' in the sum.
        Dim gekozen = _rijen.Where(Function(r) r.Gekozen AndAlso r.KanFactureren).ToList()
        _knop.Content = If(gekozen.Count <> 0, VtF($"{gekozen.Count} factureren ({Fmt.Prijs(gekozen.Sum(Function(r) r.Rij.TeFactureren.GetValueOrDefault()))})"), "Factureren")
        _knop.IsEnabled = gekozen.Count > 0
        Dim teFactureren = _rijen.Where(Function(r) r.KanFactureren).ToList()
        ' Every row that cannot be invoiced is counted as one with a remark.
        Dim metOpmerking = _rijen.Where(Function(r) Not r.KanFactureren).Count()
        _som.Text = VtF($"{_rijen.Count} geplande facturen · {teFactureren.Count} te factureren voor {Fmt.Prijs(teFactureren.Sum(Function(r) r.Rij.TeFactureren.GetValueOrDefault()))} excl. btw") & If(metOpmerking > 0, VtF($" · {metOpmerking} met een opmerking"), "")
    End Sub

    Private Sub Melding(t As String)
        _melding.Text = t
        ' An empty text hides the whole notice frame.
        _meldingKader.IsVisible = t <> ""
    End Sub

    Private Async Function LaadAsync() As Task
        Try
            ' If no date is selected, the load uses today.
            Dim rijen = Await _diensten.Onderhoud.TeFacturerenAsync(If(_tot.SelectedDate, Date.Today))
            ' New row wrappers are built on every load, so ticks from the previous load are not
            ' kept.
            _rijen = rijen.Select(Function(f) New TeFacturerenRij(f)).ToList()
            _grid.ItemsSource = _rijen
            Tel()
        Catch ex As Exception
            ' On failure, _rijen and the grid keep the previous rows.
            Melding(Vt("Laden lukte niet: ") & ex.Message)
        End Try
    End Function

    Private Async Function FacturerenAsync() As Task
        Dim keuze = _rijen.Where(Function(r) r.Gekozen AndAlso r.KanFactureren).ToList()
        If keuze.Count = 0 Then Exit Function
        ' The dialog returns the chosen button's index; only 1 ("Facturen maken") continues, and
        ' any other result cancels.
        If Await Dialoog.VraagAsync(Me, VtF($"{keuze.Count} facturen maken?"), VtF($"Er komen {keuze.Count} facturen, samen {Fmt.Prijs(keuze.Sum(Function(r) r.Rij.TeFactureren.GetValueOrDefault()))} excl. btw, met factuurdatum vandaag. ") & Vt("Daarna staan ze bij Facturen om na te kijken, af te drukken of te versturen."), {"Annuleren", "Facturen maken"}) <> 1 Then Exit Function
        ' Disabled while the call runs so a second click cannot start another run; Finally
        ' restores it through Tel.
        _knop.IsEnabled = False
        _knop.Content = "Facturen maken…"
        Try
            ' Only the contract and planned date of each chosen row are sent.
            Dim res = Await _diensten.Onderhoud.FacturerenAsync(keuze.Select(Function(x) (x.Contract, x.Rij.Datum)))
            ' The range uses the minimum and maximum of each created invoice's third element, and
            ' the total is the sum of the fourth.
            Dim msg = VtF($"{res.Facturen.Count} facturen gemaakt") &
                      If(res.Facturen.Count > 0, VtF($" ({res.Facturen.Min(Function(f) f.Item3)} tot {res.Facturen.Max(Function(f) f.Item3)}, samen {Fmt.Prijs(res.Facturen.Sum(Function(f) f.Item4))} excl. btw)"), "") & "." &
                      If(res.Overgeslagen.Count > 0, Vt(" Niet gefactureerd: ") & String.Join("; ", res.Overgeslagen.Take(5).Select(Function(o) $"{o.Item1} ({o.Item2:dd/MM/yyyy}): {Vt(o.Item3)}")), "")
            Melding(msg)
            ' The SlackMeldingen notice is sent only when at least one invoice was created.
            If res.Facturen.Count > 0 Then SlackMeldingen.Meld(_diensten, "OnderhoudGefactureerd", $"{res.Facturen.Count} onderhoudsfacturen gemaakt ({res.Facturen.Min(Function(x) x.Item3)} tot {res.Facturen.Max(Function(x) x.Item3)}), " & $"samen {Fmt.Prijs(res.Facturen.Sum(Function(x) x.Item4))} excl. btw.")
            Await LaadAsync()
            _gedaan?.Invoke()
        Catch ex As Exception
            Melding(Vt("Factureren lukte niet: ") & ex.Message)
        Finally
            ' Runs after success, failure or the reload, so the caption and enabled state always
            ' match the current rows.
            Tel()
        End Try
    End Function

    Private Async Function CoefficientenAsync() As Task
        Try
        ' The current coefficients are fetched fresh each time the dialog opens.
        Dim huidig = Await _diensten.Onderhoud.CoefficientenAsync()
        ' Nederlandse notatie in het veld (met komma) — zodat een losse punt
        ' niet stilletjes tegen de Belgische spelling indruist
        Dim nl = CultureInfo.GetCultureInfo("nl-BE")
        ' "0.###" shows up to three decimals with the nl-BE decimal comma, so 0.8 appears as
        ' "0,8".
        Dim aBox As New TextBox With {.Text = huidig.Item1.ToString("0.###", nl), .Width = 90}
        Dim bBox As New TextBox With {.Text = huidig.Item2.ToString("0.###", nl), .Width = 90}
        Dim dialoogInhoud As New StackPanel With {.Spacing = 8}
        Dim uitleg = Kaart.CreateTextBlock("p = Po × (a × Sn/So + b). Geldt voor alle te indexeren onderhoudscontracten (zoals in TALTENIX). Meestal a + b = 1, bv. a = 0,8 en b = 0,2.", "Muted")
        uitleg.TextWrapping = TextWrapping.Wrap
        dialoogInhoud.Children.Add(uitleg)
        Dim rij As New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 8}
        rij.Children.Add(Kaart.Detach(Kaart.CreateTextBlock("a", "FieldLabel")))
        rij.Children.Add(aBox)
        rij.Children.Add(Kaart.Detach(Kaart.CreateTextBlock("b", "FieldLabel")))
        rij.Children.Add(bBox)
        dialoogInhoud.Children.Add(rij)
        ' Index 1 is "Bewaren"; cancelling leaves the stored coefficients unchanged.
        If Await Dialoog.ToonAsync(Me, "Coëfficiënten van de indexatie", dialoogInhoud, 480, {"Annuleren", "Bewaren"}) <> 1 Then Exit Function
        Dim a, b As Double
        ' If either field cannot be read as a number, nothing is saved.
        If Not Fichevelden.LeesGetal(aBox.Text, a) OrElse Not Fichevelden.LeesGetal(bBox.Text, b) Then
            Melding("a en b moeten getallen zijn.") : Exit Function
        End If
        Await _diensten.Onderhoud.BewaarCoefficientenAsync(a, b)
        ' The extra note appears when a + b differs from 1 by more than 0.0001; for example, a =
        ' 0.8 and b = 0.25 give 1.05 and trigger it.
        Melding(VtF($"Coëfficiënten bewaard: a = {a.ToString("0.###", nl)}, b = {b.ToString("0.###", nl)}") & If(Math.Abs(a + b - 1) > 0.0001, Vt(" (let op: a + b is niet 1)."), "."))
        ' Reloads because the indexed amounts in the grid depend on the new coefficients.
        Await LaadAsync()
        Catch ex As Exception
            Melding(Vt("Coëfficiënten lukten niet: ") & ex.Message)
        End Try
    End Function

End Class
