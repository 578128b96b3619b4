' Builds a PDF from a set of fields, a house style and the company and client addresses. MaakAsync
' loads the "factuur" style and reads both addresses from the database, then passes everything to
' MaakHtml. MaakHtml HTML-encodes every value into a Scriban model and renders either the caller's
' own template or the built-in Standaard one. The resulting HTML goes to Chromium.MaakAsync. A
' template parse or render error is not thrown: it comes back in the same String result, in place
' of what Chromium.MaakAsync returns.
Imports PrivoNix.Eigen
Imports PrivoNix.Data
Imports Dapper
Imports Scriban
Imports Scriban.Runtime
Imports System.Globalization
Imports System.Net
Imports System.Threading

''' <summary>Eigen-PDF: render een veldenverzameling + huisstijl + gegevens van bedrijf &amp; klant naar
''' PDF via het Scriban-sjabloon (HTML) en Chromium. Standaardsjabloon ingebakken; door de gebruiker
''' eigen te maken zonder code — fouten in het eigen sjabloon vangen we af en geven we als melding terug.</summary>
Public NotInheritable Class EigenPdf

    ''' <summary>
    ''' Built-in template, used when the request carries no template of its own. It reads stijl,
    ''' bedrijf, klant, titel, tabel, datum, project and velden, but not waarden. All values arrive
    ''' already HTML-encoded, so they are written out as they are.
    ''' </summary>
    Public Const Standaard As String = "<!DOCTYPE html>
