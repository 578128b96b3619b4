Namespace Etiketten

''' Een enkel veld op een etiket: positie en grootte in millimeters (t.o.v.
''' de linkerbovenhoek) en de inhoud — een vaste waarde (Soort = "tekst") of
''' een veld uit het artikel (Veld = sleutel uit Etiketvelden).
Public Class EtiketElement
    Public Property Soort As String = "veld" ' "veld" | "tekst" | "streepjescode" | "qr"
    Public Property Veld As String = "code"   ' sleutel uit Etiketvelden, of "tekst"
    Public Property Tekst As String = ""      ' vaste tekst (wanneer Soort = "tekst")
    Public Property X As Double = 2           ' linker rand
    Public Property Y As Double = 2           ' boven rand
    Public Property Breedte As Double = 30
    Public Property Hoogte As Double = 6
    Public Property Grootte As Double = 9     ' lettergrootte in punten
    Public Property Vet As Boolean
    Public Property Uitlijning As String = "links" ' "links" | "midden" | "rechts"
    ''' Bij een streepjescode: de tekst (bv. het artikelnummer) onder de balken tonen.
    Public Property MetTekst As Boolean = True

    Public Function Kopie() As EtiketElement
        ' A shallow clone is enough because every property is a string or a value type.
        Return DirectCast(MemberwiseClone(), EtiketElement)
    End Function

    Public Function Omschrijving() As String
        Select Case Soort
            Case "tekst" : Return "Tekst: " & If(Tekst = "", "(leeg)", Tekst)
            Case "streepjescode" : Return "Streepjescode: " & Etiketvelden.Naam(Veld)
            ' A QR element bound to "tekst" encodes the fixed text, so that text is shown instead
            ' of a field name.
            Case "qr" : Return "QR-code: " & If(Veld = "tekst", Tekst, Etiketvelden.Naam(Veld))
            Case Else : Return Etiketvelden.Naam(Veld)
        End Select
    End Function
End Class

''' Een ontwerp (sjabloon) voor een etiketten-indeling.
Public Class EtiketOntwerp
    Public Property Id As Integer
    Public Property Naam As String = ""
    Public Property Formaat As New EtiketFormaat
    Public Property Elementen As New List(Of EtiketElement)
    Public Property Lettertype As String = "Segoe UI"
    Public Property Prijs As Integer = 1
    Public Property Rand As Boolean

    Public Function Kopie() As EtiketOntwerp
        ' MemberwiseClone shares reference members, so Formaat and the element list are replaced
        ' with copies. Editing the copy then leaves the original design untouched.
        Dim k = DirectCast(MemberwiseClone(), EtiketOntwerp)
        k.Formaat = Formaat.Kopie()
        k.Elementen = Elementen.Select(Function(el) el.Kopie()).ToList()
        Return k
    End Function

    Public Overrides Function ToString() As String
        Return Naam
    End Function

    ''' Standaard-etiketten.
    Public Shared Function Standaard() As List(Of EtiketOntwerp)
        ' The shared example formats are copied, so changing a stock design never alters
        ' EtiketFormaat.Voorbeelden. The first example is used as the sheet format.
        Dim vel = EtiketFormaat.Voorbeelden(0).Kopie()
        ' First throws when no example format is a label-printer format.
        Dim printerFormaat = EtiketFormaat.Voorbeelden.First(Function(f) f.Printer).Kopie()
        Return New List(Of EtiketOntwerp) From {
            New EtiketOntwerp With {
                .Naam = VertaalFuncties.Vt("Rek: artikel met prijs (A4 3 × 8)"),
                .Formaat = vel,
                .Elementen = New List(Of EtiketElement) From {
                    E("veld", "omschrijving", 3, 2.5, 64, 9, 9, True),
                    E("veld", "code", 3, 12, 34, 5, 8, False),
                    E("veld", "prijs_incl", 38, 11, 29, 7, 13, True, "rechts"),
                    E("streepjescode", "ean", 3, 19, 64, 15, 9)}},
            New EtiketOntwerp With {
                .Naam = VertaalFuncties.Vt("Magazijn: code en plaats (labelprinter 62 × 29)"),
                .Formaat = printerFormaat,
                .Elementen = New List(Of EtiketElement) From {
                    E("veld", "code", 2, 1.5, 38, 6, 12, True),
                    E("veld", "omschrijving", 2, 8, 38, 8, 7.0),
                    E("veld", "locatie_plaats", 2, 17, 38, 4, 7.0),
                    E("qr", "code", 42, 3, 18, 18),
                    E("streepjescode", "ean", 2, 21.5, 38, 6)}}}
    End Function

    Private Shared Function E(soort As String, veld As String, x As Double, y As Double,
        b As Double, h As Double, Optional grootte As Double = 9,
        Optional vet As Boolean = False, Optional uitlijning As String = "links") As EtiketElement
        ' The optional defaults match the EtiketElement defaults, and MetTekst keeps its default
        ' of True.
        Return New EtiketElement With {.Soort = soort, .Veld = veld, .X = x, .Y = y,
                                       .Breedte = b, .Hoogte = h, .Grootte = grootte,
                                       .Vet = vet, .Uitlijning = uitlijning}
    End Function
