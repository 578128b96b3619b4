' Describes a sellable article with its codes, unit, contributions, account, phase, VAT code and
' pricing fields, extending the cost data inherited from ArtikelPrijzen. Marge is the only
' computed member, and it combines Prijs with the inherited Kostprijs.
Namespace Documenten

    Public Class Artikel
        Inherits ArtikelPrijzen

        Public Property Id As Integer
        Public Property Artikelcode As String = ""
        Public Property Omschrijving As String = ""
        Public Property Eenheid As String = ""
        Public Property Bijdragen As Double
        Public Property Recupel As Double
        Public Property Auvibel As Double
        Public Property Bebat As Double
        Public Property Rekening As String = ""
        Public Property Fase As Integer
        Public Property BtwCode As Integer
        Public Property Prijs As Double
        Public Property Standaardprijs As Double
        Public Property Korting As Double
        Public Property Prijsbron As String = ""
        Public Property Verkoophoeveelheid As Double
        Public Property KeerGebruikt As Integer
        ''' <summary>Laatst betaalde prijs, NULL als nooit betaald</summary>
        Public Property LaatstePrijs As Double? = Nothing
        ''' <summary>Aankoopdatum van de laatst betaalde prijs, NULL als nooit betaald</summary>
        Public Property LaatsteDatum As Date? = Nothing

        ''' <summary>Marge op basis van Prijs en Kostprijs (uit ArtikelPrijzen)</summary>
        Public ReadOnly Property Marge() As Double?
            Get
                ' Returns Nothing when there is no positive cost price or the price is zero, so
                ' the division never divides by zero and a missing cost never shows as a 100%
                ' margin.
                If Kostprijs <= 0 OrElse Prijs = 0R Then Return Nothing
                ' The margin is a percentage of the selling price, not of cost: Prijs 100 and
                ' Kostprijs 60 give (100 - 60) / 100 * 100 = 40.
                Return (Prijs - Kostprijs) / Prijs * 100R
            End Get
        End Property

    End Class

End Namespace
