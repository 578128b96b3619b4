' Reads stock rows from SQL Server through Dapper: a filtered text search, a count of active rows
' whose Toestand expression equals 2, and a dashboard overview. Each method opens its own
' connection through _db.OpenAsync and closes it before returning. The SQL fragments Basis, Licht
' and Toestand from elsewhere in the class are spliced in as a derived table or an expression.
' OverzichtAsync runs one batch and reads its result sets in order into a single
' VoorraadOverzicht.
Imports System.Threading
Imports PrivoNix.Voorraad
Imports Dapper
Imports Microsoft.Data.SqlClient

Namespace Voorraad

Partial Public Class SqlVoorraadbeheer

    Public Async Function ZoekAsync(tekst As String, filter As VoorraadFilter, locatieId As Integer,
                                    max As Integer, Optional annuleer As CancellationToken = Nothing) As Task(Of List(Of VoorraadRij)) Implements IVoorraadbeheer.ZoekAsync

        ' Each filter maps to a fixed SQL predicate built only from literals. Any other filter
        ' value falls to 1 = 1, which keeps every active row.
        Dim waar As String
        Select Case filter
            Case VoorraadFilter.OnderMinimum
                waar = $"{Toestand} = 2"
            Case VoorraadFilter.GeenVoorraad
                waar = $"{Toestand} = 1"
            Case VoorraadFilter.BovenMaximum
                waar = $"{Toestand} = 3"
            Case VoorraadFilter.ZonderBeweging
                waar = $"{Toestand} = 4"
            Case VoorraadFilter.Gereserveerd
                waar = "o.Gereserveerd <> 0"
            Case VoorraadFilter.NegatieveVoorraad
                waar = "o.Aantal < 0"
            Case Else
                waar = "1 = 1"
        End Select
        ' @locatieId 0 means all locations, and an empty @tekst skips the text test. Codes,
        ' locations and places use prefix matching, while description and supplier use substring
        ' matching. OPTIMIZE FOR compiles the plan for that unfiltered case, whatever values the
        ' first call passes.
        Dim opdracht = $"
SELECT TOP (@max) * FROM ({Basis}) AS o
WHERE {waar} AND o.Actief = 1 AND (@locatieId = 0 OR o.LocatieId = @locatieId)
  AND (@tekst = N'' OR o.Code LIKE @begin OR o.Code2 LIKE @begin OR o.Ean LIKE @begin OR o.Omschrijving LIKE @patroon
       OR o.Locatie LIKE @begin OR o.Plaats LIKE @begin OR o.Leverancier LIKE @patroon OR o.RefLeverancier LIKE @begin)
ORDER BY o.Code, o.Locatie, o.Plaats
OPTION (OPTIMIZE FOR (@tekst = N'', @begin = N'%', @patroon = N'%%', @locatieId = 0, @max = 500))"
        ' Null becomes empty before trimming, so " ab " gives @begin "ab%" and @patroon "%ab%".
        ' Any % or _ the user types still acts as a LIKE wildcard.
        Dim t = If(tekst, "").Trim()
        Dim r As IEnumerable(Of VoorraadRij)
        ' The connection is disposed before ToList runs, which relies on Dapper buffering the rows
        ' by default.
        Using con As SqlConnection = Await _db.OpenAsync(annuleer)
            r = Await con.QueryAsync(Of VoorraadRij)(New CommandDefinition(opdracht,
                                                                           New With {.max = max, .locatieId = locatieId, .tekst = t, .begin = t + "%", .patroon = "%" + t + "%"},
                                                                           commandTimeout:=120,
                                                                           cancellationToken:=annuleer))
        End Using
        Return r.ToList()

    End Function

    Public Async Function OnderMinimumAsync() As Task(Of Integer) Implements IVoorraadbeheer.OnderMinimumAsync

        Dim aantal As Integer
        Using con As SqlConnection = Await _db.OpenAsync(Nothing)
            ' This query uses Licht instead of Basis and takes no cancellation token, so the
            ' 120-second timeout is its only limit.
            Dim sql = $"SELECT COUNT(*) FROM ({Licht}) AS o WHERE o.Actief = 1 AND {Toestand} = 2"
            aantal = Await con.ExecuteScalarAsync(Of Integer)(New CommandDefinition(sql, commandTimeout:=120))
        End Using
        Return aantal

    End Function

    Public Async Function OverzichtAsync() As Task(Of VoorraadOverzicht) Implements IVoorraadbeheer.OverzichtAsync

        ' #v evaluates Basis and Toestand once for all summaries, and T holds each row's state.
        ' Artikels counts distinct ArtType:ArtId pairs, so an article at two locations counts
        ' once. Values count only positive quantities, except ZonderBewegingWaarde. The month
        ' query spans the current month and the 11 before it, and months without history rows are
        ' absent.
        Dim opdracht = $"
