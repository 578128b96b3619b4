' Builds the main window's whole visual tree in code instead of markup. After the XAML load, a
' sidebar, a top bar, a content host and two overlay layers are created and nested under one root
' panel. Theme brushes are attached through dynamic resource keys. Controls that need lookup by
' name go into a single NameScope, which is attached to the window and completed only after the
' last registration. Most top-bar controls start hidden and empty, and their content, text and
' visibility are left to whatever later resolves them by name.
Imports Avalonia
Imports Avalonia.Animation
Imports Avalonia.Controls
Imports Avalonia.Controls.Presenters
Imports Avalonia.Controls.Primitives
Imports Avalonia.Controls.Shapes
Imports Avalonia.Data.Converters
Imports Avalonia.Input
Imports Avalonia.Layout
Imports Avalonia.Markup.Xaml.MarkupExtensions
Imports Avalonia.Media
Imports Avalonia.Media.Immutable
Imports Avalonia.Platform
Imports Avalonia.Styling
Imports Avalonia.Threading
Imports PrivoNix.Contract
Imports PrivoNix.Data
Imports System.Net.Mail
Imports System.Text.Json

Partial Public Class MainWindow

    ''' <summary>
    ''' Binds the property to a DynamicResourceExtension rather than reading the resource once. The
    ''' value is therefore looked up through the element's resource chain and follows later changes
    ''' to the resource under that key, such as a theme switch.
    ''' </summary>
    Private Shared Sub BindResource(target As AvaloniaObject, prop As AvaloniaProperty, key As String)
        AvaloniaObjectExtensions.Bind(target, prop, New DynamicResourceExtension(key))
    End Sub

    ''' <summary>Loads MainWindow.axaml (the window itself) and builds its content.</summary>
    Private Shared Sub InitializeXaml(venster As MainWindow)
        ' The XAML load must come first. Title, size and Content set by BuildWindowContent
        ' afterwards then overwrite anything the markup assigned to the same properties.
        Avalonia.Markup.Xaml.AvaloniaXamlLoader.Load(venster)
        venster.BuildWindowContent()
    End Sub

    Private Sub BuildWindowContent()
        ' Controls built in code are not registered by setting .Name alone. Each one that must be
        ' found by name is added to this scope explicitly, under the same string as its Name.
        Dim scope As New NameScope()

        ' These assignments run after the XAML load, so they win over window properties set in
        ' MainWindow.axaml. MinWidth/MinHeight stop the sidebar plus top bar from being squeezed
        ' below a usable size.
        Title = "TALTENIX"
        Width = 1360
        Height = 860
        MinWidth = 1000
        MinHeight = 620
        ' The window's Background is inherited from TemplatedControl, so the same property is
        ' bound here through the resource key.
        BindResource(Me, TemplatedControl.BackgroundProperty, "PageBg")
        ' The asset must be packed as an Avalonia resource in the PrivoNix assembly. If it is
        ' missing, opening it fails while the window is being built.
        Icon = New WindowIcon(AssetLoader.Open(New Uri("avares://PrivoNix/Assets/app.ico")))
        WindowStartupLocation = Avalonia.Controls.WindowStartupLocation.CenterScreen

        ' Every child of this Panel shares one cell, and later children are drawn on top. The
        ' layout grid is added first, and the chat popups and dialog layer are added last, so they
        ' float above it.
        Dim root As New Panel()
        Content = root

        ' The Auto column takes the sidebar's natural width, roughly the 214-wide menu plus its
        ' 12+12 margins and the 1-pixel right border. The star column gives the rest to the main
        ' area.
        Dim layoutGrid As New Grid() With {.ColumnDefinitions = New ColumnDefinitions("Auto,*")}
        root.Children.Add(layoutGrid)

        ' Sidebar
        Dim sidebar As New Border() With {.BorderThickness = New Thickness(0, 0, 1, 0)}
        Grid.SetColumn(sidebar, 0)
        BindResource(sidebar, Border.BackgroundProperty, "SidebarBg")
        BindResource(sidebar, Border.BorderBrushProperty, "Line")
        layoutGrid.Children.Add(sidebar)

        ' Logo (Auto), menu (*) and footer (Auto) rows keep the logo at the top and the footer at
        ' the bottom. Only the middle row shrinks and scrolls when the window is short.
        Dim sidebarGrid As New Grid() With {.RowDefinitions = New RowDefinitions("Auto,*,Auto")}
        sidebar.Child = sidebarGrid

        Dim logoPanel As New StackPanel() With {
            .Orientation = Orientation.Horizontal,
            .Spacing = 10,
            .Margin = New Thickness(22, 22, 18, 24)
        }
        Grid.SetRow(logoPanel, 0)
        sidebarGrid.Children.Add(logoPanel)

        ' A narrow rounded colour strip beside the title. Its corner radius of 3 is half of its
        ' width of 6, so both ends are fully round.
        Dim logoBar As New Border() With {
            .Width = 6,
            .Height = 34,
            .CornerRadius = New CornerRadius(3, 3, 3, 3)
        }
        BindResource(logoBar, Border.BackgroundProperty, "AppGreen")
        logoPanel.Children.Add(logoBar)

        Dim logoText As New StackPanel() With {.VerticalAlignment = VerticalAlignment.Center}
        logoPanel.Children.Add(logoText)

        Dim logoTitle As New TextBlock() With {
            .Text = "TALTENIX",
            .FontSize = 16,
            .FontWeight = FontWeight.Bold
        }
        BindResource(logoTitle, TextBlock.ForegroundProperty, "AppBlue")
        logoText.Children.Add(logoTitle)

        Dim logoSubtitle As New TextBlock() With {
            .Text = "ERP",
            .FontSize = 11,
            .FontWeight = FontWeight.SemiBold
        }
        BindResource(logoSubtitle, TextBlock.ForegroundProperty, "Muted")
        logoText.Children.Add(logoSubtitle)

        ' Horizontal scrolling is disabled, so the menu is measured against the sidebar width
        ' rather than infinite width. Vertical scrolling appears only when the entries overflow.
        Dim menuScroller As New ScrollViewer() With {
            .HorizontalScrollBarVisibility = ScrollBarVisibility.Disabled,
            .VerticalScrollBarVisibility = ScrollBarVisibility.Auto
        }
        Grid.SetRow(menuScroller, 1)
        sidebarGrid.Children.Add(menuScroller)

        ' Nothing is added to this panel here. It is only registered under "Menu" so it can be
        ' filled by name.
        Dim menuPanel As New StackPanel() With {
            .Name = "Menu",
            .Width = 214,
            .Spacing = 1,
            .Margin = New Thickness(12, 0, 12, 0)
        }
        scope.Register("Menu", menuPanel)
        menuScroller.Content = menuPanel

        Dim sidebarFooter As New StackPanel() With {
            .Spacing = 1,
            .Margin = New Thickness(12, 6, 12, 0)
        }
        Grid.SetRow(sidebarFooter, 2)
        sidebarGrid.Children.Add(sidebarFooter)

        Dim footerLine As New Border() With {
            .Height = 1,
            .Margin = New Thickness(8, 0, 8, 6)
        }
        BindResource(footerLine, Border.BackgroundProperty, "Line")
        sidebarFooter.Children.Add(footerLine)

        ' Shares the MenuButton style class with menu entries but sits in the fixed footer, so it
        ' stays visible when the menu scrolls. The Tag is set to "Instellingen" here but is not
        ' read anywhere in this method.
        Dim btnInstellingen As New Button() With {
            .Name = "BtnInstellingen",
            .Tag = "Instellingen"
        }
        btnInstellingen.Classes.Add("MenuButton")
        scope.Register("BtnInstellingen", btnInstellingen)
        sidebarFooter.Children.Add(btnInstellingen)

        Dim instellingenContent As New StackPanel() With {
            .Orientation = Orientation.Horizontal,
            .Spacing = 12
        }
        btnInstellingen.Content = instellingenContent

        ' Left empty here. Its icon content is meant to be set later through the name
        ' IcoonInstellingen.
        Dim icoonInstellingen As New ContentControl() With {.Name = "IcoonInstellingen"}
        scope.Register("IcoonInstellingen", icoonInstellingen)
        instellingenContent.Children.Add(icoonInstellingen)

        instellingenContent.Children.Add(New TextBlock() With {
            .Text = "Instellingen",
            .VerticalAlignment = VerticalAlignment.Center
        })

        ' The fixed width of 190 with wrapping forces the note onto several lines of 15 units
        ' each, instead of widening the sidebar's Auto column.
        Dim footerNote As New TextBlock() With {
            .FontSize = 11,
            .LineHeight = 15,
            .Margin = New Thickness(10, 8, 0, 16),
            .TextWrapping = TextWrapping.Wrap,
            .Width = 190,
            .Text = "Werkt naast TALTENIX. Wat hier nog niet kan, doe je in TALTENIX."
        }
        BindResource(footerNote, TextBlock.ForegroundProperty, "Muted")
        sidebarFooter.Children.Add(footerNote)

        ' Main area
        Dim mainGrid As New Grid() With {.RowDefinitions = New RowDefinitions("Auto,*")}
        Grid.SetColumn(mainGrid, 1)
        layoutGrid.Children.Add(mainGrid)

        Dim topBar As New Border() With {
            .BorderThickness = New Thickness(0, 0, 0, 1),
            .Padding = New Thickness(28, 10, 28, 10)
        }
        Grid.SetRow(topBar, 0)
        BindResource(topBar, Border.BackgroundProperty, "AppWhite")
        BindResource(topBar, Border.BorderBrushProperty, "Line")
        mainGrid.Children.Add(topBar)

        ' Column use: 0 source label and back/forward buttons, 1 search box (the only star column,
        ' so it absorbs spare width), 2 tool buttons, 3 update, 4 chat, 5 language and user, 6
        ' sign-out. Hidden controls take no space, so their Auto columns collapse to zero.
        Dim topGrid As New Grid() With {
            .ColumnDefinitions = New ColumnDefinitions("Auto,*,Auto,Auto,Auto,Auto,Auto"),
            .MinHeight = 32
        }
        topBar.Child = topGrid

        ' No column is set, so this panel stays in column 0 by default.
        Dim sourcePanel As New StackPanel() With {
            .Orientation = Orientation.Horizontal,
            .VerticalAlignment = VerticalAlignment.Center
        }
        topGrid.Children.Add(sourcePanel)

        Dim bronLabel As New Border() With {
            .Name = "BronLabel",
            .BorderThickness = New Thickness(1, 1, 1, 1),
            .CornerRadius = New CornerRadius(12, 12, 12, 12),
            .Padding = New Thickness(10, 3, 10, 3),
            .VerticalAlignment = VerticalAlignment.Center
        }
        scope.Register("BronLabel", bronLabel)
        BindResource(bronLabel, Border.BackgroundProperty, "SurfaceSoft")
        BindResource(bronLabel, Border.BorderBrushProperty, "Line")
        sourcePanel.Children.Add(bronLabel)

        Dim bronContent As New StackPanel() With {
            .Orientation = Orientation.Horizontal,
            .Spacing = 7
        }
        bronLabel.Child = bronContent

        ' A small status dot inside the source label. Its fill comes from the theme key AppGreen.
        Dim bronStip As New Ellipse() With {
            .Name = "BronStip",
            .Width = 7,
            .Height = 7,
            .VerticalAlignment = VerticalAlignment.Center
        }
        scope.Register("BronStip", bronStip)
        BindResource(bronStip, Shape.FillProperty, "AppGreen")
        bronContent.Children.Add(bronStip)

        ' Shows a dash until real text is assigned through the name TxtBron.
        Dim txtBron As New TextBlock() With {
            .Name = "TxtBron",
            .Text = "—",
            .FontSize = 12,
            .FontWeight = FontWeight.SemiBold,
            .VerticalAlignment = VerticalAlignment.Center
        }
        scope.Register("TxtBron", txtBron)
        BindResource(txtBron, TextBlock.ForegroundProperty, "AppGrayText")
        bronContent.Children.Add(txtBron)

        ' Back and forward start hidden. The tooltip texts name Alt+arrow shortcuts, but no key
        ' handling is attached in this method.
        Dim btnNavTerug As New Button() With {
            .Name = "BtnNavTerug",
            .IsVisible = False,
            .Content = "←",
            .FontSize = 17,
            .Padding = New Thickness(9, 2, 9, 2),
            .Margin = New Thickness(14, 0, 0, 0),
            .VerticalAlignment = VerticalAlignment.Center
        }
        btnNavTerug.Classes.Add("Ghost")
        ToolTip.SetTip(btnNavTerug, "Terug naar het vorige scherm of de lijst (Alt+←)")
        scope.Register("BtnNavTerug", btnNavTerug)
        sourcePanel.Children.Add(btnNavTerug)

        Dim btnNavVooruit As New Button() With {
            .Name = "BtnNavVooruit",
            .IsVisible = False,
            .Content = "→",
            .FontSize = 17,
            .Padding = New Thickness(9, 2, 9, 2),
            .VerticalAlignment = VerticalAlignment.Center
        }
        btnNavVooruit.Classes.Add("Ghost")
        ' A disabled control normally shows no tooltip. This keeps the forward tip visible while
        ' the button is greyed out.
        ToolTip.SetShowOnDisabled(btnNavVooruit, True)
        ToolTip.SetTip(btnNavVooruit, "Weer vooruit naar het scherm waar je net vandaan kwam (Alt+→)")
        ' The selector targets the template part named PART_ContentPresenter inside a Button in
        ' the :disabled pseudo-class. Background 0x00FFFFFF has alpha 0 and is fully transparent,
        ' and opacity 0.35 dims the arrow. The style is added to this button's own Styles, so no
        ' other button is affected.
        Dim disabledStyle As New Style(Function(x) x.OfType(Of Button)().[Class](":disabled").Template().OfType(Of ContentPresenter)().Name("PART_ContentPresenter"))
        disabledStyle.Setters.Add(New Setter(ContentPresenter.BackgroundProperty, New ImmutableSolidColorBrush(&HFFFFFFUI)))
        disabledStyle.Setters.Add(New Setter(Visual.OpacityProperty, 0.35))
        btnNavVooruit.Styles.Add(disabledStyle)
        scope.Register("BtnNavVooruit", btnNavVooruit)
        sourcePanel.Children.Add(btnNavVooruit)

        ' Sits in the star column. It stretches with the window but is clamped between 140 and 560
        ' wide, with 16 units of space on each side.
        Dim appZoeker As New ZoekVak() With {
            .Name = "AppZoeker",
            .MinWidth = 140,
            .MaxWidth = 560,
            .Margin = New Thickness(16, 0, 16, 0),
            .IsVisible = False
        }
        Grid.SetColumn(appZoeker, 1)
        scope.Register("AppZoeker", appZoeker)
        topGrid.Children.Add(appZoeker)

        Dim toolPanel As New StackPanel() With {.Orientation = Orientation.Horizontal}
        Grid.SetColumn(toolPanel, 2)
        topGrid.Children.Add(toolPanel)

        ' The favourites and new-window buttons get no content here. Like most of the top bar they
        ' start hidden until code that looks them up by name fills and shows them.
        Dim btnFavorieten As New Button() With {
            .Name = "BtnFavorieten",
            .IsVisible = False,
            .Padding = New Thickness(8, 4, 8, 4),
            .Margin = New Thickness(0, 0, 2, 0),
            .VerticalAlignment = VerticalAlignment.Center,
            .FontSize = 18
        }
        btnFavorieten.Classes.Add("Ghost")
        scope.Register("BtnFavorieten", btnFavorieten)
        toolPanel.Children.Add(btnFavorieten)

        Dim btnVenster As New Button() With {
            .Name = "BtnVenster",
            .IsVisible = False,
            .Padding = New Thickness(9, 6, 9, 6),
            .Margin = New Thickness(0, 0, 4, 0),
            .VerticalAlignment = VerticalAlignment.Center,
            .FontSize = 15
        }
        btnVenster.Classes.Add("Ghost")
        ToolTip.SetTip(btnVenster, "Een tweede venster openen (Ctrl+Shift+N), bv. voor de klantenfiche terwijl je aan een offerte werkt. In de zoekbalk opent Ctrl+Enter of Ctrl+klik een resultaat meteen in een nieuw venster.")
        scope.Register("BtnVenster", btnVenster)
        toolPanel.Children.Add(btnVenster)

        Dim btnHulp As New Button() With {
            .Name = "BtnHulp",
            .Content = "?  Hulp",
            .IsVisible = False,
            .Padding = New Thickness(12, 0, 12, 0),
            .Margin = New Thickness(0, 0, 8, 0),
            .VerticalAlignment = VerticalAlignment.Center,
            .FontSize = 13
        }
        btnHulp.Classes.Add("Ghost")
        ToolTip.SetTip(btnHulp, "De handleiding bij dit scherm")
        scope.Register("BtnHulp", btnHulp)
        toolPanel.Children.Add(btnHulp)

        Dim btnUpdate As New Button() With {
            .Name = "BtnUpdate",
            .IsVisible = False,
            .Padding = New Thickness(14, 0, 14, 0),
            .Margin = New Thickness(0, 0, 12, 0),
            .VerticalAlignment = VerticalAlignment.Center
        }
        ' Uses the Primary class to stand apart from the surrounding Ghost buttons. Its own column
        ' keeps it between the tool buttons and chat.
        Grid.SetColumn(btnUpdate, 3)
        btnUpdate.Classes.Add("Primary")
        scope.Register("BtnUpdate", btnUpdate)
        topGrid.Children.Add(btnUpdate)

        Dim btnChat As New Button() With {
            .Name = "BtnChat",
            .IsVisible = False,
            .Padding = New Thickness(10, 4, 10, 4),
            .Margin = New Thickness(0, 0, 10, 0),
            .VerticalAlignment = VerticalAlignment.Center
        }
        Grid.SetColumn(btnChat, 4)
        btnChat.Classes.Add("Ghost")
        ToolTip.SetTip(btnChat, "Chat met je collega's")
        scope.Register("BtnChat", btnChat)
        topGrid.Children.Add(btnChat)

        ' A plain Panel stacks the icon and the counter badge in one cell, so the badge can
        ' overlap the icon.
        Dim chatContent As New Panel()
        btnChat.Content = chatContent

        Dim icoonChat As New ContentControl() With {
            .Name = "IcoonChat",
            .Margin = New Thickness(0, 2, 6, 0)
        }
        scope.Register("IcoonChat", icoonChat)
        chatContent.Children.Add(icoonChat)

        ' The unread badge is pinned top-right, and its negative margins push it 6 units past the
        ' icon's corner. With height 18 and corner radius 9 the ends are semicircles. MinWidth 18
        ' keeps it a circle for one character, and the 5-unit side padding lets it grow into a
        ' pill for longer text. Its fixed brush does not follow the theme resources.
        Dim chatTeller As New Border() With {
            .Name = "ChatTeller",
            .IsVisible = False,
            .Background = New ImmutableSolidColorBrush(&HFFE53E3EUI),
            .CornerRadius = New CornerRadius(9, 9, 9, 9),
            .MinWidth = 18,
            .Height = 18,
            .Padding = New Thickness(5, 0, 5, 0),
            .HorizontalAlignment = HorizontalAlignment.Right,
            .VerticalAlignment = VerticalAlignment.Top,
            .Margin = New Thickness(0, -6, -6, 0)
        }
        scope.Register("ChatTeller", chatTeller)
        chatContent.Children.Add(chatTeller)

        ' UInteger.MaxValue sets every ARGB byte to FF, giving opaque white text on the badge.
        Dim chatTellerTekst As New TextBlock() With {
            .Name = "ChatTellerTekst",
            .FontSize = 11,
            .FontWeight = FontWeight.Bold,
            .Foreground = New ImmutableSolidColorBrush(UInteger.MaxValue),
            .HorizontalAlignment = HorizontalAlignment.Center,
            .VerticalAlignment = VerticalAlignment.Center
        }
        scope.Register("ChatTellerTekst", chatTellerTekst)
        chatTeller.Child = chatTellerTekst

        Dim userPanel As New StackPanel() With {
            .Orientation = Orientation.Horizontal,
            .VerticalAlignment = VerticalAlignment.Center
        }
        Grid.SetColumn(userPanel, 5)
        topGrid.Children.Add(userPanel)

        ' A bordered group holding the NL/FR switch, hidden by default. MinWidth 0 on both buttons
        ' lets them shrink to the width of their two-letter labels.
        Dim taalKeuze As New Border() With {
            .Name = "TaalKeuze",
            .IsVisible = False,
            .BorderThickness = New Thickness(1, 1, 1, 1),
            .CornerRadius = New CornerRadius(6, 6, 6, 6),
            .Margin = New Thickness(0, 0, 12, 0),
            .VerticalAlignment = VerticalAlignment.Center
        }
        scope.Register("TaalKeuze", taalKeuze)
        BindResource(taalKeuze, Border.BorderBrushProperty, "GridLijn")
        userPanel.Children.Add(taalKeuze)

        Dim taalPanel As New StackPanel() With {.Orientation = Orientation.Horizontal}
        taalKeuze.Child = taalPanel

        Dim btnTaalNl As New Button() With {
            .Name = "BtnTaalNl",
            .Content = "NL",
            .Padding = New Thickness(8, 3, 8, 3),
            .MinWidth = 0,
            .FontSize = 12
        }
        btnTaalNl.Classes.Add("Ghost")
        scope.Register("BtnTaalNl", btnTaalNl)
        taalPanel.Children.Add(btnTaalNl)

        Dim btnTaalFr As New Button() With {
            .Name = "BtnTaalFr",
            .Content = "FR",
            .Padding = New Thickness(8, 3, 8, 3),
            .MinWidth = 0,
            .FontSize = 12
        }
        btnTaalFr.Classes.Add("Ghost")
        scope.Register("BtnTaalFr", btnTaalFr)
        taalPanel.Children.Add(btnTaalFr)

        ' Starts with no text. The Muted class styles it, while the other Muted uses here bind the
        ' resource key directly.
        Dim txtGebruiker As New TextBlock() With {
            .Name = "TxtGebruiker",
            .VerticalAlignment = VerticalAlignment.Center,
            .Margin = New Thickness(0, 0, 12, 0)
        }
        txtGebruiker.Classes.Add("Muted")
        scope.Register("TxtGebruiker", txtGebruiker)
        userPanel.Children.Add(txtGebruiker)

        Dim btnAfmelden As New Button() With {
            .Name = "BtnAfmelden",
            .Content = "Afmelden",
            .IsVisible = False,
            .Padding = New Thickness(14, 0, 14, 0),
            .VerticalAlignment = VerticalAlignment.Center
        }
        Grid.SetColumn(btnAfmelden, 6)
        btnAfmelden.Classes.Add("Secondary")
        scope.Register("BtnAfmelden", btnAfmelden)
        topGrid.Children.Add(btnAfmelden)

        ' Assigning new Content cross-fades from the old page over 120 ms. The stretch alignments
        ' make each page fill the whole area below the top bar instead of centering at its natural
        ' size.
        Dim inhoud As New TransitioningContentControl() With {
            .Name = "Inhoud",
            .Margin = New Thickness(28, 22, 28, 20),
            .HorizontalContentAlignment = HorizontalAlignment.Stretch,
            .VerticalContentAlignment = VerticalAlignment.Stretch,
            .PageTransition = New CrossFade() With {.Duration = TimeSpan.FromMilliseconds(120)}
        }
        Grid.SetRow(inhoud, 1)
        scope.Register("Inhoud", inhoud)
        mainGrid.Children.Add(inhoud)

        ' Overlays
        Dim chatPopups As New StackPanel() With {
            .Name = "ChatPopups",
            .HorizontalAlignment = HorizontalAlignment.Right,
            .VerticalAlignment = VerticalAlignment.Bottom,
            .Margin = New Thickness(0, 0, 28, 92),
            .Spacing = 10
        }
        scope.Register("ChatPopups", chatPopups)
        root.Children.Add(chatPopups)

        ' A full-window backdrop, added last so it covers everything, chat popups included. Alpha
        ' 0x66 (102 of 255) makes it partly see-through black. Its non-null background makes it
        ' hit-testable across the whole window, so while visible it catches pointer input meant
        ' for the controls beneath.
        Dim dialoogLaag As New Grid() With {
            .Name = "DialoogLaag",
            .IsVisible = False,
            .Background = New ImmutableSolidColorBrush(&H66000000UI)
        }
        scope.Register("DialoogLaag", dialoogLaag)
        root.Children.Add(dialoogLaag)

        ' The scope is attached to the window before Complete. After Complete a NameScope rejects
        ' further registrations, so every Register call above must come before this line.
        NameScope.SetNameScope(Me, scope)
        scope.Complete()
    End Sub

End Class
