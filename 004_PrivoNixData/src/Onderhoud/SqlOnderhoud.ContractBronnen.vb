' Builds the source data for a new contract from either an estimate or a project in the TALTENIX
' schema, returning a NaarContractBron that holds the customer, project, description and material
' and equipment lines. Each method opens one connection for the whole call and reads a header row
' first. It stops early with a Dutch message in Fout when the source or its customer is missing.
' Only then does it query the lines and pass them through Samen, setting Fout again when none
' remain, so callers check Fout instead of catching exceptions.
Imports System.Runtime.InteropServices
Imports System.Text.Json
Imports System.Text.RegularExpressions
Imports PrivoNix.Contract
Imports PrivoNix.Contract.Mcp
Imports PrivoNix.Data.Onderhoud
Imports PrivoNix.Lijsten
Imports PrivoNix.Onderhoud
Imports PrivoNix.Services
Imports PrivoNix.Tooling
Imports Dapper
Imports Microsoft.Data.SqlClient
Imports UglyToad.PdfPig
Imports System.Security.Cryptography

Namespace Onderhoud

  Partial Public Class SqlOnderhoud
    Implements IWeergavebron, IOnderhoud

    ''' <inheritdoc />
    Public Async Function UitOfferteAsync(offerteId As String) As Task(Of NaarContractBron) Implements IOnderhoud.UitOfferteAsync
      Using verbinding = Await _db.OpenAsync()

        Dim hoofd = Await verbinding.QueryFirstOrDefaultAsync(Of (RelationNumber As Integer, RelationName As String, ProjectNumber As String, Description As String))("SELECT ISNULL(relation_id, 0), ISNULL(name, N''), LTRIM(RTRIM(ISNULL(project_id, N''))), ISNULL(descr, N'') FROM TALTENIX.estimate WHERE id = @offerteId", New With {.offerteId = offerteId})
        ' The SQL wraps every column in ISNULL, so a found row never yields a Nothing name.
        ' RelationName Is Nothing can only mean that QueryFirstOrDefaultAsync returned the default
        ' tuple because no estimate has this id.
        If hoofd.RelationName Is Nothing Then Return New NaarContractBron With {.Fout = "De offerte bestaat niet meer."}

        Dim bron As New NaarContractBron With {.Soort = "offerte", .BronId = offerteId, .RelatieId = hoofd.RelationNumber, .Klant = hoofd.RelationName, .ProjectId = hoofd.ProjectNumber, .Omschrijving = hoofd.Description}
        ' A zero RelationNumber comes from ISNULL on an empty relation_id. The partly filled bron
        ' is still returned with its identity fields, and no line queries run.
        If hoofd.RelationNumber = 0 Then
          bron.Fout = "De offerte heeft geen klant: kies eerst een klant in de offerte."
          Return bron
        End If

        '  de goedgekeurde, losse materiaal/materieel-posten
        bron.Lijnen.AddRange(Await verbinding.QueryAsync(Of NaarContractLijn)(
                  "
SELECT i.seq_nr AS BronVolgnr, 0 AS ElementId, N'' AS ElementCode, N'' AS ElementOmschrijving, i.art_id AS ChildId, i.art_type AS Type,
       ISNULL(i.call_id, N'') AS Code, LEFT(ISNULL(CAST(i.descr AS nvarchar(max)), N''), 255) AS Omschrijving, ISNULL(i.quantity, 0) AS Aantal,
       CASE WHEN ISNULL(i.quantity, 0) <> 0 THEN ISNULL(i.total_costprice, 0) / i.quantity ELSE 0 END AS Kostprijs, ISNULL(i.unit_price, 0) AS Verkoopprijs
FROM TALTENIX.estimate_item AS i
WHERE i.estimate_id = @offerteId AND i.title = N'P' AND ISNULL(i.fl_approved, 0) <> 0 AND ISNULL(i.fl_variant, 0) = 0
  AND i.art_type IN (1, 3) AND ISNULL(i.art_id, 0) <> 0
ORDER BY i.seq_nr", New With {.offerteId = offerteId}))

        '  de goedgekeurde samenstel-posten: de gezamenlijke materialen
        bron.Lijnen.AddRange(Await verbinding.QueryAsync(Of NaarContractLijn)(
                  "
SELECT i.seq_nr AS BronVolgnr, x.ElementId, x.ElementCode, x.ElementOmschrijving, x.art_id AS ChildId, 1 AS Type, ISNULL(x.call_id, N'') AS Code,
       LEFT(ISNULL(x.descr, N''), 255) AS Omschrijving, x.Aantal,
       ISNULL(x.costprice_material, 0) + ISNULL(x.costprice_equipment, 0) + ISNULL(x.costprice_subcontract, 0) + ISNULL(x.norm, 0) * ISNULL(x.labor_c_price, 0) AS Kostprijs,
       CASE ISNULL(i.salesprice_type, 0) WHEN 1 THEN ISNULL(x.sales_price_1, 0) WHEN 2 THEN ISNULL(x.sales_price_2, 0) WHEN 3 THEN ISNULL(x.sales_price_3, 0)
            ELSE ISNULL(x.costprice_material, 0) + ISNULL(x.costprice_equipment, 0) + ISNULL(x.costprice_subcontract, 0) + ISNULL(x.norm, 0) * ISNULL(x.labor_c_price, 0) END AS Verkoopprijs
FROM TALTENIX.estimate_item AS i
CROSS APPLY (
    SELECT i.art_id AS ElementId, ISNULL(i.call_id, N'') AS ElementCode, LEFT(ISNULL(CAST(i.descr AS nvarchar(max)), N''), 255) AS ElementOmschrijving, t.seq_nr AS Volgorde,
           t.art_id, t.call_id, CAST(t.descr AS nvarchar(max)) AS descr, t.costprice_material, t.costprice_equipment, t.costprice_subcontract, t.norm, t.labor_c_price,
           t.sales_price_1, t.sales_price_2, t.sales_price_3,
           CASE WHEN ISNULL(t.fl_fixed_quantity, 0) <> 0 THEN ISNULL(t.quantity, 0) ELSE ISNULL(t.quantity, 0) * ISNULL(i.quantity, 0) END AS Aantal
    FROM TALTENIX.estimate_element_tree AS t
    WHERE t.estimate_id = i.estimate_id AND t.composition_id = i.composition_id AND t.level_nr = 1 AND t.art_type = 1
    UNION ALL
    SELECT p.art_id, ISNULL(p.call_id, N''), LEFT(ISNULL(CAST(p.descr AS nvarchar(max)), N''), 255), p.seq_nr * 1000 + t.seq_nr,
           t.art_id, t.call_id, CAST(t.descr AS nvarchar(max)), t.costprice_material, t.costprice_equipment, t.costprice_subcontract, t.norm, t.labor_c_price,
           t.sales_price_1, t.sales_price_2, t.sales_price_3,
           CASE WHEN ISNULL(t.fl_fixed_quantity, 0) <> 0 THEN ISNULL(t.quantity, 0) ELSE ISNULL(t.quantity, 0) * ISNULL(p.quantity, 0) * ISNULL(i.quantity, 0) END
    FROM TALTENIX.estimate_element_tree AS p
    JOIN TALTENIX.estimate_element_tree AS t ON t.estimate_id = p.estimate_id AND t.composition_id = p.composition_id AND t.level_nr = 2 AND t.parent_seqnr = p.seq_nr AND t.art_type = 1
    WHERE p.estimate_id = i.estimate_id AND p.composition_id = i.composition_id AND p.level_nr = 1 AND p.art_type = 5) AS x
WHERE i.estimate_id = @offerteId AND i.title = N'P' AND ISNULL(i.fl_approved, 0) <> 0 AND ISNULL(i.fl_variant, 0) = 0 AND i.art_type = 5
  AND ISNULL(x.art_id, 0) <> 0
ORDER BY i.seq_nr, x.Volgorde", New With {.offerteId = offerteId}))

        '  alles samen, en meteen de lijnen met hoeveelheid 0 eruit
        bron.Lijnen = Samen(bron.Lijnen.Where(Function(l) l.Aantal <> 0).OrderBy(Function(l) l.BronVolgnr))
        ' The lines here come from approved, non-variant 'P' items. Loose material and equipment
        ' posts (types 1 and 3) get unit cost as total cost divided by quantity. Composition posts
        ' (type 5) are expanded into their level-1 materials plus the level-2 materials under
        ' type-5 sub-elements. Unless fixed, a tree quantity is multiplied by its parents: tree 2,
        ' sub-element 3 and item 4 give 24. The stable sort on BronVolgnr keeps each composition's
        ' materials in tree order.
        If bron.Lijnen.Count = 0 Then bron.Fout = "Er is geen materiaal of materieel in de goedgekeurde posten van deze offerte (keur de posten eerst goed)."
        ' Even with Fout set, the bron keeps its header fields, and the Using block disposes the
        ' connection on this return.
        Return bron

      End Using
    End Function

    ''' <inheritdoc />
    Public Async Function UitProjectAsync(projectId As String) As Task(Of NaarContractBron) Implements IOnderhoud.UitProjectAsync
      Using verbinding = Await _db.OpenAsync()

        Dim hoofd = Await verbinding.QueryFirstOrDefaultAsync(Of (RelationNumber As Integer, RelationName As String, Description As String))("SELECT ISNULL(p.relation_id, 0), ISNULL(r.name, N''), ISNULL(p.descr, N'') FROM TALTENIX.project AS p LEFT JOIN TALTENIX.relation AS r ON r.id = p.relation_id WHERE p.id = @projectId", New With {.projectId = projectId})
        ' The customer comes through a LEFT JOIN with ISNULL on the name, so a missing relation
        ' gives an empty string. Nothing therefore only means that no project row has this id.
        If hoofd.RelationName Is Nothing Then Return New NaarContractBron With {.Fout = "Het project bestaat niet meer."}

        ' ProjectId is the requested id itself, whereas the estimate path reads it from the
        ' estimate's project_id.
        Dim bron As New NaarContractBron With {.Soort = "project", .BronId = projectId, .RelatieId = hoofd.RelationNumber, .Klant = hoofd.RelationName, .ProjectId = projectId, .Omschrijving = hoofd.Description}
        ' Checked before the cost query so a project without a customer never reaches line
        ' building.
        If hoofd.RelationNumber = 0 Then
          bron.Fout = "Het project heeft geen klant."
          Return bron
        End If

        '  het werkelijk geboekte materiaal/materieel op het project, gecombineerd op artikel,
        '  met de gemiddelde kostprijs en de gemiddelde verkoopprijs
        Dim lijnen = Await verbinding.QueryAsync(Of NaarContractLijn)(
                  "
SELECT 0 AS BronVolgnr, 0 AS ElementId, N'' AS ElementCode, N'' AS ElementOmschrijving, c.art_id AS ChildId, c.art_type AS Type,
       LTRIM(RTRIM(ISNULL(COALESCE(m.call_id, q.call_id, c.call_id), N''))) AS Code, LEFT(ISNULL(COALESCE(m.descr_l1, q.descr_l1, CAST(c.descr AS nvarchar(255))), N''), 255) AS Omschrijving,
       SUM(ISNULL(c.quantity, 0)) AS Aantal,
       CASE WHEN SUM(ISNULL(c.quantity, 0)) <> 0 THEN SUM(ISNULL(c.total_costprice, 0)) / SUM(ISNULL(c.quantity, 0)) ELSE 0 END AS Kostprijs,
       CASE WHEN SUM(ISNULL(c.quantity, 0)) <> 0 THEN SUM(ISNULL(c.total_salesprice, 0)) / SUM(ISNULL(c.quantity, 0)) ELSE 0 END AS Verkoopprijs
FROM TALTENIX.followup_cost AS c
LEFT JOIN TALTENIX.material AS m ON c.art_type = 1 AND m.id = c.art_id
LEFT JOIN TALTENIX.equipment AS q ON c.art_type = 3 AND q.id = c.art_id
WHERE c.project_id = @projectId AND c.art_type IN (1, 3) AND ISNULL(c.art_id, 0) <> 0
GROUP BY c.art_id, c.art_type, m.call_id, q.call_id, m.descr_l1, q.descr_l1, c.call_id, CAST(c.descr AS nvarchar(255))
HAVING SUM(ISNULL(c.quantity, 0)) > 0
ORDER BY 7", New With {.projectId = projectId})
        ' Actual cost bookings are grouped per article and type, taking code and description from
        ' the material or equipment master before the booking. Prices are summed totals over
        ' summed quantity: bookings of 2 at 10 and 3 at 20 give Aantal 5 and Kostprijs 6. HAVING
        ' drops articles that net to zero or less, ORDER BY 7 sorts on Code, and every BronVolgnr
        ' is 0.
        bron.Lijnen = Samen(lijnen.ToList())
        ' Checked after Samen, so the message reflects the list that would actually go into the
        ' contract.
        If bron.Lijnen.Count = 0 Then bron.Fout = "Er is geen materiaal of materieel op dit project geboekt."
        Return bron

      End Using
    End Function

  End Class

End Namespace
