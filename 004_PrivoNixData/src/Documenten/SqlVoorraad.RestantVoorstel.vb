' Creates per-location stock rows on demand and fetches a remaining-stock proposal for a stock
' document. The row helper joins the caller's transaction, while the proposal opens its own
' connection.
#Region "Imports"

Imports System.Threading
Imports PrivoNix.Documenten
Imports Dapper
Imports Microsoft.Data.SqlClient

#End Region

Namespace Documenten

    Partial Public Class SqlVoorraad
        Implements IVoorraad

        ''' <summary>
        ''' Inserts a zero min/max row only when the system flag is non-zero and no row exists yet,
        ''' so repeated calls add nothing.
        ''' </summary>
        Friend Shared Async Function ZorgStockLocAsync(conn As SqlConnection, tx As SqlTransaction, artId As Integer, artType As Integer, locatie As Integer) As Task
            Await conn.ExecuteAsync("
IF EXISTS (SELECT 1 FROM TALTENIX.[system] WHERE ISNULL(fl_stock_minmaxperlocation, 0) <> 0)
   AND NOT EXISTS (SELECT 1 FROM TALTENIX.stock_loc WHERE art_id = @artId AND art_type = @artType AND location_id = @locatie)
    INSERT INTO TALTENIX.stock_loc (art_id, art_type, location_id, minimum, maximum, fl_under_minimum_mark, fl_over_maximum_mark)
    VALUES (@artId, @artType, @locatie, 0, 0, 0, 0);", New With {artId, artType, locatie}, tx)
        End Function

        Public Async Function RestantVoorstelAsync(document As VoorraadDocument, nummer As String) As Task(Of List(Of RestantLijn)) Implements IVoorraad.RestantVoorstelAsync
            Using verb = Await _db.OpenAsync(CancellationToken.None)
                ' Only nummer is bound as a parameter, and no matching rows yield an empty list.
                Return (Await verb.QueryAsync(Of RestantLijn)(RestantSql(document, False), New With {.nummer = nummer})).ToList()
            End Using
        End Function

    End Class

End Namespace
