Imports Avalonia.Controls
Imports Avalonia.Data
Imports Avalonia.Data.Converters

''' <summary>Een conversieregel die de tekst van de bron in de
''' bezoektaal vertaalt zodra hij in de cel getoond wordt. One-way: het
''' verschijnt alleen in de weergave, terugzetten geeft de waarde
''' ongewijzigd door. Op een kolom in te stellen met <see cref="Zet"/>.</summary>
Friend NotInheritable Class LijstCelVertaling
    Implements IValueConverter
    ''' <summary>
    ''' Shared by every column set up without a context, so its Context must stay empty; setting it
    ''' would change all those columns at once.
    ''' </summary>
    Public Shared ReadOnly Instantie As New LijstCelVertaling

    ''' <summary>De context die bij het vertalen meegegeven wordt; leeg
    ''' voor de gewone vertaling.</summary>
    Public Property Context As String = ""

    ''' <summary>Vertaalt de lijstcellen van <paramref name="kolom"/> in
    ''' de bezoektaal. Een conversieregel die al op de binding van de
    ''' kolom stond, wordt vervangen. <paramref name="context"/> wordt bij
    ''' het vertalen meegegeven.</summary>
    Public Shared Sub Zet(kolom As DataGridTextColumn, Optional context As String = "")
        ' Throws if the column's binding is not a Binding; any earlier converter on it is
        ' replaced.
        Dim b = CType(kolom.Binding, Binding)
        b.Converter = If(context = "", Instantie, New LijstCelVertaling With {.Context = context})
    End Sub

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        Dim s = TryCast(value, String)
        ' Only strings are translated; Nothing and other values are shown unchanged.
        If s IsNot Nothing Then Return VertaalFuncties.Vt(s, Context)
        Return value
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        ' Edits pass through untranslated.
        Return value
    End Function

End Class
