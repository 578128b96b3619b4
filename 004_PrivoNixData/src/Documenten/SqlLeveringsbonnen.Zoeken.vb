' Searches delivery notes and counts filter choices with Dapper against the delivery table,
' joining status descriptions from the code table under code 55. Both methods start from the same
' Parameters(tekst, filter) set, append list-filter conditions from LijstfilterSql.Waar, then open
' a connection through _db and map rows by column alias.
Imports System.Runtime.CompilerServices
Imports System.Threading
Imports Dapper
Imports PrivoNix.Documenten
Imports PrivoNix.Lijsten
Imports PrivoNix.Data.Lijsten
Namespace Documenten
Partial Public Class SqlLeveringsbonnen : Implements ILeveringsbonnen, IWeergavebron
    Public Async Function ZoekAsync(tekst As String, filter As BonFilter, maximum As Integer, Optional annuleer As CancellationToken = Nothing, Optional extra As Lijstfilter = Nothing) As Task(Of List(Of LeveringsbonKort)) Implements ILeveringsbonnen.ZoekAsync
        Dim p = Parameters(tekst, filter)
        ' maximum feeds TOP (@maximum), and with ORDER BY d.id DESC the rows kept are those with
        ' the highest ids.
        p.Add("maximum", maximum)
        ' Referentie takes the first non-empty value of customer reference, project name and
        ' project id, so an empty ref_cust with project_name 'Hal 2' gives 'Hal 2'; NULL flags
        ' come back as false bits.
        Dim sql = $"
SELECT TOP (@maximum)
    d.id AS Nummer, CAST(d.[date] AS date) AS Datum, ISNULL(d.name, N'') AS Klant,
    COALESCE(NULLIF(d.ref_cust, N''), NULLIF(d.project_name, N''), NULLIF(d.project_id, N''), N'') AS Referentie,
    ISNULL(s.descr_l1, N'') AS Status, ISNULL(d.total_price_vat_excl, 0) AS Totaal,
    CAST(ISNULL(d.fl_finished, 0) AS bit) AS IsAfgewerkt, CAST(ISNULL(d.fl_transfered, 0) AS bit) AS IsDoorgeboekt,
    CAST(ISNULL(d.fl_cancelled, 0) AS bit) AS IsGeannuleerd
FROM TALTENIX.delivery AS d
LEFT JOIN {_db.Sys}code AS s ON s.code = 55 AND s.value = d.status{WaarSql}{LijstfilterSql.Waar(extra, FilterVelden, "d.[date]", p, "f", "", "ISNULL(d.total_price_vat_excl, 0)", "d.fl_active", "d.id", "tekst")}
ORDER BY d.id DESC"
        Using cnn = Await _db.OpenAsync(annuleer)
            Dim q As New CommandDefinition(sql, p, cancellationToken:=annuleer)
            Return (Await cnn.QueryAsync(Of LeveringsbonKort)(q)).ToList
        End Using
    End Function
    Public Async Function FilterKeuzesAsync(tekst As String, filter As BonFilter, extra As Lijstfilter, Optional annuleer As CancellationToken = Nothing) As Task(Of List(Of FilterKeuze)) Implements ILeveringsbonnen.FilterKeuzesAsync
        ' The Toestand and Status branches share one FROM clause and one parameter set p, and w
        ' builds each branch's condition with its own prefix, ft or fs.
        Dim p = Parameters(tekst, filter),
            van = $"
FROM TALTENIX.delivery AS d
LEFT JOIN {_db.Sys}code AS s ON s.code = 55 AND s.value = d.status",
            w = Function(veld As String, prf As String) LijstfilterSql.Waar(extra, FilterVelden, "d.[date]", p, prf, DirectCast(Nothing, String), veld, "d.fl_active", "d.id"),
            sql = $"
SELECT N'Toestand' AS Veld, {ToestandSql} AS Waarde, COUNT(*) AS Aantal {van}{w("Toestand", "ft")}
GROUP BY {ToestandSql}
UNION ALL
SELECT N'Status', ISNULL(s.descr_l1, N''), COUNT(*) {van}{w("Status", "fs")}
GROUP BY ISNULL(s.descr_l1, N'')"
        Using cnn = Await _db.OpenAsync(annuleer)
            Dim q As New CommandDefinition(sql, p, cancellationToken:=annuleer)
            ' Sorting happens in memory: rows are grouped by field name, the most frequent value
            ' comes first, and ties are ordered by value.
            Return (Await cnn.QueryAsync(Of FilterKeuze)(q)).OrderBy(Function(k) k.Veld).ThenByDescending(Function(k) k.Aantal).ThenBy(Function(k) k.Waarde).ToList
        End Using
    End Function
End Class
End Namespace
