' Loads data for the offer list display: counts of offers per Uitkomst and per Status value for
' the filter panel, and the list of formulas. Both count queries run over Basis() and share one
' parameter set that FilterKeuzeSql also receives.
Imports System.Threading
Imports PrivoNix.Lijsten
Imports PrivoNix.Offertes
Imports Dapper

Namespace Offertes
Partial Public Class SqlOffertes
    Implements IWeergavebron


    ' FilterKeuzesAsync geeft de filterkeuzes met hun aantallen terug.
    Public Async Function FilterKeuzesAsync(zoek As String, filter As OffertesFilter, extra As Lijstfilter, Optional annuleer As CancellationToken = Nothing) As Task(Of List(Of FilterKeuze)) Implements IOffertes.FilterKeuzesAsync
        ' A null search becomes an empty string, so the like pattern becomes "%%".
        Dim zoekterm As String = If(zoek, "").Trim()
        Dim param As New DynamicParameters(New With {
            .zoek = zoekterm,
            .[like] = "%" & zoekterm & "%"
            })

        ' Each subquery passes its own field name and alias, while both calls share param.
        Dim filterWaar = Function(veld As String, tabelAlias As String) FilterKeuzeSql(filter, extra, param, veld, tabelAlias)

        Dim sql = $"
SELECT N'Uitkomst' AS Veld, o.UitkomstSql AS Waarde, COUNT(*) AS Aantal FROM ({Basis()}) AS o
{filterWaar("Uitkomst", "fu")}
GROUP BY o.UitkomstSql
UNION ALL
SELECT N'Status', o.Status, COUNT(*) FROM ({Basis()}) AS o
{filterWaar("Status", "fs")}
GROUP BY o.Status"

        Using con = Await _db.OpenAsync(annuleer)
            Dim keuzes = Await con.QueryAsync(Of FilterKeuze)(New CommandDefinition(sql, param, cancellationToken:=annuleer))
            ' Groups rows by field, highest count first, then value; Status counts 5 and 2 list 5
            ' first.
            Return keuzes.OrderBy(Function(k) k.Veld).ThenByDescending(Function(k) k.Aantal).ThenBy(Function(k) k.Waarde).ToList()
        End Using
    End Function

    ' FormulesAsync retourneert alle beschikbare formules.
    Public Async Function FormulesAsync() As Task(Of List(Of OfferteFormule)) Implements IOffertes.FormulesAsync
        Using con = Await _db.OpenAsync()
            ' A NULL formula comes back as an empty string, in ID order.
            Dim formules = Await con.QueryAsync(Of OfferteFormule)("SELECT [ID] AS Id, ISNULL(CAST([formula] AS nvarchar(max)), N'') AS Formule FROM TALTENIX.estimate_formulas ORDER BY [ID]")
            Return formules.ToList()
        End Using
    End Function

End Class
End Namespace
