' Holds price agreements and the rules that set and recalculate their prices. A Prijsafspraak
' carries header data, the customers it applies to and its lines. Each PrijsafspraakLijn stores a
' price type (1 catalogue price, 2–4 sale prices 1–3, anything else a fixed price), a discount
' percentage and a standard price, and Prijs is derived from them. Prijsafspraakregels changes
' lines in place. Its Bijwerken method compares a line with current article prices and fills a
' PrijsafspraakWijziging with the old and new values, or with a reason why the line should stay.
' All derived prices are rounded to four decimals.
Namespace Documenten

Public Class Prijsafspraak

    Public Sub New()
        Me.Nummer = ""
        Me.Klant = ""
        Me.Klantnummer = ""
        Me.Referentie = ""
        Me.Datum = Date.Today
        Me.Klanten = New List(Of PrijsafspraakKlant)
        Me.Lijnen = New List(Of PrijsafspraakLijn)
        Me.Prijsbepaling = New Prijsbepaling
        Me.GewijzigdDoor = ""
        Me.AangemaaktDoor = ""
    End Sub

    Public Property Nummer As String
    Public Property RelatieId As Integer
    Public Property Klant As String
    Public Property Klantnummer As String
    Public Property Referentie As String
    Public Property Datum As Date
    Public Property Klanten As List(Of PrijsafspraakKlant)
    Public Property Lijnen As List(Of PrijsafspraakLijn)
    Public Property AndereLijnen As Integer
    Public Property Prijsbepaling As Prijsbepaling
    Public Property GewijzigdOp As Date?
    Public Property GewijzigdDoor As String
    Public Property AangemaaktDoor As String
    Public Property IsNietAangevinkt As Boolean

End Class


Public Class PrijsafspraakKlant

    Public Sub New()
        Me.Naam = ""
        Me.Klantnummer = ""
        Me.Gemeente = ""
        Me.Prijzen = ""
    End Sub

    Public Property RelatieId As Integer
    Public Property Naam As String
    Public Property Klantnummer As String
    Public Property Gemeente As String
    Public Property IsHoofdklant As Boolean
    Public Property Prijzen As String
    Public Property KrijgtVerkoopprijzen As Boolean

End Class


