Namespace Offertes
    Public Class OfferteKort

        Public Property Id As String = ""
        Public Property Datum As Date?
        Public Property KlantId As Integer
        Public Property Klant As String = ""
        Public Property Omschrijving As String = ""
        Public Property ReferentieKlant As String = ""
        Public Property ProjectId As String = ""
        Public Property StatusCode As Integer
        Public Property Status As String = ""
        Public Property Totaal As Double
        Public Property Kost As Double
        Public Property GeldigTot As Date?
        Public Property Opvolgen As Date?
        Public Property Verstuurd As Boolean
        Public Property Goedgekeurd As Boolean
        Public Property InGebruikDoor As String = ""
        Public Property LaatstGewijzigd As Date?

        ''' <summary>
        ''' Afgeleide uitkomst van de offerte, op basis van de omschrijving van de status.
        ''' Tolerant voor talen via Offerteuitkomst.Van.
        ''' </summary>
        Public ReadOnly Property Uitkomst As String
            Get
                ' Derived on every read from the Status text, not from StatusCode. An empty or
                ' Nothing Status gives Lopend.
                Return Offerteuitkomst.Van(Status)
            End Get
        End Property

        ''' <summary>
        ''' Marge in % op basis van Totaal en Kost.
        ''' Nothing als Totaal of Kost niet groter dan nul is.
        ''' </summary>
        Public ReadOnly Property MargePct As Double?
            Get
                ' The Totaal check also keeps the division below from dividing by zero.
                If Totaal <= 0 OrElse Kost <= 0 Then Return Nothing
                ' This is margin on the sale price, not a markup on cost: Totaal 1000 and Kost 750
                ' give 25. A Kost above Totaal gives a negative value.
                Return (Totaal - Kost) / Totaal * 100
            End Get
        End Property

    End Class

End Namespace
