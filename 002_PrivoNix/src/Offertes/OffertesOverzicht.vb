Namespace Offertes
    Public Class OffertesOverzicht

        ' Lopende offertes (status "Lopend")
        Public Property LopendAantal As Integer
        Public Property LopendWaarde As Double

        Public Property OpvolgenAantal As Integer

        Public Property ScoreAantal As Double?
        Public Property ScoreWaarde As Double?

        ''' <summary>
        ''' These figures are nullable so that an absent value stays distinct from a real zero.
        ''' </summary>
        Public Property GemiddeldeMarge As Double?

        ' Per maand. Velden: Maand, Verstuurd, Gewonnen, Verloren.
        Public Property Maanden As New List(Of (Maand As Date, Verstuurd As Double, Gewonnen As Double, Verloren As Double))

        ' Per status. Velden: Status, Uitkomst, Aantal, Waarde.
        Public Property PerStatus As New List(Of (Status As String, Uitkomst As String, Aantal As Integer, Waarde As Double))

        ''' <summary>
        ''' Starts empty, not Nothing, like the two tuple lists above.
        ''' </summary>
        Public Property GrootsteLopend As New List(Of OfferteKort)
    End Class
End Namespace
