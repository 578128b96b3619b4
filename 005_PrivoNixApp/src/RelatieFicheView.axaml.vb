' Fills named combo boxes with a list of choices and reads the chosen code back, falling back to a
' default when nothing usable is selected.
Imports Avalonia
Imports Avalonia.Threading
Imports Avalonia.Controls
Imports Avalonia.Platform.Storage
Imports Avalonia.Input
Imports Avalonia.Media
Imports PrivoNix.Relaties
Imports PrivoNix.Contract

Partial Public Class RelatieFicheView
    Inherits UserControl
    Implements IHerkenbaar

    Private Sub Keuzes(naam As String, lijst As List(Of Keuze), waarde As Integer)
        ' Copies the list, so inserting the extra entry leaves the caller's list unchanged.
        Dim keuzes = New List(Of Keuze)(lijst)
        'als de opgeslagen waarde niet meer in de lijst staat: toon ze apart bovenaan, zodat de gebruiker niets onbedoeld overschrijft
        If waarde <> 0 AndAlso Not keuzes.Any(Function(x) x.Waarde = waarde) Then
            keuzes.Insert(0, New Keuze With {
                .Waarde = waarde,
                .Tekst = $"(code {waarde})"
            })
        End If

        Dim cb = Me.FindControl(Of ComboBox)(naam)
        cb.ItemsSource = keuzes
        ' A stored 7 missing from the list gets a "(code 7)" entry and is selected; a zero that is
        ' not in the list selects nothing.
        cb.SelectedItem = keuzes.FirstOrDefault(Function(x) x.Waarde = waarde)
    End Sub

    Private Function Gekozen(naam As String, standaard As Integer) As Integer
        ' Returns standaard when nothing is selected or the selection is not a Keuze.
        Return If(TryCast(Me.FindControl(Of ComboBox)(naam).SelectedItem, Keuze)?.Waarde, standaard)
    End Function
End Class
