Imports System.Text.Json
Imports Avalonia.Controls
Imports PrivoNix.Offertes
Imports Offerteberekening = PrivoNix.Offertes.Offerteberekening

Partial Public Class OfferteView
    Inherits UserControl


#Region "Knippen, kopiëren, plakken, wissen"
    'Knippen, plakken en dupliceren zijn verschillende dingen:
    '* geknipt: kopieer en verwijder de selectie, verwijdering niet bewaard
    '* geplakt: voeg de gekopieerde of geknipte lijnen in na de selectie
    '* gedupliceerd: kopieer de selectie en voeg ze meteen in na de selectie

    Private Async Function KnipAsync() As Task
        If Not _magWeg Then Exit Function

        Dim knip = GekozenBlok()
        If knip.Count = 0 Then Exit Function
        ' The selection is copied before it is removed, so the clipboard still holds the rows.
        Await KopieerAsync()

        'Verwijder geknipte lijnen
        Dim volgtNummering = Me.VolgtNummering()
        ' The index is taken before removal because removing rows shifts every later index.
        Dim eersteIndex = _rijen.IndexOf(knip(0))
        For Each lijn In knip
            _rijen.Remove(lijn)
        Next
        NaWijziging(volgtNummering)

        ' This selects the row just above the cut block, clamped to the list. Cutting from
        ' index 0 selects row 0.
        If _rijen.Count > 0 Then _grid.SelectedIndex = Math.Max(0, Math.Min(eersteIndex - 1, _rijen.Count - 1))
        _melding.Text = VertaalFuncties.VtF($"{knip.Count} lijn{VerkoopTaal.PluralSuffix(knip.Count, "en")} geknipt. Plak ze met Ctrl+V (hier of in een andere offerte). Niet bewaard.")
    End Function

    Private Async Function PlakAsync() As Task
        If Not _magToevoegen Then Exit Function
        If String.IsNullOrEmpty(_klembordLijnen) Then
            _melding.Text = "Er is nog niets gekopieerd of geknipt."
            Exit Function
        End If

        Dim bronLijnen As List(Of OfferteLijn) = JsonSerializer.Deserialize(Of List(Of OfferteLijn))(_klembordLijnen)
        Dim bronMiddelen As List(Of ElementMiddel) = JsonSerializer.Deserialize(Of List(Of ElementMiddel))(_klembordMiddelen)
        ' False keeps the pasted prices as they were copied, without a catalogue refresh.
        Dim geplakt = Await VoegLijnenInAsync(bronLijnen, bronMiddelen, False)
        If geplakt > 0 Then _melding.Text = VertaalFuncties.VtF($"{geplakt} lijn{VerkoopTaal.PluralSuffix(geplakt, "en")} geplakt{If(_klembordBron <> _id, VertaalFuncties.VtF($" uit offerte {_klembordBron}"), "")}. Niet bewaard.")
    End Function

    Private Async Function DupliceerAsync() As Task
        If Not _magToevoegen Then Exit Function
        Dim keuze = GekozenBlok()
        If keuze.Count = 0 Then
            _melding.Text = "Kies eerst de lijnen om te dupliceren (een titel neemt alles eronder mee)."
            Exit Function
        End If
        'Deep copy om buiten te houden van andere duplicaten
        Dim lijnen = keuze.Select(Function(r) r.Lijn).ToList()
        ' The serialize/deserialize round trip gives the duplicates their own objects, so
        ' editing a duplicate never changes the original line or another duplicate.
        Dim nieuweLijnen = JsonSerializer.Deserialize(Of List(Of OfferteLijn))(JsonSerializer.Serialize(lijnen))
        Dim middelen = JsonSerializer.Deserialize(Of List(Of ElementMiddel))(JsonSerializer.Serialize(MiddelenVan(lijnen)))
        _grid.SelectedItems.Clear()
        ' Only the last row of the block stays selected, so VoegLijnenInAsync inserts the
        ' duplicates directly after the block.
        _grid.SelectedItems.Add(keuze.Last) 'De grid scrollt dan waarschijnlijk mee.
        Dim gedupliceerd = Await VoegLijnenInAsync(nieuweLijnen, middelen, False)
        If gedupliceerd > 0 Then _melding.Text = VertaalFuncties.VtF($"{gedupliceerd} lijn{VerkoopTaal.PluralSuffix(gedupliceerd, "en")} gedupliceerd. Niet bewaard.")
    End Function

    Private Async Function VoegLijnenInAsync(bron As List(Of OfferteLijn), bronMiddelen As List(Of ElementMiddel), actualiseren As Boolean) As Task(Of Integer)
        If bron Is Nothing OrElse bron.Count = 0 Then Return 0
        Dim volgtNummering = Me.VolgtNummering()

        ' Item1 holds the lines to insert and Item2 their middelen.
        Dim kopie = Offerteberekening.KopieerLijnen(bron, bronMiddelen, _voorlopig)

        'Kopieer middelen toevoegen bij invoegen in de offerte, deze worden over lijnen heen gedeeld.
        Dim nieuweLijnen = kopie.Item1
        _offerte.Middelen.AddRange(kopie.Item2)
        For Each lijn In nieuweLijnen.Where(Function(l) l.IsElement)
            _offerte.GewijzigdeElementen.Add(lijn.CompositionId)
        Next
        ' A lookup is a snapshot, so it is rebuilt after every change to _offerte.Middelen.
        ' Otherwise Reken would not see the added middelen.
        _middelen = _offerte.Middelen.ToLookup(Function(r) r.CompositionId)

        Dim prijsVerouderd = 0
        ' Prices are refreshed before Reken, so the totals use the current costs.
        If actualiseren Then prijsVerouderd = Await ActualiseerAsync(nieuweLijnen)

        For Each lijn In nieuweLijnen
            Reken(lijn)
        Next

        'Voeg op de plaats van de geselecteerde rij in, dit voorkomt verwarring
        Dim gekozenIndexen = (From r In _grid.SelectedItems.OfType(Of OfferteRij)() Select _rijen.IndexOf(r)).Where(Function(nr) nr >= 0).ToList()
        ' With no selection the lines are appended. Otherwise they go after the highest
        ' selected index: rows 3 and 7 selected gives position 8.
        Dim invoegPositie = If(gekozenIndexen.Count = 0, _rijen.Count, gekozenIndexen.Max() + 1)

        'Voeg toe en selecteer de plaats
        Dim nieuweRijen As New List(Of OfferteRij)
        For volgNr = 0 To nieuweLijnen.Count - 1
            Dim rij = New OfferteRij(nieuweLijnen(volgNr)) With {.MagBewerken = True}
            AddHandler rij.Gewijzigd, AddressOf RijGewijzigd
            ' Adding volgNr keeps the source order within the inserted block.
            _rijen.Insert(invoegPositie + volgNr, rij)
            nieuweRijen.Add(rij)
        Next
        ' Numbering is updated once after all inserts, using the state captured before them.
        NaWijziging(volgtNummering)
        _grid.SelectedItems.Clear()
        For Each rij In nieuweRijen
            _grid.SelectedItems.Add(rij)
        Next
        _grid.ScrollIntoView(nieuweRijen.Last, Nothing)

        If prijsVerouderd > 0 Then _melding.Text = VertaalFuncties.VtF($"{prijsVerouderd} post{VerkoopTaal.PluralSuffix(prijsVerouderd, "en")} kon{VerkoopTaal.PluralSuffix(prijsVerouderd, "den")} niet geactualiseerd worden (artikel niet meer gevonden): oude prijs behouden.")
        Return nieuweLijnen.Count
    End Function

