' Searches and summarises work orders and links them to purchase orders, using Dapper against the
' TALTENIX tables. ZoekAsync and FilterKeuzesAsync build their WHERE clause the same way, from
' FilterSql, LijstfilterSql.Waar and TekstSql, so the counts per filter choice match the context
' of the result list. The writing methods run their statements inside a transaction and store the
' user name in the modification columns. Each public method opens its own connection.
Imports PrivoNix.Data.Lijsten
Imports PrivoNix.Documenten
Imports PrivoNix.Lijsten
Imports Dapper

Namespace Documenten

    Partial Public Class SqlWerkbonnen
        Implements IWerkbonnen

        ''' <summary>Log de historiek van de werkbon op het nummer van het project</summary>
        Private Shared Async Function GeschiedenisNaarProjectAsync(
                conn As Microsoft.Data.SqlClient.SqlConnection,
                tx As Microsoft.Data.SqlClient.SqlTransaction,
                vanSoort As Integer,
                wb As String,
                identiteit As Integer,
                project As String,
                wie As String) As Task

            ' The counter is read on the same connection and transaction, so the new id belongs to
            ' the same unit of work as the insert.
            Dim id = Await Nummering.VolgendeTellerAsync(conn, tx, "transfer_line_history", wie)

            ' The target type is fixed at 5 and the target identity at 0. Creation and
            ' modification columns both get the server time and the same user.
            Await Dapper.SqlMapper.ExecuteAsync(conn,
                "
INSERT INTO TALTENIX.transfer_line_history (id, transfer_from_type, transfer_from_id, transfer_from_identity, transfer_to_type, transfer_to_id, transfer_to_identity,
    ts_crea, user_crea, ts_modif, user_modif)
VALUES (@id, @vanSoort, @wb, @identiteit, 5, @project, 0, GETDATE(), @wie, GETDATE(), @wie)",
                New With {.id = id, vanSoort, wb, identiteit, project, wie}, tx)

        End Function

        Public Async Function MarkeerBesteldAsync(werkbon As String, bestelbon As String, lijnen As IEnumerable(Of Integer)) As Task Implements IWerkbonnen.MarkeerBesteldAsync
            ' The line numbers are materialised once because Dapper expands a list parameter into
            ' the IN list. With an empty list, no material line matches, but the two order updates
            ' still run.
            Dim volgnrs = lijnen.ToList()
            ' In VB, Nothing = "" is True, so a missing user name also falls back to
            ' _db.Gebruiker, and then to an empty string.
            Dim gebruiker = If(Me.GebruikerNaam = "", If(_db.Gebruiker, ""), Me.GebruikerNaam)
            ' Left keeps at most 15 characters, so a 20-character name is stored as its first 15.
            Dim wie = Left(gebruiker, 15)

            Using conn = Await _db.OpenAsync()
                ' If any of the three updates throws before Commit, disposing the uncommitted
                ' transaction rolls all of them back.
                Using tx = conn.BeginTransaction

                    ' Aan materiaallijnen "bestelbon" aanduiden
                    Await Dapper.SqlMapper.ExecuteAsync(conn,
                    "
UPDATE TALTENIX.workdoc_material SET fl_ordered = 1, order_id = @bestelbon, [order] = 1, ts_modif = GETDATE(), user_modif = @wie
WHERE workdoc_id = @werkbon AND seq_nr IN @seqs;
UPDATE b SET customer_id = w.relation_id, workdoc_id = w.id, origin = LEFT(N'Werkbon ' + w.id + N' - ' + ISNULL(w.name, N''), 80)
FROM TALTENIX.[order] AS b JOIN TALTENIX.workdoc AS w ON w.id = @werkbon WHERE b.id = @bestelbon;
UPDATE TALTENIX.order_line SET workdoc_id = @werkbon WHERE invoice_id = @bestelbon;",
                    New With {.werkbon = werkbon, .bestelbon = bestelbon, .seqs = volgnrs, .wie = wie}, tx)

                    tx.Commit()
                End Using
            End Using
        End Function

        ''' <summary>Zoekt werkbonnen op tekst en filters</summary>
        Public Async Function ZoekAsync(tekst As String, filter As WerkbonFilter, maximum As Integer,
                             Optional annuleer As Threading.CancellationToken = Nothing,
                             Optional extra As Lijstfilter = Nothing) As Task(Of List(Of WerkbonKort)) Implements IWerkbonnen.ZoekAsync

            ' A null search text becomes "", so @tekst is never null.
            tekst = If(tekst, "").Trim

            ' Waar receives this same object and adds its own parameters to it, next to @tekst and
            ' @maximum.
            Dim pars As New DynamicParameters(New With {.tekst = tekst, .maximum = maximum})

            Dim where = FilterSql(filter) &
                Lijsten.LijstfilterSql.Waar(extra, FilterVelden,
                    "w.[date]",
                    pars,
                    "f", "",
                    "ISNULL(w.total_price, 0)",
                    "w.fl_active",
                    "w.id",
                    "tekst")

            ' The description is flattened for a single-line list: CR becomes a space, LF is
            ' dropped, and the result is cut to 120 characters, so "a\r\nb" shows as "a b". A work
            ' order counts as invoiced when either fl_invoice or fl_transfered is nonzero.
            Dim sql = $"
