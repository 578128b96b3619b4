' Holds per-category budget amounts and a flag, and computes their total on each read.
Namespace Projecten
    Public Class ProjectBudget

#Region "Properties"

        Public Property Materiaal As Double
        Public Property Materieel As Double
        Public Property Onderaanneming As Double
        Public Property Diversen As Double
        Public Property Overschrijding As Double
        Public Property OpBestelbonnen As Boolean

        Public ReadOnly Property Totaal As Double
            Get
                ' Overschrijding is left out of the sum: 100+50+30+20 gives 200 whatever
                ' Overschrijding holds.
                Return Materiaal + Materieel + Onderaanneming + Diversen
            End Get
        End Property

#End Region

    End Class
End Namespace
