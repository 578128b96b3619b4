Imports Avalonia.Controls
Imports PrivoNix.Documenten

''' <summary>
''' Een actie op de detailpagina van een verkoopdocument, met een tekst en een
''' uitleg. De actie krijgt het scherm en het document en geeft een tekst en
''' een control terug.
''' </summary>
Public Class Bronactie
    Public Property Tekst As String = ""
    Public Property Uitleg As String = ""
    ''' <summary>
    ''' Nothing unless set. It yields the saldo text and a control with the notification lines.
    ''' </summary>
    Public Property Actie As Func(Of Control, Verkoopdocument, Task(Of (saldo As String, meldingregels As Control)))
End Class
