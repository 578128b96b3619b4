' Holds a relation's standard cost settings and proposes a sales price from a cost price, using a
' per-category factor only when Toeslag is set.
Namespace Projecten
    Public Class ProjectKostStandaard

#Region "Properties"

        ''' <summary>
        ''' klantnummer
        ''' </summary>
        Public Property RelatieId As Integer

        Public Property Vergrendeld As Boolean
        Public Property Doorrekenen As Boolean

        ''' <summary>
        ''' Geeft aan welke validatie foutmeldingen van toepassing zijn op dit item, bv. prijsafwijking
        ''' </summary>
        Public Property Validatie As Integer

        Public Property Toeslag As Boolean

        Public Property FactorMateriaal As Double
        Public Property FactorMaterieel As Double
        Public Property FactorOnderaanneming As Double

#End Region

#Region "Methods"

        ''' <summary>
        ''' Returns 0 when no positive factor applies, which includes every call where Toeslag is
        ''' False.
        ''' </summary>
        Public Function VoorstelVerkoop(artType As Integer, kost As Double) As Double

            ' Kost
            Dim percentage As Double
            If Toeslag = True Then
                Select Case artType
                    ' artType 4 takes the subcontracting factor, 3 the equipment factor, and any
                    ' other value the material factor.
                    Case = 4
                        ' Onderaanneming
                        percentage = FactorOnderaanneming
                    Case = 3
                        ' Materieel
                        percentage = FactorMaterieel
                    Case Else
                        ' Materiaal
                        percentage = FactorMateriaal
                End Select
            End If

            If percentage > 0 Then
                ' The factor multiplies the cost directly: cost 12.5 with factor 1.2 gives 15,
                ' rounded to four decimals.
                Return Math.Round(kost * percentage, 4)
            End If

            Return 0

        End Function
#End Region

    End Class
End Namespace
