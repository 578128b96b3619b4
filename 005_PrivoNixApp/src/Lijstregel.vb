' Builds Avalonia list-row controls for lists and detail views. IcoonVan turns a document kind
' into an icon name that can be handed to Maak. Maak places icon, title, optional subtitle,
' optional badge and a right-aligned amount in a four-column grid inside a rounded border, adding
' hover and click behaviour only when a callback is given. Aandacht shows attention points as
' coloured chips in a wrapping panel, each clickable when it carries an action.
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Input
Imports Avalonia.Layout
Imports Avalonia.Media

Public Module Lijstregel
    ''' <summary>Icoonnaam voor een soort.</summary>
    Public Function IcoonVan(soort As String) As String
        ' Kinds not listed fall back to "dossier"; for example "Creditnota" yields "factuur" and
        ' "Verkoopofferte" yields "offerte".
        Select Case soort
            Case "Factuur", "Creditnota", "Aankoopfactuur", "Aankoop-creditnota"
                Return "factuur"
            Case "Leveringsbon" : Return "leveringsbon"
            Case "Werkbon" : Return "werkbon"
            Case "Offerte", "Verkoopofferte" : Return "offerte"
            Case "Project" : Return "project"
            Case "Bestelbon" : Return "bestelbon"
            Case "Klantbestelling", "Orderbevestiging" : Return "orderbevestiging"
            Case Else : Return "dossier"
        End Select
    End Function

    ''' <summary>De standaard-lijstregel (lichte hover + klik-gedrag).</summary>
    Public Function Maak(icoon As String, titel As String, onder As String, badge As String, bedrag As String, Optional klik As Action = Nothing) As Control
        ' The star column gives the title block whatever width remains, so long titles are cut
        ' with an ellipsis instead of pushing the badge and amount away.
        Dim regel As New Grid With {.ColumnDefinitions = New ColumnDefinitions("Auto,*,Auto,Auto"), .Background = Brushes.Transparent, .Margin = New Thickness(0, 0, 0, 2)}
        Dim iconbox As New Border With {.Width = 30, .Height = 30, .CornerRadius = New CornerRadius(8), .Background = Thema.Borstel("#F1F4F7"), .Margin = New Thickness(0, 0, 12, 0), .VerticalAlignment = VerticalAlignment.Center}
        iconbox.Child = Iconen.Maak(icoon, 15, "#5B6570") : iconbox.Child.HorizontalAlignment = HorizontalAlignment.Center : iconbox.Child.VerticalAlignment = VerticalAlignment.Center
        regel.Children.Add(iconbox)
        Dim midden As New StackPanel With {.VerticalAlignment = VerticalAlignment.Center}
        midden.Children.Add(New TextBlock With {.Text = titel, .FontSize = 13, .FontWeight = FontWeight.SemiBold, .TextTrimming = TextTrimming.CharacterEllipsis})
        ' The subtitle is added only when non-empty, so a title-only row stays vertically centred.
        If onder <> "" Then midden.Children.Add(New TextBlock With {.Text = onder, .FontSize = 11.5, .TextTrimming = TextTrimming.CharacterEllipsis, .Foreground = Thema.Borstel("#5F6773")})
        Grid.SetColumn(midden, 1) : regel.Children.Add(midden)
        ' On a single-line If, every statement after Then is conditional, so without a badge
        ' column 2 stays empty and its Auto width collapses.
        If badge <> "" Then Dim b = Kaart.Badge(badge) : b.Margin = New Thickness(10, 0, 0, 0) : Grid.SetColumn(b, 2) : regel.Children.Add(b)
        ' MinWidth 90 keeps amounts aligned in one right-hand column across rows with shorter
        ' values.
        Dim bed As TextBlock = New TextBlock With {.Text = bedrag, .FontSize = 13, .FontWeight = FontWeight.SemiBold, .MinWidth = 90, .TextAlignment = TextAlignment.Right, .VerticalAlignment = VerticalAlignment.Center, .Margin = New Thickness(12, 0, 0, 0)}
        Grid.SetColumn(bed, 3) : regel.Children.Add(bed)
        ' A transparent brush, unlike no background, lets the whole padded row receive pointer
        ' events.
        Dim rij As New Border With {.Child = regel, .Padding = New Thickness(8, 6), .CornerRadius = New CornerRadius(8), .Background = Brushes.Transparent}
        If klik IsNot Nothing Then
            rij.Cursor = New Cursor(StandardCursorType.Hand)
            AddHandler rij.PointerEntered, Sub() rij.Background = Thema.Borstel("#F5F8FB")
            AddHandler rij.PointerExited, Sub() rij.Background = Brushes.Transparent
            ' The callback runs on press, for any pointer button.
            AddHandler rij.PointerPressed, Sub() klik()
        End If
        Return rij
    End Function

    ''' <summary>Een rij van aandacht-punt-chips voor een detailvenster.</summary>
    Public Function Aandacht(punten As IEnumerable(Of (tekst As String, niveau As String, klik As Action))) As Control
        Dim rij As New WrapPanel With {.Orientation = Orientation.Horizontal}
        For Each p In punten
            ' "rood" gives red and "oranje" orange; any other level, including "groen", gives
            ' green.
            Dim kleuren As (bg As String, fg As String) = If(p.niveau = "rood", ("#FCE3E3", "#C53030"), If(p.niveau = "oranje", ("#FDF4E3", "#B7791F"), ("#F0F8E4", "#4E7A0F")))
            ' Green chips get a check mark prefix and all others a bullet; the text is passed
            ' through VertaalFuncties.Vt first.
            Dim chip As New Border With {.Background = Thema.Borstel(kleuren.bg), .CornerRadius = New CornerRadius(16), .Padding = New Thickness(12, 6), .Margin = New Thickness(0, 0, 8, 8),
                .Child = New TextBlock With {.Text = (If(p.niveau = "groen", "✓  ", "●  ")) & VertaalFuncties.Vt(p.tekst), .FontSize = 12.5, .FontWeight = FontWeight.SemiBold, .Foreground = Thema.Borstel(kleuren.fg)}}
            If p.klik IsNot Nothing Then
                chip.Cursor = New Cursor(StandardCursorType.Hand)
                Dim k = p.klik
                AddHandler chip.PointerPressed, Sub() k()
            End If
            rij.Children.Add(chip)
        Next
        Return rij
    End Function
End Module
