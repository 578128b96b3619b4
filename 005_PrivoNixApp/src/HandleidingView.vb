' Shows a two-column help browser: on the left, a searchable list of manuals grouped by category;
' on the right, the selected manual as an article with an optional "on this page" section index.
' Toon(sleutel) is the central step. It records the current key, rebuilds the list so that entry
' is highlighted, renders the text through HandleidingWeergave, and replaces the section list.
' Toon(sleutel, sectie) builds on that by scrolling to a named section afterwards. The search box
' only rebuilds the list, while the article stays put until an entry or the "next" button is
' clicked.
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Layout
Imports Avalonia.Media
Imports Avalonia.Threading

''' <summary>
''' De ingebouwde handleidingen. Twee delen:
''' <list type="bullet">
'''   <item>de lijst met handleidingen, per groep, met een zoekveld;</item>
'''   <item>één artikel: een soort web-artikel, met labels, een "op deze
'''   pagina"-overzicht en een knop naar de volgende handleiding.</item>
''' </list>
''' </summary>
Public Class HandleidingView
    Inherits UserControl

    Private ReadOnly _lijst As New StackPanel() With {.Spacing = 2}
    Private ReadOnly _zoek As New TextBox() With {.Watermark = "Zoeken in de handleidingen…", .Margin = New Thickness(0, 0, 0, 12)}
    Private ReadOnly _inhoud As New ScrollViewer() With {.HorizontalScrollBarVisibility = Primitives.ScrollBarVisibility.Disabled}
    Private ReadOnly _opPagina As New StackPanel() With {.Spacing = 2}
    Private _huidig As String = ""
    ''' <summary>
    ''' Holds the (section name, heading control) pairs of the article currently shown. Toon
    ''' replaces it on every call so that section lookups and scrolling always target the visible
    ''' article.
    ''' </summary>
    Private _secties As New List(Of (String, Control))()

    Public Sub New(Optional start As String = "")
        ' The start manual is chosen in this order: the argument, then the TALTENIX_HANDLEIDING
        ' environment variable, then "welkom" when the value is empty or unknown.
        If start = "" Then start = If(Environment.GetEnvironmentVariable("TALTENIX_HANDLEIDING"), "")
        ' Falling back to "welkom" for an unknown key protects the later Toon call, because Toon
        ' uses First and would throw for a key that is not in Handleidingen.Alle.
        If start = "" OrElse Not Handleidingen.Alle.Any(Function(h) h.Sleutel = start) Then start = "welkom"

        ' Linker kolom: titel, zoek, lijst
        Dim links As New DockPanel() With {.Margin = New Thickness(0, 0, 0, 0)}
        Dim hoofd As New StackPanel() With {.Spacing = 4, .Margin = New Thickness(0, 0, 0, 14)}
        hoofd.Children.Add(Kaart.CreateTextBlock("Handleidingen", "PageTitle"))
        hoofd.Children.Add(Kaart.CreateTextBlock("Stap voor stap, met schermafdrukken.", "Muted"))
        DockPanel.SetDock(hoofd, Dock.Top) : links.Children.Add(hoofd)
        DockPanel.SetDock(_zoek, Dock.Top) : links.Children.Add(_zoek)
        links.Children.Add(New ScrollViewer() With {.Content = _lijst})

        ' Every text change clears and rebuilds the whole list, and the current selection stays
        ' highlighted through _huidig.
        AddHandler _zoek.TextChanged, Sub(s, e) BouwLijst()

        Dim kolomLinks As New Border() With {
            .Child = links, .Padding = New Thickness(0, 0, 18, 0),
            .BorderBrush = Thema.Borstel("#E3E7EC"), .BorderThickness = New Thickness(0, 0, 1, 0)}

        ' Rechter kolom: op deze pagina
        Dim kolomRechts As New StackPanel() With {.Spacing = 4, .Width = 210, .Margin = New Thickness(24, 6, 0, 0)}
        kolomRechts.Children.Add(New TextBlock() With {.Text = "OP DEZE PAGINA", .FontSize = 11, .FontWeight = FontWeight.SemiBold, .LetterSpacing = 0.8, .Foreground = Thema.Borstel("#5F6773"), .Margin = New Thickness(0, 0, 0, 6)})
        kolomRechts.Children.Add(_opPagina)

        Dim raster As New Grid() With {.ColumnDefinitions = New ColumnDefinitions("*,Auto")}
        raster.Children.Add(_inhoud)
        Grid.SetColumn(kolomRechts, 1) : raster.Children.Add(kolomRechts)
        ' The section index is hidden when the article area is 960 pixels wide or narrower. For
        ' example, at a width of 900 only the article shows, and at 1000 the 210-pixel column
        ' appears next to it.
        AddHandler raster.SizeChanged, Sub(s, e) kolomRechts.IsVisible = e.NewSize.Width > 960

        Dim onderdeel As New Grid() With {.ColumnDefinitions = New ColumnDefinitions("280,*")}
        onderdeel.Children.Add(kolomLinks)
        Dim artikelDeel As New Border() With {.Child = raster, .Padding = New Thickness(28, 0, 0, 0)}
        Grid.SetColumn(artikelDeel, 1) : onderdeel.Children.Add(artikelDeel)

        Content = onderdeel
        Toon(start)
    End Sub

    Private Sub BouwLijst()
        _lijst.Children.Clear()
        ' Null text is treated as empty, and an empty or whitespace-only filter matches every
        ' manual.
        Dim filter = (If(_zoek.Text, "")).Trim()
        ' A manual matches when the filter occurs, ignoring case, in its title, its description,
        ' the Vt results of either, or its full text from Handleidingen.Tekst.
        Dim gevonden = Handleidingen.Alle _
            .Where(Function(h) filter = "" OrElse h.Titel.Contains(filter, StringComparison.OrdinalIgnoreCase) _
                  OrElse h.Omschrijving.Contains(filter, StringComparison.OrdinalIgnoreCase) _
                  OrElse VertaalFuncties.Vt(h.Titel).Contains(filter, StringComparison.OrdinalIgnoreCase) _
                  OrElse VertaalFuncties.Vt(h.Omschrijving).Contains(filter, StringComparison.OrdinalIgnoreCase) _
                  OrElse Handleidingen.Tekst(h.Sleutel).Contains(filter, StringComparison.OrdinalIgnoreCase)) _
            .ToList()
        ' This message is shown only when the filter leaves nothing, and in that case the grouping
        ' loop below adds nothing.
        If gevonden.Count = 0 Then _lijst.Children.Add(Kaart.CreateTextBlock(VertaalFuncties.VtF($"Niets gevonden voor '{filter}'."), "Muted"))
        ' GroupBy keeps groups in the order their first member appears in Handleidingen.Alle, so
        ' the list follows that source order.
        For Each groep In gevonden.GroupBy(Function(h) h.Groep)
            _lijst.Children.Add(New TextBlock() With {.Text = VertaalFuncties.Vt(groep.Key).ToUpperInvariant(), .FontSize = 11, .FontWeight = FontWeight.SemiBold, .LetterSpacing = 0.8, .Foreground = Thema.Borstel("#687079"), .Margin = New Thickness(10, 12, 0, 4)})
            For Each h In groep
                ' This relies on Toon setting _huidig before calling BouwLijst, so the entry that
                ' was just opened is drawn highlighted.
                Dim actief = (h.Sleutel = _huidig)
                Dim tekst As New StackPanel() With {.Spacing = 1}
                tekst.Children.Add(New TextBlock() With {.Text = h.Titel, .FontWeight = If(actief, FontWeight.SemiBold, FontWeight.Medium), .FontSize = 13.5, .Foreground = Thema.Borstel(If(actief, "#0A72C2", "#1F2933"))})
                tekst.Children.Add(New TextBlock() With {.Text = h.Omschrijving, .FontSize = 12, .Foreground = Thema.Borstel("#5F6773"), .TextWrapping = TextWrapping.Wrap})
                Dim rij As New Grid() With {.ColumnDefinitions = New ColumnDefinitions("Auto,*")}
                Dim icoon = Iconen.Maak(h.Icoon, 16, If(actief, "#0A72C2", "#5F6773"))
                icoon.Margin = New Thickness(0, 2, 10, 0) : icoon.VerticalAlignment = VerticalAlignment.Top
                rij.Children.Add(icoon) : Grid.SetColumn(tekst, 1) : rij.Children.Add(tekst)
                Dim knop As New Button() With {.Content = rij, .HorizontalAlignment = HorizontalAlignment.Stretch, .HorizontalContentAlignment = HorizontalAlignment.Stretch, .Padding = New Thickness(10, 8), .Background = Thema.Borstel(If(actief, "#E8F2FA", "#00FFFFFF")), .BorderThickness = New Thickness(0), .CornerRadius = New CornerRadius(8)}
                AddHandler knop.Click, Sub(s, e) Toon(h.Sleutel)
                _lijst.Children.Add(knop)
            Next
        Next
    End Sub

    ''' <summary>
    ''' Opent één handleiding en springt naar een sectie erin.
    ''' </summary>
    Public Sub Toon(sleutel As String, sectie As String)
        ' Rendering the article first fills _secties, which the section lookup below depends on.
        Toon(sleutel)
        If String.IsNullOrEmpty(sectie) Then Exit Sub
        ' The requested name is passed through Handleidingen.Sectie before it is matched,
        ' case-insensitively, against the section names of the rendered article.
        sectie = Handleidingen.Sectie(sleutel, sectie)
        ' When no section matches, FirstOrDefault returns a default tuple whose Item2 is Nothing,
        ' and the next line treats that as "not found".
        Dim kop = _secties.FirstOrDefault(Function(s) String.Equals(s.Item1, sectie, StringComparison.OrdinalIgnoreCase)).Item2
        If kop Is Nothing Then Exit Sub
        ' Scrolling is posted at Background priority so it runs after the freshly assigned article
        ' has been laid out. Without the delay the heading positions would not be known yet.
        Dispatcher.UIThread.Post(Sub() NaarBoven(kop), DispatcherPriority.Background)
    End Sub

    ' Scrollt het artikel zo dat het doel bovenaan in beeld staat.
    Private Sub NaarBoven(doel As Control)
        Dim schaal = TryCast(_inhoud.Content, Visual) : If schaal Is Nothing Then Exit Sub
        ' Forcing a layout pass makes sure TranslatePoint sees current positions, including when a
        ' link is clicked right after content changes.
        _inhoud.UpdateLayout()
        Dim p = doel.TranslatePoint(New Point(0, 0), schaal)
        ' The heading is placed 12 pixels below the top, and the offset never goes below 0. For
        ' example, a heading at Y=500 gives an offset of 488, and one at Y=5 gives 0. If the point
        ' cannot be translated, BringIntoView is used instead.
        If p.HasValue Then _inhoud.Offset = New Vector(0, Math.Max(0, p.Value.Y - 12)) Else doel.BringIntoView()
    End Sub

    Public Sub Toon(sleutel As String)
        _huidig = sleutel
        BouwLijst()
        ' The key must exist in Handleidingen.Alle, because otherwise First throws.
        Dim nu = Handleidingen.Alle.First(Function(h) h.Sleutel = sleutel)
        Dim w = New HandleidingWeergave()
        ' HandleidingWeergave parses the text and exposes Titel, Inleiding, Labels and Secties,
        ' which the header and the section index use below.
        Dim tekst = w.Maak(Handleidingen.Tekst(sleutel))

        ' Artikel: paginatitel zoals een web-artikel
        Dim artikel As New StackPanel() With {.Spacing = 18, .MaxWidth = 900, .HorizontalAlignment = HorizontalAlignment.Left, .Margin = New Thickness(0, 0, 8, 40)}
        Dim titel As New StackPanel() With {.Spacing = 8}
        titel.Children.Add(New TextBlock() With {.Text = VertaalFuncties.Vt(nu.Groep).ToUpperInvariant(), .FontSize = 11.5, .FontWeight = FontWeight.SemiBold, .LetterSpacing = 0.8, .Foreground = Thema.Borstel("#0A72C2")})
        ' A title found by the parser takes precedence over the catalogue title.
        titel.Children.Add(New TextBlock() With {.Text = If(w.Titel <> "", w.Titel, nu.Titel), .FontSize = 30, .FontWeight = FontWeight.Bold, .Foreground = Thema.Borstel("#1F2933"), .TextWrapping = TextWrapping.Wrap})
        If w.Inleiding <> "" Then titel.Children.Add(HandleidingWeergave.Tekst(w.Inleiding, 16.5, "#4A5560"))
        If w.Labels.Count > 0 Then
            Dim rij As New WrapPanel() With {.Margin = New Thickness(0, 4, 0, 0)}
            For Each l In w.Labels
                rij.Children.Add(New Border() With {.Child = New TextBlock() With {.Text = l, .FontSize = 12, .Foreground = Thema.Borstel("#24507A")}, .Background = Thema.Borstel("#E8F2FA"), .CornerRadius = New CornerRadius(12), .Padding = New Thickness(10, 4), .Margin = New Thickness(0, 0, 8, 6)})
            Next
            titel.Children.Add(rij)
        End If
        artikel.Children.Add(New Border() With {.Child = titel, .Padding = New Thickness(0, 4, 0, 14), .BorderBrush = Thema.Borstel("#E3E7EC"), .BorderThickness = New Thickness(0, 0, 0, 1)})
        artikel.Children.Add(tekst)

        ' Volgende onderaan
        Dim i = Handleidingen.Alle.ToList().FindIndex(Function(h) h.Sleutel = sleutel)
        ' A "next" button appears only when the manual is not the last entry in
        ' Handleidingen.Alle, so the last manual has none.
        If i < Handleidingen.Alle.Count - 1 Then
            Dim naar = Handleidingen.Alle(i + 1)
            Dim knop As New Button() With {.HorizontalAlignment = HorizontalAlignment.Right, .Padding = New Thickness(18, 12), .Margin = New Thickness(0, 24, 0, 0), .Background = Thema.Borstel("#FFFFFF"), .BorderBrush = Thema.Borstel("#E3E7EC"), .BorderThickness = New Thickness(1), .CornerRadius = New CornerRadius(10)}
            Dim stapel As New StackPanel() With {.Spacing = 2}
            stapel.Children.Add(New TextBlock() With {.Text = "Volgende", .FontSize = 12, .Foreground = Thema.Borstel("#5F6773")})
            stapel.Children.Add(New TextBlock() With {.Text = naar.Titel & "  →", .FontSize = 16, .FontWeight = FontWeight.SemiBold, .Foreground = Thema.Borstel("#0A72C2")})
            knop.Content = stapel
            ' The button captures naar, so clicking it opens the following manual through this
            ' same method, which also moves the highlight in the list.
            AddHandler knop.Click, Sub(s, e) Toon(naar.Sleutel)
            artikel.Children.Add(knop)
        End If

        _inhoud.Content = artikel
        ' Each newly opened article starts at the top instead of keeping the scroll position of
        ' the previous one.
        _inhoud.Offset = New Vector(0, 0)

        ' Op deze pagina: een knop per sectie die ernaartoe scrollt
        _secties = w.Secties.ToList()
        _opPagina.Children.Clear()
        For Each sectie In w.Secties
            Dim doel = sectie.Item2
            Dim link As New Button() With {.Content = New TextBlock() With {.Text = sectie.Item1, .TextWrapping = TextWrapping.Wrap, .FontSize = 13, .Foreground = Thema.Borstel("#4A5560")}, .Background = Thema.Borstel("#00FFFFFF"), .BorderThickness = New Thickness(2, 0, 0, 0), .BorderBrush = Thema.Borstel("#E3E7EC"), .Padding = New Thickness(10, 4), .HorizontalAlignment = HorizontalAlignment.Stretch, .CornerRadius = New CornerRadius(0)}
            ' Each link captures its own heading control and scrolls immediately with NaarBoven,
            ' because by the time a user clicks, the article has already been laid out.
            AddHandler link.Click, Sub(s, e) NaarBoven(doel)
            _opPagina.Children.Add(link)
        Next
    End Sub

End Class
