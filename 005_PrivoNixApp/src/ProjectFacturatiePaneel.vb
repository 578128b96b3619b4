' Builds an Avalonia panel for a project's invoicing: it edits the plan (order amount, advance and
' a list of partial-invoice lines), lists time-and-material rows still to invoice, and turns
' either into an invoice through the services object. The constructor shows a loading card and
' posts LaadAsync. LaadAsync fetches the plan and the rows, wraps each Planlijn in a PlanRij and
' each Regierij in a RegieKeuze, and rebuilds every control through Bouw. Edits set the shared
' _gewijzigd flag and refresh the totals. Saving and every invoice action end in another
' LaadAsync, so _plan, the rows and the controls are new objects afterward. Each invoice action
' saves pending changes first if needed, then asks for confirmation, then calls the service
' through FactureerAsync.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Globalization
Imports System.Text.Json
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Controls.Primitives
Imports Avalonia.Controls.Templates
Imports Avalonia.Layout
Imports Avalonia.Media
Imports Avalonia.Threading
Imports PrivoNix.Aanmelding
Imports PrivoNix.Data
Imports PrivoNix.Documenten

''' <summary>
''' Het tabblad facturatie van een project: bedrag bestelling en voorschot, een plan met
''' deelfacturen en de regie die nog te factureren is. Telkens maakt een knop daarvan een
''' factuur voor de klant van het project.
''' </summary>
Public Class ProjectFacturatiePaneel
    Inherits UserControl

    ''' <summary>
    ''' Belgian Dutch culture shared by the panel and its nested row classes. It formats amounts, so
    ''' "#,##0.00" gives "1.250,00", and dates, and it is the first culture tried when a typed
    ''' amount is parsed.
    ''' </summary>
    Private Shared ReadOnly Be As CultureInfo = CultureInfo.GetCultureInfo("nl-BE")

    Private ReadOnly _diensten As Diensten
    Private ReadOnly _projectId As String
    ''' <summary>
    ''' The loaded plan. LaadAsync replaces it on every load, and BewaarAsync writes the field
    ''' values into it before saving, so no code should keep an older instance across a save.
    ''' </summary>
    Private _plan As Facturenplan
    ''' <summary>
    ''' Rows bound to the plan grid. Each row wraps a Planlijn object, and BewaarAsync puts those
    ''' same objects back into _plan.Lijnen.
    ''' </summary>
    Private ReadOnly _planRijen As New ObservableCollection(Of PlanRij)
    Private ReadOnly _regieRijen As New ObservableCollection(Of RegieKeuze)
    ''' <summary>
    ''' One message control kept for the whole life of the panel and placed into every rebuilt
    ''' layout, so a message set right after a reload still shows.
    ''' </summary>
    Private ReadOnly _melding As TextBlock = Kaart.CreateTextBlock("", "Muted")
    ''' <summary>
    ''' Set by any edit of the order amount, the advance, its checkbox or a plan row, and cleared
    ''' only by LaadAsync. It adds the "not saved" note to the plan total and makes a partial
    ''' invoice save first.
    ''' </summary>
    Private _gewijzigd As Boolean
    ''' <summary>
    ''' These input and display controls are created anew by each Bouw and are Nothing before the
    ''' first build, which is why other code guards them with ?. or Nothing checks.
    ''' </summary>
    Private _bestelling As TextBox
    Private _voorschot As TextBox
    Private _metVoorschot As CheckBox
    Private _planSom As TextBlock
    Private _regieSom As TextBlock
    Private _samenvatten As CheckBox
    Private _planTabel As DataGrid
    Private ReadOnly _stappen As Stappen

    Private ReadOnly Property MagFactureren As Boolean
        Get
            ' Permission to create invoices. It enables the advance-invoice button and both
            ' "Factuur maken" buttons.
            Return _diensten.Mag(14, Toegang.Alles)
        End Get
    End Property

    Private ReadOnly Property MagPlan As Boolean
        Get
            ' Permission to edit and save the plan. It enables the input fields, grid editing, the
            ' row and save buttons and the Stappen buttons.
            Return _diensten.Mag(38, Toegang.Schrijven)
        End Get
    End Property

    Public Sub New(diensten As Diensten, projectId As String)
        _diensten = diensten
        _projectId = projectId
        ' The Stappen object gets a capture callback and a restore callback for the plan rows. It
        ' is allowed only while the plan may be edited and has loaded. Before a restore it commits
        ' any open grid edit so a half-typed cell does not survive, and afterward it reports
        ' through Melding.
        _stappen = New Stappen(AddressOf PlanStand, AddressOf ZetPlanStand) With {
            .Mag = Function() MagPlan AndAlso _plan IsNot Nothing,
            .VoorHerstel = Sub() _planTabel?.CommitEdit(),
            .NaHerstel = AddressOf Melding}
        _stappen.KoppelToetsen(Me)
        _melding.TextWrapping = TextWrapping.Wrap
        ' A loading card stays in place until LaadAsync either builds the panel or shows an error.
        Content = Kaart.Laden("Facturatie laden…")
        ' Posting defers loading until after the constructor has returned. LaadAsync catches its
        ' own exceptions, so nothing escapes the Async Sub.
        Dispatcher.UIThread.Post(Async Sub() Await LaadAsync())
    End Sub

    Private Function NieuwePlanRij(l As PrivoNix.Documenten.Planlijn) As PlanRij
        ' The row reads the order amount live from the text box rather than from _plan, so
        ' percentage and amount conversions use the value typed now. Before the text box exists
        ' the null text reads as 0.
        Dim nr As New PlanRij(l, Function() LeesBedrag(_bestelling?.Text))
        ' Every property change of a row marks the panel changed, refreshes the plan total and
        ' passes the change on to _stappen. Adding a row to the collection raises nothing here, so
        ' loading rows does not mark the panel changed.
        AddHandler nr.PropertyChanged, Sub(s, e)
                                           _gewijzigd = True
                                           ToonPlanSom()
                                           _stappen.LegStraks()
                                       End Sub
        Return nr
    End Function

    ' Het plan als tekst voor de stappen terug en opnieuw (een JSON-lijst van planlijnen).
    Private Function PlanStand() As String
        ' Serializes the Planlijn objects rather than their PlanRij wrappers, so ZetPlanStand can
        ' rebuild fresh rows from the same shape.
        Return JsonSerializer.Serialize(_planRijen.Select(Function(r) r.Lijn).ToList())
    End Function

    Private Sub ZetPlanStand(tekst As String)
        ' An empty state, or a panel that has not been built yet, is ignored.
        If tekst = "" OrElse _planTabel Is Nothing Then Return
        Dim rij = _planTabel.SelectedIndex
        _planRijen.Clear()
        ' A JSON "null" deserializes to Nothing, which is treated as an empty plan.
        For Each l In If(JsonSerializer.Deserialize(Of List(Of Planlijn))(tekst), New List(Of Planlijn))
            _planRijen.Add(NieuwePlanRij(l))
        Next
        ' A restored state is not what was loaded, so it counts as unsaved.
        _gewijzigd = True
        ToonPlanSom()
        ' The old selection is clamped into the new range. With row 4 selected and three rows
        ' restored, row 2 is selected; an earlier index of -1 becomes 0.
        If _planRijen.Count > 0 Then _planTabel.SelectedIndex = Math.Max(0, Math.Min(rij, _planRijen.Count - 1))
    End Sub

    Private Shared Function LeesBedrag(t As String) As Double
        ' The euro sign and all spaces are removed first, so "€ 1 250,00" becomes "1250,00".
        ' Nothing is read as an empty string.
        t = If(t, "").Replace("€", "").Replace(" ", "").Trim()
        Dim v As Double
        ' A dot that starts no group of three digits is a decimal point ("12.50"), which nl-BE
        ' would read as thousands; "1.250" stays Belgian.
        If (t.Contains(",") OrElse t.Split("."c).Skip(1).All(Function(g) g.Length = 3)) AndAlso Double.TryParse(t, NumberStyles.Number, Be, v) Then Return v
        ' Falls back to the invariant culture when the Belgian test fails or Belgian parsing
        ' fails. For example, "3.5" has a one-digit group after the dot and parses here as 3.5,
        ' while "1.250,75" contains a comma and has already been read as 1250.75.
        If Double.TryParse(t, NumberStyles.Number, CultureInfo.InvariantCulture, v) Then Return v
        ' Anything that cannot be parsed, including empty text, counts as 0. Callers cannot tell
        ' this apart from a real zero.
        Return 0
    End Function

    ''' <summary>
    ''' Wraps a title, an optional explanation (left out when empty) and the content in a bordered
    ''' card with the "Card" style class and a bottom margin.
    ''' </summary>
    Private Shared Function Kaartje(titel As String, uitleg As String, inhoud As Control) As Border
        Dim stapel As New StackPanel With {.Spacing = 10}
        stapel.Children.Add(Kaart.CreateTextBlock(titel, "SectionTitle"))
        If uitleg <> "" Then
            Dim tekst = Kaart.CreateTextBlock(uitleg, "Muted")
            tekst.TextWrapping = TextWrapping.Wrap
            stapel.Children.Add(tekst)
        End If
        stapel.Children.Add(inhoud)
        Dim rand As New Border() With {.Child = stapel, .Margin = New Thickness(0, 0, 0, 14)}
        rand.Classes.Add("Card")
        Return rand
    End Function

    ''' <summary>
    ''' A primary button gets the "Primary" style class and any other gets "Secondary". Every button
    ''' carries a tooltip.
    ''' </summary>
    Private Shared Function Knop(tekst As String, tip As String, Optional primair As Boolean = False) As Button
        Dim k As New Button With {.Content = tekst}
        k.Classes.Add(If(primair, "Primary", "Secondary"))
        ToolTip.SetTip(k, tip)
        Return k
    End Function

    ''' <summary>
    ''' Replaces the whole content. BouwPlan must run before ToonPlanSom because it creates
    ''' _bestelling and _planSom. Both totals are filled in at the end because the builders create
    ''' their text blocks empty.
    ''' </summary>
    Private Sub Bouw()
        Dim stapel As New StackPanel With {.Spacing = 0, .Margin = New Thickness(0, 0, 14, 0)}
        stapel.Children.Add(Ouder.Los(_melding))
        stapel.Children.Add(BouwPlan())
        stapel.Children.Add(BouwRegie())
        Content = New ScrollViewer With {.Content = stapel}
        ToonPlanSom()
        ToonRegieSom()
    End Sub

    Private Function BouwPlan() As Control
        ' The handlers for the quotes button and the open-invoice button close over this plan
        ' snapshot. That works because every reload rebuilds these controls from the new _plan.
        Dim doc = _plan

        Dim inhoud As New StackPanel With {.Spacing = 10}

        ' Het bedrag bestelling (ook over te nemen uit de offertes) en het voorschot.
        Dim waarden As New WrapPanel With {.ItemSpacing = 16, .LineSpacing = 8}
        ' Puts a muted label above a control.
        Dim vak = Function(label As String, c As Control) As Control
                      Dim vakStapel As New StackPanel With {.Spacing = 4}
                      vakStapel.Children.Add(Kaart.CreateTextBlock(label, "Muted"))
                      vakStapel.Children.Add(c)
                      Return vakStapel
                  End Function
        _bestelling = New TextBox With {
            .Text = doc.BedragBestelling.ToString("#,##0.00", Be), .Width = 150,
            .HorizontalContentAlignment = HorizontalAlignment.Right, .IsEnabled = MagPlan}
        AddHandler _bestelling.TextChanged, Sub(s, e)
                                                ' Only a difference of more than 0.004 from the
                                                ' loaded amount marks a change, so retyping "10000"
                                                ' for "10.000,00" does not. Typing the old value
                                                ' back does not clear a change that was already
                                                ' marked. The plan total is refreshed on every
                                                ' keystroke because its percentage depends on this
                                                ' amount.
                                                If Math.Abs(LeesBedrag(_bestelling.Text) - _plan.BedragBestelling) > 0.004 Then _gewijzigd = True
                                                ToonPlanSom()
                                            End Sub
        Dim bestellingVak As New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 6}
        bestellingVak.Children.Add(_bestelling)
        ' The quotes button appears only when the project's quotes add up to a nonzero total.
        If doc.OffertesTotaal <> 0 Then
            Dim offertes = Knop(VtF($"= offertes ({Fmt.Prijs(doc.OffertesTotaal)})"),
                                "Het totaal van de offertes aan dit project overnemen als bedrag bestelling (zoals de rekenknop in TALTENIX).", False)
            offertes.IsEnabled = MagPlan
            ' Writes the quote total into the box as Belgian text. The TextChanged handler then
            ' marks the change and refreshes the total.
            AddHandler offertes.Click, Sub(s, e) _bestelling.Text = doc.OffertesTotaal.ToString("#,##0.00", Be)
            bestellingVak.Children.Add(offertes)
        End If
        waarden.Children.Add(vak("Bedrag bestelling (excl. btw)", bestellingVak))

        ' Once the advance has been invoiced, both the checkbox and the amount are locked,
        ' whatever the permission.
        _metVoorschot = New CheckBox With {.Content = "Voorschot", .IsChecked = doc.MetVoorschot,
                                           .IsEnabled = MagPlan AndAlso doc.VoorschotFactuur = ""}
        AddHandler _metVoorschot.IsCheckedChanged, Sub(s, e)
                                                       ' Marks a change only when the box differs from the
                                                       ' saved plan. Unchecking it again does not clear the
                                                       ' flag.
                                                       If _metVoorschot.IsChecked.GetValueOrDefault() <> _plan.MetVoorschot Then _gewijzigd = True
                                                   End Sub
        _voorschot = New TextBox With {.Text = doc.Voorschot.ToString("#,##0.00", Be), .Width = 130,
                                       .HorizontalContentAlignment = HorizontalAlignment.Right,
                                       .IsEnabled = MagPlan AndAlso doc.VoorschotFactuur = ""}
        ' Same 0.004 tolerance as the order amount, compared against the saved advance.
        AddHandler _voorschot.TextChanged, Sub(s, e)
                                               If Math.Abs(LeesBedrag(_voorschot.Text) - _plan.Voorschot) > 0.004 Then _gewijzigd = True
                                           End Sub
        Dim voorschotVak As New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 8}
        voorschotVak.Children.Add(_metVoorschot)
        voorschotVak.Children.Add(_voorschot)
        If doc.VoorschotFactuur <> "" Then
            ' Het voorschot is al gefactureerd: een knop opent die factuur.
            Dim openen = Knop(VtF($"Factuur {doc.VoorschotFactuur}"), "De voorschotfactuur openen.", False)
            AddHandler openen.Click, Sub(s, e) OpenFactuur(doc.VoorschotFactuur)
            voorschotVak.Children.Add(openen)
            voorschotVak.Children.Add(New TextBlock() With {.Text = If(doc.VoorschotVerrekend,
                                                                       "verrekend", "nog niet verrekend"),
                                                            .VerticalAlignment = VerticalAlignment.Center,
                                                            .Foreground = Thema.Borstel("#5F6773")})
        Else
            ' Het voorschot is nog niet gefactureerd: een eigen factuur voor het voorschot.
            Dim voorschotFact = Knop("Voorschotfactuur maken…",
                                     "Een factuur voor de klant van het project met het voorschot (1 × sog). Het voorschot gaat er later af op de deelfactuur of vordering waarna wat overblijft kleiner is dan het voorschot.",
                                     False)
            ' Creating the advance invoice needs the invoicing permission, not the plan-edit
            ' permission.
            voorschotFact.IsEnabled = MagFactureren
            AddHandler voorschotFact.Click, Async Sub(s, e)
                                                Await VoorschotAsync()
                                            End Sub
            voorschotVak.Children.Add(voorschotFact)
        End If
        waarden.Children.Add(vak("Voorschot", voorschotVak))

        inhoud.Children.Add(waarden)

        ' Registers the three value fields with _stappen alongside the grid rows.
        _stappen.Velden(_bestelling, _metVoorschot, _voorschot)

        ' The grid is read-only without plan permission. Sorting is off, so the visible row order
        ' is the collection order that DeelfactuurAsync counts through.
        _planTabel = New DataGrid With {.ItemsSource = _planRijen, .AutoGenerateColumns = False,
                                        .IsReadOnly = Not MagPlan, .CanUserSortColumns = False,
                                        .SelectionMode = DataGridSelectionMode.Single,
                                        .MinHeight = 120, .MaxHeight = 360,
                                        .HeadersVisibility = DataGridHeadersVisibility.Column}
        _planTabel.Classes.Add("EigenBreedte")
        _planTabel.Columns.Add(Kolom.Bewerkbaar("Omschrijving (op de factuur)", "Omschrijving", 0, False, 240))
        _planTabel.Columns.Add(Kolom.Bewerkbaar("Datum", "DatumTekst", 120, False, 0))
        ' The percentage and amount columns are linked: editing one makes PlanRij recalculate the
        ' other from the order amount.
        _planTabel.Columns.Add(Kolom.Bewerkbaar("%", "PctTekst", 90, True, 0))
        _planTabel.Columns.Add(Kolom.Bewerkbaar("Bedrag", "BedragTekst", 140, True, 0))
        _planTabel.Columns.Add(Kolom.Tekst("Factuur", "FactuurTekst", 160, 0, Nothing))
        ' Een gefactureerde lijn ligt vast.
        AddHandler _planTabel.BeginningEdit, Sub(s, e)
                                                 Dim r = TryCast(e.Row.DataContext, PlanRij)
                                                 ' Cancelling the edit keeps invoiced lines fixed in
                                                 ' the grid; the PlanRij setters also ignore writes
                                                 ' to them.
                                                 If r IsNot Nothing AndAlso r.Lijn.Gefactureerd Then e.Cancel = True
                                             End Sub
        AddHandler _planTabel.DoubleTapped, Sub(s, e)
                                                Dim r = TryCast(_planTabel.SelectedItem, PlanRij)
                                                ' A double-tap opens an invoice only for an invoiced
                                                ' line that has an invoice number; other rows just
                                                ' take the tap.
                                                If r IsNot Nothing AndAlso r.Lijn.Gefactureerd AndAlso r.Lijn.Factuur <> "" Then _
                                                    OpenFactuur(r.Lijn.Factuur)
                                            End Sub
        inhoud.Children.Add(_planTabel)

        Dim knoppen As New WrapPanel With {.ItemSpacing = 8, .LineSpacing = 8}
        Dim nieuwe = Knop("+ Lijn", "Een deelfactuur in het plan: omschrijving (komt op de factuur), datum, % van de bestelling of een bedrag.", False)
        nieuwe.IsEnabled = MagPlan
        AddHandler nieuwe.Click, Sub(s, e)
                                     ' A new line gets a numbered default description and today's
                                     ' date, with amount and percentage 0. With two rows already
                                     ' present it is "Deelfactuur 3".
                                     Dim nr = NieuwePlanRij(New Planlijn With {.Omschrijving = $"Deelfactuur {_planRijen.Count + 1}", .Datum = Date.Today})
                                     _planRijen.Add(nr)
                                     _gewijzigd = True
                                     ' Selecting the new row makes the remove and invoice buttons
                                     ' act on it.
                                     _planTabel.SelectedItem = nr
                                     ToonPlanSom()
                                     _stappen.LegStraks()
                                 End Sub
        Dim weg = Knop("Lijn verwijderen", "De gekozen lijn uit het plan (een gefactureerde lijn blijft).", False)
        weg.IsEnabled = MagPlan
        AddHandler weg.Click, Sub(s, e)
                                  Dim r = TryCast(_planTabel.SelectedItem, PlanRij)
                                  ' An invoiced row, or an empty selection, is left alone without
                                  ' a message.
                                  If r IsNot Nothing AndAlso Not r.Lijn.Gefactureerd Then
                                      _planRijen.Remove(r)
                                      _gewijzigd = True
                                      ToonPlanSom()
                                      _stappen.LegStraks()
                                  End If
                              End Sub
        Dim bewaar = Knop("Bewaren", "Het bedrag bestelling, het voorschot en het plan bewaren (ook te zien in TALTENIX › Project › Facturen).", True)
        bewaar.Classes.Add("Bewaar")
        bewaar.IsEnabled = MagPlan
        AddHandler bewaar.Click, Async Sub(s, e)
                                     Await BewaarAsync()
                                 End Sub
        Dim factuur = Knop("Factuur maken…", "Een factuur voor de gekozen lijn van het plan; het voorschot gaat eraf als het moment er is.", False)
        factuur.IsEnabled = MagFactureren
        AddHandler factuur.Click, Async Sub(s, e)
                                      Await DeelfactuurAsync()
                                  End Sub
        knoppen.Children.Add(nieuwe)
        knoppen.Children.Add(weg)
        ' The Stappen buttons are added only when the plan may be edited.
        If MagPlan Then knoppen.Children.Add(_stappen.Knoppen())
        knoppen.Children.Add(bewaar)
        knoppen.Children.Add(factuur)
        inhoud.Children.Add(knoppen)

        _planSom = Kaart.CreateTextBlock("", "Muted")
        _planSom.TextWrapping = TextWrapping.Wrap
        inhoud.Children.Add(_planSom)

        Return Kaartje("Facturenplan: voorschot en deelfacturen",
                       "Zoals Project › Facturen in TALTENIX: een voorschotfactuur en deelfacturen volgens een plan, elk met één klik een factuur voor de klant van het project. Een gefactureerde lijn ligt vast; dubbelklik om de factuur te openen.", inhoud)
    End Function

    Private Sub ToonPlanSom()
        If _planSom Is Nothing Then Return
        ' Uses the amount typed now, not the saved one, so the percentage follows the box while
        ' typing.
        Dim bestelling = LeesBedrag(_bestelling?.Text)
        ' The plan total includes invoiced lines; the invoiced part is summed separately as well.
        Dim plan = _planRijen.Sum(Function(r) r.Lijn.Bedrag)
        Dim gefact = _planRijen.Where(Function(r) r.Lijn.Gefactureerd).Sum(Function(r) r.Lijn.Bedrag)
        ' Example: order 10.000 with lines of 4.000 and 6.500 gives plan 10.500, "105 %", and a
        ' warning of 500 in red. With an order of 0, both the percentage and the warning are left
        ' out.
        Dim t = VtF($"Plan: {Fmt.Prijs(plan)}") &
                If(bestelling <> 0, VtF($" ({plan / bestelling * 100:0.#} % van de bestelling)"), "") &
                VtF($" · gefactureerd: {Fmt.Prijs(gefact)}") & If(_gewijzigd, Vt(" · niet bewaard"), "")
        ' The 0.005 margin keeps a sub-cent rounding difference from triggering the warning.
        If bestelling <> 0 AndAlso plan > bestelling + 0.005 Then
            t &= VtF($" · ⚠ het plan is {Fmt.Prijs(plan - bestelling)} meer dan de bestelling")
        End If
        _planSom.Text = t
        _planSom.Foreground = If(bestelling <> 0 AndAlso plan > bestelling + 0.005,
                                 Thema.Borstel("#C62828"), Thema.Borstel("#5F6773"))
    End Sub

    Private Sub OpenFactuur(nummer As String)
        ' Opens the invoice view through the services object, passing this panel so navigation can
        ' come back to it.
        _diensten.GaMetTerug(Function() VerkoopdocumentView.Factuur(_diensten, nummer, FactuurSoort.Factuur), Me)
    End Sub

    Private Sub Melding(t As String)
        _melding.Text = t
        ' The bottom margin is used only while there is a message, so an empty message takes no
        ' space.
        _melding.Margin = If(t = "", New Thickness(0), New Thickness(0, 0, 0, 10))
    End Sub

    ''' <summary>
    ''' Het zijstuk regie: kosten, uren en verplaatsingen die op "te factureren" staan en nog
    ''' niet gefactureerd zijn; de aangevinkte rijen gaan op één factuur.
    ''' </summary>
    Private Function BouwRegie() As Control
        Dim items As New StackPanel With {.Spacing = 10}
        ' With nothing to invoice, the card holds only a message. _samenvatten and _regieSom are
        ' not created in this build.
        If _regieRijen.Count = 0 Then
            items.Children.Add(Kaart.CreateTextBlock(
                "Niets in regie te factureren: geen kosten, uren of km die op ""te factureren"" staan en nog niet gefactureerd zijn.",
                "Muted"))
            Return Kaartje("Regie: nog te factureren", "", items)
        End If

        ' The grid itself is editable only so the checkbox column can write. Every data column is
        ' set read-only one by one below.
        Dim rijen As New DataGrid With {.ItemsSource = _regieRijen, .AutoGenerateColumns = False,
                                        .IsReadOnly = False, .CanUserSortColumns = True,
                                        .MaxHeight = 420, .HeadersVisibility = DataGridHeadersVisibility.Column}
        rijen.Classes.Add("EigenBreedte")
        rijen.Columns.Add(New DataGridTemplateColumn With {
            .Header = "",
            .Width = New DataGridLength(44),
            .IsReadOnly = True,
            .CellTemplate = New FuncDataTemplate(Of RegieKeuze)(
                Function(r, ns)
                    Dim c As New CheckBox With {.HorizontalAlignment = HorizontalAlignment.Center, .VerticalAlignment = VerticalAlignment.Center}
                    ' A TwoWay binding writes the tick into Kies. Its PropertyChanged event then
                    ' refreshes the regie total through the handler attached in LaadAsync.
                    c.Bind(ToggleButton.IsCheckedProperty, New Avalonia.Data.Binding("Kies") With {.Mode = Avalonia.Data.BindingMode.TwoWay})
                    Return c
                End Function, False)})
        For Each k In {ProjectTaal.KolomInTaal(Kolom.Tekst("Soort", "SoortTekst", 110, 0, Nothing), Nothing), Kolom.Tekst("Datum", "DatumTekst", 115, 0, Nothing),
                       Kolom.Tekst("Omschrijving", "Omschrijving", 0, 240, Nothing)}
            k.IsReadOnly = True
            rijen.Columns.Add(k)
        Next
        For Each k In {Kolom.Rechts("Aantal", "AantalTekst", "", 90, False), Kolom.Rechts("Prijs", "PrijsTekst", "", 110, False),
                       Kolom.Rechts("Bedrag", "BedragTekst", "", 120, False)}
            k.IsReadOnly = True
            rijen.Columns.Add(k)
        Next
        Dim letOp = ProjectTaal.KolomInTaal(Kolom.Tekst("Let op", "LetOp", 130, 0, Nothing), Nothing)
        letOp.IsReadOnly = True
        rijen.Columns.Add(letOp)
        items.Children.Add(rijen)

        Dim acties As New WrapPanel With {.ItemSpacing = 8, .LineSpacing = 8}
        Dim alles = Knop("Alles kiezen", "Alle rijen kiezen, ook die zonder prijs.", False)
        AddHandler alles.Click, Sub(s, e)
                                    ' Each row whose choice actually changes raises its own event,
                                    ' so the total is recomputed once per changed row.
                                    For Each k In _regieRijen
                                        k.Kies = True
                                    Next
                                End Sub
        Dim niets = Knop("Niets kiezen", "Geen enkele rij kiezen.", False)
        AddHandler niets.Click, Sub(s, e)
                                    For Each k In _regieRijen
                                        k.Kies = False
                                    Next
                                End Sub
        _samenvatten = New CheckBox() With {.Content = "Samenvatten: één lijn per soort (materiaal, uren, verplaatsing)",
                                            .VerticalAlignment = VerticalAlignment.Center}
        ToolTip.SetTip(_samenvatten, "Uit: elke kost, elke urenrij en elke verplaatsing een eigen lijn (werknemer, datum, uren). Aan: per soort één lijn 1 × sog met het totaal.")
        Dim regieFact = Knop("Factuur maken…",
                             "De gekozen rijen op een factuur voor de klant van het project; daarna staan ze in de nacalculatie als gefactureerd.",
                             True)
        regieFact.IsEnabled = MagFactureren
        AddHandler regieFact.Click, Async Sub(s, e)
                                        Await RegieAsync()
                                    End Sub
        acties.Children.Add(alles)
        acties.Children.Add(niets)
        acties.Children.Add(_samenvatten)
        acties.Children.Add(regieFact)
        items.Children.Add(acties)

        _regieSom = Kaart.CreateTextBlock("", "Muted")
        _regieSom.TextWrapping = TextWrapping.Wrap
        items.Children.Add(_regieSom)

        Return Kaartje("Regie: nog te factureren",
                       "Zoals Verzamelfacturatie in TALTENIX: kosten, uren en km van dit project die in de nacalculatie op ""te factureren"" staan en nog niet gefactureerd zijn, aan de prijzen van de nacalculatie. Rijen zonder prijs zijn niet aangevinkt.", items)
    End Function

    Private Sub ToonRegieSom()
        If _regieSom Is Nothing Then Return
        ' Sums the Bedrag of the chosen rows, in total and per kind. For example, chosen hour rows
        ' of 120 and 80 plus one cost row of 50 show 3 rows, a total of 250, hours 200 and
        ' material 50.
        Dim gekozen = _regieRijen.Where(Function(r) r.Kies).Select(Function(r) r.Rij).ToList()
        Dim totaal = Function(soort As RegieSoort) gekozen.Where(Function(r) r.Soort = soort).Sum(Function(r) r.Bedrag)
        _regieSom.Text = VtF($"{gekozen.Count} van {_regieRijen.Count} rijen gekozen: {Fmt.Prijs(gekozen.Sum(Function(r) r.Bedrag))} excl. btw ") &
            VtF($"(materiaal en kosten {Fmt.Prijs(totaal(RegieSoort.Kost))}, uren {Fmt.Prijs(totaal(RegieSoort.Uren))}, verplaatsing {Fmt.Prijs(totaal(RegieSoort.Verplaatsing))}).")
    End Sub

    ''' <summary>Een lijn van het facturenplan (omschrijving, datum, % of bedrag) in de tabel.</summary>
    Private NotInheritable Class PlanRij
        Implements INotifyPropertyChanged

        ''' <summary>
        ''' Supplies the current order amount so the percentage and amount setters can convert
        ''' between each other.
        ''' </summary>
        Private ReadOnly _bestelling As Func(Of Double)
        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
        ''' <summary>De planlijn zelf.</summary>
        Public ReadOnly Lijn As Planlijn

        Public Sub New(l As Planlijn, bestelling As Func(Of Double))
            Lijn = l
            _bestelling = bestelling
        End Sub

        ''' <summary>
        ''' Raises PropertyChanged once for each name given.
        ''' </summary>
        Private Sub Meld(ParamArray namen As String())
            For Each nm In namen
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(nm))
            Next
        End Sub

        Public Property Omschrijving As String
            Get
                Return Lijn.Omschrijving
            End Get
            Set(w As String)
                ' Writes to an invoiced line are dropped silently, which backs up the grid's edit
                ' cancel.
                If Lijn.Gefactureerd Then Return
                Dim v = If(w, "")
                ' The description is cut to its first 50 characters, and Nothing becomes an empty
                ' string.
                Lijn.Omschrijving = If(v.Length > 50, v.Substring(0, 50), v)
                Meld(NameOf(Omschrijving))
            End Set
        End Property
        Public Property DatumTekst As String
            Get
                Return If(Lijn.Datum Is Nothing, "", Lijn.Datum.Value.ToString("dd/MM/yyyy", ProjectFacturatiePaneel.Be))
            End Get
            Set(w As String)
                If Lijn.Gefactureerd Then Return
                If String.IsNullOrWhiteSpace(w) Then
                    Lijn.Datum = Nothing
                Else
                    Dim d As Date
                    ' Only the date part is kept. Text that cannot be parsed leaves the old date,
                    ' but the change is still raised, so the cell shows the old date again.
                    If Date.TryParse(w, ProjectFacturatiePaneel.Be, DateTimeStyles.None, d) Then Lijn.Datum = d.Date
                End If
                Meld(NameOf(DatumTekst))
            End Set
        End Property
        ''' <summary>Het % van de bestelling: typ je het, dan volgt het bedrag eruit (zoals in TALTENIX).</summary>
        Public Property PctTekst As String
            Get
                ' A zero percentage shows as an empty cell rather than "0".
                Return If(Lijn.Percentage = 0, "", Lijn.Percentage.ToString("0.##", ProjectFacturatiePaneel.Be))
            End Get
            Set(w As String)
                If Lijn.Gefactureerd Then Return
                ' Percentages are parsed like amounts, so "12,5" and "12.5" both give 12.5.
                Lijn.Percentage = ProjectFacturatiePaneel.LeesBedrag(w)
                Dim bedragBestelling = _bestelling()
                ' Example: an order of 12.000 at 25 % gives 3.000,00, rounded to cents with halves
                ' away from zero. While the order amount reads as 0, the amount stays as it was.
                If bedragBestelling <> 0 Then Lijn.Bedrag = Math.Round(bedragBestelling * Lijn.Percentage / 100, 2, MidpointRounding.AwayFromZero)
                ' Both names are raised so the grid refreshes both linked cells; the panel's
                ' handler runs once for each name.
                Meld(NameOf(PctTekst), NameOf(BedragTekst))
            End Set
        End Property
        ''' <summary>Het bedrag: typ je het, dan volgt het % van de bestelling eruit (zoals in TALTENIX).</summary>
        Public Property BedragTekst As String
            Get
                Return Lijn.Bedrag.ToString("#,##0.00", ProjectFacturatiePaneel.Be)
            End Get
            Set(w As String)
                If Lijn.Gefactureerd Then Return
                ' The amount is rounded to cents, with halves away from zero.
                Lijn.Bedrag = Math.Round(ProjectFacturatiePaneel.LeesBedrag(w), 2, MidpointRounding.AwayFromZero)
                Dim bedragBestelling = _bestelling()
                ' Example: 2.500 of an order of 10.000 gives 25. The percentage is rounded to two
                ' decimals with the default to-even rounding.
                If bedragBestelling <> 0 Then Lijn.Percentage = Math.Round(Lijn.Bedrag / bedragBestelling * 100, 2)
                Meld(NameOf(PctTekst), NameOf(BedragTekst))
            End Set
        End Property
        Public ReadOnly Property FactuurTekst As String
            Get
                ' An invoiced line shows a check mark followed by its invoice number.
                Return If(Lijn.Gefactureerd, $"✓ {Lijn.Factuur}", "")
            End Get
        End Property
    End Class

    ''' <summary>Een te factureren rij van de regie (materiaal/kost, uren of verplaatsing uit de nacalculatie), aan te kruisen.</summary>
    Private NotInheritable Class RegieKeuze
        Implements INotifyPropertyChanged

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
        Private _kies As Boolean
        Public ReadOnly Rij As Regierij
        Public Sub New(r As Regierij)
            Rij = r
            ' A row starts ticked only when both its price and its quantity are nonzero. A row
            ' without a price starts unticked and shows "geen prijs".
            _kies = r.Prijs <> 0 AndAlso r.Aantal <> 0
        End Sub
        Public Property Kies As Boolean
            Get
                Return _kies
            End Get
            Set(w As Boolean)
                ' Setting the same value raises no event, so the regie total is not recomputed for
                ' unchanged rows.
                If w = _kies Then Return
                _kies = w
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(Kies)))
            End Set
        End Property
        Public ReadOnly Property SoortTekst As String
            Get
                Select Case Rij.Soort
                    Case RegieSoort.Uren
                        Return "Uren"
                    Case RegieSoort.Verplaatsing
                        Return "Verplaatsing"
                    Case Else
                        Return "Materiaal/kost"
                End Select
            End Get
        End Property
        Public ReadOnly Property DatumTekst As String
            Get
                Return Rij.Datum.ToString("dd/MM/yyyy", ProjectFacturatiePaneel.Be)
            End Get
        End Property
        Public ReadOnly Property Omschrijving As String
            Get
                ' A non-empty code is put in front of the description, separated by a space.
                Return (If(Rij.Code <> "", Rij.Code & " ", "")) & Rij.Omschrijving
            End Get
        End Property
        Public ReadOnly Property AantalTekst As String
            Get
                Return Rij.Aantal.ToString("0.##", ProjectFacturatiePaneel.Be) & If(Rij.Eenheid <> "", " " & Rij.Eenheid, "")
            End Get
        End Property
        Public ReadOnly Property PrijsTekst As String
            Get
                Return Fmt.Prijs(Rij.Prijs)
            End Get
        End Property
        Public ReadOnly Property BedragTekst As String
            Get
                Return Fmt.Prijs(Rij.Bedrag)
            End Get
        End Property
        Public ReadOnly Property LetOp As String
            Get
                ' A missing price is reported before a negative amount.
                Return If(Rij.Prijs = 0, "geen prijs", If(Rij.Bedrag < 0, "negatief (correctie)", ""))
            End Get
        End Property
    End Class

    Private Async Function LaadAsync() As Task
        Try
            ' Both fetches finish before the null check, so a missing project still costs the
            ' regie query.
            _plan = Await _diensten.Facturen.FacturenplanAsync(_projectId)
            Dim regie = Await _diensten.Facturen.RegieTeFacturerenAsync(_projectId)
            ' For a project that is not found, only an empty-state card is shown. The old row
            ' collections and the _stappen state are left as they were.
            If _plan Is Nothing Then
                Content = Kaart.Leeg(VtF($"Project {_projectId} bestaat niet (meer)."), "zoeken")
                Return
            End If
            ' _stappen is switched off before the rows are replaced. Begin is posted only after
            ' Bouw, at Background priority, so it runs after work queued at higher priority on the
            ' UI thread.
            _stappen.Uit()
            _planRijen.Clear()
            For Each l In _plan.Lijnen
                _planRijen.Add(NieuwePlanRij(l))
            Next
            _regieRijen.Clear()
            For Each r In regie
                Dim k As New RegieKeuze(r)
                ' Every change of a choice refreshes the regie total. The handler goes away with
                ' its RegieKeuze object at the next reload.
                AddHandler k.PropertyChanged, Sub(s2, e2) ToonRegieSom()
                _regieRijen.Add(k)
            Next
            ' Cleared before Bouw so the first plan total carries no "not saved" note.
            _gewijzigd = False
            Bouw()
            Dispatcher.UIThread.Post(Sub() _stappen.Begin(), DispatcherPriority.Background)
        Catch ex As Exception
            ' A load failure replaces the whole panel with the error text, including after a save
            ' or an invoice.
            Content = Kaart.CreateTextBlock(Vt("Laden mislukt: ") & ex.Message, "Muted")
        End Try
    End Function

    ''' <summary>Het bewaren; False als het niet lukte (de melding staat dan in beeld).</summary>
    Private Async Function BewaarAsync() As Task(Of Boolean)
        ' Commits an open cell edit so its text reaches the Planlijn before the rows are copied
        ' into the plan.
        _planTabel?.CommitEdit()
        _plan.BedragBestelling = LeesBedrag(_bestelling.Text)
        _plan.Voorschot = LeesBedrag(_voorschot.Text)
        _plan.MetVoorschot = _metVoorschot.IsChecked.GetValueOrDefault()
        ' Once set, the partial-invoice flag stays on; a plan that has any rows turns it on.
        _plan.Deelfacturen = _plan.Deelfacturen OrElse _planRijen.Count > 0
        _plan.Lijnen = _planRijen.Select(Function(r) r.Lijn).ToList()
        Try
            Dim fout = Await _diensten.Facturen.BewaarFacturenplanAsync(_plan)
            ' An error text from the service is shown and nothing is reloaded, so the edits stay
            ' on screen and _gewijzigd stays set.
            If fout <> "" Then
                Melding(Vt(fout))
                Return False
            End If
            ' Reloads first and then sets the message; the message survives because the reused
            ' _melding control is placed into the new layout.
            Await LaadAsync()
            Melding("Bewaard.")
            Return True
        Catch ex As Exception
            Melding(Vt("Bewaren lukte niet: ") & ex.Message)
            Return False
        End Try
    End Function

    '''<summary>De voorschotfactuur maken: een eigen factuur met het voorschot van het plan,
    ''' na bevestiging; wat nog niet bewaard is, wordt eerst bewaard.</summary>
    Private Async Function VoorschotAsync() As Task
        ' Refuses an advance that is zero, negative or cannot be parsed.
        If LeesBedrag(_voorschot.Text) <= 0 Then
            Melding("Vul eerst het bedrag van het voorschot in.")
            Return
        End If
        ' Het voorschot aanzetten en zo nodig eerst bewaren.
        _metVoorschot.IsChecked = True
        ' Ticking the box marks a change through its handler when the saved plan had no advance.
        ' Saving then reloads, so _plan below holds the amount as saved.
        If _gewijzigd OrElse Not _plan.MetVoorschot Then
            If Not Await BewaarAsync() Then Return
        End If
        Dim bedrag = _plan.Voorschot
        ' Only an answer of 1, which goes with the "Factuur maken" button, continues.
        If Await Dialoog.VraagAsync(Me, "Voorschotfactuur maken?",
                                    VtF($"Er komt een factuur voor {_plan.Klant} met het voorschot van {Fmt.Prijs(bedrag)} excl. btw, met de btw, referenties en het werfadres van het project. ") &
                                    Vt("Het voorschot gaat er later af op de deelfactuur (of vordering) waarna wat overblijft kleiner is dan het voorschot."),
                                    "Annuleren", "Factuur maken") <> 1 Then Return
        ' The service call is passed as a function, so it starts inside FactureerAsync's error
        ' handling.
        Await FactureerAsync(Function() _diensten.Facturen.VoorschotFacturerenAsync(_projectId), "Het voorschot is gefactureerd.")
    End Function

    '''<summary>Eén deelfactuur voor de gekozen lijn van het plan, na bevestiging. Is er iets
    ''' gewijzigd, dan wordt eerst bewaard en de lijn opnieuw gezocht op haar omschrijving.</summary>
    Private Async Function DeelfactuurAsync() As Task
        Dim r = TryCast(_planTabel?.SelectedItem, PlanRij)
        If r Is Nothing Then
            Melding("Kies eerst de lijn van het plan die je wil factureren.")
            Return
        End If
        If r.Lijn.Gefactureerd Then
            Melding(VtF($"Die lijn is al gefactureerd op factuur {r.Lijn.Factuur}."))
            Return
        End If
        Dim omschrijving = r.Lijn.Omschrijving
        ' Counts the uninvoiced rows with the same description that come before the chosen one.
        ' Example: "Fase 1" (invoiced), "Fase 1", "Fase 2", "Fase 1" (chosen) gives 1, so after a
        ' save the second uninvoiced "Fase 1" is taken.
        Dim zelfde = _planRijen.TakeWhile(Function(x) x IsNot r).Count(Function(x) Not x.Lijn.Gefactureerd AndAlso x.Lijn.Omschrijving = omschrijving)
        ' Without unsaved changes, the selected row object is used as it is.
        If _gewijzigd Then
            If Not Await BewaarAsync() Then Return
            ' Saving reloads the panel with new row objects, so the chosen line is found again by
            ' its description and its position among the uninvoiced lines with that exact text; if
            ' none is left, the method stops without a message.
            r = _planRijen.Where(Function(x) Not x.Lijn.Gefactureerd AndAlso x.Lijn.Omschrijving = omschrijving).ElementAtOrDefault(zelfde)
            If r Is Nothing Then Return
        End If
        ' The sequence number is read after any reload, so it belongs to the saved line that the
        ' service will look up.
        Dim volgnr = r.Lijn.Volgnr
        Dim tekst = VtF($"Er komt een factuur voor {_plan.Klant}: ""{r.Lijn.Omschrijving}"" 1 × sog {Fmt.Prijs(r.Lijn.Bedrag)} excl. btw, met de btw, referenties en het werfadres van het project.")
        ' The note about deducting the advance is added only when an advance invoice exists and
        ' has not been settled yet.
        If _plan.VoorschotFactuur <> "" AndAlso Not _plan.VoorschotVerrekend Then
            tekst &= VtF($" Blijft er daarna minder over dan het voorschot ({Fmt.Prijs(_plan.Voorschot)}), dan gaat het voorschot er nu af.")
        End If
        If Await Dialoog.VraagAsync(Me, "Deelfactuur maken?", tekst, "Annuleren", "Factuur maken") <> 1 Then Return
        ' The success message uses the description captured before the save.
        Await FactureerAsync(Function() _diensten.Facturen.DeelfactuurAsync(_projectId, volgnr), VtF($"""{omschrijving}"" is gefactureerd."))
    End Function

    '''<summary>De factuur maken; lukt het, dan wordt het paneel opnieuw geladen en kan de
    ''' factuur meteen geopend worden.</summary>
    Private Async Function FactureerAsync(maak As Func(Of Task(Of DocumentResultaat)), klaar As String) As Task
        Try
            ' Calling the function inside Try means that both a thrown exception and a returned
            ' error text end up as a message in the panel.
            Dim res = Await maak()
            ' On an error nothing is reloaded, and the panel keeps its current state.
            If res.Fout <> "" Then
                Melding(Vt("Factureren lukte niet: ") & Vt(res.Fout))
                Return
            End If
            ' Reloads first, so the new invoice shows as fixed on its plan line and invoiced regie
            ' rows are gone. The message and the dialog follow.
            Await LaadAsync()
            Melding(VtF($"{Vt(klaar)} Factuur {res.Nummer}."))
            ' An answer of 1, "Factuur open", opens the new invoice; anything else stays on the
            ' panel.
            If Await Dialoog.VraagAsync(Me, VtF($"Factuur {res.Nummer} gemaakt"),
                                        VtF($"{Vt(klaar)} De factuur staat klaar om na te kijken, af te drukken of te versturen."),
                                        "Hier blijven", "Factuur openen") = 1 Then OpenFactuur(res.Nummer)
        Catch ex As Exception
            Melding(Vt("Factureren lukte niet: ") & ex.Message)
        End Try
    End Function

    '''<summary>Eén regie-factuur met de gekozen rijen, aan de prijzen uit de nacalculatie:
    ''' elke rij een lijn, of samengevat per soort. Daarna staan de rijen in de nacalculatie
    ''' als gefactureerd.</summary>
    Private Async Function RegieAsync() As Task
        ' The Regierij objects of the ticked rows are passed to the service.
        Dim gekozen = _regieRijen.Where(Function(r) r.Kies).Select(Function(r) r.Rij).ToList()
        If gekozen.Count = 0 Then
            Melding("Kies eerst de rijen die je wil factureren.")
            Return
        End If
        ' When the regie card was built without the checkbox, the null-propagated value falls back
        ' to False, which gives one line per row.
        Dim opties As New RegieFactuurOpties With {.Samenvatten = If(_samenvatten?.IsChecked, False)}
        If Await Dialoog.VraagAsync(Me, "Regie factureren?",
                                    VtF($"Er komt een factuur voor {_plan.Klant} met {gekozen.Count} rij{VerkoopTaal.PluralSuffix(gekozen.Count, "en")} uit de nacalculatie ({Fmt.Prijs(gekozen.Sum(Function(r) r.Bedrag))} excl. btw)") &
                                    Vt(If(opties.Samenvatten, ", samengevat per soort", ", elke rij een lijn")) &
                                    Vt(". Daarna staan ze in de nacalculatie als gefactureerd; haal je een lijn weer van de factuur, dan komt de rij weer vrij."),
                                    "Annuleren", "Factuur maken") <> 1 Then Return
        ' After success the reload fetches the rows still to invoice, so the invoiced ones no
        ' longer appear.
        Await FactureerAsync(Function() _diensten.Facturen.RegieFacturerenAsync(_projectId, gekozen, opties), "De regie is gefactureerd.")
    End Function

End Class