Public Class PrijsafspraakLijn

    Public Sub New()
        Me.Artikelcode = ""
        Me.Omschrijving = ""
        Me.Eenheid = ""
    End Sub

    ''' <summary>
    ''' Marks a fixed price, but Basis and Bijwerken treat any Prijstype outside 1–4 as fixed, not
    ''' only 5.
    ''' </summary>
    Public Const VastePrijs As Integer = 5

    Public Property Volgnr As Integer
    Public Property ArtikelId As Integer
    Public Property Artikelcode As String
    Public Property Omschrijving As String
    Public Property Eenheid As String

    'Prijsbepaling op lijn-niveau
    Public Property Prijstype As Integer
    ''' <summary>
    ''' When non-zero, Bijwerken takes the discount from the article's group discount for this
    ''' group, if that discount is non-zero. ZetVastePrijs and ZetKorting reset it to 0.
    ''' </summary>
    Public Property Kortingsgroep As Integer
    ''' <summary>
    ''' Percentage kept between −100 and 100 by ZetKorting. Prijs = Standaardprijs × (1 −
    ''' Korting/100), e.g. 20 on 12.50 gives 10.
    ''' </summary>
    Public Property Korting As Double
    Public Property Standaardprijs As Double

    'Berekende prijs
    Public Property Prijs As Double
    'Ter informatie
    Public Property Catalogusprijs As Double
    Public Property Kostprijs As Double

    Public Property BtwCode As Integer

    Public Property IsOmgezet As Boolean

    'Ter vergelijking: de prijs zonder prijsafspraak
    Public Property ZonderAfspraak As Double?

    ''' <summary>
    ''' Type 1 gives "Adviesprijs", types 2–4 give "Verkoopprijs 1" to "Verkoopprijs 3" (type minus
    ''' one), and every other value gives "Vaste prijs". Bijwerken puts this text in lower case into
    ''' its reason.
    ''' </summary>
    Public ReadOnly Property Basis As String
        Get
            Select Case Me.Prijstype
                Case 1
                    Return "Adviesprijs"
                Case 2, 3, 4
                    Return $"Verkoopprijs {Me.Prijstype - 1}"
                Case Else
                    Return "Vaste prijs"
            End Select
        End Get
    End Property

End Class


Public Class PrijsafspraakKort

    Public Sub New()
        Me.Nummer = ""
        Me.Klant = ""
        Me.Klantnummer = ""
        Me.Referentie = ""
        Me.OokVoor = ""
        Me.GewijzigdDoor = ""
    End Sub

    Public Property Nummer As String
    Public Property RelatieId As Integer
    Public Property Klant As String
    Public Property Klantnummer As String
    Public Property Referentie As String
    Public Property Artikels As Integer
    Public Property OokVoor As String
    Public Property GewijzigdOp As Date?
    Public Property GewijzigdDoor As String
    Public Property IsNietAangevinkt As Boolean

End Class


Public Class PrijsafspraakWijziging

    Public Sub New()
        Me.Nummer = ""
        Me.Klant = ""
        Me.Artikelcode = ""
        Me.Omschrijving = ""
        Me.Basis = ""
        Me.Reden = ""
    End Sub

    Public Property Nummer As String
    Public Property Klant As String
    Public Property Volgnr As Integer
    Public Property ArtikelId As Integer
    Public Property Artikelcode As String
    Public Property Omschrijving As String
    Public Property Basis As String
    Public Property OudePrijs As Double
    Public Property NieuwePrijs As Double
    Public Property NieuweStandaardprijs As Double
    Public Property NieuweKorting As Double
    'Leeg ("") = past automatisch bijgewerkte prijs toe.
    Public Property Reden As String

    ''' <summary>
    ''' True only when Bijwerken left Reden empty, meaning a new price should be applied. Any reason
    ''' text means the line stays as it is.
    ''' </summary>
    Public ReadOnly Property Verandert As Boolean
        Get
            Return Me.Reden = ""
        End Get
    End Property

    Public ReadOnly Property VerschilPct As Double?
        Get
            ' Returns Nothing for lines that stay and for an old price of 0, which would divide by
            ' zero. For example, old 10 and new 10.55 gives 5.5.
            If Me.Reden <> "" OrElse Me.OudePrijs = 0 Then Return Nothing
            Return System.Math.Round((Me.NieuwePrijs - Me.OudePrijs) / Me.OudePrijs * 100.0, 1)
        End Get
    End Property

End Class


Public Module Prijsafspraakregels

    Const aantalDecimalen As Integer = 4

    ''' <summary>
    ''' Midpoints round away from zero rather than to even, so stored prices match the usual
    ''' commercial rounding.
    ''' </summary>
    Private Function R4(ByVal x As Double) As Double
        Return System.Math.Round(x, aantalDecimalen, MidpointRounding.AwayFromZero)
    End Function

    ''' <summary>
    ''' Clears the group and discount so that Bijwerken, which sees type 5 as fixed, never changes
    ''' this price. Standaardprijs and Prijs end up equal.
    ''' </summary>
    Public Sub ZetVastePrijs(ByVal l As PrijsafspraakLijn, ByVal prijs As Double)
        l.Prijstype = PrijsafspraakLijn.VastePrijs
        l.Kortingsgroep = 0
        l.Korting = 0
        l.Standaardprijs = R4(prijs)
        l.Prijs = R4(prijs)
    End Sub

    Public Sub ZetKorting(ByVal l As PrijsafspraakLijn, ByVal korting As Double)
        ' Out-of-range input is clamped, e.g. 150 becomes 100, which gives a price of 0.
        korting = Math.Max(-100, Math.Min(100, korting))
        ' A line without a standard price uses its current price as the base, so the discount
        ' reduces that price. Prijstype is left unchanged.
        If l.Standaardprijs = 0 Then l.Standaardprijs = l.Prijs
        ' Clearing the group keeps this manual discount; otherwise Bijwerken could replace it with
        ' the article's group discount.
        l.Kortingsgroep = 0
        l.Korting = korting
        l.Prijs = R4(l.Standaardprijs * (1 - korting / 100))
    End Sub

    Public Sub ZetBasis(ByVal l As PrijsafspraakLijn, ByVal prijstype As Integer, ByVal a As ArtikelPrijzen)
        ' An invalid type or missing article prices leaves the line untouched.
        If prijstype < 1 OrElse prijstype > 4 OrElse a Is Nothing Then Return

        l.Prijstype = prijstype
        l.Standaardprijs = R4(Basisprijs(prijstype, a))
        ' The line's existing discount is reapplied to the new base price.
        l.Prijs = R4(l.Standaardprijs * (1 - l.Korting / 100))
    End Sub

    ''' <summary>
    ''' Returns 0 for any type outside 1–4. Bijwerken reads 0 as "no base, keep the price".
    ''' </summary>
    Public Function Basisprijs(ByVal prijstype As Integer, ByVal a As ArtikelPrijzen) As Double
        Select Case prijstype
            Case 1
                Return a.Catalogusprijs
            Case 2
                Return a.Verkoopprijs1
            Case 3
                Return a.Verkoopprijs2
            Case 4
                Return a.Verkoopprijs3
            Case Else
                Return 0
        End Select
    End Function

    ''' <summary>
    ''' Starts by copying the current values into the change, so every early return reports new
    ''' equal to old. The checks run in a fixed order: fixed price, missing article, zero base, then
    ''' recalculation.
    ''' </summary>
    Public Sub Bijwerken(ByVal w As PrijsafspraakWijziging, ByVal l As PrijsafspraakLijn, ByVal a As ArtikelPrijzen)
        w.OudePrijs = l.Prijs
        w.NieuwePrijs = l.Prijs
        w.NieuweStandaardprijs = l.Standaardprijs
        w.NieuweKorting = l.Korting

        If l.Prijstype < 1 OrElse l.Prijstype > 4 Then
            w.Reden = "vaste prijs: blijft"
            Return
        End If

        If a Is Nothing Then
            w.Reden = "artikel bestaat niet meer"
            Return
        End If

        Dim basis As Double = Basisprijs(l.Prijstype, a)
        If basis = 0.0 Then
            w.Reden = $"{l.Basis.ToLowerInvariant()} van het artikel is 0: blijft"
            Return
        End If

        Dim korting As Double = l.Korting
        ' The group discount wins only when the line has a group and the article gives that group
        ' a non-zero discount. Otherwise the line's own discount is kept.
        If l.Kortingsgroep <> 0 AndAlso a.GroepKorting(l.Kortingsgroep) <> 0 Then
            korting = a.GroepKorting(l.Kortingsgroep)
        End If

        w.NieuweStandaardprijs = R4(basis)
        w.NieuweKorting = korting
        w.NieuwePrijs = R4(basis * (1 - korting / 100))
        ' The tolerance is half of the fourth decimal. When price, standard price and discount all
        ' match within it, the reason "al juist" makes Verandert false.
        If Math.Abs(w.NieuwePrijs - l.Prijs) < 0.00005 AndAlso Math.Abs(w.NieuweStandaardprijs - l.Standaardprijs) < 0.00005 AndAlso Math.Abs(korting - l.Korting) < 0.00005 Then
            w.Reden = "al juist"
        End If
    End Sub

    ''' <summary>
    ''' Gives the percentage difference from the price without an agreement, or an empty string when
    ''' that price is missing or 0. For example, 9 against 10 gives "−10 %".
    ''' </summary>
    Public Function VerschilTekst(ByVal prijs As Double, ByVal zonderAfspraak As Double?) As String
        If Not zonderAfspraak.HasValue OrElse zonderAfspraak.Value = 0 Then Return ""

        Dim t As Double = (prijs - zonderAfspraak.Value) / zonderAfspraak.Value * 100

        ' Below 0.05 the "0.#" format would print 0, so the text shows "gelijk" instead of a
        ' signed zero.
        If Math.Abs(t) < 0.05 Then Return "gelijk"

        ' Uses a typographic minus sign and one optional decimal with the current culture's
        ' separator, e.g. 12.34 becomes "+12.3 %".
        Return $"{If(t < 0, "−", "+")}{Math.Abs(t).ToString("0.#", System.Globalization.CultureInfo.CurrentCulture)}{" %"}"
    End Function

End Module

End Namespace
