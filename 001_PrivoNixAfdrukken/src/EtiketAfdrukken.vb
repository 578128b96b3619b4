' Turns articles from the database into label data and renders label designs as HTML sheets, which
' become PNG previews or PDFs through `Chromium.MaakAsync`. The search methods (`ZoekAsync`,
' `OpLocatieAsync`, `VanBestelbonAsync`) all use the shared `ArtikelSql` query and the `Artikel`
' conversion. The location and order-form searches first collect `EtiketVraag` requests and then
' pass them to `ArtikelsAsync`. `Html` expands each article by its `Aantal`, places the copies
' through `Etiketvel.Plekken`, and draws every design element per label. Designs are stored as
' JSON in `erp_etiket`, and `BewaarAsync` creates that table on the first save.
Imports System.Net
Imports System.Text
Imports System.Text.Json
Imports Dapper
Imports Microsoft.Data.SqlClient
Imports PrivoNix.Etiketten
Imports PrivoNix.Data

''' <summary>
''' De databasekant van de etiketten: zoeken, bladzijdes opmaken, bewaren en aflezen.
''' </summary>
Public Class EtiketAfdrukken
    Implements PrivoNix.Etiketten.IEtiketten

    ''' <summary>
    ''' Supplies the connections, plus the hidden-cost flag, the `Sys` prefix and the user name that
    ''' the queries and saves use.
    ''' </summary>
    Private ReadOnly _db As PrivoNix.Data.TaltenixDatabase

    Public Sub New(db As PrivoNix.Data.TaltenixDatabase)
        _db = db
    End Sub

    ''' <summary>Hoogstens zoveel etiketten in één keer.</summary>
    Public Const Maximum As Integer = 3000

    '''<summary>
    ''' Maakt de tabel aan waarin de etiketontwerpen bewaard worden, als ze nog ontbreekt.<br/><br/>
    ''' - id - int identity - Sleutelveld<br/>
    ''' - naam - naam van het ontwerp<br/>
    ''' - instellingen - het ontwerp als JSON<br/>
    ''' - ts_modif<br/>
    ''' - user_modif<br/>
    '''</summary>
    Private Const MaakTabel As String = "
IF OBJECT_ID(N'TALTENIX.erp_etiket', N'U') IS NULL
CREATE TABLE TALTENIX.erp_etiket (
    id int IDENTITY(1, 1) NOT NULL CONSTRAINT PK_erp_etiket PRIMARY KEY,
    naam nvarchar(100) NOT NULL, instellingen nvarchar(max) NOT NULL, ts_modif datetime NULL, user_modif nvarchar(15) NULL);"

#Region "Artikels opzoeken"

    ''' <summary>Een artikel zoals het in de rasters verschijnt — de prijzen en de leverancier alsmede de codes.</summary>
    Private Class ArtRij
        ''' <summary>
        ''' Dapper fills these properties by name, so each alias in `ArtikelSql` must match a
        ''' property name exactly.
        ''' </summary>
        Public Property ArtId As Integer
        Public Property Code As String = ""
        Public Property Code2 As String = ""
        Public Property Omschrijving As String = ""
        Public Property Eenheid As String = ""
        Public Property Advies As Double
        Public Property Vp1 As Double
        Public Property Vp2 As Double
        Public Property Vp3 As Double
        Public Property Kost As Double
        Public Property Bijdragen As Double
        Public Property Btw As Double
        Public Property Leverancier As String = ""
        Public Property RefLeverancier As String = ""
        Public Property Merk As String = ""
        Public Property Ean As String = ""
        Public Property Groep As String = ""
        ''' <summary>
        ''' This is 0 when the article has no stock location row, because of the `ISNULL` in
        ''' `ArtikelSql`.
        ''' </summary>
        Public Property LocatieId As Integer
        Public Property Locatie As String = ""
        Public Property Plaats As String = ""
    End Class

    ''' <summary>De gewone artikelzoekopdracht, met de kolommen die de etiketten vragen.</summary>
    Private Function ArtikelSql(waar As String) As String
        ' When cost prices are hidden, the query returns 0, so `Artikel` leaves both cost-price
        ' fields empty.
        Dim kost = If(_db.KostprijzenVerborgen, "CAST(0 AS float)", "ISNULL(m.costprice, 0)")
        ' `waar` is pasted in verbatim, so a caller can append `ORDER BY` and `OFFSET` to it, as
        ' `ZoekAsync` does. The supplier reference comes first from `mat_supplier` for the main
        ' supplier, then from stock. The EAN is the trimmed `m.ref`, falling back to the stock
        ' ref. The location prefers the default row, then a row with stock, then the lowest
        ' `location_id`. VAT defaults to 21 when no VAT row matches.
        Return $"
