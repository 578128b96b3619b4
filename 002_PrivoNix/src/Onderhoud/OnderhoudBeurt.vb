' Plain record of one contract service visit for a list view, with Toestand deriving a status
' label from completion, work order and date.
Namespace Onderhoud
''' <summary>Een uitgevoerde of geplande contractbeurt in de lijstweergave</summary>
Public Class OnderhoudBeurt
    Public Property Datum As Date
    Public Property Werkbon As String = ""
    Public Property Afgewerkt As Boolean
    Public Property ContractId As String = ""
    Public Property Klant As String = ""
    Public Property Gemeente As String = ""
    Public Property Omschrijving As String = ""
    Public Property Route As String = ""

    ''' <summary>De toestand van de beurt</summary>
    Public ReadOnly Property Toestand As String
        Get
            ' An unfinished visit shows "Werkbon" once any work order is filled in. Without one,
            ' it shows "Gepland" from today onward and "Vervallen" before today.
            If Not Afgewerkt Then Return If(Werkbon = "", If(Datum >= Date.Today, "Gepland", "Vervallen"), "Werkbon")
            Return "Afgewerkt"
        End Get
    End Property
End Class
End Namespace
