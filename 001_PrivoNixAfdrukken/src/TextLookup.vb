''' <summary>Vaste teksten bij hun sleutel; een ontbrekende sleutel geeft een lege tekst.</summary>
Public Class TextLookup

    Public Property Values As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

    Public Function GetValueOrEmpty(sleutel As String) As String
        Dim tekst As String = Nothing
        Return If(Values.TryGetValue(If(sleutel, ""), tekst), If(tekst, ""), "")
    End Function

End Class
