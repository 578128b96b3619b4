' Declares the IHubspot contract, in three groups of calls. The first four calls are per relation
' and take relatieId plus btw. Three calls list open items or an owner's tasks without a relation.
' The rest read or change a single ticket, resolve ids, or create items, and most of these return
' a String. NieuwTicketAsync and MailLoggenAsync take contactId and bedrijfId strings, which have
' the same type as the results of ContactAsync and BedrijfAsync.
Namespace Relaties

   Public Interface IHubspot

      Function TicketsAsync(relatieId As Integer, btw As String) As Task(Of HubspotTickets)

      Function DealsAsync(relatieId As Integer, btw As String) As Task(Of HubspotDeals)

      Function OpvolgingAsync(relatieId As Integer, btw As String) As Task(Of HubspotOpvolging)

      Function TakenAsync(relatieId As Integer, btw As String) As Task(Of HubspotTaken)


      Function OpenTicketsAsync() As Task(Of HubspotTickets)

      Function OpenDealsAsync() As Task(Of HubspotDeals)

      Function MijnTakenAsync(eigenaarId As String) As Task(Of HubspotTaken)


      Function EigenaarVanAsync(naam As String, email As String) As Task(Of String)

      Function TicketAsync(ticketId As String) As Task(Of HubspotTicketDetail)

      Function WijzigAsync(ticketId As String, faseId As String, eigenaarId As String) As Task(Of String)

      ''' <summary>
      ''' The optional vermeld sequence defaults to Nothing, so an implementation has to accept a
      ''' call with no mentions at all.
      ''' </summary>
      Function NotitieAsync(ticketId As String, tekst As String, eigenaarId As String, Optional vermeld As IEnumerable(Of (id As String, naam As String)) = Nothing) As Task(Of String)

      Function VermeldingTakenAsync(ticketId As String, onderwerp As String, tekst As String, vanWie As String, vermeld As IEnumerable(Of (id As String, naam As String))) As Task(Of String)

      ''' <summary>
      ''' Takes the HubspotTicketDetail object that TicketAsync returns, not a ticket id.
      ''' </summary>
      Function AntwoordAsync(detail As HubspotTicketDetail, gebruikerId As String, aan As IEnumerable(Of String), cc As IEnumerable(Of String), onderwerp As String, tekst As String) As Task(Of String)

      ''' <summary>
      ''' Each pipeline carries its own list of fases as (id, label) pairs; each owner carries id,
      ''' naam, userId and email.
      ''' </summary>
      Function KeuzesAsync() As Task(Of (pijplijnen As List(Of (id As String, label As String, fases As List(Of (id As String, label As String)))), eigenaars As List(Of (id As String, naam As String, userId As String, email As String))))

      Function BedrijfAsync(relatieId As Integer, btw As String) As Task(Of String)

      Function ContactAsync(adres As HubspotAdres, bedrijfId As String) As Task(Of String)

      Function NieuwTicketAsync(onderwerp As String, pijplijnId As String, faseId As String, eigenaarId As String, contactId As String, bedrijfId As String) As Task(Of String)

      Function MailLoggenAsync(ticketId As String, contactId As String, bedrijfId As String, mail As HubspotBericht) As Task

   End Interface

End Namespace
