' Builds a Peppol BIS Billing 3.0 UBL 2.1 invoice or credit note as one XML string. It reads an
' invoice, its lines and the related company, customer and VAT-code rows from SQL Server through
' Dapper, and also offers a separate pre-flight check. MaakAsync writes the document top to bottom
' into a single StringBuilder through L, wrapping every row in Rij so that a missing column throws
' and DBNull reads as empty text or zero; text goes through EscapeXML and numbers through CDblS in
' the invariant culture. Totals are computed both in SQL and in code from per-VAT-code rows, and
' their differences surface as PayableRoundingAmount, a correction on the last VAT subtotal and an
' extra rounding line. A payment-discount note is written first as a placeholder and filled in by
' a text replace once the totals are known, and the finished string passes through
' VervangLettertekens; ControleerAsync runs independently and may update the invoice's customer
' reference.
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports PrivoNix.Aankoop
Imports Dapper
Imports Microsoft.Data.SqlClient

Namespace Peppol

    ''' <summary>
    ''' Peppol-conforme UBL 2.1 XML genereren voor een factuur of creditnota,
    ''' rechtstreeks uit Taltenix Erp.
    ''' </summary>
    Public Module UblFactuur

        ''' <summary>
        ''' The numeric values below are compared with the vat_type and type columns and with the
        ''' invoice-type argument, and BtwCategorie, CheckContractorMessageAsync and ControleerAsync
        ''' group them into cases. cftblInvoice is the document_nr filter for fixed_texts.
        ''' ProgrammaTaal is fixed at 1, so every Res call that passes it picks the first text of an
        ''' entry and CodeOmschrijvingAsync reads column descr_l1.
        ''' </summary>
        Const C_INVOICE_CREDIT As Integer = 2
        Const C_CDCOUNTRYCODE As Integer = 9
        Const cftblInvoice As Integer = 0
        Const C_VAT_UNKNOWN As Integer = 1
        Const C_VAT_NORMAL As Integer = 2
        Const C_VAT_CONTRACTOR As Integer = 3
        Const C_VAT_NONE As Integer = 4
        Const C_VAT_INTRAEC As Integer = 5
        Const C_VAT_EXTRAEC As Integer = 6
        Const C_VAT_IN_DEMAND As Integer = 7
        Const C_VAT_50_RECUPERATION As Integer = 8
        Const C_VAT_0_RECUPERATION As Integer = 9
        Const C_VAT_INTRA_SERVICES As Integer = 10
        Const C_VAT_INTRA_GOODS As Integer = 11
        Const C_VAT_NO_DUTY As Integer = 12
        Const C_VAT_ICL_GOODS As Integer = 14
        Const C_VAT_ICL_FABRICATION_SALARY As Integer = 15
        Const C_VAT_ICL_MOUNTING As Integer = 16
        Const C_VAT_ICL_DISTANCE As Integer = 17
        Const C_VAT_ICL_SERVICES As Integer = 18
        Const C_VAT_ICL_TRIANGLE_ABC As Integer = 19
        Const C_VAT_ICL_B2B_SERVICES As Integer = 20
        Const ProgrammaTaal As Integer = 1

        ''' <summary>
        ''' Invariant formats every number and date written into XML elements, so decimals always
        ''' use a point. NL (nl-BE) formats the readable note texts and the text round-trip of
        ''' VbTekst and CSDbl, where decimals use a comma.
        ''' </summary>
        Private ReadOnly Invariant As CultureInfo = CultureInfo.InvariantCulture
        Private ReadOnly NL As CultureInfo = CultureInfo.GetCultureInfo("nl-BE")
        ''' <summary>
        ''' NulDatum stands in for a missing date, both for the start of two-decimal rounding and
        ''' for an invoice without a creation timestamp.
        ''' </summary>
        Private ReadOnly NulDatum As New DateTime(1899, 12, 30)

        ' Vertalingen van de resString-calls uit de Delphi-bron.
        Private ReadOnly ResTeksten As New Dictionary(Of Integer, String()) From {
            {4232, New String() {"BTW verlegd", "Autoliquidation", "VAT shifted"}},
            {4825, New String() {"Geen factuurlijnen aanwezig.", "Lignes de factures pas présentes", "No invoice lines present"}},
            {4826, New String() {"BTWtype |1 moet BTW% |2 hebben.", "Type TVA |1 serait être type TVA |2", "VAT type |1 must be VAT type |2"}},
            {4827, New String() {"Extracommunautaire goederen of diensten", "Biens et services extracommunautaires", "Extra-community goods and services"}},
            {4828, New String() {"Intracommunautaire goederen", "Biens intracommunautaires", "Intra-community goods"}},
            {5169, New String() {"Niet-recupereerbare btw conform artikel 45 §2 WBTW.", "TVA non récupérable conformément à l'article 45 §2 du Code de la TVA.", "Non-recoverable VAT in accordance with Article 45 §2 of the VAT Code."}},
            {5172, New String() {"Bij betaling binnen |1 mag de kredietbeperking in mindering gebracht worden.", "En cas de paiement dans un délai de |1, la limitation de crédit peut être déduite.", "For payments within |1, the credit restriction may be deducted."}},
            {5196, New String() {"In geval van betaling binnen |1 dagen is |2 % betalingskorting van toepassing en het te betalen bedrag = € |3.", "En cas de paiement dans les |1 jours, une remise de |2 % s'applique et le montant à payer est de € |3.", "If payment is made within |1 days, a |2 % payment discount applies and the amount payable is € |3."}},
            {5197, New String() {"Bij laattijdige betaling vervalt deze korting en is het verschuldigde bedrag € |1.", "En cas de retard de paiement, cette réduction est annulée et le montant dû s'élève à |1 €.", "In the event of late payment, this discount will lapse and the amount due will be |1 €."}}
        }

#Region "Heldere functiebenamingen voor frequente samengestelde elementen."

        ''' <summary>
        ''' BTW-categorie element.
        ''' </summary>
        ''' <param name="sb">Doel van de XML</param>
        ''' <param name="btwType">VAT type waarde</param>
        ''' <param name="pct">VAT percentage waarde</param>
        ''' <param name="metReden">Moet er een TaxExemptionReason toegevoegd worden?</param>
        Private Sub BtwCategorie(sb As StringBuilder, btwType As Integer, pct As Double, metReden As Boolean)
            ' Writes only the ID and Percent children (and optionally a reason) of a tax category;
            ' the caller writes the surrounding TaxCategory or ClassifiedTaxCategory and the
            ' TaxScheme. For the ordinary types the category depends on the rate: type 2 at 21
            ' gives S with 21.00, and at 0 gives Z with 0.00. A type that matches no case, such as
            ' 0 or 13, writes nothing. metReden is True for allowances and tax subtotals and False
            ' on invoice lines.
            Select Case btwType
                Case C_VAT_UNKNOWN, C_VAT_NORMAL, C_VAT_NONE, C_VAT_IN_DEMAND, C_VAT_50_RECUPERATION, C_VAT_0_RECUPERATION
                    L(sb, If(pct = 0, "         <cbc:ID>Z</cbc:ID>", "         <cbc:ID>S</cbc:ID>"))
                    L(sb, "         <cbc:Percent>" & CDblS(pct, 2) & "</cbc:Percent>")
                Case C_VAT_CONTRACTOR, C_VAT_INTRAEC, C_VAT_INTRA_SERVICES, C_VAT_ICL_FABRICATION_SALARY,
                     C_VAT_ICL_MOUNTING, C_VAT_ICL_DISTANCE, C_VAT_ICL_SERVICES, C_VAT_ICL_TRIANGLE_ABC,
                     C_VAT_ICL_B2B_SERVICES
                    ' Reverse-charge group: category AE, with the 4232 text as reason when asked.
                    ' The percentage is written as stored on the VAT code.
                    L(sb, "         <cbc:ID>AE</cbc:ID>")

                    L(sb, "         <cbc:Percent>" & CDblS(pct, 2) & "</cbc:Percent>")
                    If metReden Then L(sb, "         <cbc:TaxExemptionReason>" & Res(4232, ProgrammaTaal) & "</cbc:TaxExemptionReason>")
                Case C_VAT_EXTRAEC
                    L(sb, "         <cbc:ID>G</cbc:ID>")
                    L(sb, "         <cbc:Percent>" & CDblS(pct, 2) & "</cbc:Percent>")
                    If metReden Then L(sb, "         <cbc:TaxExemptionReason>" & Res(4827, ProgrammaTaal) & "</cbc:TaxExemptionReason>")

                Case C_VAT_INTRA_GOODS, C_VAT_ICL_GOODS
                    L(sb, "         <cbc:ID>K</cbc:ID>")
                    L(sb, "         <cbc:Percent>" & CDblS(pct, 2) & "</cbc:Percent>")
                    If metReden Then L(sb, "         <cbc:TaxExemptionReason>" & Res(4828, ProgrammaTaal) & "</cbc:TaxExemptionReason>")

                Case C_VAT_NO_DUTY
                    L(sb, "         <cbc:ID>E</cbc:ID>")
                    L(sb, "         <cbc:Percent>" & CDblS(pct, 2) & "</cbc:Percent>")
            End Select
        End Sub

        ''' <summary>
        ''' Res-vertalingsfunctie. Vervangt indien nodig |1, |2 ... door opgegeven strings
        ''' </summary>
        ''' <param name="id">Tekst-id</param>
        ''' <param name="taal">Taal van het resultaat</param>
        ''' <param name="plaatshouders">Te vervangen plaatshouders</param>
        ''' <returns></returns>
        Private Function Res(id As Integer, taal As Integer, ParamArray plaatshouders As String()) As String
            ' Looks the id up in ResTeksten, so an id without an entry throws
            ' KeyNotFoundException. Language 2 picks the second text, 3 the third, and any other
            ' value, 1 and 4 included, the first. Placeholders are numbered from 1: Res(5172, 1,
            ' "30") yields "Bij betaling binnen 30 mag de kredietbeperking in mindering gebracht
            ' worden.". Placeholders without a matching argument stay in the text, and surplus
            ' arguments are ignored.
            Dim teksten As String() = ResTeksten(id)
            Dim taalIndex As Integer
            Select Case taal
                Case 3
                    taalIndex = 2
                Case 2
                    taalIndex = 1
                Case Else
                    taalIndex = 0
            End Select
            ' A literal CRLF token in a stored text becomes a real line break before the
            ' placeholders are filled in, so arguments that contain that token keep it as written.
            Dim tekst As String = teksten(taalIndex).Replace("CRLF", vbCrLf)

            For i = 0 To plaatshouders.Length - 1
                tekst = tekst.Replace("|" & (i + 1).ToString(Invariant), plaatshouders(i))
            Next

            Return tekst
        End Function

