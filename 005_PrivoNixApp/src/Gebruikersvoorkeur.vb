' Defines the worksheet's fixed column catalogue and the user's own worksheet layout, and reads
' and writes that layout as JSON in a profile file. Werkbladkolommen holds every column the
' worksheet can have, the set of cost keys and the colour palette. WerkbladInstelling carries the
' chosen columns with their width and colour, the row colours, the margin threshold, the menu and
' font settings, and the window positions. Lees and Bewaar both use the same profile file. Lees
' falls back to Standaard whenever the file is missing, unreadable or leaves no known column.
Imports System.IO
Imports System.Text.Json

''' <summary>Definitie van een kolom die het werkblad kan tonen.</summary>
Public Class WerkbladKolomDef
    Public Property Sleutel As String = ""
    Public Property Kop As String = ""
    Public Property Pad As String = ""
    Public Property Breedte As Double = 90.0
    Public Property Bewerkbaar As Boolean
    Public Property Rechts As Boolean
    Public Property Soort As String = ""
    Public Property Uitleg As String = ""

    Public ReadOnly Property Kost As Boolean
        Get
            ' A column counts as a cost column only when its key is in KostSleutels. The HashSet
            ' uses the default string comparer, which is case-sensitive, so "KostMat" would not
            ' match "kostmat".
            Return Werkbladkolommen.KostSleutels.Contains(Sleutel)
        End Get
    End Property
End Class

''' <summary>Kolom-instelling in het werkblad (zoals TALTENIX: W1 Calculatiewerkblad).</summary>
Public Class WerkbladKolomKeuze
    Public Property Sleutel As String = ""
    ''' <summary>
    ''' This has no initializer, so a choice that Standaard builds, or one whose width is absent
    ''' from the JSON, has width 0.
    ''' </summary>
    Public Property Breedte As Double
    ''' <summary>
    ''' An empty string is the default and is also the first entry of Werkbladkolommen.Kleuren.
    ''' Standaard fills in a colour for only four columns.
    ''' </summary>
    Public Property Kleur As String = ""
End Class

