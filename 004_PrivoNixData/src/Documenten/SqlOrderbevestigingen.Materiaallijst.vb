' Builds a preview of what booking a quote through to an order confirmation would produce: counts
' of title, post and already-booked lines, a discounted total and, when _wv is set, a summed
' material list. VoorbeeldUitOfferteAsync reads the quote header and items on one open connection
' and passes the set of included post sequence numbers to MateriaallijstAsync. MateriaallijstAsync
' expands assembly items through the quote's element tree and merges equal articles. Both methods
' walk the items in order and carry the quantity of the latest "T" line as a multiplier for the
' posts that follow it.
Imports PrivoNix.Documenten
Imports PrivoNix.Artikelen
Imports Dapper
Imports Microsoft.Data.SqlClient

Namespace Documenten
    Partial Public Class SqlOrderbevestigingen
        Implements IOrderbevestigingen, Global.PrivoNix.Lijsten.IWeergavebron


#Region "Download"

#Region "Doorboeken"

#Region "Website"

        Public Async Function VoorbeeldUitOfferteAsync(offerteId As String) As Task(Of DoorboekVoorbeeld) Implements IOrderbevestigingen.VoorbeeldUitOfferteAsync
            Using conn = Await _db.OpenAsync
                Dim offerte = Await LeesOfferteAsync(conn, Nothing, offerteId)
                ' Without a quote header there is nothing to preview, so the caller gets Nothing
                ' rather than an empty preview.
                If offerte.Item1 Is Nothing Then Return Nothing

                Dim voorbeeld = New DoorboekVoorbeeld With {.Klant = offerte.Item1.Naam, .Omschrijving = offerte.Item1.Omschrijving, .DossierId = offerte.Item1.DossierId, .ProjectId = offerte.Item1.ProjectId}

                ' Multiplier taken from the most recent title line, where a title quantity of 0
                ' counts as 1. For example, a title of 3 followed by a post totalling 100 adds 300
                ' to the total.
                Dim aantal = 1.0
                For Each item In offerte.Item2

                    If item.Titel = "T" Then
                        aantal = If(item.Aantal = 0, 1.0, item.Aantal)
                        voorbeeld.Titels += 1
                    End If
                    If IsPost(item) Then
                        If item.Doorgeboekt = 1 Then
                            voorbeeld.AlDoorgeboekt += 1
                            ' Keeps the target of the first booked post that has one, so later
                            ' posts cannot overwrite it.
                            If voorbeeld.AlNaar = "" Then voorbeeld.AlNaar = item.DoorgeboektNaar
                        Else
                            ' Unapproved posts and variant posts are counted but left out of the
                            ' total.
                            If Not item.Goedgekeurd OrElse item.IsVariant Then
                                voorbeeld.NietMee += 1
                            Else
                                voorbeeld.Posten += 1
                                voorbeeld.Totaal += item.Totaal * aantal
                            End If
                        End If

                    End If
                Next

                ' Klantkorting is a percentage: a total of 1000 with a discount of 5 becomes
                ' 950.00.
                voorbeeld.Totaal = Math.Round(voorbeeld.Totaal * (1 - offerte.Item1.Klantkorting / 100), 2)

                If _wv Then
                    ' In this mode the counts are recomputed from distinct sequence numbers,
                    ' regardless of Doorgeboekt, so already-booked posts are counted again and
                    ' AlDoorgeboekt is cleared.
                    Dim meeIds = offerte.Item2.Where(Function(i) IsPost(i) AndAlso i.Goedgekeurd AndAlso Not i.IsVariant).Select(Function(i) i.SeqNr).ToHashSet
                    voorbeeld.Posten = meeIds.Count
                    voorbeeld.AlDoorgeboekt = 0

                    voorbeeld.Werkvoorbereiding = Await BestaandeWerkvoorbereidingAsync(conn, Nothing, offerteId, offerte.Item2)
                    Dim materiaallijst = Await MateriaallijstAsync(conn, Nothing, offerte.Item1, offerte.Item2, meeIds)
                    ' Subtracts the caption line that MateriaallijstAsync puts first in the list.
                    voorbeeld.Materialen = materiaallijst.Count - 1
                    voorbeeld.MateriaalTotaal = Math.Round(materiaallijst.Sum(Function(l) l.Aantal * l.Eenheidsprijs), 2)
                End If

                Return voorbeeld
            End Using


        End Function

