' Builds the text blocks that invoice and progress-statement printouts need: the legal notices,
' the European QR credit-transfer payload, and the header of a progress statement. Each function
' takes an open SqlConnection and reads the TALTENIX tables through Dapper. VorderingKopAsync also
' overwrites state_print, so only the last requested statement stays recorded for printing.
' MuntTekstAsync is an instance method because it takes its schema prefix from _db.
Imports System.Globalization
Imports System.Text.Json
Imports PrivoNix.Aankoop
Imports PrivoNix.Data
Imports Dapper
Imports Microsoft.Data.SqlClient
Partial Public Class CrystalAfdrukken
    Implements IAfdrukken

    ' ── Vermeldingen op de factuur (medecontractant, intracommunautair, 6%) ──
    Friend Shared Async Function VermeldingenAsync(conn As SqlConnection, fa As FactuurRij, type As Integer) As Task(Of String)
        ' Loads the fixed texts of document 0 in the invoice language, keyed case-insensitively;
        ' when a key appears twice, the first row returned wins.
        Dim teksten As New TextLookup
        With teksten
            .Values = (Await conn.QueryAsync(Of (String, String))("SELECT keyText, CAST(text AS nvarchar(max)) FROM TALTENIX.fixed_texts WHERE document_nr = 0 AND language = @taal", New With {.taal = fa.language})) _
                .GroupBy(Function(t) t.Item1, StringComparer.OrdinalIgnoreCase) _
                .ToDictionary(Function(g) g.Key, Function(g) g.First().Item2, StringComparer.OrdinalIgnoreCase)
        End With
        ' Counts this invoice's lines of the given type in three buckets: vat_type 3, vat_type
        ' 5/10/11, and vat_code 2. ISNULL turns the sum over zero lines into 0, so the tuple
        ' always holds numbers.
        Dim aantallen = Await conn.QuerySingleAsync(Of (Integer, Integer, Integer))("SELECT ISNULL(SUM(CASE WHEN vat_type = 3 THEN 1 ELSE 0 END), 0), ISNULL(SUM(CASE WHEN vat_type IN (5, 10, 11) THEN 1 ELSE 0 END), 0),
                    ISNULL(SUM(CASE WHEN vat_code = 2 THEN 1 ELSE 0 END), 0)
             FROM TALTENIX.invoice_line WHERE invoice_id = @id AND type = @type", New With {.id = fa.id, .type = type})
        Dim tekst As Func(Of String, String) = AddressOf teksten.GetValueOrEmpty
        ' A vat_type of 3 on the invoice itself selects the Dutch variant when country is 2;
        ' otherwise any line with vat_type 3 still triggers the generic co-contractor text.
        Dim medecontractant = If(fa.vat_type = 3, tekst(If(fa.country = 2, "cocontractor_nederland", "cocontractor")), If(aantallen.Item1 > 0, tekst("cocontractor"), ""))
        Dim intracom = If(fa.vat_type = 5 OrElse fa.vat_type = 10 OrElse fa.vat_type = 11 OrElse aantallen.Item2 > 0, tekst("intracommunautair"), "")
        Dim zesPerc = If(fa.vat_code = 2 OrElse aantallen.Item3 > 0, tekst("6perc"), "")
        ' Empty notices are dropped, so an invoice with only the intracom and 6% texts yields two
        ' CRLF-separated lines, and one with none yields "".
        Return String.Join(vbCrLf, {medecontractant, intracom, zesPerc}.Where(Function(x) x <> ""))
    End Function

    ' ── Formulier QR-betaling ────────────────────────────────────────────────

    ''' <summary>
    ''' Bouwt de QR-overschrijvingstekst (Europese standaard), regels gescheiden door een regeleinde.
    ''' Bedrag is het openstaande te betalen saldo.
    ''' `naam` en `rekening` kunnen expliciet worden meegegeven; anders valt de functie terug op systeem.name / -.bankrelation1.
    ''' </summary>
    Friend Shared Async Function QrAsync(conn As SqlConnection, fa As FactuurRij,
                                          Optional altijd As Boolean = False,
                                          Optional naam As String = Nothing, Optional rekening As String = Nothing) As Task(Of String)
        Dim q = Await conn.QuerySingleOrDefaultAsync(Of (fl As Boolean, naam As String, rekening As String))("SELECT TOP (1) CAST(ISNULL(fl_invoice_printQRpaymentcode, 0) AS bit), ISNULL(name, N''), ISNULL(bankrelation1, N'') FROM TALTENIX.[system]")
        ' The code is produced only when the system flag is set, unless the caller forces it with
        ' altijd.
        If Not q.fl AndAlso Not altijd Then Return ""
        ' An explicit account replaces both the system name and the system account, and a blank
        ' account suppresses the code. A Nothing name becomes empty.
        If rekening IsNot Nothing Then
            If rekening.Trim = "" Then Return ""
            q.naam = If(naam, "").Trim
            q.rekening = rekening.Trim
        End If
        ' The name is cut to 70 characters and the IBAN to 34, the field limits of the QR
        ' standard.
        Dim begunstigde = If(q.naam.Length > 70, q.naam.Substring(0, 70), q.naam)
        Dim iban = Betaalbestand.NormaalIban(q.rekening)
        If iban.Length > 34 Then iban = iban.Substring(0, 34)
        ' The invariant culture guarantees a dot as decimal separator, e.g. 1234.5 becomes
        ' "EUR1234.50".
        Dim bedrag = "EUR" & fa.te_betalen.ToString("0.00", CultureInfo.InvariantCulture)
        ' Fixed header: service tag, version 002, character set 1, SCT, and an empty BIC; then
        ' beneficiary, IBAN and amount, followed by an empty purpose field.
        Dim fields As New List(Of String) From {
            "BCD", "002", "1", "SCT", "",
            begunstigde, iban, bedrag,
            ""}
        ' A structured reference such as "123/4567/89012" fills the reference field. Otherwise the
        ' Else branch adds both an empty reference and the invoice id as free remittance text.
        If fa.ogm Like "###/####/#####" Then fields.Add(fa.ogm) Else fields.Add("") : fields.Add(fa.id)
        Return String.Join(vbCrLf, fields)
    End Function

    ' ── Kop van een vorderingsstaat ("project/nr") en vastleggen voor afdruk ─
    Private Shared Async Function VorderingKopAsync(conn As SqlConnection, nummer As String, soort As Integer) As Task(Of VorderingKop)
        ' Expects exactly "project/nr", e.g. "P12/3" gives project "P12" and number 3. Inputs like
        ' "P12" or "P12/3/4", or a non-numeric number, return Nothing.
        Dim delen = nummer.Split("/"c, StringSplitOptions.None)
        Dim nr As Integer
        If delen.Length <> 2 OrElse Not Integer.TryParse(delen(1), nr) Then Return Nothing
        ' Language and currency fall back to 1 when missing or 0.
        Dim kop = Await conn.QuerySingleOrDefaultAsync(Of VorderingKop)("
SELECT p.id AS ProjectId, sp.state_id AS Nr, ISNULL(NULLIF(r.language, 0), 1) AS Taal, ISNULL(NULLIF(p.currency, 0), 1) AS Munt,
       ISNULL(p.vat_code, 0) AS BtwCode, ISNULL(p.revision_formule, 0) AS Formule
FROM TALTENIX.state_project AS sp
JOIN TALTENIX.project AS p ON p.id = sp.project_id
LEFT JOIN TALTENIX.relation AS r ON r.id = p.relation_id
WHERE sp.project_id = @pid AND sp.state_id = @nr", New With {.pid = delen(0), .nr = nr})
        If kop Is Nothing Then Return Nothing
        ' Runs only after the header is found. It empties state_print completely and inserts just
        ' this statement, so the print source sees a single row.
        Await conn.ExecuteAsync("DELETE FROM TALTENIX.state_print; INSERT INTO TALTENIX.state_print (project_id, state_id, type) VALUES (@ProjectId, @Nr, @soort);", New With {kop.ProjectId, kop.Nr, .soort = soort})
        Return kop
    End Function

    ' Levert de tekst op die voorgeschreven wordt als muntbenaming op de factuur en vermeldingen
    Private Async Function MuntTekstAsync(conn As SqlConnection, munt As Int32) As Task(Of String)
        ' Code group 2 holds the currency descriptions. When no row matches, the scalar is Nothing
        ' and "EURO" is returned instead.
        Return If(Await conn.ExecuteScalarAsync(Of String)($"SELECT LTRIM(RTRIM(descr_l1)) FROM {_db.Sys}code WHERE code = 2 AND value = @munt", New With {.munt = munt}), "EURO")
    End Function

End Class
