Imports Avalonia.Controls
Imports PrivoNix.Offertes

Partial Public Class OfferteView
    Inherits UserControl
    Implements IHerkenbaar, ILaadbaar

    ' ---------- factoren toepassen op de geselecteerde posten: verkoopprijs, uren, diverse kosten ----------

    ' De marge van een verkoopprijs op zijn kost in %: (verkoopprijs - kost) / kost × 100.
    Friend Shared ReadOnly Verkoopmarge As CostResolver(Of Double, Double, Double) =
        Function(sp, kost) If(kost <> 0, Offerteberekening.R((sp - kost) / kost * 100, 2), 0.0)

    ' Standaard vaste verkoopprijsfactoren uit de bibliotheek.
    Private Async Function VerkoopprijzenToepassenAsync(posten As List(Of OfferteRij), nr As Integer) As Task
        Dim vp As Dictionary(Of String, ArtikelVerkoopprijs)

        Try
            ' Only posts with an article get a price requested; PriceTypeClosure below gives the
            ' others their cost price. On a failed read, no post changes.
            vp = Await _diensten.Offertes.VerkoopprijzenAsync(
                posten.Where(Function(rw) Not rw.Lijn.IsElement AndAlso
                                          rw.Lijn.ArtType >= 1 AndAlso
                                          rw.Lijn.ArtType <= 4 AndAlso
                                          rw.Lijn.ArtId > 0) _
                      .Select(Function(rw) (rw.Lijn.ArtType, rw.Lijn.ArtId, rw.Lijn.ArbeidId)), nr)
        Catch ex As Exception
            _melding.Text = "Verkoopprijzen lezen lukte niet: " & ex.Message
            Return
        End Try

        Dim verkoopprijsFactor As New PriceTypeClosure With {.PriceType = nr, .SalesPrices = vp, .FactorCalculator = Verkoopmarge}

        Await ToepassenMetVoorbeeldAsync(
            If(nr = 0, "Kostprijs", VtF($"Verkoopprijs {nr}")),
            posten,
            AddressOf verkoopprijsFactor.ApplyPriceType,
            Nothing,
            If(nr = 0, "Alle factoren en de extra kost op 0: de eenheidsprijs wordt de kostprijs.",
                       VtF($"De factoren volgen verkoopprijs {nr} uit de bibliotheek; posten zonder artikel krijgen de kostprijs. De extra kost valt weg.")))
    End Function

    ' Neemt een extra hoeveelheid uren over de geselecteerde posten.
    Private Async Function UrenAsync(posten As List(Of OfferteRij), procent As Double, extra As Double) As Task
        ' Enkel posten met een aantal, zonder varianten.
        Dim metAantal As List(Of OfferteRij) =
            posten.Where(Function(rw) Not rw.Lijn.IsVariant AndAlso rw.Lijn.Aantal <> 0).ToList()
        If procent = 0 AndAlso extra = 0 Then
            _melding.Text = "Vul een percentage of een aantal extra uren in."
            Return
        End If
        Dim totUren As Double = metAantal.Sum(Function(rw) rw.Lijn.Aantal * rw.Lijn.Norm)
        ' Guards the division by totUren in the extra-hours branch; a percentage needs no total.
        If procent = 0 AndAlso totUren = 0 Then
            _melding.Text = "De posten hebben geen uren om de extra uren over te verdelen."
            Return
        End If
        Dim nieuweNorm As ValueProvider(Of OfferteLijn, Double) =
            Function(l) If(procent <> 0, l.Norm * (1 + procent / 100), l.Norm + extra * l.Norm / totUren)
        Await ToepassenMetVoorbeeldAsync("Hoeveelheid uren", metAantal,
                                         Sub(l) l.Norm = nieuweNorm(l),
                                         Sub(l, elementen) l.Norm = nieuweNorm(l),
                                         If(procent <> 0, VtF($"Uren per eenheid +{procent:0.##} %."),
                                                         VtF($"{extra:0.##} extra uren, verdeeld volgens de uren van elke post.")))
    End Function

    ' Een diverse kost, verdeeld volgens het totaal van elke post (als extra kost).
    Private Async Function DiverseKostenAsync(posten As List(Of OfferteRij), kosten As Double) As Task
        If kosten = 0 Then
            _melding.Text = "Vul eerst de diverse kosten in."
            Return
        End If
        Dim metTotaal As List(Of OfferteRij) = posten.Where(Function(rw) rw.Lijn.Aantal > 0 AndAlso
                                                                   Not rw.Lijn.IsVariant AndAlso
                                                                   rw.Lijn.Totaal > 0).ToList()
        Dim totTotaal As Double = metTotaal.Sum(Function(rw) rw.Lijn.Totaal * rw.Titelfactor)
        ' Guards the division by totTotaal below.
        If totTotaal = 0 Then
            _melding.Text = "Er zijn geen posten met een totaal om de kosten over te verdelen."
            Return
        End If
        ' Adds to the existing ExtraKost (per unit) rather than replacing it, so applying twice stacks
        ' the costs. Example: kosten 100, totTotaal 1000, a post with Totaal 250 gets +25 over its quantity.
        Await ToepassenMetVoorbeeldAsync("Diverse kosten verdelen", metTotaal, Sub(l) l.ExtraKost = l.ExtraKost + kosten * l.Totaal / totTotaal / l.Aantal,
                                         Nothing,
                                         VtF($"{Fmt.Euro(kosten)} diverse kosten, verdeeld volgens het totaal van elke post (als extra kost)."))
    End Function
End Class
