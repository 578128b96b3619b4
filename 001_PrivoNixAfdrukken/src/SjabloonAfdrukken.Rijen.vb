' Builds the pieces used to print work documents. UrenSql produces the query for a document's
' labour rows. The query resolves the description, optional long text, times, kilometres, amount
' and VAT percentage for each row. PlatteTekst turns stored text that may be RTF into trimmed
' plain text. StandaardBreedte gives a default width per column key. The nested classes are
' property bags for company, header, line and hour data; DocUur's properties share names with the
' query's aliases. The caller must bind @nummer, and the query reads the VAT table through the
' _db.Sys prefix.
Imports PrivoNix.Data

Partial Public Class SjabloonAfdrukken

   Implements IAfdrukken, IHuisstijlen



   ''' <summary>
   ''' Only taal 2, 3 or 4 adds a translated description ahead of descr_l1. For taal 3 the fragment
   ''' is NULLIF(LTRIM(RTRIM(a.descr_l3)), N''), so a blank translation falls through to descr_l1.
   ''' Any other taal inserts an empty string, and descr_l1 is the only catalogue text used.
   ''' </summary>
   Private Function UrenSql(taal As Integer) As String
      Dim vertaling As String = If(taal >= 2 AndAlso taal <= 4, String.Format("NULLIF(LTRIM(RTRIM(a.descr_l{0})), N''), ", taal), "")
      ' omschrijving prefers the row's own labor_descr, then the translation, then descr_l1.
      ' toelichting is filled only when fl_printlonglabordescr is set. van and tot become NULL
      ' when both times are midnight. km counts only when transport_type is not 4, and a NULL type
      ' is treated as 4. bedrag adds km_totalsalesprice only when fl_kminvoice is set. For
      ' example, sales 100, fixed transport 10 and km price 5 with the flag give 115. Rows come
      ' back ordered by date, then seq_nr.
      Return String.Format(vbLf & "SELECT l.[date] AS datum, ISNULL(e.name, N'') AS medewerker, COALESCE(NULLIF(l.labor_descr, N''), {0}a.descr_l1, N'') AS omschrijving," &
         vbLf & "       CASE WHEN ISNULL(l.fl_printlonglabordescr, 0) <> 0 THEN ISNULL(CAST(l.labor_descr_long AS nvarchar(max)), N'') ELSE N'' END AS toelichting," &
         vbLf & "       CASE WHEN CAST(l.h_from_1 AS time) = '00:00' AND CAST(l.h_to_1 AS time) = '00:00' THEN NULL ELSE l.h_from_1 END AS van," &
         vbLf & "       CASE WHEN CAST(l.h_from_1 AS time) = '00:00' AND CAST(l.h_to_1 AS time) = '00:00' THEN NULL ELSE l.h_to_1 END AS tot," &
         vbLf & "       ISNULL(l.hours, 0) AS uren, CASE WHEN ISNULL(l.transport_type, 4) <> 4 THEN CAST(ISNULL(l.distance, 0) AS float) ELSE 0 END AS km," &
         vbLf & "       ISNULL(l.totalsalesprice, 0) + ISNULL(l.fixtransport, 0) + CASE WHEN ISNULL(l.fl_kminvoice, 0) <> 0 THEN ISNULL(l.km_totalsalesprice, 0) ELSE 0 END AS bedrag," &
         vbLf & "       ISNULL(l.vatcode, 0) AS vat_code, ISNULL(v.percentage, 0) AS pct" &
         vbLf & "FROM TALTENIX.workdoc_labor AS l" &
         vbLf & "LEFT JOIN TALTENIX.employee AS e ON e.id = l.employee_id" &
         vbLf & "LEFT JOIN TALTENIX.labor AS a ON a.id = l.labor_id" &
         vbLf & "LEFT JOIN {1}vat_code AS v ON v.id = l.vatcode" &
         vbLf & "WHERE l.workdoc_id = @nummer ORDER BY l.[date], l.seq_nr", vertaling, _db.Sys)
   End Function

   ''' <summary>
   ''' A null input becomes an empty string. Text that starts with {\rtf after leading whitespace,
   ''' compared case-insensitively, is converted by RtfNaarTekst. Both plain and converted text are
   ''' trimmed before returning.
   ''' </summary>
   Private Shared Function PlatteTekst(s As String) As String
      Dim tekst As String = If(s, "")
      If tekst.TrimStart().StartsWith("{\rtf", StringComparison.OrdinalIgnoreCase) Then
         tekst = PrivoNix.Data.Afdrukken.SqlVersturen.RtfNaarTekst(tekst)
      End If
      Return tekst.Trim()
   End Function

   ''' <summary>
   ''' Each known column key maps to a fixed width, and any unlisted key falls back to 20. For
   ''' example, "plaats" gives 28 and "omschrijving" gives 20.
   ''' </summary>
   Private Shared Function StandaardBreedte(sleutel As String) As Double
      Dim breedte As Double
      Select Case sleutel
         Case "artikel"
            breedte = 24
         Case "aantal"
            breedte = 15
         Case "eenheid"
            breedte = 13
         Case "eenheidsprijs"
            breedte = 22
         Case "korting"
            breedte = 14
         Case "btw"
            breedte = 13
         Case "totaal"
            breedte = 24
         Case "plaats"
            breedte = 28
         Case "leverdatum"
            breedte = 21
         Case "ref_leverancier"
            breedte = 24
         Case "brutoprijs"
            breedte = 22
         Case Else
            breedte = 20
      End Select
      Return breedte
   End Function


   ''' <summary>
   ''' All company fields start as empty strings, so reading a field that was never set yields ""
   ''' rather than Nothing.
   ''' </summary>
   Friend Class Bedrijf
      Public Property name As String = ""
      Public Property street As String = ""
      Public Property zipcode As String = ""
      Public Property city As String = ""
      Public Property tel As String = ""
      Public Property fax As String = ""
      Public Property email As String = ""
      Public Property website As String = ""
      Public Property vat As String = ""
      Public Property bank1 As String = ""
      Public Property bank2 As String = ""
      Public Property registrationnr As String = ""
      Public Property commer_register As String = ""
      Public Property bic As String = ""
   End Class

   ''' <summary>
   ''' Text fields default to empty strings. The dates are nullable, so a missing date stays Nothing
   ''' instead of becoming a default date.
   ''' </summary>
   Private Class DocKop
      Public Property id As String = ""
      Public Property name As String = ""
      Public Property title As String = ""
      Public Property contact_name As String = ""
      Public Property street As String = ""
      Public Property zipcode As String = ""
      Public Property city As String = ""
      Public Property vat As String = ""
      Public Property language As Integer
      Public Property datum As Date?
      Public Property vervaldag As Date?
      Public Property leverdatum As Date?
      Public Property ref As String = ""
      Public Property ref_cust As String = ""
      Public Property relation_ref As String = ""
      Public Property relation_id As Integer
      Public Property project_id As String = ""
      Public Property project_name As String = ""
      Public Property project_address As String = ""
      Public Property payment_term As String = ""
      Public Property ogm As String = ""
      Public Property customer_discount As Double
      Public Property payment_discount As Double
      Public Property delay As Integer
      Public Property excl As Double
      Public Property incl As Double
      Public Property betaald As Double
      Public Property printed As Boolean
      Public Property bedrijf_id As Integer
      Public Property vat_type As Integer
      Public Property vat_code As Integer
      Public Property country As Integer
      Public Property terugname As Boolean
      Public Property opmerking_kop As String = ""
      Public Property afspraak_van As Date?
      Public Property afspraak_tot As Date?
      Public Property einddatum As Date?
      Public Property werkbeschrijving As String = ""
      Public Property opmerking As String = ""
      Public Property handtekening_naam As String = ""
      Public Property leveranciersnummer As String = ""
      Public Property besteld_door As String = ""
   End Class

   ''' <summary>
   ''' Holds one printable document line. leverdatum is nullable, and the text fields default to
   ''' empty strings.
   ''' </summary>
   Private Class DocLijn
      Public Property call_id As String = ""
      Public Property descr As String = ""
      Public Property quantity As Double
      Public Property unit As String = ""
      Public Property unit_price As Double
      Public Property discount As Double
      Public Property heffing As Double
      Public Property vat_code As Integer
      Public Property pct As Double
      Public Property leverdatum As Date?
      Public Property plaats As String = ""
      Public Property ref_leverancier As String = ""
      Public Property brutoprijs As Double
   End Class

   Partial Private Class DocUur
      ''' <summary>
      ''' datum, van and tot are nullable so they can take the NULL times the query returns for rows
      ''' whose from and to times are both midnight.
      ''' </summary>
      Public Property datum As Date?
      Public Property medewerker As String = ""
      Public Property omschrijving As String = ""
      Public Property toelichting As String = ""
      Public Property van As Date?
      Public Property tot As Date?
   End Class


End Class
