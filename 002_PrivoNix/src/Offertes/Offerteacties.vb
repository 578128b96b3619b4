Namespace Offertes

''' <summary>
''' Pure, stateless offerte-acties (multi-selectie).
''' </summary>
Public Module Offerteacties

    ''' <summary>
    '''   Neemt de hoeveelheid van de lijn op index <paramref name="van"/> over op de posten eronder,
    '''   tot aan de volgende titel.
    ''' </summary>
    ''' <param name="lijnen">De offerte-lijnen.</param>
    ''' <param name="van">Index in <paramref name="lijnen"/> van de lijn waarvan de hoeveelheid wordt overgenomen.</param>
    ''' <returns>De gewijzigde posten.</returns>
    Public Function HoeveelheidDoorvoeren(lijnen As IList(Of OfferteLijn), van As Integer) As List(Of OfferteLijn)
        Dim uitgewisseld As New List(Of OfferteLijn)()
        ' An index outside the list returns an empty list instead of throwing.
        If van < 0 OrElse van >= lijnen.Count Then Return uitgewisseld

        Dim hv = lijnen(van).Aantal
        ' Only lines after the source line are changed. The source line itself is never returned.
        For i = van + 1 To lijnen.Count - 1
            Dim l = lijnen(i)
            ' The first titel ends the range. Without one, the copy runs to the last line. Lines
            ' that are neither titel nor post are skipped without stopping the loop.
            If l.IsTitel Then Exit For
            ' Exact Double comparison: only posts whose quantity actually differs are changed and
            ' returned.
            If l.IsPost AndAlso l.Aantal <> hv Then
                l.Aantal = hv
                uitgewisseld.Add(l)
            End If
        Next
        Return uitgewisseld
    End Function

    ''' <summary>
    '''   Zoekt de posten met aantal 0 en de element-middelen met aantal 0 (met hun onderliggende middelen)
    '''   binnen de elementen die zelf een aantal verschillend van 0 hebben.
    ''' </summary>
    ''' <param name="lijnen">De offerte-lijnen.</param>
    ''' <param name="middelen">De element-middelen.</param>
    ''' <returns>De posten met aantal 0 en de te verwijderen middelen.</returns>
    Public Function PostenMetNul(lijnen As IEnumerable(Of OfferteLijn),
                                 middelen As IEnumerable(Of ElementMiddel)) As (Lijnen As List(Of OfferteLijn), Middelen As List(Of ElementMiddel))
        ' Materialized once because the lines are enumerated twice.
        Dim l = lijnen.ToList()
        ' Zero-quantity elements are included here, so their middelen are not looked up below.
        Dim postenZonderAantal = l.Where(Function(lijn) lijn.IsPost AndAlso lijn.Aantal = 0).ToList()
        ' Only elements with a nonzero quantity and a nonzero CompositionId have their middelen
        ' examined.
        Dim uitTeElementeren = l.Where(Function(x) x.IsPost AndAlso x.IsElement AndAlso x.Aantal <> 0 AndAlso x.CompositionId <> 0).
                                  Select(Function(x) x.CompositionId).ToHashSet()

        Dim middelenVerwijderd As New List(Of ElementMiddel)()
        ' A null middelen argument counts as empty.
        For Each g In If(middelen, Enumerable.Empty(Of ElementMiddel)()).Where(Function(m) uitTeElementeren.Contains(m.CompositionId)).GroupBy(Function(m) m.CompositionId)
            ' A middel whose Aantal has no value is not treated as zero.
            Dim nullOpStap = g.Where(Function(m) m.Aantal.HasValue AndAlso m.Aantal.Value = 0).ToHashSet()
            ' A zero level-1 middel also removes its level-2 children in the same composition. For
            ' example, level-1 SeqNr 3 at 0 takes every level-2 middel with ParentSeqNr 3. A zero
            ' level-2 middel does not remove its parent.
            Dim nullenHoofd = nullOpStap.Where(Function(m) m.Niveau = 1).Select(Function(m) m.SeqNr).ToHashSet()
            middelenVerwijderd.AddRange(g.Where(Function(m) nullOpStap.Contains(m) OrElse (m.Niveau = 2 AndAlso nullenHoofd.Contains(m.ParentSeqNr))))
        Next
        Return (postenZonderAantal, middelenVerwijderd)
    End Function

    ''' <summary>
    '''   Voegt <paramref name="posten"/> samen als middelen van een element dat in <paramref name="doel"/> komt.
    ''' </summary>
    ''' <param name="doel">De lijn die het element wordt.</param>
    ''' <param name="posten">De samen te voegen posten.</param>
    ''' <param name="compositionId">Het id van de nieuwe compositie.</param>
    ''' <param name="omschrijving">De omschrijving van het element.</param>
    ''' <param name="prijsBehouden">Het verschil met het oorspronkelijke totaal opvangen in de extra kost.</param>
    ''' <returns>De nieuwe element-middelen.</returns>
    Public Function SamenvoegenAlsMiddelen(doel As OfferteLijn,
                                          posten As IList(Of OfferteLijn),
                                          compositionId As Integer,
                                          omschrijving As String,
                                          prijsBehouden As Boolean) As List(Of ElementMiddel)
        ' Sum of the original totals, taken before doel is overwritten. It is the target when
        ' prijsBehouden is set. With no posten it is 0 and no middelen are made.
        Dim hoeveelheid = posten.Sum(Function(l) l.Totaal)
        Dim middelen As New List(Of ElementMiddel)()
        ' Middelen are numbered 1, 2, 3… in the order of posten, all on level 1 without a parent.
        Dim n = 0
        For Each l In posten
            n += 1
            ' Descriptions are cut to 255 characters. Costs, Norm, Uurkost and ArbeidId are
            ' copied, but not the factors, extra cost or totals of the posten.
            middelen.Add(New ElementMiddel() With {
                .CompositionId = compositionId,
                .Niveau = 1,
                .SeqNr = n,
                .ParentSeqNr = 0,
                .ArtType = l.ArtType,
                .ArtId = l.ArtId,
                .Code = l.Code,
                .Omschrijving = If(l.Omschrijving.Length > 255, l.Omschrijving.Substring(0, 255), l.Omschrijving),
                .Eenheid = l.Eenheid,
                .Aantal = l.Aantal,
                .KostMateriaal = l.KostMateriaal,
                .KostMaterieel = l.KostMaterieel,
                .KostOnderaanneming = l.KostOnderaanneming,
                .Norm = l.Norm,
                .Uurkost = l.Uurkost,
                .Vast = False,
                .ArbeidId = l.ArbeidId,
                .IsNieuw = True
            })
        Next
        ' ArtType 5 is what IsElement tests, so doel becomes an element without an article
        ' reference.
        doel.ArtType = 5 : doel.ArtId = 0 : doel.Code = ""
        doel.CompositionId = compositionId
        doel.Omschrijving = If(omschrijving, "")
        doel.Aantal = 1
        doel.Eenheid = "sog"
        doel.Vergrendeld = False : doel.Prijstype = 0 : doel.VasteHoeveelheid = False

        ' Recomputed first so that doel.Totaal reflects the new middelen before it is compared.
        Offerteberekening.HerrekenElement(doel, middelen)
        ' Differences up to 0.00005 are ignored. Otherwise the gap is added to ExtraKost, rounded
        ' to 6 decimals, and the element is recomputed. For example, posten totalling 1000 that
        ' compute to 987.5 add 12.5.
        If prijsBehouden AndAlso Math.Abs(hoeveelheid - doel.Totaal) > 0.00005 Then
            doel.ExtraKost = Offerteberekening.R(doel.ExtraKost + (hoeveelheid - doel.Totaal), 6)
            Offerteberekening.HerrekenElement(doel, middelen)
        End If
        Return middelen
    End Function

    ''' <summary>
    '''   De sleutel van een artikel als soort en id, bvb. "2:1596".
    ''' </summary>
    ''' <param name="soort">De artikelsoort.</param>
    ''' <param name="id">Het artikel-id.</param>
    Public Function ArtikelSleutel(soort As Integer, id As Integer) As String
        ' The format must match the keys of the dictionary passed to ZetTaal.
        Return $"{soort}:{id}"
    End Function

    ''' <summary>
    '''   Vervangt de omschrijvingen van lijnen en middelen door die uit <paramref name="omschrijvingen"/>.
    ''' </summary>
    ''' <param name="lijnen">De offerte-lijnen.</param>
    ''' <param name="middelen">De middelen.</param>
    ''' <param name="omschrijvingen">Dictionary sleutel(<see cref="ArtikelSleutel"/>) → omschrijving.</param>
    ''' <param name="max255">Beperk omschrijvingen van lijnen tot 255 tekens (veldlimiet).</param>
    ''' <returns>
    '''   Een tuple (<c>Lijnen</c>, <c>Middelen</c>, <c>ElementComps</c>): de aantallen herschreven lijnen en
    '''   middelen, en de compositie-ids van de gewijzigde middelen.
    ''' </returns>
    Public Function ZetTaal(lijnen As IEnumerable(Of OfferteLijn),
                            middelen As IEnumerable(Of ElementMiddel),
                            omschrijvingen As IDictionary(Of String, String),
                            max255 As Boolean) As (Lijnen As Integer, Middelen As Integer, ElementComps As HashSet(Of Integer))
        Dim opLijnen = 0, opMiddelen = 0
        Dim elementComps As New HashSet(Of Integer)()
        For Each l In lijnen
            ' Only ArtType 1 to 5 with a positive ArtId is looked up. Other lines keep their
            ' description.
            If l.ArtType >= 1 AndAlso l.ArtType <= 5 AndAlso l.ArtId > 0 Then
                Dim nieuw As String = Nothing
                ' A missing or blank translation leaves the description unchanged.
                If omschrijvingen.TryGetValue(ArtikelSleutel(l.ArtType, l.ArtId), nieuw) _
                   AndAlso Not String.IsNullOrWhiteSpace(nieuw) Then
                    If max255 AndAlso nieuw.Length > 255 Then nieuw = nieuw.Substring(0, 255)
                    ' Both statements after Then are conditional, so only real changes are
                    ' counted. The comparison is made after truncation.
                    If nieuw <> l.Omschrijving Then l.Omschrijving = nieuw : opLijnen += 1
                End If
            End If
        Next
        For Each m In If(middelen, Enumerable.Empty(Of ElementMiddel)())
            If m.ArtType >= 1 AndAlso m.ArtType <= 5 AndAlso m.ArtId > 0 Then
                Dim nieuw As String = Nothing
                If omschrijvingen.TryGetValue(ArtikelSleutel(m.ArtType, m.ArtId), nieuw) _
                   AndAlso Not String.IsNullOrWhiteSpace(nieuw) Then
                    ' Middelen are always cut to 255 characters, regardless of max255.
                    If nieuw.Length > 255 Then nieuw = nieuw.Substring(0, 255)
                    ' Only compositions with a changed middel are collected, each id once.
                    If nieuw <> m.Omschrijving Then m.Omschrijving = nieuw : opMiddelen += 1 : elementComps.Add(m.CompositionId)
                End If
            End If
        Next
        Return (opLijnen, opMiddelen, elementComps)
    End Function

End Module
End Namespace
