Imports Avalonia.Controls

''' <summary>
''' Een documentkaart in de detailhuls: een sleutel, de Inhoud zonder kop,
''' de Titel en een hook die bij (her)openen van het paneel draait.
''' </summary>
Public Class Documentpaneel
    Public Property Sleutel As String = ""
    Public Property Inhoud As Control
    ''' <summary>
    ''' A function, so the title is worked out each time it is read.
    ''' </summary>
    Public Property Titel As Func(Of String)
    ''' <summary>
    ''' Runs on each (re)opening, not only the first.
    ''' </summary>
    Public Property BijOpenen As Action
End Class
