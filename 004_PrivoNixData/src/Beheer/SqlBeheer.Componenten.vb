Imports PrivoNix.Beheer
Imports PrivoNix.Relaties
Imports Dapper
Imports Microsoft.Data.SqlClient

Namespace Beheer
Partial Public Class SqlBeheer
    Implements IBeheer

#Region "Componenten"
    ''' <summary>
    ''' Werk een component-onderdeel in een stuklijst bij.
    ''' </summary>
    ''' <param name="elementId">De ElementId van de stuklijst.</param>
    ''' <param name="lijn">De lijn met de te veranderen waarden.</param>
    ''' <returns>Een ElementResultaat met een opmerking als de lijn niet meer bestaat in TALTENIX of de ElementId van de stuklijst.</returns>
    Public Async Function LijnWijzigenAsync(elementId As Integer, lijn As ElementLijn) As Task(Of BewaarResultaat) Implements IBeheer.LijnWijzigenAsync
        ' Every step shares this transaction; leaving the Using without Commit disposes it and
        ' rolls back all changes.
        Using conn = Await _db.OpenAsync(), tx = conn.BeginTransaction()
            Dim verandering = Await conn.ExecuteAsync("
UPDATE TALTENIX.element_tree SET quantity = @Aantal, child_norm = @Norm, labor_c_price = @Loonkost, fl_fixed_quantity = @Tp,
    ts_modif = GETDATE(), user_modif = @gebruiker
WHERE element_id = @elementId AND child_id = @Id AND type = @Type",
                New With {lijn.Aantal, lijn.Norm, lijn.Loonkost, lijn.Tp, elementId, lijn.Id, lijn.Type, .gebruiker = _db.Gebruiker}, tx)
            ' No row matched, so the line is gone; returning here skips Commit and nothing is
            ' saved.
            If verandering = 0 Then
                Return Fout(elementId, "Deze lijn bestaat niet meer (verwijderd in TALTENIX?).")
            End If

            'Kostprijs van het component opvragen
            Dim kpNieuw = Await conn.QuerySingleAsync(Of (Double, Double, Double, Double))("SELECT ISNULL(costprice, 0), ISNULL(sales_price_1, 0), ISNULL(sales_price_2, 0), ISNULL(sales_price_3, 0) FROM TALTENIX.element_tree WHERE element_id = @elementId AND child_id = @Id AND type = @Type",
                New With {elementId, lijn.Id, lijn.Type}, tx)

            ' The prices were read back inside the same transaction, so the factors are built from
            ' the row as it stands after the update.
            Await ZetOpslagAsync(conn, tx, elementId, lijn.Type, lijn.Id, Opslag(lijn.Type, kpNieuw.Item1, lijn.Norm, lijn.Loonkost, {kpNieuw.Item2, kpNieuw.Item3, kpNieuw.Item4}))

            ' Runs after the factors are written so the recalculation uses them.
            Await HerberekenAsync(conn, tx, elementId)

            tx.Commit()
        End Using

        Return New BewaarResultaat With {.Id = elementId}
    End Function

    ''' <summary>
    ''' Onderdelen van het component werden aangepast. Werk het element-onderdeel bij in de database.
    ''' </summary>
    ''' <param name="conn">De verbinding.</param>
    ''' <param name="tx">De transactie waartoe de veranderde component behoort.</param>
    ''' <param name="elementId">De ElementId van het component.</param>
    ''' <param name="type">De soort component.</param>
    ''' <param name="id">De Id van het component.</param>
    ''' <param name="f">De opslagfactoren van de lijn.</param>
    Private Shared Async Function ZetOpslagAsync(conn As SqlConnection, tx As SqlTransaction, elementId As Integer, type As Integer, id As Integer, f As Double()) As Task
        ' Type 5 lines get no factors written; their existing factor columns stay unchanged.
        If type <> Element Then
            ' f needs at least 12 values: material, labour, equipment, subcontract, three of each
            ' in that order. A shorter array throws before the query runs, and the whole
            ' transaction rolls back.
            Await conn.ExecuteAsync("
UPDATE TALTENIX.element_tree SET
    fct_material1 = @m1, fct_material2 = @m2, fct_material3 = @m3, fct_labor1 = @l1, fct_labor2 = @l2, fct_labor3 = @l3,
    fct_equipment1 = @e1, fct_equipment2 = @e2, fct_equipment3 = @e3, fct_subcontract1 = @s1, fct_subcontract2 = @s2, fct_subcontract3 = @s3
WHERE element_id = @elementId AND child_id = @id AND type = @type",
                New With {elementId, id, type, .m1 = f(0), .m2 = f(1), .m3 = f(2), .l1 = f(3), .l2 = f(4), .l3 = f(5),
                .e1 = f(6), .e2 = f(7), .e3 = f(8), .s1 = f(9), .s2 = f(10), .s3 = f(11)}, tx)
        End If
    End Function

    ''' <summary>
    ''' Verwijder een component-onderdeel uit een stuklijst.
    ''' </summary>
    ''' <param name="elementId">De ElementId van de stuklijst.</param>
    ''' <param name="type">Het soort component (deel, grondstof, gereedschap, onderaanneming).</param>
    ''' <param name="id">Het ElementId of ObjectId van de component.</param>
    ''' <returns>Een BewaarResultaat met de ElementId van de stuklijst.</returns>
    Public Async Function LijnVerwijderenAsync(elementId As Integer, type As Integer, id As Integer) As Task(Of BewaarResultaat) Implements IBeheer.LijnVerwijderenAsync
        Using conn = Await _db.OpenAsync(), tx = conn.BeginTransaction()
            ' The affected row count is not checked, so deleting a line that no longer exists
            ' still recalculates and reports success.
            Await conn.ExecuteAsync("DELETE FROM TALTENIX.element_tree WHERE element_id = @elementId AND child_id = @id AND type = @type",
                New With {elementId, id, type}, tx)

            Await HerberekenAsync(conn, tx, elementId)

            tx.Commit()
        End Using

        Return New BewaarResultaat With {.Id = elementId}
    End Function

    ''' <summary>
    ''' Maak de kostprijs van het component opnieuw.
    ''' </summary>
    ''' <param name="elementId">Het uniek Id van het component.</param>
    ''' <returns>Een ElementResultaat met het Id van het component.</returns>
    Public Async Function KostprijsHerberekenenAsync(elementId As Integer) As Task(Of BewaarResultaat) Implements IBeheer.KostprijsHerberekenenAsync
        ' The recalculation alone gets its own transaction, so a failure leaves the stored cost
        ' price untouched.
        Using conn = Await _db.OpenAsync(), tx = conn.BeginTransaction()
            Await HerberekenAsync(conn, tx, elementId)

            tx.Commit()
        End Using

        Return New BewaarResultaat With {.Id = elementId}
    End Function

    ''' <summary>
    ''' Overschrijft de verkoopprijzen van het element met de som van zijn lijnen (aantal × verkoopprijs).
    ''' </summary>
    Public Async Function VerkoopprijzenUitLijnenAsync(elementId As Integer) As Task(Of BewaarResultaat) Implements IBeheer.VerkoopprijzenUitLijnenAsync
        Using conn = Await _db.OpenAsync()
            ' An element without lines keeps its own prices.
            Dim aantal = Await conn.ExecuteAsync("
UPDATE e SET sales_price_1 = a.v1, sales_price_2 = a.v2, sales_price_3 = a.v3, ts_modif = GETDATE(), user_modif = @gebruiker
FROM TALTENIX.element AS e
CROSS APPLY (SELECT ROUND(SUM(ISNULL(t.quantity, 0) * ISNULL(t.sales_price_1, 0)), 4) AS v1, ROUND(SUM(ISNULL(t.quantity, 0) * ISNULL(t.sales_price_2, 0)), 4) AS v2,
                    ROUND(SUM(ISNULL(t.quantity, 0) * ISNULL(t.sales_price_3, 0)), 4) AS v3
             FROM TALTENIX.element_tree AS t WHERE t.element_id = e.id) AS a
WHERE e.id = @elementId AND EXISTS (SELECT 1 FROM TALTENIX.element_tree WHERE element_id = e.id)",
                New With {elementId, .gebruiker = _db.Gebruiker})
            If aantal = 0 Then Return Fout(elementId, "Dit element heeft geen samenstelling.")
        End Using

        Return New BewaarResultaat With {.Id = elementId}
    End Function

    ''' <summary>
    ''' Rekent de kostprijs van een element opnieuw uit zijn lijnen: de lijnen nemen eerst de huidige kostprijs
    ''' van hun artikel over, daarna krijgt het element per soort de som (aantal × kost), de norm en de arbeid.
    ''' </summary>
    Private Async Function HerberekenAsync(conn As SqlConnection, tx As SqlTransaction, elementId As Integer) As Task
        ' Labour is norm × hourly cost on every line; a sub-element brings its own parts. An element
        ' without lines keeps the costs filled in by hand.
        Await conn.ExecuteAsync("
UPDATE t SET costprice = CASE t.type WHEN 1 THEN ISNULL(m.costprice, 0) WHEN 3 THEN ISNULL(q.costprice, 0) WHEN 4 THEN ISNULL(s.costprice, 0)
                                     WHEN 5 THEN ISNULL(x.costprice, 0) ELSE 0 END
FROM TALTENIX.element_tree AS t
LEFT JOIN TALTENIX.material AS m ON t.type = 1 AND m.id = t.child_id
LEFT JOIN TALTENIX.equipment AS q ON t.type = 3 AND q.id = t.child_id
LEFT JOIN TALTENIX.subcontract AS s ON t.type = 4 AND s.id = t.child_id
LEFT JOIN TALTENIX.element AS x ON t.type = 5 AND x.id = t.child_id
WHERE t.element_id = @elementId;
UPDATE e SET costprice_material = a.mat, costprice_labor = a.arb, costprice_equipment = a.mtl, costprice_subcontract = a.oa, norm = a.norm,
       labor_c_price = CASE WHEN a.norm <> 0 THEN ROUND(a.arb / a.norm, 4) ELSE e.labor_c_price END,
       costprice = a.mat + a.arb + a.mtl + a.oa, ts_modif = GETDATE(), user_modif = @gebruiker
FROM TALTENIX.element AS e
CROSS APPLY (
    SELECT ROUND(ISNULL(SUM(CASE t.type WHEN 1 THEN ISNULL(t.quantity, 0) * ISNULL(t.costprice, 0) WHEN 5 THEN ISNULL(t.quantity, 0) * ISNULL(x.costprice_material, 0) ELSE 0 END), 0), 4) AS mat,
           ROUND(ISNULL(SUM(CASE t.type WHEN 5 THEN ISNULL(t.quantity, 0) * ISNULL(x.costprice_labor, 0) ELSE ISNULL(t.quantity, 0) * ISNULL(t.child_norm, 0) * ISNULL(t.labor_c_price, 0) END), 0), 4) AS arb,
           ROUND(ISNULL(SUM(CASE t.type WHEN 3 THEN ISNULL(t.quantity, 0) * ISNULL(t.costprice, 0) WHEN 5 THEN ISNULL(t.quantity, 0) * ISNULL(x.costprice_equipment, 0) ELSE 0 END), 0), 4) AS mtl,
           ROUND(ISNULL(SUM(CASE t.type WHEN 4 THEN ISNULL(t.quantity, 0) * ISNULL(t.costprice, 0) WHEN 5 THEN ISNULL(t.quantity, 0) * ISNULL(x.costprice_subcontract, 0) ELSE 0 END), 0), 4) AS oa,
           ROUND(ISNULL(SUM(CASE t.type WHEN 5 THEN ISNULL(t.quantity, 0) * ISNULL(x.norm, 0) ELSE ISNULL(t.quantity, 0) * ISNULL(t.child_norm, 0) END), 0), 4) AS norm
    FROM TALTENIX.element_tree AS t
    LEFT JOIN TALTENIX.element AS x ON t.type = 5 AND x.id = t.child_id
    WHERE t.element_id = e.id) AS a
WHERE e.id = @elementId AND EXISTS (SELECT 1 FROM TALTENIX.element_tree WHERE element_id = e.id)",
            New With {elementId, .gebruiker = _db.Gebruiker}, tx)
    End Function
#End Region

End Class
End Namespace
