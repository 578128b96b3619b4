' Opens a SQL connection for the chat store, running KlaarAsync first whenever _klaar is false.
Imports PrivoNix.Chat
Imports Microsoft.Data.SqlClient

Namespace Chat
Partial Public Class SqlChat
    Implements IChat

    Private Async Function OpenAsync() As Task(Of SqlConnection)
        If Not _klaar Then
            Dim antwoord = Await KlaarAsync()
            ' A non-empty answer from KlaarAsync is an error message and stops the open by
            ' throwing.
            If Not antwoord = "" Then
                Throw New InvalidOperationException(antwoord)
            End If
        End If
        Return Await _db.OpenAsync(Nothing)
    End Function

End Class

End Namespace
