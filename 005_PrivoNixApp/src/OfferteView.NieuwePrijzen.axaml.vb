' Updates the chosen offer posts to the prices currently in the library in two confirmed steps.
' The first dialog picks which price kinds (and optionally the norm) to update. PrijsplanAsync
' then builds a plan of new lines without touching the offer, and a second dialog shows the old
' and new unit prices. Only after that second confirmation does PasPrijsplanToe change the offer.
' Progress and errors go to the shared _melding status text.
Option Strict On
Option Explicit On
Option Infer On

Imports Avalonia.Controls
Imports Avalonia.Input
Imports Avalonia.Layout
Imports Avalonia.Media
Imports PrivoNix
Imports PrivoNix.Offertes

Partial Public Class OfferteView
    Inherits UserControl
    Implements IHerkenbaar, ILaadbaar

    ''' <summary>Bekijk de actuele prijzen die nu in de bibliotheek staan (materiaal, arbeid,
    ''' materieel, onderaanneming, element) voor de gekozen posten, en kies welke prijssoorten
    ''' worden bijgewerkt. Laat zien wat verandert (eenheidsprijs: oud → nieuw) en past het pas
    ''' toe na bevestiging; met een sneltoets is het terug te draaien.</summary>
    Private Async Function NieuwePrijzenAsync() As Task
        ' Item2 is true when no lines were selected; the dialog text then says the update covers
        ' all posts.
        Dim gekozen = ActiePosten()
        Dim posten = gekozen.Item1
        Dim geenLijnGekozen = gekozen.Item2
        ' With no posts there is nothing to plan, so it stops before any dialog opens.
        If posten.Count = 0 Then
            _melding.Text = "Er zijn geen posten."
            Return
        End If

        ' Welke prijssoorten bijwerken
        Dim soorten As (Integer, String)() = {(1, "Materiaal"), (2, "Arbeid"), (3, "Materieel"),
            (4, "Onderaanneming"), (5, "Element")}
        ' Keyed by the kind number (1 to 5), all checked by default; the keys of the ticked boxes
        ' become the set passed to PrijsplanAsync.
        Dim vinkjes = soorten.ToDictionary(Function(x) x.Item1,
            Function(x) New CheckBox() With {.Content = x.Item2, .IsChecked = True})
        Dim paneel As New StackPanel() With {.Spacing = 4}
        paneel.Children.Add(Kaart.CreateTextBlock(If(geenLijnGekozen,
            VertaalFuncties.VtF($"Geldt voor alle {posten.Count} posten (kies eerst lijnen om er minder te doen)."),
            VertaalFuncties.VtF($"Geldt voor de {posten.Count} gekozen posten.")), "Muted"))
        For Each vinkje As CheckBox In vinkjes.Values
            paneel.Children.Add(vinkje)
        Next
        ' The norm is left unchanged unless the user opts in, unlike the price kinds.
        Dim vinkjeNorm As New CheckBox() With {.Content = "Norm (uren per eenheid) ook uit de bibliotheek",
            .IsChecked = False}
        paneel.Children.Add(vinkjeNorm)
        Dim uitleg = Kaart.CreateTextBlock("De factoren blijven, behalve bij een post met een verkoopprijs (dan volgt de factor die verkoopprijs). De extra kost van de posten valt weg. Vergrendelde posten blijven zoals ze zijn.", "Muted")
        uitleg.TextWrapping = Avalonia.Media.TextWrapping.Wrap
        paneel.Children.Add(uitleg)

        Dim bevestig = Await Dialoog.ToonAsync(Vanaf, "Offerte aanpassen aan nieuwe prijzen en normen",
            paneel, 560, "Annuleren", "Bekijken wat er verandert")
        ' Only a result of 1 continues; cancelling or closing the dialog leaves the offer as it
        ' was.
        If bevestig <> 1 Then Return

        Dim gekozenSoorten As HashSet(Of Integer) = (From kv In vinkjes
            Where kv.Value.IsChecked.GetValueOrDefault() Select kv.Key).ToHashSet()
        Dim normOok As Boolean = vinkjeNorm.IsChecked.GetValueOrDefault()

        ' De actuele prijzen ophalen
        _melding.Text = "Prijzen ophalen…"
        Dim prijzen As List(Of (Rij As OfferteRij, Lijn As OfferteLijn, Samen As List(Of ElementMiddel)))
        Dim niet As List(Of String)
        ' A failure while fetching is shown in the status line and ends the action before anything
        ' is applied.
        Try
            Dim resultaat = Await PrijsplanAsync(posten, gekozenSoorten, normOok, False, Nothing, Nothing)
            prijzen = resultaat.Item1
            niet = resultaat.Item2
        Catch ex As Exception
            _melding.Text = VertaalFuncties.Vt("Prijzen ophalen lukte niet: ") & ex.Message
            Return
        End Try
        _melding.Text = ""

        ' An empty plan means no unit price would change; the info dialog lists at most 20 posts
        ' no longer found in the library.
        If prijzen.Count = 0 Then
            Await Dialoog.VraagAsync(Vanaf, "Niets te wijzigen",
                VertaalFuncties.Vt("De prijzen zijn al die van de bibliotheek.") &
                If(niet.Count > 0, VertaalFuncties.VtF($" Niet meer in de bibliotheek: {String.Join(", ", niet.Take(20))}."), ""), "OK")
            Return
        End If

        ' Het verschil tonen — de offerte zelf blijft nog ongemoeid
        Dim eerder As Double = prijzen.Sum(Function(p) p.Rij.Lijn.Totaal)
        Dim nadien As Double = prijzen.Sum(Function(p) p.Lijn.Totaal)
        Dim overzicht As New StackPanel() With {.Spacing = 8}
        overzicht.Children.Add(Kaart.CreateTextBlock(VertaalFuncties.VtF($"{prijzen.Count} {If(prijzen.Count = 1, VertaalFuncties.Vt("post krijgt"), VertaalFuncties.Vt("posten krijgen"))} een nieuwe eenheidsprijs: samen {Fmt.Euro(eerder)} → {Fmt.Euro(nadien)}."), "FieldLabel"))
        ' Each entry passes position, code, old unit price and new unit price to the change list.
        overzicht.Children.Add(Wijzigingslijst(prijzen.Select(Function(p) (p.Rij.Lijn.Positie, p.Rij.Lijn.Code,
            p.Rij.Lijn.Eenheidsprijs, p.Lijn.Eenheidsprijs))))
        If niet.Count > 0 Then
            ' At most 30 names are listed, with an ellipsis when there are more.
            Dim nietTekst = Kaart.CreateTextBlock(VertaalFuncties.VtF($"Niet meer in de bibliotheek ({niet.Count}): {String.Join(", ", niet.Take(30))}{If(niet.Count > 30, "…", "")}"), "Muted")
            nietTekst.TextWrapping = Avalonia.Media.TextWrapping.Wrap
            overzicht.Children.Add(nietTekst)
        End If
        Dim keuze = Await Dialoog.ToonAsync(Vanaf, "Nieuwe prijzen en normen", overzicht, 640, "Annuleren", "Toepassen")
        If keuze <> 1 Then Return

        ' This is the only step that changes the offer; the status message says Ctrl+Z undoes it
        ' and that nothing is saved yet.
        PasPrijsplanToe(prijzen)
        _melding.Text = VertaalFuncties.VtF($"{prijzen.Count} posten aangepast aan de prijzen van de bibliotheek ({Fmt.Euro(eerder)} → {Fmt.Euro(nadien)}). Ctrl+Z maakt het ongedaan. Niet bewaard.")
    End Function


End Class
