' Collects AankoopId, Dagboek, Journaal, VerwerktPad and a Fout text. Meldingen starts as a
' separate empty list for each instance, so messages can be added right away.
Namespace Aankoop
Public Class UblImportResultaat

    Public Property AankoopId As Integer

    Public Property Dagboek As String = ""

    Public Property Journaal As String = ""

    Public Property Fout As String = ""

    Public Property Meldingen As List(Of String) = New List(Of String)

    Public Property VerwerktPad As String = ""

End Class

End Namespace
