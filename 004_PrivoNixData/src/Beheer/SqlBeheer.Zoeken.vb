' Runs two kinds of query against the element tables through the shared `_db` connection factory.
' `ProefKostprijsAsync` reads five cost fields of one element, runs `HerberekenAsync` inside a
' transaction, and reads them again. It then rolls back, so the caller sees the effect without any
' change being stored. `SearchAsync` builds a parameterised SELECT from the kind's definition, the
' filter and the table schema. It maps each dynamic result row to a `BeheerRij`.
Imports PrivoNix.Beheer
Imports PrivoNix.Data.Common
Imports Dapper
Imports Microsoft.Data.SqlClient

Namespace Beheer

Partial Public Class SqlBeheer : Implements IBeheer

    ''' <summary>
    ''' Berekent de kostprijs van een element op proef: leest de waarden voor en na de herberekening
    ''' en draait de transactie daarna terug
    ''' </summary>
    Public Async Function ProefKostprijsAsync(elementId As Integer) As Task(Of (Double(), Double()))

        Using db As SqlConnection = Await _db.OpenAsync()
            ' Both reads and the recalculation share this transaction, so the second read sees the
            ' uncommitted changes that the rollback later discards.
            Using transactie = db.BeginTransaction()

                ' Dapper's `QuerySingleAsync` throws unless exactly one row matches, so an unknown
                ' id fails here. `ISNULL` turns empty cost fields into 0.
                Dim voor = Await db.QuerySingleAsync(Of (Material As Double, Labor As Double, Equipment As Double, Subcontract As Double, Norm As Double))("SELECT ISNULL(costprice_material, 0), ISNULL(costprice_labor, 0), ISNULL(costprice_equipment, 0), ISNULL(costprice_subcontract, 0), ISNULL(norm, 0) FROM TALTENIX.element WHERE id = @id", New With {.id = elementId}, transactie)
                Await HerberekenAsync(db, transactie, elementId)

                Dim na = Await db.QuerySingleAsync(Of (Material As Double, Labor As Double, Equipment As Double, Subcontract As Double, Norm As Double))("SELECT ISNULL(costprice_material, 0), ISNULL(costprice_labor, 0), ISNULL(costprice_equipment, 0), ISNULL(costprice_subcontract, 0), ISNULL(norm, 0) FROM TALTENIX.element WHERE id = @id", New With {.id = elementId}, transactie)

                transactie.Rollback()

                ' Each array keeps the order material, labor, equipment, subcontract, norm.
                Return (New Double() {voor.Material, voor.Labor, voor.Equipment, voor.Subcontract, voor.Norm}, New Double() {na.Material, na.Labor, na.Equipment, na.Subcontract, na.Norm})

            End Using
        End Using

    End Function

    Public Async Function SearchAsync(soort As BeheerSoort, filter As BeheerFilter, Optional annuleer As Threading.CancellationToken = Nothing) As Task(Of List(Of BeheerRij)) Implements IBeheer.ZoekAsync

        Dim definitie = BeheerDefinities.Van(soort)

        'Haal het schema van de tabel op
        Dim schema = Await SchemaAsync(definitie.Tabel)

        ' A null text filter is treated as empty.
        Dim tekst = If(filter.Tekst, "").Trim

        'Voer geen query uit op grote tabel zonder tekstfilter, groep of catalogus
        If definitie.GroteTabel AndAlso
           tekst = "" AndAlso
           filter.GroepId = 0 AndAlso filter.CatalogusId = 0 Then
            ' Returns before any connection is opened, so an unfiltered large table yields an
            ' empty list rather than a heavy query.
            Return New List(Of BeheerRij)
        End If

        'Maak de query en de parameters
        Dim param As New DynamicParameters

        ' Clamps the row limit to 1..2000; for example, 0 becomes 1, 5000 becomes 2000 and 150
        ' stays 150.
        param.Add("max", Math.Max(1, Math.Min(filter.Maximum, 2000)))

        'Voorwaarden voor de WHERE clause van de hoofdquery
        Dim where As New List(Of String)

        If soort = BeheerSoort.Groep Then
            where.Add("t.type_id = @type")
            param.Add("type", filter.GroepType)

            ' For groups, the catalogue filter applies only to group type 1.
            If filter.GroepType = 1 AndAlso filter.CatalogusId <> 0 Then
                where.Add("t.catalog_id = @cat")
                param.Add("cat", filter.CatalogusId)

            End If

        Else

            If definitie.MetCatalogus AndAlso filter.CatalogusId <> 0 Then
                where.Add("t.catalog_id = @cat")
                param.Add("cat", filter.CatalogusId)
            End If

            If definitie.MetGroep AndAlso filter.GroepId <> 0 Then
                where.Add("t.group_id = @groep")
                param.Add("groep", filter.GroepId)
            End If

        End If


        If tekst <> "" Then

            ' The code and reference columns are matched by prefix with this pattern.
            param.Add("begin", Patroon(tekst) & "%")

            'De bestaande voorwaarden gelden in elke subquery
            Dim extra = String.Concat(where.Select(Function(x) " AND " & x))

            'Elk woord moet in de omschrijving voorkomen
            Dim woorden = tekst.Split({" "c}, StringSplitOptions.RemoveEmptyEntries).Take(5).ToList
            Dim woordVoorwaarden As New List(Of String)

            ' At most five words are used. For example, "rode steen" gives @w0 and @w1, and both
            ' must match the description.
            For i = 0 To woorden.Count - 1
                param.Add("w" & i, "%" & Patroon(woorden(i)) & "%")
                woordVoorwaarden.Add($"t.descr_l1 LIKE @w{i}")
            Next

            'Zoek op code en referentie met het beginpatroon, of op de omschrijving
            Dim selecties = {"t.call_id LIKE @begin"}.Concat({"call_id2", "ref"}.Where(Function(kolom) schema.ContainsKey(kolom)).Select(Function(kolom) $"t.{kolom} LIKE @begin")).Concat({String.Join(" AND ", woordVoorwaarden)}).Select(Function(x) $"SELECT t.id FROM {definitie.Tabel} AS t WHERE {x}{extra}")

            ' The old conditions already sit inside each subquery, so the outer WHERE keeps only
            ' the id test over the union. The union matches on call_id, plus call_id2 and ref when
            ' the schema has them, or on all words.
            where.Clear()
            where.Add("t.id IN (" & String.Join(" UNION ", selecties) & ")")

        End If


        'Extra kolommen van de lijst
        Dim kolommen = definitie.Kolommen.Select(AddressOf ColumnSql).ToList

        ' TOP with ORDER BY code and then id gives a stable choice of rows when the limit cuts the
        ' result.
        Dim sql = "SELECT TOP (@max) t.id, ISNULL(t.call_id, N'') AS code, ISNULL(t.descr_l1, N'') AS omschrijving" &
                  String.Concat(kolommen.Select(Function(x) ", " & x)) &
                  $" FROM {definitie.Tabel} AS t" &
                  If(where.Count = 0, "", " WHERE " & String.Join(" AND ", where)) &
                  " ORDER BY t.call_id, t.id"

        Dim antwoorden As New List(Of BeheerRij)

        ' The token cancels both the connection opening and the query, which also has a 60-second
        ' timeout.
        Using db As SqlConnection = Await _db.OpenAsync(annuleer)

            For Each v In Await db.QueryAsync(New CommandDefinition(sql, param, commandTimeout:=60, cancellationToken:=annuleer))

                ' The non-generic Dapper query returns rows that can be read as name-to-value
                ' dictionaries.
                Dim waarden = DirectCast(v, IDictionary(Of String, Object))

                ' `Convert.ToInt32` accepts any numeric id type; code and description are never
                ' NULL because of the `ISNULL` in the SQL.
                Dim rij As New BeheerRij With {.Id = Convert.ToInt32(waarden("id")), .Code = CStr(waarden("code")).Trim, .Omschrijving = CStr(waarden("omschrijving")).Trim}

                For i As Integer = 0 To definitie.Kolommen.Count - 1

                    ' Each extra column must be aliased x0, x1 and so on, in the order of
                    ' definitie.Kolommen.
                    Dim waarde = Toon(waarden("x" & i), definitie.Kolommen(i).Bedrag)

                    ' Only the first three extra columns reach the row; any further ones are read
                    ' but dropped.
                    Select Case i
                        Case 0
                            rij.Extra1 = waarde
                        Case 1
                            rij.Extra2 = waarde
                        Case 2
                            rij.Extra3 = waarde
                    End Select
                Next

                antwoorden.Add(rij)
            Next

        End Using

        Return antwoorden

    End Function

End Class

End Namespace
