' Manages a user's dashboard boards: deleting a board, following or unfollowing a shared one, and
' saving the display order of the user's boards. Owned boards keep their position in erp_dash_bord
' and followed boards keep it in erp_dash_volg. Both share one volgorde scale in steps of 10.
' Every method opens a connection through OpenAsync and returns without doing anything when
' _bestaat is False.
Imports System.Data.Common
Imports PrivoNix.Contract
Imports PrivoNix.Dashboards
Imports Dapper

Namespace Dashboards

    Partial Public Class SqlDashboards
        Implements IDashboards

        Public Async Function VerwijderBordAsync(ByVal bordId As Integer, ByVal gebruikerId As Integer, ByVal isBeheerder As Boolean) As Task Implements IDashboards.VerwijderBordAsync
            Using connection = Await OpenAsync(False)
                If Not _bestaat Then Return
                Dim eigenaarId As Integer? = Await connection.ExecuteScalarAsync(Of Integer?)("SELECT eigenaar_id FROM TALTENIX.erp_dash_bord WHERE id = @bordId", New With {.bordId = bordId})
                ' Returns silently when no board row matches, so deleting an unknown id is a
                ' no-op.
                If eigenaarId Is Nothing Then Return
                ' Only the owner or an admin may delete.
                If eigenaarId.Value <> gebruikerId AndAlso Not isBeheerder Then Throw New InvalidOperationException("Je kan enkel je eigen borden verwijderen.")
                Using transaction = connection.BeginTransaction
                    ' Removes tiles and follow rows before the board row, so none is left
                    ' referring to a deleted board. The single transaction means no partial delete
                    ' is committed.
                    Await connection.ExecuteAsync("DELETE FROM TALTENIX.erp_dash_tegel WHERE bord_id = @bordId; DELETE FROM TALTENIX.erp_dash_volg WHERE bord_id = @bordId; DELETE FROM TALTENIX.erp_dash_bord WHERE id = @bordId", New With {.bordId = bordId}, transaction)
                    transaction.Commit()
                End Using
            End Using
        End Function

        Public Async Function VolgAsync(ByVal bordId As Integer, ByVal gebruikerId As Integer, ByVal volgen As Boolean) As Task Implements IDashboards.VolgAsync
            Using connection = Await OpenAsync(volgen)
                If Not _bestaat Then Return
                If Not volgen Then
                    Await connection.ExecuteAsync("DELETE FROM TALTENIX.erp_dash_volg WHERE gebruiker_id = @gebruikerId AND bord_id = @bordId", New With {.gebruikerId = gebruikerId, .bordId = bordId})
                Else
                    ' A count of 0 means the board is missing or is neither shared nor standard.
                    Dim isGedeeld As Integer = Await connection.ExecuteScalarAsync(Of Integer)("SELECT COUNT(*) FROM TALTENIX.erp_dash_bord WHERE id = @bordId AND (gedeeld = 1 OR standaard = 1)", New With {.bordId = bordId})
                    If isGedeeld = 0 Then Throw New InvalidOperationException("Dit bord is niet (meer) gedeeld.")
                    ' Skips the insert if the user already follows the board, so repeated calls
                    ' add no duplicates. The new follow goes last, at 10 above the user's highest
                    ' owned or followed position. For example, positions 10 and 20 give 30, and no
                    ' boards gives 10.
                    Await connection.ExecuteAsync(vbLf & "IF NOT EXISTS (SELECT 1 FROM TALTENIX.erp_dash_volg WHERE gebruiker_id = @gebruikerId AND bord_id = @bordId)" & vbLf &
                                                  "INSERT INTO TALTENIX.erp_dash_volg (gebruiker_id, bord_id, volgorde)" & vbLf &
                                                  "SELECT @gebruikerId, @bordId, ISNULL(MAX(v), 0) + 10 FROM (SELECT volgorde AS v FROM TALTENIX.erp_dash_bord WHERE eigenaar_id = @gebruikerId" & vbLf &
                                                  "                                                          UNION ALL SELECT volgorde FROM TALTENIX.erp_dash_volg WHERE gebruiker_id = @gebruikerId) AS x", New With {.gebruikerId = gebruikerId, .bordId = bordId})
                End If
            End Using
        End Function

        Public Async Function VolgordeAsync(ByVal gebruikerId As Integer, ByVal bordIds As IList(Of Integer)) As Task Implements IDashboards.VolgordeAsync
            Using connection = Await OpenAsync(False)
                If Not _bestaat Then Return
                Using transaction = connection.BeginTransaction
                    For v = 0 To bordIds.Count - 1
                        ' A list index is stored as (index + 1) * 10. For example, [7, 3] gives
                        ' board 7 position 10 and board 3 position 20.
                        Dim parameters = New With {.id = bordIds(v), .g = gebruikerId, .v = (v + 1) * 10}
                        ' Both updates run because an id may be an owned or a followed board. The
                        ' user filters turn ids that aren't the user's into no-ops.
                        Await connection.ExecuteAsync("UPDATE TALTENIX.erp_dash_bord SET volgorde = @v WHERE id = @id AND eigenaar_id = @g", parameters, transaction)
                        Await connection.ExecuteAsync("UPDATE TALTENIX.erp_dash_volg SET volgorde = @v WHERE bord_id = @id AND gebruiker_id = @g", parameters, transaction)
                    Next
                    ' All positions are committed together.
                    transaction.Commit()
                End Using
            End Using
        End Function

    End Class

End Namespace
