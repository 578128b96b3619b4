' Tests connections from the settings view: the database button builds a connection string from
' the entered values, opens it and shows the Companys row count in a status text, while the Slack
' button hands off to SlackTestAsync.
Imports Avalonia.Controls
Imports Avalonia.Interactivity
Imports Microsoft.Data.SqlClient

Partial Public Class InstellingenView
    Inherits UserControl

#Region "Databank"
    Private Async Sub OnTestCloudClick(s As Object, e As RoutedEventArgs)
        Dim staat = Me.FindControl(Of TextBlock)("TxtCloudStaat")
        Dim verbindingstekst = Ingevuld().CloudConnectionString()
        ' An empty connection string stops here before any connection attempt.
        If verbindingstekst = "" Then
            staat.Text = "Vul server en database in."
            Return
        End If
        staat.Text = "Verbinden…"
        Try
            Using connectie As New SqlConnection(verbindingstekst)
                Await connectie.OpenAsync()
                Using commando = New SqlCommand("SELECT COUNT(*) FROM Companys", connectie)
                    ' The scalar is the single COUNT(*) value, so 12 shows "Verbonden: 12
                    ' bedrijven in Companys."
                    Dim resultaat = Await commando.ExecuteScalarAsync()
                    staat.Text = $"Verbonden: {resultaat} bedrijven in Companys."
                End Using
            End Using
        Catch ex As Exception
            ' Failures while opening or querying land here and show the exception message.
            staat.Text = "Verbinden lukte niet: " & ex.Message
        End Try
    End Sub
#End Region

#Region "Slack"
    Private Async Sub OnTestSlackClick(s As Object, e As RoutedEventArgs)
        Await SlackTestAsync()
    End Sub
#End Region

End Class
