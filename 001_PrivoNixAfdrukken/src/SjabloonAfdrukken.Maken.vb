' Renders a document of a given kind and number into a PDF or a preview PNG from a Scriban
' template, or leaves it to the standard print path. PdfAsync picks a house style through
' KiesAsync and only then calls MaakAsync. MaakAsync loads the model from the database, parses the
' style's template or a default one, renders the style's opening, closing and footer texts in the
' same context, and hands the resulting HTML to Chromium. Template, text and Chromium errors come
' back as an AfdrukResultaat with Fout set. BedrijfGegevensAsync and BicAsync load the company
' data with its BIC.
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Threading
Imports PrivoNix.Contract
Imports Dapper
Imports Microsoft.Data.SqlClient
Imports Scriban
Imports Scriban.Runtime
Imports UglyToad.PdfPig


Partial Public Class SjabloonAfdrukken
    Implements IAfdrukken
    Implements IHuisstijlen

    ''' <summary>
    ''' The connection is closed before rendering; only the model and document number are kept. png
    ''' selects image output and becomes the template variable "voorbeeld", while pdf only decides
    ''' whether pages are counted.
    ''' </summary>
    Private Async Function MaakAsync(soort As DocumentSoort, nummer As String, stijl As Huisstijl,
                                     pdf As Boolean, png As Boolean,
                                     Optional uitPad As String = Nothing,
                                     Optional prijzenVerbergen As Boolean = False,
                                     Optional codeLeverancier As Boolean = False) As Task(Of AfdrukResultaat)
        Dim data As ScriptObject, docNummer As String
        Using conn = Await _db.OpenAsync(CancellationToken.None)
            Dim model = Await ModelAsync(conn, soort, nummer, stijl, prijzenVerbergen, codeLeverancier)
            ' A missing document gives a result with only Fout set, without Layout.
            If model.Item1 Is Nothing Then Return New AfdrukResultaat() With {.Fout = $"Document {nummer} bestaat niet."}
            data = model.Item1
            docNummer = model.Item2
        End Using

        ' Sjabloon parsen (fouten komen terug als AfdrukResultaat)
        Dim sjabloon = Template.Parse(
            If(String.IsNullOrWhiteSpace(stijl.Sjabloon), StandaardSjabloon(Sleutelnaam(soort)), stijl.Sjabloon))
        ' Template errors are marked "eigen sjabloon", while text and Chromium errors are marked
        ' "eigen lay-out".
        If sjabloon.HasErrors Then Return New AfdrukResultaat() With {
            .Layout = "eigen sjabloon",
            .Fout = $"Fout in het sjabloon: {String.Join("; ", sjabloon.Messages.Select(Function(x) x.ToString))}"}

        ' With StrictVariables off, unknown variables render empty instead of failing.
        Dim context As New TemplateContext() With {.StrictVariables = False, .LoopLimit = 100000}
        ' voorbeeld-flag beschikbaar maken
        data.Add("voorbeeld", png)
        ' The style texts below render against this context, so they see the model but not the
        ' aanhef, slottekst and voet values written into stijl afterwards.
        context.PushGlobal(data)
        ' De teksten uit de huisstijl worden met dezelfde gegevens gerenderd.
        Dim teksten = Function(waar As String, tekst As String) As (String, String)
                          If String.IsNullOrWhiteSpace(tekst) Then Return ("", "")
                          Dim tekstSjabloon = Template.Parse(tekst)
                          If tekstSjabloon.HasErrors Then Return ("", $"Fout in de tekst {waar}: {String.Join("; ", tekstSjabloon.Messages.Select(Function(x) x.ToString))}")
                          Try
                              Return (tekstSjabloon.Render(context), "")
                          Catch ex As Exception
                              Return ("", $"Fout in de tekst {waar}: {ex.Message}")
                          End Try
                      End Function
        ' Position in the list plus one, so "nl" gives 1 and "fr" gives 2; a missing or unknown
        ' language gives -1 + 1 = 0, which Math.Max raises to 1.
        Dim taal = Math.Max(1, Array.IndexOf({"nl", "fr", "en", "de"}, Convert.ToString(data("taal"), CultureInfo.InvariantCulture)) + 1)
        Dim aanhef = teksten("boven de lijnen", AlsHtml(stijl.TekstVoorDocument("aanhef", taal)))
        Dim slottekst = teksten("onder de totalen", AlsHtml(stijl.TekstVoorDocument("slottekst", taal)))
        Dim voettekst = teksten("onderaan elke pagina", stijl.TekstVoorDocument("voettekst", taal).Trim)
        ' All failing texts are reported together, not only the first.
        Dim fouten = {aanhef.Item2, slottekst.Item2, voettekst.Item2}.Where(Function(f) f <> "").ToList
        If fouten.Count > 0 Then Return New AfdrukResultaat() With {.Layout = "eigen lay-out", .Fout = String.Join(" ", fouten)}

        ' The model must hold "stijl" as a ScriptObject, or the cast throws.
        Dim stijlObj = DirectCast(data("stijl"), ScriptObject)
        stijlObj("aanhef") = aanhef.Item1
        stijlObj("slottekst") = slottekst.Item1
        ' Voettekst: de bedrijfsregels plus de eigen voettekst, als css en als html.
        Dim voet_css As List(Of String) = DirectCast(data("_voet_bedrijf"), ScriptArray) _
            .Cast(Of Object).Select(Function(x) CStr(x)).ToList
        ' The own footer is HTML-decoded and split per line after CRLF becomes LF, so "a\r\nb"
        ' adds "a" and "b" after the company lines.
        If voettekst.Item1.Trim <> "" Then voet_css.AddRange(WebUtility.HtmlDecode(voettekst.Item1.Trim).Replace(vbCrLf, vbLf).Split(CType(vbLf, Char)))
        ' The same lines go out once joined with LF for CSS, and once HTML-encoded and joined with
        ' <br>.
        stijlObj("voet_css") = CssTekst(String.Join(vbLf, voet_css))
        stijlObj("voet_html") = String.Join("<br>", voet_css.Select(Function(x) HtmlEncodeOrEmpty(x)))

        Dim html As String
        Try
            html = sjabloon.Render(context)
        Catch ex As Exception
            Return New AfdrukResultaat() With {
                .Layout = "eigen sjabloon",
                .Fout = $"Fout in het sjabloon: {ex.Message}"}
        End Try

        ' Een voorbeeld-png krijgt een unieke naam onder `%TEMP%/PrivoNix/`, anders het
        ' pdf-pad van het document.
        Dim naar_pad = If(uitPad, If(png, Path.Combine(Path.GetTempPath(), "PrivoNix", $"voorbeeld-{Guid.NewGuid():N}.png"), CrystalAfdrukken.PdfPad(docNummer)))

        ' Eén chromium-proces zet de html om naar pdf of png (A4 = 794 × 1123 CSS-pixels,
        ' schaal 1.5). Een lege tekst betekent geen fout.
        Dim chromiumFout = Await Chromium.MaakAsync(html, naar_pad, png, 794, 1123, 1.5)
        ' An empty string means success.
        If chromiumFout <> "" Then Return New AfdrukResultaat() With {.Layout = "eigen lay-out", .Fout = chromiumFout}

        ' One page is the default: PNG output is never counted, and a PDF that cannot be opened
        ' also keeps 1 without an error.
        Dim pages = 1
        If pdf Then
            Try
                Using doc = PdfDocument.Open(naar_pad)
                    pages = doc.NumberOfPages
                End Using
            Catch
            End Try
        End If
        ' PdfPad also holds the path when the output is a PNG.
        Return New AfdrukResultaat() With {.PdfPad = naar_pad, .AantalPaginas = pages, .Layout = "eigen lay-out"}
    End Function

    ''' <summary>
    ''' With terugvallen off, an unknown id gives Nothing. Otherwise it falls back to the first
    ''' system row and then to an empty Bedrijf, so the result is never Nothing. bic is always
    ''' filled from bank1.
    ''' </summary>
    Friend Shared Async Function BedrijfGegevensAsync(conn As SqlConnection, bedrijfId As Integer, Optional terugvallen As Boolean = True) As Task(Of Bedrijf)
        Dim bedrijf As Bedrijf = Nothing
        ' id=0 wordt niet opgezocht en valt altijd terug op de eigen gegevens.
        If bedrijfId <> 0 Then
            bedrijf = Await conn.QuerySingleOrDefaultAsync(Of Bedrijf)(
                $"SELECT {BedrijfKolommen}, ISNULL(vat, N'') AS vat FROM TALTENIX.invoice_companies WHERE id = @bedrijfId", New With {bedrijfId})
            If bedrijf Is Nothing AndAlso Not terugvallen Then Return Nothing
        End If
        ' Terugvallen op de gegevens uit TALTENIX.[system].
        If bedrijf Is Nothing Then
            bedrijf = Await conn.QueryFirstOrDefaultAsync(Of Bedrijf)(
            $"SELECT TOP (1) {BedrijfKolommen}, ISNULL(VAT, N'') AS vat FROM TALTENIX.[system]")
        End If
        If bedrijf Is Nothing Then bedrijf = New Bedrijf
        bedrijf.bic = Await BicAsync(conn, bedrijf.bank1)
        Return bedrijf
    End Function

    ' Het BIC voor het gegeven IBAN uit TALTENIX.settings, of `""` als er niets gevonden wordt.
    Friend Shared Async Function BicAsync(conn As SqlConnection, iban As String) As Task(Of String)
        Dim sleutel = BicSleutel(iban)
        ' Without a key no query is run.
        If sleutel = "" Then Return ""

        Dim bic = Await conn.ExecuteScalarAsync(Of String)(
            "SELECT setting_value FROM TALTENIX.settings WHERE setting_key = @sleutel", New With {.sleutel = sleutel})
        ' A missing row or a NULL value both give an empty string.
        Return If(bic, "").Trim
    End Function

    ''' <summary>
    ''' The own template is used only for a kind with a key when KiesAsync returns a style with a
    ''' true flag. Any exception from KiesAsync is swallowed and leads to the standard print.
    ''' Without opties, prices are shown and the supplier code is off.
    ''' </summary>
    Public Async Function PdfAsync(soort As DocumentSoort, nummer As String, Optional opties As AfdrukOpties = Nothing) As Task(Of AfdrukResultaat) Implements IAfdrukken.PdfAsync
        Dim sleutel = Sleutelnaam(soort)
        If sleutel <> "" Then
            Dim keuze As (Huisstijl, Boolean) = (Nothing, False)
            Try
                keuze = Await KiesAsync(soort, sleutel, nummer)
            Catch
            End Try
            If keuze.Item1 IsNot Nothing AndAlso keuze.Item2 Then
                Return Await MaakAsync(soort, nummer, keuze.Item1, True, False, Nothing,
                                       opties IsNot Nothing AndAlso opties.PrijzenVerbergen,
                                       opties IsNot Nothing AndAlso opties.CodeLeverancier)
            End If
        End If
        ' Geen eigen sjabloon: de standaard-afdruk maakt de pdf.
        Return Await _crystal.PdfAsync(soort, nummer, opties)
    End Function

End Class
