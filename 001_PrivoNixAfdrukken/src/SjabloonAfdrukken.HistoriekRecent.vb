' Supplies the house-style editor with its saved version history and with recent documents that
' can serve as print samples. Each method opens its own connection through _db and releases it
' before returning. History rows come newest id first, and a single version is rebuilt from its
' stored JSON. RecenteMetKlantAsync picks recent documents per document kind, and RecenteAsync and
' VoorbeeldNummerAsync reduce that list to bare numbers.
Imports System.Text.Json
Imports Dapper
Imports Microsoft.Data.SqlClient
Imports PrivoNix.Contract
Imports PrivoNix.Data

Partial Public Class SjabloonAfdrukken
    Implements IAfdrukken
    Implements IHuisstijlen

    ''' <summary>Versiegeschiedenis van de huisstijl voor het soort <paramref name="soort"/>.</summary>
    Public Async Function HistoriekAsync(soort As String) As Task(Of List(Of LayoutVersie)) Implements IHuisstijlen.HistoriekAsync
        Using conn = Await _db.OpenAsync
            ' When the history table does not exist yet, the caller gets an empty history instead
            ' of a SQL error; OBJECT_ID with type U matches only user tables.
            If Await conn.ExecuteScalarAsync(Of Integer)("SELECT CASE WHEN OBJECT_ID(N'TALTENIX.erp_huisstijl_historiek', N'U') IS NULL THEN 0 ELSE 1 END") = 0 Then Return New List(Of LayoutVersie)
            Dim rijen = Await conn.QueryAsync(Of (Integer, Date, String, String))(
                "SELECT id, ts, ISNULL(user_modif, N''), instellingen FROM TALTENIX.erp_huisstijl_historiek WHERE soort = @soort ORDER BY id DESC", New With {soort})
            ' A missing modifier arrives as an empty string through the ISNULL above, and the
            ' summary is derived from the stored JSON settings.
            Return rijen.Select(Function(r) New LayoutVersie With {.Id = r.Item1, .Op = r.Item2, .Door = r.Item3, .Samenvatting = Samenvatting(r.Item4)}).ToList
        End Using
    End Function

    ''' <summary>Laadt de instellingen van versie <paramref name="id"/> uit de geschiedenis.</summary>
    Public Async Function VersieAsync(id As Integer) As Task(Of Huisstijl) Implements IHuisstijlen.VersieAsync
        Dim json As String
        Using conn = Await _db.OpenAsync
            ' ExecuteScalar yields Nothing when no row has this id, and the connection is released
            ' before the JSON is parsed.
            json = Await conn.ExecuteScalarAsync(Of String)("SELECT instellingen FROM TALTENIX.erp_huisstijl_historiek WHERE id = @id", New With {id})
        End Using
        ' Unknown ids and blank stored settings both return Nothing rather than throwing.
        If String.IsNullOrWhiteSpace(json) Then Return Nothing
        Return JsonSerializer.Deserialize(Of Huisstijl)(json)
    End Function

    ''' <summary>Standaardnummer voor een afdruk van documentsoort <paramref name="soort"/>.</summary>
    Public Async Function VoorbeeldNummerAsync(soort As String) As Task(Of String) Implements IHuisstijlen.VoorbeeldNummerAsync
        ' Asks for one document across all companies, so the two-line minimum applies; with no
        ' match the result is an empty string.
        Dim recenten = Await RecenteAsync(soort, 1)
        Return If(recenten.FirstOrDefault, "")
    End Function

    Private Async Function RecenteAsync(soort As String, aantal As Integer, Optional bedrijfId As Integer = -1) As Task(Of List(Of String))
        Return (Await RecenteMetKlantAsync(soort, aantal, bedrijfId)).
            Select(Function(r) r.Nummer).ToList
    End Function

    ''' <summary>Recente documenten met SQL-nummer, weergavetekst en –datum, voor één <paramref name="soort"/>, naar datum aflopend.</summary>
    Private Async Function RecenteMetKlantAsync(soort As String, aantal As Integer, Optional bedrijfId As Integer = -1) As Task(Of List(Of LayoutDocumentKeuze))
        ' A negative bedrijfId disables the company filter; otherwise the document's project must
        ' invoice through that company, and a missing project counts as company 0.
        Dim filterBedrijf = If(bedrijfId < 0, "",
            "AND ISNULL((SELECT TOP (1) p.invoice_company FROM TALTENIX.project AS p WHERE p.id = d.project_id), 0) = @bedrijfId")

        ' Without a company filter a document needs at least two qualifying lines, and with one it
        ' needs one; only the leveringsbon, bestelbon and invoice queries use this value.
        Dim minAantalLijnen = If(bedrijfId < 0, 2, 1)

        Dim sql As String
        ' A Nothing kind falls back to factuur, and any unrecognised kind also lands in the
        ' invoice query below.
        Select Case If(soort, "factuur")
            Case "leveringsbon"
                ' aantal is placed directly in the SQL text, so it must be a non-negative integer.
                sql = $"SELECT TOP ({aantal}) d.id AS Nummer, ISNULL(d.name, N'') AS Tekst, d.date FROM TALTENIX.delivery AS d
