' Runs when the window opens, either looking for an update or, when a screenshot path is set,
' capturing images and closing. In normal runs ZoekUpdate awaits the download and then reveals the
' top-bar button, which applies the release and restarts. In screenshot mode the window waits,
' then renders itself, each other visible window and at most one open popup to PNG files next to
' Program.Schermafdruk, and closes.
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Controls.ApplicationLifetimes
Imports Avalonia.Controls.Primitives
Imports Avalonia.Media.Imaging
Imports Avalonia.VisualTree

Partial Public Class MainWindow
    Inherits Window

    ''' <summary>
    ''' Zoekt een nieuwe versie en downloadt ze; is er een, dan toont de bovenbalk de knop die ze
    ''' installeert en het programma herstart.
    ''' </summary>
    Private Async Sub ZoekUpdate()
        Try
            ' Nothing means there is no new version, so the button stays hidden.
            Dim info = Await Updates.ZoekEnDownloadAsync()
            If info Is Nothing Then Return
            Dim knop = Me.FindControl(Of Button)("BtnUpdate")
            knop.Content = VertaalFuncties.VtF($"Bijwerken naar {info.TargetFullRelease.Version}")
            ' The lambda captures this info, so a click applies exactly the release that was
            ' downloaded.
            AddHandler knop.Click, Sub(s, a) Updates.ToepassenEnHerstarten(info)
            knop.IsVisible = True
        Catch ex As Exception
            ' An Async Sub has no task to carry the exception to a caller, so it is logged here
            ' instead.
            Foutvanger.Schrijf(ex, "Updates zoeken")
        End Try
    End Sub

    Protected Overrides Async Sub OnOpened(e As EventArgs)
        MyBase.OnOpened(e)
        Opstartlog.Punt("venster")
        If Program.Schermafdruk = "" Then ZoekUpdate()
        If Program.Schermafdruk <> "" Then
            Dim wacht As Integer
            ' A missing or non-numeric variable gives a 3000 ms wait.
            If Not Integer.TryParse(
                    Environment.GetEnvironmentVariable("TALTENIX_SCHERMAFDRUK_WACHT"),
                    wacht) Then wacht = 3000
            Await Task.Delay(wacht)
            ' 96 DPI gives one pixel per device-independent unit of the window bounds.
            Using b As New RenderTargetBitmap(
                        New PixelSize(CInt(Bounds.Width), CInt(Bounds.Height)),
                        New Vector(96, 96))
                b.Render(Me)
                b.Save(Program.Schermafdruk)
            End Using
            Dim vensters = TryCast(Application.Current?.ApplicationLifetime,
                                   IClassicDesktopStyleApplicationLifetime)?.Windows
            Dim teller = 0
            ' Windows are numbered in enumeration order, so for shot.png the first becomes
            ' shot-venster1.png.
            For Each v In vensters.Where(Function(w) w IsNot Me AndAlso
                                                     w.IsVisible)
                teller += 1
                Using beeld As New RenderTargetBitmap(
                        New PixelSize(CInt(v.Bounds.Width), CInt(v.Bounds.Height)),
                        New Vector(96, 96))
                    beeld.Render(v)
                    beeld.Save(IO.Path.ChangeExtension(Program.Schermafdruk, Nothing) &
                            $"-venster{teller}.png")
                End Using
            Next

            Dim openPopup = Me.GetVisualDescendants().OfType(Of Popup) _
                .FirstOrDefault(Function(p) p.IsOpen AndAlso p.Child IsNot Nothing)
            ' The first non-null wins: search menu, filter panel, popup child, then own flyout.
            Dim open As Control = If(ZoekVak.OpenMenu,
                                  If(Lijstfilterbalk.OpenPaneel,
                                  If(openPopup?.Child,
                                     EigenWeergave.OpenFlyout)))
            ' A zero-width control is not rendered.
            If open IsNot Nothing AndAlso open.Bounds.Width > 0 Then
                Using popupBuffer As New RenderTargetBitmap(
                        New PixelSize(CInt(open.Bounds.Width), CInt(open.Bounds.Height)),
                        New Vector(96, 96))
                    popupBuffer.Render(open)
                    popupBuffer.Save(IO.Path.ChangeExtension(Program.Schermafdruk, Nothing) & "-popup.png")
                End Using
            End If

            ' Closing ends the screenshot run.
            Close()
        End If
    End Sub

End Class