SELECT m.id AS ArtId, ISNULL(m.call_id, N'') AS Code, ISNULL(m.call_id2, N'') AS Code2, ISNULL(m.descr_l1, N'') AS Omschrijving, ISNULL(m.unit, N'') AS Eenheid,
       ISNULL(m.catalog_price, 0) AS Advies, ISNULL(m.sales_price_1, 0) AS Vp1, ISNULL(m.sales_price_2, 0) AS Vp2, ISNULL(m.sales_price_3, 0) AS Vp3,
       {kost} AS Kost, ISNULL(m.recupel_excl, 0) + ISNULL(m.auvibel, 0) + ISNULL(m.bebat, 0) AS Bijdragen, ISNULL(v.percentage, 21) AS Btw,
       ISNULL(r.name, N'') AS Leverancier, ISNULL(ms.supp_ref, ISNULL(s.supp_ref, N'')) AS RefLeverancier, ISNULL(ve.vendor, N'') AS Merk,
       COALESCE(NULLIF(LTRIM(RTRIM(m.ref)), N''), NULLIF(LTRIM(RTRIM(s.ref)), N''), N'') AS Ean, ISNULL(g.descr_l1, N'') AS Groep,
       ISNULL(sl.location_id, 0) AS LocatieId, ISNULL(loc.location, N'') AS Locatie, ISNULL(sl.position, N'') AS Plaats
FROM TALTENIX.material AS m
LEFT JOIN {_db.Sys}vat_code AS v ON v.id = m.vat_code
LEFT JOIN TALTENIX.relation AS r ON r.id = m.supplier_id
LEFT JOIN TALTENIX.vendor AS ve ON ve.id = m.vendor_id
LEFT JOIN TALTENIX.[group] AS g ON g.id = m.group_id
OUTER APPLY (SELECT TOP (1) x.supp_ref FROM TALTENIX.mat_supplier AS x WHERE x.mat_id = m.id AND x.supplier_id = m.supplier_id AND ISNULL(x.supp_ref, N'') <> N'') AS ms
OUTER APPLY (SELECT TOP (1) x.ref, x.supp_ref FROM TALTENIX.stock AS x WHERE x.art_id = m.id AND x.art_type = 1) AS s
OUTER APPLY (SELECT TOP (1) x.location_id, x.position FROM TALTENIX.stock_location AS x WHERE x.art_id = m.id AND x.art_type = 1
             ORDER BY CASE WHEN x.fl_default = 1 THEN 0 ELSE 1 END, CASE WHEN ISNULL(x.qty_on_stock, 0) > 0 THEN 0 ELSE 1 END, x.location_id) AS sl
