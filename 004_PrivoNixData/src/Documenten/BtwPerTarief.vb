' Sums the VAT amounts a stored procedure reports per VAT code for one document on a single date.
' Before the call it checks whether that procedure accepts a rounding parameter, and stores the
' answer per server and database in a shared module-level dictionary. It passes the rounding flag
' only when the parameter exists. It then adds up the non-null totVat values of every returned
' row.
Imports PrivoNix.Data.Dashboards
Imports Microsoft.Data.SqlClient
Imports System.Collections.Concurrent
Imports System.Data
Imports Dapper

Namespace Documenten
    Module BtwPerTarief
        ' is `spCollectTotalsPerVatcode` beschikbaar met parameter `@Round2Decimals`?;  ondersteunt dit bedrag met Btw afronding naar 2 decimalen?
        Private ReadOnly MetAfronding As New ConcurrentDictionary(Of String, Boolean)(StringComparer.OrdinalIgnoreCase)

        Friend Async Function BtwAsync(conn As SqlConnection, tx As SqlTransaction, document As String, documentType As Integer, datum As Date, land As Integer, soort As Integer, rond As Boolean) As Task(Of Double)
            ' The key combines server and database, so each database gets its own parameter check.
            Dim cacheKey = conn.DataSource & "|" & conn.Database
            Dim hasAfronding As Boolean

            ' Concurrent first calls may each query the catalog, but they store the same answer.
            If Not MetAfronding.TryGetValue(cacheKey, hasAfronding) Then _
                hasAfronding = Await conn.ExecuteScalarAsync(Of Integer)(
                    "SELECT COUNT(*) FROM sys.parameters WHERE object_id = OBJECT_ID('TALTENIX.spCollectTotalsPerVatcode') AND name = '@Round2Decimals'", transaction:=tx) > 0 : MetAfronding(cacheKey) = hasAfronding


            ' DateFrom and DateTo both receive datum, so the range covers one day.
            Dim p As New DynamicParameters(New With {
            .DocumentID = document,
            .DocumentType = documentType,
            .DateFrom = datum,
            .DateTo = datum,
            .Country = land,
            .[Type] = soort
            })

            If hasAfronding Then p.Add("Round2Decimals", rond)

            Dim totaal As Double = 0
            Using rdr = Await conn.ExecuteReaderAsync("TALTENIX.spCollectTotalsPerVatcode", p, transaction:=tx, commandType:=CommandType.StoredProcedure)
                ' With no column named totVat, FirstOrDefault yields 0, so the first column is
                ' read.
                Dim ix = Enumerable.Range(0, rdr.FieldCount).FirstOrDefault(Function(i) String.Equals(rdr.GetName(i), "totVat", StringComparison.OrdinalIgnoreCase))
                While Await rdr.ReadAsync
                    If Not rdr.IsDBNull(ix) Then totaal += Convert.ToDouble(rdr.GetValue(ix))
                End While
            End Using

            ' A result set with no rows gives 0.
            Return totaal

        End Function

    End Module
End Namespace
