' Colours a bound amount. A Double below zero gets the first colour string, and anything else gets
' the second; both become brushes through Thema.Borstel. The conversion only works one way.
Imports Avalonia.Data
Imports Avalonia.Data.Converters
Imports System.Globalization

''' <summary>Negatieve bedragen in rood, andere in de gewone tekstkleur.</summary>
Public Class TekenKleurConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type,
            parameter As Object, culture As CultureInfo) As Object _
            Implements IValueConverter.Convert
        Dim negatief = False
        ' Only a boxed Double is tested, so Decimal or Integer amounts always get the ordinary
        ' colour.
        If TypeOf value Is Double Then negatief = CDbl(value) < 0
        Return Thema.Borstel(If(negatief, "#C53030", "#1F2933"))
    End Function

    Public Function ConvertBack(value As Object, targetType As Type,
            parameter As Object, culture As CultureInfo) As Object _
            Implements IValueConverter.ConvertBack
        Throw New NotSupportedException()
    End Function
End Class
