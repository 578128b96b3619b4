''' <summary>
''' Lets callers ask a screen to show its list, either by an integer filter plus search text, or
''' through ToonLijstTab.
''' </summary>
Public Interface ILijstScherm
    Sub ToonLijst(filter As Integer, zoek As String)
    Sub ToonLijstTab()
End Interface
