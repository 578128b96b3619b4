' Holds one order's header fields, with its lines in Lijnen; it has only properties, so flags such
' as Vergrendeld, Goedgekeurd and Verstuurd are not checked against each other here.
Namespace Aankoop
Public Class Bestelbon
    Property Nummer As String = ""
    Property Datum As Date?
    Property LeverancierId As Integer
    Property Leverancier As String = ""
    Property LeverancierNummer As String = ""
    Property ProjectId As String = ""
    Property Project As String = ""
    Property KlantId As Integer
    Property Klant As String = ""
    Property Referentie As String = ""
    Property Status As String = ""
    Property Leverdatum As Date?
    Property Opmerking As String = ""
    Property OverschotNaarVoorraad As Boolean
    Property Klantkorting As Double
    Property AangemaaktDoor As String = ""
    Property StatusCode As Integer
    Property Opmerking1 As String = ""
    Property Opmerking2 As String = ""
    Property Contactpersoon As String = ""
    Property Leveradres As String = ""
    Property Vergrendeld As Boolean
    Property Goedgekeurd As Boolean
    Property Verstuurd As Boolean
    Property GewijzigdOp As Date?
    ''' <summary>
    ''' Each new instance starts with its own empty list, so Lijnen is not Nothing unless it is set
    ''' to Nothing.
    ''' </summary>
    Property Lijnen As New List(Of BestelLijn)
End Class
End Namespace
