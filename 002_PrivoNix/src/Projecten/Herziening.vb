Namespace Projecten

''' <summary>
''' De prijsherziening van één vordering volgens de herzieningsformule van het project
''' (<see cref="Herzieningsformule.NieuweHerziening"/>): de termen met hun indexen, de vaste
''' constante en de herzienbare bedragen. <see cref="Reken"/> bepaalt de coëfficiënt HC.
''' Voor Typebestek 101 (Pk) rekent ze cumulatief: Mk = Mk0 × HC, Pk = Mk − Mk-1.
''' </summary>
Public Class Herziening

    Public Property Code As Integer
    ''' <summary>Fase a of b (enkel Typebestek 101 a/b kent een fase b)</summary>
    Public Property FaseA As Boolean = True
    Public Property Termen As New List(Of HerzieningsTerm)
    ''' <summary>De vaste constante van de formule</summary>
    Public Property Vast As Double
    ''' <summary>Herzieningscoëfficiënt (5 decimalen); 0 zolang niet gerekend.</summary>
    Public Property HC As Double

    ''' <summary>Herzienbaar uitgevoerd bedrag van deze vordering</summary>
    Public Property PBasis As Double
    Public Property PMeerwerk As Double

    ''' <summary>Waarom de herziening niet gerekend kon worden, anders leeg.</summary>
    Public Property Fout As String = ""

    ' --- Pk: invoer ---

    ''' <summary>Werkdagen van het project</summary>
    Public Property J0 As Double
    ''' <summary>Werkdagen van deze vordering</summary>
    Public Property Dagen As Integer
    ''' <summary>Werkdagen van de vorige vorderingen, en hun Σ(j × s)</summary>
    Public Property VorigeDagen As Integer
    Public Property VorigeDagenS As Double
    Public Property NuTotaalBasis As Double
    Public Property VorigHerzienbaarBasis As Double
    Public Property VorigHerzienbaarMeerwerk As Double
    Public Property MkVorigBasis As Double
    Public Property MkVorigMeerwerk As Double
    Public Property AftrekBasis As Double
    Public Property AftrekMeerwerk As Double

    ' --- Pk: uitkomst ---

    ''' <summary>Werkdagen tot nu, hoogstens J0</summary>
    Public Property J0k As Double
    ''' <summary>True als er meer werkdagen zijn dan J0 (J0k werd J0)</summary>
    Public Property J0Bereikt As Boolean
    Public Property Mk0Basis As Double
    Public Property MkBasis As Double
    Public Property PkBasis As Double
    Public Property PkHerzieningBasis As Double
    Public Property Mk0Meerwerk As Double
    Public Property MkMeerwerk As Double
    Public Property PkMeerwerk As Double
    Public Property PkHerzieningMeerwerk As Double

    Public ReadOnly Property IsPk As Boolean
        Get
            Return Code = Herzieningsformule.Pk
        End Get
    End Property

    ''' <summary>Het herzieningsbedrag op de basis</summary>
    Public ReadOnly Property BedragBasis As Double
        Get
            Return Bedrag(PBasis, PkHerzieningBasis)
        End Get
    End Property

    ''' <summary>Het herzieningsbedrag op het meerwerk</summary>
    Public ReadOnly Property BedragMeerwerk As Double
        Get
            Return Bedrag(PMeerwerk, PkHerzieningMeerwerk)
        End Get
    End Property

    Private Function Bedrag(p As Double, pk As Double) As Double
        If IsPk Then Return pk
        ' Zonder coëfficiënt is er (nog) geen herziening.
        If HC = 0 Then Return 0
        ' p = P × HC en de herziening is p − P: P 1000 met HC 1,05 geeft 50.
        Return Vordering.Rond(Vordering.Rond(p * HC) - p)
    End Function

    ''' <summary>Rondt af op 5 decimalen, helften van nul weg.</summary>
    Public Shared Function R5(x As Double) As Double
        Return Math.Round(x, 5, MidpointRounding.AwayFromZero)
    End Function

    Public Function Term(sleutel As String) As HerzieningsTerm
        Return Termen.FirstOrDefault(Function(t) String.Equals(t.Sleutel, sleutel, StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>
    ''' De indexen die een term met een coëfficiënt nog mist, als zin; leeg als niets ontbreekt.
    ''' </summary>
    Public Shared Function Ontbrekend(termen As IEnumerable(Of HerzieningsTerm)) As String
        Dim lijst As New List(Of String)
        For Each t In termen.Where(Function(x) x.Coef <> 0)
            If t.Basis = 0 Then lijst.Add(t.BasisLabel)
            If t.Huidig = 0 Then lijst.Add(t.Label)
            If t.HeeftExtra AndAlso t.ExtraBasis <> 0 AndAlso t.ExtraHuidig = 0 Then lijst.Add(t.Label & " (oud)")
        Next
        Return If(lijst.Count = 0, "", $"Ontbrekende index: {String.Join(", ", lijst)}.")
    End Function

    ''' <summary>
    ''' Rekent de coëfficiënt HC (en voor Pk de cumulatieve bedragen).
    ''' Geeft een InvalidOperationException als een index ontbreekt.
    ''' </summary>
    Public Sub Reken()
        If IsPk Then
            RekenPk()
            Return
        End If
        Dim ontbreekt = Ontbrekend(Termen)
        If ontbreekt <> "" Then Throw New InvalidOperationException(ontbreekt)
        ' HC = Σ coef × huidig/basis + vast, elke term al op 5 decimalen.
        HC = R5(Termen.Sum(Function(t) t.Waarde()) + Vast)
    End Sub

    ' Mk = Mk0 × (1 − As + As × Σ(j × s) / (J0k × S0)),  Pk = Mk − Mk-1
    Private Sub RekenPk()
        Dim s = Term("s")
        If J0 <= 0 Then Throw New InvalidOperationException("J0 (het aantal werkdagen van het project) ontbreekt.")
        If s Is Nothing OrElse s.Basis = 0 Then Throw New InvalidOperationException("S0 (de loonindex bij de offerte) ontbreekt.")
        If s.Huidig = 0 Then Throw New InvalidOperationException($"Ontbrekende index: {s.Label}.")
        Dim totNu As Double = VorigeDagen + Dagen
        If totNu <= 0 Then Throw New InvalidOperationException("Er zijn nog geen werkdagen: J0k is 0.")

        J0Bereikt = totNu > J0
        J0k = Math.Min(totNu, J0)
        ' Σ(j × s): die van de vorige vorderingen plus de werkdagen van deze maal de loonindex nu.
        Dim somJS = VorigeDagenS + Dagen * s.Huidig
        HC = R5(1 - s.Coef + s.Coef * somJS / (J0k * s.Basis))

        ' Mk0 is het cumulatief herzienbaar uitgevoerde bedrag; de herziening is Pk − P.
        Mk0Basis = Vordering.Rond(VorigHerzienbaarBasis + PBasis)
        MkBasis = Vordering.Rond(Mk0Basis * HC)
        PkBasis = Vordering.Rond(MkBasis - MkVorigBasis)
        PkHerzieningBasis = Vordering.Rond(PkBasis - PBasis)

        Mk0Meerwerk = Vordering.Rond(VorigHerzienbaarMeerwerk + PMeerwerk)
        MkMeerwerk = Vordering.Rond(Mk0Meerwerk * HC)
        PkMeerwerk = Vordering.Rond(MkMeerwerk - MkVorigMeerwerk)
        PkHerzieningMeerwerk = Vordering.Rond(PkMeerwerk - PMeerwerk)
    End Sub

    ''' <summary>Wist de uitkomst van een Pk-berekening (de invoer blijft).</summary>
    Public Sub WisPkUitkomst()
        HC = 0
        J0k = 0
        J0Bereikt = False
        Mk0Basis = 0 : MkBasis = 0 : PkBasis = 0 : PkHerzieningBasis = 0
        Mk0Meerwerk = 0 : MkMeerwerk = 0 : PkMeerwerk = 0 : PkHerzieningMeerwerk = 0
    End Sub

End Class

End Namespace
