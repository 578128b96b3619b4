' Looks up projects for a search, builds a per-cost-type result summary for one project, and lists
' that project's cost lines. Each public method opens its own connection from _db, runs a single
' query through Dapper and maps the rows into list types. The summary calls a stored procedure and
' reads its one row as a column dictionary. KoppelingAsync depends on AllesAsync having filled
' _koppeling before it reads that field.
Imports System.Data
Imports System.Data.Common
Imports System.Security.Cryptography
Imports System.Text.Json
Imports System.Text.Json.Serialization
Imports PrivoNix.Lijsten
Imports PrivoNix.Projecten
Imports Dapper
Imports Microsoft.Data.SqlClient
Imports UglyToad.PdfPig

Namespace Projecten

    Partial Public Class SqlProjecten
        Implements IProjecten, IWeergavebron

        ''' <summary>
        ''' A null text becomes empty, which gives the pattern "%" and so matches every project up
        ''' to max. For " 12 ", begin is "12%" and patroon is "%12%". Projects whose Id starts with
        ''' the text sort first, then active ones, then the newest date. The creation timestamp
        ''' stands in when the date is not after 1900-01-01.
        ''' </summary>
        Public Async Function ZoekAsync(tekst As String, max As Integer,
                Optional annuleer As Threading.CancellationToken = Nothing) As Task(Of List(Of ProjectKort)) Implements IProjecten.ZoekAsync
            ' Zoekt projecten op Id, omschrijving, klant of dossiernummer en geeft de bondige vorm terug.
            Dim patroon = If(tekst, "").Trim()
            Using db = Await _db.OpenAsync(annuleer)
                ' Buffered makes Dapper read every row before the Using block closes the
                ' connection.
                Dim lijst = Await db.QueryAsync(Of ProjectKort)(New CommandDefinition(
                    "
SELECT TOP (@max) p.id AS Id, ISNULL(p.descr, N'') AS Omschrijving, ISNULL(p.relation_id, 0) AS KlantId,
       ISNULL(COALESCE(r.name, p.name), N'') AS Klant, ISNULL(p.state, 0) AS StatusCode, ISNULL(e.name, N'') AS Projectleider,
       CAST(ISNULL(p.fl_active, 0) AS bit) AS Actief
FROM TALTENIX.project AS p
LEFT JOIN TALTENIX.relation AS r ON r.id = p.relation_id
LEFT JOIN TALTENIX.employee AS e ON e.id = p.project_manager AND p.project_manager > 0
WHERE p.id LIKE @begin OR p.descr LIKE @patroon OR COALESCE(r.name, p.name) LIKE @patroon OR p.dossier LIKE @begin
ORDER BY CASE WHEN p.id LIKE @begin THEN 0 ELSE 1 END, CAST(ISNULL(p.fl_active, 0) AS int) DESC,
         CASE WHEN p.[date] > '19000101' THEN p.[date] ELSE p.ts_crea END DESC
",
                    New With {.max = max, .begin = patroon & "%", .patroon = "%" & patroon & "%"},
                    flags:=CommandFlags.Buffered, cancellationToken:=annuleer))

                ' Copies the rows into the List type that the interface returns.
                Return lijst.ToList()
            End Using
        End Function

        ''' <summary>
        ''' AllesAsync runs without cancellation so that _koppeling is set before it is read. If
        ''' _koppeling is still empty, 1 is returned.
        ''' </summary>
        Private Async Function KoppelingAsync() As Task(Of Double)
            ' Laadt eerst alle projecten zodat de koppeling bepaald is en geeft die terug (standaard 1).
            Await AllesAsync(Threading.CancellationToken.None)
            Return _koppeling.GetValueOrDefault(1)
        End Function

        Public Async Function TaltenixResultaatAsync(id As String) As Task(Of List(Of ResultaatRij)) _
                Implements IProjecten.TaltenixResultaatAsync
            ' Berekent per kostsoort de offerte, het bijkomende, de kost, de winst en het winst% voor dit project via spProjectTotals.
            ' De rijen volgen de Taltenix-indeling: Materiaal, Arbeid, Materieel, Onderaanneming, Diversen en Transport, en sluiten af met een Totaal-rij.
            Dim resultaat As New List(Of ResultaatRij)
            Try
                Using db = Await _db.OpenAsync(Threading.CancellationToken.None)
                    ' The untyped call returns one dynamic row, or Nothing when the procedure
                    ' yields no rows. A 60-second timeout allows for slow totals.
                    Dim rij = Await db.QueryFirstOrDefaultAsync(New CommandDefinition(
                        "TALTENIX.spProjectTotals", New With {.projectId = id}, commandTimeout:=60, commandType:=CommandType.StoredProcedure))
                    Dim bedragen As IDictionary(Of String, Object) = TryCast(rij, IDictionary(Of String, Object))
                    ' With no row, TryCast gives Nothing and the caller receives an empty list.
                    If bedragen Is Nothing Then Return resultaat
                    ' Each column name is passed through lees to Bedrag, which reads the amount
                    ' from the row dictionary.
                    Dim lees As New KeyMapper(Of String, Double)(Function(kolom As String) Bedrag(bedragen, kolom))
                    ' Item1 is the row label. Item2 is the suffix for the Estimate, PrjSales and
                    ' PrjCost columns. Item3 is the suffix for Profit and Item4 the suffix for
                    ' ProfitPerc. Arbeid, for example, reads EstimateLab, PrjSalesLab, PrjCostLab,
                    ' ProfitLabor and ProfitPercLab.
                    For Each kostsoort In {
                            ("Materiaal", "Material", "Material", "Material"),
                            ("Arbeid", "Lab", "Labor", "Lab"),
                            ("Materieel", "Equipment", "Equipment", "Equipment"),
                            ("Onderaanneming", "Subcontract", "Subcontract", "Subcontract"),
                            ("Diversen", "Extra", "Extra", "Extra"),
                            ("Transport", "Transport", "Transport", "Transport")}
                        resultaat.Add(New ResultaatRij With {.Soort = kostsoort.Item1, .Offerte = lees.Invoke("Estimate" & kostsoort.Item2), .Bijkomend = lees.Invoke("PrjSales" & kostsoort.Item2),
                            .Kost = lees.Invoke("PrjCost" & kostsoort.Item2), .Winst = lees.Invoke("Profit" & kostsoort.Item3), .WinstPct = lees.Invoke("ProfitPerc" & kostsoort.Item4)})
                    Next
                    ' The total row reads the procedure's own total columns rather than summing
                    ' the six rows above.
                    resultaat.Add(New ResultaatRij With {.Soort = "Totaal", .Offerte = lees.Invoke("EstimateTotPrice"), .Bijkomend = lees.Invoke("PrjSalesTotal"),
                        .Kost = lees.Invoke("PrjCostTotal"), .Winst = lees.Invoke("ProfitTotal"), .WinstPct = lees.Invoke("ProfitPercTotal")})
                End Using
            Catch ex As SqlException
                ' Laat een mislukte resultaatberekening in het overzicht niet alles blokkeren.
            End Try
            ' Only a SqlException is swallowed. Rows are added only after the query succeeds, so
            ' in that case the list comes back empty. Any other exception reaches the caller.
            Return resultaat
        End Function

        Public Async Function KostenAsync(id As String) As Task(Of List(Of ProjectKostLijn)) _
                Implements IProjecten.KostenAsync
            ' Haalt de kostrijen van dit project op en projecteert ze naar leesbare projectkostlijnen.
            Using db = Await _db.OpenAsync(Threading.CancellationToken.None)
                ' Handmatig is true only when source is 1, there is no transfer invoice and no
                ' stock booking. Datum is cast to a date without time. Lines sort newest first,
                ' with a higher id first on the same date.
                Return (Await db.QueryAsync(Of KostRij)("
SELECT id AS Id, CAST(CASE WHEN ISNULL(source, 0) = 1 AND ISNULL(transfer_invoice_id, N'') = N'' AND ISNULL(stock_booked, 0) = 0 THEN 1 ELSE 0 END AS bit) AS Handmatig,
       CAST([date] AS date) AS Datum, ISNULL(art_type, 0) AS Soort, ISNULL(source, 0) AS Bron, ISNULL(document_id, N'') AS Document,
       ISNULL(descr, N'') AS Omschrijving, ISNULL(quantity, 0) AS Aantal, ISNULL(unit, N'') AS Eenheid,
       ISNULL(total_costprice, 0) AS Kost, ISNULL(total_salesprice, 0) AS Verkoop, CAST(ISNULL(invoice, 0) AS bit) AS Doorrekenen,
       ISNULL(validation_type, 0) AS Validatie
FROM TALTENIX.followup_cost WHERE project_id = @id ORDER BY [date] DESC, id DESC;", New With {.id = id})).
                    Select(Function(r) New ProjectKostLijn With {
                        .Id = r.Id, .Handmatig = r.Handmatig, .Datum = r.Datum, .Soort = Projectanalyse.KostsoortNaam(r.Soort), .Bron = Naam(Bronnen, r.Bron),
                        .Document = r.Document, .Omschrijving = r.Omschrijving, .Aantal = r.Aantal, .Eenheid = r.Eenheid, .Kost = r.Kost, .Verkoop = r.Verkoop,
                        .Doorrekenen = r.Doorrekenen, .Validatie = Naam(Validaties, r.Validatie)}).ToList()
            End Using
        End Function

    End Class

End Namespace
