' Two dialog-driven edits on the quote grid, both working on the in-memory quote (_offerte,
' _rijen, _grid) and reporting through _melding. The merge path turns the chosen posts into
' members of one element at the first post's place and swaps the grid row. The formula path loads
' the shared formula list and can write a result into the chosen post's quantity and remark. Each
' path shows its dialog first and then checks that its target row is still in _rijen before
' changing anything.
Imports Avalonia.Controls
Imports Avalonia.Controls.Primitives
Imports Avalonia.Interactivity
Imports Avalonia.Layout
Imports Avalonia.Media
Imports PrivoNix.Geldstromen
Imports PrivoNix.Offertes

Partial Public Class OfferteView
    Inherits UserControl
    Implements IHerkenbaar, ILaadbaar

    ''' <summary>
    ''' Gekozen posten samenvoegen tot één element op de plaats van de eerste post: elke
    ''' gekozen post wordt een middel van dit element.
    ''' </summary>
    Private Async Function SamenvoegenAlsMiddelenAsync() As Task
        ' Without both move and delete rights, or with no quote loaded, the method returns without
        ' any message.
        If Not _magVerplaatsen OrElse Not _magWeg OrElse _offerte Is Nothing Then Return

        Dim gekozen = GekozenBlok()
        ' Only posts that are not elements get merged; elements in the selection are just counted
        ' and stay as they are.
        Dim posten = gekozen.Where(Function(x) x.Lijn.IsPost AndAlso Not x.Lijn.IsElement).ToList
        Dim aantalElementen = gekozen.Where(Function(x) x.Lijn.IsPost AndAlso x.Lijn.IsElement).Count()
        ' An empty post list ends here, and the hint depends on whether the selection held only
        ' elements or nothing usable.
        If posten.Count = 0 Then
            _melding.Text = If(aantalElementen > 0,
                "Dit is al een element. Kies de posten die je wil samenvoegen (Ctrl+klik of Shift+klik).",
                "Kies eerst de posten die je wil samenvoegen (Ctrl+klik of Shift+klik; een titel neemt alles eronder mee).")
            Return
        End If
        ' The first post is the base: its row keeps its place in the grid, and the other posts are
        ' removed further down.
        Dim basis = posten(0)
        ' The total before the merge, shown in the checkbox and in the final message; posts of 100
        ' and 250 give 350.
        Dim prijsVoor = posten.Sum(Function(x) x.Lijn.Totaal)

        ' The limit is 255 only when the DescrMax255 option is on; otherwise MaxLength stays 0.
        Dim omschrijvingVak = New TextBox With {.Text = "Nieuwe post", .MaxLength = If(OfferteOpties.Lees("DescrMax255"), 255, 0)}
        ' Selecting all on display lets typing replace the default text at once.
        AddHandler omschrijvingVak.AttachedToVisualTree, Sub(s, e) CType(s, TextBox).SelectAll()
        ' Standaard blijft de prijs behouden; het verschil komt in de extra kost.
        Dim vinkBehoud = New CheckBox With {
            .Content = VtF($"Prijs behouden ({Fmt.Euro(prijsVoor)}): het verschil komt in de extra kost van het element"),
            .IsChecked = True}
        ToolTip.SetTip(vinkBehoud, "Uit: zoals TALTENIX rekent het element opnieuw met de opslag van de eerste post, en de extra kost van de andere posten valt weg.")
        Dim inhoud = New StackPanel With {.Spacing = 8}
        ' With an empty position, the text falls back to a generic name for the first post.
        Dim naam = If(basis.Positie <> "", Vt("post ") & basis.Positie, Vt("de eerste post"))
        inhoud.Children.Add(Kaart.CreateTextBlock(VtF($"{posten.Count} post{VerkoopTaal.PluralSuffix(posten.Count, "en")} worden de middelen van één element op de plaats van {naam}: aantal 1, eenheid sog. ") &
            Vt("Elk middel houdt het artikel, de hoeveelheid, de kostprijzen, de norm en de uurkost van zijn post."), "Muted"))
        If aantalElementen > 0 Then
            inhoud.Children.Add(Kaart.CreateTextBlock(VtF($"{aantalElementen} element{VerkoopTaal.PluralSuffix(aantalElementen, "en")} in je keuze blijven staan, zoals in TALTENIX."), "Muted"))
        End If
        ' Variant or unapproved posts are only counted for a warning; they are merged all the
        ' same.
        Dim nietMee = posten.Where(Function(x) Not x.Lijn.TeltMee).Count()
        If nietMee > 0 Then
            inhoud.Children.Add(Kaart.CreateTextBlock(VtF($"Opgelet: {nietMee} van deze posten {If(nietMee = 1, Vt("is", "ww"), Vt("zijn", "ww"))} variant of niet goedgekeurd. Als middel tellen ze wel mee."), "Muted"))
        End If
        inhoud.Children.Add(Kaart.CreateTextBlock("Omschrijving van het element", "FieldLabel"))
        inhoud.Children.Add(omschrijvingVak)
        inhoud.Children.Add(vinkBehoud)
        inhoud.Children.Add(Kaart.CreateTextBlock("Ctrl+Z maakt het ongedaan; bewaard wordt pas als je bewaart.", "Muted"))
        ' Wrapping is set here on all text blocks at once, so the long texts fit the 600-wide
        ' dialog.
        For Each blok In inhoud.Children.OfType(Of TextBlock)()
            blok.TextWrapping = TextWrapping.Wrap
        Next

        Dim antw = Await Dialoog.ToonAsync(Vanaf,
            "Samenvoegen als middelen van één post", inhoud, 600, "Annuleren", "Samenvoegen")
        ' Only answer 1 continues. The grid can change during the await, so a base row that is
        ' gone cancels the merge.
        If antw <> 1 OrElse Not _rijen.Contains(basis) Then Return

        ' The numbering state is read before the change and passed to NaWijziging afterwards.
        Dim volgdeNummering = VolgtNummering()
        ' Negatieve voorlopige id: geen botsing met echte nummers in de DB.
        _voorlopig = Math.Min(_voorlopig, 0) - 1
        Dim nieuwId = _voorlopig
        ' A null text counts as empty, and an empty description after trimming becomes "Nieuwe
        ' post".
        Dim omschrijving = If(omschrijvingVak.Text, "").Trim
        ' A null checkbox state counts as False, which means no price is kept.
        Dim nieuweMiddelen = Offerteacties.SamenvoegenAlsMiddelen(basis.Lijn, posten.Select(Function(x) x.Lijn).ToList, nieuwId, If(omschrijving = "", "Nieuwe post", omschrijving), vinkBehoud.IsChecked.GetValueOrDefault)
        _offerte.Middelen.AddRange(nieuweMiddelen)
        _offerte.GewijzigdeElementen.Add(nieuwId)
        ' The lookup is rebuilt after the AddRange so that _middelen also holds the new members
        ' under the new id.
        _middelen = _offerte.Middelen.ToLookup(Function(m) m.CompositionId)

        ' Each removed post is unhooked first, so it no longer raises RijGewijzigd once it is out
        ' of the grid.
        For Each x In posten.Skip(1)
            RemoveHandler x.Gewijzigd, AddressOf RijGewijzigd
            _rijen.Remove(x)
        Next
        ' A fresh row wraps the base line, carries over its edit right, and takes over the change
        ' handler from the old row at the same index.
        Dim nieuw = New OfferteRij(basis.Lijn) With {.MagBewerken = basis.MagBewerken}
        AddHandler nieuw.Gewijzigd, AddressOf RijGewijzigd
        RemoveHandler basis.Gewijzigd, AddressOf RijGewijzigd
        _rijen(_rijen.IndexOf(basis)) = nieuw
        ' The state is saved before NaWijziging runs with the numbering flag captured earlier.
        OnthoudStand()
        NaWijziging(volgdeNummering)
        ' Clearing the multi-selection first leaves only the new element selected; it is then
        ' scrolled into view and its detail shown.
        _grid.SelectedItems.Clear()
        _grid.SelectedItem = nieuw
        _grid.ScrollIntoView(nieuw, Nothing)
        ToonDetail()
        ' The message shows the total before and after the merge, so a price change made by an
        ' unticked box is visible.
        _melding.Text = VtF($"{posten.Count} post{VerkoopTaal.PluralSuffix(posten.Count, "en")} samengevoegd tot één element met {nieuweMiddelen.Count} middel{VerkoopTaal.PluralSuffix(nieuweMiddelen.Count, "en")} ") &
            VtF($"({Fmt.Euro(prijsVoor)} → {Fmt.Euro(nieuw.Lijn.Totaal)}). Ctrl+Z maakt het ongedaan. Niet bewaard.")
    End Function

    ''' <summary>
    ''' Offerteformules: een naam voor een rekensom met artikelnummers van de offerte. Wie op
    ''' de rij van een post staat, zet de berekening als aantal van die post (de hoeveelheden
    ''' komen uit de offerteregels; artikelnummers in vierkante haken). De formulelijst geldt
    ''' voor alle offertes en wordt ook in TALTENIX bewaard.
    ''' </summary>
    Private Async Function FormulesVensterAsync() As Task
        ' The window object is made before the quote check but is simply dropped when there is no
        ' quote.
        Dim venster As New FormulaActions() With {.View = Me}
        If _offerte Is Nothing Then Return
        Try
            ' A failed read shows the error and the dialog is never opened.
            venster.Formulas = Await _diensten.Offertes.FormulesAsync()
        Catch ex As Exception
            _melding.Text = Vt("Formules lezen lukte niet: ") & ex.Message
            Return
        End Try

        Dim gekozen = TryCast(_grid.SelectedItem, OfferteRij)
        If Not gekozen Is Nothing Then
            ' A selected row stays the target only if it is an editable post and moving is
            ' allowed; otherwise the extra button is left out.
            If Not gekozen.Lijn.IsPost OrElse Not gekozen.MagBewerken OrElse Not _magVerplaatsen Then gekozen = Nothing
        End If

        ' The window gets a list of the current lines at opening time.
        venster.Lines = _rijen.Select(Function(x) x.Lijn).ToList
        venster.FormulaList = New ListBox With {.Height = 150, .ItemsSource = venster.Formulas}
        venster.FormulaBox = New TextBox With {.Watermark = "naam = ([CODE1] + [CODE2]) / 8 + [CODE3]"}
        Dim perPost As New RadioButton With {
            .Content = "Posten met dat artikelnummer (""Element"" in TALTENIX)",
            .IsChecked = True,
            .GroupName = "formulesoort"}
        venster.MateriaallijstRadio = New RadioButton With {
            .Content = "Materiaallijst: ook het materiaal in de middelen van elementen (""Materiaal"" in TALTENIX)",
            .GroupName = "formulesoort"}
        ToolTip.SetTip(perPost, "De som van de hoeveelheden van de lijnen met dat artikelnummer (zonder titelhoeveelheid).")
        ToolTip.SetTip(venster.MateriaallijstRadio, "Zoals de materiaallijst van de offerte: goedgekeurde posten zonder variant, en het materiaal in de middelen × de hoeveelheid van de post.")
        venster.ResultText = Kaart.CreateTextBlock("", "SectionTitle")
        venster.MessageText = Kaart.CreateTextBlock("", "Muted")
        venster.MessageText.TextWrapping = TextWrapping.Wrap
        venster.ErrorText = Kaart.CreateTextBlock("", "Muted")
        venster.ErrorText.TextWrapping = TextWrapping.Wrap
        venster.SelectedFormulaId = 0
        venster.Result = Nothing
        ' Changed points to Recalculate, so the code after the dialog can recompute without a
        ' button click.
        venster.Changed = New NoArgAction(AddressOf venster.Recalculate)

        AddHandler venster.FormulaList.SelectionChanged, AddressOf venster.OnFormulaSelected
        AddHandler venster.FormulaBox.KeyDown, AddressOf venster.OnKeyDown
        ' Both radio buttons share one group, so switching either one changes perPost's state;
        ' this one handler covers both.
        AddHandler perPost.IsCheckedChanged, AddressOf venster.OnRecalculateClick

        ' Bewaren en Verwijderen alleen met schrijfrecht (_mag).
        venster.ButtonPanel = New WrapPanel With {.ItemSpacing = 8, .LineSpacing = 6}
        Dim knop As New TextTipToggleFunc(Of String, String, Boolean, Button)(AddressOf venster.AddButton)
        With knop.Invoke("Berekenen", "Het resultaat voor deze offerte (of Enter in het vak).", True)
            AddHandler .Click, AddressOf venster.OnRecalculateClick
        End With
        With knop.Invoke("Nieuw", "Een nieuwe formule typen.", True)
            AddHandler .Click, AddressOf venster.OnClearClick
        End With
        ' Save and Delete are enabled only with _mag; btnBewaar is kept for the extra handler
        ' below.
        Dim btnBewaar = knop.Invoke("Bewaren", "De formule bewaren in de lijst (voor alle offertes, ook in TALTENIX). Een gekozen formule wordt gewijzigd.", _mag)
        AddHandler btnBewaar.Click, AddressOf venster.OnSaveFormulaClicked
        With knop.Invoke("Verwijderen", "De gekozen formule uit de lijst halen (ook in TALTENIX).", _mag)
            AddHandler .Click, AddressOf venster.OnDeleteFormulaClicked
        End With

        venster.ListHost = New StackPanel With {.Spacing = 8}
        Dim tip = Kaart.CreateTextBlock("Zet artikelnummers tussen vierkante haken; elk nummer wordt de hoeveelheid van dat artikel in deze offerte. Rekenen kan met + - * / ^ en haakjes. Het deel vóór het =-teken is de naam. De lijst geldt voor alle offertes, ook in TALTENIX.", "Muted")
        tip.TextWrapping = TextWrapping.Wrap
        venster.ListHost.Children.Add(tip)
        ' With no saved formulas, a hint takes the list's place in the panel.
        venster.ListHost.Children.Add(If(venster.Formulas.Count = 0, CType(Kaart.CreateTextBlock("Nog geen formules bewaard.", "Muted"), Control), venster.FormulaList))
        venster.ListHost.Children.Add(Kaart.CreateTextBlock("Formule", "FieldLabel"))
        venster.ListHost.Children.Add(venster.FormulaBox)
        venster.ListHost.Children.Add(perPost)
        venster.ListHost.Children.Add(venster.MateriaallijstRadio)
        venster.ListHost.Children.Add(venster.ButtonPanel)
        venster.ListHost.Children.Add(venster.ResultText)
        venster.ListHost.Children.Add(venster.MessageText)
        venster.ListHost.Children.Add(venster.ErrorText)
        ' Only when the list started empty does Save get a second Click handler, OnListRestore.
        If venster.Formulas.Count = 0 Then AddHandler btnBewaar.Click, AddressOf venster.OnListRestore
        AddHandler venster.FormulaBox.AttachedToVisualTree, AddressOf venster.OnPanelAttached

        ' Bij een gekozen post kan het resultaat het aantal van die post worden.
        Dim antw As Integer
        ' The button label uses the position, or the line description when the position is empty.
        Dim postOpPlaats = If(gekozen Is Nothing, "", VtF($"Als aantal van post {If(gekozen.Positie <> "", gekozen.Positie, gekozen.Lijn.Omschrijving)}"))
        ' The second button, which sets the quantity, appears only when a target post exists.
        If gekozen Is Nothing Then
            antw = Await Dialoog.ToonAsync(Vanaf, "Formules", venster.ListHost, 680, "Sluiten")
        Else
            antw = Await Dialoog.ToonAsync(Vanaf, "Formules", venster.ListHost, 680, "Sluiten", postOpPlaats)
        End If
        If antw = 1 AndAlso Not gekozen Is Nothing Then
            ' Recomputing here makes the result follow the current formula text, even if Berekenen
            ' was never pressed.
            venster.Changed.Invoke()   ' alsnog berekenen
            If Not venster.Result.HasValue Then
                _melding.Text = "Geen resultaat om als aantal te zetten."
            Else
                ' A row that was removed while the dialog was open is skipped without a message.
                If _rijen.Contains(gekozen) Then
                    gekozen.Lijn.Aantal = venster.Result.Value
                    Dim formuleTekst = If(venster.FormulaBox.Text, "").Trim
                    ' The formula goes in brackets on a new line after any existing remark: remark
                    ' "oud" and formula "x = [A]" give "oud", then "[x = [A]]" on the next line.
                    gekozen.Lijn.Opmerking = If(gekozen.Lijn.Opmerking = "", "", gekozen.Lijn.Opmerking & vbCrLf) & "[" & formuleTekst & "]"
                    ' Reken recalculates the line with the new quantity before NaActie runs.
                    Reken(gekozen.Lijn)
                    NaActie()
                    ' The quantity is shown with up to four decimals, and the message notes that
                    ' nothing has been saved yet.
                    _melding.Text = VtF($"Aantal van post {gekozen.Positie} = {venster.Result.Value:#,##0.####} (formule, ook in de opmerking). Ctrl+Z maakt het ongedaan. Niet bewaard.")
                End If
            End If
        End If
    End Function

End Class
