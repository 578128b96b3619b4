Namespace Projecten

    Public Class IndexReeks
        ''' <summary>Code van de indexreeks (bv. "S_BOUW", "I2021", "AGORIA_NAT_10P").</summary>
        Public Property Code As String = ""

        ''' <summary>Naam van de indexreeks</summary>
        Public Property Naam As String = ""

        ''' <summary>Bron van de indexreeks (bv. "FOD Economie", "Agoria-bestand")</summary>
        Public Property Bron As String = ""
        ''' <summary>True voor een loonindex, False voor een materiaalindex.</summary>
        Public Property IsLoon As Boolean = True

        ''' <summary>
        ''' The name is shown when the series is bound to a list or combo box.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return Naam
        End Function

        Public Const Bouw As String = "S_BOUW"
        Public Const I2021 As String = "I2021"
        Public Const AgoriaManufacturing As String = "AGORIA_MANUFACTURING"
        Public Const AgoriaDigital As String = "AGORIA_DIGITAL"
        Public Const AgoriaNationaal10Plus As String = "AGORIA_NAT_10P"
        Public Const AgoriaNationaal10Min As String = "AGORIA_NAT_10M"
        Public Const AgoriaMontage10Plus As String = "AGORIA_MONTAGE_10P"
        Public Const AgoriaMontage10Min As String = "AGORIA_MONTAGE_10M"
        Public Const Elektriciens As String = "ELEK_149"
        Public Const Loon As String = "LOON"

        Public Const IOud As String = "I_OUD"
        Public Const E310 As String = "E310"
        Public Const E340 As String = "E340"
        Public Const PL As String = "PL"
        Public Const FP As String = "FP"
        Public Const CU As String = "CU"
        Public Const AL As String = "AL"

        ''' <summary>
        ''' Entries that do not set IsLoon stay wage series through the property default of True.
        ''' Here only I2021 is a material index. Keep the construction wage index first, because Van
        ''' uses Alle(0) as its fallback.
        ''' </summary>
        Private Shared _Alle As IReadOnlyList(Of IndexReeks) = New List(Of IndexReeks) From {
            New IndexReeks With {
                .Code = IndexReeks.Bouw, .Naam = "Loonindex bouw (s, PC 124)", .Bron = "FOD Economie"},
            New IndexReeks With {
                .Code = IndexReeks.I2021, .Naam = "Materiaalindex I-2021", .Bron = "FOD Economie", .IsLoon = False},
            New IndexReeks With {
                .Code = IndexReeks.Elektriciens, .Naam = "Elektriciens (PSC 149.01): loon × sociale lasten", .Bron = "FOD Economie"},
            New IndexReeks With {
                .Code = IndexReeks.AgoriaManufacturing, .Naam = "Agoria Manufacturing (PC 111, jan 2010 = 100)", .Bron = "Agoria-bestand"},
            New IndexReeks With {
                .Code = IndexReeks.AgoriaDigital, .Naam = "Agoria Digital (PC 200, jan 2010 = 100)", .Bron = "Agoria-bestand"},
            New IndexReeks With {
                .Code = IndexReeks.AgoriaNationaal10Plus, .Naam = "Agoria landsgemiddelde, 10 of meer werknemers (€/u)", .Bron = "Agoria-bestand"},
            New IndexReeks With {
                .Code = IndexReeks.AgoriaNationaal10Min, .Naam = "Agoria landsgemiddelde, minder dan 10 werknemers (€/u)", .Bron = "Agoria-bestand"},
            New IndexReeks With {
                .Code = IndexReeks.AgoriaMontage10Plus, .Naam = "Agoria montage & kranen, 10 of meer werknemers (€/u)", .Bron = "Agoria-bestand"},
            New IndexReeks With {
                .Code = IndexReeks.AgoriaMontage10Min, .Naam = "Agoria montage & kranen, minder dan 10 werknemers (€/u)", .Bron = "Agoria-bestand"}
        }

        ''' <summary>
        ''' Every entry sets IsLoon = False explicitly; leaving it out would turn the series into a
        ''' wage index through the default.
        ''' </summary>
        Private Shared _TaltenixReeksen As IReadOnlyList(Of IndexReeks) = New List(Of IndexReeks) From {
            New IndexReeks With {
                .Code = IndexReeks.IOud, .Naam = "Materiaalindex I (oud, tot 2022)", .Bron = "FOD Economie", .IsLoon = False},
            New IndexReeks With {
                .Code = IndexReeks.E310, .Naam = "Kabelindex e310", .Bron = "TALTENIX", .IsLoon = False},
            New IndexReeks With {
                .Code = IndexReeks.E340, .Naam = "Kabelindex e340", .Bron = "TALTENIX", .IsLoon = False},
            New IndexReeks With {
                .Code = IndexReeks.PL, .Naam = "Index pl", .Bron = "TALTENIX", .IsLoon = False},
            New IndexReeks With {
                .Code = IndexReeks.FP, .Naam = "Index fp", .Bron = "TALTENIX", .IsLoon = False},
            New IndexReeks With {
                .Code = IndexReeks.CU, .Naam = "Index cu (koper)", .Bron = "TALTENIX", .IsLoon = False},
            New IndexReeks With {
                .Code = IndexReeks.AL, .Naam = "Index al (aluminium)", .Bron = "TALTENIX", .IsLoon = False}
        }

        ''' <summary>Alle ondersteunde indexreeksen, in logische volgorde.</summary>
        Public Shared ReadOnly Property Alle As IReadOnlyList(Of IndexReeks)
            Get
                Return _Alle
            End Get
        End Property

        ''' <summary>De TALTENIX-reeksen; dit zijn alleen materiaalindexen.</summary>
        Public Shared ReadOnly Property TaltenixReeksen As IReadOnlyList(Of IndexReeks)
            Get
                Return _TaltenixReeksen
            End Get
        End Property

        ''' <summary>
        ''' Never returns Nothing. An unknown, empty or null code falls back to Alle(0), the
        ''' construction wage index. Alle is searched before TaltenixReeksen, so a code found in
        ''' both resolves to the Alle entry. Matching is exact and case-sensitive.
        ''' </summary>
        Public Shared Function Van(code As String) As IndexReeks
            Return If(Alle.FirstOrDefault(Function(r) r.Code = code),
                      If(TaltenixReeksen.FirstOrDefault(Function(r) r.Code = code),
                         Alle(0)))
        End Function

    End Class

    Public Class Elektriciensreeks
        ''' <summary>De categorieën, zoals voorgesteld in de loontabel.</summary>
        Public Shared ReadOnly Property Categorieen As IReadOnlyList(Of String) = New List(Of String) From {
            "Hulpwerkman (100)", "Geoefende werkman (106)", "Geoefende werkman (115)",
            "Geschoolde werkman 3de cat.", "Geschoolde werkman 2de cat.", "Geschoolde werkman 1ste cat."
        }

        ''' <summary>
        ''' This is an index into Categorieen, so it must stay between 0 and Count - 1 or the lookup
        ''' in Omschrijving throws. The default 5 is the last entry, "Geschoolde werkman 1ste cat.".
        ''' </summary>
        Public Property Categorie As Integer = 5

        Public Property TienOfMeer As Boolean = True

        Public ReadOnly Property Omschrijving As String
            Get
                Return $"{Categorieen(Categorie)}, {If(TienOfMeer, "10 of meer", "minder dan 10")} werklieden"
            End Get
        End Property

        Public Overrides Function ToString() As String
            ' Lees reads this format back. For example, category 5 with 10 or more workers gives
            ' "5;1".
            Return $"{Categorie};{If(TienOfMeer, 1, 0)}"
        End Function

        ''' <summary>
        ''' Reads the "category;flag" text written by ToString. Text that does not split into
        ''' exactly two parts keeps both defaults. An unparsable or out-of-range category keeps 5.
        ''' For example, "2;0" gives category 2 with fewer than 10 workers.
        ''' </summary>
        Public Shared Function Lees(s As String) As Elektriciensreeks
            Dim r As New Elektriciensreeks

            Dim delen = If(s, "").Split(";"c)
            Dim c As Integer
            If delen.Length = 2 AndAlso Integer.TryParse(delen(0), c) AndAlso c >= 0 AndAlso c < Categorieen.Count Then r.Categorie = c
            ' Any second part other than "0", including an empty one, means 10 or more workers.
            If delen.Length = 2 Then r.TienOfMeer = delen(1) <> "0"

            Return r
        End Function

    End Class

    Public Class IndexMaand
        Public Property Jaar As Integer
        ''' <summary>Maandnummer (1-12)</summary>
        Public Property Maand As Integer

        ''' <summary>Waarde van de loonreeks</summary>
        Public Property S As Double?

        ''' <summary>Waarde van de materiaalindex</summary>
        Public Property I As Double?

        ''' <summary>Waarde van de materiaalindex I-2021</summary>
        Public Property I2021 As Double?

        Public ReadOnly Property Eerste As Date
            Get
                ' Throws ArgumentOutOfRangeException when Maand is outside 1 to 12 or Jaar is
                ' outside the range that Date supports.
                Return New Date(Jaar, Maand, 1)
            End Get
        End Property
    End Class

    ''' <summary>Een nieuwe (of gewijzigde) indexwaarde die bij de ophaling
    ''' werd gevonden, nog in te voeren in het beeld.</summary>
    Public Class GevondenIndex
        Public Property Jaar As Integer
        ''' <summary>Maandnummer (1-12)</summary>
        Public Property Maand As Integer

        ''' <summary>Indexreeks waarvoor de waarde gevonden werd, bv. "I_OUD", "E310" of
        ''' een reeks uit <see cref="IndexReeks"/>.</summary>
        Public Property Reeks As String = ""

        ''' <summary>De gevonden indexwaarde.</summary>
        Public Property Waarde As Double

        ''' <summary>De waarde die nu al in het beeld staat, of niets indien deze
        ''' maand voor de gekozen reeks nog niet werd ingegeven.</summary>
        Public Property Huidig As Double?

        ''' <summary>De gebruikte bron.</summary>
        Public Property Bron As String = ""

        ''' <summary>Is het een maand die nog niet in het beeld staat?</summary>
        Public ReadOnly Property Nieuw As Boolean
            Get
                Return Not Huidig.HasValue
            End Get
        End Property

        ''' <summary>Is het een bestaande maand waarvan de waarde verschilt
        ''' (dit kan een correctie zijn)?</summary>
        Public ReadOnly Property Anders As Boolean
            Get
                ' The tolerance ignores tiny floating-point differences, so a value that reads
                ' back equal is not reported as a correction. Nieuw and Anders are never both
                ' true.
                Return Huidig.HasValue AndAlso Math.Abs(Huidig.Value - Waarde) > 0.000001
            End Get
        End Property
    End Class

    ''' <summary>Keuze van de te gebruiken loonreeks, gebaseerd op de gepubliceerde
    ''' nationale loontabellen.</summary>
    Public Class Loonreeks
        Public Property Categorie As Char = "D"c
        ''' <summary>1 = minder dan 10, 2 = 10 tot 20, 3 = meer dan 20 werklieden</summary>
        Public Property Grootte As Integer = 2

        Public ReadOnly Property Omschrijving As String
            Get
                Return $"categorie {Categorie}, {GrootteTekst(Grootte)}"
            End Get
        End Property

        ''' <summary>
        ''' Any value other than 1 or 2, including 0 or a negative number, is described as more than
        ''' 20 workers.
        ''' </summary>
        Public Shared Function GrootteTekst(g As Integer) As String
            Select Case g
                Case 2 : Return "10 tot 20 werklieden"
                Case 1 : Return "minder dan 10 werklieden"
                Case Else : Return "meer dan 20 werklieden"
            End Select
        End Function

        Public Overrides Function ToString() As String
            Return $"{Categorie};{Grootte}"
        End Function

        ''' <summary>
        ''' Reads the "category;size" text written by ToString, e.g. "B;3". Each part is checked on
        ''' its own, so a valid category is kept even when the size is invalid, and the other way
        ''' round. Invalid parts keep the defaults "D" and 2.
        ''' </summary>
        Public Shared Function Lees(s As String) As Loonreeks
            Dim l As New Loonreeks

            Dim delen = If(s, "").Split(";"c)
            ' The length check ensures that only a single letter A to D is accepted; a longer part
            ' such as "AB" keeps the default.
            If delen.Length = 2 AndAlso delen(0).Length = 1 AndAlso "ABCD".Contains(delen(0)) Then l.Categorie = delen(0)(0)
            Dim g As Integer
            If delen.Length = 2 AndAlso Integer.TryParse(delen(1), g) AndAlso g >= 1 AndAlso g <= 3 Then l.Grootte = g

            Return l
        End Function

    End Class

    ''' <summary>Het resultaat van het ophalen van indexgegevens: de gevonden
    ''' waarden en de meldingen.</summary>
    Public Class IndexOphaling
        ''' <summary>
        ''' The lists are created with the object, so callers can add to them without checking for
        ''' Nothing.
        ''' </summary>
        Public Property Gevonden As New List(Of GevondenIndex)

        Public Property Meldingen As New List(Of String)

    End Class

    Public Class Vorderingsdossier
        Public Property ProjectId As String = ""

        ''' <summary>Naam van het project, informatief</summary>
        Public Property ProjectNaam As String = ""

        Public Property Bestaat As Boolean
        Public Property Actief As Boolean = True

        Public Property AftrekBasis As Double
        Public Property AftrekMeerwerk As Double
        Public Property AftrekExtra As Double

        ''' <summary>Herzieningsformule van dit project.</summary>
        Public Property Formule As New Herzieningsformule

        ''' <summary>Alle bestekken bij dit dossier</summary>
        Public Property Offertes As New List(Of ProjectOfferte)

        ''' <summary>Alle vorderingen bij dit dossier</summary>
        Public Property Vorderingen As New List(Of VorderingKort)

        ''' <summary>BTW-tarief van dit project.</summary>
        Public Property BtwPercentage As Double

        ''' <summary>
        ''' Any kind of work other than Meerwerk or Basis, including values added later, uses
        ''' AftrekExtra.
        ''' </summary>
        Public Function Aftrek(soort As WerkSoort) As Double
            Select Case soort
                Case WerkSoort.Meerwerk : Return Me.AftrekMeerwerk
                Case WerkSoort.Basis : Return Me.AftrekBasis
                Case Else : Return Me.AftrekExtra
            End Select
        End Function

    End Class

    Public Class VorderingKort

        Public Property Nr As Integer
        ''' <summary>Eerste dag van de facturatieperiode</summary>
        Public Property Van As Date?
        '''<summary>Laatste dag van de facturatieperiode</summary>
        Public Property Tot As Date?
        ''' <summary>Eigenlijke datum van het beeld.</summary>
        Public Property Datum As Date?

        ''' <summary>Totaalbedrag van de facturatieperiode</summary>
        Public Property Totaal As Double

        Public Property Goedgekeurd As Boolean
        Public Property Gefactureerd As Boolean
        Public Property Afgesloten As Boolean

        ''' <summary>Deze factuur sluit het werk af.</summary>
        Public Property Eindstaat As Boolean

        Public Property Herzien As Boolean

        Public Property Opmerking As String = ""

        ''' <summary>Tekst van "Herzien" in de overzichtslijst</summary>
        Public ReadOnly Property HerzienTekst As String
            Get
                If Not Herzien Then Return ""
                Return "✓"
            End Get
        End Property

        ''' <summary>Omschrijving van de toestand in de lijsten</summary>
        Public ReadOnly Property Toestand As String
            Get
                ' The checks run in order of precedence: an invoiced statement shows as invoiced
                ' even if it is also approved or closed.
                If Gefactureerd Then Return "Gefactureerd"
                If Goedgekeurd Then Return "Goedgekeurd"
                If Afgesloten Then Return "Afgesloten"
                Return "In opmaak"
            End Get
        End Property

    End Class

End Namespace
