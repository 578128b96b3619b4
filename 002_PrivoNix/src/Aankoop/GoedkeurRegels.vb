Namespace Aankoop

    ''' <summary>
    ''' Pure afleidingsregels voor de goedkeuringstaak: wanneer een herinnering
    ''' nodig is, en of een opmerking een afkeuring aangeeft.
    ''' Dependency-vrij zodat ze rechtstreeks te testen zijn.
    ''' </summary>
    Public NotInheritable Class GoedkeurRegels
        ''' <summary>Prefix die aangeeft dat de lijn door de financieel
        ''' medewerker werd afgekeurd.</summary>
        Public Const AfkeurPrefix As String = "Afgekeurd"

        Private Sub New()
        End Sub

        Public Shared Function IsAfkeuring(opmerking As String) As Boolean
            ' Nothing means no rejection. Leading spaces and case are ignored, so "  afgekeurd: te
            ' duur" counts.
            Return (If(opmerking, "")).TrimStart().StartsWith(AfkeurPrefix, StringComparison.OrdinalIgnoreCase)
        End Function

        ''' <summary>Wordt op <paramref name="nu"/> een herinnering verstuurd? Er
        ''' wordt maximaal één groep per dag (werkdag) verstuurd.</summary>
        Public Shared Function Nodig(i As GoedkeurInstellingen, nu As Date) As Boolean
            ' Values other than 0 and 2 act as daily.
            If i Is Nothing OrElse i.Herinnering = 0 Then Return False
            If nu.DayOfWeek = DayOfWeek.Saturday OrElse nu.DayOfWeek = DayOfWeek.Sunday Then Return False
            ' At most one send per calendar date, whatever the frequency.
            If i.LaatstVerstuurd IsNot Nothing AndAlso i.LaatstVerstuurd.Value.Date = nu.Date Then Return False
            If i.Herinnering = 2 Then
                ' Clamped to Monday to Friday; DayOfWeek numbers Sunday 0 to Saturday 6.
                Dim dag = Math.Max(1, Math.Min(5, i.Weekdag))
                If CInt(nu.DayOfWeek) < dag Then Return False
                ' A missed send is caught up later that week: Weekdag 1 on a Wednesday targets
                ' Monday, so a last send the Friday before still allows one.
                Dim doel = nu.Date.AddDays(dag - CInt(nu.DayOfWeek))
                If i.LaatstVerstuurd IsNot Nothing AndAlso i.LaatstVerstuurd.Value.Date >= doel Then Return False
            End If
            Return True
        End Function

    End Class

End Namespace
