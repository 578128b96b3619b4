' Reads the rows of an opening-stock sheet into BeginvoorraadRij records. HerkenBeginvoorraad
' looks for a header row among the first ten rows by matching cells against keyword lists through
' Kop. If it finds none, it falls back to fixed column positions. Every later row that is not
' blank becomes a record, and its quantity text is parsed by LeesAantal. Lookup fields such as
' ArtId, LocatieId, Huidig and Ok are left at their defaults here. The trailing classes only carry
' data: match flags, a price change with its stock-value effect, and result counts.
Namespace Voorraad

    ''' <summary>
    '''  Slaat één ruwe rij van het geselecteerde tabblad vast.
    ''' </summary>
    Public Class BeginvoorraadRij
        ''' <summary>
        ''' Rij holds the 1-based spreadsheet row number, so it is the shown row index plus one.
        ''' </summary>
        Public Property Rij As Integer
        Public Property Code As String = ""
        Public Property Omschrijving As String = ""
        Public Property Locatie As String = ""
        Public Property Plaats As String = ""
        Public Property AantalTekst As String = ""
        ''' <summary>
        ''' Aantal stays Nothing when AantalTekst is empty or cannot be parsed, so a missing
        ''' quantity can be told apart from a count of zero.
        ''' </summary>
        Public Property Aantal As Double?
        Public Property ArtId As Integer
        Public Property Artikel As String = ""
        Public Property LocatieId As Integer
        Public Property Huidig As Double
        Public Property Wat As String = ""
        Public Property Ok As Boolean
        Public Property NieuweLocatie As Boolean
        Public Property NieuwePlaats As Boolean

    End Class

    Public Class ImportArtikel
        Public Property Code As String = ""
        Public Property ArtId As Integer
        Public Property Omschrijving As String = ""
        Public Property Eenheid As String = ""
        Public Property Meerdere As Integer

    End Class

    Public Class VoorraadStand
        Public Property ArtId As Integer
        Public Property LocatieId As Integer
        Public Property Plaats As String = ""
        Public Property Aantal As Double

    End Class

    ''' <summary>
    '''  Ruwe kop/rij-herkenning voor het beginvoorraad-bestand.
    ''' </summary>
    Public Module BeginvoorraadRegels

        ''' <summary>
        ''' Each cell is trimmed and lower-cased before it is compared with these header keywords. A
        ''' match is exact or a prefix followed by a space or "(", so "Aantal (st)" counts as a
        ''' quantity header.
        ''' </summary>
        Private ReadOnly CodeKoppen() As String = {"artikel", "artikelcode", "artikelnummer", "artnr", "artnr.",
            "code", "ref", "referentie", "ean", "sku", "article", "item"}

        Private ReadOnly OmsKoppen() As String = {"omschrijving", "beschrijving", "description", "descr", "naam"}

        Private ReadOnly LocKoppen() As String = {"locatie", "magazijn", "location", "warehouse", "depot"}
        Private ReadOnly PlaatsKoppen() As String = {"plaats", "positie", "rek", "vak", "position", "place", "bin", "shelf"}
        Private ReadOnly AantalKoppen() As String = {"aantal", "hoeveelheid", "hvh", "hvh.", "voorraad",
            "stock", "qty", "quantity", "stand", "geteld"}

        ''' <summary>
        ''' A null or blank cell never matches. "artikelen" does not match "artikel" because the
        ''' character after the prefix is neither a space nor "(".
        ''' </summary>
        Private Function Kop(ByVal cel As String, ByVal woorden() As String) As Boolean
            Dim tr As String = (If(cel, "")).Trim.ToLowerInvariant
            If tr = "" Then
                Return False
            End If
            Return woorden.Any(Function(w) tr = w OrElse tr.StartsWith(w & " ") OrElse tr.StartsWith(w & "("))
        End Function

        ''' <summary>
        '''  Leest een aantal (tekst) naar een getal.
        ''' </summary>
        Public Function LeesAantal(ByVal t As String) As Double?
            ' Ordinary spaces and non-breaking spaces are removed, so "1 250" becomes "1250"
            ' before separators are handled.
            Dim x As String = (If(t, "")).Trim.Replace(" ", "").Replace(ChrW(160), "")
            If x = "" Then
                Return Nothing
            End If
            ' When both separators occur, the later one is the decimal mark: "1.250,5" and
            ' "1,250.5" both become "1250.5". A lone comma is always read as a decimal mark, so
            ' "2,5" gives 2.5 and "1,250" gives 1.25.
            If x.Contains(","c) AndAlso x.Contains("."c) Then
                x = If(x.LastIndexOf(","c) > x.LastIndexOf("."c), x.Replace(".", "").Replace(",", "."), x.Replace(",", ""))
            ElseIf x.Contains(","c) Then
                x = x.Replace(",", ".")
            End If
            Dim nr As Double
            ' Parsing uses the invariant culture, so the result does not depend on the machine
            ' locale. Text that still fails to parse returns Nothing rather than zero.
            Return If(Double.TryParse(x, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, nr), CType(nr, Double?), Nothing)
        End Function

        Public Function HerkenBeginvoorraad(ByVal rijen As List(Of String())) As (Regels As List(Of BeginvoorraadRij), Fout As String)
            Dim regels As New List(Of BeginvoorraadRij)
            Dim kopRij As Integer = -1
            Dim iArtikel As Integer = -1
            Dim iOms As Integer = -1
            Dim iLoc As Integer = -1
            Dim iPlaats As Integer = -1
            Dim iAantal As Integer = -1

            ' A row is the header only if it has both a code column and a quantity column. The
            ' first such row wins, and within it the first matching cell is used for each column.
            ' Optional columns stay -1 when no cell matches.
            For rij As Integer = 0 To Math.Min(9, rijen.Count - 1)
                Dim rW() As String = rijen(rij)
                Dim cArt As Integer = Array.FindIndex(rW, Function(x) Kop(x, CodeKoppen))
                Dim cAan As Integer = Array.FindIndex(rW, Function(x) Kop(x, AantalKoppen))
                If cArt >= 0 AndAlso cAan >= 0 Then
                    kopRij = rij
                    iArtikel = cArt
                    iAantal = cAan
                    iOms = Array.FindIndex(rW, Function(x) Kop(x, OmsKoppen))
                    iLoc = Array.FindIndex(rW, Function(x) Kop(x, LocKoppen))
                    iPlaats = Array.FindIndex(rW, Function(x) Kop(x, PlaatsKoppen))
                    Exit For
                End If
            Next

            ' Index -1 or an index past the row's end yields "", so absent columns and short rows
            ' need no separate checks below.
            Dim celTekst As Func(Of String(), Integer, String) = Function(r, k) If(k < 0 OrElse k >= r.Length, "", (If(r(k), "")).Trim)
            Dim fout As String
            If kopRij < 0 Then
                ' The fallback layout depends on the widest row. With 4 or more columns it reads
                ' code, location, place, quantity. With exactly 3 it reads code, location,
                ' quantity. Otherwise it reads code and quantity only. kopRij stays -1, so reading
                ' starts at row 0.
                Dim maxKolommen As Integer = If(rijen.Count = 0, 0, rijen.Max(Function(r) r.Length))
                iArtikel = 0
                If maxKolommen >= 4 Then
                    iLoc = 1 : iPlaats = 2 : iAantal = 3
                ElseIf maxKolommen = 3 Then
                    iLoc = 1 : iAantal = 2
                Else
                    iAantal = 1
                End If
                ' The message is built in both branches and is returned as Fout. For a
                ' three-column sheet it reads "Geen titels gevonden: kolom 1 = artikelcode, kolom
                ' 2 = locatie, kolom 3 = aantal.".
                fout = "Geen titels gevonden: " & String.Join(", ", {"kolom 1 = artikelcode",
                    If(iLoc >= 0, $"kolom {iLoc + 1} = locatie", ""),
                    If(iPlaats >= 0, $"kolom {iPlaats + 1} = plaats", ""),
                    $"kolom {iAantal + 1} = aantal"}.Where(Function(s) s <> "")) & "."
            Else
                fout = $"Herkend in rij {kopRij + 1}: " & String.Join(", ", {$"artikel = kolom {iArtikel + 1}",
                    If(iOms >= 0, $"omschrijving = kolom {iOms + 1}", ""),
                    If(iLoc >= 0, $"locatie = kolom {iLoc + 1}", "geen kolom locatie (standaardlocatie)"),
                    If(iPlaats >= 0, $"plaats = kolom {iPlaats + 1}", ""),
                    $"aantal = kolom {iAantal + 1}"}.Where(Function(s) s <> "")) & "."
            End If

            For rij As Integer = kopRij + 1 To rijen.Count - 1
                Dim rW() As String = rijen(rij)
                Dim code As String = celTekst(rW, iArtikel)
                ' A row is skipped only when both code and quantity are empty. A row with just one
                ' of them is kept, so the caller still sees it.
                If code = "" AndAlso celTekst(rW, iAantal) = "" Then
                    Continue For
                End If
                regels.Add(New BeginvoorraadRij With {.Rij = rij + 1, .Code = code, .Omschrijving = celTekst(rW, iOms),
                    .Locatie = celTekst(rW, iLoc), .Plaats = celTekst(rW, iPlaats), .AantalTekst = celTekst(rW, iAantal),
                    .Aantal = LeesAantal(celTekst(rW, iAantal))})
            Next

            Return (regels, fout)
        End Function

    End Module

    Public Class Matchvelden
        Public Property Artikelnummer As Boolean
        Public Property AlternatiefArtikelnummer As Boolean
        Public Property Ean As Boolean
        Public Property Catalogus As Boolean
        Public Property Groep As Boolean
        Public Property Omschrijving As Boolean
        Public Property Eenheid As Boolean
        Public Property Prijzen As Boolean
        Public Property Fabrikant As Boolean
        Public Property Leverancier As Boolean
        Public Property Bestelhoeveelheid As Boolean
        Public Property RefLeverancier As Boolean
        Public Property InVoorraadAanvinken As Boolean

        ''' <summary>
        ''' True as soon as any single flag is set.
        ''' </summary>
        Public ReadOnly Property Iets As Boolean
            Get
                Return Artikelnummer OrElse AlternatiefArtikelnummer OrElse Ean OrElse Catalogus OrElse Groep OrElse
                    Omschrijving OrElse Eenheid OrElse Prijzen OrElse Fabrikant OrElse Leverancier OrElse
                    Bestelhoeveelheid OrElse RefLeverancier OrElse InVoorraadAanvinken
            End Get
        End Property
    End Class

    Public Class Prijswijziging
        Public Property ArtId As Integer

        Public Property ArtType As Integer
        Public Property Code As String = ""
        Public Property Omschrijving As String = ""
        Public Property Oud As Double
        Public Property Nieuw As Double
        Public Property InVoorraad As Double
        ''' <summary>
        ''' The difference is the price change times the stock on hand. For example, Oud 10, Nieuw
        ''' 12 and InVoorraad 5 give 10. The value is negative when the price falls.
        ''' </summary>
        Public ReadOnly Property WaardeVerschil As Double
            Get
                Return (Nieuw - Oud) * InVoorraad
            End Get
        End Property
    End Class

    Public Class Matchresultaat
        Public Property Bijgewerkt As Integer
        Public Property Geblokkeerd As Integer
        Public Property Fout As String = ""
    End Class

End Namespace
