Imports System.IO
Imports System.IO.Pipes
Imports Avalonia.Controls
Imports Avalonia.Threading

''' <summary>
''' Inkomende oproepen (--beller NUMMER): een tweede start geeft het nummer door aan het programma dat
''' al loopt (StuurNaarLopende), en dat toont er rechtsonder een OproepPopup voor, met de relaties op
''' dat nummer. Het doorgeven loopt over een named pipe per gebruiker van de pc.
''' </summary>
Public NotInheritable Class Oproepen

    Private Sub New()
    End Sub

    Private Shared ReadOnly PijpNaam As String = "PrivoNix-oproepen-" & Environment.UserName
    Private Shared _stop As Global.System.Threading.CancellationTokenSource

    ''' <summary>
    ''' Geeft het nummer aan een lopend programma. False als er geen luistert: dan start dit
    ''' programma zelf.
    ''' </summary>
    Public Shared Function StuurNaarLopende(nummer As String) As Boolean
        Try
            Using pijp As New NamedPipeClientStream(".", PijpNaam, PipeDirection.Out)
                pijp.Connect(500)
                Using schrijver As New StreamWriter(pijp)
                    schrijver.WriteLine(nummer)
                End Using
            End Using
            Return True
        Catch ex As Exception When TypeOf ex Is TimeoutException OrElse TypeOf ex Is IOException
            Return False
        End Try
    End Function

    ''' <summary>Luistert na het aanmelden naar oproepen en toont ze in dit paneel.</summary>
    Public Shared Sub Start(d As Diensten, popups As Panel)
        Stoppen()
        Dim stopper As New Global.System.Threading.CancellationTokenSource
        _stop = stopper
        Task.Run(Async Function()
                     Do Until stopper.IsCancellationRequested
                         Try
                             Using pijp As New NamedPipeServerStream(PijpNaam, PipeDirection.In, 1, PipeTransmissionMode.Byte, PipeOptions.Asynchronous)
                                 Await pijp.WaitForConnectionAsync(stopper.Token)
                                 Dim nummer = If(Await New StreamReader(pijp).ReadLineAsync(), "").Trim()
                                 If nummer <> "" Then Dispatcher.UIThread.Post(Sub() ToonAsync(d, popups, nummer))
                             End Using
                         Catch ex As OperationCanceledException
                             Exit Do
                         Catch ex As IOException
                             ' A broken hand-over is skipped; the next caller gets a fresh pipe.
                         End Try
                     Loop
                 End Function)
    End Sub

    ''' <summary>Luistert niet meer (bij afmelden).</summary>
    Public Shared Sub Stoppen()
        _stop?.Cancel()
        _stop = Nothing
    End Sub

    Private Shared Async Function ToonAsync(d As Diensten, popups As Panel, nummer As String) As Task
        Dim bellers As New List(Of Relaties.Beller)
        Try
            bellers = Await d.Relaties.MetTelefoonAsync(nummer)
        Catch
            ' Without a lookup the card still shows the number and offers a new relation.
        End Try
        popups.Children.Add(New OproepPopup(d, nummer, bellers, Sub(p) popups.Children.Remove(p)))
    End Function

End Class
