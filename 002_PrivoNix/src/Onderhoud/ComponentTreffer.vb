Namespace Onderhoud
''' <summary>Een component en in hoeveel contracten/klanten hij voorkomt</summary>
Public Class ComponentTreffer
    Public Property Code As String = ""
    Public Property Omschrijving As String = ""
    ''' <summary>
    ''' Number of contracts and of customers in which the component occurs.
    ''' </summary>
    Public Property Contracten As Integer
    Public Property Klanten As Integer
End Class
End Namespace
