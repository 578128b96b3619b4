' Plain record of one contract invoice line for a list view; it holds values only and has no
' logic.
Namespace Onderhoud
''' <summary>Een contractfactuur in de lijstweergave</summary>
Public Class OnderhoudFactuur
    Public Property ContractId As String = ""
    Public Property Datum As Date
    Public Property Bedrag As Double
    Public Property Gefactureerd As Boolean
    Public Property Factuur As String = ""
    Public Property Klant As String = ""
    Public Property Omschrijving As String = ""
    Public Property Indexeren As Boolean
    ''' <summary>
    ''' Nullable, so an amount that was never set stays distinct from zero.
    ''' </summary>
    Public Property TeFactureren As Double?
    Public Property Opmerking As String = ""
End Class
End Namespace
