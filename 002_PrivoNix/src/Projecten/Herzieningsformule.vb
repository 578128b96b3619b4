Imports System.Globalization

Namespace Projecten

    Public Class Coefficient250
        Public Property Id As Integer
        Public Property B As Double
        Public Property X As Double
    End Class

    ''' <summary>
    ''' Herzieningsformule van het project. Een formule is één keuze (<see cref="Code"/>),
    ''' bijvoorbeeld F240, Pk, P, ... De cijfers (waarden) per formule staan in <see cref="Waarden"/>.
    ''' Een herziening (<see cref="NieuweHerziening"/>) neemt de waarden van deze formule over.
    ''' </summary>
    Public Class Herzieningsformule

        ' ================================================================
        '  De keuzes
        ' ================================================================

        Public Const Geen As Integer = 0
        Public Const F240 As Integer = 1
        Public Const Pk As Integer = 2
        Public Const P As Integer = 3
        Public Const AB As Integer = 4
        Public Const F240Isti As Integer = 5
        Public Const F250 As Integer = 6

        ''' <summary>
        ''' This list must stay declared above _AlleKolommen and _AlleTekstKolommen. Shared field
        ''' initializers run in declaration order, and those two read Codes, which would still be
        ''' Nothing if this came later. The order here is not the numeric order of the constants,
        ''' and callers that loop over Codes get this order.
        ''' </summary>
        Private Shared _Codes As IReadOnlyList(Of Integer) = {Geen, P, F240, F240Isti, F250, AB, Pk}

        ''' <summary>
        ''' Alle kolommen (cijfers) die de formules samen gebruiken.
        ''' </summary>
        Private Shared _AlleKolommen As IReadOnlyList(Of String) = (From formule In Codes
                                                                    From v In Velden(formule)
                                                                    Where v.Soort <> FormuleVeldSoort.Tekst
                                                                    Select v.Kolom).Distinct(StringComparer.OrdinalIgnoreCase).ToList

        ''' <summary>
        ''' Alleen de tekst-kolommen (zoals de naam van de ISTI's).
        ''' </summary>
        Private Shared _AlleTekstKolommen As IReadOnlyList(Of String) = (From formule In Codes
                                                                         From v In Velden(formule)
                                                                         Where v.Soort = FormuleVeldSoort.Tekst
                                                                         Select v.Kolom).Distinct(StringComparer.OrdinalIgnoreCase).ToList

        Public Property Code As Integer

        ''' <summary>De cijfers van deze formule. Sleutel is de naam van de kolom (a, b, c, s, S, ...).</summary>
        Public ReadOnly Property Waarden As New Dictionary(Of String, Double)(StringComparer.OrdinalIgnoreCase)

        ''' <summary>De tekstwaarden van deze formule (bv. de namen van de ISTI-indexen). Sleutel is de naam van de kolom.</summary>
        Public ReadOnly Property Teksten As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        ''' <summary>De coëfficiënten en indexen van een 250-bestek. Leeg voor alle andere formules.</summary>
        Public Property Coefficienten250 As New List(Of Coefficient250)

        ''' <summary>
        ''' De loonreeks van de loonindex (S_BOUW of S_NIJV).
        ''' </summary>
        Public Property LoonReeks As String = "S_BOUW"

        Public Shared ReadOnly Property Codes As IReadOnlyList(Of Integer)
            Get
                Return _Codes
            End Get
        End Property

        Public Sub New()
            ' For the P-formule, 0,4 + 0,4 + 0,2 adds up to exactly 1. For F240, d stays 0, so the
            ' sum is also 1.
            Waarden("a") = 0.4
            Waarden("b") = 0.4
            Waarden("c") = 0.2
        End Sub

        ' ================================================================
        '  Waarden ophalen
        ' ================================================================

        Public Function Waarde(kolom As String) As Double
            Dim w As Double
            ' VB treats Nothing as equal to "", so a Nothing key returns 0 here and never reaches
            ' TryGetValue. VastKolom returns "" for Pk and unknown codes, and this check makes
            ' their Vast 0.
            If kolom = "" OrElse Not Waarden.TryGetValue(kolom, w) Then Return 0
            Return w
        End Function

        Public Sub ZetWaarde(kolom As String, w As Double)
            ' Unlike Waarde, there is no guard here, so the key must not be Nothing. Keys are
            ' case-insensitive, so "s" and "S" write the same entry.
            Waarden(kolom) = w
        End Sub

        Public Function Tekst(kolom As String) As String
            Dim t As String = Nothing
            If Not Teksten.TryGetValue(kolom, t) Then Return ""
            ' A key stored with Nothing as its value still returns "".
            Return If(t, "")
        End Function

        ' Korte namen, zodat de code leest als de formule zelf
        Public Property A As Double
            Get
                Return Waarde("a")
            End Get
            Set(value As Double)
                ZetWaarde("a", value)
            End Set
        End Property
        Public Property B As Double
            Get
                Return Waarde("b")
            End Get
            Set(value As Double)
                ZetWaarde("b", value)
            End Set
        End Property
        Public Property C As Double
            Get
                Return Waarde("c")
            End Get
            Set(value As Double)
                ZetWaarde("c", value)
            End Set
        End Property
        Public Property BasisS As Double
            Get
                Return Waarde("s")
            End Get
            Set(value As Double)
                ZetWaarde("s", value)
            End Set
        End Property
        Public Property BasisI As Double
            Get
                Return Waarde("i")
            End Get
            Set(value As Double)
                ZetWaarde("i", value)
            End Set
        End Property
        Public Property BasisI2021 As Double
            Get
                Return Waarde("i2021")
            End Get
            Set(value As Double)
                ZetWaarde("i2021", value)
            End Set
        End Property

        ' ================================================================
        '  Naam en code
        ' ================================================================

        ' De namen van de formules, gelijk aan de naam van het bestek waar ze uit komen.
        Public ReadOnly Property Naam As String
            Get
                Return NaamVan(Code)
            End Get
        End Property

        Public Shared Function NaamVan(code As Integer) As String
            Select Case code
                Case Geen : Return "Geen herziening"
                Case F240 : Return "Formule 240"
                Case Pk : Return "Typebestek 101 (Pk)"
                Case P : Return "P-formule (loon en materiaal)"
                Case AB : Return "Typebestek 101 (a/b)"
                Case F240Isti : Return "Typebestek 240 (ISTI)"
                Case F250 : Return "Typebestek 250"
                ' Unknown codes get a generic name instead of an error.
                Case Else : Return $"Formule {code}"
            End Select
        End Function

        Public Shared Function KeuzeTekst(code As Integer) As String
            Select Case code
                Case Geen : Return "Geen herziening"
                Case F240 : Return "Formule 240: loon (s) en kabels (e310, e340)"
                Case Pk : Return "Typebestek 101 Pk: cumulatief, loon (s) en werkdagen"
                Case P : Return "P-formule: loon (s) en materiaal (I-2021)"
                Case AB : Return "Typebestek 101 a/b: fase a en fase b"
                Case F240Isti : Return "Typebestek 240 ISTI: loon (s) en ISTI-indexen"
                Case F250 : Return "Typebestek 250: loon (s) en x-indexen"
                ' Unknown codes fall back to the same text as NaamVan.
                Case Else : Return NaamVan(code)
            End Select
        End Function

        ' ================================================================
        '  De formule zelf
        ' ================================================================

        ' faseA: fase a of fase b voor Typebestek 101 a/b
        Public Shared Function FormuleTekst(code As Integer, Optional faseA As Boolean = True) As String
            Select Case code
                Case F240 : Return "p = P × (a · s/S + b · e310/E310 + c · e340/E340 + d)"
                Case Pk : Return "Mk = Mk0 × (1 − As + As · Σ(j · s) / (J0k · S0)),  Pk = Mk − Mk-1"
                Case P : Return "p = P × (a · s/S + b · i/I + c)"
                Case AB : Return If(faseA,
                               "fase a: p = P × (a · s/S + b · pl/PL + c)",
                               "fase b: p = P × (a1 · s/S1 + b1 · fp/FP + c1 · cu/CU + d · al/AL + e · pl/PL1 + f)")
                Case F240Isti : Return "p = P × (a · s/S + b1 · isti1/ISTI1 + … + b6 · isti6/ISTI6 + c)"
                Case F250 : Return "p = P × (a · s/S + b1 · x1/X1 + … + bn · xn/Xn + c)"
                Case Else : Return ""
            End Select
        End Function

        ''' <summary>True als de formule rekenbaar is. Alles achter Typebestek 250 is nog niet rekenbaar.</summary>
        Public ReadOnly Property Rekenbaar As Boolean
            Get
                ' This relies on F250 being the highest constant. A new code above 6 counts as not
                ' rekenbaar until this bound moves, so Waarschuwingen returns nothing for it.
                Return Code >= Geen AndAlso Code <= F250
            End Get
        End Property

        ' ================================================================
        '  De termen per formule
        ' ================================================================

        Private Shared Function Td(sleutel As String, label As String, basisLabel As String, coef As String, basis As String,
                                   reeks As String, Optional verschuiving As Integer = 0, Optional extra As String = "") As TermDefinitie
            Return New TermDefinitie With {.Sleutel = sleutel, .Label = label, .BasisLabel = basisLabel,
                                           .CoefKolom = coef, .BasisKolom = basis, .Reeks = reeks,
                                           .MaandVerschuiving = verschuiving, .ExtraKolom = extra}
        End Function

        ''' <summary>
        ''' De termen van een formule — de 'a', 'b', 'c', de s, i, E310, ... en E340,
        ''' en de ISTI-formule met zijn 6 ISTI's.
        ''' </summary>
        Public Shared Function TermDefinities(code As Integer, Optional faseA As Boolean = True) As List(Of TermDefinitie)
            Dim lijst As New List(Of TermDefinitie)

            Select Case code
                Case P
                    lijst.Add(Td("s", "s", "S", "a", "s", "LOON"))
                    ' The month shift -1 matches the field for I-2021, which asks for the month
                    ' before the offerte. Column "i" holds the old I-index and is carried as
                    ' ExtraBasis. Waarde returns 0 for it when it is left empty.
                    lijst.Add(Td("i2021", "i", "I", "b", "i2021", "I2021", -1,
                                                   "i"))
                Case F240
                    lijst.Add(Td("s", "s", "S", "a", "s", "LOON"))
                    lijst.Add(Td("e310", "e310", "E310", "b", "e310", "E310"))
                    lijst.Add(Td("e340", "e340", "E340", "c", "e340", "E340"))
                Case F240Isti
                    lijst.Add(Td("s", "s", "S", "a", "s", "LOON"))
                    For i = 1 To 6
                        ' The ISTI terms have no series. Their coefficient comes from b{i} and
                        ' their basis from isti{i}.
                        lijst.Add(Td($"isti{i}", $"isti{i}", $"ISTI{i}", $"b{i}", $"isti{i}", ""))
                    Next
                Case F250
                    ' Here only the wage term is built. NieuweHerziening adds the x-terms from
                    ' Coefficienten250.
                    lijst.Add(Td("s", "s", "S", "a", "s", "LOON"))
                    ' De x-termen komen van de coëfficiënten (NieuweHerziening)
                Case AB
                    If faseA Then
                        lijst.Add(Td("s", "s", "S", "a", "s", "LOON"))
                        lijst.Add(Td("pl", "pl", "PL", "b", "pl", "PL"))
                    Else
                        ' Fase b keeps the keys "s" and "pl" but reads other columns: the wage
                        ' basis from "s1", and pl from "pl1" with coefficient "e".
                        lijst.Add(Td("s", "s", "S1", "a1", "s1", "LOON"))
                        lijst.Add(Td("fp", "fp", "FP", "b1", "fp", "FP"))
                        lijst.Add(Td("cu", "cu", "CU", "c1", "cu", "CU"))
                        lijst.Add(Td("al", "al", "AL", "d", "al", "AL"))
                        lijst.Add(Td("pl", "pl", "PL1", "e", "pl1", "PL"))
                    End If
                Case Pk
                    ' Pk has no vast column, so its Vast stays 0. J0 is set apart in
                    ' NieuweHerziening.
                    lijst.Add(Td("s", "s", "S0", "as", "s0", "LOON"))
            End Select

            Return lijst
        End Function

        ''' <summary>De kolom van de vaste constante in deze formule.</summary>
        Public Shared Function VastKolom(code As Integer, Optional faseA As Boolean = True) As String
            Select Case code
                Case F240 : Return "d"
                ' The column returned here must match the Vast field of the same formula in
                ' Velden, otherwise Vast reads 0.
                Case P, F240Isti, F250 : Return "c"
                Case AB : Return If(faseA, "c", "f")
                Case Else : Return ""
            End Select
        End Function

        ' Een veld: wat het is, hoe het heet, wat de gebruiker erin moet zetten,
        ' en welke uitleg erbij hoort.
        Private Shared Function Fv(kolom As String, label As String, soort As FormuleVeldSoort, rij As Integer,
                                   Optional uitleg As String = "", Optional reeks As String = "",
                                   Optional verschuiving As Integer = 0, Optional groep As String = "") As FormuleVeld
            Return New FormuleVeld With {.Kolom = kolom, .Label = label, .Soort = soort, .Rij = rij,
                                         .Uitleg = uitleg, .Reeks = reeks, .MaandVerschuiving = verschuiving,
                                         .Groep = groep}
        End Function

        ''' <summary>
        ''' Welke velden deze formule heeft en hoe ze moeten ingevoerd worden. De gebruiker vult hierin
        ''' in wat hij weet: de coëfficiënten, de vaste constante en de basiswaarden.
        ''' </summary>
        Public Shared Function Velden(code As Integer) As List(Of FormuleVeld)
            Dim coefficient = FormuleVeldSoort.Coefficient
            Dim vast = FormuleVeldSoort.Vast
            Dim basis = FormuleVeldSoort.Basis
            Dim lijst As New List(Of FormuleVeld)

            Select Case code
                Case P
                    lijst.Add(Fv("a", "a (loon)", coefficient, 0, "Aandeel van de lonen, bv. 0,40"))
                    lijst.Add(Fv("b", "b (materiaal)", coefficient, 0, "Aandeel van de materialen, bv. 0,40"))
                    lijst.Add(Fv("c", "c (vast)", vast, 0, "Vast deel, minstens 0,20"))
                    lijst.Add(Fv("s", "S (loonindex bij de offerte)", basis, 1, "Loonindex van de maand van de offerte, bv. 36,588", "LOON"))
                    lijst.Add(Fv("i2021", "I (I-2021 bij de offerte)", basis, 1, "Index I-2021 van de maand vóór de offerte, bv. 141,64", "I2021", -1))
                    lijst.Add(Fv("i", "I oud (vóór 2023)", basis, 1, "Enkel voor offertes van vóór 2023: de oude I-index. Anders leeg laten.", "I_OUD"))

                Case F240
                    lijst.Add(Fv("a", "a (loon)", coefficient, 0))
                    lijst.Add(Fv("b", "b (kabels e310)", coefficient, 0))
                    lijst.Add(Fv("c", "c (kabels e340)", coefficient, 0))
                    lijst.Add(Fv("d", "d (vast)", vast, 0))
                    lijst.Add(Fv("s", "S (loonindex)", basis, 1, "Loonindex van de maand van de offerte", "LOON"))
                    lijst.Add(Fv("e310", "E310", basis, 1, "Index e310 van de maand van de offerte", "E310"))
                    lijst.Add(Fv("e340", "E340", basis, 1, "Index e340 van de maand van de offerte", "E340"))

                Case F240Isti
                    lijst.Add(Fv("a", "a (loon)", coefficient, 0))
                    lijst.Add(Fv("c", "c (vast)", vast, 0))
                    lijst.Add(Fv("s", "S (loonindex)", basis, 0, "Loonindex van de maand van de offerte", "LOON"))
                    For i = 1 To 6
                        ' This text column is read in NieuweHerziening as "istilabel" plus the
                        ' number of the isti term.
                        lijst.Add(Fv($"istilabel{i}", $"Naam ISTI {i}", FormuleVeldSoort.Tekst, i,
                                           "Bv. het nummer van de ISTI-index (max. 10 tekens)"))
                        lijst.Add(Fv($"b{i}", $"b{i}", coefficient, i))
                        lijst.Add(Fv($"isti{i}", $"ISTI{i} (basis)", basis, i, "De ISTI-index bij de offerte"))
                    Next

                Case F250
                    lijst.Add(Fv("a", "a (loon)", coefficient, 0))
                    lijst.Add(Fv("c", "c (vast)", vast, 0))
                    lijst.Add(Fv("s", "S (loonindex)", basis, 0, "Loonindex van de maand van de offerte", "LOON"))
                    ' NieuweHerziening reads this exact key. An empty value or only spaces falls
                    ' back to "x".
                    lijst.Add(Fv("X_text_value", "Naam van x (bv. x)", FormuleVeldSoort.Tekst, 1,
                                       "Zo heten de indexen x1, x2, … op het scherm"))

                Case AB
                    Dim faseA = "Fase a"
                    Dim faseB = "Fase b"
                    lijst.Add(Fv("a", "a (loon)", coefficient, 0, "", "", 0, faseA))
                    lijst.Add(Fv("b", "b (pl)", coefficient, 0, "", "", 0, faseA))
                    lijst.Add(Fv("c", "c (vast)", vast, 0, "", "", 0, faseA))
                    lijst.Add(Fv("s", "S", basis, 1, "Loonindex bij de offerte", "LOON", 0, faseA))
                    lijst.Add(Fv("pl", "PL", basis, 1, "Index pl bij de offerte", "PL", 0, faseA))
                    lijst.Add(Fv("a1", "a1 (loon)", coefficient, 2, "", "", 0, faseB))
                    lijst.Add(Fv("b1", "b1 (fp)", coefficient, 2, "", "", 0, faseB))
                    lijst.Add(Fv("c1", "c1 (cu)", coefficient, 2, "", "", 0, faseB))
                    lijst.Add(Fv("d", "d (al)", coefficient, 3, "", "", 0, faseB))
                    lijst.Add(Fv("e", "e (pl)", coefficient, 3, "", "", 0, faseB))
                    lijst.Add(Fv("f", "f (vast)", vast, 3, "", "", 0, faseB))
                    lijst.Add(Fv("s1", "S1", basis, 4, "Loonindex bij de offerte", "LOON", 0, faseB))
                    lijst.Add(Fv("fp", "FP", basis, 4, "", "FP", 0, faseB))
                    lijst.Add(Fv("cu", "CU", basis, 4, "", "CU", 0, faseB))
                    lijst.Add(Fv("al", "AL", basis, 5, "", "AL", 0, faseB))
                    lijst.Add(Fv("pl1", "PL1", basis, 5, "", "PL", 0, faseB))

                Case Pk
                    ' Getal is not Tekst, so "as" and "j0" are part of AlleKolommen.
                    lijst.Add(Fv("as", "As (aandeel loon)", FormuleVeldSoort.Getal, 0, "Het deel dat herzien wordt, bv. 0,40"))
                    lijst.Add(Fv("j0", "J0 (werkdagen)", FormuleVeldSoort.Getal, 0, "Het aantal werkdagen dat het project mag duren (met verlenging)"))
                    lijst.Add(Fv("s0", "S0 (loonindex)", basis, 0, "Loonindex bij de offerte", "LOON"))

            End Select

            Return lijst
        End Function

        ''' <summary>Alle kolommen (cijfers) die de formules samen gebruiken.</summary>
        Public Shared ReadOnly Property AlleKolommen As IReadOnlyList(Of String)
            Get
                Return _AlleKolommen
            End Get
        End Property

        ''' <summary>De tekst-kolommen (bv. de namen van de ISTI's).</summary>
        Public Shared ReadOnly Property AlleTekstKolommen As IReadOnlyList(Of String)
            Get
                Return _AlleTekstKolommen
            End Get
        End Property

        ' ================================================================
        '  Een herziening maken
        ' ================================================================

        ''' <summary>
        ''' Maakt een herziening van deze formule: de coëfficiënten en basiswaarden van deze formule
        ''' worden overgenomen in de termen, samen met de vaste constante.
        ''' </summary>
        ''' <param name="faseA">Voor typebestek 101 a/b: de fase a of b.
        ''' Die bepaalt welke termen erin staan en waar de constante staat.</param>
        Public Function NieuweHerziening(Optional faseA As Boolean = True) As Herziening
            ' Alleen typebestek 101 a/b kent een fase b.
            Dim heeftA = faseA OrElse Code <> AB
            ' faseA = False only has effect for AB. Every other code always builds with fase a.
            Dim nieuw As New Herziening With {.Code = Code, .FaseA = heeftA}

            For Each def In TermDefinities(Code, heeftA)
                Dim t As New HerzieningsTerm With {.Sleutel = def.Sleutel, .Label = def.Label, .BasisLabel = def.BasisLabel,
                                                   .CoefNaam = def.CoefKolom,
                                                   .Coef = Waarde(def.CoefKolom), .Basis = Waarde(def.BasisKolom),
                                                   .Reeks = def.Reeks, .MaandVerschuiving = def.MaandVerschuiving}
                If def.ExtraKolom <> "" Then
                    t.HeeftExtra = True
                    t.ExtraBasis = Waarde(def.ExtraKolom)
                End If
                ' Heeft de gebruiker een naam voor de ISTI ingevuld, dan gebruiken we die als label;
                ' anders blijft de automatische bv. 'isti1'.
                If Code = F240Isti AndAlso def.Sleutel.StartsWith("isti", StringComparison.Ordinal) Then
                    ' Substring(4) strips "isti", so the term "isti3" reads its name from the text
                    ' field "istilabel3". The numbering must match the fields made in Velden.
                    Dim naam As String = Tekst("istilabel" & def.Sleutel.Substring(4)).Trim()
                    If naam <> "" Then t.Label = naam
                End If
                nieuw.Termen.Add(t)
            Next

            ' Typebestek 250 telt elke variabele (x1, x2, …) als een term: zijn coëfficiënt en
            ' zijn basiswaarde vult de gebruiker in (de naam van x komt uit het tekstveld).
            If Code = F250 Then
                Dim xNaam = NaamX(Tekst("X_text_value"))
                ' The x-terms are ordered by Id and not merged. Two coefficients with the same Id
                ' give two terms with the same Sleutel "x" & Id.
                For Each coef In Coefficienten250.OrderBy(Function(x) x.Id)
                    ' With the default name, Id 3 gives label "x3" and BasisLabel "X3". With the
                    ' name "isti" it gives "isti3" and "ISTI3".
                    nieuw.Termen.Add(New HerzieningsTerm With {.Sleutel = "x" & coef.Id, .Label = xNaam & coef.Id, .BasisLabel = xNaam.ToUpperInvariant() & coef.Id,
                                                               .CoefNaam = "b" & coef.Id,
                                                               .Coef = coef.B, .Basis = coef.X, .Id = coef.Id})
                Next
            End If

            ' For Pk and unknown codes VastKolom gives "", and Waarde then returns 0.
            nieuw.Vast = Waarde(VastKolom(Code, heeftA))
            ' Voor Pk: het aantal werkdagen J0
            If Code = Pk Then nieuw.J0 = Waarde("j0")
            Return nieuw
        End Function

        ''' <summary>
        ''' De naam van x (bv. "ISTI") uit het tekstveld; leeg of alleen spaties → terugvallen op de algemene "x",
        ''' want een lege naam zou ongeldige codes en labels geven.
        ''' </summary>
        Public Shared Function NaamX(tekst As String) As String
            Dim ingevuld = If(tekst, "").Trim()
            Return If(ingevuld = "", "x", ingevuld)
        End Function

        ''' <summary>
        ''' Controleert de ingevulde cijfers van de formule en geeft de waarschuwingen terug.
        ''' </summary>
        Public Function Waarschuwingen() As List(Of String)
            Dim lijst As New List(Of String)
            ' Geen and codes that are not rekenbaar never give warnings.
            If Code = Geen OrElse Not Rekenbaar Then Return lijst
            ' nl-BE writes the decimal separator in the messages as a comma, for example 0,95.
            Dim nl = CultureInfo.GetCultureInfo("nl-BE")

            ' Typebestek 101 Pk wordt apart gecontroleerd
            If Code = Pk Then
                Dim asWaarde = Waarde("as")
                ' Both bounds are allowed, so 0 and 1 give no warning.
                If asWaarde < 0 OrElse asWaarde > 1 Then lijst.Add($"As moet tussen 0 en 1 liggen (nu {asWaarde.ToString("0.####", nl)}).")
                If Waarde("j0") <= 0 Then lijst.Add("J0 (het aantal werkdagen van het project) ontbreekt.")
                If Waarde("s0") <= 0 Then lijst.Add("S0 (de loonindex bij de offerte) ontbreekt.")
                Return lijst
            End If

            ' Typebestek 101 a/b is checked twice, once per phase, and each message gets a "Fase
            ' a: " or "Fase b: " prefix.
            For Each fase In If(Code = AB, New Boolean() {True, False}, New Boolean() {True})
                Dim nieuw = NieuweHerziening(fase)
                ' De coëfficiënten en het vaste deel moeten samen ongeveer 1 zijn
                Dim som As Double = nieuw.Termen.Sum(Function(t) t.Coef) + nieuw.Vast
                Dim voor = If(Code = AB, If(fase, "Fase a: ", "Fase b: "), "")
                Dim op As String = " + "
                ' Only coefficients that are not zero are named, and the vast column always closes
                ' the list. For fase b that column is "f". For F250 the names b1, b2, … come from
                ' the x-terms.
                Dim somVan = String.Join(op, nieuw.Termen.Where(Function(t) t.Coef <> 0).Select(Function(t) t.CoefNaam).Concat({VastKolom(Code, fase)}))
                ' The tolerance allows for floating-point sums. With P, a = 0,4, b = 0,35 and c =
                ' 0,2, the message reads "a + b + c is samen 0,95, normaal 1." The defaults 0,4 +
                ' 0,4 + 0,2 give no warning.
                If Math.Abs(som - 1) > 0.0001 Then lijst.Add($"{voor}{somVan} is samen {som.ToString("0.####", nl)}, normaal 1.")
                ' Een actieve term zonder basiswaarde kan zijn index niet kiezen
                Dim zonderBasis = nieuw.Termen.Where(Function(t) t.Coef <> 0 AndAlso t.Basis = 0).Select(Function(t) t.BasisLabel).ToList()
                ' Only an exact 0 counts as missing. A negative basis value passes this check.
                If zonderBasis.Count > 0 Then lijst.Add($"{voor}basiswaarde ontbreekt: {String.Join(", ", zonderBasis)}.")
            Next
            Return lijst
        End Function

        ''' <summary>
        ''' True als de formule ingevuld is: minstens één coëfficiënt en een basiswaarde bij elke actieve term.
        ''' </summary>
        Public ReadOnly Property Ingevuld As Boolean
            Get
                ' Geen needs no values, so it always counts as filled. An unknown code builds no
                ' terms and so is never filled.
                If Code = Geen Then Return True
                ' Pk needs only S0 and J0 above zero. As is not checked here and can be 0.
                If Code = Pk Then Return Waarde("s0") > 0 AndAlso Waarde("j0") > 0
                ' Without an argument only fase a is built, so for Typebestek 101 a/b the fase b
                ' fields do not affect Ingevuld.
                Dim nieuw = NieuweHerziening()
                ' The vast part does not count as a coefficient. A formula with only c or d filled
                ' in is not ingevuld.
                Return nieuw.Termen.Any(Function(t) t.Coef <> 0) _
                   AndAlso nieuw.Termen.All(Function(t) t.Coef = 0 OrElse t.Basis <> 0)
            End Get
        End Property

    End Class

End Namespace
