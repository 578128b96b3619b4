Namespace Relaties
Public Class HubspotTicketDetail

    ''' <summary>
    ''' All lists start empty rather than Nothing, so a detail with no messages, stages or owners
    ''' can be iterated without a null check.
    ''' </summary>
    Property Ticket As New HubspotTicket
    Property Berichten As New List(Of HubspotBericht)
    ''' <summary>
    ''' Stages and owners are kept as tuples, with Id as the first element.
    ''' </summary>
    Property Fasen As New List(Of (Id As String, Naam As String))
    Property Eigenaars As New List(Of (Id As String, Voornaam As String, Achternaam As String, Email As String))

    ''' <summary>Hubspot-ID van het gesprek, om bijvoorbeeld e-mails op de juiste draad te antwoorden</summary>
    Property DraadId As String = ""
    ''' <summary>Hubspot-ID van het kanaal van het gesprek</summary>
    Property KanaalId As String = ""
    ''' <summary>Hubspot-ID van het account (bedrijf e-mail of persoonlijke e-mail) van het gesprek</summary>
    Property KanaalAccountId As String = ""
    Property VanAdres As String = ""
    Property AllenAan As New List(Of HubspotAdres)
    Property AllenCc As New List(Of HubspotAdres)
    Property Onderwerp As String = ""
    Property Melding As String = ""

End Class
End Namespace
