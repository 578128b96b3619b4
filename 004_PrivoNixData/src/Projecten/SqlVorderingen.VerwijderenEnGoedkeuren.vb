' Deletes the most recent claim (state) of a project and sets a claim's approval flag. The delete
' runs as one transaction: it reads the highest state_id, refuses when there is none or it is
' invoiced, then removes that state's rows from the per-state tables and reopens the previous
' state. Its state_item handling depends on whether it is the first claim. Two shared helpers run
' a query on a caller's connection and open transaction: one checks whether a TALTENIX table
' exists, the other returns one row as a dictionary.
Imports Taltenix.Base
Imports PrivoNix.Data.Utils
Imports PrivoNix.Projecten
Imports Dapper
Imports Microsoft.Data.SqlClient

Namespace Projecten
    Partial Public Class SqlVorderingen
        Implements IVorderingen

        ''' <summary>
        ''' Returns an empty string on success or a Dutch message explaining why nothing was
        ''' deleted; callers tell the two apart by checking whether the string is empty.
        ''' </summary>
        Public Async Function VerwijderLaatsteAsync(projectId As String) As Task(Of String) Implements IVorderingen.VerwijderLaatsteAsync
            ' Verifieer dat de laatste vordering niet gefactureerd is,
            ' en verwijder alle data van de laatste vordering.
            Using conn = Await _db.OpenAsync(), tx = conn.BeginTransaction()
                ' Dapper maps the two unnamed columns to the tuple by position. With no rows the
                ' result is the default tuple (0, False), which the next check catches. A NULL
                ' fl_invoiced counts as not invoiced.
                Dim last = Await conn.QueryFirstOrDefaultAsync(Of (Nr As Integer, IsGefactureerd As Boolean)) _
        ("SELECT TOP 1 state_id, CAST(ISNULL(fl_invoiced, 0) AS bit) FROM TALTENIX.state_project WHERE project_id = @projectId ORDER BY state_id DESC",
        New With {.projectId = projectId}, tx)

                ' Returning inside the Using disposes the uncommitted transaction, so nothing has
                ' been changed at this point.
                If last.Nr = 0 Then Return "Er is geen vordering om te verwijderen."
                If last.IsGefactureerd Then Return $"Vordering {last.Nr} is al gefactureerd en kan niet verwijderd worden."
                Dim nr As Integer = last.Nr

                ' Delete data for last vordering and reopen the previous one
                Await conn.ExecuteAsync(
                    "DELETE FROM TALTENIX.state_project WHERE project_id = @pid AND state_id = @nr;" & vbLf &
                    "DELETE FROM TALTENIX.state_p WHERE project_id = @pid AND state_id = @nr;" & vbLf &
                    "IF OBJECT_ID(N'TALTENIX.state_Pk', N'U') IS NOT NULL DELETE FROM TALTENIX.state_Pk WHERE project_id = @pid AND state_id = @nr;" & vbLf &
                    "IF OBJECT_ID(N'TALTENIX.state_240', N'U') IS NOT NULL DELETE FROM TALTENIX.state_240 WHERE project_id = @pid AND state_id = @nr;" & vbLf &
                    "IF OBJECT_ID(N'TALTENIX.state_240isti', N'U') IS NOT NULL DELETE FROM TALTENIX.state_240isti WHERE project_id = @pid AND state_id = @nr;" & vbLf &
                    "IF OBJECT_ID(N'TALTENIX.state_ab', N'U') IS NOT NULL DELETE FROM TALTENIX.state_ab WHERE project_id = @pid AND state_id = @nr;" & vbLf &
                    "IF OBJECT_ID(N'TALTENIX.state_250', N'U') IS NOT NULL DELETE FROM TALTENIX.state_250 WHERE project_id = @pid AND state_id = @nr;" & vbLf &
                    "IF OBJECT_ID(N'TALTENIX.state_250_bx', N'U') IS NOT NULL DELETE FROM TALTENIX.state_250_bx WHERE project_id = @pid AND state_id = @nr;" & vbLf &
                    "UPDATE TALTENIX.state_project SET closed = 0, ts_modif = GETDATE(), user_modif = @wie WHERE project_id = @pid AND state_id = @nr - 1;",
                    New With {.pid = projectId, .nr = nr, .wie = Me.Wie}, transaction:=tx)

                ' The first claim keeps its state_item lines but zeroes their quantities and
                ' totals. A later claim, for example nr = 3, loses only the lines stored under
                ' state_id 3. Claim 2 was already reopened by the update above. For nr = 1 that
                ' reopen update targets state_id 0.
                If nr = 1 Then
                    ' Reset quantities in state_item
                    Await conn.ExecuteAsync(
                        "
UPDATE TALTENIX.state_item SET quantity_executed = 0, quantity_previous = 0, quantity_now = 0, perc_del_now = 0, perc_del_previous = 0, fl_delivery = 0,
    total_line = 0, ts_modif = GETDATE(), user_modif = @wie
WHERE project_id = @projectId AND state_id = 1",
        New With {.projectId = projectId, .wie = Me.Wie}, transaction:=tx
    )
                Else
                    ' Delete lines that have been added in de latest document
                    Await conn.ExecuteAsync(
                        "DELETE FROM TALTENIX.state_item WHERE project_id = @projectId AND state_id = @nr",
                        New With {.projectId = projectId, .nr = nr}, transaction:=tx
                    )
                End If

                ' Commit happens only after every statement succeeds. An exception before this
                ' point leaves the transaction uncommitted when it is disposed, so it is rolled
                ' back.
                tx.Commit()
            End Using

            Return "" ' Geen fout
        End Function

        ''' <summary>
        ''' Runs a single update without a transaction. If no row matches the project and nr,
        ''' nothing changes and no error is raised.
        ''' </summary>
        Public Async Function ZetGoedgekeurdAsync(projectId As String, nr As Integer, goed As Boolean) As Task Implements IVorderingen.ZetGoedgekeurdAsync
            Using conn = Await _db.OpenAsync()
                Await conn.ExecuteAsync(
                    "UPDATE TALTENIX.state_project SET ok = @goed, ts_modif = GETDATE(), user_modif = @wie WHERE project_id = @projectId AND state_id = @nr",
                    New With {.projectId = projectId, .nr = nr, .goed = goed, .wie = Me.Wie}
                )
            End Using
        End Function

        ''' <summary>
        ''' Controleer of een tabel bestaat in TALTENIX-schema.
        ''' Moet binnen een lopende transactie worden gebruikt.
        ''' </summary>
        Private Shared Async Function TabelBestaatAsync(conn As SqlConnection, tx As SqlTransaction, tabel As String) As Task(Of Boolean)
            ' Type 'U' limits the match to user tables in the TALTENIX schema.
            Dim count = Await conn.ExecuteScalarAsync(Of Integer) _
                ("SELECT CASE WHEN OBJECT_ID(N'TALTENIX.' + @tabel, N'U') IS NULL THEN 0 ELSE 1 END",
                 New With {.tabel = tabel}, transaction:=tx)
            ' The query returns 1 only when OBJECT_ID finds a user table with that name.
            Return count = 1
        End Function

        ''' <summary>
        ''' Lees een rij uit een tabel als Dictionary.
        ''' Moet binnen een lopende transactie worden gebruikt.
        ''' </summary>
        Private Shared Async Function LeesRijAsync(conn As SqlConnection, tx As SqlTransaction, sql As String, param As Object) As Task(Of Dictionary(Of String, Object))
            ' The untyped QueryFirstOrDefaultAsync returns a dynamic row object, or Nothing when
            ' the query yields no rows.
            Dim result = Await conn.QueryFirstOrDefaultAsync(sql, param, transaction:=tx)
            ' Dapper's dynamic rows implement IDictionary(Of String, Object). A Nothing result
            ' also makes this cast Nothing.
            Dim dict As IDictionary(Of String, Object) = TryCast(result, IDictionary(Of String, Object))
            If dict Is Nothing Then Return Nothing
            ' The row is copied into a dictionary with case-insensitive keys, so callers can look
            ' up columns regardless of how the SQL cased the column names.
            Dim converteerd As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
            For Each kvp In dict
                converteerd(kvp.Key) = kvp.Value
            Next
            Return converteerd
        End Function

    End Class
End Namespace
