' A user control that loads order-proposal rows from the stock service and shows them in a grid
' with a checkbox and an editable quantity, then turns the checked rows into order documents. The
' constructor builds the layout and posts LaadAsync to the UI thread. LaadAsync replaces _rijen
' and the grid source, then calls Tel. Vink, the checkbox column and MaakAsync all end in Tel,
' which derives the button caption, its enabled state and the status text from _rijen alone.
' MaakAsync commits pending edits, asks for confirmation, calls BestellenAsync, reloads, and
' passes the created numbers on for sending.
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Interactivity
Imports Avalonia.Layout
Imports Avalonia.Media
Imports Avalonia.Threading
Imports PrivoNix.Voorraad

''' <summary>Bestelvoorstel: wat onder het minimum zit (rekening houdend met wat al besteld is), aangevuld tot het maximum in veelvouden van de bestelhoeveelheid, zoals in TALTENIX; per artikel aanvinkbaar, en "bestelbonnen maken" maakt per leverancier een bestelbon naar de voorraad.</summary>
Public Class BestelvoorstelView
    Inherits UserControl
    Private ReadOnly _diensten As Diensten
    ''' <summary>
    ''' Taken once at construction. When it is Nothing, the back button opens a new VoorraadView
    ''' instead.
    ''' </summary>
    Private ReadOnly _terugNaar As Control
    Private ReadOnly _grid As New DataGrid() With {.AutoGenerateColumns = False, .SelectionMode = DataGridSelectionMode.Single, .CanUserSortColumns = False}
    Private ReadOnly _melding As TextBlock = Kaart.CreateTextBlock("", "Muted")
    Private ReadOnly _maak As New Button() With {.Content = "Bestelbonnen maken"}
    ''' <summary>
    ''' LaadAsync replaces this list as a whole, and the grid's ItemsSource points at the same
    ''' instance.
    ''' </summary>
    Private _rijen As New List(Of BestelvoorstelRij)

    Public Sub New(ByVal diensten As Diensten)
        Me._diensten = diensten
        Me._terugNaar = diensten.NeemTerug()
        _melding.TextWrapping = TextWrapping.Wrap
        Dim terug = New Button() With {.Content = If(Me._terugNaar IsNot Nothing, "← Terug", "← Voorraad"), .VerticalAlignment = VerticalAlignment.Top, .Margin = New Thickness(0, 0, 12, 0)}
        terug.Classes.Add("Terug")
        AddHandler terug.Click, Sub() Me._diensten.Ga(If(Me._terugNaar, New VoorraadView(Me._diensten)))
        Dim tekst = New StackPanel() With {.Spacing = 4}
        tekst.Children.Add(Kaart.CreateTextBlock("Bestelvoorstel", "PageTitle"))
        Dim inleiding = Kaart.CreateTextBlock("Wat onder het minimum zit (rekening houdend met wat al besteld is), aangevuld tot het maximum in veelvouden van de bestelhoeveelheid, zoals in TALTENIX. Artikels zonder bestelhoeveelheid of leverancier worden niet aangevinkt.", "PageSubtitle")
        inleiding.TextWrapping = TextWrapping.Wrap
        tekst.Children.Add(inleiding)
        Dim koptekst = New Grid() With {.ColumnDefinitions = New ColumnDefinitions("Auto,*"), .Margin = New Thickness(0, 0, 0, 12)}
        koptekst.Children.Add(terug)
        Grid.SetColumn(tekst, 1)
        koptekst.Children.Add(tekst)
        ' A change to the checkbox calls Tel, so the button caption follows each tick.
        Me._grid.Columns.Add(Kolom.Vink("", "Kiezen", Sub() Me.Tel(), 44))
        Me._grid.Columns.Add(Kolom.Tekst("Artikel", "Code", 160, 0, Nothing))
        Me._grid.Columns.Add(Kolom.Lang("Omschrijving", "Omschrijving", 180, Nothing, 3, False))
        Me._grid.Columns.Add(Kolom.Bewerkbaar("Bestellen", "AantalTekst", 90, True, 0))
        Me._grid.Columns.Add(Kolom.Lang("Leverancier", "Leverancier", 120, Nothing, 2, False))
        Me._grid.Columns.Add(Kolom.Tekst(Vt("Locatie", "voorraad"), "Locatie", 100, 0, Nothing))
        Me._grid.Columns.Add(Kolom.Rechts("Voorraad", "Voorraad", "{0:#,##0.##}", 70, False))
        Me._grid.Columns.Add(Kolom.Rechts("Besteld", "Besteld", "{0:#,##0.##}", 70, False))
        Me._grid.Columns.Add(Kolom.Rechts("Min", "Minimum", "{0:#,##0.##}", 55, False))
        Me._grid.Columns.Add(Kolom.Rechts("Max", "Maximum", "{0:#,##0.##}", 55, False))
        Me._grid.Columns.Add(Kolom.Rechts("Per", "Bestelhoeveelheid", "{0:#,##0.##}", 50, False))
        ' The column is added only when cost prices are not hidden. The format shows negatives
        ' with a minus sign and zero as "€ 0".
        If Not diensten.KostprijzenVerborgen Then Me._grid.Columns.Add(Kolom.Rechts("Kostprijs", "Kostprijs", "{0:€ #,##0.00;−€ #,##0.00;€ 0}", 85, False))
        For Each c As DataGridColumn In Me._grid.Columns
            ' Only "Bestellen" and the checkbox column, which has an empty header, stay editable.
            ' This depends on the header text matching exactly.
            If c.Header?.ToString() <> "Bestellen" AndAlso c.Header?.ToString() <> "" Then c.IsReadOnly = True
        Next
        _maak.Classes.Add("Primary")
        ' Visibility depends on both permission checks. Tel only toggles IsEnabled, so a hidden
        ' button stays hidden.
        Me._maak.IsVisible = Me._diensten.Mag(57, Aanmelding.Toegang.Wijzigen) AndAlso Me._diensten.Mag(35, Aanmelding.Toegang.Nieuw)
        AddHandler Me._maak.Click, Async Sub(ByVal s, ByVal e) Await Me.MaakAsync()
        Dim knoppen = New StackPanel() With {.Orientation = Orientation.Horizontal, .Spacing = 8, .Margin = New Thickness(0, 10, 0, 0)}
        Dim alles As New Button() With {.Content = "Alles aanvinken"}
        alles.Classes.Add("Secondary")
        AddHandler alles.Click, Sub(ByVal s, ByVal e) Me.Vink(True)
        Dim niets As New Button() With {.Content = "Niets aanvinken"}
        niets.Classes.Add("Secondary")
        AddHandler niets.Click, Sub(ByVal s, ByVal e) Me.Vink(False)
        Dim vernieuw As New Button() With {.Content = "Vernieuwen"}
        vernieuw.Classes.Add("Secondary")
        AddHandler vernieuw.Click, Async Sub(ByVal s, ByVal e) Await Me.LaadAsync()
        For Each knop In {alles, niets, vernieuw, _maak}
            knoppen.Children.Add(knop)
        Next
        _melding.VerticalAlignment = VerticalAlignment.Center
        knoppen.Children.Add(_melding)
        Dim rooster = New Grid() With {.RowDefinitions = New RowDefinitions("Auto,*,Auto")}
        rooster.Children.Add(koptekst)
        Grid.SetRow(_grid, 1)
        rooster.Children.Add(_grid)
        Grid.SetRow(knoppen, 2)
        rooster.Children.Add(knoppen)
        Me.Content = rooster
        ' Posting defers the first load until the constructor has returned.
        Dispatcher.UIThread.Post(Async Sub() Await Me.LaadAsync())
    End Sub

    Private Sub Vink(ByVal aan As Boolean)
        For Each r In Me._rijen
            ' "Alles aanvinken" still skips rows with no supplier (LeverancierId 0) or with
            ' Voorstel of 0 or less, while Vink(False) clears every row.
            r.Kiezen = aan AndAlso r.LeverancierId <> 0 AndAlso r.Voorstel > 0
        Next
        ' Setting the source to Nothing first makes the grid rebind the same list, so the changed
        ' Kiezen values appear.
        Me._grid.ItemsSource = Nothing
        Me._grid.ItemsSource = Me._rijen
        Me.Tel()
    End Sub

    Private Sub Tel()
        Dim gekozen = Me._rijen.Where(Function(r) r.Kiezen AndAlso r.LeverancierId <> 0).ToList()
        ' Example: three checked rows for suppliers 5, 5 and 8 give the caption "2 bestelbon(nen)
        ' maken (3 artikels)".
        Dim aantalLeveranciers = gekozen.Select(Function(r) r.LeverancierId).Distinct().Count()
        Me._maak.Content = If(gekozen.Count = 0, "Bestelbonnen maken", VtF($"{aantalLeveranciers} bestelbon(nen) maken ({gekozen.Count} artikels)"))
        Me._maak.IsEnabled = gekozen.Count > 0
        ' These counts can overlap, because a row without a supplier may also have no proposal.
        Dim zonder = Me._rijen.Where(Function(r) r.LeverancierId = 0).Count(),
            geen = Me._rijen.Where(Function(r) r.Voorstel <= 0).Count()
        ' Example: 10 rows, 2 without a supplier and 1 without a proposal give "10 artikels onder
        ' het minimum, 2 zonder leverancier, 1 zonder voorstel (…)."
        Me._melding.Text = If(Me._rijen.Count = 0, Vt("Niets onder het minimum."), VtF($"{Me._rijen.Count} artikels onder het minimum") _
            & If(zonder > 0, VtF($", {zonder} zonder leverancier"), "") _
            & If(geen > 0, VtF($", {geen} zonder voorstel (geen bestelhoeveelheid of al genoeg besteld)"), "") & ".")
    End Sub

    Private Async Function MaakAsync() As Task
        ' Committing first includes a quantity still being typed in the Bestellen cell.
        Me._grid.CommitEdit()
        ' Uses the same filter as Tel, so the confirmation counts match the button caption.
        Dim teBestellen = Me._rijen.Where(Function(r) r.Kiezen AndAlso r.LeverancierId <> 0).ToList()
        If teBestellen.Count = 0 Then Exit Function
        Dim leveranciers = teBestellen.Select(Function(r) r.LeverancierId).Distinct().Count()
        ' Continues only when the dialog returns 1, and any other result leaves without changes.
        If Await Dialoog.VraagAsync(Me, "Bestelbonnen maken", VtF($"{leveranciers} bestelbon(nen) maken voor {teBestellen.Count} artikels, naar de voorraad? Je kan ze daarna nog nakijken bij de bestelbonnen."), "Annuleren", "Maken") <> 1 Then Exit Function
        ' Disabled during the call. The Tel call in Finally enables it again, depending on the
        ' selection.
        Me._maak.IsEnabled = False
        Try
            Dim resultaat = Await Me._diensten.Voorraadbeheer.BestellenAsync(teBestellen, 0)
            ' A non-empty Item2 is shown as the failure text. The list is then not reloaded and
            ' keeps its rows.
            If resultaat.Item2 <> "" Then
                Me._melding.Text = Vt("Niet (alles) gemaakt: ") & Vt(resultaat.Item2)
                Exit Try
            End If
            ' The reload comes first because its Tel call rewrites _melding, and the created
            ' numbers are then put in front of that text.
            Await Me.LaadAsync()
            Me._melding.Text = VtF($"Gemaakt: bestelbon(nen) {String.Join(", ", resultaat.Item1)}. ") & Me._melding.Text
            ' Each entry is cut at its first space and only the part before it is passed on. For
            ' example, "B12 x" becomes "B12".
            Dim fout = Await Bestelbonverzending.VerstuurGekoppeldAsync(Me, Me._diensten, resultaat.Item1.Select(Function(x) x.Split(" "c, StringSplitOptions.None)(0)))
            ' A sending error is put in front of the existing text rather than replacing it.
            If fout <> "" Then Me._melding.Text = fout & " " & Me._melding.Text
        Catch ex As Exception
            ' The Finally block below still runs after this, so the button state is recomputed.
            Me._melding.Text = Vt("Maken lukte niet: ") & ex.Message
        Finally
            ' Tel rewrites the message as well, so the result or error shown above is kept.
            Dim melding = Me._melding.Text
            Me.Tel()
            Me._melding.Text = melding
        End Try
    End Function

    Private Async Function LaadAsync() As Task
        ' On success Tel overwrites this text, and on failure the error replaces it.
        Me._melding.Text = "Berekenen…"
        Try
            ' If this call throws, _rijen and the grid keep the previous rows.
            Me._rijen = Await Me._diensten.Voorraadbeheer.BestelvoorstelAsync()
            Me._grid.ItemsSource = Me._rijen
            Me.Tel()
        Catch ex As Exception
            Me._melding.Text = Vt("Berekenen lukte niet: ") & ex.Message
        End Try
    End Function
End Class
