' Reads and stores per-user data through the shared `_db` connection factory: a count of prospects
' due for follow-up, and named lists of codes a user can save and reload. Each public method opens
' its own connection and first checks that the table it needs exists. It returns an empty result
' when that check fails. Saved lists are keyed by `Bedrijf`, `Wie` and the list name, and are
' stored as one comma-joined string.
Imports System.Collections.Concurrent
Imports PrivoNix.Contract
Imports PrivoNix.Kbo
Imports PrivoNix.Shared
Imports Dapper
Imports Microsoft.Data.SqlClient

Namespace Kbo

    Partial Public Class SqlKbo
        Implements IKbo

        Public Async Function TeBellenAsync() As Task(Of (aantal As Integer, naam As String)) Implements IKbo.TeBellenAsync
            Using conn = Await Me._db.OpenAsync()
                ' When the follow-up check reports false, callers get zero and an empty name
                ' instead of a query error.
                If Not Await OpvolgingBestaatAsync(conn) Then
                    Return (0, "")
                End If

                ' Rows with an empty or null `wie` count for every user. The subquery picks the
                ' earliest due prospect, ties broken by name, and adds the municipality in
                ' parentheses only when it is non-empty, e.g. "Peeters (Gent)".
                Dim r = Await conn.QuerySingleAsync(Of (Integer, String))("
SELECT COUNT(*),
       (SELECT TOP (1) x.naam + ISNULL(N' (' + NULLIF(x.gemeente, N'') + N')', N'') FROM TALTENIX.erp_prospect AS x
        WHERE x.opvolgen_op <= CAST(GETDATE() AS date) AND (x.wie = @ik OR ISNULL(x.wie, N'') = N'') AND x.status NOT IN (N'Klant geworden', N'Geen interesse')
        ORDER BY x.opvolgen_op, x.naam)
FROM TALTENIX.erp_prospect AS ep
WHERE ep.opvolgen_op <= CAST(GETDATE() AS date) AND (ep.wie = @ik OR ISNULL(ep.wie, N'') = N'') AND ep.status NOT IN (N'Klant geworden', N'Geen interesse')",
New With {.ik = Wie})

                ' The subquery yields NULL when nothing is due, so the name falls back to "".
                Return (r.Item1, If(r.Item2, ""))

            End Using
        End Function

        Private Async Function KeuzeTabelAsync(conn As SqlConnection, naam As String) As Task(Of Boolean)
            ' `OBJECT_ID` is NULL for a missing table, so this is true only when the table exists.
            Return Await conn.ExecuteScalarAsync(Of Integer)($"SELECT CASE WHEN OBJECT_ID(N'{DatabasePrefix(naam)}kbo_keuze') IS NULL THEN 0 ELSE 1 END") = 1
        End Function

        ''' <summary>
        ''' De gebruiker kan een aantal codes opslaan (bv. De nummers van mensen in Assebroek).
        ''' </summary>
        Public Async Function KeuzeAsync(keuze As String) As Task(Of List(Of String)) Implements IKbo.KeuzeAsync
            Dim naam = Await DatabaseNaamAsync()
            If naam = "" Then Return New List(Of String)

            Using conn = Await Me._db.OpenAsync
                If Not Await KeuzeTabelAsync(conn, naam) Then Return New List(Of String)
                Dim codes = Await conn.ExecuteScalarAsync(Of String)($"SELECT codes FROM {DatabasePrefix(naam)}kbo_keuze WHERE bedrijf = @b AND gebruiker = @g AND naam = @n", New With {.b = Bedrijf, .g = Wie, .n = If(keuze, "")})
                ' The codes column is split back on commas, dropping blanks, so " a, ,b" yields
                ' ["a", "b"].
                Return (If(codes, "")).Split(","c, StringSplitOptions.RemoveEmptyEntries Or StringSplitOptions.TrimEntries).ToList()
            End Using
        End Function

        ''' <summary>
        ''' De gebruiker kan een aantal codes opslaan (bv. De nummers van mensen in Assebroek).
        ''' </summary>
        Public Async Function BewaarKeuzeAsync(keuze As String, codes As IEnumerable(Of String)) As Task Implements IKbo.BewaarKeuzeAsync
            Dim naam = Await DatabaseNaamAsync()
            If naam = "" Then Return

            Using conn = Await Me._db.OpenAsync
                If Not Await KeuzeTabelAsync(conn, naam) Then Return
                ' Upserts one row per company, user and name. The name is cut to 100 characters,
                ' and the codes are de-duplicated before joining.
                Await conn.ExecuteAsync($"
MERGE {DatabasePrefix(naam)}kbo_keuze AS k USING (VALUES (@b, @g, @n)) AS v (b, g, n) ON k.bedrijf = v.b AND k.gebruiker = v.g AND k.naam = v.n
WHEN MATCHED THEN UPDATE SET codes = @c, gewijzigd = GETDATE()
WHEN NOT MATCHED THEN INSERT (bedrijf, gebruiker, naam, codes, gewijzigd) VALUES (v.b, v.g, v.n, @c, GETDATE());",
New With {.b = Bedrijf, .g = Wie, .n = Left(If(keuze, ""), 100), .c = String.Join(",", codes.Distinct)})
            End Using
        End Function

    End Class

End Namespace