#End Region


        ''' <summary>
        ''' Returns a caption line followed by one line per distinct article, price and cost, with
        ''' quantities summed across every included post of the quote.
        ''' </summary>
        Private Shared Async Function MateriaallijstAsync(conn As SqlConnection, tx As SqlTransaction, kop As OfferteKop, items As List(Of OfferteItem), mee As HashSet(Of Integer)) As Task(Of List(Of DocumentLijn))

            ' A missing quantity defaults to 1 on level 2 and to 0 on level 1, and missing cost
            ' and factor columns become 0.
            Dim elementen = (Await conn.QueryAsync(Of ElementRij)(
                          "
SELECT composition_id AS CompositionId, level_nr AS Niveau, seq_nr AS SeqNr, ISNULL(parent_seqnr, 0) AS Ouder, ISNULL(art_type, 0) AS ArtType, ISNULL(art_id, 0) AS ArtId,
       ISNULL(call_id, N'') AS Code, ISNULL(CAST(descr AS nvarchar(max)), N'') AS Omschrijving,
       ISNULL(quantity, CASE WHEN level_nr = 2 THEN 1 ELSE 0 END) AS Aantal, ISNULL(unit, N'') AS Eenheid, CAST(ISNULL(fl_fixed_quantity, 0) AS bit) AS Vast,
       ISNULL(costprice_material, 0) AS KostMateriaal, ISNULL(costprice_equipment, 0) AS KostMaterieel, ISNULL(costprice_subcontract, 0) AS KostOnderaanneming,
       ISNULL(fct_material1, 0) AS M1, ISNULL(fct_material2, 0) AS M2, ISNULL(fct_material3, 0) AS M3, ISNULL(fct_equipment1, 0) AS E1, ISNULL(fct_equipment2, 0) AS E2,
       ISNULL(fct_equipment3, 0) AS E3, ISNULL(fct_subcontract1, 0) AS O1, ISNULL(fct_subcontract2, 0) AS O2, ISNULL(fct_subcontract3, 0) AS O3
FROM TALTENIX.estimate_element_tree WHERE estimate_id = @id AND level_nr IN (1, 2) ORDER BY composition_id, level_nr, seq_nr",
                          New With {.id = kop.Id}, tx)).ToList
            ' Looking up a composition and level that has no rows yields an empty sequence, so
            ' assemblies without elements add nothing.
            Dim perNiveau = elementen.ToLookup(Function(b) (b.CompositionId, b.Niveau))

            ' Each value holds the line, the summed quantity, the summed quantity times unit
            ' price, and the summed quantity times cost.
            Dim totalen As New Dictionary(Of String, (DocumentLijn, Double, Double, Double))

            Dim voegToe = Sub(soort As Integer, artikel As Integer, code As String, omschrijving As String, eenheid As String, aantalLijn As Double, eenheidsprijs As Double, kost As Double)

                            ' Unit price and cost are part of the key, so the same article at two
                            ' different prices gives two separate lines.
                            Dim key = $"{soort}/{artikel}/{eenheidsprijs}/{kost}"
                            Dim vond As (DocumentLijn, Double, Double, Double) = Nothing
                            ' The code, description and unit of the first occurrence are kept, and
                            ' later hits only add to the sums.
                            If totalen.TryGetValue(key, vond) Then
                                totalen(key) = (vond.Item1, vond.Item2 + aantalLijn, vond.Item3 + aantalLijn * eenheidsprijs, vond.Item4 + aantalLijn * kost)
                            Else
                                Dim lijn = New DocumentLijn With {.ArtikelType = soort, .ArtikelId = artikel, .Artikelcode = code, .Omschrijving = omschrijving, .Eenheid = eenheid}
                                totalen.Add(key, (lijn, aantalLijn, aantalLijn * eenheidsprijs, aantalLijn * kost))
                            End If

                        End Sub

            Dim aantal = 1.0

            For Each item In items
                If item.Titel = "T" Then
                    aantal = If(item.Aantal = 0, 1.0, item.Aantal)
                End If
                If IsPost(item) AndAlso mee.Contains(item.SeqNr) Then

                    If item.ArtType = ArtikelType.Assemblage AndAlso item.CompositionId <> 0 Then
                        ' item is een assemblage: neem componenten op:

                        For Each sub1 In perNiveau((item.CompositionId, 1))
                            If sub1.ArtType = ArtikelType.Assemblage Then
                                ' sub-assemblage: neem onderdelen:

                                For Each sub2 In From s2 In perNiveau((item.CompositionId, 2)) Where s2.Ouder = sub1.SeqNr
                                    ' A fixed level-2 quantity ignores its parents. Otherwise,
                                    ' with a title of 2, an item of 3, sub1 4 and sub2 0.5 (none
                                    ' fixed), the result is 2 × 4 × 0.5 × 3 = 12.
                                    Dim aantal2 = aantal * If(sub2.Vast, sub2.Aantal, sub1.Aantal * sub2.Aantal * If(sub1.Vast, 1.0, item.Aantal))
                                    voegToe(sub2.ArtType, sub2.ArtId, sub2.Code, sub2.Omschrijving, sub2.Eenheid, aantal2, sub2.Prijs(item.Prijstype), sub2.Kost)
                                Next
                            Else

                                ' Specification components carry no material, so they are skipped.
                                If sub1.ArtType <> ArtikelType.Specificatie Then
                                    ' niveau 1-component van een geassembleerd artikel:

                                    Dim aantal2 = aantal * sub1.Aantal * If(sub1.Vast, 1.0, item.Aantal)
                                    voegToe(sub1.ArtType, sub1.ArtId, sub1.Code, sub1.Omschrijving, sub1.Eenheid, aantal2, sub1.Prijs(item.Prijstype), sub1.Kost)

                                End If

                            End If
                        Next

                    Else
                        ' The item's cost is a line total, so it is divided back to a unit cost,
                        ' which is 0 when the quantity is 0.
                        If item.ArtType <> ArtikelType.Specificatie Then
                            ' gewoon niveau-1-artikel:

                            voegToe(item.ArtType, item.ArtId, item.Code, item.Omschrijving, item.Eenheid, aantal * item.Aantal, item.Eenheidsprijs, If(item.Aantal <> 0, item.Kost / item.Aantal, 0))
                        End If

                    End If
                End If
            Next

            Dim lijsten As New List(Of DocumentLijn)

            ' The caption line goes first and identifies the quote the list came from.
            lijsten.Add(New DocumentLijn With {.Omschrijving = $"OFF {kop.Id} / {kop.Omschrijving} (materiaallijst)"})
            For Each regel In From w In totalen.Values Order By w.Item1.ArtikelType, w.Item1.Artikelcode, w.Item1.Omschrijving
                regel.Item1.Aantal = Math.Round(regel.Item2, 4)
                ' Unit price is recovered as the summed amount divided by the summed quantity: 30
                ' over 12 gives 2.5. A quantity of 0 gives 0 instead of dividing by zero.
                regel.Item1.Eenheidsprijs = If(regel.Item2 <> 0, Math.Round(regel.Item3 / regel.Item2, 4), 0)
                regel.Item1.Kostprijs = If(regel.Item2 <> 0, Math.Round(regel.Item4 / regel.Item2, 4), 0)
                lijsten.Add(regel.Item1)
            Next
            Return lijsten

        End Function

#End Region

#End Region

    End Class

End Namespace
