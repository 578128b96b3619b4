' Lets the user round the unit prices of quote lines, turn the quote into a document or a
' maintenance contract, and restore a saved version. Rounding lists the editable, unlocked lines
' and asks for decimals and a direction in a dialog. It then writes each changed price through
' ZetComponent while _zelfdeBezig is raised, and records and redraws the state once at the end.
' The other three actions share a guard: if _gewijzigd is set, the user must save first. If the
' save leaves _gewijzigd set, the action stops.
Imports Avalonia.Controls
Imports Avalonia.Controls.Primitives
Imports Avalonia.Input
Imports Avalonia.Layout
Imports Avalonia.Media
Imports PrivoNix.Offertes

Partial Public Class OfferteView
    Inherits UserControl

    ' === afronden (eenheidsprijzen + verschil in de extra kost) ===========
    '
    ' Een prijs vervangen gebeurt via ZetComponent. Kostprijzen en factoren
    ' blijven zoals ze zijn, het verschil komt in de extra kost van de post.
    ' Vergrendelde posten worden overgeslagen.

    Private Async Function AfrondenAsync() As Task
        ' Item1 holds the rows to act on. Item2 is true when nothing was chosen, so every line
        ' applies, which is why the dialog text switches between "alle" and "gekozen".
        Dim gekozen = ActiePosten()
        ' Only rows that may be edited and are not locked are kept. If none remain, the method
        ' stops with a message before any dialog is shown.
        Dim mogelijk = gekozen.Item1.Where(
            Function(rij) rij.MagBewerken AndAlso Not rij.Lijn.Vergrendeld).ToList()
        If mogelijk.Count = 0 Then
            _melding.Text = "Geen posten om af te ronden (vergrendelde posten blijven zoals ze zijn)."
            Return
        End If

        Dim decimalen As New NumericUpDown With {
            .Minimum = 0, .Maximum = 4, .Increment = 1, .Value = 2, .FormatString = "0"}
        decimalen.Width = 120
        decimalen.HorizontalAlignment = HorizontalAlignment.Left

        Dim gewoonAfronden As New RadioButton With {
            .Content = "Gewoon afronden", .IsChecked = True, .GroupName = "afronden"}
        Dim omhoog As New RadioButton With {
            .Content = "Omhoog", .GroupName = "afronden"}
        Dim omlaag As New RadioButton With {
            .Content = "Omlaag", .GroupName = "afronden"}

        Dim inhoud As New StackPanel With {.Spacing = 6}
        inhoud.Children.Add(Kaart.CreateTextBlock(
            If(gekozen.Item2,
               VertaalFuncties.VtF($"Geldt voor alle {mogelijk.Count} posten (kies eerst lijnen om er minder te doen)."),
               VertaalFuncties.VtF($"Geldt voor de {mogelijk.Count} gekozen posten.")), "Muted"))
        inhoud.Children.Add(Kaart.CreateTextBlock("Decimalen", "FieldLabel"))
        inhoud.Children.Add(decimalen)
        inhoud.Children.Add(gewoonAfronden)
        inhoud.Children.Add(omhoog)
        inhoud.Children.Add(omlaag)
        Dim toelichting = Kaart.CreateTextBlock(
            "Het verschil komt in de extra kost van de post, zoals TALTENIX: kostprijzen en factoren blijven.", "Muted")
        toelichting.TextWrapping = TextWrapping.Wrap
        inhoud.Children.Add(toelichting)

        ' The dialog returns the index of the pressed button. Only 1, "Afronden", continues, so
        ' cancelling or closing the dialog changes nothing.
        If Await Dialoog.ToonAsync(Vanaf, "Eenheidsprijzen afronden", inhoud, 480, "Annuleren", "Afronden") <> 1 Then
            Return
        End If

        ' NumericUpDown.Value is nullable. A cleared field falls back to 2 decimals.
        Dim dec = CInt(If(decimalen.Value, 2))
        ' Afronden receives 0 for ordinary rounding, 1 for up and 2 for down. Ordinary is the
        ' fallback when neither other button is checked.
        Dim wijze = If(omhoog.IsChecked, 1, If(omlaag.IsChecked, 2, 0))
        Dim totaalVoor As Double = mogelijk.Sum(Function(rij) rij.Lijn.Totaal)
        Dim aantal = 0
        ' The flag stays raised for the whole loop, and Finally lowers it even when a ZetComponent
        ' call throws halfway.
        _zelfdeBezig = True
        Try
            For Each rij In mogelijk
                Dim oud As Double = rij.Lijn.Eenheidsprijs
                Dim nieuw As Double = Afronden(oud, dec, wijze)
                ' A change smaller than 0.0000001 counts as no change. Such a row is neither
                ' rewritten nor counted in aantal.
                If Math.Abs(nieuw - oud) < 0.0000001 Then Continue For
                rij.ZetComponent(Sub(l) l.Eenheidsprijs = nieuw)
                aantal += 1
            Next
        Finally
            _zelfdeBezig = False
        End Try
        ' The state is recorded and the detail redrawn once, after all rows have changed, not once
        ' per row.
        OnthoudStand()
        ToonDetail()
        ' The same rows are summed again, so the message shows the before and after totals of
        ' exactly the rounded set.
        Dim totaalNa As Double = mogelijk.Sum(Function(rij) rij.Lijn.Totaal)
        _melding.Text = If(aantal = 0,
            "Alle eenheidsprijzen waren al afgerond.",
            VertaalFuncties.VtF($"{aantal} eenheidsprijzen afgerond op {dec} decimalen ({Fmt.Euro(totaalVoor)} → {Fmt.Euro(totaalNa)}). Niet bewaard."))
    End Function

    ' === doorboeken ========================================================
    '
    ' Eerst bewaren of opgeven. Daarna maakt OfferteNaarDocument het
    ' document; komt er een scherm terug, dan wordt de offerte ontgrendeld
    ' en gaat de toepassing naar dat scherm.

    Private Async Function NaarDocumentAsync(doel As OfferteNaarDocument.Doel) As Task
        If _gewijzigd Then
            Dim keuze = Await Dialoog.VraagAsync(Vanaf, "Eerst bewaren",
                "De offerte heeft niet bewaarde wijzigingen. Eerst bewaren en dan doorboeken?",
                "Annuleren", "Bewaren en doorboeken")
            If keuze <> 1 Then Return
            Await BewaarAsync()
            ' If _gewijzigd is still set after BewaarAsync, the save did not take, so nothing is
            ' converted from an unsaved quote.
            If _gewijzigd Then Return
        End If

        Try
            ' Item1 is a message, and an empty message leaves the current one. Item2 is the screen
            ' to open, or Nothing when there is no screen.
            Dim antwoord = Await OfferteNaarDocument.MaakAsync(Me, _diensten, _id, doel)
            If antwoord.Item1 <> "" Then _melding.Text = antwoord.Item1
            If antwoord.Item2 IsNot Nothing Then
                ' The quote is unlocked before the application leaves this view for the returned
                ' screen.
                Await OntgrendelAsync()
                _diensten.Ga(antwoord.Item2)
            End If
        Catch ex As Exception
            ' Any failure in creating the document is shown as a message instead of escaping the
            ' event handler.
            _melding.Text = VertaalFuncties.Vt("Doorboeken lukte niet: ") & ex.Message
        End Try
    End Function

    ' === onderhoudscontract ================================================
    '
    ' Hetzelfde verloop als doorboeken: eerst bewaren of opgeven, dan maakt
    ' NaarOnderhoudscontract.DoeAsync het contract en gaat de toepassing
    ' naar het scherm dat terugkomt.

    Private Async Function NaarOnderhoudAsync() As Task
        If _gewijzigd Then
            Dim keuze = Await Dialoog.VraagAsync(Vanaf, "Eerst bewaren",
                "De offerte heeft niet bewaarde wijzigingen. Eerst bewaren?",
                "Annuleren", "Bewaren en verder")
            If keuze <> 1 Then Return
            Await BewaarAsync()
            If _gewijzigd Then Return
        End If

        Try
            ' The source kind "offerte" and the quote id tell the contract step where its data
            ' comes from.
            Dim antwoord = Await NaarOnderhoudscontract.DoeAsync(Me, _diensten, "offerte", _id)
            If antwoord.Item1 <> "" Then _melding.Text = antwoord.Item1
            If antwoord.Item2 IsNot Nothing Then
                Await OntgrendelAsync()
                _diensten.Ga(antwoord.Item2)
            End If
        Catch ex As Exception
            _melding.Text = VertaalFuncties.Vt("Naar het onderhoudscontract lukte niet: ") & ex.Message
        End Try
    End Function

    ' === geschiedenis (terugzetten naar een bewaarde versie) ==============
    '
    ' Eerst bewaren of opgeven. Is er een versie teruggezet, dan wordt de
    ' offerte opnieuw geladen.

    Private Async Function GeschiedenisAsync() As Task
        If _gewijzigd Then
            Dim keuze = Await Dialoog.VraagAsync(Vanaf, "Eerst bewaren",
                "De offerte heeft niet bewaarde wijzigingen. Eerst bewaren?",
                "Annuleren", "Bewaren en verder")
            If keuze <> 1 Then Return
            Await BewaarAsync()
            If _gewijzigd Then Return
        End If
        ' Restoring is only offered as allowed when the user has rights and holds the lock. A
        ' False result means nothing was restored, so there is no reload.
        If Not Await Versiegeschiedenis.ToonAsync(Me, _diensten, "offerte", _id, _mag AndAlso _vergrendeld) Then Return

        ' The quote is reloaded from storage so the view shows the restored version.
        Await LaadAsync(False)
        _melding.Text = "Teruggezet naar de gekozen versie."
    End Function

End Class