WHERE ISNULL(d.fl_cancelled, 0) = 0 AND (SELECT COUNT(*) FROM TALTENIX.delivery_line AS l WHERE l.invoice_id = d.id) >= {minAantalLijnen} {filterBedrijf} ORDER BY d.date DESC, d.id DESC"
            Case "werkbon"
                ' Work orders qualify through any material or labour line, regardless of the line
                ' minimum.
                sql = $"SELECT TOP ({aantal}) d.id AS Nummer, ISNULL(d.name, N'') AS Tekst, d.date FROM TALTENIX.workdoc AS d
WHERE ISNULL(d.fl_canceled, 0) = 0 AND (EXISTS (SELECT 1 FROM TALTENIX.workdoc_material AS l WHERE l.workdoc_id = d.id) OR EXISTS (SELECT 1 FROM TALTENIX.workdoc_labor AS u WHERE u.workdoc_id = d.id))
{filterBedrijf} ORDER BY d.date DESC, d.id DESC"
            Case "verkoopofferte"
                sql = $"SELECT TOP ({aantal}) d.id AS Nummer, ISNULL(d.name, N'') AS Tekst, d.date FROM TALTENIX.sales_estimate AS d
WHERE (SELECT COUNT(*) FROM TALTENIX.sales_estimate_line AS l WHERE l.invoice_id = d.id) >= 1 {filterBedrijf} ORDER BY d.date DESC, d.id DESC"
            Case "orderbevestiging", "werkvoorbereiding"
                ' Both kinds share the customer-order table and are told apart by the
                ' job-preparation flag: 1 for werkvoorbereiding, 0 for orderbevestiging.
                sql = $"SELECT TOP ({aantal}) d.id AS Nummer, ISNULL(d.name, N'') AS Tekst, d.date FROM TALTENIX.order_customer AS d
WHERE ISNULL(d.fl_jobpreparation, 0) = {If(soort = "werkvoorbereiding", 1, 0)} AND ISNULL(d.fl_cancelled, 0) = 0
  AND (SELECT COUNT(*) FROM TALTENIX.order_line_customer AS l WHERE l.invoice_id = d.id) >= 1 {filterBedrijf} ORDER BY d.date DESC, d.id DESC"
            Case "bestelbon"
                sql = $"SELECT TOP ({aantal}) d.id AS Nummer, ISNULL(d.name, N'') AS Tekst, d.date FROM TALTENIX.[order] AS d
WHERE (SELECT COUNT(*) FROM TALTENIX.order_line AS l WHERE l.invoice_id = d.id) >= {minAantalLijnen} {filterBedrijf} ORDER BY d.date DESC, d.id DESC"
            Case Else
                ' Only lines of type 1 with a non-zero unit price count, and the company filter
                ' uses the invoice's own company column instead of the project's.
                sql = $"SELECT TOP ({aantal}) i.id AS Nummer, ISNULL(i.name, N'') AS Tekst, i.date FROM TALTENIX.invoice AS i
WHERE i.type = 1 AND (SELECT COUNT(*) FROM TALTENIX.invoice_line AS l WHERE l.invoice_id = i.id AND l.type = 1 AND l.unit_price <> 0) >= {minAantalLijnen}
{If(bedrijfId < 0, "", "AND ISNULL(i.invoice_company, 0) = @bedrijfId")}
ORDER BY i.date DESC, i.id DESC"
        End Select
        Using conn = Await _db.OpenAsync
            ' bedrijfId is always sent as a parameter, even when the query text does not reference
            ' it.
            Dim rijen = Await conn.QueryAsync(Of (String, String, Date?))(sql, New With {bedrijfId})
            ' The number is trimmed in both fields, and a row without a date leaves the middle
            ' segment empty, giving "number  ·    ·  name".
            Return rijen.Select(Function(r) New LayoutDocumentKeuze With {.Nummer = r.Item1.Trim, .Tekst = $"{r.Item1.Trim}  ·  {If(r.Item3.HasValue, r.Item3.Value.ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture), "")}  ·  {r.Item2}"}).ToList
        End Using
    End Function

End Class
