' A login view that prefills the login box, focuses the first empty field once loaded, and on a
' button click passes the login and password to the sign-in service. A refused result shows its
' message and clears the password. Success saves the login and hands the user to the callback
' given at construction.
Imports Avalonia.Controls
Imports Avalonia.Interactivity
Imports Avalonia.Markup.Xaml
Imports Avalonia.Threading

Public Class AanmeldView
    Inherits UserControl

    Private ReadOnly _diensten As Diensten
    Private ReadOnly _gelukt As Action(Of Erp.Aanmelding.Gebruiker)

    Public Sub New()
        ' The parameterless constructor leaves both the services and the callback as Nothing.
        Me.New(Nothing, Nothing)
    End Sub

    Public Sub New(ByVal diensten As Diensten, ByVal gelukt As Action(Of Erp.Aanmelding.Gebruiker))
        _diensten = diensten
        _gelukt = gelukt
        AvaloniaXamlLoader.Load(Me)
        Dim txtLogin = FindControl(Of TextBox)("TxtLogin")
        ' --als names the user of this session; otherwise the last login is filled in.
        txtLogin.Text = If(Program.AlsGebruiker <> "", Program.AlsGebruiker, Instellingen.Huidig.LaatsteLogin)
        AddHandler FindControl(Of Button)("BtnAanmelden").Click, Async Sub(s, e) Await AanmeldenAsync()
        AddHandler Loaded, Sub(s, e)
                               ' Focus is posted at Input priority rather than set directly, so it
                               ' runs after the work already queued for loading.
                               Dispatcher.UIThread.Post(
                                   Sub()
                                       If String.IsNullOrEmpty(txtLogin.Text) Then
                                           txtLogin.Focus()
                                       Else
                                           FindControl(Of TextBox)("TxtWachtwoord").Focus()
                                       End If
                                   End Sub, DispatcherPriority.Input)
                           End Sub
    End Sub

    Private Async Function AanmeldenAsync() As Task
        Dim btn = FindControl(Of Button)("BtnAanmelden")
        Dim fout = FindControl(Of TextBlock)("TxtFout")
        ' Disabling the button blocks a second sign-in while one is pending, and Finally
        ' re-enables it on every path.
        btn.IsEnabled = False : fout.Text = ""
        Try
            Dim resultaat = Await _diensten.Aanmelding.AanmeldenAsync(FindControl(Of TextBox)("TxtLogin").Text, FindControl(Of TextBox)("TxtWachtwoord").Text)
            ' A Nothing user means the sign-in was refused, and Fout then holds the reason that is
            ' shown.
            If resultaat.Gebruiker Is Nothing Then
                fout.Text = resultaat.Fout
                Dim txtPw = FindControl(Of TextBox)("TxtWachtwoord")
                txtPw.Text = ""
                Dispatcher.UIThread.Post(Sub() txtPw.Focus(), DispatcherPriority.Input)
            Else
                Instellingen.BewaarLaatsteLogin(resultaat.Gebruiker.Login)
                ' The callback is optional; without one, success only stores the login.
                _gelukt?.Invoke(resultaat.Gebruiker)
            End If
        Catch ex As Exception
            fout.Text = "Aanmelden lukte niet: " & ex.Message
        Finally
            btn.IsEnabled = True
        End Try
    End Function
End Class
