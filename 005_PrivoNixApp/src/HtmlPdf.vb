Imports System.Runtime.InteropServices
Imports Microsoft.Web.WebView2.Core

''' <summary>
''' Zet een stuk HTML om in een PDF. Het item wordt in een verborgen WebView2-venster
''' geladen en afgedrukt naar PDF via WebView2's <see cref="CoreWebView2.PrintToPdfAsync"/>:
''' dit levert een echte, zoekbare tekst-PDF zonder kop- of voettekst van de browser.
''' </summary>
Public Module HtmlPdf

    ''' <summary>
    ''' No WS_VISIBLE bit is set, so the window is never shown. The literal is the sign bit, so it
    ''' is negative as an Integer.
    ''' </summary>
    Private Const WS_POPUP As Integer = &H80000000

    <DllImport("user32.dll", SetLastError:=True, CharSet:=CharSet.Unicode)>
    Private Function CreateWindowEx(exStyle As Integer, className As String, windowName As String,
                                    style As Integer, x As Integer, y As Integer, width As Integer,
                                    height As Integer, parent As IntPtr, menu As IntPtr,
                                    instance As IntPtr, param As IntPtr) As IntPtr
    End Function

    <DllImport("user32.dll", SetLastError:=True)>
    Private Function DestroyWindow(hwnd As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' Laadt het HTML-document <paramref name="html"/> en schrijft de uitvoer als PDF naar
    ''' <paramref name="pad"/>, staand of <paramref name="liggend"/> op A4.
    ''' </summary>
    ''' <remarks>
    ''' De kop- en voettekst van de browser worden niet afgedrukt; achtergronden wel.
    ''' </remarks>
    Public Async Function BewaarAsync(html As String, pad As String, Optional liggend As Boolean = False) As Task

        ' Off Windows there is no WebView2: the program's own headless Chromium makes the PDF.
        If Not OperatingSystem.IsWindows() Then
            Dim fout = Await PrivoNix.Afdrukken.Chromium.MaakAsync(html, pad, False)
            If fout <> "" Then Throw New InvalidOperationException(fout)
            Return
        End If

        ' WebView2 needs a window handle to host its controller. The predefined Static class needs
        ' no class registration.
        Dim hwnd = CreateWindowEx(0, "Static", "", WS_POPUP, 0, 0, 1200, 900, IntPtr.Zero, IntPtr.Zero, IntPtr.Zero, IntPtr.Zero)
        If hwnd = IntPtr.Zero Then Throw New InvalidOperationException(Vt("Kon geen venster maken om de PDF op te bouwen."))

        Try
            Dim gebruikersmap = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "PrivoNix", "WebView2")
            Dim omgeving = Await CoreWebView2Environment.CreateAsync(Nothing, gebruikersmap)
            Dim controller = Await omgeving.CreateCoreWebView2ControllerAsync(hwnd)

            Try
                ' The handler is attached before navigating so the event cannot be missed.
                ' TrySetResult keeps only the first result if the event fires again.
                Dim geladen As New TaskCompletionSource(Of Boolean)()
                AddHandler controller.CoreWebView2.NavigationCompleted,
                    Sub(sender, e) geladen.TrySetResult(e.IsSuccess)
                controller.CoreWebView2.NavigateToString(html)

                If Not Await geladen.Task Then Throw New InvalidOperationException(Vt("De pagina voor de PDF kon niet geladen worden."))

                Dim instellingen = omgeving.CreatePrintSettings()
                instellingen.Orientation = If(liggend, CoreWebView2PrintOrientation.Landscape, CoreWebView2PrintOrientation.Portrait)
                instellingen.ShouldPrintBackgrounds = True
                instellingen.ShouldPrintHeaderAndFooter = False
                ' Margins are in inches: 0.4 in is about 10 mm.
                instellingen.MarginTop = 0.4
                instellingen.MarginBottom = 0.4
                instellingen.MarginLeft = 0.4
                instellingen.MarginRight = 0.4
                ' 8.27 x 11.69 in is 210 x 297 mm, which is A4. The size stays portrait; the
                ' Orientation setting rotates it for landscape.
                instellingen.PageWidth = 8.27
                instellingen.PageHeight = 11.69

                If Not Await controller.CoreWebView2.PrintToPdfAsync(pad, instellingen) Then Throw New InvalidOperationException(Vt("Afdrukken naar PDF lukte niet."))
            Finally
                ' This runs before the outer Finally, so the controller is closed before its host
                ' window is destroyed.
                controller.Close()
            End Try
        Finally
            DestroyWindow(hwnd)
        End Try
    End Function
End Module
