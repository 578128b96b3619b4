Imports Avalonia.Controls
Imports Avalonia.Data
Imports Avalonia.Data.Converters

''' <summary>
''' Vertaal de waarden van een voorraadkolom
''' Toon aan gebruiker in gekozen taal
''' </summary>
Module VoorraadTaal

    ''' <summary>
    ''' Toon de waarden van de kolom in de gekozen taal
    ''' </summary>
    ''' <returns>kolom</returns>
    ''' <remarks>Waarde gegeven in database taal, getoond in de hoofdtaal van de toepassing</remarks>
    Friend Function LabelsInTaal(kolom As DataGridTextColumn) As DataGridTextColumn

        ' Only a Binding gets the converter; an empty or other kind of binding leaves the
        ' column untranslated.
        Dim b = TryCast(kolom.Binding, Binding)
        If b IsNot Nothing Then
            ' Replaces any converter already on the binding.
            b.Converter = New FuncValueConverter(Of String, String)(Function(s As String) VertaalFuncties.Vt(s))
        End If

        ' Returns the same column, so calls can chain.
        Return kolom
    End Function

End Module
