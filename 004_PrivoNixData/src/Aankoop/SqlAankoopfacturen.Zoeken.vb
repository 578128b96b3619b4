' Searches purchase invoices and counts the values available for list filters, running Dapper
' queries against SQL Server. ZoekAsync builds a WHERE clause from the filter enum and an extra
' list filter, wraps the shared Basis query in it, and returns at most max short rows.
' FilterKeuzesAsync copies Basis into a temp table once and counts rows per facet value over that
' copy. Both methods start from Parameters(zoek, goedkeurder) and hand the same parameter bag to
' the list-filter builder, which adds its own parameters to it. LijnRijDb turns a SQL line row
' into an IngaveLijn, and Plaatsen gathers three approver slots into arrays.
Imports PrivoNix.Aankoop
Imports PrivoNix.Lijsten
Imports PrivoNix.Data.Lijsten
Imports Dapper
Imports System.Threading
Imports Microsoft.Data.SqlClient

Namespace Aankoop

Partial Public Class SqlAankoopfacturen
  Implements IAankoopfacturen, IWeergavebron

  ''' <summary>Lijnen zoals in SQL.</summary>
  Partial Private Class LijnRijDb
    Public Property Ventilatiecode As Integer
    Public Property Opmerking As String = ""
    Public Property Doorgeboekt As Integer
    Public Property Verdeeld As Boolean

    ''' <param name="soort">Soort DC-document: 1 factuur, 2 creditnota, 3 (inkoop)order, 4 offerte.</param>
    Function Naar(soort As Integer) As IngaveLijn
      ' A credit note (soort 2) flips the sign of amount and VAT. For example, Debet 0 and Credit
      ' 100 give Bedrag 100 on a credit note and -100 on an invoice; both values then pass through
      ' Rond.
      Dim n = If(soort = 2, -1, 1)

      ' OudeRekening starts equal to Rekening, so the line keeps the account it was loaded with
      ' even if Rekening is changed later.
      Return New IngaveLijn With {
        .Rekening = Rekening,
        .OudeRekening = Rekening,
        .SeqNr = SeqNr,
        .Omschrijving = Omschrijving.Trim,
        .Bedrag = Rond(n * (Debet - Credit)),
        .BtwCode = BtwCode,
        .Btw = Rond(n * BtwBedrag),
        .ProjectId = ProjectId.Trim,
        .Fase = Fase,
        .Kostsoort = Kostsoort,
        .Btwvak = Btwvak.Trim,
        .Ventilatiecode = Ventilatiecode,
        .Opmerking = Opmerking.Trim,
        .Doorgeboekt = Doorgeboekt,
        .Verdeeld = Verdeeld
      }
    End Function

  End Class

  ''' <summary>
  ''' Holds three approver slots side by side. Namen, Goed and Opm return them as arrays in slot
  ''' order 1, 2, 3, with names and remarks trimmed.
  ''' </summary>
  Private Class Plaatsen
    Public Property Naam1 As String = ""
    Public Property Naam2 As String = ""
    Public Property Naam3 As String = ""
    Public Property Goed1 As Boolean
    Public Property Goed2 As Boolean
    Public Property Goed3 As Boolean
    Public Property Opm1 As String = ""
    Public Property Opm2 As String = ""
    Public Property Opm3 As String = ""
    Public Property Opmerking As Integer

    Function Namen() As String()
      Return {Naam1.Trim, Naam2.Trim, Naam3.Trim}
    End Function

    Function Goed() As Boolean()
      Return {Goed1, Goed2, Goed3}
    End Function

    Function Opm() As String()
      Return {Opm1.Trim, Opm2.Trim, Opm3.Trim}
    End Function

  End Class

  Public Async Function ZoekAsync(
      zoek As String, filter As AankoopfactuurFilter, max As Integer,
      Optional annuleer As CancellationToken = Nothing, Optional goedkeurder As String = "",
      Optional extra As Lijstfilter = Nothing
  ) As Task(Of List(Of AankoopfactuurKort)) Implements IAankoopfacturen.ZoekAsync

    Dim par = Parameters(zoek, goedkeurder)
    par.Add("max", max)

    ' Vervallen lists the earliest due date first, and every other filter lists the newest invoice
    ' first. Id breaks ties so rows with equal dates keep a fixed order.
    Dim sortering = If(filter = AankoopfactuurFilter.Vervallen, "f.Vervaldatum, f.Id", "f.Datum DESC, f.Id DESC")
    ' An approver counts as given only when it is non-blank after trimming, and Nothing is treated
    ' as empty. The extra list filter is appended here and writes its parameters into par.
    Dim whereF As String = $"WHERE {WaarSql(filter, If(goedkeurder, "").Trim <> "")}{LijstfilterSql.Waar(extra, FilterVelden, "f.Datum", par, "f", "", "f.Incl", "f.Actief", "f.Id|f.Factuurnummer", "zoek")}"

    ' NogNaarProject filters on that column, so Basis computes it for every row. Other
    ' filters apply TOP inside the subquery, so NogNaarProjectSql runs for at most @max rows.
    ' The outer ORDER BY is repeated because subquery order does not carry over.
    Dim sql As String = If(filter = AankoopfactuurFilter.NogNaarProject,
       $"
SELECT TOP (@max) * FROM ({Basis(metNogNaarProject:=True)}) AS f
{whereF}
ORDER BY {sortering};",
       $"
SELECT f.*, {NogNaarProjectSql("f.Id")} AS NogNaarProject
FROM (SELECT TOP (@max) * FROM ({Basis(metNogNaarProject:=False)}) AS f
      {whereF}
      ORDER BY {sortering}) AS f
ORDER BY {sortering};")

    Using cn = Await _db.OpenAsync(annuleer)
      ' Opening the connection and running the query both observe annuleer, and the query may run
      ' for up to 120 seconds.
      Return (Await cn.QueryAsync(Of AankoopfactuurKort)(New CommandDefinition(sql, par, commandTimeout:=120, cancellationToken:=annuleer))).ToList
    End Using

  End Function

  Public Async Function FilterKeuzesAsync(
      zoek As String, filter As AankoopfactuurFilter, extra As Lijstfilter,
      Optional goedkeurder As String = "", Optional annuleer As CancellationToken = Nothing
  ) As Task(Of List(Of FilterKeuze)) Implements IAankoopfacturen.FilterKeuzesAsync

    Dim par = Parameters(zoek, goedkeurder)
    ' Each facet passes its own field name and alias to the list-filter builder, so every facet
    ' gets its own filter clause.
    Dim whereF As String = WaarSql(filter, If(goedkeurder, "").Trim <> "")
    Dim metLijstfilter = Function(veld As String, c As String) $"WHERE {whereF}{LijstfilterSql.Waar(extra, FilterVelden, "f.Datum", par, c, veld, "f.Incl")}"
    ' Basis, including NogNaarProject, is evaluated once into #f and dropped at the end of the
    ' batch. The Goedkeurder facet unfolds N1 to N3 into rows and skips empty names. It counts
    ' DISTINCT f.Id, so an invoice that names the same approver twice counts once.
    Dim sql = $"
SELECT * INTO #f FROM ({Basis(metNogNaarProject:=True)}) AS f;
SELECT N'Soort' AS Veld, {SoortSql} AS Waarde, COUNT(*) AS Aantal FROM #f AS f
{metLijstfilter("Soort", "fs")}
GROUP BY {SoortSql}
UNION ALL
SELECT N'Goedkeuring', {GoedkeuringSql}, COUNT(*) FROM #f AS f
{metLijstfilter("Goedkeuring", "fg")}
GROUP BY {GoedkeuringSql}
UNION ALL
SELECT N'Betaling', {BetalingSql}, COUNT(*) FROM #f AS f
{metLijstfilter("Betaling", "fb")}
GROUP BY {BetalingSql}
UNION ALL
SELECT N'Status', f.Status, COUNT(*) FROM #f AS f
{metLijstfilter("Status", "fx")}
GROUP BY f.Status
UNION ALL
SELECT N'Goedkeurder', v.n, COUNT(DISTINCT f.Id) FROM #f AS f
CROSS APPLY (VALUES (f.N1), (f.N2), (f.N3)) AS v(n)
{metLijstfilter("Goedkeurder", "fk")} AND v.n <> N''
GROUP BY v.n;
DROP TABLE #f;"

    Using cn = Await _db.OpenAsync(annuleer)
      ' The results are sorted in memory: by field, then by highest count, then by value.
      Return (Await cn.QueryAsync(Of FilterKeuze)(
          New CommandDefinition(sql, par, commandTimeout:=120, cancellationToken:=annuleer))) _
        .OrderBy(Function(k) k.Veld).ThenByDescending(Function(k) k.Aantal).ThenBy(Function(k) k.Waarde).ToList
    End Using

  End Function

End Class

End Namespace
