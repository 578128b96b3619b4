' Reads index series values by year and month from one of two sources. A series that TaltenixKolom
' maps to a column is read from that column of TALTENIX.revision_values. Any other series is read
' from rows of TALTENIX.erp_indexwaarde, but only after checking that this table exists, so a
' missing table gives an empty result instead of a failing query. The online lookup collects the
' current indexes and the electricians series, hands both to IndexBronnen, then passes only the
' ELEK_149 results to VulHuidigAsync.
Imports PrivoNix.Projecten
Imports Dapper
Imports Microsoft.Data.SqlClient
Imports System.Data

Namespace Projecten

    Partial Public Class SqlVorderingen
        Implements IVorderingen

        Public Async Function ZoekIndexenOpInternetAsync(vanaf As Date, loon As Loonreeks) As Task(Of IndexOphaling) Implements IVorderingen.ZoekIndexenOpInternetAsync
            Dim huidig = Await IndexenAsync(vanaf.Year, Date.Today.Year)

            Dim elektriciens = Await ElektriciensreeksAsync()

            Dim ophaling = Await IndexBronnen.ZoekAsync(vanaf, loon, huidig, elektriciens)

            ' Only the ELEK_149 results go to VulHuidigAsync, while the returned ophaling still
            ' holds every found index.
            Await VulHuidigAsync(ophaling.Gevonden.Where(Function(g) g.Reeks = "ELEK_149"))

            Return ophaling
        End Function

        Private Shared Async Function IndexTabelBestaatAsync(conn As SqlConnection) As Task(Of Boolean)
            ' OBJECT_ID with type N'U' is NULL unless a user table of that name exists, so the
            ' scalar is 1 only when the table is present.
            Dim aantal = Await conn.ExecuteScalarAsync(Of Integer)("SELECT CASE WHEN OBJECT_ID(N'TALTENIX.erp_indexwaarde', N'U') IS NULL THEN 0 ELSE 1 END")
            Return aantal = 1
        End Function

        Public Async Function ReeksWaardeAsync(reeks As String, jaar As Integer, maand As Integer) As Task(Of Double?) Implements IVorderingen.ReeksWaardeAsync
            Using conn As SqlConnection = Await _db.OpenAsync()
                Dim kolom As String = TaltenixKolom(reeks)
                If kolom IsNot Nothing Then
                    ' NULLIF turns a stored 0 into NULL, so a zero is reported as no value, just
                    ' like a year and month with no row.
                    Return Await conn.ExecuteScalarAsync(Of Double?)($"SELECT NULLIF({kolom}, 0) FROM TALTENIX.revision_values WHERE [Year] = @jaar AND [month] = @maand",
                                                                     New With {.jaar = jaar, .maand = maand})
                End If

                ' Without the table there is nothing to read, so Nothing is returned before any
                ' query on it.
                If Not Await IndexTabelBestaatAsync(conn) Then Return Nothing

                Return Await conn.ExecuteScalarAsync(Of Double?)("SELECT waarde FROM TALTENIX.erp_indexwaarde WHERE reeks = @reeks AND jaar = @jaar AND maand = @maand",
                                                                         New With {.reeks = reeks, .jaar = jaar, .maand = maand})
            End Using
        End Function

        Public Async Function ReeksWaardenAsync(reeks As String, vanJaar As Integer, totJaar As Integer) As Task(Of List(Of GevondenIndex)) Implements IVorderingen.ReeksWaardenAsync
            Using conn As SqlConnection = Await _db.OpenAsync()
                Dim kolom As String = TaltenixKolom(reeks)
                If kolom IsNot Nothing Then
                    ' Rows whose column is NULL or 0 are skipped. The same column value fills both
                    ' Waarde and Huidig, Bron is empty, and BETWEEN includes both vanJaar and
                    ' totJaar.
                    Dim revisiewaarden = Await conn.QueryAsync(Of GevondenIndex)($"
SELECT [Year] AS Jaar, [month] AS Maand, @reeks AS Reeks, {kolom} AS Waarde, {kolom} AS Huidig, N'' AS Bron FROM TALTENIX.revision_values
WHERE [Year] BETWEEN @vanJaar AND @totJaar AND ISNULL({kolom}, 0) <> 0 ORDER BY [Year], [month]", New With {.reeks = reeks, .vanJaar = vanJaar, .totJaar = totJaar})
                    Return revisiewaarden.ToList()
                End If

                If Not Await IndexTabelBestaatAsync(conn) Then Return New List(Of GevondenIndex)

                ' Unlike the column route, zero values are kept here, and a NULL bron becomes an
                ' empty string.
                Dim indexwaarden = Await conn.QueryAsync(Of GevondenIndex)("
SELECT jaar AS Jaar, maand AS Maand, reeks AS Reeks, waarde AS Waarde, waarde AS Huidig, ISNULL(bron, N'') AS Bron FROM TALTENIX.erp_indexwaarde
WHERE reeks = @reeks AND jaar BETWEEN @vanJaar AND @totJaar ORDER BY jaar, maand", New With {.reeks = reeks, .vanJaar = vanJaar, .totJaar = totJaar})
                Return indexwaarden.ToList()
            End Using
        End Function

    End Class

End Namespace