SELECT o.*, {Toestand} AS T INTO #v FROM ({Basis}) AS o WHERE o.Actief = 1;
SELECT ISNULL(SUM(CASE WHEN Aantal > 0 THEN Aantal * Aankoopprijs END), 0) AS Waarde, COUNT(DISTINCT CAST(ArtType AS varchar) + ':' + CAST(ArtId AS varchar)) AS Artikels,
       SUM(CASE WHEN T = 2 THEN 1 ELSE 0 END) AS OnderMinimum, SUM(CASE WHEN T = 1 THEN 1 ELSE 0 END) AS GeenVoorraad,
       SUM(CASE WHEN T = 3 THEN 1 ELSE 0 END) AS BovenMaximum, SUM(CASE WHEN T = 4 THEN 1 ELSE 0 END) AS ZonderBeweging,
       ISNULL(SUM(CASE WHEN T = 4 THEN Aantal * Aankoopprijs END), 0) AS ZonderBewegingWaarde,
       SUM(CASE WHEN Gereserveerd <> 0 THEN 1 ELSE 0 END) AS Gereserveerd
FROM #v;
SELECT LocatieId AS Id, MAX(Locatie) AS Naam, SUM(CASE WHEN Aantal > 0 THEN 1 ELSE 0 END) AS AantalArtikels,
       ISNULL(SUM(CASE WHEN Aantal > 0 THEN Aantal * Aankoopprijs END), 0) AS Waarde
FROM #v GROUP BY LocatieId ORDER BY Waarde DESC;
SELECT TOP (10) * FROM #v WHERE Aantal > 0 ORDER BY Aantal * Aankoopprijs DESC;
SELECT DATEFROMPARTS(YEAR([date]), MONTH([date]), 1) AS Maand, SUM(CASE WHEN quantity > 0 THEN 1 ELSE 0 END) AS [In], SUM(CASE WHEN quantity < 0 THEN 1 ELSE 0 END) AS Uit
FROM TALTENIX.stock_history WHERE [date] >= DATEADD(month, -11, DATEFROMPARTS(YEAR(GETDATE()), MONTH(GETDATE()), 1))
GROUP BY DATEFROMPARTS(YEAR([date]), MONTH([date]), 1) ORDER BY 1;
DROP TABLE #v;"
        Dim o As VoorraadOverzicht
        Using con As SqlConnection = Await _db.OpenAsync(Nothing)
            ' Reads must follow the SELECT order; the INTO and DROP statements return no result
            ' sets. The summary always has one row because it aggregates without GROUP BY.
            Using m = Await con.QueryMultipleAsync(New CommandDefinition(opdracht, commandTimeout:=120))
                o = Await m.ReadFirstAsync(Of VoorraadOverzicht)()
                o.PerLocatie = (Await m.ReadAsync(Of Locatie)(True)).ToList()
                o.GrootsteWaarde = (Await m.ReadAsync(Of VoorraadRij)(True)).ToList()
                ' Rows are read as a named tuple and then reprojected to the tuple shape of
                ' Maanden.
                o.Maanden = (Await m.ReadAsync(Of (Maand As Date, [In] As Integer, Uit As Integer))(True)) _
                                .Select(Function(x) (x.Maand, x.[In], x.Uit)).ToList()
            End Using
        End Using
        Return o

    End Function

End Class

End Namespace
