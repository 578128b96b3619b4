' Lets the user check the article numbers of the quote's posts against the library and, after
' confirmation, link the matching posts to their library articles. CodesVergelijkenAsync collects
' editable, unlocked posts that have a code, asks for a catalogue, looks up each code in turn and
' shows the result. On "Toepassen" it calls KoppelAanArtikelAsync for each found post, which
' rewrites that line from the library's new post. It then recalculates only the linked lines,
' redraws the view and marks the quote as changed without saving.
Imports Avalonia.Controls
Imports Avalonia.Media
Imports PrivoNix.Afdrukken
Imports PrivoNix.Auth
Imports PrivoNix.Beheer
Imports PrivoNix.Data
Imports PrivoNix.Offertes

Partial Public Class OfferteView
    Inherits UserControl

    ''' <summary>Zoekt van de gekozen posten elk artikelnummer (<c>Code</c>) in de bibliotheek: materiaal in de catalogus,
    ''' daarna elementen, materieel en onderaanneming. Na bevestiging worden de gevonden posten aan hun artikel gekoppeld,
    ''' met de gegevens uit de bibliotheek, en wordt de offerte geactualiseerd. Niet bewaard: <c>_gewijzigd</c> wordt gezet.</summary>
    Private Async Function CodesVergelijkenAsync() As Task
        Dim posten = ActiePosten()
        ' When ActiePosten reports true as its second item, the messages speak of all posts rather
        ' than chosen ones. Blank or whitespace-only codes are left out.
        Dim ingevuld = posten.Item1.Where(Function(rij) rij.MagBewerken AndAlso Not rij.Lijn.Vergrendeld AndAlso rij.Lijn.Code.Trim() <> "").ToList
        If ingevuld.Count = 0 Then
            _melding.Text = If(posten.Item2, "Geen posten met een artikelnummer.", "Geen gekozen posten met een artikelnummer.")
            Exit Function
        End If
        ' Entry 0 is a marker meaning "use each post's own catalogue" and is always present, so
        ' the combo box has an item even if loading the lists fails.
        Dim catalogi As New List(Of Optiekeuze) _
            From {New Optiekeuze With {.Waarde = 0, .Tekst = "(de catalogus van de post, anders alle)"}}
        ' Any error while loading the choice lists is swallowed, leaving only the marker entry.
        Try
            Dim keuzelijsten = Await _diensten.Bedrijfsinstellingen.KeuzelijstenAsync()
            Dim catalogusLijst As List(Of Optiekeuze) = Nothing
            If keuzelijsten.TryGetValue("Catalogus", catalogusLijst) Then catalogi.AddRange(catalogusLijst)
        Catch
        End Try
        Dim catalogusKeuze As New ComboBox With {.ItemsSource = catalogi, .SelectedIndex = 0, .MinWidth = 360}

        Dim bevestigingKaart As New StackPanel With {.Spacing = 8}
        bevestigingKaart.Children.Add(Kaart.CreateTextBlock(VertaalFuncties.VtF($"{ingevuld.Count} {If(posten.Item2, VertaalFuncties.Vt("posten"), VertaalFuncties.Vt("gekozen posten"))} met een artikelnummer. Elk nummer wordt gezocht bij materiaal (in de catalogus), dan elementen, materieel en onderaanneming."), "Muted"))
        bevestigingKaart.Children.Add(Kaart.CreateTextBlock("Materiaal zoeken in de catalogus", "FieldLabel"))
        bevestigingKaart.Children.Add(catalogusKeuze)
        For Each l As TextBlock In bevestigingKaart.Children.OfType(Of TextBlock)()
            l.TextWrapping = TextWrapping.Wrap
        Next
        ' Only a result of 1, the second button ("Zoeken"), continues; cancelling or closing the
        ' dialog ends the command with nothing changed.
        If Await Dialoog.ToonAsync(Me.Vanaf, "Artikelnummers vergelijken met de bibliotheek", bevestigingKaart,
            560, "Annuleren", "Zoeken") <> 1 Then Exit Function

        ' nu het nummer opzoeken in de keuze catalogus materiaal of bij alle elementen, materieel, onderaanneming
        Dim catalogusId As Integer = If(TryCast(catalogusKeuze.SelectedItem, Optiekeuze)?.Waarde, 0)
        _melding.Text = "Artikelnummers zoeken…"
        Dim gevonden As New List(Of (OfferteRij, Integer, Integer))
        Dim nietGevonden As New List(Of String)
        Try
            For Each rij As OfferteRij In ingevuld
                ' Codes are looked up one by one. A chosen catalogue overrides the post's own
                ' catalogue; with the marker (0) the post's CatalogusId is passed. The result
                ' pairs an article type with an id.
                Dim resultaat = Await _diensten.Offertes.ArtikelOpCodeAsync(rij.Lijn.Code.Trim(),
                    If(catalogusId <> 0, catalogusId, rij.Lijn.CatalogusId))
                If resultaat.Item1 = 0 Then            ' type 0 = geen
                    nietGevonden.Add(rij.Lijn.Code.Trim())
                Else
                    gevonden.Add((rij, resultaat.Item1, resultaat.Item2))
                End If
            Next
        Catch ex As Exception
            _melding.Text = VertaalFuncties.Vt("Zoeken lukte niet: ") & ex.Message
            Exit Function
        End Try
        _melding.Text = ""

        Dim uitkomstKaart As New StackPanel With {.Spacing = 8}
        ' Counts found posts whose current link differs in type or id. For example, a post already
        ' linked to type 2, id 14 and found as type 2, id 14 does not count.
        Dim aantalNieuw = gevonden.Where(Function(t) t.Item1.Lijn.ArtType <> t.Item2 OrElse t.Item1.Lijn.ArtId <> t.Item3).Count
        uitkomstKaart.Children.Add(Kaart.CreateTextBlock(VertaalFuncties.VtF($"{gevonden.Count} gevonden in de bibliotheek, waarvan {aantalNieuw} nog niet (of aan een ander artikel) gekoppeld. {nietGevonden.Count} niet gevonden."), "FieldLabel"))
        Dim effectLabel = Kaart.CreateTextBlock(VertaalFuncties.Vt("Toepassen koppelt de gevonden posten aan hun artikel en haalt de prijzen op zoals deze offerte ze vraagt; de hoeveelheid blijft.") &
            If(OfferteOpties.Lees("CopyDescriptions"), VertaalFuncties.Vt(" Omschrijving en eenheid worden die van de bibliotheek (optie Omschrijvingen bib overnemen)."), VertaalFuncties.Vt(" Omschrijving en eenheid blijven.")), "Muted")
        effectLabel.TextWrapping = TextWrapping.Wrap
        uitkomstKaart.Children.Add(effectLabel)
        If nietGevonden.Count > 0 Then
            ' At most 40 distinct codes are listed.
            Dim nietLabel = Kaart.CreateTextBlock(VertaalFuncties.VtF($"Niet gevonden: {String.Join(", ", nietGevonden.Distinct().Take(40))}{If(nietGevonden.Count > 40, "…", "")}"), "Muted")
            nietLabel.TextWrapping = TextWrapping.Wrap
            uitkomstKaart.Children.Add(nietLabel)
        End If
        ' With nothing found there is nothing to apply, so only an OK button is offered.
        If gevonden.Count = 0 Then
            Await Dialoog.ToonAsync(Me.Vanaf, "Artikelnummers vergelijken", uitkomstKaart, 600, "OK")
            Exit Function
        End If
        If Await Dialoog.ToonAsync(Me.Vanaf, "Artikelnummers vergelijken", uitkomstKaart, 600, "Annuleren", "Toepassen") <> 1 Then Exit Function

        Try
            Dim gekoppeld As New List(Of OfferteLijn)
            For Each g In gevonden
                ' Posts whose article can no longer be loaded return Nothing and are left out of
                ' the recalculation list.
                Dim nieuwePost = Await KoppelAanArtikelAsync(g.Item1.Lijn, g.Item2, g.Item3, OfferteOpties.Lees("CopyDescriptions"))
                If nieuwePost IsNot Nothing Then gekoppeld.Add(g.Item1.Lijn)
            Next
            ' Only the lines that were actually relinked are recalculated, after all links are
            ' made.
            Await ActualiseerAsync(gekoppeld)
            _gewijzigd = True                       ' bewust niet bewaard
            For Each rij As OfferteRij In _rijen
                ' Clears each row's notice so that earlier messages do not linger after the
                ' change.
                rij.Meld(Nothing)
            Next
            OnthoudStand()
            Herteken()
            ToonDetail()
            _melding.Text = VertaalFuncties.VtF($"{gekoppeld.Count} posten gekoppeld aan hun artikel, met de prijzen uit de bibliotheek. Niet bewaard.")
        Catch ex As Exception
            _melding.Text = VertaalFuncties.Vt("Koppelen lukte niet: ") & ex.Message
        End Try
    End Function

    ''' <summary>Koppelt de post van deze regel aan het artikel <c>(type, id)</c> en neemt de gegevens van de nieuwe post
    ''' uit de bibliotheek over. Wijzigt de lijn; actualiseert niet. Geeft de nieuwe post terug,
    ''' of <c>Nothing</c> als het artikel niet te vinden is.</summary>
    Private Async Function KoppelAanArtikelAsync(l As OfferteLijn, type As Integer, id As Integer, omschrijvingOvernemen As Boolean) As Task(Of NieuwePost)
        Dim nieuwePost = Await _diensten.Offertes.NieuwePostAsync(_id, type, id, _offerte.Taal)
        If nieuwePost Is Nothing Then Return Nothing
        Dim bron = nieuwePost.Lijn
        ' Type 5 is handled as an element. A line that was not yet an element, or has no
        ' composition, gets a fresh negative provisional id. For example, _voorlopig −3 gives −4,
        ' and 0 or a positive value gives −1. These ids stay negative and do not repeat. An
        ' existing element keeps its composition id.
        If type = 5 Then
            If Not l.IsElement OrElse l.CompositionId = 0 Then
                _voorlopig = Math.Min(_voorlopig, 0) - 1
                l.CompositionId = _voorlopig
            End If
        Else
            If l.IsElement Then
                ' The element's resources must be removed while CompositionId still holds the old
                ' value. After it is reset to 0, the match would hit lines with no composition.
                _offerte.Middelen.RemoveAll(Function(m As ElementMiddel) m.CompositionId = l.CompositionId)
            End If
            l.CompositionId = 0
        End If
        l.ArtType = type
        l.ArtId = id
        ' The flag is set on every relink, even when type and id are unchanged.
        l.ArtikelGewijzigd = True
        l.Code = bron.Code
        l.GroepId = bron.GroepId
        l.CatalogusId = bron.CatalogusId
        l.LeverancierId = bron.LeverancierId
        l.Leverancier = bron.Leverancier
        l.Merk = bron.Merk
        l.Referentie = bron.Referentie
        l.Url = bron.Url
        l.Projectfase = bron.Projectfase
        If OfferteOpties.Lees("CopyPics") Then l.AfbeeldingId = bron.AfbeeldingId
        If omschrijvingOvernemen Then
            l.Omschrijving = bron.Omschrijving
            ' When truncation is enabled, the library description is cut to its first 255
            ' characters.
            If OfferteOpties.Lees("DescrMax255") AndAlso l.Omschrijving.Length > 255 Then
                l.Omschrijving = l.Omschrijving.Substring(0, 255)
            End If
            l.Eenheid = bron.Eenheid
        ElseIf l.Eenheid = "" Then
            l.Eenheid = bron.Eenheid
        End If
        Return nieuwePost
    End Function

End Class