End Class

''' Een artikel waarvan een of meer etiketten afgedrukt worden, met de waarden
''' van zijn velden.
Public Class EtiketArtikel
    Public Property ArtId As Integer
    Public Property ArtType As Integer = 1
    Public Property Aantal As Integer = 1    ' hoeveel etiketten van dit artikel
    Public Property Waarden As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

    Public Function Waarde(veld As String) As String
        Dim w As String = Nothing
        ' A null key is looked up as "", and a missing key or a null value both give "". Keys
        ' match case-insensitively through the dictionary comparer.
        Return If(Waarden.TryGetValue(If(veld, ""), w), If(w, ""), "")
    End Function

    ''' Vervangt {veld}-verwijzingen in een tekst door de waarde van dat veld (voor
    ''' vaste tekstelementen).
    Public Function Vul(tekst As String) As String
        ' Only lowercase letters, digits and underscores are matched, so {Code} stays literal
        ' text. A key without a value becomes an empty string, e.g. "Art. {code}" with code "A12"
        ' gives "Art. A12".
        Return System.Text.RegularExpressions.Regex.Replace(If(tekst, ""), "\{([a-z_0-9]+)\}",
            Function(m) Waarde(m.Groups(1).Value))
    End Function
    Public ReadOnly Property Code As String
        Get
            Return Waarde("code")
        End Get
    End Property
    Public ReadOnly Property Omschrijving As String
        Get
            Return Waarde("omschrijving")
        End Get
    End Property
    Public ReadOnly Property Plaats As String
        Get
            Return Waarde("locatie_plaats")
        End Get
    End Property
    ''' Aantal als tekst (formulierveld). Alleen een geldig getal wordt overgenomen;
    ''' toekenning begrenst de waarde tussen 0 en 999.
    Public Property AantalTekst As String
        Get
            Return Aantal.ToString(Globalization.CultureInfo.CurrentCulture)
        End Get
        Set(value As String)
            Dim n As Integer
            ' Text that does not parse leaves Aantal unchanged. Out-of-range numbers are clamped,
            ' so "1500" becomes 999 and "-3" becomes 0.
            If Integer.TryParse((If(value, "")).Trim(), n) Then Aantal = Math.Max(0, Math.Min(999, n))
        End Set
    End Property
End Class