LEFT JOIN TALTENIX.location AS loc ON loc.id = sl.location_id
WHERE {waar}"
    End Function

    Private Shared Sub ZetPlaats(a As EtiketArtikel, locatie As String, plaats As String)
        a.Waarden("locatie") = locatie
        a.Waarden("plaats") = plaats
        ' With "A" and "12" the result is "A / 12". When either part is empty, plain concatenation
        ' yields just the other part, or "" when both are empty.
        a.Waarden("locatie_plaats") = If(locatie <> "" AndAlso plaats <> "", locatie & " / " & plaats, locatie & plaats)
    End Sub

    Private Shared Function Euro(d As Double) As String
        ' The value is rounded half away from zero and then formatted with Belgian-Dutch
        ' separators, so 1234.5 gives "€ 1.234,50".
        Return "€ " & Math.Round(d, 2, MidpointRounding.AwayFromZero).ToString("N2", Globalization.CultureInfo.GetCultureInfo("nl-BE"))
    End Function

    ''' <summary>De artikelgegevens voor op de etiketten, op de gevraagde prijs.</summary>
    Private Shared Function Artikel(r As ArtRij, prijs As Integer) As EtiketArtikel
        ' `prijs` 1 to 3 picks a sales price. Any other value, or a zero sales price, falls back
        ' to the catalog price (`Advies`). Example: Vp1 10, Bijdragen 0.50, Btw 21 gives excl
        ' 10.50 and incl 12.705, shown as "€ 12,71".
        Dim netto As Double
        Select Case prijs
            Case 3
                netto = r.Vp3
            Case 2
                netto = r.Vp2
            Case 1
                netto = r.Vp1
            Case Else
                netto = 0
        End Select
        If netto = 0 Then netto = r.Advies
        Dim excl = netto + r.Bijdragen
        Dim inclusief = excl * (1 + r.Btw / 100)
        Dim a As New EtiketArtikel With {.ArtId = r.ArtId, .ArtType = 1}
        a.Waarden("code") = r.Code.Trim()
        a.Waarden("code2") = r.Code2.Trim()
        a.Waarden("omschrijving") = r.Omschrijving.Trim()
        a.Waarden("eenheid") = r.Eenheid.Trim()
        ' A zero amount gives an empty field, so the label shows no price instead of "€ 0,00".
        a.Waarden("prijs_excl") = If(excl = 0, "", Euro(excl))
        a.Waarden("prijs_incl") = If(inclusief = 0, "", Euro(inclusief))
        a.Waarden("prijs_eenheid") = If(inclusief = 0, "", Euro(inclusief) & If(r.Eenheid.Trim() <> "", " / " & r.Eenheid.Trim(), ""))
        ' The gross price includes the contributions only when a catalog price exists. Otherwise
        ' it stays 0, and both gross fields stay empty.
        Dim brutoExcl = If(r.Advies = 0, 0, r.Advies + r.Bijdragen)
        a.Waarden("brutoprijs_excl") = If(brutoExcl = 0, "", Euro(brutoExcl))
        a.Waarden("brutoprijs_incl") = If(brutoExcl = 0, "", Euro(brutoExcl * (1 + r.Btw / 100)))
        a.Waarden("kostprijs_excl") = If(r.Kost = 0, "", Euro(r.Kost))
        a.Waarden("kostprijs_incl") = If(r.Kost = 0, "", Euro(r.Kost * (1 + r.Btw / 100)))
        a.Waarden("leverancier") = r.Leverancier.Trim()
        a.Waarden("ref_leverancier") = r.RefLeverancier.Trim()
        a.Waarden("merk") = r.Merk.Trim()
        ' An empty EAN, or one made only of zeros, is stored as "" so no meaningless code is
        ' printed.
        a.Waarden("ean") = If(r.Ean.Trim().All(Function(c) c = "0"c), "", r.Ean.Trim())
        a.Waarden("groep") = r.Groep.Trim()
        ' The date is stamped when the article is built, not when it is printed.
        a.Waarden("datum") = Date.Today.ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture)
        ZetPlaats(a, r.Locatie.Trim(), r.Plaats.Trim())
        Return a
    End Function

    Private Shared Function Bestandsnaam(s As String) As String
        ' Each character not allowed in a file name becomes "_". The result is trimmed and then
        ' cut to 40 characters, so a trailing space can remain after the cut.
        Dim naam = New String(If(s, "").Select(Function(c) If(System.IO.Path.GetInvalidFileNameChars.Contains(c), "_"c, c)).ToArray()).Trim()
        Return If(naam.Length <= 40, naam, naam.Substring(0, 40))
    End Function

    ''' <summary>Een millimeter als CSS-maat, op een honderdste na.</summary>
    Private Shared Function Mm(d As Double) As String
        ' The value is rounded to two decimals and printed without trailing zeros, using a dot as
        ' decimal separator. So 12.5 gives "12.5" and 3.0 gives "3".
        Return Math.Round(d, 2).ToString("0.##", Globalization.CultureInfo.InvariantCulture)
    End Function

#End Region