<html lang=""nl""><head><meta charset=""utf-8"">
<style>
@page { size: A4; margin: 16mm 16mm 18mm 16mm; }
body { font-family: '{{ stijl.lettertype }}', 'Segoe UI', Arial, sans-serif; font-size: {{ stijl.lettergrootte }}pt; color: #1b1f24; margin: 0; }
.kop { display: flex; justify-content: space-between; align-items: flex-start; margin-bottom: 12mm; }
.kop.rechts { flex-direction: row-reverse; }
.logo img { height: {{ stijl.logo_hoogte }}mm; }
.logo .naam { font-size: 20pt; font-weight: 700; color: {{ stijl.kleur }}; }
.bedrijf { font-size: 8.5pt; color: #555; line-height: 1.45; text-align: right; }
.kop.rechts .bedrijf { text-align: left; }
.klant { margin: 0 0 9mm 0; line-height: 1.45; }
h1 { color: {{ stijl.kleur }}; font-size: 17pt; margin: 0 0 1.5mm 0; }
.sub { color: #666; margin-bottom: 7mm; }
table { width: 100%; border-collapse: collapse; }
td { padding: 2mm 3mm; border-bottom: 0.3mm solid #e3e6ea; vertical-align: top; }
tr:first-child td { border-top: 0.6mm solid {{ stijl.kleur }}; }
td.label { width: 36%; color: #555; font-weight: 600; }
.voet { position: fixed; bottom: 0; left: 0; right: 0; font-size: 7.5pt; color: #777; text-align: center; }
</style></head><body>
<div class=""kop{{ if stijl.logo_rechts }} rechts{{ end }}"">
  <div class=""logo"">{{ if stijl.logo != """" }}<img src=""{{ stijl.logo }}"">{{ else }}<div class=""naam"">{{ bedrijf.naam }}</div>{{ end }}</div>
  <div class=""bedrijf"">{{ bedrijf.naam }}<br>{{ bedrijf.straat }}<br>{{ bedrijf.postcode }} {{ bedrijf.gemeente }}{{ if bedrijf.tel != """" }}<br>{{ bedrijf.tel }}{{ end }}{{ if bedrijf.email != """" }}<br>{{ bedrijf.email }}{{ end }}</div>
</div>
{{ if klant.naam != """" }}<div class=""klant""><strong>{{ klant.naam }}</strong><br>{{ klant.straat }}<br>{{ klant.postcode }} {{ klant.gemeente }}</div>{{ end }}
<h1>{{ titel }}</h1>
<div class=""sub"">{{ tabel }} · {{ datum }}{{ if project != """" }} · project {{ project }}{{ end }}</div>
<table>
{{ for v in velden }}<tr><td class=""label"">{{ v.label }}</td><td>{{ v.waarde }}</td></tr>
{{ end }}</table>
{{ if stijl.bedrijfsgegevens }}<div class=""voet"">{{ bedrijf.naam }} · {{ bedrijf.straat }}, {{ bedrijf.postcode }} {{ bedrijf.gemeente }}{{ if bedrijf.btw != """" }} · btw {{ bedrijf.btw }}{{ end }}</div>{{ end }}
</body></html>"

    ''' <summary>
    ''' Only Shared members exist, so no instance can be made.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>Maak van vraag + huisstijl + bedrijf + klant een PDF in <paramref name="uit"/>; retourneert het pad of de foutmelding van het sjabloon.</summary>
    Public Shared Async Function MaakAsync(db As TaltenixDatabase, vraag As EigenPdfVraag, uit As String) As Task(Of String)
        ' If LeesAsync returns Nothing or throws anything, the default Huisstijl is used, so a
        ' missing or broken style never blocks the PDF.
        Dim stijl As Huisstijl
        Try
            stijl = If(Await New SjabloonAfdrukken(db, Nothing).LeesAsync("factuur"), New Huisstijl)
        Catch
            stijl = New Huisstijl
        End Try

        ' gegevens van bedrijf (system) en klant (relation)
        Dim bedrijf As Adres
        ' Stays Nothing unless a client lookup runs and finds a row.
        Dim klant As Adres = Nothing
        Using con = Await db.OpenAsync(CancellationToken.None)
            ' ISNULL turns every NULL column into an empty string. If the table has no row, the
            ' result is Nothing, which is replaced before rendering.
            bedrijf = Await con.QueryFirstOrDefaultAsync(Of Adres)("
SELECT TOP (1) ISNULL(name, N'') AS Naam, ISNULL(street, N'') AS Straat, ISNULL(zipcode, N'') AS Postcode, ISNULL(city, N'') AS Gemeente,
       ISNULL(tel, N'') AS Tel, ISNULL(email, N'') AS Email, ISNULL(VAT, N'') AS Btw
FROM TALTENIX.[system]")
            ' A RelatieId of zero or less skips the lookup. An id with no matching row also leaves
            ' klant as Nothing.
            If vraag.RelatieId > 0 Then
                klant = Await con.QueryFirstOrDefaultAsync(Of Adres)("
SELECT ISNULL(name, N'') AS Naam, ISNULL(street, N'') AS Straat, ISNULL(zipcode, N'') AS Postcode, ISNULL(city, N'') AS Gemeente,
       ISNULL(tel1, N'') AS Tel, ISNULL(email, N'') AS Email, ISNULL(vat, N'') AS Btw
FROM TALTENIX.relation WHERE id = @id", New With {.id = vraag.RelatieId})
            End If
        End Using

        ' Missing addresses become empty Adres objects so the template's != "" checks work; for
        ' example, an empty klant.naam hides the whole client block.
        Dim resultaat = MaakHtml(vraag, stijl, If(bedrijf, New Adres), If(klant, New Adres))
        If resultaat.fout <> "" Then Return resultaat.fout
        Return Await Chromium.MaakAsync(resultaat.html, uit, False, 794, 1123, 1.5)
    End Function

    ''' <summary>
    ''' Property names match the SQL column aliases so Dapper can map them. The "" defaults keep
    ''' unmapped fields non-null.
    ''' </summary>
    Private Class Adres
        Public Property Naam As String = ""
        Public Property Straat As String = ""
        Public Property Postcode As String = ""
        Public Property Gemeente As String = ""
        Public Property Tel As String = ""
        Public Property Email As String = ""
        Public Property Btw As String = ""
    End Class

    ''' <summary>
    ''' Nothing is treated as an empty string before encoding.
    ''' </summary>
    Private Shared Function H(s As String) As String
        Return WebUtility.HtmlEncode(If(s, ""))
    End Function

    ' meerregelige waarde -> HTML: behoud regeleindes als <br>
    Private Shared Function Regels(s As String) As String
        ' Encoding happens first so the inserted <br> tags are not escaped. CRLF is replaced
        ' before lone LF or CR, so "a\r\nb" yields one <br>, not two. Trim drops leading and
        ' trailing blank lines.
        Return H(If(s, "").Trim()).Replace(vbCrLf, "<br>").Replace(vbLf, "<br>").Replace(vbCr, "<br>")
    End Function

    Private Shared Function AdresObject(a As Adres) As ScriptObject
        Return New ScriptObject From {
            {"naam", H(a.Naam)}, {"straat", H(a.Straat)}, {"postcode", H(a.Postcode)},
            {"gemeente", H(a.Gemeente)}, {"tel", H(a.Tel)}, {"email", H(a.Email)}, {"btw", H(a.Btw)}}
    End Function

    ''' <summary>
    ''' On success fout is empty. On a template error html is empty and fout holds the message.
    ''' </summary>
    Private Shared Function MaakHtml(vraag As EigenPdfVraag, stijl As Huisstijl, bedrijf As Adres, klant As Adres) As (html As String, fout As String)
        ' array voor de lus over de velden + een map met waarden op naam; beide Scriban-waarden (labels/waarden ge-"html-encodeerd")
        Dim velden As New ScriptArray
        ' Rows keep the order of vraag.Velden, with the key as label and the value as multi-line
        ' cell text.
        For Each v In vraag.Velden
            velden.Add(New ScriptObject From {{"label", H(v.Key)}, {"waarde", Regels(v.Value)}})
        Next
        ' Gives custom templates access by name, as waarden.<key>. A repeated key keeps the last
        ' value.
        Dim waarden As New ScriptObject
        For Each v In vraag.Waarden
            waarden(v.Key) = Regels(v.Value)
        Next

        Dim logo = ""
        ' A logo of four bytes or fewer counts as no logo, and the template then shows the company
        ' name instead.
        If stijl.Logo IsNot Nothing AndAlso stijl.Logo.Length > 4 Then
            ' The media type comes from the leading bytes: the two checked bytes give JPEG, a
            ' leading "<" gives SVG, and anything else is labelled PNG.
            Dim soort = If(stijl.Logo(0) = &HFF AndAlso stijl.Logo(1) = &HD8, "image/jpeg", If(stijl.Logo(0) = AscW("<"c), "image/svg+xml", "image/png"))
            logo = $"data:{soort};base64,{Convert.ToBase64String(stijl.Logo)}"
        End If

        ' The date is always day/month/year with slashes, whatever the culture. The font size
        ' prints without trailing zeros, e.g. 10.0 gives "10" and 10.5 gives "10.5". The logo
        ' height is at least 8, so 5 gives "8". logo_rechts is true only for the exact string
        ' "rechts".
        Dim model As New ScriptObject From {
            {"titel", H(vraag.Titel)}, {"tabel", H(vraag.Tabel)}, {"project", H(vraag.Project)},
            {"datum", DateTime.Today.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture)},
            {"velden", velden}, {"waarden", waarden}, {"bedrijf", AdresObject(bedrijf)}, {"klant", AdresObject(klant)},
            {"stijl", New ScriptObject From {
                {"kleur", H(If(String.IsNullOrWhiteSpace(stijl.Kleur), "#1F4E79", stijl.Kleur))},
                {"lettertype", H(If(String.IsNullOrWhiteSpace(stijl.Lettertype), "Segoe UI", stijl.Lettertype))},
                {"lettergrootte", stijl.Lettergrootte.ToString("0.#", CultureInfo.InvariantCulture)},
                {"logo", logo}, {"logo_rechts", stijl.LogoPositie = "rechts"},
                {"logo_hoogte", Math.Max(8, stijl.LogoHoogte).ToString(CultureInfo.InvariantCulture)},
                {"bedrijfsgegevens", stijl.Bedrijfsgegevens}}}}

        ' An empty or whitespace-only custom template falls back to Standaard.
        Dim tekst = If(String.IsNullOrWhiteSpace(vraag.Sjabloon), Standaard, vraag.Sjabloon)
        Dim sjabloon = Template.Parse(tekst)
        ' All parse messages are joined with "; " into a single error string.
        If sjabloon.HasErrors Then Return ("", "Fout in het sjabloon van de PDF: " & String.Join("; ", sjabloon.Messages.Select(Function(m) m.ToString())))

        ' With StrictVariables off, unknown names in a user template render as empty instead of
        ' failing. A loop that passes LoopLimit raises an error, which the Catch below turns into
        ' a message.
        Dim context As New TemplateContext With {.StrictVariables = False, .LoopLimit = 10000}
        ' Makes the model keys available as top-level names such as titel and stijl.
        context.PushGlobal(model)
        Try
            Return (sjabloon.Render(context), "")
        Catch ex As Exception
            ' Runtime errors in the template are returned with the same prefix as parse errors.
            Return ("", "Fout in het sjabloon van de PDF: " & ex.Message)
        End Try
    End Function

End Class
