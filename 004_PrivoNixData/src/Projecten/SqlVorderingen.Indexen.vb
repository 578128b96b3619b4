' Loads earlier-state figures for a claim and reads and writes the monthly index values in
' TALTENIX.revision_values. VulVorigeHerzieningAsync works on the caller's open connection and
' transaction. It fills either PkVorig or VorigeFaseA, depending on the formula code, and only
' when the matching optional table exists. The index methods each open their own connection, and
' BewaarIndexenAsync writes every month in one transaction.
Imports System.Threading
Imports PrivoNix.Data.Dapper
Imports PrivoNix.Projecten
Imports Dapper
Imports Microsoft.Data.SqlClient

Namespace Projecten
Partial Public Class SqlVorderingen
    Implements IVorderingen

    ''' <summary>
    ''' Leaves v unchanged when code matches neither formula or the needed table is absent.
    ''' </summary>
    Private Shared Async Function VulVorigeHerzieningAsync(conn As SqlConnection, tx As SqlTransaction, v As Vordering, code As Integer) As Task
        '-- Vorige herziening
        Dim vorig = If(v.Nr = 0, Integer.MaxValue, v.Nr) ' in nulde staat moeten de hoeveelheden van de nulde staat zelf
        If code = Herzieningsformule.Pk Then
            If Await TabelBestaatAsync(conn, tx, "state_Pk") Then
                ' The LEFT JOIN keeps states without a state_Pk row, so their days still count
                ' while their day-weighted s adds 0; the outer ISNULL gives 0 when no earlier
                ' state exists.
                Dim totalen = Await conn.QueryFirstAsync(Of (Double, Double, Integer, Double))("
SELECT ISNULL(SUM(ISNULL(sp.BTotalNowRev, 0)), 0), ISNULL(SUM(ISNULL(sp.MTotalNowRev, 0)), 0), ISNULL(SUM(ISNULL(sp.totaldays, 0)), 0),
       ISNULL(SUM(ISNULL(sp.totaldays, 0) * ISNULL(pk.s, 0)), 0)
FROM TALTENIX.state_project AS sp
LEFT JOIN TALTENIX.state_Pk AS pk ON pk.project_id = sp.project_id AND pk.state_id = sp.state_id
WHERE sp.project_id = @ProjectId AND sp.state_id < @grens", New With {v.ProjectId, .grens = vorig}, tx)

                ' Takes the Mk values of the latest earlier state only; without such a row the
                ' default tuple (0, 0) is used.
                Dim mk = Await conn.QueryFirstOrDefaultAsync(Of (Double, Double))("
SELECT ISNULL(pk.BMk, 0), ISNULL(pk.MMk, 0) FROM TALTENIX.state_Pk AS pk
WHERE pk.project_id = @ProjectId AND pk.state_id = (SELECT MAX(state_id) FROM TALTENIX.state_project WHERE project_id = @ProjectId AND state_id < @grens)",
                    New With {v.ProjectId, .grens = vorig}, tx)

                ' Reductions come from the project-level state row, not from a specific state.
                Dim aftrek = Await conn.QueryFirstOrDefaultAsync(Of (Double, Double))("SELECT ISNULL(b_reduction, 0), ISNULL(m_reduction, 0) FROM TALTENIX.state WHERE project_id = @ProjectId", New With {v.ProjectId}, tx)

                ' Only the revisable amounts pass through Rond; days, Mk and reductions are stored
                ' as read.
                v.PkVorig = New PkVoorgaand() With {
                    .VorigHerzienbaarBasis = Vordering.Rond(totalen.Item1),
                    .VorigHerzienbaarMeerwerk = Vordering.Rond(totalen.Item2),
                    .VorigeDagen = totalen.Item3,
                    .VorigeDagenS = totalen.Item4,
                    .MkVorigBasis = mk.Item1,
                    .MkVorigMeerwerk = mk.Item2,
                    .AftrekBasis = aftrek.Item1,
                    .AftrekMeerwerk = aftrek.Item2
                }
            End If
        End If

        ' Vorige fase.
        If code = Herzieningsformule.AB Then
            If Await TabelBestaatAsync(conn, tx, "state_ab") Then
                ' A NULL flag counts as phase A, and when no earlier row exists the Nothing result
                ' also defaults to True below.
                Dim fasea = Await conn.ExecuteScalarAsync(Of Boolean?)("SELECT TOP (1) CAST(ISNULL(fl_phase_a, 1) AS bit) FROM TALTENIX.state_ab WHERE project_id = @ProjectId AND state_id < @grens ORDER BY state_id DESC", New With {v.ProjectId, .grens = vorig}, tx)
                v.VorigeFaseA = fasea.GetValueOrDefault(True)
            End If
        End If
    End Function

#Region "index"

    Public Async Function IndexAsync(jaar As Integer, maand As Integer) As Task(Of IndexMaand) Implements IVorderingen.IndexAsync
        Using conn = Await _db.OpenAsync(CancellationToken.None)
            ' NULLIF makes a stored 0 read back as no value, and a month without a row yields the
            ' default of IndexMaand.
            Return Await conn.QueryFirstOrDefaultAsync(Of IndexMaand)("
SELECT [Year] AS Jaar, [month] AS Maand, NULLIF(S, 0) AS S, NULLIF(I, 0) AS I, NULLIF(i2021, 0) AS I2021 FROM TALTENIX.revision_values WHERE [Year] = @jaar AND [month] = @maand", New With {jaar, maand})
        End Using
    End Function

    Public Async Function IndexenAsync(vanJaar As Integer, totJaar As Integer) As Task(Of List(Of IndexMaand)) Implements IVorderingen.IndexenAsync
        Using conn = Await _db.OpenAsync(CancellationToken.None)
            ' Both years are inclusive, and the results come back in chronological order.
            Return (Await conn.QueryAsync(Of IndexMaand)("
SELECT [Year] AS Jaar, [month] AS Maand, NULLIF(S, 0) AS S, NULLIF(I, 0) AS I, NULLIF(i2021, 0) AS I2021 FROM TALTENIX.revision_values WHERE [Year] BETWEEN @vanJaar AND @totJaar ORDER BY [Year], [month]", New With {vanJaar, totJaar})).ToList
        End Using
    End Function

    Public Async Function BewaarIndexenAsync(maanden As IEnumerable(Of IndexMaand)) As Task Implements IVorderingen.BewaarIndexenAsync
        ' Given a list, Dapper runs the statement once per element, with Wie stamped on each row.
        Dim rijen = maanden.Select(Function(m) New With {m.Jaar, m.Maand, .S = m.S, .I = m.I, .I2021 = m.I2021, .wie = Wie}).ToList
        ' Empty input returns without opening a connection.
        If rijen.Count = 0 Then
            Exit Function
        End If
        Using conn = Await _db.OpenAsync(CancellationToken.None)
            Using tx = conn.BeginTransaction
                ' Upsert keyed on year and month, and a new row gets identical creation and
                ' modification stamps.
                Await conn.ExecuteAsync("
IF EXISTS (SELECT 1 FROM TALTENIX.revision_values WHERE [Year] = @Jaar AND [month] = @Maand)
    UPDATE TALTENIX.revision_values SET S = @S, I = @I, i2021 = @I2021, ts_modif = GETDATE(), user_modif = @wie WHERE [Year] = @Jaar AND [month] = @Maand
ELSE
    INSERT INTO TALTENIX.revision_values ([Year], [month], S, I, i2021, ts_crea, user_crea, ts_modif, user_modif)
    VALUES (@Jaar, @Maand, @S, @I, @I2021, GETDATE(), @wie, GETDATE(), @wie)", rijen, tx)
                ' If any row fails, the exception skips the commit and disposing the transaction
                ' rolls back all rows.
                tx.Commit
            End Using
        End Using
    End Function

#End Region

End Class
End Namespace
