' Reads offer lines and offer element-tree resources from SQL Server through Dapper, either for
' one offer or for every offer when the id is Nothing. Each column-list constant aliases database
' columns to the property names of the result classes, which is how Dapper maps rows onto them.
' The two result classes add the offer id to the shared line and resource types, so rows from
' several offers can be told apart. Both queries use a 300-second command timeout and return
' materialised lists.
Imports Dapper
Imports PrivoNix.Offertes
Imports Microsoft.Data.SqlClient

Namespace Offertes
Public Module SqlOfferteLijnen

    ''' <summary>
    ''' Null text columns become empty strings and null numbers become 0. The flag columns are cast
    ''' to bit so they map onto Boolean properties, and remark is cast to nvarchar(max) before its
    ''' null default is applied.
    ''' </summary>
    Public Const LijnKolommen As String = "
    ei.estimate_id AS OfferteId, ei.seq_nr AS SeqNr, ISNULL(ei.title, N'') AS Titel, ISNULL(ei.estimate_position, N'') AS Positie,
    ISNULL(ei.art_type, 0) AS ArtType, ISNULL(ei.art_id, 0) AS ArtId, ISNULL(ei.call_id, N'') AS Code, ISNULL(ei.descr, N'') AS Omschrijving,
    ISNULL(ei.quantity, 0) AS Aantal, ISNULL(ei.unit, N'') AS Eenheid,
    ISNULL(ei.costprice_material, 0) AS KostMateriaal, ISNULL(ei.costprice_equipment, 0) AS KostMaterieel,
    ISNULL(ei.costprice_subcontract, 0) AS KostOnderaanneming, ISNULL(ei.norm, 0) AS Norm, ISNULL(ei.labor_c_price, 0) AS Uurkost,
    ISNULL(ei.factor_material, 0) AS FactorMateriaal, ISNULL(ei.factor_labor, 0) AS FactorArbeid,
    ISNULL(ei.factor_equipment, 0) AS FactorMaterieel, ISNULL(ei.factor_subcontract, 0) AS FactorOnderaanneming,
    ISNULL(ei.extra_cost, 0) AS ExtraKost, ISNULL(ei.unit_price, 0) AS Eenheidsprijs, ISNULL(ei.total_price, 0) AS Totaal,
    ISNULL(ei.total_costprice, 0) AS TotaalKost, ISNULL(ei.total_costprice_material, 0) AS TotaalKostMateriaal,
    ISNULL(ei.total_costprice_labor, 0) AS TotaalKostArbeid, ISNULL(ei.total_costprice_equipment, 0) AS TotaalKostMaterieel,
    ISNULL(ei.total_costprice_subcontract, 0) AS TotaalKostOnderaanneming, ISNULL(ei.total_hours, 0) AS TotaalUren,
    CAST(ISNULL(ei.fl_approved, 0) AS bit) AS Goedgekeurd, CAST(ISNULL(ei.fl_variant, 0) AS bit) AS IsVariant,
    CAST(ISNULL(ei.fl_locked, 0) AS bit) AS Vergrendeld, ISNULL(ei.salesprice_type, 0) AS Prijstype,
    ISNULL(ei.composition_id, 0) AS CompositionId, CAST(ISNULL(ei.fl_fixed_quantity, 0) AS bit) AS VasteHoeveelheid,
    ISNULL(ei.group_id, 0) AS GroepId, ISNULL(ei.project_stage, 0) AS Projectfase, ISNULL(ei.measuring_type, 0) AS Meettype,
    CAST(ISNULL(ei.fl_page_break_after, 0) AS bit) AS PaginaEinde, ISNULL(CAST(ei.remark AS nvarchar(max)), N'') AS Opmerking"

    Public Class LijnMetOfferte
        Inherits OfferteLijn

        ''' <summary>
        ''' Filled from the estimate_id alias in the column list.
        ''' </summary>
        Public Property OfferteId As String = ""
    End Class

    ''' <summary>
    ''' Haal alle lijnen op, gefilterd op <paramref name="id"/>, indien opgegeven.
    ''' </summary>
    ''' <param name="id"> Het gezochte identificatiegetal. Indien Nothing, worden alle lijnen opgehaald. </param>
    Public Async Function LijnenAsync(conn As SqlConnection, id As String) As Task(Of List(Of LijnMetOfferte))
        ' A Nothing id makes the first condition true, so every line is returned. Sorting by offer
        ' and then by sequence number keeps each offer's lines together and in order.
        Dim sql$ = $"SELECT {LijnKolommen} FROM TALTENIX.estimate_item AS ei WHERE @id IS NULL OR ei.estimate_id = @id ORDER BY ei.estimate_id, ei.seq_nr"
        Dim e = Await conn.QueryAsync(Of LijnMetOfferte)(New CommandDefinition(sql, New With {.id = id}, Nothing, 300))
        Return e.ToList

    End Function

    ''' <summary>
    ''' Unlike the line columns, quantity, the three cost prices and norm are read without ISNULL,
    ''' so their nulls reach the mapped properties unchanged. A missing level counts as 1.
    ''' </summary>
    Public Const MiddelKolommen As String = "
    t.estimate_id AS OfferteId, ISNULL(t.composition_id, 0) AS CompositionId, ISNULL(t.level_nr, 1) AS Niveau, t.seq_nr AS SeqNr,
    ISNULL(t.parent_seqnr, 0) AS ParentSeqNr, ISNULL(t.art_type, 0) AS ArtType, ISNULL(t.art_id, 0) AS ArtId,
    ISNULL(t.call_id, N'') AS Code, ISNULL(t.descr, N'') AS Omschrijving, t.quantity AS Aantal, ISNULL(t.unit, N'') AS Eenheid,
    t.costprice_material AS KostMateriaal, t.costprice_equipment AS KostMaterieel, t.costprice_subcontract AS KostOnderaanneming,
    t.norm AS Norm, ISNULL(t.labor_c_price, 0) AS Uurkost, CAST(ISNULL(t.fl_fixed_quantity, 0) AS bit) AS Vast,
    ISNULL(t.fct_material1, 0) AS FctMateriaal1, ISNULL(t.fct_material2, 0) AS FctMateriaal2, ISNULL(t.fct_material3, 0) AS FctMateriaal3,
    ISNULL(t.fct_equipment1, 0) AS FctMaterieel1, ISNULL(t.fct_equipment2, 0) AS FctMaterieel2, ISNULL(t.fct_equipment3, 0) AS FctMaterieel3,
    ISNULL(t.fct_subcontract1, 0) AS FctOnderaanneming1, ISNULL(t.fct_subcontract2, 0) AS FctOnderaanneming2, ISNULL(t.fct_subcontract3, 0) AS FctOnderaanneming3"

    Public Class MiddelMetOfferte
        Inherits ElementMiddel

        Public Property OfferteId As String = ""
    End Class

    Public Async Function MiddelenAsync(conn As SqlConnection, id As String) As Task(Of List(Of MiddelMetOfferte))
        ' The id test is parenthesised so that the level filter, which keeps only levels 1 and 2,
        ' also applies when all offers are read. No ORDER BY is given, so row order is left to the
        ' server.
        Dim sql$ = $"SELECT {MiddelKolommen} FROM TALTENIX.estimate_element_tree AS t WHERE (@id IS NULL OR t.estimate_id = @id) AND t.level_nr IN (1, 2)"
        Dim e = Await conn.QueryAsync(Of MiddelMetOfferte)(New CommandDefinition(sql, New With {.id = id}, Nothing, 300))
        Return e.ToList

    End Function

End Module
End Namespace
