' Plain data holder that pairs an id and a name with a sender string.
Namespace Afdrukken

    Public Class MailBedrijf
        Public Property Id As Integer
        Public Property Naam As String = ""
        Public Property Afzender As String = ""
        ''' <summary>
        ''' Text output shows only Naam, never Id or Afzender.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return Naam
        End Function
    End Class

End Namespace
