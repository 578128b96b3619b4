''' <summary>
''' Describes one manual entry; every text property defaults to an empty string.
''' </summary>
Public Class Handleiding
    Public Property Sleutel As String = ""
    Public Property Groep As String = ""
    Public Property Titel As String = ""
    Public Property Omschrijving As String = ""
    Public Property Icoon As String = ""
End Class