SELECT TOP (@maximum) w.id AS Nummer, CAST(w.[date] AS date) AS Datum, ISNULL(w.name, N'') AS Klant, ISNULL(w.city, N'') AS Gemeente,
       LEFT(REPLACE(REPLACE(ISNULL(CAST(t.txt AS nvarchar(max)), N''), CHAR(13), N' '), CHAR(10), N''), 120) AS Beschrijving,
       ISNULL((SELECT STRING_AGG(e.name, N', ') FROM TALTENIX.workdoc_employee AS we INNER JOIN TALTENIX.employee AS e ON e.id = we.employee_id
               WHERE we.workdoc_id = w.id), N'') AS Techniekers,
       ISNULL(s.descr_l1, N'') AS Status, ISNULL(w.total_price, 0) AS Totaal,
       CAST(ISNULL(w.fl_finished, 0) AS bit) AS IsAfgewerkt, CAST(ISNULL(w.fl_canceled, 0) AS bit) AS IsGeannuleerd,
       CAST(CASE WHEN ISNULL(w.fl_invoice, 0) <> 0 OR ISNULL(w.fl_transfered, 0) <> 0 THEN 1 ELSE 0 END AS bit) AS IsGefactureerd
FROM TALTENIX.workdoc AS w
LEFT JOIN TALTENIX.txt AS t ON t.txt_id = w.workdescr AND ISNULL(w.workdescr, 0) <> 0
LEFT JOIN {_db.Sys}code AS s ON s.code = 57 AND s.value = w.status
WHERE ISNULL(w.name, N'') <> N'xxx' AND {where}{TekstSql}
ORDER BY w.[date] DESC, w.id DESC"

            Using conn = Await _db.OpenAsync()
                ' The cancellation token travels in the CommandDefinition, so cancelling stops the
                ' query itself.
                Dim lijst = Await conn.QueryAsync(Of WerkbonKort)(New CommandDefinition(sql, pars, cancellationToken:=annuleer))
                Return lijst.ToList
            End Using
        End Function

        ''' <summary>Geeft per bestaande keuze het aantal werkbonnen binnen zijn tekst-/filtercontext</summary>
        Public Async Function FilterKeuzesAsync(tekst As String, filter As WerkbonFilter,
                                     extra As Lijstfilter,
                                     Optional annuleer As Threading.CancellationToken = Nothing) As Task(Of List(Of FilterKeuze)) Implements IWerkbonnen.FilterKeuzesAsync

            tekst = If(tekst, "").Trim
            Dim pars As New DynamicParameters(New With {.tekst = tekst})

            ' Gemeenschappelijk: alle aggregaties werken op een recordset die de filters respecteert
            Dim basis = $"
FROM TALTENIX.workdoc AS w
LEFT JOIN TALTENIX.txt AS t ON t.txt_id = w.workdescr AND ISNULL(w.workdescr, 0) <> 0
LEFT JOIN {_db.Sys}code AS s ON s.code = 57 AND s.value = w.status"

            ' Each aggregation gets its own WHERE clause. Every call passes its own field name and
            ' a distinct prefix, and all calls add to the shared pars.
            Dim waar = Function(veld As String, voorvoegsel As String) _
                "WHERE " & FilterSql(filter) & LijstfilterSql.Waar(
                    extra, FilterVelden, "w.[date]", pars, voorvoegsel, veld,
                    "ISNULL(w.total_price, 0)", "w.fl_active", "w.id", "tekst") & TekstSql

            ' The technician branch counts DISTINCT w.id because a work order can link to an
            ' employee more than once. Its inner joins leave out work orders without technicians.
            Dim sql = $"
SELECT N'Status' AS Veld, ISNULL(s.descr_l1, N'') AS Waarde, COUNT(*) AS Aantal {basis}
{waar("Status", "fs")}
GROUP BY ISNULL(s.descr_l1, N'')
UNION ALL
SELECT N'Toestand', {ToestandSql}, COUNT(*) {basis}
{waar("Toestand", "ft")}
GROUP BY {ToestandSql}
UNION ALL
SELECT N'Technieker', e2.name, COUNT(DISTINCT w.id) {basis}
INNER JOIN TALTENIX.workdoc_employee AS we2 ON we2.workdoc_id = w.id
INNER JOIN TALTENIX.employee AS e2 ON e2.id = we2.employee_id
{waar("Technieker", "fe")} AND ISNULL(e2.name, N'') <> N''
GROUP BY e2.name"

            Using conn = Await _db.OpenAsync()
                Dim lijst = Await conn.QueryAsync(Of FilterKeuze)(New CommandDefinition(sql, pars, cancellationToken:=annuleer))
                ' Rows are grouped by field, with the highest counts first and then by value, so
                ' Status with 5 and 3 lists 5 first.
                Return lijst.OrderBy(Function(k) k.Veld).ThenByDescending(Function(k) k.Aantal).ThenBy(Function(k) k.Waarde).ToList
            End Using
        End Function

    End Class

End Namespace
