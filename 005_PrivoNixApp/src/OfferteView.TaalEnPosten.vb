' These handlers of the offer view cover switching the header language, editing a line in a
' pop-up, inserting an article, deleting the selected lines and checking before printing. They
' share the loaded offer, the visible rows and the `_middelen` lookup, which is rebuilt from the
' offer's resources whenever those change. Changes only live in memory, which is why each message
' ends in "not saved", until `BewaarAsync` runs.
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Controls.ApplicationLifetimes
Imports Avalonia.Controls.Primitives
Imports Avalonia.Input
Imports Avalonia.Interactivity
Imports PrivoNix.Offertes

Partial Public Class OfferteView
    Inherits UserControl

    Private Async Function KopTaalGewijzigdAsync() As Task
        ' `_kopTaalStil` suppresses this handler, so setting the combo box from code does not
        ' count as a user change.
        If _offerte Is Nothing OrElse _kopTaal Is Nothing OrElse _kopTaalStil Then Return

        Dim keuzes = CType(_kopTaal.Tag, List(Of Relaties.Keuze))
        ' `SelectedIndex` is -1 when nothing is selected, so the first choice is used instead of
        ' throwing.
        Dim nieuweTaal = keuzes(Math.Max(0, _kopTaal.SelectedIndex)).Waarde
        Dim oudeTaal = Documenten.Documenttaal.OfNederlands(_offerte.Taal)
        If nieuweTaal = oudeTaal Then Return

        _offerte.Taal = nieuweTaal
        _gewijzigd = True
        ' Units are translated before the question is asked, so they follow the new language
        ' whatever the answer.
        Await VertaalEenhedenAsync(oudeTaal, nieuweTaal)

        Dim naamTaal = Vt(Documenten.Documenttaal.Naam(nieuweTaal), "taal")
        ' Translation is only offered if some line or resource has an `ArtType` from 1 to 5 and a
        ' positive `ArtId`.
        Dim metArtikelen = _rijen.Any(Function(x) x.Lijn.ArtType >= 1 AndAlso x.Lijn.ArtType <= 5 AndAlso x.Lijn.ArtId > 0) _
            OrElse _offerte.Middelen.Any(Function(m) m.ArtType >= 1 AndAlso m.ArtType <= 5 AndAlso m.ArtId > 0)
        Dim kanVertalen = metArtikelen AndAlso _magVerplaatsen
        ' `AndAlso` skips the dialog entirely when translating is impossible. Answer index 1 is
        ' "Vertalen".
        Dim vertalen = kanVertalen AndAlso
            Await Dialoog.VraagAsync(Vanaf, "Omschrijvingen vertalen?",
                VtF($"De offerte staat nu in het {naamTaal}. Ook de omschrijving van de posten en middelen met een artikel in het {naamTaal} zetten ") _
                  & Vt("(zoals Acties › Taal van de omschrijvingen)? Posten zonder artikel, titels en tekst blijven."),
                {"Laten staan", "Vertalen"}) = 1
        If vertalen Then Await ZetOmschrijvingenInTaalAsync(nieuweTaal)
        If Not vertalen Then _melding.Text = VtF($"De offerte staat nu in het {naamTaal} (ook de eenheden): nieuwe posten krijgen hun omschrijving in het {naamTaal}, en de afdruk is in het {naamTaal}. Niet bewaard.")
    End Function

    ''' <summary>
    ''' Opent de pop-up om de post te bewerken; bij een element ook met zijn middelen.
    ''' Middelen enkel in deze offerte.
    ''' </summary>
    Private Async Function OpenPostAsync(r As OfferteRij) As Task
        Dim orig = r.Lijn
        Dim nieuw = Await PostEditor.OpenAsync(Vanaf, _diensten, orig,
            If(orig.IsElement, _middelen(orig.CompositionId), Enumerable.Empty(Of Offertes.ElementMiddel)),
            r.MagBewerken, _offerte.Taal)
        If nieuw Is Nothing Then Return
        If orig.IsElement Then
            ' The element's resources are replaced wholesale by the editor's set, and its
            ' `CompositionId` is recorded as changed.
            _offerte.Middelen.RemoveAll(Function(m) m.CompositionId = orig.CompositionId)
            _offerte.Middelen.AddRange(nieuw.Middelen)
            _offerte.GewijzigdeElementen.Add(orig.CompositionId)
            ' _middelen (de lookup) verwijst nog naar de oude instanties - herbouwen, zodat
            ' de opslag de nieuwe middelen kent
            _middelen = _offerte.Middelen.ToLookup(Function(m) m.CompositionId)
        End If
        ' Edited values are copied into the existing line object through the row, so the row keeps
        ' its identity in the grid.
        Dim kopie As New LijnCopier With {.Lijn = orig, .Bron = nieuw.Lijn}
        r.ZetComponent(AddressOf kopie.CopyFrom)
        _melding.Text = Vt("Post aangepast") & If(orig.IsElement, Vt(" (middelen enkel in deze offerte)"), "") & Vt(". Niet bewaard.")
    End Function

    ''' <summary>
    ''' Voegt een artikel (materiaal, bewerking, diverse of composition) in de offerte in.
    ''' Bij een element krijgen de middelen een voorlopige id.
    ''' </summary>
    Private Async Function VoegArtikelToeAsync(k As Beheer.ElementKandidaat) As Task
        Try
            Dim nieuw = Await _diensten.Offertes.NieuwePostAsync(_id, k.Type, k.Id, _offerte.Taal)
            If nieuw Is Nothing Then
                _melding.Text = "Dit artikel bestaat niet (meer)."
                Return
            End If
            Dim r = nieuw.Lijn
            PasNieuwePostAan(r)
            If r.IsElement Then
                ' Each inserted element gets the next lower temporary id. Starting from 0, two
                ' insertions give -1 and then -2, and its resources are tagged with the same id.
                _voorlopig -= 1
                r.CompositionId = _voorlopig
                For Each m In nieuw.Middelen : m.CompositionId = _voorlopig : Next
                _offerte.Middelen.AddRange(nieuw.Middelen)
                _offerte.GewijzigdeElementen.Add(_voorlopig)
                _middelen = _offerte.Middelen.ToLookup(Function(m) m.CompositionId)
            End If
            ' Totals are computed before the price lock is applied.
            Reken(r)
            If nieuw.PrijsVergrendelen Then r.Vergrendeld = True
            VoegRijIn(r)
            _melding.Text = VtF($"{If(r.Code <> "", r.Code, Vt("Post"))} ingevoegd ({nieuw.Uitleg}). Niet bewaard.")
        Catch ex As Exception
            ' Any failure, including from the service call, ends up as a message rather than
            ' propagating.
            _melding.Text = Vt("Invoegen mislukt: ") & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Verwijdert de gemarkeerde posten (meerdere tegelijk). Bij elementen wordt eerst
    ''' bevestiging gevraagd, want hun middelen verdwijnen bij het bewaren.
    ''' </summary>
    Private Async Function VerwijderAsync() As Task
        Dim gekozen = _grid.SelectedItems.OfType(Of OfferteRij)().ToList()
        If gekozen.Count = 0 Then Return
        ' Confirmation is only asked when an element is among the selection. Cancel or closing the
        ' dialog aborts the whole deletion.
        If gekozen.Any(Function(x) x.Lijn.IsElement) AndAlso Await Dialoog.VraagAsync(Vanaf, "Element verwijderen",
            "Ook de middelen van de elementen verdwijnen bij het bewaren. Doorgaan?", {"Annuleren", "Verwijderen"}) <> 1 Then Return
        ' The smallest index is taken before removal. Afterwards the row now at that position is
        ' selected, clamped to the last row.
        Dim eersteIndex = gekozen.Select(Function(x) _rijen.IndexOf(x)).Min()
        ' Evaluated while the removed rows are still present, then handed to `NaWijziging` after
        ' removal.
        Dim volgdeNummering = VolgtNummering()
        For Each r As OfferteRij In gekozen
            _rijen.Remove(r)
        Next
        NaWijziging(volgdeNummering)
        If _rijen.Count > 0 Then _grid.SelectedIndex = Math.Min(eersteIndex, _rijen.Count - 1)
    End Function

    ''' <summary>
    ''' De afdruk toont de offerte zoals ze bewaard is: bij niet-bewaarde wijzigingen wordt
    ''' eerst gevraagd te bewaren. Retourneert of er doorgegaan mag worden met afdrukken.
    ''' </summary>
    Private Async Function KlaarVoorAfdrukAsync() As Task(Of Boolean)
        If Not _gewijzigd Then Return True
        Dim keuze = Await Dialoog.VraagAsync(Vanaf, "Eerst bewaren",
            "De afdruk toont de offerte zoals ze bewaard is. Eerst bewaren?",
            {"Annuleren", "Bewaren"})
        If keuze <> 1 Then Return False
        Await BewaarAsync()
        ' A save that fails or leaves changes pending keeps `_gewijzigd` set, so printing is
        ' refused.
        Return Not _gewijzigd
    End Function

End Class
