' Plain data classes for purchasing, delivery, work-plan approval, and the invoice and work-order
' dashboards; they hold values filled in elsewhere and contain no persistence or validation.
' String properties start as empty strings and list properties start as new empty lists, so a
' freshly created instance can be read or appended to without null checks. The only logic is in
' the read-only properties Rest, Vrij and Tekort, which are recomputed on every read from the
' current property values and clamp negative results to zero. Tekort builds on Vrij, so the stock
' and reservation fields of PlanMateriaal feed the purchase shortfall.
Namespace Documenten
    ''' <summary>Nog te bestellen artikel op een leverancierslijst.</summary>
    Public Class TeBestellenLijn
        Public Property Volgnr As Integer
        Public Property ArtType As Integer
        Public Property ArtId As Integer
        Public Property Code As String = ""
        Public Property Omschrijving As String = ""
        Public Property Eenheid As String = ""
        Public Property Aantal As Double
        Public Property AlBesteld As Double
        Public Property Kostprijs As Double
        Public Property Gereserveerd As Double
        ''' <summary>De leverancierprijzen voor dit artikel.</summary>
        Public Property Leveranciers As New List(Of LeverancierPrijs)
        Public Property Aangeduid As Boolean
    End Class

    Public Class TeLeverenLijn
        Public Property Volgnr As Integer
        Public Property ArtType As Integer
        Public Property ArtId As Integer
        Public Property Code As String = ""
        Public Property Omschrijving As String = ""
        Public Property Eenheid As String = ""
        Public Property Aantal As Double
        Public Property Geleverd As Double
        Public Property Gereserveerd As Double
        Public Property Eenheidsprijs As Double
        Public Property Kostprijs As Double
        Public Property BtwCode As Integer
        ''' <summary>
        ''' Computed on every read and never stored, so it follows later changes to Aantal and
        ''' Geleverd. Over-delivery yields zero rather than a negative remainder: Aantal 10 with
        ''' Geleverd 12 gives Max(0, -2) = 0, while Geleverd 4 gives 6.
        ''' </summary>
        Public ReadOnly Property Rest As Double
            Get
                Return Math.Max(0, Aantal - Geleverd)
            End Get
        End Property
    End Class

    ''' <summary>Materiaalrij voor de werkplan-goedkeuring: totaal nodig vs. vrije voorraad, met het tekort dat besteld moet worden.</summary>
    Public Class PlanMateriaal
        Public Property ArtType As Integer
        Public Property ArtId As Integer
        Public Property Code As String = ""
        Public Property Omschrijving As String = ""
        Public Property Eenheid As String = ""
        ''' <summary>Totaal benodigd voor het werkplan.</summary>
        Public Property Nodig As Double
        Public Property IsVoorraadartikel As Boolean
        Public Property OpVoorraad As Double
        ''' <summary>Reeds gereserveerd door andere documenten (niet dit plan).</summary>
        Public Property GereserveerdAnders As Double
        Public Property Kostprijs As Double
        ''' <summary>De leverancierprijzen voor dit artikel.</summary>
        Public Property Leveranciers As New List(Of LeverancierPrijs)
        Public Property AlBesteld As Double
        Public Property AlGereserveerd As Double
        ''' <summary>
        ''' Free stock is what is on hand minus what other documents have already claimed, floored
        ''' at zero. For example OpVoorraad 50 and GereserveerdAnders 30 give 20, while OpVoorraad
        ''' 20 and GereserveerdAnders 30 give 0 instead of -10, so an over-reserved article never
        ''' lowers the shortfall below Nodig.
        ''' </summary>
        Public ReadOnly Property Vrij As Double
            Get
                Return Math.Max(0, OpVoorraad - GereserveerdAnders)
            End Get
        End Property
        ''' <summary>Het tekort dat moet worden aangekocht om het plan te dekken.</summary>
        Public ReadOnly Property Tekort As Double
            Get
                ' Uses Vrij, so both clamps apply in turn: Nodig 35 with Vrij 20 gives 15 to buy.
                ' When Vrij is 0 the whole of Nodig is the shortfall, and when Vrij exceeds Nodig
                ' the result is 0. AlBesteld, AlGereserveerd and IsVoorraadartikel are not part of
                ' this calculation.
                Return Math.Max(0, Nodig - Vrij)
            End Get
        End Property
    End Class

    ''' <summary>Keuze om een werkplan goed te keuren, gekoppeld aan de daarvoor te bestellen materialen.</summary>
    Public Class GoedkeurPlan
        Public Property OfferteId As String = ""
        Public Property Omschrijving As String = ""
        Public Property RelatieId As Integer
        Public Property Klant As String = ""
        Public Property KlantEmail As String = ""
        Public Property Totaal As Double
        Public Property Goedgekeurd As Boolean
        Public Property DossierId As String = ""
        Public Property KlantIsAanvrager As Boolean
        Public Property ProjectId As String = ""
        Public Property Orderbevestiging As String = ""
        Public Property Werkvoorbereiding As String = ""
        ''' <summary>Het aantal posten van het werkplan.</summary>
        Public Property Posten As Integer
        ''' <summary>Het aantal titels van het werkplan.</summary>
        Public Property Titels As Integer
        ''' <summary>Al het te bestellen materiaal voor dit werkplan.</summary>
        Public Property Materialen As New List(Of PlanMateriaal)
    End Class

    Public Class FactuurOverzicht
        Public Property OpenBedrag As Double
        Public Property OpenAantal As Integer
        Public Property VervallenBedrag As Double
        Public Property VervallenAantal As Integer
        Public Property DezeMaand As Double
        Public Property VorigeMaand As Double
        ''' <summary>
        ''' Nullable, so the absence of a value stays distinct from 0 days.
        ''' </summary>
        Public Property DagenTotBetaling As Double?
        Public Property Maanden As New List(Of FactuurMaand)
        Public Property Ouderdom As New List(Of Double)
        Public Property Klanten As New List(Of OpenstaandeKlant)
        Public Property Grootste As New List(Of FactuurKort)
    End Class
    Public Class FactuurMaand
        Public Property Maand As DateTime
        Public Property Betaald As Double
        Public Property Open As Double
    End Class
    Public Class OpenstaandeKlant
        Public Property Klant As String = ""
        Public Property Aantal As Integer
        Public Property Bedrag As Double
        ''' <summary>
        ''' Nullable, so a customer row can exist without any due date set.
        ''' </summary>
        Public Property OudsteVervaldag As DateTime?
    End Class

    Public Class WerkbonOverzicht
        Public Property OpenAantal As Integer
        Public Property TeFacturerenAantal As Integer
        Public Property TeFacturerenWaarde As Double
        Public Property KomendeWeek As Integer
        Public Property UrenDezeMaand As Double
        Public Property UrenVorigeMaand As Double
        ''' <summary>Wekelijkse flow.</summary>
        Public Property Weken As New List(Of WerkbonWeek)
        ''' <summary>Aandeel van ieder van de technieker.</summary>
        Public Property UrenPerTechnieker As New List(Of (Technieker As String, Uren As Double))
        ''' <summary>Aantal per status.</summary>
        Public Property PerStatus As New List(Of (Status As String, Aantal As Integer))
        ''' <summary>De oudste te factureren werkbonnen.</summary>
        Public Property OudsteTeFactureren As New List(Of WerkbonKort)
    End Class
    Public Class WerkbonWeek
        Public Property Maandag As DateTime
        Public Property Open As Integer
        Public Property Afgewerkt As Integer
        Public Property Gefactureerd As Integer
    End Class

End Namespace
