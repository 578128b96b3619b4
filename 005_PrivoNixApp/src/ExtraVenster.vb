' Hosts one screen in a secondary window, under a header row that holds the title text, a search
' box and a button that opens another window. Toon puts a screen into the content area first, then
' posts a low-priority task that copies the first non-blank PageTitle text block into the header
' and window title. A hidden overlay grid, registered as "DialoogLaag" in the window's name scope,
' sits above the content. Ctrl+K focuses the search box. Ctrl+Shift+N opens another window through
' the shared services. Ctrl+N clicks the screen's "Nieuw" button, but only while the overlay is
' hidden.
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Input
Imports Avalonia.Interactivity
Imports Avalonia.Layout
Imports Avalonia.Media
Imports Avalonia.Threading
Imports Avalonia.VisualTree
Imports PrivoNix.Controls

Public Class ExtraVenster
    Inherits Window

    ''' <summary>
    ''' Shared services, used here to open more windows and to wire up the search box.
    ''' </summary>
    Private ReadOnly _diensten As Diensten
    Private ReadOnly _inhoud As New ContentControl
    Private ReadOnly _zoeker As New ZoekVak With {.MinWidth = 420, .VerticalAlignment = VerticalAlignment.Center}
    Private ReadOnly _titel As New TextBlock With {.FontWeight = FontWeight.SemiBold, .VerticalAlignment = VerticalAlignment.Center, .Margin = New Thickness(0, 0, 16, 0)}

    Sub New(diensten As Diensten, Optional eigenaar As Window = Nothing)
        _diensten = diensten
        Me.Title = "PRIVONIX"
        Me.Width = 1280
        Me.Height = 860
        Me.MinWidth = 800
        Me.MinHeight = 500
        If eigenaar IsNot Nothing Then
            Me.Icon = eigenaar.Icon
            ' Cascades the window from its owner, so an owner at (100, 200) gives (160, 240) and
            ' the two don't stack exactly.
            Me.Position = New PixelPoint(eigenaar.Position.X + 60, eigenaar.Position.Y + 40)
        End If
        ' Bound to the "PageBg" resource rather than read once, so the background follows later
        ' changes to that resource.
        Me.Bind(BackgroundProperty, Me.GetResourceObservable("PageBg"))

        ' Kop: titel + zoekvak + nieuw-venster-knop
        Dim nieuwVenster As New Button With {
            .Content = Iconen.Maak("venster", 17, ""), .Padding = New Thickness(10, 4),
            .VerticalAlignment = VerticalAlignment.Center, .Margin = New Thickness(10, 0, 0, 0)
        }
        nieuwVenster.Classes.Add("Ghost")
        ToolTip.SetTip(nieuwVenster, "Nog een venster openen (Ctrl+Shift+N)")
        AddHandler nieuwVenster.Click, Sub() _diensten.NieuwVenster(Nothing)

        Dim kop As New Grid With {
            .ColumnDefinitions = New ColumnDefinitions("Auto,*,Auto"), .Margin = New Thickness(24, 12, 24, 8)
        }
        kop.Children.Add(_titel)
        Grid.SetColumn(_zoeker, 1)
        kop.Children.Add(_zoeker)
        Grid.SetColumn(nieuwVenster, 2)
        kop.Children.Add(nieuwVenster)
        AppZoeken.Koppel(_zoeker, _diensten, False)

        ' Inhoud
        Dim kopRand As New Border With {.BorderThickness = New Thickness(0, 0, 0, 1), .Child = kop}
        kopRand.Bind(Border.BorderBrushProperty, kopRand.GetResourceObservable("Line"))
        _inhoud.Margin = New Thickness(24, 16, 24, 20)
        Dim raster As New Grid With {.RowDefinitions = New RowDefinitions("Auto,*")}
        raster.Children.Add(kopRand)
        Grid.SetRow(_inhoud, 1)
        raster.Children.Add(_inhoud)

        ' Dialooglaag over de inhoud
        Dim dialoogLaag As New Grid With {.IsVisible = False, .Background = New SolidColorBrush(Color.Parse("#66000000"), 1)}
        Dim namen As New NameScope()
        ' The scope is set on the window itself, so code holding the window can find the overlay
        ' by the name "DialoogLaag".
        NameScope.SetNameScope(Me, namen)
        namen.Register("DialoogLaag", dialoogLaag)
        Dim basis As New Grid()
        basis.Children.Add(raster)
        ' Added after the content grid in the same cell, so it draws on top and covers the content
        ' when shown.
        basis.Children.Add(dialoogLaag)
        Content = basis
        Navigatiegeschiedenis.Koppel(Me, _inhoud)
        AddHandler Me.Opened, Sub()
                                  Dispatcher.UIThread.Post(Sub()
                                                               ' Posted so it runs after opening completes, and
                                                               ' only when no screen was set yet; otherwise the
                                                               ' screen keeps the initial focus.
                                                               If _inhoud.Content Is Nothing Then _zoeker.Focus2()
                                                           End Sub)
                              End Sub

        ' Sneltoetsen voor dit venster
        AddHandler KeyDown, Sub(s, e)
                                Dim cmd = e.KeyModifiers.HasFlag(KeyModifiers.Control)
                                If cmd AndAlso e.Key = Key.K Then
                                    e.Handled = True
                                    _zoeker.Focus2()
                                ElseIf cmd AndAlso e.KeyModifiers.HasFlag(KeyModifiers.Shift) AndAlso e.Key = Key.N Then
                                    e.Handled = True
                                    _diensten.NieuwVenster(Nothing)
                                ElseIf cmd AndAlso e.Key = Key.N AndAlso Not dialoogLaag.IsVisible Then
                                    ' The key is marked handled only when a matching button was
                                    ' actually clicked.
                                    e.Handled = KlikNieuw()
                                End If
                            End Sub
    End Sub

    Public Sub Toon(scherm As Control)
        ' Content is assigned before the title lookup, because the screen's visual tree does not
        ' exist until it has been attached and laid out.
        _inhoud.Content = scherm             ' eerst: maakt het venster zichtbaar
        Dispatcher.UIThread.Post(Sub()       ' daarna: naam volgt zodra het scherm geladen is
                                     ' Background priority lets layout build the descendants
                                     ' first; a null screen yields no title block.
                                     Dim t = scherm?.GetVisualDescendants().OfType(Of TextBlock)().FirstOrDefault(Function(blok) blok.Classes.Contains("PageTitle") AndAlso Not String.IsNullOrWhiteSpace(blok.Text))
                                     ' With no title block found, the header is cleared and the
                                     ' window title falls back to "PRIVONIX".
                                     _titel.Text = If(t?.Text, "")
                                     Title = If(t Is Nothing, "PRIVONIX", $"{t.Text} · PRIVONIX")
                                 End Sub, DispatcherPriority.Background)
    End Sub

    Public ReadOnly Property Scherm As Control
        Get
            ' Returns Nothing when the content is empty or is not a Control.
            Return TryCast(_inhoud.Content, Control)
        End Get
    End Property

    Public Function KlikNieuw() As Boolean
        ' Takes the first match in visual-tree order, skipping buttons that are hidden or
        ' disabled, directly or through an ancestor.
        Dim nieuw = _inhoud.GetVisualDescendants().OfType(Of Button)().FirstOrDefault(Function(b) b.Classes.Contains("Nieuw") AndAlso b.IsEffectivelyVisible AndAlso b.IsEffectivelyEnabled)
        If nieuw Is Nothing Then Return False
        ' Raising the routed Click event runs the button's Click handlers as if it had been
        ' pressed.
        nieuw.RaiseEvent(New RoutedEventArgs(Button.ClickEvent))
        Return True
    End Function
End Class