#Region "De bladzijdes opmaken"

    ''' <summary>
    ''' De volledige HTML van alle bladzijdes, één etiket na het andere. Elke bladzijde heeft de maat van
    ''' het papier; pagina-einden komen op de juiste plaats, zodat de printer ze als bladzijdes afdrukt.
    ''' </summary>
    Public Shared Function Html(ontwerp As PrivoNix.Etiketten.EtiketOntwerp, artikels As List(Of EtiketArtikel), start As Integer, voorbeeld As Boolean) As String
        Dim f = ontwerp.Formaat
        ' Elk artikel van zijn aantal: zegt het veld acht, zijn er dan acht etiketten.
        Dim etiketArtikels = New List(Of EtiketArtikel)()
        For Each a In artikels
            ' A negative `Aantal` counts as 0 copies. `Exit For` leaves only the inner loop, but
            ' each later article hits the same check at once, so the list never exceeds `Maximum`.
            For i = 1 To Math.Max(0, a.Aantal)
                If etiketArtikels.Count >= Maximum Then Exit For
                etiketArtikels.Add(a)
            Next
        Next

        ' Slot `i` belongs to `etiketArtikels(i)`. The page count is the highest `Pagina` plus
        ' one, and an empty list still yields one blank sheet.
        Dim plekken = PrivoNix.Etiketten.Etiketvel.Plekken(f, start, etiketArtikels.Count)
        Dim bladzijdes = If(plekken.Count = 0, 1, plekken.Max(Function(p) p.Pagina) + 1)
        ' Een voorbeeld beperken tot de eerste bladzijde; afdrukken alleen tot het laatste etiket.
        If voorbeeld Then bladzijdes = 1

        Dim b = f.PapierBreedte
        Dim h = f.PapierHoogte
        Dim sz = Function(d As Double) Mm(d) & "mm"
        ' Quotes and semicolons are removed so the name stays inside the single-quoted
        ' `font-family` value in the CSS.
        Dim lettertype = If(ontwerp.Lettertype, "Segoe UI").Replace("'", "").Replace(";", "").Replace("""", "")
        Dim uitvoer As New StringBuilder()
        uitvoer.Append("<!doctype html><html><head><meta charset=""utf-8""><style>")
        ' De blad volgens de kant van het papier; de etiketten met hoogtes in mm, zodat ze op het mm-
        ' formaat uitkomen ongeacht de schermresolutie.
        uitvoer.Append($"@page {{ size: {Mm(b)}mm {Mm(h)}mm; margin: 0 }}")
        uitvoer.Append("* { box-sizing: border-box; -webkit-print-color-adjust: exact; print-color-adjust: exact }")
        uitvoer.Append("html, body { margin: 0; padding: 0; background: #fff }")
        uitvoer.Append($"body {{ font-family: '{lettertype}', 'Segoe UI', Arial, sans-serif; color: #000 }}")
        ' Each sheet ends with a page break, and the `last-child` rule removes it from the final
        ' sheet so no empty page follows.
        uitvoer.Append($".vel {{ position: relative; width: {sz(b)}; height: {sz(h)}; overflow: hidden; break-after: page }}")
        uitvoer.Append(".vel:last-child { break-after: auto }")
        uitvoer.Append($".et {{ position: absolute; width: {sz(f.Breedte)}; height: {sz(f.Hoogte)}; overflow: hidden }}")
        ' Een rand rond elk etiket, als het ontwerp erom vraagt.
        uitvoer.Append(".et.rand { outline: .2mm solid #888; outline-offset: -.1mm }")
        ' Een lege plek op het vel: een streepje voor hij ingevuld is, alleen op het scherm.
        uitvoer.Append(".et.leeg { outline: .2mm dashed #c8ccd2; outline-offset: -.1mm }")
        uitvoer.Append(".el { position: absolute; overflow: hidden; line-height: 1.15; overflow-wrap: anywhere }")
        uitvoer.Append(".el svg { display: block }")
        uitvoer.Append("</style></head><body>")

        For p = 0 To bladzijdes - 1
            uitvoer.Append("<div class=""vel"">")
            ' De lege plekken van de eerste bladzijde enkel op het scherm, als zegel van welke plekken
            ' nog vrij zijn; op een vooraf bedrukt vel nl. enkel de etiketten zelf.
            If voorbeeld AndAlso Not f.Printer Then
                ' The full grid of one sheet is computed from slot 1, whatever `start` is. It is
                ' written before the filled labels, so those are drawn on top of the dashed
                ' outlines.
                For Each leeg In PrivoNix.Etiketten.Etiketvel.Plekken(f, 1, f.PerVel)
                    uitvoer.Append($"<div class=""et leeg"" style=""left:{sz(leeg.X)};top:{sz(leeg.Y)}""></div>")
                Next
            End If
            For i = 0 To plekken.Count - 1
                ' Every page scans all slots and keeps only those whose `Pagina` matches, which
                ' preserves the pairing between slot index and label index.
                If plekken(i).Pagina <> p Then Continue For
                Dim pl = plekken(i)
                uitvoer.Append($"<div class=""et{If(ontwerp.Rand, " rand", "")}"" style=""left:{sz(pl.X)};top:{sz(pl.Y)}"">")
                For Each el In ontwerp.Elementen
                    uitvoer.Append(Element(el, etiketArtikels(i)))
                Next
                uitvoer.Append("</div>")
            Next
            uitvoer.Append("</div>")
        Next
        uitvoer.Append("</body></html>")
        Return uitvoer.ToString()
    End Function

    ''' <summary>De tekst van een code-element: een vuladres vult het aan voor een artikel, een vaste een tekstveld.</summary>
    Public Shared Function CodeInhoud(el As EtiketElement, a As EtiketArtikel) As String
        ' A field of "tekst" means the element's own text is filled in as a template for this
        ' article. Any other field reads the article value directly.
        If el.Veld = "tekst" Then Return a.Vul(el.Tekst).Trim()
        Dim waarde = a.Waarde(el.Veld).Trim()
        ' An EAN element on an article without an EAN falls back to the article code, so the
        ' barcode still has content.
        If waarde = "" AndAlso el.Veld = "ean" Then waarde = a.Waarde("code").Trim()
        Return waarde
    End Function

    ''' <summary>De tekst van een gewoon tekstveld: vuladresbrokken vullen een tekstveld aan, de rest neemt de waarde.</summary>
    Public Shared Function TekstInhoud(el As EtiketElement, a As EtiketArtikel) As String
        ' Only a text element uses its template. Every other kind shows the value of its field
        ' untrimmed, and `Element` skips the element when that value is blank.
        Return If(el.Soort = "tekst", a.Vul(el.Tekst), a.Waarde(el.Veld))
    End Function

    ''' <summary>Wat in een element staat, als HTML; de etiketten een per bladzijde meten zichzelf af.</summary>
    Private Shared Function Element(el As EtiketElement, a As EtiketArtikel) As String
        ' Het hokje waarin het element staat; de hoogte meegezonden, want een code heeft een vaste beeldverhouding.
        Dim kader = $"left:{Mm(el.X)}mm;top:{Mm(el.Y)}mm;width:{Mm(el.Breedte)}mm;height:{Mm(el.Hoogte)}mm"
        Select Case el.Soort
            Case "streepjescode"
                ' An empty SVG, for instance from empty content, drops the whole element instead
                ' of leaving an empty box.
                Dim svg = Streepjescode.Svg(CodeInhoud(el, a), el.Breedte, el.Hoogte, el.MetTekst, "#000")
                Return If(svg = "", "", $"<div class=""el"" style=""{kader}"">{svg}</div>")
            Case "qr"
                ' The QR is square, so it takes the smaller side of the box.
                Dim svg = QrSvg(CodeInhoud(el, a), Math.Min(el.Breedte, el.Hoogte))
                Return If(svg = "", "", $"<div class=""el"" style=""{kader}"">{svg}</div>")
            Case Else
                Dim tekst = TekstInhoud(el, a)
                ' Text that is only white space produces no element at all.
                If tekst.Trim() = "" Then Return ""
                ' Any alignment other than "rechts" or "midden" is left-aligned.
                Dim tekstUitlijning = If(el.Uitlijning = "rechts", "right", If(el.Uitlijning = "midden", "center", "left"))
                ' The font size is clamped to 4–72 pt, so a size of 100 prints at 72.
                Dim lettergrootte = Math.Max(4, Math.Min(72, el.Grootte)).ToString("0.#", Globalization.CultureInfo.InvariantCulture)
                ' The text is HTML-encoded before adding `<br>`. CRLF is replaced first, so a
                ' Windows line end gives one break and not two.
                Return $"<div class=""el"" style=""{kader};font-size:{lettergrootte}pt;font-weight:{If(el.Vet, 700, 400)};text-align:{tekstUitlijning}"">" &
                       WebUtility.HtmlEncode(tekst).Replace(vbCrLf, "<br>").Replace(vbLf, "<br>") & "</div>"
        End Select
    End Function

    ''' <summary>
    ''' De modules voor een qr-code uit tekst: ja waar het zwart zijn moet — voor de afdrukken zelf
    ''' en de vooraanzichten op het scherm, waar een eigen symbolenkleur de zwarte kleur invult.
    ''' </summary>
    Public Shared Function QrModules(tekst As String) As Boolean(,)
        ' Null or empty text returns `Nothing`, which `QrSvg` turns into an empty string.
        If String.IsNullOrEmpty(tekst) Then Return Nothing
        Using gen As New QRCoder.QRCodeGenerator()
            ' The QR is generated at error-correction level M.
            Using d = gen.CreateQrCode(tekst, QRCoder.QRCodeGenerator.ECCLevel.M)
                Dim n = d.ModuleMatrix.Count
                Dim zwart As Boolean(,) = New Boolean(n - 1, n - 1) {}
                For y = 0 To n - 1
                    For x = 0 To n - 1
                        ' `ModuleMatrix` is indexed by row first, so it is transposed here into
                        ' `(x, y)` order.
                        zwart(x, y) = d.ModuleMatrix(y)(x)
                    Next
                Next
                Return zwart
            End Using
        End Using
    End Function

    ''' <summary>En de zelfde qr als SVG, haarscherp en in het bestand — ook voor de digitale pdf's.</summary>
    Public Shared Function QrSvg(tekst As String, zijde As Double) As String
        Dim zwart = QrModules(tekst)
        If zwart Is Nothing OrElse zijde <= 0 Then Return ""
        Dim n = zwart.GetLength(0)
        Dim svg As New StringBuilder()
        ' The `viewBox` is one unit per module and is scaled to `zijde` mm, while `crispEdges`
        ' keeps the module edges sharp.
        svg.Append($"<svg xmlns=""http://www.w3.org/2000/svg"" width=""{Mm(zijde)}mm"" height=""{Mm(zijde)}mm"" viewBox=""0 0 {n} {n}"" shape-rendering=""crispEdges""><path fill=""#000"" d=""")
        For y = 0 To n - 1
            Dim x = 0
            While x < n
                If Not zwart(x, y) Then
                    x += 1
                Else
                    ' Adjacent black modules on a row are merged into one rectangle. Black at x
                    ' 2–4 on row 3 gives "M2 3h3v1h-3z", which keeps the path short.
                    Dim eind = x
                    While eind < n AndAlso zwart(eind, y)
                        eind += 1
                    End While
                    svg.Append($"M{x} {y}h{eind - x}v1h-{eind - x}z")
                    x = eind
                End If
            End While
        Next
        svg.Append(""" /></svg>")
        Return svg.ToString()
    End Function

#End Region

#Region "Zoeken"

    Public Async Function ZoekAsync(tekst As String, prijs As Integer, maximum As Integer) As Task(Of List(Of EtiketArtikel)) Implements PrivoNix.Etiketten.IEtiketten.ZoekAsync
        ' An empty search returns an empty list without opening a connection.
        Dim vraag = If(tekst, "").Trim()
        If vraag = "" Then Return New List(Of EtiketArtikel)()
        Using cn = Await _db.OpenAsync()
            ' LIKE matches from the start on both codes, an exact match on ref, or anywhere in
            ' the description. "[", "%" and "_" are bracketed so they match literally. Spaces in
            ' the description pattern become "%", so "rode lamp" also finds "rode led lamp".
            ' An exact code match sorts first, and at most @maximum rows come back.
            Dim rijen = Await cn.QueryAsync(Of ArtRij)(ArtikelSql("(m.call_id LIKE @begin OR m.call_id2 LIKE @begin OR m.ref = @t OR m.descr_l1 LIKE @patroon) ORDER BY CASE WHEN m.call_id = @t THEN 0 ELSE 1 END, m.call_id OFFSET 0 ROWS FETCH NEXT @maximum ROWS ONLY"),
                New With {.t = vraag, .begin = vraag.Replace("[", "[[]").Replace("%", "[%]").Replace("_", "[_]") & "%", .patroon = "%" & vraag.Replace("[", "[[]").Replace("%", "[%]").Replace("_", "[_]").Replace(" ", "%") & "%", .maximum = maximum})
            ' Each row is converted at the requested price level, keeping the SQL order.
            Return rijen.Select(Function(r) Artikel(r, prijs)).ToList()
        End Using
    End Function

    Public Async Function OpLocatieAsync(locatieId As Integer, plaats As String, prijs As Integer) As Task(Of List(Of EtiketArtikel)) Implements PrivoNix.Etiketten.IEtiketten.OpLocatieAsync
        Dim vragen As List(Of EtiketVraag)
        Using cn = Await _db.OpenAsync()
            ' An empty `plaats` selects every position on the location. Each article gets one
            ' label, and rows are ordered by position and then by code.
            vragen = (Await cn.QueryAsync(Of EtiketVraag)("
SELECT sl.art_id AS ArtId, 1 AS ArtType, sl.location_id AS LocatieId, ISNULL(sl.position, N'') AS Plaats, 1 AS Aantal
FROM TALTENIX.stock_location AS sl INNER JOIN TALTENIX.material AS m ON m.id = sl.art_id
WHERE sl.art_type = 1 AND sl.location_id = @locatieId AND (@plaats = N'' OR ISNULL(sl.position, N'') = @plaats)
ORDER BY ISNULL(sl.position, N''), m.call_id",
                New With {.locatieId = locatieId, .plaats = (If(plaats, "")).Trim()})).ToList()
        End Using
        ' `ArtikelsAsync` adds the article data and the location name for each request, in this
        ' order.
        Return Await ArtikelsAsync(vragen, prijs)
    End Function

    Public Async Function VanBestelbonAsync(nummer As String, perStuk As Boolean, prijs As Integer) As Task(Of List(Of EtiketArtikel)) Implements PrivoNix.Etiketten.IEtiketten.VanBestelbonAsync
        Dim lijnen As List(Of (ArtId As Integer, Aantal As Double, LocatieId As Integer, Plaats As String))
        Using cn = Await _db.OpenAsync()
            ' Only lines whose `art_type` is 1 and that have an `art_id` are read, in the order of
            ' `seq_nr`.
            lijnen = (Await cn.QueryAsync(Of (ArtId As Integer, Aantal As Double, LocatieId As Integer, Plaats As String))("
SELECT l.art_id, ISNULL(l.quantity, 0), ISNULL(l.location_id, 0), ISNULL(l.position, N'')
FROM TALTENIX.order_line AS l WHERE l.invoice_id = @nummer AND ISNULL(l.art_type, 0) = 1 AND ISNULL(l.art_id, 0) > 0 ORDER BY l.seq_nr",
                New With {.nummer = nummer})).ToList()
        End Using
        ' With `perStuk`, the quantity is rounded up and clamped to 1–999, so 2.3 gives 3, 0 gives
        ' 1 and 1500 gives 999. Without it, each line gives one label.
        Dim vragen = lijnen.Select(Function(l) New EtiketVraag With {
                        .ArtId = l.ArtId, .LocatieId = l.LocatieId, .Plaats = l.Plaats,
                        .Aantal = If(perStuk, CInt(Math.Max(1, Math.Min(999, Math.Ceiling(l.Aantal)))), 1)}).ToList()
        Return Await ArtikelsAsync(vragen, prijs)
    End Function

    Public Async Function VoorbeeldAsync(ontwerp As PrivoNix.Etiketten.EtiketOntwerp, artikels As List(Of EtiketArtikel), start As Integer) As Task(Of LayoutVoorbeeld) Implements PrivoNix.Etiketten.IEtiketten.VoorbeeldAsync
        Dim f = ontwerp.Formaat
        ' An invalid format returns its message before any HTML is built.
        Dim fout = f.Controleer()
        If fout <> "" Then Return New LayoutVoorbeeld With {.Fout = fout}
        Dim opmaak = Html(ontwerp, artikels, start, True)
        ' Millimetres are converted to pixels at 96 per inch, so A4 (210 × 297 mm) gives 794 ×
        ' 1123.
        Dim breedte = CInt(Math.Ceiling(f.PapierBreedte / 25.4 * 96))
        Dim hoogte = CInt(Math.Ceiling(f.PapierHoogte / 25.4 * 96))
        ' The scale aims for about 1100 px on the longest side, clamped to 1.25–4. A4 gives 0.98,
        ' which becomes 1.25, and a 100 mm label gives 2.91.
        Dim schaal = Math.Max(1.25, Math.Min(4, 1100 / Math.Max(breedte, hoogte)))
        ' A GUID file name in the temp folder keeps previews from overwriting each other.
        Dim png = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "PrivoNix", $"etiket-{Guid.NewGuid():N}.png")
        fout = Await Chromium.MaakAsync(opmaak, png, True, breedte, hoogte, schaal)
        ' When rendering fails, `Png` is empty and `Fout` holds the message.
        Return New LayoutVoorbeeld With {.Png = If(fout = "", png, ""), .Fout = fout}
    End Function

    Public Async Function PdfAsync(ontwerp As PrivoNix.Etiketten.EtiketOntwerp, artikels As List(Of EtiketArtikel), start As Integer, Optional uitPad As String = "") As Task(Of LayoutVoorbeeld) Implements PrivoNix.Etiketten.IEtiketten.PdfAsync
        Dim fout = ontwerp.Formaat.Controleer()
        If fout <> "" Then Return New LayoutVoorbeeld With {.Fout = fout}
        ' The total is checked here before any work is done. This way an empty or oversized run
        ' returns a message instead of being silently cut off by `Html`.
        Dim aantal = artikels.Sum(Function(a) Math.Max(0, a.Aantal))
        If aantal = 0 Then Return New LayoutVoorbeeld With {.Fout = "Er zijn geen etiketten om te maken (alle aantallen staan op 0)."}
        If aantal > Maximum Then Return New LayoutVoorbeeld With {.Fout = $"Dat zijn {aantal} etiketten; hoogstens {Maximum} in één keer."}
        ' Without an output path, the name is built from the cleaned design name plus a timestamp
        ' down to the second.
        Dim pdf = If(String.IsNullOrWhiteSpace(uitPad), CrystalAfdrukken.PdfPad($"Etiketten-{Bestandsnaam(ontwerp.Naam)}-{Date.Now:yyyyMMdd-HHmmss}"), uitPad)
        fout = Await Chromium.MaakAsync(Html(ontwerp, artikels, start, False), pdf, False, 794, 1123, 1.5)
        Return New LayoutVoorbeeld With {.Pdf = If(fout = "", pdf, ""), .Fout = fout}
    End Function

#End Region

#Region "Bewaren en aflezen"

    ''' <summary>Alle bewaarde etiketontwerpen, de standaarden als er geen bewaard is.</summary>
    Public Async Function OntwerpenAsync() As Task(Of List(Of EtiketOntwerp)) Implements PrivoNix.Etiketten.IEtiketten.OntwerpenAsync
        Dim lijst As New List(Of EtiketOntwerp)()
        Using cn = Await _db.OpenAsync()
            ' When the table does not exist yet, the query returns no rows, so the defaults are
            ' used.
            For Each rij In Await cn.QueryAsync(Of (Id As Integer, Json As String))("IF OBJECT_ID(N'TALTENIX.erp_etiket', N'U') IS NOT NULL SELECT id, instellingen FROM TALTENIX.erp_etiket ORDER BY naam, id")
                Try
                    ' A row whose JSON fails to parse is skipped, so one bad record does not hide
                    ' the others.
                    Dim o = JsonSerializer.Deserialize(Of EtiketOntwerp)(rij.Json)
                    If o Is Nothing Then Continue For
                    o.Id = rij.Id
                    ' A missing format or element list is replaced by an empty one, so later code
                    ' can use both without null checks.
                    If o.Formaat Is Nothing Then o.Formaat = New EtiketFormaat()
                    If o.Elementen Is Nothing Then o.Elementen = New List(Of EtiketElement)()
                    lijst.Add(o)
                Catch
                End Try
            Next
        End Using
        ' The defaults appear only when no stored design could be loaded.
        If lijst.Count = 0 Then lijst.AddRange(EtiketOntwerp.Standaard())
        Return lijst
    End Function

    Public Async Function BewaarAsync(ontwerp As PrivoNix.Etiketten.EtiketOntwerp) As Task(Of Integer) Implements PrivoNix.Etiketten.IEtiketten.BewaarAsync
        ' The name is required and cut to the 100 characters of the column. The trimmed name is
        ' written back before serialising, so the JSON carries it too.
        Dim naam = If(ontwerp.Naam, "").Trim()
        If naam = "" Then Throw New ArgumentException("Geef het ontwerp een naam.")
        If naam.Length > 100 Then naam = naam.Substring(0, 100)
        ontwerp.Naam = naam
        Dim wie = If(_db.Gebruiker, "")
        ' The user name is cut to the 15 characters of `user_modif`.
        If wie.Length > 15 Then wie = wie.Substring(0, 15)
        Dim json = JsonSerializer.Serialize(ontwerp)
        Using cn = Await _db.OpenAsync()
            ' The table is created if it is missing, before the first read or write on this
            ' connection.
            Await cn.ExecuteAsync(MaakTabel)
            If ontwerp.Id > 0 Then
                Dim n = Await cn.ExecuteAsync("UPDATE TALTENIX.erp_etiket SET naam = @naam, instellingen = @json, ts_modif = GETDATE(), user_modif = @wie WHERE id = @id",
                    New With {.naam = naam, .json = json, .wie = wie, .id = ontwerp.Id})
                ' When no row was updated, for example because it was deleted in the meantime, the
                ' code falls through and inserts a new row with a new id.
                If n > 0 Then Return ontwerp.Id
            End If
            ' `SCOPE_IDENTITY` returns the id made by this insert, which is stored back on the
            ' design.
            Dim id = Await cn.ExecuteScalarAsync(Of Integer)("
INSERT INTO TALTENIX.erp_etiket (naam, instellingen, ts_modif, user_modif) VALUES (@naam, @json, GETDATE(), @wie);
SELECT CAST(SCOPE_IDENTITY() AS int);", New With {.naam = naam, .json = json, .wie = wie})
            ontwerp.Id = id
            Return id
        End Using
    End Function

    Public Async Function VerwijderAsync(id As Integer) As Task Implements PrivoNix.Etiketten.IEtiketten.VerwijderAsync
        Using cn = Await _db.OpenAsync()
            ' Deleting an unknown id, or deleting before the table exists, does nothing.
            Await cn.ExecuteAsync("IF OBJECT_ID(N'TALTENIX.erp_etiket', N'U') IS NOT NULL DELETE FROM TALTENIX.erp_etiket WHERE id = @id", New With {.id = id})
        End Using
    End Function

#End Region

    Public Async Function ArtikelsAsync(vragen As IEnumerable(Of EtiketVraag), prijs As Integer) As Task(Of List(Of EtiketArtikel)) Implements PrivoNix.Etiketten.IEtiketten.ArtikelsAsync
        ' Requests without an article id are dropped before any query runs.
        Dim gevraagd = vragen.Where(Function(v) v.ArtId > 0).ToList()
        Dim resultaat As New List(Of EtiketArtikel)()
        If gevraagd.Count = 0 Then Return resultaat
        Dim artikels As New Dictionary(Of Integer, ArtRij)()
        Dim locaties As Dictionary(Of Integer, String)
        Using cn = Await _db.OpenAsync()
            ' Distinct ids are fetched in groups of 1000. Dapper expands the list into separate
            ' parameters, and SQL Server limits the number of parameters per command.
            For Each deel In gevraagd.Select(Function(v) v.ArtId).Distinct().Chunk(1000)
                For Each rij In Await cn.QueryAsync(Of ArtRij)(ArtikelSql("m.id IN @ids"), New With {.ids = deel})
                    artikels(rij.ArtId) = rij
                Next
            Next
            ' All location names are loaded at once, so the request loop needs no further queries.
            locaties = (Await cn.QueryAsync(Of (Id As Integer, Locatie As String))("SELECT CAST(id AS int), ISNULL(location, N'') FROM TALTENIX.location")).ToDictionary(Function(x) x.Id, Function(x) x.Locatie)
        End Using
        ' Results follow the order of the requests. A repeated article appears once per request,
        ' and an id that was not found is left out.
        For Each vraag In gevraagd
            Dim r As ArtRij = Nothing
            If artikels.TryGetValue(vraag.ArtId, r) Then
                Dim a = Artikel(r, prijs)
                a.Aantal = vraag.Aantal
                ' A request location overrides the default location from the query. An unknown
                ' location id yields an empty location name next to the requested position.
                If vraag.LocatieId > 0 Then
                    Dim loc As String = Nothing
                    locaties.TryGetValue(vraag.LocatieId, loc)
                    ZetPlaats(a, If(loc, ""), If(vraag.Plaats, ""))
                End If
                resultaat.Add(a)
            End If
        Next
        Return resultaat
    End Function
End Class
