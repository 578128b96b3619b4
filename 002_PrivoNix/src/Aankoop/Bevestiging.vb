Namespace Aankoop

    Public Class Leverancierskoppeling
        Public Property LeverancierId As Integer
        Public Property Leverancier As String = ""
        Public Property Kanaal As Koppelkanaal = Koppelkanaal.PdfMetUbl
        Public Property Email As String = ""
        Public Property Klantnummer As String = ""
        Public Property PeppolId As String = ""
        Public Property Bevestigingsadres As String = ""
        Public Property StatusNaBevestiging As Integer
        Public Property Opmerking As String = ""
        Public Property GewijzigdOp As DateTime?
        Public Property GewijzigdDoor As String = ""

        Public ReadOnly Property KanaalTekst As String
            Get
                Return KanaalOmschrijving(Kanaal)
            End Get
        End Property

        ''' <summary>
        ''' Any value other than the UBL and CSV channels, including an undefined enum value, falls
        ''' back to the plain PDF text.
        ''' </summary>
        Public Shared Function KanaalOmschrijving(k As Koppelkanaal) As String
            Select Case k
                Case Koppelkanaal.PdfMetUbl : Return "Mail met PDF en UBL-bestelling (Peppol)"
                Case Koppelkanaal.PdfMetCsv : Return "Mail met PDF en CSV"
                Case Else : Return "Mail met PDF"
            End Select
        End Function
    End Class

    ''' Een lijn uit de bevestiging van de leverancier. Heeft een eigen
    ''' lijnnummer (LineID), codes, een aantal, de eenheidsprijs, een
    ''' leverdatum en een omschrijving.
    Public Class BevestigdeLijn
        Public Property LijnId As String = ""
        Public Property CodeLeverancier As String = ""
        Public Property CodeKoper As String = ""
        Public Property Omschrijving As String = ""
        Public Property Aantal As Double?
        Public Property Prijs As Double?
        Public Property Leverdatum As Date?
        Public Property Code As String = ""
        Public Property Bron As String = ""
    End Class

    ''' Een bevestiging die van een leverancier werd ontvangen, met haar
    ''' gegevens en bevestigde lijnen.
    Public Class Leveranciersbevestiging
        ' Soort document: Orderbevestiging, Leveringsbon, Factuur...
        Public Property Soort As String = ""
        Public Property Bestandsnaam As String = ""
        Public Property Bestelbonnen As New List(Of String)
        Public Property NummerLeverancier As String = ""
        Public Property Datum As Date?
        Public Property Antwoord As Bevestigingsantwoord = Bevestigingsantwoord.Ontvangen
        Public Property Leverdatum As Date?
        Public Property Opmerking As String = ""
        Public Property Lijnen As New List(Of BevestigdeLijn)
        ' Faalmeldingen tijdens het opzoeken van lijnen.
        Public Property Meldingen As New List(Of String)
        ' Alle relevante regels uit de bevestigingsmails (in volgorde).
        Public Property Tekstregels As New List(Of String)
    End Class

    ''' Eén regel van een bestelling die foutloos naar de leverancier verstuurd
    ''' werd, met wat voor deze bevestiging nodig is: de code met de prijs en
    ''' de bestelde hoeveelheid, naast wat de leverancier bevestigde.
    Public Class BevestigingRij
        Public Property SeqNr As Integer
        Public Property Code As String = ""
        Public Property CodeLeverancier As String = ""
        Public Property Omschrijving As String = ""
        Public Property Besteld As Double
        Public Property Bevestigd As Double?
        Public Property Prijs As Double
        Public Property BevestigdePrijs As Double?
        Public Property Leverdatum As Date?
        Public Property NieuweLeverdatum As Date?
        Public Property Gevonden As Boolean
        Public Property Geweigerd As Boolean
        Public Property KanWijzigen As Boolean
        Public Property Bron As String = ""
        ' Welke bevestigde waarden worden overgenomen?
        Public Property NeemDatum As Boolean
        Public Property NeemAantal As Boolean
        Public Property NeemPrijs As Boolean
        ''' <summary>
        ''' The tolerance absorbs floating-point noise: ordered 10 and confirmed 10.00005 count as
        ''' equal, 10.001 does not. A missing confirmed quantity is never a different quantity.
        ''' </summary>
        Public ReadOnly Property AnderAantal As Boolean
            Get
                Return Bevestigd IsNot Nothing AndAlso Math.Abs(Bevestigd.Value - Besteld) > 0.0001
            End Get
        End Property
        ''' <summary>
        ''' Half-cent tolerance: price 12.50 confirmed as 12.504 is equal, 12.51 differs. A missing
        ''' confirmed price is never a different price.
        ''' </summary>
        Public ReadOnly Property AnderePrijs As Boolean
            Get
                Return BevestigdePrijs IsNot Nothing AndAlso Math.Abs(BevestigdePrijs.Value - Prijs) > 0.005
            End Get
        End Property

        Public ReadOnly Property Toestand As String
            Get
                ' Checked in order: a refusal hides every other state, and a missing line is
                ' reported before any quantity or price check. Delivery dates play no part, so a
                ' changed date alone still reads "In orde".
                Return If(Geweigerd, "Geweigerd",
                  If(Not Gevonden, "Niet in de bevestiging",
                  If(AnderAantal AndAlso AnderePrijs, "Ander aantal en prijs",
                  If(AnderAantal, "Ander aantal",
                  If(AnderePrijs, "Andere prijs", "In orde")))))
            End Get
        End Property
    End Class

End Namespace