#End Region

#Region "Prijs actualiseren"

    ' Werk de prijs van alle posten in de lijnen bij tot de actuele prijs via NieuwePostAsync. Enkel de financiële info wordt overschreven en bij elementen worden de middelen vernieuwd. Telt hoeveel posten niet (meer) gevonden werden (oude prijs behouden), zodat de aanroeper dit kan meedelen.
    ' Opmerking: werkt de lijnen in de meegegeven lijst ter plaatse bij.
    Private Async Function ActualiseerAsync(lijnen As List(Of OfferteLijn)) As Task(Of Integer)
        Dim verouderd = 0
        ' Only posts with ArtType 1 to 5 and a positive ArtId are looked up. Other lines are
        ' neither refreshed nor counted.
        For Each lijn In lijnen.Where(Function(x) x.IsPost AndAlso x.ArtType >= 1 AndAlso x.ArtType <= 5 AndAlso x.ArtId > 0)
            Dim nieuwePost = Await _diensten.Offertes.NieuwePostAsync(_id, lijn.ArtType, lijn.ArtId, _offerte.Taal)
            If nieuwePost Is Nothing Then
                verouderd += 1
                Continue For
            End If
            Dim actueleArtikelLijn = nieuwePost.Lijn
            lijn.KostMateriaal = actueleArtikelLijn.KostMateriaal
            lijn.KostMaterieel = actueleArtikelLijn.KostMaterieel
            lijn.KostOnderaanneming = actueleArtikelLijn.KostOnderaanneming
            lijn.Norm = actueleArtikelLijn.Norm
            lijn.Uurkost = actueleArtikelLijn.Uurkost
            ' ExtraKost and the lock are cleared so that Reken recomputes the line from
            ' catalogue values alone.
            lijn.ExtraKost = 0
            lijn.FactorMateriaal = actueleArtikelLijn.FactorMateriaal
            lijn.FactorArbeid = actueleArtikelLijn.FactorArbeid
            lijn.FactorMaterieel = actueleArtikelLijn.FactorMaterieel
            lijn.FactorOnderaanneming = actueleArtikelLijn.FactorOnderaanneming
            lijn.Prijstype = actueleArtikelLijn.Prijstype
            lijn.ArbeidId = actueleArtikelLijn.ArbeidId
            lijn.Vergrendeld = False
            lijn.ArtikelGewijzigd = True

            If lijn.IsElement Then
                'Vervang de middelen van het element door de actuele versie
                _offerte.Middelen.RemoveAll(Function(r) r.CompositionId = lijn.CompositionId)
                For Each middel In nieuwePost.Middelen
                    ' The new middelen get the line's CompositionId, so the lookup groups them
                    ' under this element.
                    middel.CompositionId = lijn.CompositionId
                    middel.IsNieuw = True
                Next
                _offerte.Middelen.AddRange(nieuwePost.Middelen)
                _offerte.GewijzigdeElementen.Add(lijn.CompositionId)
                _middelen = _offerte.Middelen.ToLookup(Function(m) m.CompositionId)
            End If
            Reken(lijn)
            'De prijs vast zetten geschiedt pas na het rekenen
            If nieuwePost.PrijsVergrendelen Then lijn.Vergrendeld = True
        Next
        Return verouderd
    End Function

#End Region

End Class
