' Declares project material, van and reservation calls. Material lines move to and from a project
' for a given employee, vans have min/max rows and can be refilled from another location, and
' reservations can be filtered and released.
Namespace Voorraad

   ''' <summary>
   ''' Achterstallig equals Vervallen (1) and NogNodig equals Lopend (2), so an implementation sees
   ''' only three distinct filters.
   ''' </summary>
   Public Enum ReservatieFilter
      Alle
      Vervallen
      Lopend
      Achterstallig = Vervallen
      NogNodig = Lopend
   End Enum

   Public Interface IVoorraadProject

      ' Toewijzen
      Function ProjectenAsync(tekst As String) As Task(Of List(Of (Nummer As String, Omschrijving As String)))

      Function NaarProjectAsync(projectId As String, medewerkerId As Integer, lijnen As IEnumerable(Of ProjectMateriaalLijn)) As Task(Of String)

      Function RetourAsync(projectId As String, medewerkerId As Integer, lijnen As IEnumerable(Of ProjectMateriaalLijn)) As Task(Of String)

      ' Bekijken
      Function OpProjectAsync(projectId As String) As Task(Of List(Of ProjectVoorraadRij))

      Function LiggingAsync(artId As Integer, artType As Integer) As Task(Of List(Of ProjectMateriaalLijn))

      ' Bestelwagens
      Function BestelwagensAsync() As Task(Of List(Of Bestelwagen))

      ''' <summary>
      ''' When magazijnId is omitted it is 0.
      ''' </summary>
      Function WagenAsync(locatieId As Integer, Optional magazijnId As Integer = 0) As Task(Of List(Of WagenRij))

      Function BronVoorWagenAsync(locatieId As Integer) As Task(Of Integer)

      Function BewaarMinMaxAsync(locatieId As Integer, rijen As IEnumerable(Of WagenRij)) As Task

      ' Aanvullen
      Function AanvullenAsync(naarLocatie As Integer, vanLocatie As Integer, rijen As IEnumerable(Of (artId As Integer, artType As Integer, aantal As Double, kostprijs As Double))) As Task(Of String)

      ' Reservaties
      Function ReservatiesAsync(filter As ReservatieFilter) As Task(Of List(Of ReservatieRij))

      ''' <summary>
      ''' Takes ReservatieRij items, the type ReservatiesAsync returns.
      ''' </summary>
      Function VrijgevenAsync(reservaties As IEnumerable(Of ReservatieRij)) As Task(Of String)

   End Interface

End Namespace
