Imports Avalonia.Controls

''' <summary>De tekst van een benoemd tekstvak van een scherm lezen en zetten.</summary>
Public NotInheritable Class Velden

    Private Sub New()
    End Sub

    ''' <summary>Zet de tekst van het tekstvak met deze naam.</summary>
    Public Shared Sub Zet(scherm As Control, naam As String, waarde As String)
        ' A town field with suggestions is an AutoCompleteBox instead of a TextBox.
        Dim vak = scherm.FindControl(Of Control)(naam)
        If TypeOf vak Is AutoCompleteBox Then DirectCast(vak, AutoCompleteBox).Text = waarde Else DirectCast(vak, TextBox).Text = waarde
    End Sub

    ''' <summary>De tekst van het tekstvak met deze naam; "" als het leeg is.</summary>
    Public Shared Function Lees(scherm As Control, naam As String) As String
        Dim vak = scherm.FindControl(Of Control)(naam)
        Return If(If(TypeOf vak Is AutoCompleteBox, DirectCast(vak, AutoCompleteBox).Text, DirectCast(vak, TextBox).Text), "")
    End Function

    ''' <summary>Vult de keuzelijst en kiest de waarde; een bewaarde waarde die niet (meer) in de
    ''' lijst staat, komt er apart bovenaan bij.</summary>
    Public Shared Sub Keuzes(scherm As Control, naam As String, lijst As List(Of Relaties.Keuze), waarde As Integer)
        Dim keuzes = New List(Of Relaties.Keuze)(lijst)
        If waarde <> 0 AndAlso Not keuzes.Any(Function(x) x.Waarde = waarde) Then
            keuzes.Insert(0, New Relaties.Keuze With {.Waarde = waarde, .Tekst = $"(code {waarde})"})
        End If
        Dim cb = scherm.FindControl(Of ComboBox)(naam)
        cb.ItemsSource = keuzes
        cb.SelectedItem = keuzes.FirstOrDefault(Function(x) x.Waarde = waarde)
    End Sub

    ''' <summary>De waarde van de gekozen keuze, of <paramref name="standaard"/> zonder keuze.</summary>
    Public Shared Function Gekozen(scherm As Control, naam As String, standaard As Integer) As Integer
        Return If(TryCast(scherm.FindControl(Of ComboBox)(naam).SelectedItem, Relaties.Keuze)?.Waarde, standaard)
    End Function

    Public Shared Sub Vink(scherm As Control, naam As String, waarde As Boolean)
        scherm.FindControl(Of CheckBox)(naam).IsChecked = waarde
    End Sub

    Public Shared Function Gevinkt(scherm As Control, naam As String) As Boolean
        Return scherm.FindControl(Of CheckBox)(naam).IsChecked.GetValueOrDefault()
    End Function

End Class
