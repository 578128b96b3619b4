' Deletes management records after checking that nothing still refers to them, and reads the
' direct composition of an element. VerwijderAsync opens its own connection and asks
' InGebruikAsync for a blocking reason first. Only when that reason is an empty string does it
' start a transaction, remove an element's dependent rows, delete the record from the table given
' by the kind's definition, and commit. SamenstellingAsync fetches one element's children and
' their costs in a single query, then fills in the type name and line total in code.
Imports Dapper
Imports Microsoft.Data.SqlClient
Imports PrivoNix
Imports PrivoNix.Beheer
Imports PrivoNix.Relaties

Namespace Beheer
Partial Public Class SqlBeheer

    Implements IBeheer

    Public Async Function VerwijderAsync(soort As BeheerSoort, id As Integer) As Task(Of BewaarResultaat) Implements IBeheer.VerwijderAsync

        ' The table name comes from the definition for the kind and is interpolated into the
        ' DELETE. Only the id is passed as a parameter.
        Dim definitie = BeheerDefinities.Van(soort)

        Using conn = Await _db.OpenAsync()
            ' The usage checks run before the transaction begins. A non-empty reason is returned
            ' in Fout and nothing is deleted.
            Dim fout = Await InGebruikAsync(conn, soort, id)
            If fout <> "" Then Return New BewaarResultaat With {.Id = id, .Fout = fout}

            Using transactie = conn.BeginTransaction
                ' For an element, its remark text row and its own tree links, where it is the
                ' parent, are removed in the same transaction before the element row itself.
                If soort = BeheerSoort.Element Then
                    ' Clean up txt records that belong to this element's remark field before deleting
                    Await conn.ExecuteAsync("
DELETE FROM TALTENIX.txt WHERE txt_id IN (SELECT remark FROM TALTENIX.element WHERE id = @id AND ISNULL(remark, 0) <> 0);
DELETE FROM TALTENIX.element_tree WHERE element_id = @id;", New With {.id = id}, transactie)
                End If

                Await conn.ExecuteAsync($"DELETE FROM {definitie.Tabel} WHERE id = @id", New With {.id = id}, transactie)

                ' Commit is reached only after every statement has succeeded. If a statement
                ' throws, Commit is skipped and disposing the transaction rolls back all the
                ' deletes.
                transactie.Commit()
            End Using
        End Using

        Return New BewaarResultaat With {.Id = id}

    End Function

    ' Geeft de reden waarom een record niet verwijderd kan worden, of "" als het vrij is.
    Private Shared Async Function InGebruikAsync(conn As SqlConnection, soort As BeheerSoort, id As Integer) As Task(Of String)

        ' Runs a scalar count query with @id bound to the record being checked.
        Dim gebruik = Async Function(sql As String) As Task(Of Integer)
                          Return Await conn.ExecuteScalarAsync(Of Integer)(sql, New With {.id = id})
                      End Function

        ' Catalogus: mag pas weg als er geen artikels meer in zitten.
        If soort = BeheerSoort.Catalog Then
            Dim artikels = Await gebruik("SELECT COUNT(*) FROM TALTENIX.material WHERE catalog_id = @id")
            If artikels > 0 Then Return VtF($"Kan niet weg: er zitten nog {artikels:#,##0} artikels in deze catalogus. Maak ze eerst leeg in TALTENIX.")
            Return ""
        End If

        ' Groep: mag pas weg als er geen artikels uit de bijhorende tabel meer in zitten.
        If soort = BeheerSoort.Group Then
            ' When no group row matches, the default tuple (0, Nothing) comes back. That is why
            ' Item2 is guarded with If.
            Dim groep = Await conn.QueryFirstOrDefaultAsync(Of (Double, String))("SELECT ISNULL(type_id, 0), ISNULL(call_id, N'') FROM TALTENIX.[group] WHERE id = @id", New With {.id = id})
            ' A group whose trimmed code is "0" is refused, whatever it contains.
            If If(groep.Item2, "").Trim = "0" Then Return "Groep 0 is de standaardgroep van TALTENIX en blijft altijd bestaan."
            ' Choose is 1-based, so type_id 1 gives "material" and 5 gives "element". A type_id of
            ' 0, which also covers a missing row, or anything above 5 yields Nothing. In that case
            ' the count is skipped and the group may be deleted.
            Dim tabel = Choose(CInt(groep.Item1), "material", "labor", "equipment", "subcontract", "element")
            If tabel IsNot Nothing Then
                Dim artikels = Await gebruik($"SELECT COUNT(*) FROM TALTENIX.{tabel} WHERE group_id = @id")
                If artikels > 0 Then Return VtF($"Kan niet weg: er zitten nog {artikels:#,##0} artikels in deze groep.")
            End If
            Return ""
        End If

        ' Materiaal/arbeid/apparaat/onderaanneming/element: nog in een samenstelling (element)?
        If soort = BeheerSoort.Material OrElse soort = BeheerSoort.Equipment OrElse
           soort = BeheerSoort.Labor OrElse soort = BeheerSoort.Subcontract OrElse
           soort = BeheerSoort.Element Then
            ' The enum value of the kind is compared with the tree's type column, so both must use
            ' the same numbering. SamenstellingAsync treats 1 to 5 as material through element.
            Dim samenstellingen = Await gebruik($"SELECT COUNT(*) FROM TALTENIX.element_tree WHERE child_id = @id AND type = {CInt(soort)}")
            ' The checks fall through in order. A material is tested against element trees, then
            ' stock, then price agreements, and the first reason found is returned.
            If samenstellingen > 0 Then Return VtF($"Kan niet weg: het zit nog in {samenstellingen} element(en).")
        End If

        ' Materiaal/apparaat: nog in de voorraad?
        If soort = BeheerSoort.Material OrElse soort = BeheerSoort.Equipment Then
            Dim voorraad = Await gebruik($"SELECT COUNT(*) FROM TALTENIX.stock WHERE art_id = @id AND art_type = {CInt(soort)}")
            If voorraad > 0 Then Return "Kan niet weg: het komt nog voor in de voorraad."
        End If

        ' Materiaal: nog in een prijsafspraak met een klant?
        If soort = BeheerSoort.Material Then
            ' Counts distinct estimates flagged as pricing agreements. Several lines for the same
            ' article in one estimate count once.
            Dim aantalPrijsafspraken = Await gebruik(
                "SELECT COUNT(DISTINCT s.id) FROM TALTENIX.sales_estimate AS s INNER JOIN TALTENIX.sales_estimate_line AS l ON l.invoice_id = s.id
                                       WHERE ISNULL(s.fl_pricing, 0) <> 0 AND l.art_type = 1 AND l.art_id = @id")
            If aantalPrijsafspraken > 0 Then
                Return If(aantalPrijsafspraken = 1,
                          Vt("Kan niet weg: het staat in 1 prijsafspraak met klanten (Verkoop › Prijsafspraken)."),
                          VtF($"Kan niet weg: het staat in {aantalPrijsafspraken} prijsafspraken met klanten (Verkoop › Prijsafspraken)."))
            End If
        End If

        ' Reached by kinds with no check of their own and by records that passed every check.
        Return ""

    End Function

    ' Haalt de samenstelling op van één element: alle directe onderdelen met hun inputvelden en opgezochte prijs/eenheid,
    ' gerangschikt op type en code
    Public Async Function SamenstellingAsync(elementId As Integer) As Task(Of List(Of ElementLijn)) Implements IBeheer.SamenstellingAsync

        Using conn = Await _db.OpenAsync()
            ' Each UNION ALL branch applies only to its own type, so CROSS APPLY takes cost data
            ' from the matching table. A tree row with another type, or with a missing child,
            ' returns no row and is dropped. For example, a material with costprice 10, labor
            ' price 30 and norm 0.5 gets Kostprijs 10 + 30 × 0.5 = 25.
            Dim lijst = (Await conn.QueryAsync(Of ElementLijn)("
SELECT et.type AS Type, et.child_id AS Id, ISNULL(x.call_id, N'') AS Code, ISNULL(x.descr_l1, N'') AS Omschrijving, ISNULL(x.unit, N'') AS Eenheid,
       ISNULL(et.quantity, 0) AS Aantal, ISNULL(et.child_norm, 0) AS Norm, ISNULL(et.labor_c_price, 0) AS Loonkost,
       CAST(ISNULL(et.fl_fixed_quantity, 0) AS bit) AS Tp, x.Kost AS Kostprijs
FROM TALTENIX.element_tree AS et
CROSS APPLY (
    SELECT m.call_id, m.descr_l1, CONVERT(nvarchar(10), m.unit) AS unit, ISNULL(m.costprice, 0) + ISNULL(et.labor_c_price, 0) * ISNULL(et.child_norm, 0) AS Kost
    FROM TALTENIX.material AS m WHERE et.type = 1 AND m.id = et.child_id
    UNION ALL
    SELECT l.call_id, l.descr_l1, CONVERT(nvarchar(10), l.unit), ISNULL(et.labor_c_price, 0) * ISNULL(et.child_norm, 0)
    FROM TALTENIX.labor AS l WHERE et.type = 2 AND l.id = et.child_id
    UNION ALL
    SELECT q.call_id, q.descr_l1, CONVERT(nvarchar(10), q.unit), ISNULL(q.costprice, 0) + ISNULL(et.labor_c_price, 0) * ISNULL(et.child_norm, 0)
    FROM TALTENIX.equipment AS q WHERE et.type = 3 AND q.id = et.child_id
    UNION ALL
    SELECT s.call_id, s.descr_l1, CONVERT(nvarchar(10), s.unit), ISNULL(s.costprice, 0) + ISNULL(et.labor_c_price, 0) * ISNULL(et.child_norm, 0)
    FROM TALTENIX.subcontract AS s WHERE et.type = 4 AND s.id = et.child_id
    UNION ALL
    SELECT e.call_id, e.descr_l1, CONVERT(nvarchar(10), e.unit),
           ISNULL(e.costprice_material, 0) + ISNULL(e.costprice_labor, 0) + ISNULL(e.costprice_equipment, 0) + ISNULL(e.costprice_subcontract, 0)
    FROM TALTENIX.element AS e WHERE et.type = 5 AND e.id = et.child_id
) AS x
WHERE et.element_id = @elementId
ORDER BY et.type, x.call_id", New With {.elementId = elementId})).ToList

            ' Typenaam en subtotaal per regel
            For Each onderdeel In lijst
                onderdeel.TypeNaam = BeheerDefinities.TypeNaam(onderdeel.Type)
                ' With Aantal 4 and Kostprijs 25, Totaal is 100.
                onderdeel.Totaal = onderdeel.Aantal * onderdeel.Kostprijs
            Next

            Return lijst
        End Using

    End Function

End Class
End Namespace
