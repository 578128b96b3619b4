' Searches maintenance contracts and the component codes in their content by building T-SQL
' queries that Dapper runs on a connection opened from _db for each call. ZoekAsync filters
' contracts by a wildcard pattern over contract fields, the contract type description and content
' rows, and adds correlated subqueries for the next invoice, the invoices due and the next planned
' service. ComponentTreffersAsync reads codes from both the element and child columns of the
' content and counts contracts and customers per code. Both queries splice in the OpgezegdSql
' fragment, which ZoekAsync returns as Opgezegd and ComponentTreffersAsync requires to be NULL.
Imports System.Threading
Imports Dapper
Imports PrivoNix.Data.SqlDatabase
Imports PrivoNix.Onderhoud
Imports PrivoNix.Lijsten
Namespace Onderhoud
Partial Public Class SqlOnderhoud
    Implements IOnderhoud, IWeergavebron

#Region "Overzicht"

    ''' <summary>
    ''' Zoekt contracten onderhoud voor het overzicht: bedrag, volgende factuur en aantal te factureren vervaldagen
    ''' (niet-getransfereerde facturatiedatums t.e.m. vandaag) uit de onderhoudsplan-facturen, en de volgende geplande beurt zonder werkbon (toekomst).
    ''' Zoekt op contract, klant, gemeente, referentie, omschrijving, project, type en inhoud van het contract
    ''' </summary>
    Public Async Function ZoekAsync(tekst As String, ookPassief As Boolean, Optional relatieId As Integer = 0, Optional annuleer As CancellationToken = Nothing, Optional maximum As Integer = 3000) As Task(Of List(Of OnderhoudKort)) Implements IOnderhoud.ZoekAsync
        Dim sql As String
        ' zoekterm als volledig %wildcardpatroon, met escaping van de LIKE-tekens
        Dim z As String = "%" & (If(tekst, "")).Trim.Replace("[", "[[]").Replace("%", "[%]").Replace("_", "[_]") & "%"
        ' The "[" replacement has to run before the other two, or the brackets added around % and
        ' _ would be escaped again; " 50%_a " becomes "%50[%][_]a%". An empty or Nothing search
        ' gives "%%", which the WHERE clause treats as matching everything. String.Format inserts
        ' OpgezegdSql as {0} and the _db.Sys prefix of the code table as {1}, so any literal brace
        ' added to this SQL must be doubled. The newest contracts come first.
        sql = String.Format("
SELECT TOP (@maximum) m.id AS Id, ISNULL(m.rel_id, 0) AS RelatieId, ISNULL(m.rel_name, N'') AS Klant, ISNULL(m.rel_city, N'') AS Gemeente,
       ISNULL(t.descr_l1, N'') AS Type, ISNULL(m.invoice_descr, N'') AS Omschrijving, ISNULL(m.invoice_amount, 0) AS Bedrag,
       ISNULL(m.invoices, 0) AS FacturenPerJaar, m.[date] AS Datum, ISNULL(m.prj_id, N'') AS ProjectId,
       CAST(ISNULL(m.fl_active, 0) AS bit) AS Actief, CAST(ISNULL(m.fl_blocked, 0) AS bit) AS Geblokkeerd,
       CAST(ISNULL(m.fl_index, 0) AS bit) AS Indexeren, {0} AS Opgezegd,
       (SELECT MIN(i.[date]) FROM TALTENIX.maintenance_invoices AS i WHERE i.contract_id = m.id AND ISNULL(i.fl_transfered, 0) = 0) AS VolgendeFactuur,
       (SELECT COUNT(*) FROM TALTENIX.maintenance_invoices AS i WHERE i.contract_id = m.id AND ISNULL(i.fl_transfered, 0) = 0 AND i.[date] <= CAST(GETDATE() AS date)) AS TeFactureren,
       (SELECT MIN(s.[date]) FROM TALTENIX.maintenance_services AS s WHERE s.contract_id = m.id AND ISNULL(s.workdoc_id, N'') = N'' AND s.[date] >= CAST(GETDATE() AS date)) AS VolgendeBeurt
FROM TALTENIX.maintenance AS m
LEFT JOIN {1}code AS t ON t.code = 48 AND t.value = m.contract_type
WHERE (@ookPassief = 1 OR ISNULL(m.fl_active, 0) = 1)
  AND (@relatieId = 0 OR m.rel_id = @relatieId)
  AND (@z = N'%%' OR m.id LIKE @z OR m.rel_name LIKE @z OR m.rel_city LIKE @z OR m.rel_ref LIKE @z OR m.invoice_descr LIKE @z
       OR m.prj_id LIKE @z OR m.id_cloud LIKE @z OR t.descr_l1 LIKE @z
       OR EXISTS (SELECT 1 FROM TALTENIX.maintenance_content AS mc WHERE mc.contract_id = m.id
                  AND (mc.call_id_element LIKE @z OR mc.call_id_child LIKE @z OR mc.descr_element LIKE @z OR mc.descr_child LIKE @z)))
ORDER BY m.ts_crea DESC, m.id DESC", OpgezegdSql, _db.Sys)
        Using verbinding = Await _db.OpenAsync(annuleer)
            ' maximum is raised to at least 1, so TOP never receives zero or a negative value.
            ' ookPassief is sent as 1 or 0 to match the "@ookPassief = 1" test, and relatieId 0
            ' disables the customer filter.
            Dim alle = Await verbinding.QueryAsync(Of OnderhoudKort)(New CommandDefinition(sql, New With {.z = z, .ookPassief = If(ookPassief, 1, 0), .relatieId = relatieId, .maximum = Math.Max(1, maximum)},
                                                                                            flags:=CommandFlags.Buffered, cancellationToken:=annuleer))
            ' Because the command is buffered, every row is read before the connection is disposed
            ' at End Using.
            Return alle.ToList
        End Using
    End Function

    ''' <summary>
    ''' Zoekt componentcodes uit de inhoud (maintenance_content) van actieve, niet-opgezegde onderhoudscontracten,
    ''' met per code het aantal contracten en klanten
    ''' </summary>
    Public Async Function ComponentTreffersAsync(tekst As String, maximum As Integer, Optional annuleer As CancellationToken = Nothing) As Task(Of List(Of ComponentTreffer)) Implements IOnderhoud.ComponentTreffersAsync
        ' Example: "AB12, xy 3456" splits into AB12, xy and 3456, and only AB12 and 3456 become
        ' exact codes. The single word "pomp" has no digit but is searched as the prefix "pomp%".
        ' The input "ab" yields neither.
        Dim code As String = (If(tekst, "")).Trim()
        ' tokens van de zoekopdracht, gesplitst op spaties, leestekens en aanhalingstekens
        Dim eersteTokens = code.Split({" "c, ","c, ";"c, "'"c, """"c, "‘"c, "’"c}, StringSplitOptions.RemoveEmptyEntries)
        ' tokens van minstens 3 tekens met een cijfer => exacte overeenkomsten; vrije tekst (omschrijving) wordt buiten beschouwing gelaten
        Dim exacte = eersteTokens.Where(Function(w) w.Length >= 3 AndAlso w.Any(AddressOf Char.IsDigit)).Distinct(StringComparer.OrdinalIgnoreCase).Take(10).ToList
        ' een enkelvoudige zoekopdracht van minstens 3 tekens wordt ook als begin van een code gezocht
        Dim begin As String = If(eersteTokens.Length = 1 AndAlso code.Length >= 3, (code.Replace("[", "[[]").Replace("%", "[%]").Replace("_", "[_]")) & "%", "")
        ' Returning here skips the database when there is neither an exact code nor a prefix.
        ' Exact codes are compared case-insensitively and capped at ten.
        If exacte.Count = 0 AndAlso begin = "" Then Return New List(Of ComponentTreffer)
        ' code via ouderinhoud (call_id_child) of deelinhoud (call_id_element) in maintenance_content; alleen actieve, niet-opgezegde contracten
        Dim sql = $"
SELECT TOP (@maximum) x.Code, MAX(x.Omschrijving) AS Omschrijving, COUNT(DISTINCT x.contract_id) AS Contracten, COUNT(DISTINCT m.rel_id) AS Klanten
FROM (SELECT mc.contract_id, LTRIM(RTRIM(ISNULL(mc.call_id_element, N''))) AS Code, CAST(ISNULL(mc.descr_element, N'') AS nvarchar(200)) AS Omschrijving FROM TALTENIX.maintenance_content AS mc
      UNION ALL
      SELECT mc.contract_id, LTRIM(RTRIM(ISNULL(mc.call_id_child, N''))), CAST(ISNULL(mc.descr_child, N'') AS nvarchar(200)) FROM TALTENIX.maintenance_content AS mc) AS x
INNER JOIN TALTENIX.maintenance AS m ON m.id = x.contract_id
WHERE x.Code <> N'' AND (x.Code IN @codes OR (@begin <> N'' AND x.Code LIKE @begin))
  AND ISNULL(m.fl_active, 0) = 1 AND {OpgezegdSql} IS NULL
GROUP BY x.Code
ORDER BY CASE WHEN x.Code IN @codes THEN 0 ELSE 1 END, COUNT(DISTINCT x.contract_id) DESC, x.Code"
        ' Each content row contributes two candidate codes, one from the element column and one
        ' from the child column. Blank codes are dropped, the description is MAX per code, and
        ' exact matches sort before prefix matches, then by number of contracts.
        Using verbinding = Await _db.OpenAsync(annuleer)
            ' Dapper expands the exacte list bound to @codes into one parameter per item. Only
            ' OpgezegdSql is interpolated into the query text; every search value is passed as a
            ' parameter.
            Dim alle = Await verbinding.QueryAsync(Of ComponentTreffer)(New CommandDefinition(sql, New With {.maximum = maximum, .codes = exacte, .begin = begin}, flags:=CommandFlags.Buffered, cancellationToken:=annuleer))
            Return alle.ToList
        End Using
    End Function

#End Region

#Region "Kop"

    Partial Private Class KopRij
        ''' <summary>
        ''' Several property names match columns of TALTENIX.maintenance used above, so Dapper can
        ''' fill this row by column name.
        ''' </summary>
        Public Property contact_email As String
        Public Property contact_mobile As String
        ''' <summary>
        ''' The brackets are needed because Date is a Visual Basic keyword.
        ''' </summary>
        Public Property [date] As Date?
        Public Property date_start As Date?
        Public Property duration As Integer
        Public Property times_a_year As Double
        Public Property route As Integer
        Public Property distance As Double
        Public Property date_invoice As Date?
        Public Property invoices As Double
        Public Property invoice_amount As Double
        Public Property invoice_descr As String
        Public Property unit As String
        Public Property account As String
        Public Property fl_contractid As Boolean
        Public Property fl_contractdate As Boolean
        Public Property fl_period As Boolean
        Public Property fl_index As Boolean
        Public Property fl_active As Boolean
        Public Property fl_blocked As Boolean
        Public Property fl_statistic As Boolean
        ''' <summary>
        ''' Like the other Date? properties, this can hold a NULL column value, whereas the Boolean
        ''' and numeric properties cannot.
        ''' </summary>
        Public Property date_canceled As Date?
        Public Property cancel_reason As String
        Public Property resource_1 As String
        Public Property resource_2 As String
        Public Property memo As Integer
        Public Property workdescr As Integer
        Public Property user_crea As String
        Public Property ts_modif As Date?
    End Class

#End Region

End Class
End Namespace
