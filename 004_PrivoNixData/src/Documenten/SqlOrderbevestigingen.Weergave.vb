' Supplies display data for order confirmations by opening a database connection and passing a
' fixed query shape to the shared view loader, which returns the requested columns: the order id
' as key, the order table joined to a code lookup, a flag filter, the date column for paging and
' newest-first ordering.
Imports System.Data.Common
Imports PrivoNix.Data.Lijsten
Imports Dapper
Imports Microsoft.Data.SqlClient

Imports PrivoNix
Imports PrivoNix.Documenten.Catalogus
Imports PrivoNix.Lijsten

Imports PrivoNix.Documenten

Namespace Documenten
    Partial Public Class SqlOrderbevestigingen
        Implements Erp.Documenten.IOrderbevestigingen, IWeergavebron

        ''' <summary>
        '''     Haalt een resultaat op uit de database
        ''' </summary>
        Public Async Function WeergaveAsync(kolommen As IList(Of String), vanaf As DateTime?, maximum As Integer, Optional annuleer As Threading.CancellationToken = Nothing) As Task(Of WeergaveData) _
            Implements IWeergavebron.WeergaveAsync

            ' The connection is disposed only when the Using block ends, after the awaited load
            ' has completed.
            Using db = Await _db.OpenAsync(annuleer)
                ' The LEFT JOIN keeps orders that have no matching code row. Rows whose flag
                ' column is NULL are treated as 0 and excluded. Orders with the same date are
                ' ordered by descending id, so their order stays stable.
                Return Await Lijsten.SqlWeergave.LaadAsync(
                    db,
                    WeergaveCatalogus(),
                    kolommen,
                    "o.id",
                    $"FROM TALTENIX.order_customer AS o LEFT JOIN {_db.Sys}code AS c ON c.code = 51 AND c.value = o.state",
                    $"ISNULL(o.{Vlag}, 0) <> 0",
                    "o.[date]",
                    "o.[date] DESC, o.id DESC",
                    vanaf, maximum,
                    annuleer)
            End Using
        End Function
    End Class
End Namespace
