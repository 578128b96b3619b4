' The price-request contract works per bestelbon String. It lists, adds for several leveranciers
' at once, saves and removes per leverancier. It offers contact and group helper lists and orders
' from one chosen leverancier contact.
Imports PrivoNix.Relaties

Namespace Aankoop
Public Interface IPrijsaanvragen

    ' Prijsaanvragen
    Function PrijsaanvragenAsync(bestelbon As String) As Task(Of List(Of Prijsaanvraag))
    Function PrijsaanvraagToevoegenAsync(bestelbon As String, leveranciers As IEnumerable(Of Integer)) As Task(Of Integer)
    Function PrijsaanvraagBewarenAsync(bestelbon As String, p As Prijsaanvraag) As Task
    Function PrijsaanvraagVerwijderenAsync(bestelbon As String, leverancierId As Integer) As Task

    ' Hulplijsten
    Function ContactenAsync(leverancierId As Integer) As Task(Of List(Of LeverancierContact))
    ''' <summary>
    ''' Returns leverancier ids, matching the leveranciers argument of PrijsaanvraagToevoegenAsync.
    ''' </summary>
    Function LeveranciersVanGroepAsync(groepId As Integer) As Task(Of List(Of Integer))
    Function GroepenAsync() As Task(Of List(Of Keuze))

    ' Bestellen
    Function BestelBijAsync(bestelbon As String, leverancierId As Integer, contactVolgnr As Integer) As Task(Of String)
End Interface
End Namespace
