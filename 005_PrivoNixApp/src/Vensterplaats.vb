Imports Avalonia
Imports Avalonia.Controls

''' <summary>
''' Vensterplaats: elk programmavenster bij openen in beeld laten verschijnen,
''' en zo nodig verkleinen tot het op het werkgebied van het beeldscherm past.
''' </summary>
Public Module Vensterplaats
    Private _gekoppeld As Boolean

    Public Sub Koppel()
        ' Repeated calls do nothing, so the class handler for WindowOpened is registered only
        ' once.
        If _gekoppeld Then Return
        _gekoppeld = True
        Window.WindowOpenedEvent.AddClassHandler(Of Window)(
            Sub(w, e2)
                ' The first pass runs after pending layout work. The second pass, after 400
                ' ms, catches size or position changes made after opening.
                Avalonia.Threading.Dispatcher.UIThread.Post(
                    Sub() HoudInBeeld(w), Avalonia.Threading.DispatcherPriority.Background)
                Avalonia.Threading.DispatcherTimer.RunOnce(
                    Sub() HoudInBeeld(w), TimeSpan.FromMilliseconds(400))
            End Sub)
    End Sub

    ''' <summary>Een programma venster in beeld houden</summary>
    ''' <remarks>Kleiner maken indien nodig</remarks>
    Public Sub HoudInBeeld(w As Window)
        Try
            ' This is skipped while Schermafdruk is set, and for windows that are not in the
            ' Normal state.
            If Program.Schermafdruk <> "" OrElse w.WindowState <> WindowState.Normal Then Exit Sub
            ' Werkgebied = beeldscherm minus taakbalk (WorkingArea is in apparaatpixels).
            Dim sc = If(w.Screens.ScreenFromWindow(w), w.Screens.Primary)
            If sc Is Nothing Then Exit Sub
            Dim wa = sc.WorkingArea
            ' A scaling of 0 or less is treated as 1, so the divisions below stay finite.
            Dim sch = If(sc.Scaling > 0, sc.Scaling, 1.0)
            ' Totale vensteromtrek (titelbalk + randen) t.o.v. de client.
            Dim klant = w.ClientSize, raam = If(w.FrameSize, New Size(klant.Width + 16, klant.Height + 39))
            Dim omtrekW = Math.Max(0, raam.Width - klant.Width), omtrekH = Math.Max(0, raam.Height - klant.Height)

            ' For example, a 1000x700 frame at scaling 1.25 needs 1250x875 device pixels.
            Dim wPx = CInt(Math.Ceiling(raam.Width * sch)), hPx = CInt(Math.Ceiling(raam.Height * sch))
            If wPx > wa.Width OrElse hPx > wa.Height Then
                ' Verklein de clientruimte (inhoud schaalt) tot het venster op het scherm past.
                Dim maxW = wa.Width / sch - omtrekW - 8   ' 4 px ruimte aan iedere zijde
                Dim maxH = wa.Height / sch - omtrekH - 8
                Dim bW = Math.Min(klant.Width, maxW), bH = Math.Min(klant.Height, maxH)
                ' When shrinking would go below MinWidth or MinHeight, the window is maximized
                ' instead.
                If bW < w.MinWidth OrElse bH < w.MinHeight Then   ' hoogstens aan minimum.
                    w.WindowState = WindowState.Maximized
                    Exit Sub
                End If
                w.Width = bW : w.Height = bH
                wPx = CInt(Math.Ceiling((bW + omtrekW) * sch))
                hPx = CInt(Math.Ceiling((bH + omtrekH) * sch))
            End If

            ' Math.Min is applied last, so if the window is still wider than the working area,
            ' the right edge wins over the left.
            Dim x = Math.Min(Math.Max(w.Position.X, wa.X), wa.Right - wPx)
            Dim y = Math.Min(Math.Max(w.Position.Y, wa.Y), wa.Bottom - hPx)
            If x <> w.Position.X OrElse y <> w.Position.Y Then w.Position = New PixelPoint(x, y)
        Catch ex As Exception
            Foutvanger.Schrijf(ex, "Venster in beeld houden")
        End Try
    End Sub
End Module
