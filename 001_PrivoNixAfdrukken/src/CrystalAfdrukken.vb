' Produces PDF files for ERP documents through Crystal Reports formulas and an external helper
' program. PdfAsync checks that the helper exists, gets a CrystalOpdracht from OpdrachtAsync, and
' checks within five seconds that its layout file can be reached. It then runs VoerUitAsync and
' maps the outcome into an AfdrukResultaat. Shared helpers build the formula values: Tekst quotes
' text as a formula literal, Label adds translation, AlgemeneFormules sets currency, language and
' company, and ZetBedrijfInHoofding fills the Header.rpt subreport. The label tables pair report
' field names with text ids for translation.
Imports System.Globalization
Imports System.IO
Imports System.Text.RegularExpressions
Imports PrivoNix.Contract.Enums
Imports PrivoNix.Contract.Metadata
Imports PrivoNix.Data

Partial Public Class CrystalAfdrukken
    Implements IAfdrukken

    Private ReadOnly _db As TaltenixDatabase
    ''' <summary>
    ''' Full path of the helper executable; PdfAsync returns an error naming this path when no file
    ''' exists there.
    ''' </summary>
    Private ReadOnly _hulpprogramma As String

    Private Const RptLeveringsbon As Integer = 7
    Private Const RptFactuur As Integer = 1
    ''' <summary>
    ''' When non-empty, PdfAsync checks opdracht.Rpt directly with File.Exists and skips the name
    ''' check and the fixed share; the default "" selects the share.
    ''' </summary>
    Public Property LayoutMap As String = ""
    Private Const RptOfferte As Integer = 34
    Private Const RptBestelbon As Integer = 8
    Private Const RptGroteOfferte As Integer = 5
    Private Const RptPrijsaanvraag As Integer = 15
    Private Const RptKlantorder As Integer = 9
    Private Const RptWerkbon As Integer = 67
    Private Const RptVorderingDetail As Integer = 26
    Private Const RptVorderingDetailLevering As Integer = 39
    Private Const RptSchuldvordering As Integer = 42
    Private Const RptVoorblad As Integer = 28
    Private Const RptTotaal As Integer = 29
    Private Const RptTotaalAlle As Integer = 31
    Private Const RptTotaalAlleNietHerzien As Integer = 72
    Private Const RptVerletstaat As Integer = 40

    Public Sub New(db As TaltenixDatabase, hulpprogramma As String)
        _db = db
        _hulpprogramma = hulpprogramma
    End Sub

    Private Shared ReadOnly Systeemtabellen As String() = {
        "code", "code_type", "company", "labor_type", "li_check", "menu",
        "module", "parameter", "payment", "plugin", "plugin_lines",
        "security", "security_schedule", "settings", "supplier_deliverycodes",
        "system", "user", "user_group", "user_settings", "vat_code",
        "vat_type", "workstation", "zipcode", "zipcode_NL"}

    ''' <summary>
    ''' Each entry pairs a report label field with a TaltenixTeksten id that Label can turn into a
    ''' quoted literal; ids may repeat, e.g. lblWorkDescr and lblDescr both use 2288 and so print
    ''' the same text.
    ''' </summary>
    Private Shared ReadOnly WerkbonLabels As (veld As String, tekstId As Integer)() = {
        ("lblTitle", 2291),
        ("lblWorkDocID", 2608),
        ("lblProjectID", 1124),
        ("lblseqnr", 2651),
        ("lblVisitingAddress", 2653),
        ("lblYourRef", 1727),
        ("lblOurRef", 1724),
        ("lblClient", 200),
        ("lblTel", 1168),
        ("lblFax", 936),
        ("lblVat", 117),
        ("lblDate", 3673),
        ("lblDateExpiration", 1230),
        ("lblWorkDescr", 2288),
        ("lblBebat", 3061),
        ("lblAuvibel", 3060),
        ("lblRecupel", 3059),
        ("lblEndTotals", 1734),
        ("lblSubTotVATExcl", 3584),
        ("lblTotalTaxes", 3168),
        ("lblTotalVATExcl", 396),
        ("lblRemark", 4284),
        ("lblvalidation", 1213),
        ("lblFinished", 1947),
        ("lblInvoiceAddress", 2652),
        ("lblDescr", 2288),
        ("lblAppointmentTime", 1210),
        ("lblNameAndSignature", 3591),
        ("lblSchrappen", 3698),
        ("lblStartHour", 3646),
        ("lblEndHour", 3647)}

    ''' <summary>
    ''' Labels for the materials section; lblRemark uses the same id 4284 as in the main werkbon
    ''' table.
    ''' </summary>
    Private Shared ReadOnly WerkbonMateriaalLabels As (veld As String, tekstId As Integer)() = {
        ("lblMaterials", 3582),
        ("lblDeliveryDate", 2689),
        ("lblCallId", 2654),
        ("lblDescription", 260),
        ("lblUnit", 911),
        ("lblQuantity", 958),
        ("lblUnitprice", 1234),
        ("lblTotalPrice", 1185),
        ("lblRemark", 4284)}

    ''' <summary>
    ''' Labels for the hours section; lblQuantity uses 3559 here but 958 in the materials table, so
    ''' the same field name is translated differently per section.
    ''' </summary>
    Private Shared ReadOnly WerkbonUrenLabels As (veld As String, tekstId As Integer)() = {
        ("lblHours", 3237),
        ("lblVantot", 3674),
        ("lblDescrWork", 1764),
        ("lblQuantity", 3559),
        ("lblHoursSalesPrice", 1185),
        ("lblkm", 3675),
        ("lblRemark", 4284),
        ("lblAway", 2656),
        ("lblDeparture", 2658),
        ("lblArrival", 2657),
        ("lblBack", 3561),
        ("lblDescription", 260),
        ("lblName", 1050)}

    ''' <summary>
    ''' General document labels; lblDate maps to 138 here but to 3673 in WerkbonLabels, so which
    ''' table is used decides the printed text.
    ''' </summary>
    Private Shared ReadOnly Labels As (veld As String, tekstId As Integer)() = {
        ("lblAlreadyPaid", 1744),
        ("lblOk", 1767),
        ("lblArtnr", 800),
        ("lblAttendee", 1745),
        ("lblDate", 138),
        ("lblDays", 1747),
        ("lblDeliveryAddress", 1748),
        ("lblOmschrijving", 260),
        ("lblExpirationDate", 1230),
        ("lblGlobalDiscount", 1749),
        ("lblOurRef", 1724),
        ("lblProjectID", 1124),
        ("lblQuantity", 2339),
        ("lblTotalInvoice", 1185),
        ("lblTotalVAT", 1736),
        ("lblTotalVATExcl", 1752),
        ("lblTransfer", 1753),
        ("lblUnit", 1726),
        ("lblInvoiceID", 2619),
        ("lblUnitPrice", 4262),
        ("lblVATExcl", 4263),
        ("lblVATNr", 117),
        ("lblVATPercentage", 1756),
        ("lblYourRef", 1727),
        ("lblNameAndSignature", 1759),
        ("lblResource", 1760),
        ("lblCurrency", 1049),
        ("lblBackOrder", 1761),
        ("lblSignature", 1762),
        ("lblDescription", 260),
        ("lblReduction", 207),
        ("lblBebat", 3061),
        ("lblAuvibel", 3060),
        ("lblRecupel", 3059),
        ("lblDescr", 260),
        ("lblPaymentTerm", 836),
        ("lblCustomerNr", 1746),
        ("lblDeliveryDate", 583),
        ("lblTotExl", 2659),
        ("lblProjectadres", 284),
        ("lblEndDate", 4226),
        ("lblIntraDG", 4267),
        ("lblIntraD", 4268),
        ("lblIntraG", 4269)}

    ''' <summary>
    ''' Writes company data into the formulas of the Header.rpt subreport; the four basic fields are
    ''' always set, the HDR fields only for multilingual headers.
    ''' </summary>
    Private Shared Sub ZetBedrijfInHoofding(o As CrystalOpdracht, b As SjabloonAfdrukken.Bedrijf)
        Dim f As CrystalOpdracht.CrystalFormule = o.Subformules("Header.rpt")
        ' Every value passes through Tekst, so it lands as a quoted literal with apostrophes
        ' replaced.
        Dim Zet = Sub(naam As String, waarde As String) f(naam) = Tekst(waarde)

        ' A header counts as multilingual when it has at least one HDR field; headers without any
        ' of them get only Name, VatCompany, RegistrationNr and Bank1.
        Dim veeltalig = {"HDRCompany", "HDRActivity", "HDRAddress", "HDRExtra1", "HDRExtra2",
                         "HDRExtra3", "HDRExtra4"}.Any(Function(x) f.HasField(x))

        ' Trim is called directly on the company fields, so a Nothing value throws here before
        ' Tekst could turn it into ''.
        Zet("Name", b.name.Trim)
        Zet("VatCompany", b.vat.Trim)
        Zet("RegistrationNr", b.registrationnr.Trim)
        Zet("Bank1", b.bank1.Trim)

        If veeltalig Then
            Zet("HDRCompany", b.name.Trim)
            ' HDRActivity, HDRExtra3 and HDRExtra4 are written as the empty literal ''.
            Zet("HDRActivity", "")
            ' Address lines are joined with CRLF, but Tekst is called without meerdereRegels, so
            ' the line breaks stay raw inside the literal.
            Zet("HDRAddress", String.Join(vbCrLf, SjabloonAfdrukken.BedrijfAdres(b)))
            ' Empty parts are dropped before joining, e.g. tel "012 34" with an empty email gives
            ' "012 34" without a trailing " - ".
            Zet("HDRExtra1", String.Join(" - ", {b.tel.Trim, b.email.Trim}.Where(Function(x) x <> "")))
            Zet("HDRExtra2", b.website.Trim)
            Zet("HDRExtra3", "")
            Zet("HDRExtra4", "")
        End If
    End Sub

    Private Shared Sub AlgemeneFormules(o As CrystalOpdracht, taal As Integer, munt As Integer)
        With o.Formules
            .Item("Cur") = Tekst(munt.ToString)
            ' The rate is scaled by one million and formatted in the invariant culture so the
            ' decimal separator never depends on the PC; munt 1 gives "1000000".
            .Item("CurRateNoDecimal") = (Koers(munt) * 1000000).ToString(System.Globalization.CultureInfo.InvariantCulture)
            ' Language is written unquoted, so the report receives it as a number, while Cur is
            ' quoted as text.
            .Item("Language") = taal.ToString
            .Item("License") = Tekst("-")
            .Item("Version") = Tekst("ERP")
            .Item("Company") = Tekst(o.Database)
        End With
    End Sub

    Private Shared Function SoortNaam(soort As Integer, taal As Integer) As String
        ' Soort 3 and 2 each get their own text id; any other value, including 0, falls back to
        ' 810, translated in the given language.
        Return TaltenixTeksten.Tekst(If(soort = 3, 925, If(soort = 2, 1038, 810)), taal)
    End Function

    Private Shared Function Herzieningstabel(formule As Integer) As String
        ' Formule 1 to 6 map to a state table name; any other value gives "", so callers get an
        ' empty name for an unknown formula.
        Select Case formule
            Case 1
                Return "state_240"
            Case 2
                Return "state_Pk"
            Case 3
                Return "state_p"
            Case 4
                Return "state_ab"
            Case 5
                Return "state_240isti"
            Case 6
                Return "state_250"
            Case Else
                Return ""
        End Select
    End Function

    'Schrijf een bedrag in letters, in de taal taal
    Public Shared Function BedragInLetters(bedrag As Double, taal As Integer) As String
        ' Spells the amount digit by digit, not as a number word: 12.5 in taal 3 becomes "ONE
        ' TWO", then text 2207, then "FIVE".
        Dim cijfers = CijferNamen(taal)

        'euro en centen
        Dim euro As Double = Math.Round(bedrag, 2, MidpointRounding.AwayFromZero)

        'bedrag in getallen afsplitsen
        Dim s As String = euro.ToString("0.##", CultureInfo.InvariantCulture)

        'resultaat
        Dim r As New List(Of String)

        'getallen van elkaar scheiden en naar woorden omzetten
        For Each ch As Char In s
            If Char.IsDigit(ch) Then
                ' Subtracting the code of "0" turns the digit character into an index, e.g. "7"
                ' gives cijfers(7).
                r.Add(cijfers(AscW(ch) - AscW("0"c)))
            ElseIf ch = "."c Then
                r.Add(TaltenixTeksten.Tekst(2207, taal))
            ElseIf ch = "-"c Then
                ' A negative amount keeps its sign as a word of its own: -3 in taal 3 gives "-
                ' THREE".
                r.Add("-")
            End If
        Next

        Return String.Join(" ", r)
    End Function

    Private Shared Function CijferNamen(taal As Integer) As String()
        ' Taal 2 gives French digit words, 3 English and 4 German; any other value, including 0,
        ' gives Dutch.
        Select Case taal
            Case 2
                Return {"ZERO", "UN", "DEUX", "TROIS", "QUATRE", "CINQ", "SIX", "SEPT", "HUIT", "NEUF"}
            Case 3
                Return {"ZERO", "ONE", "TWO", "THREE", "FOUR", "FIVE", "SIX", "SEVEN", "EIGHT", "NINE"}
            Case 4
                Return {"NULL", "EINS", "ZWEI", "DREI", "VIER", "FÜNF", "SECHS", "SIEBEN", "ACHT", "NEUN"}
            Case Else
                Return {"NUL", "EEN", "TWEE", "DRIE", "VIER", "VIJF", "ZES", "ZEVEN", "ACHT", "NEGEN"}
        End Select
    End Function

    'Zet de waarde in een formule om een tekst, met apostroffen.
    'Input   :  de te veranderen waarde
    '           meerdereRegels -> lijnterugkeer (CRLF) omzetten in Chr(13)
    Private Shared Function Tekst(waarde As String, Optional meerdereRegels As Boolean = False) As String
        ' Nothing becomes '' and each apostrophe becomes a backtick, so a value cannot close the
        ' literal early: "O'Neil" gives "'O`Neil'".
        Dim t As String = (If(waarde, "")).Replace("'", "`")
        If meerdereRegels Then
            ' Only CRLF pairs are split: "a" CRLF "b" gives 'a'+Chr(13)+'b', while a lone LF stays
            ' inside the literal.
            t = t.Replace(vbCrLf, "'+Chr(13)+'")
        End If
        Return "'" + t + "'"
    End Function

    'Zet tekst in taal id om in een Label die op de formule kan.
    Private Shared Function Label(id As Integer, taal As Integer) As String
        Return Tekst(TaltenixTeksten.Tekst(id, taal))
    End Function

    'Koers ten opzichte van euro
    Private Shared Function Koers(munt As Integer) As Double
        ' Munt 2 and 5 return the same rate; munt 1 and any unknown value return 1, leaving
        ' amounts unchanged.
        Select Case munt
            Case 2
                Return 40.3399
            Case 3
                Return 6.55957
            Case 4
                Return 1.95583
            Case 5
                Return 40.3399
            Case 6
                Return 2.20371
            Case Else
                Return 1
        End Select
    End Function

    'Munt opt (crystal formule)
    'Input   : het nummer van het land
    'Output  : het munt opt (standaard= 1)
    Private Shared Function CurOpt(land As Integer) As Integer
        ' The land number is not the munt number: land 2 gives munt 6 and land 1 gives munt 2;
        ' unknown lands give munt 1.
        Select Case land
            Case 1
                Return 2
            Case 2
                Return 6
            Case 3
                Return 3
            Case 4
                Return 4
            Case 5
                Return 5
            Case Else
                Return 1
        End Select
    End Function

    'curRateOpt (crystal formule)
    'Input   : het nummer van het land
    'Output  : de curRateOpt (standaard= 1)

    Private Shared Function CurRateOpt(land As Integer) As Double
        ' Chains CurOpt and Koers: land 1 gives munt 2, rate 40.3399, about 40339900 after
        ' scaling.
        Return Koers(CurOpt(land)) * 1000000
    End Function

    'bestandsnaam (zonder pad), windowsveilig (ongeldige tekens vervangen)
    Friend Shared Function PdfPad(naam As String) As String
        Dim ongeldig = Path.GetInvalidFileNameChars
        ' Each invalid file-name character becomes an underscore before trimming, so "F/12:3"
        ' gives "F_12_3" and the path ends in PrivoNix\F_12_3.pdf; trimming removes outer spaces
        ' but not underscores.
        Dim n As String = (New String(naam.Select(Function(c) If(ongeldig.Contains(c), "_"c, c)).ToArray)).Trim
        ' The file goes in a PrivoNix folder under the temp path. This method does not
        ' create that folder.
        Return Path.Combine(Path.GetTempPath, "PrivoNix", n & ".pdf")
    End Function

    'een rij in een bon (bestelling, leveringsbon,...)
    Private Class BonRij
        Public Property id As String
        Public Property name As String
        Public Property language As Integer
        Public Property currency As Integer
        Public Property vat As String
        Public Property vat_type As Integer
        Public Property terugname As Boolean
    End Class

    'een rij van een factuur
    Friend Class FactuurRij
        Public Property id As String
        Public Property name As String
        Public Property language As Integer
        Public Property currency As Integer
        Public Property vat As String
        Public Property vat_type As Integer
        Public Property vat_code As Integer
        Public Property country As Integer
        Public Property printed As Boolean
        Public Property te_betalen As Double
        Public Property ogm As String
        Public Property bedrijf As Integer
    End Class

    'de kop van een vordering
    Private Class VorderingKop
        ''' <summary>
        ''' ProjectId starts as "" so it is never Nothing, unlike the string properties of the row
        ''' classes above, which start as Nothing.
        ''' </summary>
        Public Property ProjectId As String = ""
        Public Property Nr As Integer
        Public Property Taal As Integer
        Public Property Munt As Integer
        Public Property BtwCode As Integer
        Public Property Formule As Integer
    End Class

    'een rapport
    Private Class ReportRij
        Public Property path As String
        Public Property file As String
    End Class

    Public Async Function PdfAsync(soort As DocumentSoort, nummer As String, Optional opties As AfdrukOpties = Nothing) As Task(Of AfdrukResultaat) Implements IAfdrukken.PdfAsync
        ' The helper check comes first, so a missing helper is reported before any document
        ' lookup.
        If Not File.Exists(_hulpprogramma) Then Return New AfdrukResultaat With {.Fout = $"Het afdrukprogramma ontbreekt ({_hulpprogramma})."}

        Dim opdracht As CrystalOpdracht = Await OpdrachtAsync(soort, nummer, opties)

        ' A Nothing job is reported as a document that does not exist.
        If opdracht Is Nothing Then Return New AfdrukResultaat With {.Fout = $"Document {nummer} bestaat niet."}

        ' The layout name is limited to 50 characters of letters, digits, spaces, underscores,
        ' hyphens, dots and backslashes before it is joined to the share path. The probe runs
        ' on a worker task so that a hanging network path cannot block this call. With a set
        ' LayoutMap the layout is probed there instead.
        Dim bereikbaar = Task.Run(Function() If(LayoutMap <> "", File.Exists(opdracht.Rpt), opdracht.Rpt.Length <= 50 AndAlso
                                             Regex.IsMatch(opdracht.Rpt, "^[A-Z a-z 0-9 _ \-\. \\]*$") AndAlso
                                             File.Exists("\\fileserver.example\Database\Erp_Layout\" & opdracht.Rpt)))

        ' If the five-second delay wins, the call fails even though the probe keeps running in the
        ' background; Result is only read after the probe has finished, so it does not block.
        If Await Task.WhenAny(bereikbaar, Task.Delay(5000)) IsNot bereikbaar OrElse Not bereikbaar.Result Then
            Return New AfdrukResultaat With {.Layout = opdracht.Rpt, .Fout = $"De lay-out {opdracht.Rpt} is niet bereikbaar vanaf deze pc (tabel report in TALTENIX)."}
        End If

        ' The output of VoerUitAsync is passed through unchanged, including its error text.
        Dim resultaat = Await VoerUitAsync(opdracht)

        ' Layout is filled both here and on the unreachable-layout path, so the caller always sees
        ' which layout the job named.
        Return New AfdrukResultaat With {
            .PdfPad = resultaat.Pdf,
            .AantalPaginas = resultaat.Paginas,
            .Fout = resultaat.Fout,
            .Layout = opdracht.Rpt
        }

    End Function

End Class
