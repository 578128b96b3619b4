Namespace Dashboards

    ''' <summary>
    ''' Een tegel zoals hij geplaatst ligt op een dashboard-blad: de
    ''' grootte op dat blad en de instelling van de tegel. De
    ''' herkomst van de tegel staat in <see cref="DashboardDataset"/>
    ''' bij <c>Sleutel = Instelling.Dataset</c>.
    ''' </summary>
    Public Class DashboardTegel

        ''' <summary>Sleutel van deze tegel.</summary>
        Public Property Id As Integer

        ''' <summary>Breedte op het bord.</summary>
        Public Property Breedte As Integer = 1

        ''' <summary>Hoogte op het bord.</summary>
        Public Property Hoogte As Integer = 1

        ''' <summary>Instelling van deze tegel (wat wordt gemeten en hoe).</summary>
        Public Property Instelling As TegelInstelling = New TegelInstelling()

        ''' <summary>Maak een diepe kopie van deze tegel, zonder Id.</summary>
        Public Function Kopie() As DashboardTegel
            ' Id stays at its default of 0, so the copy never carries the source tile's Id.
            ' Instelling must not be Nothing, because Kopie is called on it.
            Return New DashboardTegel() With {
                .Breedte = Breedte,
                .Hoogte = Hoogte,
                .Instelling = Instelling.Kopie()}
        End Function

    End Class

End Namespace
