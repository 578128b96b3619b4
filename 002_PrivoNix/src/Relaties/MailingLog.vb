Namespace Relaties

''' <summary>Wie zond wanneer over welke onderwerp naar welke doelgroep?</summary>
Public Class MailingLog

    ''' <summary>Tijdstip van verzending.</summary>
    Public Property Tijd As DateTime

    ''' <summary>Gebruiker die de mail verzond.</summary>
    Public Property Door As String = ""

    ''' <summary>Onderwerp van de mail.</summary>
    Public Property Onderwerp As String = ""

    ''' <summary>Doelgroep.</summary>
    Public Property Doelgroep As String = ""

    ''' <summary>Aantal adressen waarnaar de mail werd gezonden.</summary>
    Public Property Aantal As Integer

End Class

End Namespace