#End Region

        ''' <summary>
        ''' Vervangt tekens die de ontvangende software niet correct verwerkt.
        ''' </summary>
        ''' <param name="xml"></param>
        ''' <returns></returns>
        Public Function VervangTekens(xml As String) As String
            ' Escapes only the ampersand, then applies the same character substitutions as the
            ' final pass of MaakAsync; empty or Nothing input returns an empty string. Pass
            ' unescaped text: input that already holds entities has them escaped again, "&amp;"
            ' becoming "&amp;amp;".
            If String.IsNullOrEmpty(xml) Then Return ""

            Return VervangLettertekens(xml.Replace("&", "&amp;"))
        End Function

        ''' <summary>
        ''' Runs over the whole generated document as the last step of MaakAsync, after all
        ''' escaping. Each Replace reaches every occurrence in turn, so these substitutions also
        ''' apply to names, descriptions and notes taken from the database.
        ''' </summary>
        Private Function VervangLettertekens(xml As String) As String
            If String.IsNullOrEmpty(xml) Then Return ""

            xml = xml.Replace("Â", "Ã‚")
            xml = xml.Replace("Ê", "ÃŠ")
            xml = xml.Replace("Î", "ÃŽ")
            xml = xml.Replace("Ô", "Ã" & ChrW(&H201D))
            xml = xml.Replace("Û", "Ã›")
            xml = xml.Replace("â", "Ã¢")
            xml = xml.Replace("ê", "Ãª")
            xml = xml.Replace("î", "Ã®")
            xml = xml.Replace("ô", "Ã´")
            xml = xml.Replace("û", "Ã»")
            xml = xml.Replace("°", "Â°")
            ' The ellipsis character becomes three full stops and the micro sign becomes the word
            ' MICRO, which lengthens the text.
            xml = xml.Replace("…", "...")
            xml = xml.Replace("µ", "MICRO")

            ' Every question mark in the document becomes a space, including those in free text
            ' such as notes and descriptions. The markup that MaakAsync writes itself contains no
            ' question mark, so the element structure is unaffected.
            xml = xml.Replace("?", " ")
            xml = xml.Replace("Μ", " ")

            Return xml
        End Function

        ''' <summary>
        ''' The ampersand is replaced first so that the entities produced by the later replacements
        ''' are not escaped again: "A&amp;B &lt;x&gt;" becomes "A&amp;amp;B &amp;lt;x&amp;gt;".
        ''' Quotes are escaped too, which lets the result sit inside the filename attribute values.
        ''' A Nothing argument throws, but Rij.Tekst never returns Nothing.
        ''' </summary>
        Private Function EscapeXML(s As String) As String
            Return s.Replace("&", "&amp;").Replace("<", "&lt;").Replace(">", "&gt;").Replace("""", "&quot;").Replace("'", "&apos;")
        End Function

        ''' <summary>
        ''' Reads any file, not only a PDF, and returns its Base64 text for an
        ''' EmbeddedDocumentBinaryObject. A blank path, a missing file or any read error gives an
        ''' empty string, so no exception reaches MaakAsync and the element is still written, only
        ''' without content.
        ''' </summary>
        Private Function ConvertPDFToBase64(pad As String) As String
            Try
                If String.IsNullOrEmpty(pad) OrElse Not File.Exists(pad) Then Return ""
                Dim bytes = File.ReadAllBytes(pad)
                Return Convert.ToBase64String(bytes)
            Catch
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' Veronderstel een juiste bestandsextensie doorgegeven.
        ''' </summary>
        ''' <param name="bestand"></param>
        ''' <returns></returns>
        Private Function GetMimeType(bestand As String) As String

            ' Takes the text after the last dot, in lower case, so "Plan.PDF" gives
            ' application/pdf. A name without a dot is compared whole and normally ends in the
            ' octet-stream default. MaakAsync calls this only with a non-empty file name.
            Select Case bestand.Substring(bestand.LastIndexOf("."c) + 1).ToLowerInvariant()
                Case "pdf"
                    Return "application/pdf"
                Case "jpg", "jpeg"
                    Return "image/jpeg"
                Case "png"
                    Return "image/png"
                Case "txt"
                    Return "text/csv"
                Case "xml"
                    Return "text/xml"
                Case "doc"
                    Return "text/csv"
                Case "docx"
                    Return "text/csv"
                Case "xls"
                    Return "application/vnd.ms-excel"
                Case "xlsx"
                    Return "application/vnd.openxmlformats-officedocument.spreadsheetml.sheet"
                Case Else
                    Return "application/octet-stream"
            End Select
        End Function

#Region "FileSystem-functies"

        ''' <summary>
        ''' Returns the folder part of a path split on the last back or forward slash:
        ''' "C:\docs\a.pdf" gives "C:\docs". A file directly under a drive root keeps the separator,
        ''' so "C:\a.pdf" gives "C:\" and the root stays a valid path. A path without a separator
        ''' gives an empty string.
        ''' </summary>
        Private Function ParentFolderName(pad As String) As String
            Dim pos As Integer = pad.LastIndexOfAny({"\"c, "/"c})
            If pos < 0 Then Return ""
            If pos = 2 AndAlso pad(1) = ":"c Then Return pad.Substring(0, 3)
            Return pad.Substring(0, pos)
        End Function

        Private Function FileName(pad As String) As String
            ' Everything after the last slash. Without a slash LastIndexOfAny returns -1 and the
            ' whole string is the file name, so "a.pdf" stays "a.pdf".
            Return pad.Substring(pad.LastIndexOfAny({"\"c, "/"c}) + 1)
        End Function

        Private Function GetFullPathFromVariablePath(pad As String) As String
            ' Expands at most one %NAME% variable, the first pair of percent signs, and always
            ' ends the result with a backslash. Example: "%APPDATA%\Bijlagen" becomes the value of
            ' APPDATA followed by "\Bijlagen\". Any text in front of the opening percent sign is
            ' dropped. An undefined variable yields Nothing, which the & operator treats as empty,
            ' leaving "\Bijlagen\".
            Dim varOpen As Integer = pad.IndexOf("%"c)

            If varOpen >= 0 Then
                Dim varSluit As Integer = pad.IndexOf("%"c, varOpen + 1)

                ' Without a closing percent sign the path is returned as it is, apart from the
                ' trailing backslash.
                If varSluit > 0 Then
                    Return IncludeTrailingPathDelimiter(Environment.GetEnvironmentVariable(pad.Substring(varOpen + 1, varSluit - varOpen - 1)) & pad.Substring(varSluit + 1))
                End If
            End If

            Return IncludeTrailingPathDelimiter(pad)
        End Function

        ''' <summary>
        ''' Adds a backslash unless the path already ends with one. An empty path stays empty, so no
        ''' root-relative "\" appears. A path ending in a forward slash still receives a backslash.
        ''' </summary>
        Private Function IncludeTrailingPathDelimiter(pad As String) As String
            If pad.Length > 0 AndAlso Not pad.EndsWith("\") Then
                Return pad & "\"
            Else
                Return pad
            End If
        End Function

        ''' <summary>
        ''' Trims spaces with the module's Trim, then ensures one trailing backslash. Blank input
        ''' returns an empty string, so MaakAsync then uses the bare file name, which is resolved
        ''' against the working directory.
        ''' </summary>
        Private Function AppendBackSlash(pad As String) As String
            pad = Trim(pad)
            If pad = "" Then Return ""

            If pad.EndsWith("\") Then Return pad
            Return pad & "\"
        End Function

#End Region

#Region "Conversies en formattering"

        ''' <summary>
        ''' Shadows the Visual Basic Trim inside this module and removes only the space character;
        ''' tabs and line breaks at either end stay. Every Trim call in the module uses this one,
        ''' those in Cne and CSDbl included.
        ''' </summary>
        Private Function Trim(s As String) As String
            Return s.Trim(" "c)
        End Function

        ''' <summary>
        ''' Drops the first two characters and keeps the postal zone of a zipcode value whose first
        ''' two characters serve as the country code: "BE1000" gives "1000". A value of two
        ''' characters or fewer gives an empty string.
        ''' </summary>
        Private Function Mid3(s As String) As String
            If s.Length <= 2 Then Return ""
            Return s.Substring(2)
        End Function

        ''' <summary>
        ''' The first two characters, used as the country code: "BE1000" gives "BE". Shorter values
        ''' are returned whole.
        ''' </summary>
        Private Function Left2(s As String) As String
            If s.Length <= 2 Then Return s
            Return s.Substring(0, 2)
        End Function

        ''' <summary>
        ''' Limits an item name to 25 characters when the line has no call_id.
        ''' </summary>
        Private Function Left25(s As String) As String
            If s.Length <= 25 Then Return s
            Return s.Substring(0, 25)
        End Function

        ''' <summary>
        ''' Rondt af op het opgegeven aantal decimalen, halve waarden van nul weg.
        ''' </summary>
        ''' <param name="x"></param>
        ''' <param name="decimalen"></param>
        ''' <returns></returns>
        Private Function Fmt(x As Double, decimalen As Integer) As Decimal
            ' Converts to Decimal before rounding so that the midpoint test sees the decimal
            ' value: 2.345 rounds to 2.35 and -2.345 to -2.35. NaN, infinities and doubles outside
            ' the Decimal range make CDec throw OverflowException. CDblS, Afr2 and CCurS2 all
            ' build on this.
            Return Math.Round(CDec(x), decimalen, MidpointRounding.AwayFromZero)
        End Function

        ''' <summary>
        ''' Afgeronde waarde als tekst in de invariante cultuur.
        ''' </summary>
        ''' <param name="x"></param>
        ''' <param name="decimalen"></param>
        ''' <returns></returns>
        Private Function CDblS(x As Double, decimalen As Integer) As String
            ' Builds a pattern with exactly the requested number of decimals, "0.00" for 2 or
            ' "0.000000" for 6. So 21 becomes "21.00" and 1234.5 becomes "1234.50", without
            ' grouping separators, as the XML amounts need.
            Return Fmt(x, decimalen).ToString("0." & New String("0"c, decimalen), Invariant)
        End Function

#End Region

#Region "Rounding"

        ''' <summary>Afronden op 2 decimalen.</summary>
        ''' <param name="x"></param>
        ''' <returns></returns>
        Private Function Afr2(x As Double) As Double
            ' Rounds through Decimal and back, so the result is the double nearest to the
            ' two-decimal value and can take part in further arithmetic.
            Return CDbl(Fmt(x, 2))
        End Function

        ''' <summary>
        ''' Afronden op 2 decimalen, gebruikt bij het optellen tot een totaal.
        ''' </summary>
        ''' <param name="x"></param>
        ''' <returns></returns>
        Private Function RoundToValue2(x As Double) As Double
            ' Gives the same result as Afr2; used where rounded line amounts and discount amounts
            ' are accumulated.
            Return Afr2(x)
        End Function

        ''' <summary>
        ''' Formats an amount for the payment note with nl-BE grouping and a decimal comma: 1234.5
        ''' gives "1.234,50".
        ''' </summary>
        Private Function CCurS2(x As Double) As String
            Return Fmt(x, 2).ToString("#,##0.00", NL)
        End Function

        ''' <summary>
        ''' Rondt af op 4 decimalen, halve waarden naar even.
        ''' </summary>
        ''' <param name="x"></param>
        ''' <returns></returns>
        Private Function Cur(x As Double) As Decimal
            ' Rounds to four decimals with ties to even: 0.12345 becomes 0.1234 and 0.12355
            ' becomes 0.1236. The Decimal result lets LineTotal and LineSum be compared exactly.
            Return Math.Round(CDec(x), 4, MidpointRounding.ToEven)
        End Function

        ''' <summary>
        ''' Rondt af op 2 decimalen, halve centen naar boven.
        ''' </summary>
        ''' <param name="x"></param>
        ''' <returns></returns>
        Private Function RoundDouble(x As Double) As Double
            ' Rounds to four decimals first, then adds half a cent and takes Int, which floors. So
            ' 1.005 becomes 1.01, but -1.005 becomes -1.00 because the floor moves towards minus
            ' infinity. Used for the paid amount that PayableAmount subtracts.
            Return CDbl(Int(Cur(x) * 100 + 0.5D) / 100)
        End Function

        ''' <summary>
        ''' Getal als tekst volgens de NL-cultuur.
        ''' </summary>
        ''' <param name="x"></param>
        ''' <returns></returns>
        Private Function VbCStr(x As Double) As String
            ' Gives up to 15 significant digits with a decimal comma and no grouping: 2.5 gives
            ' "2,5" and 30 gives "30". CSDbl reads this form back.
            Return x.ToString("G15", NL)
        End Function

        ''' <summary>
        ''' Parses nl-BE text, the counterpart of VbCStr and VbTekst: "2,5" gives 2.5. Blank text or
        ''' a lone minus sign gives 0, and other non-numeric text throws FormatException. A point
        ''' counts as a thousands separator in this culture, so "2.5" gives 25.
        ''' </summary>
        Private Function CSDbl(s As String) As Double
            If Trim(s) = "" OrElse Trim(s) = "-" Then Return 0

            Return Double.Parse(s, NL)
        End Function

        ''' <summary>
        ''' Nothing and DBNull give an empty string. Any other value is formatted by VbTekst and
        ''' trimmed of spaces, so a number comes out with a decimal comma.
        ''' </summary>
        Private Function Cne(v As Object) As String
            If v Is Nothing OrElse TypeOf v Is DBNull Then Return ""

            Return Trim(VbTekst(v))
        End Function

        ''' <summary>
        ''' Nothing and DBNull give 0, so a scalar query that finds no row counts as 0. Numeric
        ''' types convert directly, and a string is parsed with the invariant culture.
        ''' </summary>
        Private Function Getal(v As Object) As Double
            If v Is Nothing OrElse TypeOf v Is DBNull Then Return 0
            Return Convert.ToDouble(v, Invariant)
        End Function

#End Region

#Region "Tekstvariabelen"

        ''' <summary>
        ''' Zet een databasewaarde om naar tekst volgens de NL-cultuur.
        ''' </summary>
        ''' <param name="v"></param>
        ''' <returns></returns>
        Private Function VbTekst(v As Object) As String
            ' Doubles and Singles go through VbCStr and keep up to 15 significant digits with a
            ' comma, and Booleans become "True" or "False". Everything else, Decimal and Date
            ' included, uses Convert.ToString with nl-BE, so decimals also get a comma and dates
            ' the nl-BE default form.
            If TypeOf v Is Double Then
                Return VbCStr(CDbl(v))
            ElseIf TypeOf v Is Single Then
                Return VbCStr(CSng(v))
            ElseIf TypeOf v Is Boolean Then
                Return If(CBool(v), "True", "False")
            Else
                Return Convert.ToString(v, NL)
            End If
        End Function

        ''' <summary>
        ''' Datum als yyyy-MM-dd
        ''' </summary>
        ''' <param name="r"></param>
        ''' <param name="kolom"></param>
        ''' <returns></returns>
        Private Function Dag(r As Rij, kolom As String) As String
            ' Formats a date column as yyyy-MM-dd for the UBL date elements. A null column throws
            ' InvalidOperationException and aborts MaakAsync. So date, date_expiration (invoices
            ' only) and date_end (intra-community goods only) must be filled for the documents
            ' that use them.
            Dim v As Date? = r.Datum(kolom)

            If v Is Nothing Then Throw New InvalidOperationException($"UBL: {kolom} van de factuur is leeg (TALTENIX stopt hier met 'Invalid use of Null').")

            Return v.Value.ToString("yyyy-MM-dd", Invariant)
        End Function

        ''' <summary>
        ''' Every line written through L ends with CRLF, and the placeholder search in MaakAsync
        ''' relies on this exact line break.
        ''' </summary>
        Private Sub L(sb As StringBuilder, s As String)
            sb.Append(s).Append(vbCrLf)
        End Sub

        ''' <summary>
        ''' Copy of one Dapper result row; Dapper's dynamic rows expose IDictionary(Of String,
        ''' Object). Keys compare case-insensitively, so "subtotal" finds a column aliased subTotal.
        ''' A Nothing source, as QueryFirstOrDefaultAsync returns when no row matches, or any
        ''' non-dictionary object gives an empty row whose Bestaat is False.
        ''' </summary>
        Private Class Rij
            ''' <summary>
            ''' Column values keyed by name without regard to case; DBNull is kept here and only
            ''' turned into Nothing when read.
            ''' </summary>
            Private ReadOnly _v As Dictionary(Of String, Object)

            Sub New(bron As Object)
                _v = New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

                Dim dict As IDictionary(Of String, Object) = TryCast(bron, IDictionary(Of String, Object))
                If dict IsNot Nothing Then
                    For Each kv As KeyValuePair(Of String, Object) In dict
                        _v(kv.Key) = kv.Value
                    Next
                End If
            End Sub

            ''' <summary>
            ''' True when at least one column was copied. Callers test it before reading, because
            ''' every reader throws on an empty row.
            ''' </summary>
            Public ReadOnly Property Bestaat As Boolean
                Get
                    Return _v.Count > 0
                End Get

            End Property

            ''' <summary>
            ''' Reading a column the row does not contain throws InvalidOperationException instead
            ''' of returning empty, so a renamed or misspelled column stops the build. DBNull
            ''' becomes Nothing for the readers below.
            ''' </summary>
            Private Function Waarde(kolom As String) As Object
                Dim v As Object = Nothing
                If Not _v.TryGetValue(kolom, v) Then
                    Throw New InvalidOperationException($"UBL: kolom {kolom} bestaat niet.")
                End If

                If TypeOf v Is DBNull Then Return Nothing
                Return v
            End Function

            ''' <summary>
            ''' True for a column that exists and holds NULL.
            ''' </summary>
            Public Function IsNull(kolom As String) As Boolean
                Return Waarde(kolom) Is Nothing
            End Function

            ''' <summary>
            ''' Empty string for NULL, otherwise the trimmed nl-BE text from Cne.
            ''' </summary>
            Public Function Tekst(kolom As String) As String
                Return Cne(Waarde(kolom))
            End Function

            ''' <summary>
            ''' Returns "0" for NULL instead of an empty string, and otherwise the untrimmed nl-BE
            ''' text; used for the supplier city and the payment term.
            ''' </summary>
            Public Function GetTextOrZero(kolom As String) As String
                Dim v As Object = Waarde(kolom)
                Return If(v Is Nothing, "0", VbTekst(v))
            End Function

            ''' <summary>
            ''' Qualified call to the module-level Getal, so NULL gives 0.
            ''' </summary>
            Public Function Getal(kolom As String) As Double
                Return UblFactuur.Getal(Waarde(kolom))
            End Function

            ''' <summary>
            ''' Nothing for NULL. Other values go through CDate, so a value that is not a date
            ''' throws InvalidCastException.
            ''' </summary>
            Public Function Datum(kolom As String) As Date?
                Dim v As Object = Waarde(kolom)

                If v Is Nothing Then Return Nothing

                Return CDate(v)
            End Function

        End Class

#End Region

        ''' <summary>
        '''     Return factuur of creditnota UBL 2.1 XML
        ''' </summary>
        ''' <param name="Connection">DB-connectie</param>
        ''' <param name="SystemPrefix">Schemaprefix van de systeemtabellen</param>
        ''' <param name="InvoiceId">Referentie</param>
        ''' <param name="InvoiceType">Creditnota = 2, anders factuur</param>
        ''' <param name="PdfPath">Locatie van de PDF op schijf</param>
        ''' <param name="zonderBijlagen">Geen PDF en bijlagen opnemen</param>
        ''' <returns></returns>
        Public Async Function MaakAsync(Connection As SqlConnection, SystemPrefix As String, InvoiceId As String, InvoiceType As Integer, PdfPath As String, Optional zonderBijlagen As Boolean = False) As Task(Of String)
            ' Anonymous parameter object that every invoice and invoice_line query reuses; Dapper
            ' binds its properties to @id and @type.
            Dim invoice = New With {.id = InvoiceId, .type = InvoiceType}
            ' Only the presence of a path decides whether the PDF reference is written;
            ' ConvertPDFToBase64 reads the file itself later.
            Dim hdPdfAttachment As Boolean = Not String.IsNullOrEmpty(PdfPath)
            Dim invoiceCompanyNaam, invoiceCompanyStraat, invoiceCompanyPostnummer, CompanyCity,
                invoiceCompanyLand, invoiceCompanyBTWNummer, invoiceCompanyIBAN As String
            Dim taal As Integer
            Dim afrondenVanaf As Date

            Dim VatPercentCache As New Dictionary(Of Integer, Double)
            Dim systeem As Rij
            Dim sb As New StringBuilder
            '
            ' Haal gegevens op uit factuur in taltenix voor UBL
            '
            invoiceCompanyNaam = ""
            invoiceCompanyStraat = ""
            invoiceCompanyPostnummer = ""
            CompanyCity = ""
            invoiceCompanyLand = ""
            invoiceCompanyBTWNummer = ""
            invoiceCompanyIBAN = ""
            ' Until the company row is read, every supplier field is empty and the rounding start
            ' is the earliest date. If no company row exists, the supplier elements are still
            ' written, only without text.
            afrondenVanaf = NulDatum

            ' Bedrijfsgegevens
            Dim pSystemRow = Await Connection.QueryFirstOrDefaultAsync("SELECT * FROM TALTENIX.[system]")

            systeem = New Rij(pSystemRow)

            Dim factuurbedrijfId As Integer = 0
            ' With several invoicing companies switched on, the invoice's invoice_company picks
            ' the supplier. A NULL or missing value gives 0 and falls back to the system row.
            If systeem.Bestaat AndAlso systeem.Getal("fl_multiple_invoices") <> 0.0 Then
                factuurbedrijfId = CInt(Getal(Await Connection.ExecuteScalarAsync("SELECT invoice_company FROM TALTENIX.invoice WHERE id = @id AND type = @type", invoice)))
            End If

            Dim invoiceInvoiceCompanysRow As Rij
            If factuurbedrijfId = 0 Then
                invoiceInvoiceCompanysRow = systeem
            Else
                invoiceInvoiceCompanysRow = New Rij(Await Connection.QueryFirstOrDefaultAsync("SELECT * FROM TALTENIX.invoice_companies WHERE id = @id",
                                                     New With {.id = factuurbedrijfId}))
            End If
            If invoiceInvoiceCompanysRow.Bestaat Then
                invoiceCompanyNaam = invoiceInvoiceCompanysRow.Tekst("name")
                invoiceCompanyStraat = invoiceInvoiceCompanysRow.Tekst("street")
                ' The postal zone drops the first two characters of zipcode. The country comes
                ' from code table C_CDCOUNTRYCODE and not from that prefix, and a missing
                ' description leaves IdentificationCode empty. The city is read through
                ' GetTextOrZero, so a NULL city is written as "0".
                invoiceCompanyPostnummer = Mid3(invoiceInvoiceCompanysRow.Tekst("zipcode"))
                CompanyCity = invoiceInvoiceCompanysRow.GetTextOrZero("city")
                invoiceCompanyLand = Cne(Await CodeOmschrijvingAsync(Connection, SystemPrefix, C_CDCOUNTRYCODE, CInt(invoiceInvoiceCompanysRow.Getal("country"))))
                ' Dots and spaces are stripped from the VAT number and the IBAN, so "BE
                ' 0123.456.789" becomes "BE0123456789". The cleaned VAT number serves as the
                ' supplier EndpointID and as both supplier CompanyIDs.
                invoiceCompanyBTWNummer = invoiceInvoiceCompanysRow.Tekst("vat").Replace(".", "").Replace(" ", "")
                invoiceCompanyIBAN = invoiceInvoiceCompanysRow.Tekst("bankrelation1").Replace(".", "").Replace(" ", "")
            End If

            Dim bic As String = ""
            ' The BIC comes from the settings table under a key derived from the IBAN, and a blank
            ' key skips the query. A value that Betaalbestand.BicGeldig rejects is cleared, and an
            ' empty bic leaves FinancialInstitutionBranch out of PaymentMeans.
            Dim bicSettingKey As String = Betaalbestand.BicSleutel(invoiceCompanyIBAN)
            If bicSettingKey <> "" Then
                bic = Await Connection.ExecuteScalarAsync(Of String)("SELECT setting_value FROM TALTENIX.settings WHERE setting_key = @bicSleutel", New With {.bicSleutel = bicSettingKey})
                bic = Betaalbestand.NormaalIban(bic)
                If Betaalbestand.BicGeldig(bic) = False Then bic = ""
            End If

            Dim afronden2Decimalen As Boolean
            If systeem.Bestaat Then
                ' Two-decimal line rounding is on when the flag is non-zero. A NULL start date
                ' becomes NulDatum, so the rule then applies to invoices of any creation date; the
                ' comparison happens where the VAT-code query is chosen.
                afronden2Decimalen = systeem.Getal("fl_invoice_roundTo2Decimals") <> 0.0
                Dim roundTo2DecimalsDtRaw As Nullable(Of Date) = systeem.Datum("dt_invoice_roundTo2Decimals")
                afrondenVanaf = If(roundTo2DecimalsDtRaw, NulDatum)
            End If

            Dim invoicesRow As Rij
            '
            ' Bouw XML
            '
            ' XML-root
            If InvoiceType = C_INVOICE_CREDIT Then
                L(sb, "<CreditNote")

                L(sb, "  xmlns=""urn:oasis:names:specification:ubl:schema:xsd:CreditNote-2""")
            Else
                L(sb, "<Invoice")
                L(sb, "  xmlns=""urn:oasis:names:specification:ubl:schema:xsd:Invoice-2""")
            End If

            L(sb, "  xmlns:cbc=""urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2""")
            L(sb, "  xmlns:cac=""urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2""")
            L(sb, "  xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance""")
            L(sb, ">")

            ' If the invoice does not exist, everything up to the closing tag is skipped and
            ' LineTotal and LineSum both stay 0, so the result is an empty root element instead of
            ' an error.
            invoicesRow = New Rij(Await Connection.QueryFirstOrDefaultAsync("SELECT * FROM TALTENIX.invoice WHERE id = @id AND type = @type", invoice))

            ' These values carry over from the header block to the rounding line after it.
            ' LineTotal is the expected sum of line amounts and LineSum the sum actually written.
            ' LastSequenceNr is the last written seq_nr, and the RoundingVat values hold the
            ' category of the last VAT code.
            Dim LineTotal As Decimal = 0
            Dim LineSum As Decimal = 0
            Dim LastSequenceNr As Integer = 0
            Dim RoundingVatPercent As Double = 0
            Dim RoundingVatType As Integer = 0

            If invoicesRow.Bestaat Then
                L(sb, "<cbc:CustomizationID>urn:cen.eu:en16931:2017#compliant#urn:fdc:peppol.eu:2017:poacc:billing:3.0</cbc:CustomizationID>")
                L(sb, "<cbc:ProfileID>urn:fdc:peppol.eu:2017:poacc:billing:01:1.0</cbc:ProfileID>")
                L(sb, "<cbc:ID>" & EscapeXML(invoicesRow.Tekst("id")) & "</cbc:ID>")
                L(sb, "<cbc:IssueDate>" & Dag(invoicesRow, "date") & "</cbc:IssueDate>")

                Dim vatRedenbtwType As String = ""
                Dim vatRedenFixedText As String = ""
                Dim vatRedenIntraFixedText As String = ""
                Dim vatRedenINtra6percFixedText As String = ""
                ' The invoice language picks only the fixed texts that CheckContractorMessageAsync
                ' fetches; the Res texts and the co-contractor text below use ProgrammaTaal.
                taal = CInt(invoicesRow.Getal("language"))

                ' A credit note gets type code 381 and no DueDate. An invoice needs
                ' date_expiration, or Dag throws.
                If InvoiceType = C_INVOICE_CREDIT Then
                    L(sb, "<cbc:CreditNoteTypeCode>381</cbc:CreditNoteTypeCode>")
                Else
                    L(sb, "<cbc:DueDate>" & Dag(invoicesRow, "date_expiration") & "</cbc:DueDate>")
                    L(sb, "<cbc:InvoiceTypeCode>380</cbc:InvoiceTypeCode>") ' 380 = Commercial Invoice, 381 = Credit note
                End If
                ' The header VAT type picks the note: the co-contractor fixed text, text 5169 for
                ' both recuperation types, or, for every other type, the fixed texts for whichever
                ' kinds of lines the invoice contains.
                Select Case CInt(invoicesRow.Getal("vat_type"))
                    Case C_VAT_CONTRACTOR
                        vatRedenbtwType = Cne(Await Connection.ExecuteScalarAsync(
                            "SELECT text FROM TALTENIX.fixed_texts WHERE document_nr = @doc AND [language] = @taal AND keyText = 'cocontractor'",
                            New With {
                                .doc = cftblInvoice,
                                .taal = ProgrammaTaal
                            }))
                    Case C_VAT_50_RECUPERATION, C_VAT_0_RECUPERATION
                        vatRedenbtwType = Res(5169, ProgrammaTaal)
                    Case Else
                        vatRedenFixedText = Await CheckContractorMessageAsync(Connection, invoicesRow.Tekst("id"), InvoiceType, "C_VAT_CONTRACTOR", taal)
                        vatRedenIntraFixedText = Await CheckContractorMessageAsync(Connection, invoicesRow.Tekst("id"), InvoiceType, "C_VAT_INTRA", taal)
                        vatRedenINtra6percFixedText = Await CheckContractorMessageAsync(Connection, invoicesRow.Tekst("id"), InvoiceType, "C_VAT_6PERC", taal)
                End Select
                ' Joins the non-empty texts with CRLF in a fixed order: contractor,
                ' intra-community, 6perc. With "", "X" and "Y" the result is "X", CRLF, "Y". The
                ' combined text then follows any header note after another CRLF.
                Dim totaalVatRedenFixedText As String = vatRedenFixedText
                totaalVatRedenFixedText &= If(vatRedenIntraFixedText <> "", If(totaalVatRedenFixedText <> "", vbCrLf, "") & vatRedenIntraFixedText, "")
                totaalVatRedenFixedText &= If(vatRedenINtra6percFixedText <> "", If(totaalVatRedenFixedText <> "", vbCrLf, "") & vatRedenINtra6percFixedText, "")
                If Trim(totaalVatRedenFixedText) <> "" Then
                    vatRedenbtwType = If(Trim(vatRedenbtwType) <> "", vatRedenbtwType & vbCrLf & totaalVatRedenFixedText, totaalVatRedenFixedText)
                End If
                If Trim(vatRedenbtwType) <> "" Then
                    ' Appended without L, so the next element starts on the same output line. The
                    ' Note is written only when text remains after trimming spaces.
                    sb.Append("<cbc:Note>" & EscapeXML(vatRedenbtwType) & "</cbc:Note>")
                End If
                L(sb, "<cbc:TaxPointDate>" & Dag(invoicesRow, "date") & "</cbc:TaxPointDate>")
                L(sb, "<cbc:DocumentCurrencyCode>EUR</cbc:DocumentCurrencyCode>")
                ' fl_ref_is_ponr decides the role of ref_cust. When it is zero, ref_cust is the
                ' BuyerReference; otherwise it becomes the OrderReference ID below and no
                ' BuyerReference is written.
                If invoicesRow.Getal("fl_ref_is_ponr") = 0 Then
                    L(sb, "<cbc:BuyerReference>" & EscapeXML(invoicesRow.Tekst("ref_cust")) & "</cbc:BuyerReference>")
                End If

                Select Case CInt(invoicesRow.Getal("vat_type"))
                    ' Intra-community goods also get an InvoicePeriod from the invoice date to
                    ' date_end, and a NULL date_end throws through Dag.
                    Case C_VAT_INTRA_GOODS, C_VAT_ICL_GOODS
                        ' intracommunautaire goederen
                        L(sb, "<cac:InvoicePeriod>")
                        L(sb, "   <cbc:StartDate>" & Dag(invoicesRow, "date") & "</cbc:StartDate>")
                        L(sb, "   <cbc:EndDate>" & Dag(invoicesRow, "date_end") & "</cbc:EndDate>")
                        L(sb, "</cac:InvoicePeriod>")
                End Select
                L(sb, "<cac:OrderReference>")
                ' OrderReference is always written: ref_cust when it is the order number, else
                ' ref, else the literal NA.
                If invoicesRow.Getal("fl_ref_is_ponr") <> 0 Then
                    L(sb, "   <cbc:ID>" & EscapeXML(invoicesRow.Tekst("ref_cust")) & "</cbc:ID>")
                Else
                    If invoicesRow.Tekst("ref") <> "" Then
                        L(sb, "   <cbc:ID>" & EscapeXML(invoicesRow.Tekst("ref")) & "</cbc:ID>")
                    Else
                        L(sb, "   <cbc:ID>NA</cbc:ID>")
                    End If
                End If
                L(sb, "</cac:OrderReference>")

                ' zonderBijlagen suppresses both the invoice PDF and the attachments. The PDF
                ' reference uses the invoice id as its ID and as its file name, with .pdf added.
                If zonderBijlagen = False Then
                    If hdPdfAttachment Then
                        L(sb, "<cac:AdditionalDocumentReference>")
                        L(sb, "   <cbc:ID>" & EscapeXML(invoicesRow.Tekst("id")) & "</cbc:ID>")
                        sb.Append("   <cbc:DocumentDescription>" & If(InvoiceType = C_INVOICE_CREDIT, "CreditNote", "CommercialInvoice") & "</cbc:DocumentDescription>")
                        sb.Append("   <cac:Attachment>")
                        sb.Append("      <cbc:EmbeddedDocumentBinaryObject mimeCode=""application/pdf"" filename=""" & EscapeXML(invoicesRow.Tekst("id")) & ".pdf"">")
                        sb.Append("      " & ConvertPDFToBase64(PdfPath))
                        sb.Append("      </cbc:EmbeddedDocumentBinaryObject>")
                        sb.Append("   </cac:Attachment>")
                        sb.Append("</cac:AdditionalDocumentReference>")
                    End If

                    ' Attachments 1 to 3 are included only when their sent flag is non-zero and a
                    ' location is filled. The flag column of every set must exist, because Rij
                    ' throws on a missing column.
                    For attachmentTeller As Integer = 1 To 3
                        If invoicesRow.Getal($"fl_sent_attachment{attachmentTeller}") <> 0 _
                    AndAlso invoicesRow.Tekst($"attachment{attachmentTeller}_loc") <> "" Then
                            Dim attachmentFolder As String = invoicesRow.Tekst($"attachment{attachmentTeller}_loc")
                            Dim attachmentFolderName As String = ParentFolderName(attachmentFolder)
                            Dim attachmentFileName As String = FileName(attachmentFolder)
                            Dim attachmentMimeType As String = If(attachmentFileName <> "", GetMimeType(attachmentFileName), "")

                            L(sb, "<cac:AdditionalDocumentReference>")
                            L(sb, "   <cbc:ID>" & EscapeXML(attachmentFileName) & "</cbc:ID>")
                            sb.Append($"   <cbc:DocumentDescription>Attachment{attachmentTeller}</cbc:DocumentDescription>")
                            sb.Append("   <cac:Attachment>")
                            sb.Append("      <cbc:EmbeddedDocumentBinaryObject mimeCode=""" & attachmentMimeType & """ filename=""" & EscapeXML(attachmentFileName) & """ > ")

                            ' Rebuilds the path from the folder, with any %VAR% expanded, and the
                            ' file name. "%APPDATA%\Bijlagen\plan.pdf" becomes the APPDATA value
                            ' plus "\Bijlagen\plan.pdf". A location without a folder leaves only
                            ' the file name.
                            Dim attachmentFilePath As String = AppendBackSlash(GetFullPathFromVariablePath(attachmentFolderName)) & attachmentFileName
                            sb.Append("      " & ConvertPDFToBase64(attachmentFilePath))

                            sb.Append("      </cbc:EmbeddedDocumentBinaryObject>")
                            sb.Append("   </cac:Attachment>")
                            sb.Append("</cac:AdditionalDocumentReference>")
                        End If
                    Next
                End If

                L(sb, "<cac:AccountingSupplierParty>")
                L(sb, "  <cac:Party>")
                ' The supplier EndpointID always uses scheme 9925 with the cleaned VAT number.
                L(sb, "     <cbc:EndpointID schemeID=""9925"">" & EscapeXML(invoiceCompanyBTWNummer) & "</cbc:EndpointID>")
                L(sb, "     <cac:PartyName>")
                L(sb, "        <cbc:Name>" & EscapeXML(invoiceCompanyNaam) & "</cbc:Name>")
                L(sb, "     </cac:PartyName>")
                L(sb, "     <cac:PostalAddress>")
                L(sb, "        <cbc:StreetName>" & EscapeXML(invoiceCompanyStraat) & "</cbc:StreetName>")
                L(sb, "        <cbc:CityName>" & EscapeXML(CompanyCity) & "</cbc:CityName>")
                L(sb, "        <cbc:PostalZone>" & EscapeXML(invoiceCompanyPostnummer) & "</cbc:PostalZone>")
                L(sb, "        <cac:Country>")
                L(sb, "           <cbc:IdentificationCode>" & EscapeXML(invoiceCompanyLand) & "</cbc:IdentificationCode>")
                L(sb, "        </cac:Country>")
                L(sb, "     </cac:PostalAddress>")
                L(sb, "     <cac:PartyTaxScheme>")
                L(sb, "        <cbc:CompanyID>" & EscapeXML(invoiceCompanyBTWNummer) & "</cbc:CompanyID>")
                L(sb, "        <cac:TaxScheme>")
                L(sb, "           <cbc:ID schemeID=""UN/ECE 5153"">VAT</cbc:ID>")
                L(sb, "        </cac:TaxScheme>")
                L(sb, "     </cac:PartyTaxScheme>")
                L(sb, "     <cac:PartyLegalEntity>")
                L(sb, "        <cbc:RegistrationName>" & EscapeXML(invoiceCompanyNaam) & "</cbc:RegistrationName>")
                L(sb, "        <cbc:CompanyID>" & EscapeXML(invoiceCompanyBTWNummer) & "</cbc:CompanyID>")
                L(sb, "     </cac:PartyLegalEntity>")

                ' The contact is the user whose name equals resource_1. SystemPrefix goes straight
                ' in front of [user] in the SQL text rather than as a parameter, so it must be
                ' empty or end with its own separator. No matching user means no Contact element,
                ' and phone and email appear only when filled.
                Dim invoiceEntityCoContact = Await Connection.QueryFirstOrDefaultAsync(
        "SELECT * FROM " & SystemPrefix & "[user] WHERE name = @naam",
        New With {.naam = invoicesRow.Tekst("resource_1")})

                Dim userRow = New Rij(invoiceEntityCoContact)
                If userRow.Bestaat Then
                    L(sb, "     <cac:Contact>")
                    L(sb, "        <cbc:Name>" & EscapeXML(userRow.Tekst("name")) & "</cbc:Name>")
                    If userRow.Tekst("phone") <> "" Then
                        L(sb, "        <cbc:Telephone>" & EscapeXML(userRow.Tekst("phone")) & "</cbc:Telephone>")
                    End If
                    If userRow.Tekst("email") <> "" Then
                        L(sb, "        <cbc:ElectronicMail>" & EscapeXML(userRow.Tekst("email")) & "</cbc:ElectronicMail>")
                    End If
                    L(sb, "     </cac:Contact>")
                End If


                L(sb, "  </cac:Party>")
                L(sb, "</cac:AccountingSupplierParty>")

                Dim invoiceRelationZipCode As String
                Dim invoiceDeliveryZipCode As String
                ' These fallback address parts come from the invoice's own zipcode. Its
                ' two-character prefix also picks the EndpointID scheme below, whatever address is
                ' chosen later.
                invoiceRelationZipCode = Mid3(invoicesRow.Tekst("zipcode"))
                invoiceDeliveryZipCode = Left2(invoicesRow.Tekst("zipcode"))
                Dim invoiceEntityCreditRestriction As Double = 0.0
                Dim invoicesName As String = ""
                Dim invoicesStreet As String = ""
                Dim invoiceEntityInvoiceAdrCity As String = ""
                Dim invoiceEntityInvoiceAdrZipCode As String = ""
                Dim invoiceEntityInvoiceAdrCountry As String = ""
                Dim invoiceEntityInvoiceAdrSchemeID As String = ""
                Dim invoiceEntityInvoiceAdrGlnnr As String = ""

                L(sb, "<cac:AccountingCustomerParty>")
                L(sb, "  <cac:Party>")

                ' With a relation, its peppol_schemeID is kept. The address comes from the invoice
                ' when fl_invoice_address is non-zero, without a GLN, and otherwise from the
                ' relation together with its glnnr. credit_restriction feeds the payment-terms
                ' note, and without relation_id every field stays empty.
                If (invoicesRow.Getal("relation_id") <> 0) Then
                    Dim relationEntity = Await Connection.QueryFirstOrDefaultAsync("SELECT * FROM TALTENIX.relation WHERE id = @id", New With {.id = CInt(invoicesRow.Getal("relation_id"))})

                    Dim relationRow = New Rij(relationEntity)
                    If relationRow.Bestaat Then
                        invoiceEntityInvoiceAdrSchemeID = relationRow.Tekst("peppol_schemeID")
                        If (invoicesRow.Getal("fl_invoice_address") <> 0) Then
                            invoiceEntityInvoiceAdrGlnnr = ""
                            invoicesName = invoicesRow.Tekst("name")
                            invoicesStreet = invoicesRow.Tekst("street")
                            invoiceEntityInvoiceAdrCity = invoicesRow.Tekst("city")
                            invoiceEntityInvoiceAdrZipCode = Mid3(invoicesRow.Tekst("zipcode"))
                            invoiceEntityInvoiceAdrCountry = Left2(invoicesRow.Tekst("zipcode"))

                        Else
                            invoiceEntityInvoiceAdrGlnnr = relationRow.Tekst("glnnr")
                            invoicesName = relationRow.Tekst("name")
                            invoicesStreet = relationRow.Tekst("street")
                            invoiceEntityInvoiceAdrCity = relationRow.Tekst("city")
                            invoiceEntityInvoiceAdrZipCode = Mid3(relationRow.Tekst("zipcode"))
                            invoiceEntityInvoiceAdrCountry = Left2(relationRow.Tekst("zipcode"))

                        End If
                        invoiceEntityCreditRestriction = relationRow.Getal("credit_restriction")
                    End If
                End If

                ' A delivery address with a non-NULL glnnr overrides everything above and forces
                ' scheme 0088 with that GLN; a NULL glnnr leaves the earlier choice. The lookup
                ' uses relation_id even when it is 0.
                If invoicesRow.Getal("project_address_seq_nr") <> 0 Then
                    Dim relationDeliveriesRow = New Rij(Await Connection.QueryFirstOrDefaultAsync("SELECT * FROM TALTENIX.relation_delivery WHERE relation_id = @rel AND seq_nr = @seq", New With {.rel = CInt(invoicesRow.Getal("relation_id")), .seq = CInt(invoicesRow.Getal("project_address_seq_nr"))}))
                    If relationDeliveriesRow.Bestaat AndAlso relationDeliveriesRow.IsNull("glnnr") = False Then
                        invoiceEntityInvoiceAdrSchemeID = "0088"
                        invoiceEntityInvoiceAdrGlnnr = relationDeliveriesRow.Tekst("glnnr")
                        invoicesName = relationDeliveriesRow.Tekst("name")
                        invoicesStreet = relationDeliveriesRow.Tekst("street")
                        invoiceEntityInvoiceAdrCity = relationDeliveriesRow.Tekst("city")
                        invoiceEntityInvoiceAdrZipCode = Mid3(relationDeliveriesRow.Tekst("zipcode"))
                        invoiceEntityInvoiceAdrCountry = Left2(relationDeliveriesRow.Tekst("zipcode"))
                    End If
                End If

                ' The customer VAT number, cleaned of dots and spaces, is always the CompanyID and
                ' is the EndpointID for every scheme except 0088.
                Dim relatieBtw As String = invoicesRow.Tekst("vat").Replace(".", "").Replace(" ", "")
                ' Under prefix BE, scheme 9925 or no scheme gives the VAT number, 0208 the VAT
                ' number without "BE" ("BE0123456789" becomes "0123456789"), and 0088 the cleaned
                ' GLN. Any other scheme under BE writes no EndpointID. DE, LU and NL use their own
                ' VAT schemes, and any other prefix falls back to 9925.
                Select Case invoiceDeliveryZipCode
                    Case "BE"
                        Select Case invoiceEntityInvoiceAdrSchemeID
                            Case "9925", ""
                                L(sb, "     <cbc:EndpointID schemeID=""9925"">" & EscapeXML(relatieBtw) & "</cbc:EndpointID>")
                            Case "0208"
                                L(sb, "     <cbc:EndpointID schemeID=""0208"">" & EscapeXML(relatieBtw.Replace("BE", "")) & "</cbc:EndpointID>")
                            Case "0088"
                                L(sb, "     <cbc:EndpointID schemeID=""0088"">" & EscapeXML(invoiceEntityInvoiceAdrGlnnr.Replace(".", "").Replace(" ", "").Replace("BE", "")) & "</cbc:EndpointID>")
                        End Select
                    Case "DE"
                        L(sb, "     <cbc:EndpointID schemeID=""9930"">" & EscapeXML(relatieBtw) & "</cbc:EndpointID>") 'schemeID DE:VAT
                    Case "LU"
                        L(sb, "     <cbc:EndpointID schemeID=""9938"">" & EscapeXML(relatieBtw) & "</cbc:EndpointID>") 'schemeID LU:VAT
                    Case "NL"
                        L(sb, "     <cbc:EndpointID schemeID=""9944"">" & EscapeXML(relatieBtw) & "</cbc:EndpointID>") 'schemeID NL:VAT
                    Case Else
                        L(sb, "     <cbc:EndpointID schemeID=""9925"">" & EscapeXML(relatieBtw) & "</cbc:EndpointID>")
                End Select
                L(sb, "     <cac:PartyName>")
                ' The resolved name is used when one was found, otherwise the invoice name.
                ' RegistrationName below always takes the invoice name.
                L(sb, "        <cbc:Name>" & EscapeXML(If(invoicesName <> "", invoicesName, invoicesRow.Tekst("name"))) & "</cbc:Name>")
                L(sb, "     </cac:PartyName>")
                L(sb, "     <cac:PostalAddress>")
                ' A non-empty resolved street writes the whole resolved address. Otherwise street,
                ' city, postal zone and country all come from the invoice, so the parts never mix
                ' between sources.
                If invoicesStreet <> "" Then
                    L(sb, "        <cbc:StreetName>" & EscapeXML(invoicesStreet) & "</cbc:StreetName>")
                    L(sb, "        <cbc:CityName>" & EscapeXML(invoiceEntityInvoiceAdrCity) & "</cbc:CityName>")
                    L(sb, "        <cbc:PostalZone>" & EscapeXML(invoiceEntityInvoiceAdrZipCode) & "</cbc:PostalZone>")
                    L(sb, "        <cac:Country>")
                    L(sb, "           <cbc:IdentificationCode>" & EscapeXML(invoiceEntityInvoiceAdrCountry) & "</cbc:IdentificationCode>")
                    L(sb, "        </cac:Country>")
                Else
                    L(sb, "        <cbc:StreetName>" & EscapeXML(invoicesRow.Tekst("street")) & "</cbc:StreetName>")
                    L(sb, "        <cbc:CityName>" & EscapeXML(invoicesRow.Tekst("city")) & "</cbc:CityName>")
                    L(sb, "        <cbc:PostalZone>" & EscapeXML(invoiceRelationZipCode) & "</cbc:PostalZone>")
                    L(sb, "        <cac:Country>")
                    L(sb, "           <cbc:IdentificationCode>" & EscapeXML(invoiceDeliveryZipCode) & "</cbc:IdentificationCode>")
                    L(sb, "        </cac:Country>")
                End If
                L(sb, "     </cac:PostalAddress>")
                L(sb, "     <cac:PartyTaxScheme>")
                L(sb, "        <cbc:CompanyID>" & EscapeXML(relatieBtw) & "</cbc:CompanyID>")
                L(sb, "        <cac:TaxScheme>")
                L(sb, "           <cbc:ID schemeID=""UN/ECE 5153"">VAT</cbc:ID>")
                L(sb, "        </cac:TaxScheme>")
                L(sb, "     </cac:PartyTaxScheme>")
                L(sb, "     <cac:PartyLegalEntity>")
                L(sb, "        <cbc:RegistrationName>" & EscapeXML(invoicesRow.Tekst("name")) & "</cbc:RegistrationName>")
                L(sb, "     </cac:PartyLegalEntity>")
                L(sb, "  </cac:Party>")
                L(sb, "</cac:AccountingCustomerParty>")
                '
                Select Case CInt(invoicesRow.Getal("vat_type"))
                    Case C_VAT_INTRA_GOODS, C_VAT_ICL_GOODS
                        L(sb, "<cac:Delivery>")
                        L(sb, "   <cac:DeliveryLocation>")
                        L(sb, "      <cac:Address>")
                        L(sb, "         <cac:Country>")
                        L(sb, "            <cbc:IdentificationCode>BE</cbc:IdentificationCode>")
                        L(sb, "         </cac:Country>")
                        L(sb, "      </cac:Address>")
                        L(sb, "   </cac:DeliveryLocation>")
                        L(sb, "</cac:Delivery>")
                End Select

                L(sb, "<cac:PaymentMeans>")
                L(sb, "  <cbc:PaymentMeansCode>30</cbc:PaymentMeansCode>")
                ' PaymentID is the ogm value when filled, otherwise the invoice id. The payee
                ' account is the supplier IBAN read at the start.
                If Trim(invoicesRow.Tekst("ogm")) <> "" Then
                    L(sb, "  <cbc:PaymentID>" & EscapeXML(invoicesRow.Tekst("ogm")) & "</cbc:PaymentID>")
                Else
                    L(sb, "  <cbc:PaymentID>" & EscapeXML(invoicesRow.Tekst("id")) & "</cbc:PaymentID>")
                End If
                L(sb, "  <cac:PayeeFinancialAccount>")
                L(sb, "     <cbc:ID>" & EscapeXML(invoiceCompanyIBAN) & "</cbc:ID>")
                If bic <> "" Then
                    L(sb, "     <cac:FinancialInstitutionBranch>")
                    L(sb, "        <cbc:ID>" & EscapeXML(bic) & "</cbc:ID>")
                    L(sb, "     </cac:FinancialInstitutionBranch>")
                End If
                L(sb, "  </cac:PayeeFinancialAccount>")
                L(sb, "</cac:PaymentMeans>")

                ' Both discount columns hold percentages, 2 meaning 2 %. total_price_vat_excl is
                ' the stored exclusive total that the totals below start from.
                Dim PaymentDiscount As Double = invoicesRow.Getal("payment_discount")
                Dim customerDiscount As Double = invoicesRow.Getal("customer_discount")
                Dim TotalExclVat As Double = invoicesRow.Getal("total_price_vat_excl")

                ' Bij betalingskorting een lege notitie, die na de totalen ingevuld wordt.
                If PaymentDiscount <> 0 Then
                    L(sb, "<cac:PaymentTerms>")
                    L(sb, "  <cbc:Note> </cbc:Note>")
                    L(sb, "</cac:PaymentTerms>")
                Else
                    If invoiceEntityCreditRestriction <> 0 Then
                        L(sb, "<cac:PaymentTerms>")
                        L(sb, "  <cbc:Note>" & Res(5172, ProgrammaTaal, EscapeXML(invoicesRow.GetTextOrZero("payment_term"))) & "</cbc:Note>")
                        L(sb, "</cac:PaymentTerms>")
                    End If
                End If

                ' btwTarieven starts with one dummy 0, so entry n belongs to the n-th VAT code in
                ' the 1-based loops below. Each discount loop appends one amount per VAT code in
                ' vat_code order. totaalCustBtwpcVerlegd sums every appended amount and becomes
                ' AllowanceTotalAmount.
                Dim totaalCustBtwpcVerlegd As Double
                Dim btwTarieven As List(Of Double)
                totaalCustBtwpcVerlegd = 0
                btwTarieven = New List(Of Double) From {0.0}
                ' VAT computed fully in SQL. Per vat_code the line amounts after the customer and
                ' payment discounts, plus the levies, are rounded to cents and multiplied by the
                ' rate, then summed and rounded again. Example: a 21 % group of 100.004 becomes
                ' 100.00, giving 21.00 VAT. The result feeds PayableRoundingAmount and
                ' PayableAmount.
                Dim TotalPerPercentage As Double = Getal(Await Connection.ExecuteScalarAsync(
        "SELECT ROUND(CAST(SUM(ROUND(CAST(s.subTotalPerPerc AS DECIMAL(18,4)), 2) * (s.percentage / 100.0)) AS DECIMAL(10,4)),2) " &
        "FROM (SELECT SUM((((il.unit_price * (1 - i.customer_discount / 100.0)) * (1 - i.payment_discount / 100.0) * il.quantity) " &
        "           + (isnull(il.auvibel, 0) + isnull(il.bebat, 0) + isnull(il.recupel_excl, 0)) * il.quantity)) AS subTotalPerPerc, " &
        "v.percentage " &
        "FROM TALTENIX.invoice_line il INNER JOIN TALTENIX.invoice i " &
        "ON il.invoice_id = i.id AND il.type = i.type INNER JOIN " & SystemPrefix & "vat_code v " &
        "ON il.vat_code = v.id WHERE il.invoice_id = @id  AND il.type = @type GROUP BY il.vat_code, v.percentage) AS s",
        invoice))

                ' Gross amount per vat_code, without discounts or levies. It is ordered by
                ' vat_code like the VAT-code query below, so row n matches btwTarieven(n);
                ' vat_type is the lowest type among that code's lines.
                Dim rijen = Await Connection.QueryAsync(
        "SELECT SUM(il.unit_price * il.quantity) AS subTotal, il.vat_code, MIN(il.vat_type) AS vat_type " &
        "FROM TALTENIX.invoice_line il INNER JOIN TALTENIX.invoice i " &
        "ON il.invoice_id = i.id AND il.type = i.type WHERE il.invoice_id = @id  AND il.type = @type GROUP BY il.vat_code order by il.vat_code", invoice)

                Dim invoiceLineNoDiscountRows = rijen.[Select](
        Function(r As Object) As Rij
            Return New Rij(r)
        End Function).ToList()

                ' Globale korting en betalingskorting per BTW-code
                If invoiceLineNoDiscountRows.Count > 0 Then
                    ' Writes one allowance per VAT code for the customer discount: a 200.00
                    ' subtotal at 5 % gives 10.00. The written amount and the appended entry are
                    ' both rounded to cents from the same product.
                    If customerDiscount <> 0 Then
                        For Each discountRow As Rij In invoiceLineNoDiscountRows
                            Dim discountVat As Double = Await BtwPercentAsync(Connection, SystemPrefix, CInt(discountRow.Getal("vat_code")), VatPercentCache)
                            L(sb, "   <cac:AllowanceCharge>")
                            L(sb, "      <cbc:ChargeIndicator>false</cbc:ChargeIndicator>")
                            L(sb, "      <cbc:AllowanceChargeReason>Globale korting (BTW " & CDblS(discountVat, 2) & "%)</cbc:AllowanceChargeReason>")
                            L(sb, "      <cbc:Amount currencyID=""EUR"">" & CDblS(discountRow.Getal("subtotal") * (customerDiscount / 100), 2) & "</cbc:Amount>")
                            L(sb, "      <cac:TaxCategory>")
                            BtwCategorie(sb, CInt(discountRow.Getal("vat_type")), discountVat, True)
                            L(sb, "         <cac:TaxScheme>")
                            L(sb, "            <cbc:ID schemeID=""UN/ECE 5153"">VAT</cbc:ID>")
                            L(sb, "         </cac:TaxScheme>")
                            L(sb, "      </cac:TaxCategory>")
                            L(sb, "   </cac:AllowanceCharge>")
                            Dim discountBedrag As Double = RoundToValue2(discountRow.Getal("subtotal") * (customerDiscount / 100))
                            btwTarieven.Add(discountBedrag)
                            totaalCustBtwpcVerlegd += discountBedrag
                        Next
                    End If

                    ' The same for the payment discount. When both discounts are set these entries
                    ' come after the customer entries, so btwTarieven(1..n) stay the
                    ' customer-discount amounts.
                    If PaymentDiscount <> 0 Then
                        For Each discountRow As Rij In invoiceLineNoDiscountRows
                            Dim discountVat As Double = Await BtwPercentAsync(Connection, SystemPrefix, CInt(discountRow.Getal("vat_code")), VatPercentCache)
                            L(sb, "   <cac:AllowanceCharge>")
                            L(sb, "      <cbc:ChargeIndicator>false</cbc:ChargeIndicator>")
                            L(sb, "      <cbc:AllowanceChargeReason>Conditional cash/payment discount | Korting contant | Escompte Conditionnel " & CDblS(PaymentDiscount, 2) & "%</cbc:AllowanceChargeReason>")
                            L(sb, "      <cbc:Amount currencyID=""EUR"">" & CDblS(discountRow.Getal("subtotal") * (PaymentDiscount / 100), 2) & "</cbc:Amount>")
                            L(sb, "      <cac:TaxCategory>")
                            BtwCategorie(sb, CInt(discountRow.Getal("vat_type")), discountVat, True)
                            L(sb, "         <cac:TaxScheme>")
                            L(sb, "            <cbc:ID schemeID=""UN/ECE 5153"">VAT</cbc:ID>")
                            L(sb, "         </cac:TaxScheme>")
                            L(sb, "      </cac:TaxCategory>")
                            L(sb, "   </cac:AllowanceCharge>")
                            Dim discountBedrag As Double = RoundToValue2(discountRow.Getal("subtotal") * (PaymentDiscount / 100))
                            btwTarieven.Add(discountBedrag)
                            totaalCustBtwpcVerlegd += discountBedrag
                        Next
                    End If
                End If

                ' The creation timestamp picks the rounding variant. A NULL ts_crea becomes
                ' NulDatum, which passes only when the start date is NulDatum too.
                Dim datePrint As Date? = invoicesRow.Datum("ts_crea")
                Dim printDatum As Date = If(datePrint, NulDatum).Date

                Dim invoiceRowsVatTypeNoPayDirectSql As String
                ' Both queries group lines per vat_code, take off the invoice payment discount and
                ' return levies times quantity as totTaxes. The first rounds each quantity times
                ' price and the discounted subtotal to cents, and the second keeps full precision.
                ' Neither takes off the customer discount.
                If afronden2Decimalen AndAlso printDatum >= afrondenVanaf Then
                    invoiceRowsVatTypeNoPayDirectSql = "SELECT a.vat_code, a.vat_type, ROUND((a.totexcl * (1 - a.payment_discount / 100)),2) as subtotal, a.totTaxes FROM (SELECT il.vat_code, MIN(il.vat_type) AS vat_type, SUM(ROUND(CAST(il.quantity AS decimal(18,4)) * CAST(il.unit_price AS DECIMAL(18,4)),2)) AS totExcl,              SUM(il.quantity * (ISNULL(il.auvibel, 0) + ISNULL(il.recupel_excl, 0) + ISNULL(il.bebat, 0) )) AS totTaxes,              (SELECT payment_discount FROM TALTENIX.invoice i WHERE id = @id AND type = @type) AS payment_discount       FROM TALTENIX.invoice_line il       WHERE il.invoice_id = @id AND il.type = @type      GROUP BY il.vat_code       ) AS a"
                Else
                    invoiceRowsVatTypeNoPayDirectSql = "SELECT a.vat_code, a.vat_type, (a.totExcl * (1 - a.payment_discount / 100)) as subtotal, a.totTaxes FROM (SELECT il.vat_code, MIN(il.vat_type) AS vat_type, SUM(il.quantity * il.unit_price) as totExcl,              SUM(il.quantity * (ISNULL(il.auvibel, 0) + ISNULL(il.recupel_excl, 0) + ISNULL(il.bebat, 0))) as totTaxes,              (SELECT payment_discount FROM TALTENIX.invoice WHERE id = @id AND type = @type) AS payment_discount       FROM TALTENIX.invoice_line il       WHERE il.invoice_id = @id AND il.type = @type      GROUP BY il.vat_code       ) AS a"
                End If

                Dim invoiceVatCodeRows = Await Connection.QueryAsync(invoiceRowsVatTypeNoPayDirectSql & " ORDER BY a.vat_code", invoice)

                Dim invoiceVatRows = invoiceVatCodeRows.Select(Function(r As Object) As Rij
                                                                   Return New Rij(r)
                                                               End Function).ToList()

                ' Totaal BTW
                Dim geheelTotaalBtw As Double
                Dim invoiceVat As Double
                geheelTotaalBtw = 0

                ' Code-side total VAT: per code, subtotal plus levies minus that code's customer
                ' discount, rounded, times the rate, rounded. Example: 200.00 + 2.00 − 10.00 =
                ' 192.00 at 21 % adds 40.32. Without a customer discount nothing is subtracted,
                ' since subtotal already carries any payment discount.
                For teller As Integer = 1 To invoiceVatRows.Count
                    Dim invoicesVatRow As Rij = invoiceVatRows(teller - 1)

                    invoiceVat = Await BtwPercentAsync(Connection, SystemPrefix, CInt(invoicesVatRow.Getal("vat_code")), VatPercentCache)

                    If customerDiscount <> 0 Then
                        geheelTotaalBtw = geheelTotaalBtw +
                                          Afr2(Afr2(invoicesVatRow.Getal("subtotal") + invoicesVatRow.Getal("tottaxes") -
                                                    btwTarieven(teller)) * invoiceVat / 100)
                    Else
                        geheelTotaalBtw = geheelTotaalBtw +
                                          Afr2(Afr2(invoicesVatRow.Getal("subtotal") + invoicesVatRow.Getal("tottaxes")) *
                                               invoiceVat / 100)
                    End If
                Next

                ' Belastbaar bedrag, percentage en BTW-type per BTW-code
                Dim actualVatArray() As Decimal
                Dim vatValueArray() As Double
                Dim vatTypeArray() As Integer

                Dim vatTarievenCount As Integer = invoiceVatRows.Count

                ' The arrays hold vatTarievenCount + 1 slots and are used from index 1, matching
                ' the offset of btwTarieven; index 0 stays unused.
                ReDim actualVatArray(vatTarievenCount)
                ReDim vatValueArray(vatTarievenCount)
                ReDim vatTypeArray(vatTarievenCount)
                Dim teller0 As Integer
                Dim somPerTarief As Decimal = 0

                For teller0 = 1 To vatTarievenCount
                    Dim invoicesVatRow As Rij = invoiceVatRows(teller0 - 1)

                    vatValueArray(teller0) =
                        Await BtwPercentAsync(Connection, SystemPrefix, CInt(invoicesVatRow.Getal("vat_code")), VatPercentCache)
                    vatTypeArray(teller0) = CInt(invoicesVatRow.Getal("vat_type"))

                    ' Customer-discount entries are subtracted only when btwTarieven holds any and
                    ' there is no payment discount. With a payment discount nothing is subtracted
                    ' here. Each taxable amount is kept at 4 decimals, and its cent value is added
                    ' to somPerTarief.
                    If btwTarieven.Count - 1 > 0 AndAlso PaymentDiscount = 0 Then
                        actualVatArray(teller0) =
                            Cur(invoicesVatRow.Getal("subtotal") + invoicesVatRow.Getal("tottaxes") - btwTarieven(teller0))
                    Else
                        actualVatArray(teller0) = Cur(invoicesVatRow.Getal("subtotal") + invoicesVatRow.Getal("tottaxes"))
                    End If
                    somPerTarief = somPerTarief + Fmt(CDbl(actualVatArray(teller0)), 2)
                Next

                Dim totaalExcl As Decimal

                If customerDiscount <> 0 Then
                    totaalExcl = Cur(TotalExclVat)
                Else
                    totaalExcl = Cur(TotalExclVat - totaalCustBtwpcVerlegd)
                End If
                ' rondeFout is what the per-code amounts miss against the exclusive total. With a
                ' customer discount that total is total_price_vat_excl as stored; otherwise the
                ' appended allowances are taken off first. Example: a total of 100.00 against
                ' codes of 33.33 and 66.66 gives 0.01, and the last code becomes 66.67.
                Dim rondeFout As Decimal = Math.Round(totaalExcl - somPerTarief, 2, MidpointRounding.ToEven)

                ' The last VAT code in vat_code order absorbs the correction and also supplies the
                ' category and rate of the rounding line. With no VAT rows both stay 0.
                If vatTarievenCount > 0 Then
                    RoundingVatPercent = vatValueArray(vatTarievenCount)
                    RoundingVatType = vatTypeArray(vatTarievenCount)
                    If rondeFout <> 0 Then
                        actualVatArray(vatTarievenCount) += rondeFout
                    End If
                End If

                L(sb, "<cac:TaxTotal>")
                ' The total TaxAmount is the code-side VAT from the loop above, while each
                ' subtotal's TaxAmount is worked out again from its corrected taxable amount.
                L(sb, "   <cbc:TaxAmount currencyID=""EUR"">" & CDblS(Afr2(geheelTotaalBtw), 2) & "</cbc:TaxAmount>")
                Dim tarief As Integer
                Dim btwPercent As Double

                For tarief = 1 To vatTarievenCount
                    btwPercent = vatValueArray(tarief)
                    L(sb, "   <cac:TaxSubtotal>")
                    ' Each taxable amount is rounded to cents, and its tax is that cent value
                    ' times the rate, rounded again.
                    L(sb, "      <cbc:TaxableAmount currencyID=""EUR"">" & CDblS(Afr2(CDbl(actualVatArray(tarief))), 2) & "</cbc:TaxableAmount>")
                    L(sb, "      <cbc:TaxAmount currencyID=""EUR"">" & CDblS(Afr2(Afr2(CDbl(actualVatArray(tarief))) * btwPercent / 100), 2) & "</cbc:TaxAmount>")
                    L(sb, "      <cac:TaxCategory>")
                    BtwCategorie(sb, vatTypeArray(tarief), btwPercent, True)
                    L(sb, "         <cac:TaxScheme>")
                    L(sb, "            <cbc:ID schemeID=""UN/ECE 5153"">VAT</cbc:ID>")
                    L(sb, "         </cac:TaxScheme>")
                    L(sb, "      </cac:TaxCategory>")
                    L(sb, "   </cac:TaxSubtotal>")
                Next
                L(sb, "</cac:TaxTotal>")


                ' Totals
                LineTotal = If(PaymentDiscount <> 0, Cur(TotalExclVat), Cur(TotalExclVat + totaalCustBtwpcVerlegd))

                L(sb, "<cac:LegalMonetaryTotal>")
                ' LineExtensionAmount rounds half to even, unlike the away-from-zero rounding of
                ' CDblS used elsewhere.
                L(sb, "  <cbc:LineExtensionAmount currencyID=""EUR"">" & Math.Round(LineTotal, 2, MidpointRounding.ToEven).ToString("0.00", Invariant) & "</cbc:LineExtensionAmount>")
                If customerDiscount <> 0 Then
                    L(sb, "  <cbc:TaxExclusiveAmount currencyID=""EUR"">" & CDblS(Afr2(TotalExclVat), 2) & "</cbc:TaxExclusiveAmount>")
                    L(sb, "  <cbc:TaxInclusiveAmount currencyID=""EUR"">" & CDblS(Afr2(TotalExclVat + geheelTotaalBtw), 2) & "</cbc:TaxInclusiveAmount>")
                Else
                    L(sb, "  <cbc:TaxExclusiveAmount currencyID=""EUR"">" & CDblS(Afr2(TotalExclVat - totaalCustBtwpcVerlegd), 2) & "</cbc:TaxExclusiveAmount>")
                    L(sb, "  <cbc:TaxInclusiveAmount currencyID=""EUR"">" & CDblS(Afr2(TotalExclVat - totaalCustBtwpcVerlegd + geheelTotaalBtw), 2) & "</cbc:TaxInclusiveAmount>")
                End If
                ' AllowanceTotalAmount is the sum of all document allowances. ChargeTotalAmount is
                ' always 0, because the levies are carried inside the line amounts.
                L(sb, "  <cbc:AllowanceTotalAmount currencyID=""EUR"">" & CDblS(totaalCustBtwpcVerlegd, 2) & "</cbc:AllowanceTotalAmount>")
                L(sb, "  <cbc:ChargeTotalAmount currencyID=""EUR"">" & CDblS(0, 2) & "</cbc:ChargeTotalAmount>")
                L(sb, "  <cbc:PrepaidAmount currencyID=""EUR"">" & CDblS(Afr2(invoicesRow.Getal("total_paid")), 2) & "</cbc:PrepaidAmount>")
                ' Difference between the SQL VAT and the code-side VAT: 40.33 against 40.32 gives
                ' 0.01.
                Dim afrondingsbedrag As Double = TotalPerPercentage - geheelTotaalBtw
                L(sb, "  <cbc:PayableRoundingAmount currencyID=""EUR"">" & CDblS(afrondingsbedrag, 2) & "</cbc:PayableRoundingAmount>")
                If customerDiscount <> 0 Then
                    ' PayableAmount uses the SQL VAT and subtracts total_paid rounded with
                    ' RoundDouble. With a customer discount the stored exclusive total is used as
                    ' it is; otherwise the allowances are taken off first.
                    L(sb, "  <cbc:PayableAmount currencyID=""EUR"">" & CDblS(Afr2(TotalExclVat + TotalPerPercentage - RoundDouble(invoicesRow.Getal("total_paid"))), 2) & "</cbc:PayableAmount>")
                Else
                    L(sb, "  <cbc:PayableAmount currencyID=""EUR"">" & CDblS(Afr2(TotalExclVat - totaalCustBtwpcVerlegd + TotalPerPercentage - RoundDouble(invoicesRow.Getal("total_paid"))), 2) & "</cbc:PayableAmount>")
                End If
                L(sb, "</cac:LegalMonetaryTotal>")

                ' Betalingsvoorwaarden bij betalingskorting invullen
                If PaymentDiscount <> 0 Then
                    ' Fills the placeholder with the days from delay, the discount percentage and
                    ' the discounted amount including VAT, formatted nl-BE such as "1.234,50".
                    ' Text 5197 follows, giving total_price as the amount due once the discount
                    ' lapses. Both texts come in ProgrammaTaal.
                    Dim betalingsNotitie As String = Res(5196, ProgrammaTaal, VbCStr(invoicesRow.Getal("delay")), VbCStr(PaymentDiscount), CCurS2(TotalExclVat - totaalCustBtwpcVerlegd + geheelTotaalBtw)) &
                        " " & Res(5197, ProgrammaTaal, VbCStr(invoicesRow.Getal("total_price")))
                    ' StringBuilder.Replace changes every match, and only the single placeholder
                    ' written earlier matches.
                    sb.Replace("<cac:PaymentTerms>" & vbCrLf & "  <cbc:Note> </cbc:Note>" & vbCrLf & "</cac:PaymentTerms>",
                               "<cac:PaymentTerms>" & vbCrLf & "  <cbc:Note>" & betalingsNotitie & "</cbc:Note>" & vbCrLf & "</cac:PaymentTerms>")
                End If

                ' Factuurlijnen
                Dim invoicesRows As List(Of Rij)
                ' All lines in seq_nr order, including empty ones that the loop skips.
                Dim invoicesLineRows = Await Connection.QueryAsync("SELECT * from TALTENIX.invoice_line WHERE invoice_id = @id AND type = @type ORDER BY seq_nr", invoice)

                invoicesRows = invoicesLineRows.Select(Function(r As Object) As Rij
                                                           Return New Rij(r)
                                                       End Function).ToList()

                Dim sDescr As String
                Dim sCallId As String
                Dim invenBebat As Double
                Dim invenQuantity As Double
                Dim invenPrcPerUnit As Double

                For Each lineRow As Rij In invoicesRows
                    ' A line with no call_id, description, quantity or price is left out and does
                    ' not update LastSequenceNr.
                    If lineRow.Tekst("call_id") = "" AndAlso lineRow.Tekst("descr") = "" AndAlso lineRow.Getal("quantity") = 0.0 AndAlso lineRow.Getal("unit_price") = 0.0 Then
                        Continue For
                    End If

                    Dim invoiceLineVatPercentage As Double = Await BtwPercentAsync(Connection, SystemPrefix, CInt(lineRow.Getal("vat_code")), VatPercentCache)

                    ' Quantity and unit price are read as nl-BE text and parsed back. The three
                    ' levies are summed and passed through the same text round-trip, which keeps
                    ' up to 15 significant digits.
                    invenQuantity = CSDbl(lineRow.Tekst("quantity"))
                    invenPrcPerUnit = CSDbl(lineRow.Tekst("unit_price"))
                    invenBebat = CSDbl(VbCStr(lineRow.Getal("auvibel") + lineRow.Getal("bebat") + lineRow.Getal("recupel_excl")))
                    ' Line amount at the undiscounted unit price plus levies: 2 × (10.00 + 0.50) =
                    ' 21.00. Discounts appear only as document allowances.
                    Dim InvenPrice As Double = invenQuantity * (invenPrcPerUnit + invenBebat)

                    L(sb, If(InvoiceType = C_INVOICE_CREDIT, "<cac:CreditNoteLine>", "<cac:InvoiceLine>"))

                    ' seq_nr is written as text; LastSequenceNr keeps its numeric value for the ID
                    ' of the rounding line.
                    L(sb, "   <cbc:ID>" & lineRow.Tekst("seq_nr") & "</cbc:ID>")
                    LastSequenceNr = CInt(lineRow.Getal("seq_nr"))
                    If InvoiceType = C_INVOICE_CREDIT Then
                        ' Quantity at 2 decimals with unit C62 for both document kinds; only the
                        ' element name differs.
                        L(sb, "   <cbc:CreditedQuantity unitCode=""C62"">" & CDblS(invenQuantity, 2) & "</cbc:CreditedQuantity>")
                    Else
                        L(sb, "   <cbc:InvoicedQuantity unitCode=""C62"">" & CDblS(invenQuantity, 2) & "</cbc:InvoicedQuantity>")
                    End If

                    L(sb, "   <cbc:LineExtensionAmount currencyID=""EUR"">" & CDblS(Afr2(InvenPrice), 2) & "</cbc:LineExtensionAmount>")
                    ' LineSum adds each written line amount after cent rounding and is kept at 4
                    ' decimals, so it compares exactly with LineTotal.
                    LineSum = Cur(CDbl(LineSum) + RoundToValue2(InvenPrice))

                    ' One charge per non-zero levy, for the per-unit levy times the quantity: 0.50
                    ' × 2 = 1.00, an amount already inside LineExtensionAmount.
                    Dim extraChargeFields() As (key As String, label As String) = {
                            (key:="auvibel", label:="Auvibel"),
                            (key:="bebat", label:="Bebat"),
                            (key:="recupel_excl", label:="Recupel")
                        }
                    For Each extraChargeField As (key As String, label As String) In extraChargeFields
                        If lineRow.Getal(extraChargeField.key) <> 0 Then
                            L(sb, "   <cac:AllowanceCharge>")
                            L(sb, "     <cbc:ChargeIndicator>true</cbc:ChargeIndicator>")
                            L(sb, "     <cbc:AllowanceChargeReason>" & extraChargeField.label & "</cbc:AllowanceChargeReason>")
                            L(sb, "     <cbc:Amount currencyID=""EUR"">" & CDblS(lineRow.Getal(extraChargeField.key) * invenQuantity, 2) & "</cbc:Amount>")
                            L(sb, "   </cac:AllowanceCharge>")
                        End If
                    Next

                    '
                    ' Item
                    '
                    L(sb, "   <cac:Item>")
                    sDescr = lineRow.Tekst("descr")
                    sCallId = lineRow.Tekst("call_id")
                    ' Description is "-" when empty. Name prefers call_id, then the first 25
                    ' characters of the description, then "-".
                    L(sb, "      <cbc:Description>" & If(sDescr = "", "-", EscapeXML(sDescr)) & "</cbc:Description>")
                    L(sb, "      <cbc:Name>" & If(sCallId <> "", EscapeXML(sCallId), If(sDescr = "", "-", EscapeXML(Left25(sDescr)))) & "</cbc:Name>")

                    L(sb, "      <cac:ClassifiedTaxCategory>")
                    ' Line categories carry no exemption reason. The rate comes from the line's
                    ' vat_code and the type from the line's own vat_type.
                    BtwCategorie(sb, CInt(lineRow.Getal("vat_type")), invoiceLineVatPercentage, False)
                    L(sb, "         <cac:TaxScheme>")
                    L(sb, "            <cbc:ID schemeID=""UN/ECE 5153"">VAT</cbc:ID>")
                    L(sb, "         </cac:TaxScheme>")
                    L(sb, "      </cac:ClassifiedTaxCategory>")
                    L(sb, "   </cac:Item>")
                    L(sb, "   <cac:Price>")
                    ' Unit price without levies, at 6 decimals, per base quantity 1.
                    L(sb, "      <cbc:PriceAmount currencyID=""EUR"">" & CDblS(invenPrcPerUnit, 6) & "</cbc:PriceAmount>")
                    L(sb, "      <cbc:BaseQuantity unitCode=""C62"">1</cbc:BaseQuantity>")
                    L(sb, "   </cac:Price>")
                    L(sb, If(InvoiceType = C_INVOICE_CREDIT, "</cac:CreditNoteLine>", "</cac:InvoiceLine>"))
                Next
            End If

            ' Verschil tussen het lijnentotaal en de som van de lijnen als extra lijn
            If LineTotal <> LineSum Then
                Dim verschil As Double = CDbl(Math.Round(LineTotal - LineSum, 2, MidpointRounding.ToEven))

                L(sb, If(InvoiceType = C_INVOICE_CREDIT, "<cac:CreditNoteLine>", "<cac:InvoiceLine>"))

                L(sb, "   <cbc:ID>" & (LastSequenceNr + 1).ToString(Invariant) & "</cbc:ID>")
                If InvoiceType = C_INVOICE_CREDIT Then
                    L(sb, "   <cbc:CreditedQuantity unitCode=""C62"">" & CDblS(If(verschil > 0, 1, -1), 2) & "</cbc:CreditedQuantity>")
                Else
                    If verschil > 0 Then
                        L(sb, "   <cbc:InvoicedQuantity unitCode=""C62"">" & CDblS(1, 2) & "</cbc:InvoicedQuantity>")
                    Else
                        L(sb, "   <cbc:InvoicedQuantity unitCode=""C62"">" & CDblS(-1, 2) & "</cbc:InvoicedQuantity>")
                    End If
                End If

                L(sb, "   <cbc:LineExtensionAmount currencyID=""EUR"">" & CDblS(Afr2(verschil), 2) & "</cbc:LineExtensionAmount>")
                '
                ' Item
                '
                L(sb, "   <cac:Item>")

                L(sb, "      <cbc:Description>-</cbc:Description>")
                L(sb, "      <cbc:Name>Afrondingsverschil</cbc:Name>")
                L(sb, "      <cac:ClassifiedTaxCategory>")
                ' Uses the category of the last VAT code. If there were none, type 0 matches no
                ' case in BtwCategorie and only the TaxScheme is written inside the category.
                BtwCategorie(sb, RoundingVatType, RoundingVatPercent, False)
                L(sb, "         <cac:TaxScheme>")
                L(sb, "            <cbc:ID schemeID=""UN/ECE 5153"">VAT</cbc:ID>")
                L(sb, "         </cac:TaxScheme>")
                L(sb, "      </cac:ClassifiedTaxCategory>")
                L(sb, "   </cac:Item>")
                L(sb, "   <cac:Price>")

                ' The price is the absolute difference at 4 decimals; the quantity carries the
                ' sign.
                L(sb, "      <cbc:PriceAmount currencyID=""EUR"">" & CDblS(CDbl(Fmt(Math.Abs(verschil), 4)), 4) & "</cbc:PriceAmount>")
                L(sb, "      <cbc:BaseQuantity unitCode=""C62"">1</cbc:BaseQuantity>")
                L(sb, "   </cac:Price>")

                L(sb, If(InvoiceType = C_INVOICE_CREDIT, "</cac:CreditNoteLine>", "</cac:InvoiceLine>"))
            End If

            ' The closing tag is written without a trailing line break.
            sb.Append(If(InvoiceType = C_INVOICE_CREDIT, "</CreditNote>", "</Invoice>"))

            ' VervangLettertekens is used rather than VervangTekens, because EscapeXML has already
            ' escaped every text value.
            Return VervangLettertekens(sb.ToString())
        End Function

        ''' <summary>
        ''' Vaste tekst voor de factuur als er lijnen van de gevraagde soort zijn.
        ''' </summary>
        ''' <param name="conn"></param>
        ''' <param name="InvoiceId">Referentie</param>
        ''' <param name="InvoiceType">Type van de factuur</param>
        ''' <param name="ContractorKind">C_VAT_CONTRACTOR, C_VAT_INTRA of C_VAT_6PERC</param>
        ''' <param name="Language">Taal van de tekst</param>
        ''' <returns></returns>
        Private Async Function CheckContractorMessageAsync(conn As SqlConnection, InvoiceId As String, InvoiceType As Integer, ContractorKind As String, Language As Integer) As Task(Of String)
            ' Returns the fixed text for one kind of line, in the given language, only when the
            ' invoice has at least one line of that kind. An unknown kind or no matching line
            ' gives an empty string. The condition is built from the module constants: C_VAT_INTRA
            ' matches vat_type 5, 11 or 10, and C_VAT_6PERC tests vat_code 2.
            Dim voorwaarde As String
            Dim MessageKey As String
            Select Case ContractorKind
                Case "C_VAT_CONTRACTOR"
                    voorwaarde = "vat_type = " & CStr(C_VAT_CONTRACTOR)
                    MessageKey = "cocontractor"
                Case "C_VAT_INTRA"
                    voorwaarde = "(vat_type = " & CStr(C_VAT_INTRAEC) & " OR vat_type = " & CStr(C_VAT_INTRA_GOODS) & " OR vat_type = " & CStr(C_VAT_INTRA_SERVICES) & ")"
                    MessageKey = "intracommunautair"
                Case "C_VAT_6PERC"
                    voorwaarde = "vat_code = 2"
                    MessageKey = "6perc"
                Case Else
                    Return ""
            End Select

            ' Counts the lines of this invoice that meet the condition; the condition text comes
            ' only from the constants above.
            Dim aantal As Integer = Await conn.ExecuteScalarAsync(Of Integer)("SELECT count(*) FROM TALTENIX.invoice_line WHERE invoice_id = @id AND type = @type AND " & voorwaarde, New With {.id = InvoiceId, .type = InvoiceType})
            If aantal <= 0 Then Return ""

            ' TOP (1) takes one text when several match, and a missing text becomes an empty
            ' string through Cne.
            Return Cne(Await conn.ExecuteScalarAsync("SELECT TOP (1) text FROM TALTENIX.fixed_texts WHERE document_nr = @doc AND language = @taal AND keyText = @sleutel", New With {.doc = cftblInvoice, .taal = Language, .sleutel = MessageKey}))
        End Function

        ''' <summary>
        ''' BTW-percentage van een BTW-code, met cache.
        ''' </summary>
        Private Async Function BtwPercentAsync(conn As SqlConnection, sys As String, code As Integer, Cache As Dictionary(Of Integer, Double)) As Task(Of Double)
            ' A rate is looked up once per code per cache, and MaakAsync shares one cache across
            ' the whole document. A code without a row, or with a NULL percentage, is stored as 0
            ' and reported as 0 % from then on.
            Dim v As Double
            If Cache.TryGetValue(code, v) Then Return v

            v = Getal(Await conn.ExecuteScalarAsync("SELECT percentage FROM " & sys & "[vat_code] WHERE [ID] = @id", New With {.id = code}))
            Cache(code) = v
            Return v
        End Function

        ''' <summary>
        ''' Zoekt de omschrijving van een code in de programmataal.
        ''' </summary>
        ''' <param name="conn"></param>
        ''' <param name="sys">Schemaprefix van de systeemtabellen</param>
        ''' <param name="code">Codetabel</param>
        ''' <param name="waarde">Waarde binnen de codetabel</param>
        ''' <returns></returns>
        Private Async Function CodeOmschrijvingAsync(conn As SqlConnection, sys As String, code As Integer, waarde As Integer) As Task(Of Object)
            ' The column name is built from ProgrammaTaal, so descr_l1 is read. No match returns
            ' Nothing, which the caller turns into empty text.
            Return Await conn.ExecuteScalarAsync("SELECT descr_l" & ProgrammaTaal & " FROM " & sys & "[code] WHERE [code] = @code AND [value] = @waarde", New With {.code = code, .waarde = waarde})
        End Function

        ''' <summary>
        ''' Voert de controles op de UBL-factuur uit.
        ''' </summary>
        ''' <param name="conn"></param>
        ''' <param name="sys">Schemaprefix van de systeemtabellen</param>
        ''' <param name="factuurId">Referentie</param>
        ''' <param name="type">Type van de factuur</param>
        ''' <param name="Language">Taal van de foutteksten</param>
        ''' <param name="Save">Ontbrekende klantreferentie aanvullen</param>
        ''' <returns>Tekst van de gevonden fouten, leeg als alles in orde is</returns>
        Public Async Function ControleerAsync(conn As SqlConnection, sys As String, factuurId As String, type As Integer, Language As Integer, Optional Save As Boolean = True) As Task(Of String)
            ' Collects the error texts for one invoice, each from Res in the requested language.
            ' An unknown invoice returns an empty string, the same as no errors.
            Dim fout As String = ""
            Dim invoice = New With {.id = factuurId, .type = type}
            Dim invoiceHd = Await conn.QueryFirstOrDefaultAsync("SELECT * FROM TALTENIX.invoice WHERE id = @id AND type = @type", invoice)
            Dim hd As New Rij(invoiceHd)

            If Not hd.Bestaat Then Return ""

            ' Languages outside 1 to 4 fall back to 1; for both 1 and 4, Res gives the first text.
            If (Language < 1) OrElse (Language > 4) Then Language = 1

            Dim aantRegels As Integer = Await conn.ExecuteScalarAsync(Of Integer)("SELECT COUNT(*) FROM TALTENIX.invoice_line WHERE invoice_id = @id AND type = @type", invoice)

            ' An invoice without lines gives the 4825 text.
            If aantRegels = 0 Then
                fout = Res(4825, Language)
            End If

            ' With Save, a blank ref_cust is set to the invoice id in the database, so a later
            ' MaakAsync writes that id wherever it uses ref_cust.
            If hd.Tekst("ref_cust") = "" AndAlso Save Then
                Await conn.ExecuteAsync("UPDATE TALTENIX.invoice SET ref_cust = @id WHERE id = @id AND type = @type", invoice)
            End If

            Dim btwTypeNaam As String = ""

            ' The header vat_code must have a 0 % rate for extra-EC and intra-community goods.
            ' Each failure adds CRLF plus text 4826 with the type name: "BTWtype Extracommunautair
            ' moet BTW% 0 hebben." for language 1. A fresh cache per call means the rate is always
            ' read from the database.
            Select Case CInt(hd.Getal("vat_type"))
                Case C_VAT_EXTRAEC
                    If (Await BtwPercentAsync(conn, sys, CInt(hd.Getal("vat_code")), New Dictionary(Of Integer, Double))) <> 0 Then
                        Select Case Language
                            Case 1 : btwTypeNaam = "Extracommunautair"
                            Case 2 : btwTypeNaam = "Extracommunautaire"
                            Case 3 : btwTypeNaam = "Zusätzliche Gemeinschaft"
                            Case 4 : btwTypeNaam = "Extra community"
                        End Select
                        fout = fout & vbCrLf & Res(4826, Language, btwTypeNaam, "0")
                    End If

                Case C_VAT_INTRA_GOODS, C_VAT_ICL_GOODS
                    If (Await BtwPercentAsync(conn, sys, CInt(hd.Getal("vat_code")), New Dictionary(Of Integer, Double))) <> 0 Then
                        Select Case Language
                            Case 1 : btwTypeNaam = "Intracommunautair goederen"
                            Case 2 : btwTypeNaam = "Marchandises intracommunautaires"
                            Case 3 : btwTypeNaam = "Intra kommunitären Waren"
                            Case 4 : btwTypeNaam = "Intra communitary goods"
                        End Select
                        fout = fout & vbCrLf & Res(4826, Language, btwTypeNaam, "0")
                    End If
            End Select

            Return fout
        End Function
    End Module

End Namespace