''' Een artikel op een locatie waarvan één of meer etiketten afgedrukt worden.
Public Class EtiketVraag
    Public Property ArtId As Integer
    Public Property ArtType As Integer = 1
    Public Property LocatieId As Integer
    Public Property Plaats As String = ""  ' de (leesbare) plaats om te etiketteren
    Public Property Aantal As Integer = 1
End Class

''' De veldsleutels waarop een etiket kan aangesloten worden.
Public NotInheritable Class Etiketvelden
    Private Shared _Alle As IReadOnlyList(Of (Sleutel As String, Naam As String)) = New (Sleutel As String, Naam As String)() {
        ("code", "Artikelnummer"),
        ("code2", "Tweede code"),
        ("omschrijving", "Omschrijving"),
        ("eenheid", "Eenheid"),
        ("prijs_excl", "Verkoopprijs excl. btw"),
        ("prijs_incl", "Verkoopprijs incl. btw"),
        ("prijs_eenheid", "Prijs incl. btw per eenheid"),
        ("brutoprijs_excl", "Brutoprijs excl. btw"),
        ("brutoprijs_incl", "Brutoprijs incl. btw"),
        ("kostprijs_excl", "Kostprijs excl. btw"),
        ("kostprijs_incl", "Kostprijs incl. btw"),
        ("leverancier", "Leverancier"),
        ("ref_leverancier", "Referentie leverancier"),
        ("merk", "Merk / fabrikant"),
        ("locatie", "Locatie"),
        ("plaats", "Plaats"),
        ("locatie_plaats", "Locatie en plaats"),
        ("ean", "EAN"),
        ("groep", "Groep"),
        ("datum", "Datum van afdrukken")
    }

    Private Sub New()
    End Sub

    Public Shared ReadOnly Property Alle As IReadOnlyList(Of (Sleutel As String, Naam As String))
        Get
            Return _Alle
        End Get
    End Property
    ''' De naam van een veldsleutel; een onbekende sleutel wordt zelf teruggegeven.
    Public Shared Function Naam(sleutel As String) As String
        ' For an unknown key, FirstOrDefault returns the default tuple, whose Naam is Nothing, so
        ' the key itself is returned.
        Return If(Alle.FirstOrDefault(Function(x) x.Sleutel = sleutel).Naam, sleutel)
    End Function
End Class

''' Verdeling van etiketten over de blokken op een vel, ook over meerdere vellen.
Public NotInheritable Class Etiketvel
    Private Sub New()
    End Sub

    ''' De plekken (pagina, rij, kolom en positie) waarin de komende etiketten gedrukt
    ''' worden: vanaf blok start op het eerste vel, daarna verder op de volgende vellen.
    ''' Bij een labelprinter krijgt elk etiket een eigen label.
    Public Shared Function Plekken(f As EtiketFormaat, start As Integer, aantal As Integer) As List(Of EtiketPlek)
        Dim resultaat As New List(Of EtiketPlek)
        If aantal <= 0 Then Return resultaat
        If f.Printer Then
            ' labelprinter: er is geen vel met vrije blokken om aan te vullen;
            ' elk etiket een eigen label
            For i As Integer = 0 To aantal - 1
                resultaat.Add(New EtiketPlek With {.Pagina = i, .Rij = 0, .Kolom = 0, .X = 0, .Y = 0})
            Next
            Return resultaat
        End If
        ' At least one column, so the row and column division below never divides by zero.
        Dim kol As Integer = Math.Max(1, f.Kolommen)
        Dim perVel As Integer = f.PerVel
        ' The start block is 1-based and is clamped to 1..PerVel, and the blocks then run on
        ' across sheets. For example, with 3 columns and 24 blocks per sheet, start 23 and aantal
        ' 4 give idx 22 to 25. That is sheet 0 row 7 columns 1 and 2, then sheet 1 row 0 columns 0
        ' and 1.
        For idx As Integer = Math.Max(0, Math.Min(perVel - 1, start - 1)) To Math.Max(0, Math.Min(perVel - 1, start - 1)) + aantal - 1
            Dim r As Integer = idx Mod perVel
            Dim rij As Integer = r \ kol
            Dim kolom As Integer = r Mod kol
            resultaat.Add(New EtiketPlek With {
                .Pagina = idx \ perVel, .Rij = rij, .Kolom = kolom,
                .X = f.MargeLinks + kolom * (f.Breedte + f.TussenKolommen),
                .Y = f.MargeBoven + rij * (f.Hoogte + f.TussenRijen)})
        Next
        Return resultaat
    End Function
End Class

End Namespace
