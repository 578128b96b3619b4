Namespace Boekhouding

    ''' Inloggegevens van Exact.
    Public Class ExactTokens

        ''' Toegang van komende dertig minuten of zo, ook gebruikt voor sessie.
        Public Property Toegang As String = ""

        ''' Sleutel voor verversen toegang.
        Public Property Vernieuw As String = ""

        ''' Tijdstip van verkrijgen van toegang, zodat houdbaarheid ook is te controleren.
        Public Property Tijd As DateTime = Date.MinValue

        ''' Kopie van deze inloggegevens.
        Public Function Kopie() As ExactTokens
            ' Strings are immutable, so changing a property on the copy never changes this
            ' instance.
            Return New ExactTokens With {
                .Toegang = Me.Toegang,
                .Vernieuw = Me.Vernieuw,
                .Tijd = Me.Tijd
            }
        End Function

    End Class

End Namespace