''' <summary>Kleuren en gedrag van het werkblad.</summary>
Public Class WerkbladInstelling
    Public Property Kolommen As New List(Of WerkbladKolomKeuze)
    Public Property KleurTitel As String = "#E3ECF6"
    Public Property KleurSubtitel As String = "#F1F5F9"
    Public Property KleurPost As String = ""
    Public Property KleurElement As String = ""
    Public Property KleurTekst As String = ""
    ''' <summary>
    ''' The default threshold is 15.0. The text of the "marge" column describes values below the
    ''' chosen threshold as shown in red.
    ''' </summary>
    Public Property MargeDrempel As Double = 15.0
    Public Property MenuRechts As Boolean
    Public Property MenuSmal As Boolean
    Public Property Lettergrootte As Double = 13.0

    ' Venster: positie en grootte
    Public Property VensterX As Integer?
    Public Property VensterY As Integer?
    Public Property VensterBreedte As Double?
    Public Property VensterHoogte As Double?
    Public Property Gemaximaliseerd As Boolean = True

    ' Positie en grootte van andere vensters
    Public Property BibX As Integer?
    Public Property BibY As Integer?
    Public Property BibBreedte As Double?
    Public Property BibHoogte As Double?
    Public Property AnalyseX As Integer?
    Public Property AnalyseY As Integer?
    Public Property AnalyseBreedte As Double?
    Public Property AnalyseHoogte As Double?
End Class

''' <summary>
''' De vaste kolommenlijst van het werkblad: alle kolommen die het kan hebben, met
''' titel, breedte, soort van invoer en uitleg. De kostkolommen staan in
''' <see cref="KostSleutels"/>.
''' </summary>
Public NotInheritable Class Werkbladkolommen
    ''' <summary>
    ''' These are the keys that WerkbladKolomDef.Kost tests against. "eenhprijs", "totaal" and
    ''' "uren" are deliberately absent, so they are not treated as cost columns.
    ''' </summary>
    Public Shared ReadOnly KostSleutels As New HashSet(Of String) From {
        "kostmat", "fmat", "uurkost", "kostarb", "farb", "kostmaterieel", "fmaterieel",
        "kostoa", "foa", "extra", "kosteenh", "totaalkost", "winst", "marge"}

    ''' <summary>
    ''' List order is the catalogue order. Zoek returns the first definition with a matching key, so
    ''' each Sleutel must be unique. Lees also drops any saved choice whose key is not found here.
    ''' </summary>
    Public Shared ReadOnly Alle As IReadOnlyList(Of WerkbladKolomDef) = New List(Of WerkbladKolomDef) From {
        New WerkbladKolomDef With {.Sleutel = "pos", .Kop = "Pos.", .Pad = "Positie", .Breedte = 75, .Uitleg = "Positie (nummering)"},
        New WerkbladKolomDef With {.Sleutel = "soort", .Kop = "Soort", .Pad = "Soort", .Breedte = 85, .Uitleg = "Titel, subtitel, post, element of tekst"},
        New WerkbladKolomDef With {.Sleutel = "code", .Kop = "Code", .Pad = "Code", .Breedte = 120, .Uitleg = "Artikel- of elementcode"},
        New WerkbladKolomDef With {.Sleutel = "oms", .Kop = "Omschrijving", .Pad = "OmschrijvingBewerk", .Breedte = 0, .Soort = "oms", .Bewerkbaar = True, .Uitleg = "Met insprong; klik in een gekozen cel om te typen"},
        New WerkbladKolomDef With {.Sleutel = "aard", .Kop = "Aard", .Pad = "Aard", .Breedte = 60, .Uitleg = "Meettype (VH, FF, …)"},
        New WerkbladKolomDef With {.Sleutel = "aantal", .Kop = "Aantal", .Pad = "Aantal", .Breedte = 95, .Bewerkbaar = True, .Rechts = True},
        New WerkbladKolomDef With {.Sleutel = "eenheid", .Kop = "Eenh.", .Pad = "Eenheid", .Breedte = 80, .Bewerkbaar = True},
        New WerkbladKolomDef With {.Sleutel = "kostmat", .Kop = "Kost mat.", .Pad = "KostMateriaalBewerk", .Breedte = 105, .Bewerkbaar = True, .Rechts = True, .Uitleg = "Kostprijs materiaal per eenheid"},
        New WerkbladKolomDef With {.Sleutel = "fmat", .Kop = "% mat.", .Pad = "FactorMateriaalBewerk", .Breedte = 80, .Bewerkbaar = True, .Rechts = True, .Uitleg = "Opslag op materiaal"},
        New WerkbladKolomDef With {.Sleutel = "norm", .Kop = "Norm", .Pad = "NormBewerk", .Breedte = 100, .Bewerkbaar = True, .Rechts = True, .Uitleg = "Uren per eenheid"},
        New WerkbladKolomDef With {.Sleutel = "uurkost", .Kop = "Uurkost", .Pad = "UurkostBewerk", .Breedte = 95, .Bewerkbaar = True, .Rechts = True},
        New WerkbladKolomDef With {.Sleutel = "kostarb", .Kop = "Kost arb.", .Pad = "KostArbeidTekst", .Breedte = 100, .Rechts = True, .Uitleg = "Norm × uurkost"},
        New WerkbladKolomDef With {.Sleutel = "farb", .Kop = "% arb.", .Pad = "FactorArbeidBewerk", .Breedte = 80, .Bewerkbaar = True, .Rechts = True, .Uitleg = "Opslag op arbeid"},
        New WerkbladKolomDef With {.Sleutel = "kostmaterieel", .Kop = "Materieel", .Pad = "KostMaterieelBewerk", .Breedte = 105, .Bewerkbaar = True, .Rechts = True, .Uitleg = "Kostprijs materieel per eenheid"},
        New WerkbladKolomDef With {.Sleutel = "fmaterieel", .Kop = "% matl.", .Pad = "FactorMaterieelBewerk", .Breedte = 80, .Bewerkbaar = True, .Rechts = True, .Uitleg = "Opslag op materieel"},
        New WerkbladKolomDef With {.Sleutel = "kostoa", .Kop = "Onderaann.", .Pad = "KostOnderaannemingBewerk", .Breedte = 110, .Bewerkbaar = True, .Rechts = True, .Uitleg = "Kostprijs onderaanneming per eenheid"},
        New WerkbladKolomDef With {.Sleutel = "foa", .Kop = "% oa", .Pad = "FactorOnderaannemingBewerk", .Breedte = 70, .Bewerkbaar = True, .Rechts = True, .Uitleg = "Opslag op onderaanneming"},
        New WerkbladKolomDef With {.Sleutel = "extra", .Kop = "Extra kost", .Pad = "ExtraKostBewerk", .Breedte = 100, .Bewerkbaar = True, .Rechts = True, .Uitleg = "Wat bovenop de opgebouwde prijs komt (ook als je de eenheidsprijs zelf typt)"},
        New WerkbladKolomDef With {.Sleutel = "kosteenh", .Kop = "Kost/eenh.", .Pad = "KostEenheidTekst", .Breedte = 115, .Rechts = True, .Uitleg = "Alle kosten per eenheid samen"},
        New WerkbladKolomDef With {.Sleutel = "eenhprijs", .Kop = "Eenh.prijs", .Pad = "Eenheidsprijs", .Breedte = 120, .Bewerkbaar = True, .Rechts = True, .Uitleg = "Verkoopprijs per eenheid; zelf typen zet het verschil in de extra kost (zoals TALTENIX)"},
        New WerkbladKolomDef With {.Sleutel = "totaal", .Kop = "Totaal", .Pad = "Totaal", .Breedte = 125, .Rechts = True},
        New WerkbladKolomDef With {.Sleutel = "totaalkost", .Kop = "Totale kost", .Pad = "TotaalKostTekst", .Breedte = 120, .Rechts = True},
        New WerkbladKolomDef With {.Sleutel = "winst", .Kop = "Winst", .Pad = "WinstTekst", .Breedte = 110, .Rechts = True, .Uitleg = "Totaal min totale kost"},
        New WerkbladKolomDef With {.Sleutel = "marge", .Kop = "Marge", .Pad = "Marge", .Breedte = 95, .Rechts = True, .Soort = "marge", .Uitleg = "In het rood onder de drempel die je kiest"},
        New WerkbladKolomDef With {.Sleutel = "uren", .Kop = "Uren", .Pad = "Uren", .Breedte = 85, .Rechts = True, .Uitleg = "Aantal × norm"},
        New WerkbladKolomDef With {.Sleutel = "leverancier", .Kop = "Leverancier", .Pad = "Leverancier", .Breedte = 130},
        New WerkbladKolomDef With {.Sleutel = "merk", .Kop = "Merk", .Pad = "Merk", .Breedte = 100},
        New WerkbladKolomDef With {.Sleutel = "referentie", .Kop = "Referentie", .Pad = "Referentie", .Breedte = 120},
        New WerkbladKolomDef With {.Sleutel = "ok", .Kop = "OK", .Pad = "Goedgekeurd", .Breedte = 52, .Soort = "vink", .Uitleg = "Goedgekeurd (telt mee)"},
        New WerkbladKolomDef With {.Sleutel = "variant", .Kop = "Variant", .Pad = "IsVariant", .Breedte = 72, .Soort = "vink", .Uitleg = "Variant: niet in het totaal"}
    }

    ''' <summary>De kleuren om uit te kiezen.</summary>
    Public Shared ReadOnly Kleuren As String() = {
        "", "#FFFBEA", "#FFF1D6", "#FCE8D5", "#FDE7E7", "#F3EAFB", "#E8F0FB", "#E3ECF6",
        "#D6E6F7", "#E6F5F2", "#EAF6EC", "#D9F0DD", "#F1F5F9", "#F1F3F5", "#DDE3EA"}

    ''' <summary>
    ''' The private constructor blocks instances, because the class only holds shared data and
    ''' functions.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>De kolomdefinitie met de gegeven sleutel, of niets.</summary>
    Public Shared Function Zoek(sleutel As String) As WerkbladKolomDef
        ' This is a linear search over Alle. An unknown key, or a Nothing key, yields Nothing; for
        ' example, Zoek("pos") returns the "Pos." definition and Zoek("oud") returns Nothing.
        Return Alle.FirstOrDefault(Function(k) k.Sleutel = sleutel)
    End Function

    ''' <summary>De standaardinstelling van het werkblad.</summary>
    Public Shared Function Standaard() As WerkbladInstelling
        Dim i As New WerkbladInstelling
        ' The 13 keys in this array set both which columns start visible and their order in
        ' Kolommen. Each key also exists in Alle, so a default layout survives the filter in Lees.
        For Each sleutel As String In {"pos", "oms", "aantal", "eenheid", "kostmat", "norm", "kosteenh", "eenhprijs", "totaal", "winst", "marge", "uren", "ok"}
            ' Only aantal, kostmat, norm and eenhprijs get "#FFFBEA", the second palette colour;
            ' every other column gets "". The width stays 0.
            i.Kolommen.Add(New WerkbladKolomKeuze With {.Sleutel = sleutel, .Kleur = If(sleutel = "aantal" OrElse sleutel = "kostmat" OrElse sleutel = "norm" OrElse sleutel = "eenhprijs", "#FFFBEA", "")})
        Next
        Return i
    End Function

    ''' <summary>De bewaarde en gecorrigeerde 'W1 Calculatiewerkblad'.</summary>
    Public Shared Function Lees() As WerkbladInstelling
        ' Any exception, whether from file access or invalid JSON, is swallowed, so a damaged file
        ' silently yields the default layout.
        Try
            ' "calculatiewerkblad" is the same name Bewaar uses, so both methods read and write
            ' one file.
            Dim pad = Instellingen.ProfielBestand("calculatiewerkblad")
            If File.Exists(pad) Then
                ' Properties missing from the JSON keep their initializer values, such as
                ' KleurTitel or Lettergrootte. A JSON literal null returns Nothing, which the next
                ' check catches.
                Dim i = JsonSerializer.Deserialize(Of WerkbladInstelling)(File.ReadAllText(pad))
                If i IsNot Nothing Then
                    ' A null Kolommen becomes an empty list before filtering. Saved keys {"pos",
                    ' "oud", "oms"} become {"pos", "oms"} when "oud" is not in Alle, and a choice
                    ' with no key is dropped too. Duplicates are kept.
                    i.Kolommen = If(i.Kolommen, New List(Of WerkbladKolomKeuze)).Where(Function(k) Zoek(k.Sleutel) IsNot Nothing).ToList
                    ' If no known column survives, the whole saved instance is discarded,
                    ' including its colours and window positions, and Standaard is returned.
                    If i.Kolommen.Count > 0 Then
                        Return i
                    End If
                End If
            End If
        Catch
        End Try
        Return Standaard()
    End Function

    ''' <summary>
    ''' Serialises the given layout without filtering it. Unknown keys are only removed on the next
    ''' Lees. Failures are swallowed, so the caller gets no signal that the save did not happen.
    ''' </summary>
    Public Shared Sub Bewaar(i As WerkbladInstelling)
        Try
            Dim pad = Instellingen.ProfielBestand("calculatiewerkblad")
            ' Creating the folder first lets the very first save succeed. CreateDirectory does
            ' nothing if the folder already exists.
            Directory.CreateDirectory(Path.GetDirectoryName(pad))
            ' Writing the whole text replaces any earlier file, and the indented format keeps the
            ' JSON readable when opened by hand.
            File.WriteAllText(pad, JsonSerializer.Serialize(i, New JsonSerializerOptions With {.WriteIndented = True}))
        Catch
        End Try
    End Sub
End Class
