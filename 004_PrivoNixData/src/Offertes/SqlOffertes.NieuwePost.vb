' Builds a new offerte line from a catalogue article for a given offerte. The line's description
' language, unit and price setup come from the offerte header. NieuwePostAsync first reads the
' header fields on one open connection: language, price flags, customer price type and discount
' group, and default hourly cost and labor. It then reads the article row from the table that
' matches the type code and maps it into an OfferteLijn wrapped in a NieuwePost. Elements also get
' their remark text and, when they have children, their resources. If a sales-price type applies,
' the chosen sales prices are turned into markup factors over cost before a non-element line is
' calculated.
Imports PrivoNix.Data.Documenten
Imports PrivoNix.Documenten
Imports PrivoNix.Offertes
Imports PrivoNix.Lijsten
Imports Dapper
Imports Microsoft.Data.SqlClient

Namespace Offertes
    Partial Public Class SqlOffertes : Implements IOffertes, IWeergavebron

        ''' <inheritdoc />
        Public Async Function NieuwePostAsync(offerteId As String, type As Integer, id As Integer, Optional taal As Integer = 0) As Task(Of NieuwePost) Implements IOffertes.NieuwePostAsync
            ' Every query below, including the unit table, the remark text and the element
            ' resources lookups, runs on this one connection, which the Using block closes on
            ' every return path.
            Using con As SqlConnection = Await _db.OpenAsync(Nothing)
                ' Lees de kopvelden uit offerte en klant die voor de prijsberekening nodig zijn
                Dim kop As PrijsKop = Await con.QuerySingleOrDefaultAsync(Of PrijsKop)("
SELECT ISNULL(NULLIF(e.language, 0), 1) AS Taal, CAST(ISNULL(e.fl_apply_salesprice, 0) AS bit) AS Verkoopprijs, ISNULL(e.standard_salesprice, 0) AS Standaard,
       CAST(ISNULL(e.fl_apply_pricetype_relation, 0) AS bit) AS PrijstypeKlant, CAST(ISNULL(e.fl_lock_price, 0) AS bit) AS PrijsVergrendelen,
       ISNULL(r.price_type, 0) AS KlantPrijstype, ISNULL(r.reduction_group, 0) AS Kortinggroep,
       ISNULL(c.labor_c_price, 0) AS Uurkost, ISNULL(c.labor_id, 0) AS ArbeidId
FROM TALTENIX.estimate AS e
LEFT JOIN TALTENIX.relation AS r ON r.id = e.relation_id
LEFT JOIN TALTENIX.estimate_calculation AS c ON c.estimate_id = e.id
WHERE e.id = @offerteId", New With {.offerteId = offerteId})
                ' An unknown offerte id yields Nothing before any article is read. The LEFT JOINs
                ' let an offerte without a customer or calculation row still come back, with zeros
                ' for those fields.
                If kop Is Nothing Then Return Nothing

                ' Verplichte taal overschrijft het kopniveau (bij geldige waarde)
                If taal >= 1 AndAlso taal <= 4 Then kop.Taal = taal
                ' The column name is put straight into the SQL text, so the language is clamped to
                ' 1–4 first; for example, Taal 7 gives descr_l4 and Taal 0 gives descr_l1.
                Dim omschrijvingKolom As String = $"descr_l{Math.Max(1, Math.Min(4, kop.Taal))}"
                ' When the column for the offerte language is NULL or empty, the description falls
                ' back to descr_l1, and then to an empty string.
                Dim omschrijving As String = $"ISNULL(NULLIF(CAST(a.{omschrijvingKolom} AS nvarchar(max)), N''), ISNULL(CAST(a.descr_l1 AS nvarchar(max)), N''))"
                ' All five group discount columns are read so that artikel.Korting(kortinggroep)
                ' can pick one later without a second query.
                Dim korting As String = "ISNULL(g.reduction_1, 0) AS Korting1, ISNULL(g.reduction_2, 0) AS Korting2, ISNULL(g.reduction_3, 0) AS Korting3,
       ISNULL(g.reduction_4, 0) AS Korting4, ISNULL(g.reduction_5, 0) AS Korting5"
                Dim sql As String
                ' The type code picks the source table: 1 material, 2 labor, 3 equipment, 4
                ' subcontract, 5 element. Columns a query does not select keep their default value
                ' in ArtikelRij when Dapper maps the row.
                Select Case type
                    ' For material, the labor sales prices are derived as norm times the linked
                    ' labor row's price. For example, norm 0.5 and labor sales_price_1 40 give
                    ' Vp1A 20.
                    Case 1
                        sql = $"
SELECT ISNULL(a.call_id, N'') AS Code, {omschrijving} AS Omschrijving, ISNULL(CAST(a.unit AS nvarchar(20)), N'') AS Eenheid, ISNULL(a.group_id, 0) AS GroepId,
       ISNULL(a.catalog_id, 0) AS CatalogusId, ISNULL(a.labor_c_price, 0) AS Uurkost, ISNULL(a.labor_id, 0) AS ArbeidId, ISNULL(a.norm, 0) AS Norm,
       ISNULL(a.costprice, 0) AS KostMateriaal, ISNULL(a.project_stage, 0) AS Projectfase, ISNULL(a.ref, N'') AS Referentie,
       ISNULL(v.vendor, N'') AS Merk, ISNULL(s.name, N'') AS Leverancier, ISNULL(a.supplier_id, 0) AS LeverancierId, ISNULL(a.url, N'') AS Url, ISNULL(a.picture_id, 0) AS AfbeeldingId,
       ISNULL(g.factor_material, 0) AS FactorMateriaal, ISNULL(g.factor_labor, 0) AS FactorArbeid, {korting},
       ISNULL(a.sales_price_1, 0) AS Vp1M, ISNULL(a.sales_price_2, 0) AS Vp2M, ISNULL(a.sales_price_3, 0) AS Vp3M,
       ISNULL(a.norm, 0) * ISNULL(l.sales_price_1, 0) AS Vp1A, ISNULL(a.norm, 0) * ISNULL(l.sales_price_2, 0) AS Vp2A, ISNULL(a.norm, 0) * ISNULL(l.sales_price_3, 0) AS Vp3A
FROM TALTENIX.material AS a
LEFT JOIN TALTENIX.[group] AS g ON g.id = a.group_id
LEFT JOIN TALTENIX.vendor AS v ON v.id = a.vendor_id
LEFT JOIN TALTENIX.relation AS s ON s.id = a.supplier_id
LEFT JOIN TALTENIX.labor AS l ON l.id = a.labor_id
WHERE a.id = @id"
                    ' Labor rows carry their own sales prices and select no group factors, so
                    ' those factors stay at their defaults on the line.
                    Case 2
                        sql = $"
SELECT ISNULL(a.call_id, N'') AS Code, {omschrijving} AS Omschrijving, ISNULL(CAST(a.unit AS nvarchar(20)), N'') AS Eenheid, ISNULL(a.group_id, 0) AS GroepId,
       ISNULL(a.labor_c_price, 0) AS Uurkost, ISNULL(a.norm, 0) AS Norm, ISNULL(a.project_stage, 0) AS Projectfase, ISNULL(a.ref, N'') AS Referentie, {korting},
       ISNULL(a.sales_price_1, 0) AS Vp1A, ISNULL(a.sales_price_2, 0) AS Vp2A, ISNULL(a.sales_price_3, 0) AS Vp3A
FROM TALTENIX.labor AS a LEFT JOIN TALTENIX.[group] AS g ON g.id = a.group_id WHERE a.id = @id"
                    ' Equipment reads only the equipment cost, factor and sales prices; the
                    ' material and labor fields stay at their defaults.
                    Case 3
                        sql = $"
SELECT ISNULL(a.call_id, N'') AS Code, {omschrijving} AS Omschrijving, ISNULL(CAST(a.unit AS nvarchar(20)), N'') AS Eenheid, ISNULL(a.group_id, 0) AS GroepId,
       ISNULL(a.costprice, 0) AS KostMaterieel, ISNULL(a.project_stage, 0) AS Projectfase, ISNULL(a.ref, N'') AS Referentie, ISNULL(a.url, N'') AS Url, ISNULL(a.picture_id, 0) AS AfbeeldingId,
       ISNULL(s.name, N'') AS Leverancier, ISNULL(a.supplier_id, 0) AS LeverancierId, ISNULL(g.factor_equipment, 0) AS FactorMaterieel, {korting},
       ISNULL(a.sales_price_1, 0) AS Vp1E, ISNULL(a.sales_price_2, 0) AS Vp2E, ISNULL(a.sales_price_3, 0) AS Vp3E
FROM TALTENIX.equipment AS a LEFT JOIN TALTENIX.[group] AS g ON g.id = a.group_id LEFT JOIN TALTENIX.relation AS s ON s.id = a.supplier_id WHERE a.id = @id"
                    ' Subcontract has its own labor cost, labor id and norm alongside the
                    ' subcontract cost and prices.
                    Case 4
                        sql = $"
SELECT ISNULL(a.call_id, N'') AS Code, {omschrijving} AS Omschrijving, ISNULL(CAST(a.unit AS nvarchar(20)), N'') AS Eenheid, ISNULL(a.group_id, 0) AS GroepId,
       ISNULL(a.labor_c_price, 0) AS Uurkost, ISNULL(a.labor_id, 0) AS ArbeidId, ISNULL(a.norm, 0) AS Norm, ISNULL(a.costprice, 0) AS KostOnderaanneming,
       ISNULL(a.project_stage, 0) AS Projectfase, ISNULL(a.ref, N'') AS Referentie, ISNULL(s.name, N'') AS Leverancier, ISNULL(a.supplier_id, 0) AS LeverancierId,
       ISNULL(g.factor_subcontract, 0) AS FactorOnderaanneming, {korting},
       ISNULL(a.sales_price_1, 0) AS Vp1S, ISNULL(a.sales_price_2, 0) AS Vp2S, ISNULL(a.sales_price_3, 0) AS Vp3S
FROM TALTENIX.subcontract AS a LEFT JOIN TALTENIX.[group] AS g ON g.id = a.group_id LEFT JOIN TALTENIX.relation AS s ON s.id = a.supplier_id WHERE a.id = @id"
                    ' Elements carry costs and sales prices for all four resource kinds. The
                    ' remark column depends on the language: Taal 1 or lower reads remark, and
                    ' Taal 3 reads remark_l3.
                    Case 5
                        sql = $"
SELECT ISNULL(a.call_id, N'') AS Code, {omschrijving} AS Omschrijving, ISNULL(CAST(a.unit AS nvarchar(20)), N'') AS Eenheid, ISNULL(a.group_id, 0) AS GroepId,
       ISNULL(a.labor_c_price, 0) AS Uurkost, ISNULL(a.norm, 0) AS Norm, ISNULL(a.costprice_material, 0) AS KostMateriaal,
       ISNULL(a.costprice_equipment, 0) AS KostMaterieel, ISNULL(a.costprice_subcontract, 0) AS KostOnderaanneming, ISNULL(a.ref, N'') AS Referentie,
       ISNULL(a.url, N'') AS Url, CAST(ISNULL(a.fl_has_children, 0) AS bit) AS HeeftKinderen, ISNULL(a.picture_id, 0) AS AfbeeldingId,
       ISNULL({If(kop.Taal <= 1, "a.remark", $"a.remark_l{Math.Min(4, kop.Taal)}")}, 0) AS Opmerking,
       ISNULL(g.factor_material, 0) AS FactorMateriaal, ISNULL(g.factor_labor, 0) AS FactorArbeid, ISNULL(g.factor_equipment, 0) AS FactorMaterieel,
       ISNULL(g.factor_subcontract, 0) AS FactorOnderaanneming, {korting},
       ISNULL(a.sales_price_1_material, 0) AS Vp1M, ISNULL(a.sales_price_2_material, 0) AS Vp2M, ISNULL(a.sales_price_3_material, 0) AS Vp3M,
       ISNULL(a.sales_price_1_labor, 0) AS Vp1A, ISNULL(a.sales_price_2_labor, 0) AS Vp2A, ISNULL(a.sales_price_3_labor, 0) AS Vp3A,
       ISNULL(a.sales_price_1_equipment, 0) AS Vp1E, ISNULL(a.sales_price_2_equipment, 0) AS Vp2E, ISNULL(a.sales_price_3_equipment, 0) AS Vp3E,
       ISNULL(a.sales_price_1_subcontract, 0) AS Vp1S, ISNULL(a.sales_price_2_subcontract, 0) AS Vp2S, ISNULL(a.sales_price_3_subcontract, 0) AS Vp3S
FROM TALTENIX.element AS a LEFT JOIN TALTENIX.[group] AS g ON g.id = a.group_id WHERE a.id = @id"
                    ' An unsupported type code returns Nothing without querying any article table.
                    Case Else
                        Return Nothing
                End Select
                ' A missing article gives Nothing. Dapper's QuerySingleOrDefaultAsync throws if
                ' the id matches more than one row.
                Dim artikel As ArtikelRij = Await con.QuerySingleOrDefaultAsync(Of ArtikelRij)(sql, New With {.id = id})
                If artikel Is Nothing Then Return Nothing
                ' Vertaal de eenheid naar de taal van de offerte
                If Documenttaal.OfNederlands(kop.Taal) <> Documenttaal.Nederlands Then
                    ' Units are stored in Dutch, so they are translated only when the offerte
                    ' language is not Dutch, using the unit list loaded on the same connection.
                    artikel.Eenheid = Documenttaal.VertaalEenheid(artikel.Eenheid, Documenttaal.Nederlands, kop.Taal, Await SqlArtikelen.EenhedenAsync(con, _db.Sys, Nothing))
                End If

                ' Vul de offertepostvelden uit het artikel
                Dim lijn As New OfferteLijn() With {
                    .SeqNr = -1,
                    .Titel = "P",
                    .ArtId = id,
                    .Code = artikel.Code,
                    .Omschrijving = artikel.Omschrijving,
                    .Aantal = 1,
                    .Eenheid = artikel.Eenheid,
                    .GroepId = artikel.GroepId,
                    .CatalogusId = artikel.CatalogusId,
                    .Projectfase = artikel.Projectfase,
                    .Referentie = artikel.Referentie,
                    .Merk = artikel.Merk,
                    .Leverancier = artikel.Leverancier,
                    .LeverancierId = artikel.LeverancierId,
                    .Url = artikel.Url,
                    .Goedgekeurd = True,
                    .AfbeeldingId = artikel.AfbeeldingId,
                    .KostMateriaal = artikel.KostMateriaal,
                    .KostMaterieel = artikel.KostMaterieel,
                    .KostOnderaanneming = artikel.KostOnderaanneming,
                    .Norm = artikel.Norm,
                    .Uurkost = artikel.Uurkost,
                    .ArbeidId = artikel.ArbeidId,
                    .FactorMateriaal = artikel.FactorMateriaal,
                    .FactorArbeid = artikel.FactorArbeid,
                    .FactorMaterieel = artikel.FactorMaterieel,
                    .FactorOnderaanneming = artikel.FactorOnderaanneming
                }
                ' The post carries the line together with the extra data only some types fill: the
                ' price lock, the resources and the price explanation.
                Dim post As New NieuwePost() With {
                    .Lijn = lijn
                }

                ' Vul de velden per artikeltype in
                Select Case type

                    ' Materiaal: uurkost en arbeid van de kop overnemen als die op de post ontbreken
                    Case 1
                        lijn.ArtType = 1
                        ' Material falls back to the offerte calculation's hourly cost and labor
                        ' when the article has none, so its labor part can still be priced.
                        If lijn.Uurkost <= 0 Then lijn.Uurkost = kop.Uurkost
                        If lijn.ArbeidId = 0 Then lijn.ArbeidId = kop.ArbeidId

                    ' Arbeid
                    Case 2
                        lijn.ArtType = 2

                    ' Materieel
                    Case 3
                        lijn.ArtType = 3

                    ' Onderaanneming
                    Case 4
                        lijn.ArtType = 4

                    ' Element: opmerking bij de omschrijving + opdelen in middelen
                    Case 5
                        ' An element without children gets article type 0 instead of 5.
                        lijn.ArtType = If(artikel.HeeftKinderen, 5, 0)
                        Dim uitleg As String = Await Teksten.LeesAsync(con, artikel.Opmerking)
                        ' The remark is appended on a new line of the description only when it
                        ' holds more than whitespace.
                        If uitleg.Trim() <> "" Then
                            lijn.Omschrijving = artikel.Omschrijving & vbCrLf & uitleg
                        End If
                        ' The header's price lock is passed on only for elements.
                        post.PrijsVergrendelen = kop.PrijsVergrendelen
                        If artikel.HeeftKinderen Then
                            ' The child resources are loaded in the same offerte language as the
                            ' description.
                            post.Middelen = Await ElementPostMiddelenAsync(id, kop.Taal)
                        End If
                End Select

                ' Bepaal de verkoopprijs: basis is de standaard verkoopprijs in de kop.
                ' Prijs volgens klant overschrijft die, een standaard buiten 1-3 werkt niet.
                Dim prijstype As Integer = 0
                ' The discount group stays 0 unless prices follow the customer.
                Dim kortinggroep As Integer = 0
                ' The header's standard sales price applies only when the flag is set and the
                ' value is 1–3; otherwise the line starts from cost price.
                If kop.Verkoopprijs AndAlso kop.Standaard >= 1 AndAlso kop.Standaard <= 3 Then prijstype = kop.Standaard
                If kop.PrijstypeKlant Then
                    ' The customer price type overrides the standard even when that yields 0.
                    ' Types 2–4 map to sales price 1–3; for example, type 3 selects the Vp2
                    ' columns. Any other type falls back to cost price.
                    prijstype = If(kop.KlantPrijstype >= 2 AndAlso kop.KlantPrijstype <= 4, kop.KlantPrijstype - 1, 0)
                    kortinggroep = kop.Kortinggroep
                End If

                If prijstype = 0 Then
                    ' With no sales-price type, the group factors read with the article stay on
                    ' the line, and the explanation only states whether any of them is non-zero.
                    post.Uitleg = If(lijn.FactorMateriaal <> 0 OrElse lijn.FactorArbeid <> 0 OrElse lijn.FactorMaterieel <> 0 OrElse lijn.FactorOnderaanneming <> 0,
                                     "kostprijs × factoren van de groep", "kostprijs (geen factoren in de groep)")
                Else
                    ' The discount is a percentage taken from the group row according to the
                    ' customer's discount group.
                    Dim kortingPercent As Double = artikel.Korting(kortinggroep)
                    lijn.Prijstype = prijstype
                    ' The array is indexed by prijstype, so prijstype 1 picks Vp1. Slot 0 is never read
                    ' here, because this branch runs only when prijstype is 1–3.
                    Dim kiesPrijs = Function(Vp1 As Double, Vp2 As Double, Vp3 As Double) {0, Vp1, Vp2, Vp3}(prijstype)
                    ' The discount reduces the price proportionally; for example, 200 with 10 %
                    ' discount gives 180.
                    Dim metKorting = Function(Vp As Double) Vp * (1 - kortingPercent / 100)
                    ' The factor is the markup over cost in percent, rounded to 2 decimals, and 0
                    ' when the cost is 0. For example, a sales price of 180 on a cost of 150 gives
                    ' 20.
                    Dim factor = Function(SP As Double, kost As Double) If(kost <> 0, Offerteberekening.R((SP - kost) / kost * 100, 2), 0)
                    ' Bij materiaal wordt de arbeidsprijs op 4 decimalen afgerond in plaats van verminderd met de korting
                    Dim verkoopMateriaal As Double = metKorting(kiesPrijs(artikel.Vp1M, artikel.Vp2M, artikel.Vp3M))
                    Dim verkoopArbeid As Double = If(type = 1, Offerteberekening.R(kiesPrijs(artikel.Vp1A, artikel.Vp2A, artikel.Vp3A), 4), metKorting(kiesPrijs(artikel.Vp1A, artikel.Vp2A, artikel.Vp3A)))
                    Dim verkoopMaterieel As Double = metKorting(kiesPrijs(artikel.Vp1E, artikel.Vp2E, artikel.Vp3E))
                    Dim verkoopOnderaanneming As Double = metKorting(kiesPrijs(artikel.Vp1S, artikel.Vp2S, artikel.Vp3S))
                    ' These assignments replace the group factors, so the chosen sales price is
                    ' reached through the markup on each cost part. A part without cost gets
                    ' factor 0.
                    lijn.FactorMateriaal = factor(verkoopMateriaal, lijn.KostMateriaal)
                    lijn.FactorArbeid = factor(verkoopArbeid, lijn.KostArbeid)
                    lijn.FactorMaterieel = factor(verkoopMaterieel, lijn.KostMaterieel)
                    lijn.FactorOnderaanneming = factor(verkoopOnderaanneming, lijn.KostOnderaanneming)
                    ' The explanation reads, for example, "verkoopprijs 2, 10 % korting
                    ' (kortinggroep 3) volgens de klant". The discount part is left out when the
                    ' percentage is 0.
                    post.Uitleg = $"verkoopprijs {prijstype}" + If(kortingPercent <> 0, $", {kortingPercent:0.##} % korting (kortinggroep {kortinggroep})", "") + If(kop.PrijstypeKlant, " volgens de klant", "")
                End If

                ' Een gewone post wordt hier berekend, een element niet
                If Not lijn.IsElement Then Offerteberekening.BerekenPost(lijn)
                ' Callers get Nothing for an unknown offerte, an unsupported type or a missing
                ' article, and otherwise the filled post.
                Return post
            End Using
        End Function
    End Class
End Namespace
