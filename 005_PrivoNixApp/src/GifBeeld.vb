' Plays an animated GIF as an Avalonia Image. The constructor decodes all frames at once with
' SkiaSharp into Avalonia bitmaps and per-frame durations, then shows the first frame. A
' DispatcherTimer is created when the control enters the visual tree and stopped when it leaves.
' On each tick it moves to the next frame and resets its interval to that frame's duration.
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Media
Imports Avalonia.Media.Imaging
Imports Avalonia.Threading
Imports SkiaSharp

''' <summary>Eenvoudige GIF-speler voor Avalonia. Decodeert de frames
''' met SkiaSharp (ondersteunt dispose-methodes voor transparante gifs)
''' en draait ze in een DispatcherTimer.</summary>
Partial Public Class GifBeeld
    Inherits Image

    ''' <summary>
    ''' Frames past the first 300 are never decoded, which bounds memory and load time.
    ''' </summary>
    Private Const MaxBeelden As Integer = 300

    ''' <summary>
    ''' _beelden and _duur are filled in step, so the same index _nr picks a frame and its display
    ''' time.
    ''' </summary>
    Private ReadOnly _beelden As New System.Collections.Generic.List(Of Bitmap)()
    Private ReadOnly _duur As New System.Collections.Generic.List(Of Integer)()
    Private _nr As Integer

    Private _klok As DispatcherTimer

    Public Sub New(data As Byte())
        MyBase.New()
        Me.Stretch = Avalonia.Media.Stretch.Uniform
        ' Any decode error is swallowed. Frames decoded before the error stay; if there are none,
        ' Source stays unset and Grootte reports 0×0.
        Try
            Laad(data)
        Catch
        End Try
        If _beelden.Count > 0 Then Me.Source = _beelden(0)
    End Sub

    ' ── Eigen grootte (volledige GIF-canvas) =================================

    Public ReadOnly Property Grootte As Size
        Get
            Return If(_beelden.Count = 0, New Size(0, 0), _beelden(0).Size)
        End Get
    End Property

    Private Sub Laad(data As Byte())
        Using codec = SKCodec.Create(New IO.MemoryStream(data))
            If codec Is Nothing Then
                ' GIF niet te lezen — toon als statisch beeld
                _beelden.Add(New Bitmap(New IO.MemoryStream(data)))
                Return
            End If
            ' A FrameCount of 0 still counts as one frame, and a count of 500 is clamped to 300.
            Dim aantal = Math.Min(Math.Max(codec.FrameCount, 1), MaxBeelden)
            ' A single frame goes straight to Avalonia's decoder. With fewer than two frames no
            ' timer is ever started.
            If aantal = 1 Then
                _beelden.Add(New Bitmap(New IO.MemoryStream(data)))
                Return
            End If

            Dim info = New SKImageInfo(codec.Info.Width, codec.Info.Height,
                SKColorType.Bgra8888, SKAlphaType.Premul)
            Dim frameInfo = codec.FrameInfo
            Dim cache = New Generic.List(Of SKBitmap)()
            Try
                For i = 0 To aantal - 1
                    Dim bmp = New SKBitmap(info)
                    ' Dispose-methode: herstel het vroegere frame, leeg anders.
                    Dim basis = If(i < frameInfo.Length, frameInfo(i).RequiredFrame, -1)
                    If basis >= 0 AndAlso basis < cache.Count Then
                        cache(basis).CopyTo(bmp)
                    Else
                        bmp.Erase(SKColors.Transparent)
                        basis = -1
                    End If
                    ' Passing basis tells the codec that the prior frame's pixels are already on
                    ' the canvas.
                    codec.GetPixels(info, bmp.GetPixels(), New SKCodecOptions(i, basis))
                    ' Every SKBitmap stays cached so later frames can copy their base. They are
                    ' disposed in Finally, after each one has been converted.
                    cache.Add(bmp)

                    _beelden.Add(NaarAvalonia(bmp))
                    Dim duur = If(i < frameInfo.Length, frameInfo(i).Duration, 100)
                    ' Durations of 10 ms or less become 100 ms, so a 0 ms frame shows for 100 ms.
                    _duur.Add(If(duur <= 10, 100, duur))
                Next
            Finally
                For Each b In cache
                    b.Dispose()
                Next
            End Try
        End Using
    End Sub

    ''' <summary>Een frame van SkiaSharp als Avalonia-bitmap (via PNG).</summary>
    Private Shared Function NaarAvalonia(bmp As SKBitmap) As Bitmap
        ' Encoding to PNG gives Avalonia a stream that it decodes into its own Bitmap.
        Using beeld = SKImage.FromBitmap(bmp), png = beeld.Encode(SKEncodedImageFormat.Png, 100)
            Return New Bitmap(png.AsStream())
        End Using
    End Function

    ' ── Afspelen — alleen zolang het beeld in de boom hangt ==================

    Protected Overrides Sub OnAttachedToVisualTree(e As VisualTreeAttachmentEventArgs)
        MyBase.OnAttachedToVisualTree(e)
        If _beelden.Count < 2 Then Return
        ' The timer starts from the current _nr, so re-attaching resumes at the frame where
        ' playback stopped.
        _klok = New DispatcherTimer() With {.Interval = TimeSpan.FromMilliseconds(_duur(_nr))}
        AddHandler _klok.Tick, Sub(s, a)
            _nr = (_nr + 1) Mod _beelden.Count
            Me.Source = _beelden(_nr)
            _klok.Interval = TimeSpan.FromMilliseconds(_duur(_nr))
        End Sub
        _klok.Start()
    End Sub

    Protected Overrides Sub OnDetachedFromVisualTree(e As VisualTreeAttachmentEventArgs)
        MyBase.OnDetachedFromVisualTree(e)
        ' Stopping the timer keeps a detached control from ticking. A fresh timer is built on the
        ' next attach.
        If _klok IsNot Nothing Then _klok.Stop() : _klok = Nothing
    End Sub
End Class
