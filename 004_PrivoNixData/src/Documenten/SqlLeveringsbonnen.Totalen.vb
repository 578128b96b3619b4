' Recomputes a delivery note's stored totals, serves a paged display listing of delivery notes,
' and builds a preview for turning a note into a project. TotalenAsync reads the note's header and
' summed line amounts and writes both totals back, all on the caller's connection and transaction
' so it sees that transaction's uncommitted line changes. The other two methods open their own
' connection.
Imports System.Threading
Imports PrivoNix.Data.Lijsten
Imports PrivoNix.Documenten
Imports PrivoNix.Lijsten
Imports Dapper
Imports Microsoft.Data.SqlClient

Namespace Documenten
    Partial Public Class SqlLeveringsbonnen
        Implements ILeveringsbonnen, IWeergavebron

        Friend Shared Async Function TotalenAsync(conn As SqlConnection,
                                                  tx As SqlTransaction,
                                                  nummer As String,
                                                  rond As Boolean) As Task

            ' A missing or zero country falls back to 1, and missing discount or return-cost
            ' percentages count as 0.
            Dim gegevens = Await conn.QuerySingleAsync(Of (Datum As Date, Land As Integer, Korting As Double, Retourkosten As Double))(
                "SELECT CAST([date] AS date), ISNULL(NULLIF(country, 0), 1), ISNULL(customer_discount, 0), ISNULL(returning_costs, 0)
                 FROM TALTENIX.delivery WHERE id = @nummer", New With {.nummer = nummer}, transaction:=tx)

            ' An empty note yields zero sums rather than NULL, so the update below still runs.
            Dim artikelen = Await conn.QuerySingleAsync(Of (Excl As Double, Kostenposten As Double))(
                "SELECT ISNULL(SUM(quantity * unit_price), 0), ISNULL(SUM(quantity * (ISNULL(auvibel, 0) + ISNULL(recupel_excl, 0) + ISNULL(bebat, 0))), 0)
                 FROM TALTENIX.delivery_line WHERE invoice_id = @nummer", New With {.nummer = nummer}, transaction:=tx)

            ' Both percentages compound: 200 excl with 10% discount and 5% return costs gives 200
            ' × 0.9 × 0.95 = 171.00.
            Dim som = Math.Round(artikelen.Excl * (1.0 - gegevens.Korting / 100.0) * (1.0 - gegevens.Retourkosten / 100.0), 2, MidpointRounding.AwayFromZero)
            ' The per-line fees are summed separately and are left out of the percentage
            ' reductions.
            Dim kostenposten = Math.Round(artikelen.Kostenposten, 2, MidpointRounding.AwayFromZero)
            Dim btw = Await BtwPerTarief.BtwAsync(conn, tx, nummer, 1, gegevens.Datum, gegevens.Land, 1, rond)

            ' The exclusive total includes the fees, and the inclusive total adds the VAT amount
            ' on top.
            Await conn.ExecuteAsync(
                "UPDATE TALTENIX.delivery SET total_price_vat_excl = @excl, total_price = @incl WHERE id = @nummer",
                New With {.nummer = nummer, .excl = som + kostenposten, .incl = som + kostenposten + btw}, transaction:=tx)

        End Function

        Public Async Function WeergaveAsync(kolommen As IList(Of String), vanaf As Date?, maximum As Integer, Optional annuleer As CancellationToken = Nothing) As Task(Of WeergaveData) Implements IWeergavebron.WeergaveAsync

            Using conn = Await _db.OpenAsync(annuleer)
                ' The status is resolved through code group 55, and rows come newest first with id
                ' breaking ties on the same date.
                Return Await SqlWeergave.LaadAsync(conn, WeergaveCatalogus(), kolommen, "d.id",
                                             $"FROM TALTENIX.delivery AS d LEFT JOIN {_db.Sys}code AS s ON s.code = 55 AND s.value = d.status",
                                             "",
                                             "d.[date]", "d.[date] DESC, d.id DESC", vanaf, maximum, annuleer)
            End Using

        End Function

        Public Async Function NaarProjectVoorbeeldAsync(nummer As String) As Task(Of WerkbonNaarProject) Implements ILeveringsbonnen.NaarProjectVoorbeeldAsync

            Using conn = Await _db.OpenAsync()
                ' No transaction is passed, so the preview reads only committed data.
                Dim voorbeeld = Await BonNaarProjectKopAsync(conn, Nothing, nummer)
                ' Counts only the lines matching the BonNaarProject filter, which binds @nummer.
                voorbeeld.Materiaal = Await conn.ExecuteScalarAsync(Of Integer)(
                    $"SELECT COUNT(*) FROM TALTENIX.delivery_line AS l WHERE {BonNaarProject}",
                    New With {.nummer = nummer})
                Return voorbeeld
            End Using

        End Function

    End Class

End Namespace
