Imports Avalonia.Controls
Imports Avalonia.Data

Partial Public Class OfferteView
    Partial Private Class Werkblad

        ''' <summary>De bewerker van de omschrijving in het werkblad, met de maximale lengte (0: geen).</summary>
        Friend NotInheritable Class DescriptionColumnState
            Public MaxLength As Integer

            Friend Function CreateOmschrijvingEditor(r As OfferteRij, ns As INameScope) As Control
                Dim vak As New TextBox With {.MaxLength = MaxLength}
                vak.Bind(TextBox.TextProperty, New Binding("Omschrijving", BindingMode.TwoWay))
                Return vak
            End Function
        End Class

    End Class
End Class
