Imports System.IO
Imports PrivoNix.Afdrukken
Imports PrivoNix.Etiketten
Imports UglyToad.PdfPig

''' <summary>Part 001: label sheets through EtiketAfdrukken and Chromium (/usr/bin/chromium), read back with PdfPig.</summary>
Public Class Part001EtiketTests

    <Fact>
    Public Async Function EtikettenWordenEenPdfMetTekstStreepjescodeEnQr() As Task
        ' The stock label-printer design: code, description, place, a QR code of the code and a barcode of the EAN.
        Dim ontwerp = EtiketOntwerp.Standaard()(1)
        Dim artikel As New EtiketArtikel With {.Aantal = 2}
        artikel.Waarden("code") = "KAB-2X15"
        artikel.Waarden("omschrijving") = "Kabel 2x1,5"
        artikel.Waarden("locatie_plaats") = "Magazijn / A-12"
        artikel.Waarden("ean") = "5412345678908"
        Dim pdf = Path.Combine(Path.GetTempPath(), $"etiket-{Guid.NewGuid():N}.pdf")

        Dim uit = Await New EtiketAfdrukken(Nothing).PdfAsync(ontwerp, New List(Of EtiketArtikel) From {artikel}, 1, pdf)

        Assert.Equal("", uit.Fout)
        Assert.Equal(pdf, uit.Pdf)
        Using doc = PdfDocument.Open(pdf)
            ' A label printer prints one label per page, and Aantal asks for two.
            Assert.Equal(2, doc.NumberOfPages)
            For Each pagina In doc.GetPages()
                Dim tekst = String.Join(" ", pagina.GetWords().Select(Function(w) w.Text))
                Assert.Contains("KAB-2X15", tekst)
                Assert.Contains("Kabel", tekst)
                Assert.Contains("A-12", tekst)
                ' The bars and modules are drawn shapes: a reader finds both codes on the page.
                Dim codes = Lees(pagina)
                Assert.Contains("5412345678908", codes)
                Assert.Contains("KAB-2X15", codes)
            Next
        End Using
        File.Delete(pdf)
    End Function

    ''' <summary>Paints the page's filled shapes in drawing order (dark as black, light as white), 8 pixels per point, and lets ZXing read every code on it.</summary>
    Private Shared Function Lees(pagina As Content.Page) As List(Of String)
        Const Schaal = 8
        Dim breedte = CInt(pagina.Width * Schaal), hoogte = CInt(pagina.Height * Schaal)
        Dim beeld = Enumerable.Repeat(CByte(255), breedte * hoogte).ToArray()
        For Each pad In pagina.Paths.Where(Function(p) p.IsFilled)
            Dim kleur = pad.FillColor.ToRGBValues()
            Dim grijs = If(kleur.r + kleur.g + kleur.b < 1.5, CByte(0), CByte(255))
            For Each deel In pad
                Dim r = deel.GetBoundingRectangle()
                If Not r.HasValue Then Continue For
                For y = Math.Max(0, CInt((pagina.Height - r.Value.Top) * Schaal)) To Math.Min(hoogte, CInt((pagina.Height - r.Value.Bottom) * Schaal)) - 1
                    For x = Math.Max(0, CInt(r.Value.Left * Schaal)) To Math.Min(breedte, CInt(r.Value.Right * Schaal)) - 1
                        beeld(y * breedte + x) = grijs
                    Next
                Next
            Next
        Next
        Dim lezer As New ZXing.BarcodeReaderGeneric()
        lezer.Options.TryHarder = True
        Dim gevonden = lezer.DecodeMultiple(New ZXing.RGBLuminanceSource(beeld, breedte, hoogte, ZXing.RGBLuminanceSource.BitmapFormat.Gray8))
        Return If(gevonden, {}).Select(Function(g) g.Text).ToList()
    End Function

End Class
