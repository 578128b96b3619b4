Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text.Json
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Media
Imports Avalonia.Platform
Imports Avalonia.Threading
Imports Microsoft.Web.WebView2.Core

''' <summary>
''' Visuele tekstverwerker voor e-mailsjablonen: vet/cursief, opsommingen,
''' kopjes, lettergrootte, kleur… en een invoegkeuze voor de velden die het
''' document oplevert.
'''
''' De editor is een WebView2-besturing met een contentEditable-vlak. Als
''' WebView2 niet beschikbaar is, valt de editor terug op een tekstvak met de
''' bron-HTML.
'''
''' Velden is een reeks (code, uitleg)-paren. De brontekst is te lezen uit
''' <see cref="Html"/>; die wordt bij iedere wijziging bijgewerkt, zowel in
''' WebView2 als in de terugval.
''' </summary>
Public Class HtmlEditor
    Inherits NativeControlHost

    ''' <summary>Bij iedere wijziging van de inhoud.</summary>
    Public Event Gewijzigd()

    Private _hwnd As IntPtr
    Private _controller As CoreWebView2Controller
    Private _klaar As Boolean
    Private _html As String = ""
    Private _velden As IEnumerable(Of (code As String, uitleg As String)) = Array.Empty(Of (String, String))()

    ''' <summary>Terugval als WebView2 ontbreekt: een gewoon tekstvak waarin de HTML-bron rechtstreeks te bewerken is.</summary>
    Private ReadOnly _terugval As New TextBox With {.AcceptsReturn = True, .TextWrapping = TextWrapping.Wrap, .FontFamily = New FontFamily("Consolas")}


    ''' <summary>De inhoud, als HTML.</summary>
    Public Property Html As String
        Get
            Return _html
        End Get
        Set(value As String)
            _html = If(value, "")
            If _klaar Then
                ' JsonSerializer turns the HTML into a quoted and escaped JavaScript string
                ' literal, so quotes or line breaks in the content cannot break the script call.
                _controller.CoreWebView2.ExecuteScriptAsync($"zetHtml({JsonSerializer.Serialize(_html)})")
            End If
            ' The fallback box stays in step even while WebView2 is in use, so a later fallback
            ' starts from the current HTML.
            _terugval.Text = _html
        End Set
    End Property

    ''' <summary>De invoegbare velden: (code, uitleg).</summary>
    Public Property Velden As IEnumerable(Of (code As String, uitleg As String))
        Get
            Return _velden
        End Get
        Set(value As IEnumerable(Of (code As String, uitleg As String)))
            ' Nothing becomes an empty list, so ZetVelden never has to handle a null sequence.
            _velden = If(value, Array.Empty(Of (String, String))())
            ' Before the page has loaded, the list is only stored. NavigationCompleted sends it
            ' later.
            If _klaar Then ZetVelden()
        End Set
    End Property

    Private Sub ZetVelden()
        If _klaar Then
            ' System.Text.Json skips fields by default, and tuple elements are fields. The
            ' anonymous objects give the JSON properties named code and uitleg, which zetVelden
            ' reads.
            _controller.CoreWebView2.ExecuteScriptAsync($"zetVelden({JsonSerializer.Serialize(_velden.Select(Function(v) New With {.code = v.code, .uitleg = v.uitleg}).ToList())})")
        End If
    End Sub


    Private Sub TerugvalTonen(reden As String)
        _terugval.Text = _html
        ' The handler is attached only here, so the fallback reports changes only after it is
        ' shown.
        AddHandler _terugval.TextChanged, Sub(s, e)
                                              _html = If(_terugval.Text, "")
                                              RaiseEvent Gewijzigd()
                                          End Sub
        ' If the parent is neither a Panel nor a Border (Decorator), nothing replaces the control.
        Dim paneel = TryCast(Parent, Panel)
        Dim kader = TryCast(Parent, Decorator)
        If paneel IsNot Nothing OrElse kader IsNot Nothing Then
            _terugval.Height = Height
            _terugval.MinHeight = MinHeight
            ToolTip.SetTip(_terugval, VtF($"De visuele editor is niet beschikbaar op deze pc (WebView2 ontbreekt: {reden}). Je kunt de HTML hier rechtstreeks aanpassen."))
            If kader IsNot Nothing Then
                kader.Child = _terugval
                Return
            End If
            ' Removing and inserting at the same index keeps the fallback at this control's place
            ' among its siblings.
            Dim i = paneel.Children.IndexOf(Me)
            paneel.Children.RemoveAt(i)
            paneel.Children.Insert(i, _terugval)
        End If
    End Sub

    Protected Overrides Sub OnPropertyChanged(change As AvaloniaPropertyChangedEventArgs)
        MyBase.OnPropertyChanged(change)
        If change.Property Is BoundsProperty Then PasGrootteAan()
    End Sub

    Private Sub PasGrootteAan()
        If _controller IsNot Nothing Then
            ' Avalonia bounds are in device-independent units, but the controller expects physical
            ' pixels. For example, 400×300 at 1.5 scaling becomes 600×450. Without a TopLevel, the
            ' scale is 1.
            Dim schaal = TopLevel.GetTopLevel(Me)?.RenderScaling
            _controller.Bounds = New Global.System.Drawing.Rectangle(0, 0, CInt(Bounds.Width * If(schaal, 1.0)), CInt(Bounds.Height * If(schaal, 1.0)))
        End If
    End Sub


    ''' <summary>Bij iedere wijziging in de pagina (via meld()): de nieuwe HTML opslaan.</summary>
    Private Sub OnWebMessageReceived(s As Object, e As CoreWebView2WebMessageReceivedEventArgs)
        ' A message that is not a string gives Nothing, and the previous HTML is kept.
        _html = If(e.TryGetWebMessageAsString(), _html)
        RaiseEvent Gewijzigd()
    End Sub


    ''' <summary>Haal de actuele HTML op uit de editor; zolang die niet klaar is, de bijgehouden HTML.</summary>
    Public Async Function HaalHtmlAsync() As Task(Of String)
        If Not _klaar Then Return _html
        ' The script result comes back as JSON, so the string arrives quoted and must be
        ' deserialized. A "null" result becomes "".
        Dim json = Await _controller.CoreWebView2.ExecuteScriptAsync("haalHtml()")
        _html = If(JsonSerializer.Deserialize(Of String)(json), "")
        Return _html
    End Function


    Private Async Function StartAsync() As Task
        Try
            ' A missing WebView2 runtime throws here, and the Catch shows the fallback.
            Dim omgeving = Await CoreWebView2Environment.CreateAsync(Nothing, Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "PrivoNix", "WebView2"))
            If _hwnd <> IntPtr.Zero Then
                _controller = Await omgeving.CreateCoreWebView2ControllerAsync(_hwnd)
                With _controller.CoreWebView2
                    .Settings.AreDevToolsEnabled = False
                    .Settings.IsStatusBarEnabled = False
                    .Settings.AreDefaultContextMenusEnabled = True
                    AddHandler .WebMessageReceived, AddressOf OnWebMessageReceived
                    AddHandler .NavigationCompleted, Sub(s, e)
                                                         ' Ready is set only after the page has loaded,
                                                         ' because zetHtml and zetVelden do not exist before
                                                         ' then. HTML and fields stored in the meantime are
                                                         ' sent here.
                                                         _klaar = True
                                                         .ExecuteScriptAsync($"zetHtml({JsonSerializer.Serialize(_html)})")
                                                         ZetVelden()
                                                     End Sub
                    ' Pop-up windows are suppressed instead of opening outside the control.
                    AddHandler .NewWindowRequested, Sub(s, e) e.Handled = True
                    .NavigateToString(HtmlEditorPagina.Pagina())
                End With
                ' Bounds may already have settled before the controller existed, so the size is
                ' applied once here.
                PasGrootteAan()
            End If
        Catch ex As Exception
            Dispatcher.UIThread.Post(Sub() TerugvalTonen(ex.Message))
        End Try
    End Function


    Protected Overrides Function CreateNativeControlCore(parent As IPlatformHandle) As IPlatformHandle
        ' Without Windows there is no child window: WebView2 fails to start and the fallback shows.
        If Not OperatingSystem.IsWindows() Then Dispatcher.UIThread.Post(Async Sub() Await StartAsync()) : Return MyBase.CreateNativeControlCore(parent)
        ' A plain child window hosts the WebView2 controller. Its 10×10 size is replaced by
        ' PasGrootteAan.
        _hwnd = CreateWindowEx(0, "Static", "", WS_CHILD Or WS_VISIBLE Or WS_CLIPCHILDREN, 0, 0, 10, 10, parent.Handle, IntPtr.Zero, IntPtr.Zero, IntPtr.Zero)
        ' Startup is posted so this method can return the handle first, since the controller needs
        ' the window to exist.
        Dispatcher.UIThread.Post(Async Sub() Await StartAsync())
        Return New PlatformHandle(_hwnd, "HWND")
    End Function


    Private Const WS_CHILD As Integer = &H40000000
    Private Const WS_VISIBLE As Integer = &H10000000
    Private Const WS_CLIPCHILDREN As Integer = &H2000000


    <DllImport("user32.dll", SetLastError:=True, CharSet:=CharSet.Unicode)>
    Private Shared Function CreateWindowEx(exStyle As Integer, className As String, windowName As String, style As Integer, x As Integer, y As Integer, w As Integer, h As Integer, parent As IntPtr, menu As IntPtr, instance As IntPtr, param As IntPtr) As IntPtr
    End Function


    <DllImport("user32.dll", SetLastError:=True)>
    Private Shared Function DestroyWindow(hwnd As IntPtr) As Boolean
    End Function

End Class
