' Turns a bound health value into a brush. Gezondheid.StijlVan picks a style, the Zacht property
' chooses its soft or strong colour, and Thema.Borstel makes the brush. The conversion only works
' one way.
Imports Avalonia.Data
Imports Avalonia.Data.Converters
Imports System.Globalization

''' <summary>Gezondheidswaarde ➜ borstel; Zacht kiest de zachte kleur in plaats van de sterke.</summary>
Public Class GezondheidKleurConverter
    Implements IValueConverter

    Public Property Zacht As Boolean

    Public Function Convert(value As Object, targetType As Type,
            parameter As Object, culture As CultureInfo) As Object _
            Implements IValueConverter.Convert
        ' TryCast gives Nothing for any value that is not a String, so StijlVan receives Nothing
        ' in that case.
        Dim stijl = Gezondheid.StijlVan(TryCast(value, String))
        Return Thema.Borstel(If(Zacht, stijl.Zacht, stijl.Sterk))
    End Function

    Public Function ConvertBack(value As Object, targetType As Type,
            parameter As Object, culture As CultureInfo) As Object _
            Implements IValueConverter.ConvertBack
        ' The converter is only for display, so a binding that tries to write back gets an
        ' exception.
        Throw New NotSupportedException()
    End Function
End Class
