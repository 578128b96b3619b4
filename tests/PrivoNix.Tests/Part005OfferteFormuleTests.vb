Imports Avalonia.Controls
Imports Avalonia.Input
Imports Avalonia.Interactivity
Imports PrivoNix.App
Imports PrivoNix.Offertes

''' <summary>
''' A formula typed in the Aantal cell of a priced quote: the quote grid's editable column (Kolom.Bewerkbaar)
''' bound to an OfferteRij, as the cell's editing box gets it. The line takes the value when the edit ends, not on each
''' keystroke, and the formula is noted in the line's remark once.
''' </summary>
Public Class Part005OfferteFormuleTests

    <Fact>
    Public Sub EenFormuleInAantalTeltAlsDeCelbewerkingEindigt()
        Dim lijn As New OfferteLijn With {.Titel = "P", .Aantal = 1}
        Dim vak As New TextBox With {.DataContext = New OfferteRij(lijn)}
        vak.Bind(TextBox.TextProperty, Kolom.Bewerkbaar("Aantal", "Aantal", 70).Binding)

        For Each getypt In {"=", "=3", "=3*", "=3*2", "=3*2,", "=3*2,5"}
            vak.Text = getypt
        Next
        Assert.Equal(1.0, lijn.Aantal)

        vak.RaiseEvent(New RoutedEventArgs(InputElement.LostFocusEvent))
        Assert.Equal(7.5, lijn.Aantal, 6)
        Assert.Equal("[=3*2,5]", lijn.Opmerking)
    End Sub

End Class
