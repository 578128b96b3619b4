Namespace Relaties
''' <summary>Filter op groep, opt-in enz om doelgroep samen te stellen.</summary>
Public Class MailingDoelgroep

    ''' <summary>Gebruikt welke doelgroep: sluimerende klanten, klanten, onderaannemers, leveranciers, ...</summary>
    Public Property Soort As String = "klanten"

    ''' <summary>Die relatiegroepen moeten toegelaten zijn.</summary>
    Public Property GroepIds As New List(Of Integer)

    ''' <summary>Zend aan relatieadres, en desgevallend aan factuuradres, facultatief aan bijkomende e-mailadressen.</summary>
    Public Property RelatieAdres As Boolean = True

    ''' <summary>Zend aan alle contacten met een geldig mailadres.</summary>
    Public Property Contacten As Boolean

    ''' <summary>Zend enkel naar adressen die de opt-in accepteerden.</summary>
    Public Property EnkelOptIn As Boolean

    ''' <summary>Zend enkel naar relaties  met de ingestelde taal: 1 = Nederlands, 2 = Frans, 0 = maakt niet uit.</summary>
    Public Property Taal As Integer

End Class
End Namespace
