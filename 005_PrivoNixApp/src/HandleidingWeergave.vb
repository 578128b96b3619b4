' Turns a manual's Markdown text into an Avalonia control tree for the manual browser. Maak walks
' the lines once with a single index, picks a block kind from each line's leading characters, and
' consumes every line of that block. It then hands those lines to a builder (Kop2, Codeblok, Stap,
' Punten, Kader, Tabel, Afbeelding), and all of these format running text through Tekst. Along the
' way it fills Titel, Inleiding, Secties and Labels on the instance, so those hold data only after
' Maak has run. Screenshots are loaded through Handleidingen.Afbeelding and open in a separate
' window when clicked.
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Controls.Documents
Imports Avalonia.Controls.Primitives
Imports Avalonia.Input
Imports Avalonia.Layout
Imports Avalonia.Media
Imports Avalonia.Media.Imaging
Imports System.Text.RegularExpressions

''' <summary>
''' Zet de uit <see cref="Handleidingen"/> opgehaalde Markdown-tekst om in
''' een rustig, typografisch verzorgd <see cref="Control"/> voor de
''' handleidingenbrowser: een artikeltitel, een korte inleiding en daaronder
''' genummerde stappen met hun screenshots. <see cref="Secties"/> bevat per
''' "## "-kop een ankerlink (titel + bouwstuk) zodat de browser een
''' inhoudsopgave kan opbouwen; een "@label:..."-regel wordt niet getoond maar
''' verzamelt de zoektermen (<see cref="Labels"/>).
''' </summary>
Public Class HandleidingWeergave

    ''' <summary>Elke "## "-kop, in dezelfde volgorde als in het bouwstuk verschenen.</summary>
    Public ReadOnly Property Secties As New List(Of (Titel As String, Bouwstuk As Control))

    ''' <summary>De artikel-titel (de "# "-kop). Leeg tot <see cref="Maak"/> gerund is.</summary>
    Public Property Titel As String = ""

    ''' <summary>De eerste alinea direct na de titel, nog zonder "## ".</summary>
    Public Property Inleiding As String = ""

    ''' <summary>De "@label"-regels uit de Markdown, voor het zoekveld.</summary>
    Public ReadOnly Property Labels As New List(Of String)

    ''' <summary>
    ''' Hex colours for body text, secondary text and accent; every use passes them through
    ''' Thema.Borstel to get a brush.
    ''' </summary>
    Private Shared ReadOnly Ink As String = "#1F2933"
    Private Shared ReadOnly Grijs As String = "#5B6570"
    Private Shared ReadOnly Blauw As String = "#0A72C2"

    ''' <summary>Zet <paramref name="markdown"/> om in een kolom met koppen, alinea's,
    ''' stappen, lijsten, kaders, tabellen, codeblokken en screenshots, en vult
    ''' daarbij Titel, Inleiding, Secties en Labels.</summary>
    Public Function Maak(markdown As String) As Control
        ' Every rendered block becomes one child of this panel in document order; Titel and
        ' Inleiding are stored in properties and never added to it. Secties and Labels are not
        ' cleared here, so a second call on the same instance appends to them.
        Dim kolom As New StackPanel() With {.Spacing = 14}
        ' CRLF is normalised before splitting on LF, so no trailing carriage return is left to
        ' break exact comparisons such as regel = "---".
        Dim regels As String() = markdown.Replace(vbCrLf, vbLf).Split(vbLf(0))
        Dim i As Integer = 0
        Dim alleenInleiding As Boolean = False   ' direct na de "# "-titel: de volgende alinea is de inleiding

        ' Each branch must advance i; the block branches consume all of their lines before control
        ' returns to this loop.
        While i < regels.Length
            Dim regel = regels(i).Trim()

            If regel = "" Then
                i += 1

            ElseIf regel.StartsWith("@") Then
                ' Everything after the first colon is one label, e.g. "@label: printer, scanner"
                ' adds "printer, scanner" as a single entry; an @-line without a colon is dropped
                ' without effect.
                Dim dubbele = regel.IndexOf(":"c)
                If dubbele > 0 Then Labels.Add(regel.Substring(dubbele + 1).Trim())
                i += 1

            ElseIf regel.StartsWith("# ") Then
                Titel = regel.Substring(2).Trim()
                alleenInleiding = True
                i += 1

            ElseIf regel.StartsWith("## ") Then          ' artikel-sectie
                ' The same Kop2 instance goes into Secties and into the column, so a Secties entry
                ' points at the heading as it sits in the rendered panel.
                Dim kop = Kop2(regel.Substring(3).Trim())
                Secties.Add((regel.Substring(3).Trim(), kop))
                kolom.Children.Add(kop)
                alleenInleiding = False
                i += 1

            ElseIf regel.StartsWith("### ") OrElse regel.StartsWith("#### ") Then
                ' Level 3 and 4 headings are plain bold text without an anchor, so they never
                ' appear in Secties; five or more # characters fall through to the paragraph
                ' branch.
                kolom.Children.Add(New TextBlock() With {
                    .Text = regel.TrimStart("#"c).Trim(),
                    .FontSize = 15,
                    .FontWeight = FontWeight.SemiBold,
                    .Foreground = Thema.Borstel(Ink),
                    .Margin = New Thickness(0, 6, 0, 0)})
                i += 1

            ElseIf regel = "---" Then
                kolom.Children.Add(New Border() With {
                    .Height = 1,
                    .Background = Thema.Borstel("#E3E7EC"),
                    .Margin = New Thickness(0, 8)})
                i += 1

            ElseIf regel.StartsWith("```") Then       ' code-blok
                ' Text after the opening fence, such as a language name, is ignored; only TrimEnd
                ' is applied so indentation inside the code survives.
                Dim code As New List(Of String)()
                i += 1
                While i < regels.Length AndAlso Not regels(i).Trim().StartsWith("```")
                    code.Add(regels(i).TrimEnd())
                    i += 1
                End While
                ' Skips the closing fence; if the block is never closed, i is already past the end
                ' and the outer loop stops.
                i += 1
                kolom.Children.Add(Codeblok(code))
                alleenInleiding = False

            ElseIf Regex.IsMatch(regel, "^\d+\.\s") Then     ' genummerde stap
                Dim lijst As New StackPanel() With {.Spacing = 10}
                ' After the first step, an indented numbered line does not start a new step here,
                ' because the continuation loop below already takes lines with three leading
                ' spaces.
                While i < regels.Length AndAlso Regex.IsMatch(regels(i).Trim(), "^\d+\.\s") AndAlso (lijst.Children.Count = 0 OrElse Not regels(i).StartsWith(" "))
                    Dim match = Regex.Match(regels(i).Trim(), "^(\d+)\.\s+(.*)$")
                    ' The badge shows the number as written, so a list numbered "1." throughout
                    ' shows 1 on every step.
                    Dim delen As New List(Of String) From {match.Groups(2).Value}
                    i += 1
                    ' Continuation lines need three leading spaces. A blank line is kept as ""
                    ' only when the next line is indented again; Stap uses that empty part to
                    ' split bullet groups.
                    While i < regels.Length AndAlso (regels(i).StartsWith("   ") OrElse (regels(i).Trim() = "" AndAlso i + 1 < regels.Length AndAlso regels(i + 1).StartsWith("   ")))
                        delen.Add(regels(i).Trim())
                        i += 1
                    End While
                    lijst.Children.Add(Stap(match.Groups(1).Value, delen))
                    ' Skips one blank line between two unindented steps so they share one list.
                    ' With two blank lines, the line after the first blank is blank too, this loop
                    ' does not run, the outer condition fails, and the following steps start a new
                    ' list.
                    While i < regels.Length AndAlso regels(i).Trim() = "" AndAlso i + 1 < regels.Length AndAlso Regex.IsMatch(regels(i + 1).Trim(), "^\d+\.\s") AndAlso Not regels(i + 1).StartsWith(" ")
                        i += 1
                    End While
                End While
                kolom.Children.Add(lijst)
                alleenInleiding = False

            ElseIf regel.StartsWith("- ") Then         ' puntenlijst
                ' Bullet lines must be consecutive; a blank line ends the list, and Trim flattens
                ' any nesting indentation.
                Dim puntItems As New List(Of String)()
                While i < regels.Length AndAlso regels(i).Trim().StartsWith("- ")
                    puntItems.Add(regels(i).Trim().Substring(2))
                    i += 1
                End While
                kolom.Children.Add(Punten(puntItems))
                alleenInleiding = False

            ElseIf regel.StartsWith(">") Then          ' kader
                ' All consecutive > lines are joined with spaces into one callout paragraph, so
                ' line breaks inside a callout are lost.
                Dim alineas As New List(Of String)()
                While i < regels.Length AndAlso regels(i).Trim().StartsWith(">")
                    alineas.Add(regels(i).Trim().TrimStart(">"c).Trim())
                    i += 1
                End While
                kolom.Children.Add(Kader(String.Join(" ", alineas)))
                alleenInleiding = False

            ElseIf regel.StartsWith("|") Then         ' tabel
                Dim rijen As New List(Of String)()
                While i < regels.Length AndAlso regels(i).Trim().StartsWith("|")
                    rijen.Add(regels(i).Trim())
                    i += 1
                End While
                kolom.Children.Add(Tabel(rijen))
                alleenInleiding = False

            ElseIf regel.StartsWith("![") Then        ' screenshot
                ' An image must stand alone on its line; if the file cannot be loaded, nothing is
                ' added but the line is still consumed.
                Dim plaatje = Afbeelding(regel)
                If plaatje IsNot Nothing Then kolom.Children.Add(plaatje)
                i += 1

            Else       ' alinea (of samengevoegde doorlopende regels)
                Dim delen As New List(Of String)()
                ' Joins consecutive lines up to a blank line or any line IsBlokbegin recognises,
                ' so soft-wrapped text becomes one paragraph.
                While i < regels.Length AndAlso regels(i).Trim() <> "" AndAlso Not IsBlokbegin(regels(i).Trim())
                    delen.Add(regels(i).Trim())
                    i += 1
                End While
                ' Reached when the first line counts as a block start in IsBlokbegin but matched
                ' no branch above, such as "#####" or "#tag". Showing it as text and advancing i
                ' keeps the loop from revisiting the same line forever.
                If delen.Count = 0 Then delen.Add(regel.TrimStart("#"c).Trim()) : i += 1

                ' The first paragraph after the title goes to Inleiding instead of the column.
                ' Sections, code, steps, bullets, callouts and tables clear the flag first;
                ' ###-headings, rules, images and labels do not, so a paragraph after them can
                ' still become the introduction.
                If alleenInleiding Then
                    Inleiding = String.Join(" ", delen)
                    alleenInleiding = False
                Else
                    kolom.Children.Add(Tekst(String.Join(" ", delen)))
                End If
            End If
        End While

        Return kolom
    End Function

    ''' <summary>
    ''' Must stay in step with the branch tests in Maak. A paragraph stops at any line starting with
    ''' #, so every heading level and also "#tag" lines end it.
    ''' </summary>
    Private Shared Function IsBlokbegin(t As String) As Boolean
        Return t.StartsWith("#") OrElse t.StartsWith("- ") OrElse t.StartsWith(">") OrElse t.StartsWith("|") _
            OrElse t.StartsWith("![") OrElse t = "---" OrElse t.StartsWith("@") _
            OrElse t.StartsWith("```") OrElse Regex.IsMatch(t, "^\d+\.\s")
    End Function

    ' Het code-blok wordt zonder de backticks getoond in een lichtgrijs vak;
    ' regels breken niet af, er kan horizontaal gescrold worden.
    Private Shared Function Codeblok(codeRegels As List(Of String)) As Control
        Dim blok = New TextBlock() With {
            .Text = String.Join(vbLf, codeRegels),
            .FontFamily = New FontFamily("Cascadia Mono, Consolas, Courier New"),
            .FontSize = 12.5,
            .Foreground = Thema.Borstel(Ink),
            .TextWrapping = TextWrapping.NoWrap}
        ' Vertical scrolling is disabled, so the block takes the height of all its lines and only
        ' scrolls sideways.
        Return New Border() With {
            .Child = New ScrollViewer() With {.Content = blok, .HorizontalScrollBarVisibility = ScrollBarVisibility.Auto, .VerticalScrollBarVisibility = ScrollBarVisibility.Disabled},
            .Padding = New Thickness(14, 10),
            .CornerRadius = New CornerRadius(8),
            .Background = Thema.Borstel("#F4F6F8"),
            .BorderBrush = Thema.Borstel("#E3E7EC"),
            .BorderThickness = New Thickness(1)}
    End Function

    ' Sectiekop met een kort blauw streepje eronder.
    Private Shared Function Kop2(kopTekst As String) As Control
        ' This panel is the object stored in Secties; the 18-unit top margin separates sections.
        Dim kop As New StackPanel() With {.Spacing = 6, .Margin = New Thickness(0, 18, 0, 2)}
        kop.Children.Add(New TextBlock() With {
            .Text = kopTekst, .FontSize = 20, .FontWeight = FontWeight.Bold,
            .Foreground = Thema.Borstel(Ink), .TextWrapping = TextWrapping.Wrap})
        kop.Children.Add(New Border() With {.Height = 3, .Width = 44, .CornerRadius = New CornerRadius(2),
            .Background = Thema.Borstel(Blauw), .HorizontalAlignment = HorizontalAlignment.Left})
        Return kop
    End Function

    ' Tekst met eenvoudige opmaak: **vet**, *cursief* en `code`.
    Public Shared Function Tekst(inhoud As String, Optional grootte As Double = 14.5, Optional kleur As String = Nothing) As SelectableTextBlock
        ' Line height scales with the size: the default 14.5 gives 22.475. With no kleur given,
        ' the text uses Ink.
        Dim blok = New SelectableTextBlock() With {
            .TextWrapping = TextWrapping.Wrap,
            .FontSize = grootte,
            .LineHeight = grootte * 1.55,
            .Foreground = Thema.Borstel(If(kleur, Ink))}
        Dim stukken = New InlineCollection()
        ' The alternatives are tried left to right: bold, inline code, italic (not starting with a
        ' space or star), plain text without markers, then a lone * or ` so unpaired markers still
        ' show. For example "Klik **Opslaan** of `Ctrl+S`" yields "Klik ", bold "Opslaan", " of "
        ' and code "Ctrl+S".
        Dim treffers As MatchCollection = Regex.Matches(inhoud, "(\*\*[^*]+\*\*|`[^`]+`|\*[^*\s][^*]*\*|[^*`]+|\*|`)")
        For Each treffer As Match In treffers
            Dim deel As String = treffer.Value
            ' Bold is tested before italic because **x** also starts and ends with a star; a lone
            ' "*" fails every length check and is shown as-is.
            If deel.StartsWith("**") AndAlso deel.EndsWith("**") AndAlso deel.Length > 4 Then
                stukken.Add(New Documents.Run(deel.Substring(2, deel.Length - 4)) With {.FontWeight = FontWeight.SemiBold})
            ElseIf deel.StartsWith("*") AndAlso deel.EndsWith("*") AndAlso deel.Length > 2 Then
                stukken.Add(New Documents.Run(deel.Substring(1, deel.Length - 2)) With {.FontStyle = FontStyle.Italic})
            ElseIf deel.StartsWith("`") AndAlso deel.EndsWith("`") AndAlso deel.Length > 2 Then
                ' Inline code gets a space on each side inside its shaded background and is one
                ' point smaller than the surrounding text.
                stukken.Add(New Documents.Run(" " & deel.Substring(1, deel.Length - 2) & " ") With {
                    .FontFamily = New FontFamily("Cascadia Mono, Consolas, monospace"),
                    .FontSize = grootte - 1, .Background = Thema.Borstel("#EDF1F5")})
            Else
                stukken.Add(New Documents.Run(deel))
            End If
        Next
        blok.Inlines = stukken
        Return blok
    End Function

    ' Een stap: een blauwe cirkel met het nummer, daarnaast de eerste regel vet
    ' en de overige regels als tekst, puntenlijst, kader of screenshot.
    Private Function Stap(nummer As String, delen As List(Of String)) As Control
        ' A 30 by 30 border with corner radius 15 draws a circle.
        Dim badge = New Border() With {
            .Width = 30, .Height = 30, .CornerRadius = New CornerRadius(15),
            .Background = Thema.Borstel(Blauw), .VerticalAlignment = VerticalAlignment.Top,
            .Margin = New Thickness(0, 1, 14, 0),
            .Child = New TextBlock() With {.Text = nummer, .Foreground = Brushes.White,
                .FontWeight = FontWeight.Bold, .FontSize = 14,
                .HorizontalAlignment = HorizontalAlignment.Center, .VerticalAlignment = VerticalAlignment.Center}}
        Dim inhoud As New StackPanel() With {.Spacing = 8}
        ' The first part that is not a bullet clears eerst, even an image or callout. Only a text
        ' line in that first position becomes the bold step title; later text lines are grey.
        Dim eerst As Boolean = True
        Dim puntenBuffer As New List(Of String)()
        ' Consecutive bullet parts are buffered and emitted as one Punten list when a blank part,
        ' another kind of part, or the end of the step arrives. A copy is passed because the
        ' buffer is cleared and reused.
        Dim flushPunten = Sub()
                              If puntenBuffer.Count > 0 Then
                                  inhoud.Children.Add(Punten(New List(Of String)(puntenBuffer)))
                                  puntenBuffer.Clear()
                              End If
                          End Sub
        For Each deel In delen
            If deel = "" Then
                flushPunten()
            ElseIf deel.StartsWith("- ") Then
                puntenBuffer.Add(deel.Substring(2))
            Else
                flushPunten()
                If deel.StartsWith("![") Then
                    Dim plaatje = Afbeelding(deel)
                    If plaatje IsNot Nothing Then inhoud.Children.Add(plaatje)
                ElseIf deel.StartsWith(">") Then
                    ' Each > part inside a step is its own callout; unlike in Maak, consecutive >
                    ' lines are not merged here.
                    inhoud.Children.Add(Kader(deel.TrimStart(">"c).Trim()))
                ElseIf eerst Then
                    Dim kopregel = Tekst(deel, 15)
                    kopregel.FontWeight = FontWeight.SemiBold
                    inhoud.Children.Add(kopregel)
                Else
                    inhoud.Children.Add(Tekst(deel, 14.5, Grijs))
                End If
                eerst = False
            End If
        Next
        flushPunten()
        ' The Auto column takes the badge width plus its right margin; the step content fills the
        ' rest.
        Dim rij As New Grid() With {.ColumnDefinitions = New ColumnDefinitions("Auto,*")}
        rij.Children.Add(badge)
        Grid.SetColumn(inhoud, 1)
        rij.Children.Add(inhoud)
        Return New Border() With {
            .Child = rij, .Padding = New Thickness(18, 14),
            .CornerRadius = New CornerRadius(10),
            .Background = Thema.Borstel("#FFFFFF"),
            .BorderBrush = Thema.Borstel("#E3E7EC"), .BorderThickness = New Thickness(1)}
    End Function

    Private Shared Function Punten(lijst As List(Of String)) As Control
        Dim blok = New StackPanel() With {.Spacing = 6}
        For Each punt In lijst
            ' Fixed 18-unit bullet column; the 6-unit dot is pushed down 9 units so it sits beside
            ' the first text line rather than at the top edge.
            Dim regel = New Grid() With {.ColumnDefinitions = New ColumnDefinitions("18,*")}
            regel.Children.Add(New Border() With {
                .Width = 6, .Height = 6, .CornerRadius = New CornerRadius(3),
                .Background = Thema.Borstel(Blauw), .VerticalAlignment = VerticalAlignment.Top,
                .Margin = New Thickness(2, 9, 0, 0), .HorizontalAlignment = HorizontalAlignment.Left})
            Dim tekstBlok = Tekst(punt)
            Grid.SetColumn(tekstBlok, 1)
            regel.Children.Add(tekstBlok)
            blok.Children.Add(regel)
        Next
        Return blok
    End Function

    ' Kleur en icoon van het kader volgen het vette kopwoord aan het begin:
    ' **Let op:** geel, **Goed om te weten:** of **Klaar:** groen, anders blauw.
    Private Shared Function Kader(inhoud As String) As Control
        ' Captures the bold lead word with its colon inside or after the stars; both "**Let op:**"
        ' and "**Let op**:" give "let op". Without a bold lead the group is empty and the blue "i"
        ' default stays. French lead words are matched alongside the Dutch ones.
        Dim kopWoord = Regex.Match(inhoud, "^\*\*([^*:]+):?\*\*:?").Groups(1).Value.Trim().ToLowerInvariant()
        Dim randkleur As String = "#9CC4E4", achtergrond As String = "#EEF6FC", tekstkleur As String = Blauw, icoontje As String = "i"
        If kopWoord.StartsWith("let op") OrElse kopWoord.StartsWith("attention") Then
            randkleur = "#E9C77D" : achtergrond = "#FDF6E7" : tekstkleur = "#B7740A" : icoontje = "!"
        ElseIf kopWoord.StartsWith("goed om te weten") OrElse kopWoord.StartsWith("klaar") OrElse kopWoord.StartsWith("bon à savoir") OrElse kopWoord.StartsWith("terminé") Then
            randkleur = "#BFDDA0" : achtergrond = "#F2F9E8" : tekstkleur = "#4C8A12" : icoontje = "✓"
        End If
        Dim icoon = New Border() With {
            .Width = 22, .Height = 22, .CornerRadius = New CornerRadius(11),
            .Background = Thema.Borstel(tekstkleur), .VerticalAlignment = VerticalAlignment.Top,
            .Margin = New Thickness(0, 1, 12, 0),
            .Child = New TextBlock() With {.Text = icoontje, .Foreground = Brushes.White,
                .FontWeight = FontWeight.Bold, .FontSize = 12,
                .HorizontalAlignment = HorizontalAlignment.Center, .VerticalAlignment = VerticalAlignment.Center}}
        Dim rij = New Grid() With {.ColumnDefinitions = New ColumnDefinitions("Auto,*")}
        rij.Children.Add(icoon)
        ' The whole text, bold lead included, is displayed; only the colours and icon depend on
        ' the lead word. The 4-unit left border forms the coloured bar.
        Dim tekstBlok = Tekst(inhoud, 14)
        Grid.SetColumn(tekstBlok, 1)
        rij.Children.Add(tekstBlok)
        Return New Border() With {
            .Child = rij, .Padding = New Thickness(14, 12), .CornerRadius = New CornerRadius(8),
            .Background = Thema.Borstel(achtergrond),
            .BorderBrush = Thema.Borstel(randkleur), .BorderThickness = New Thickness(4, 1, 1, 1)}
    End Function

    ' Markdown-tabel als raster; de scheidingsregel (|---|) wordt overgeslagen
    ' en de eerste rij is de kopregel.
    Private Shared Function Tabel(rijen As List(Of String)) As Control
        ' Drops separator rows made only of pipes, dashes, colons and spaces, which also drops a
        ' row whose cells are all empty. Each remaining row loses its outer pipes and is split
        ' into trimmed cells.
        Dim cellen = (From r In rijen Where Not Regex.IsMatch(r, "^\|[\s:\-|]+\|?$") _
            Select (From c In r.Trim("|"c).Split("|"c) Select c.Trim()).ToList()).ToList()

        ' If every row was a separator, an empty border is returned.
        If cellen.Count = 0 Then Return New Border()

        ' Rows may differ in cell count; the widest row sets the column count, and shorter rows
        ' are padded with empty cells below.
        Dim aantalKolommen = cellen.Max(Function(c) c.Count)

        Dim raster = New Grid()
        For i = 0 To aantalKolommen - 1
            raster.ColumnDefinitions.Add(New ColumnDefinition(If(i = 0, New GridLength(1.0, GridUnitType.Auto), New GridLength(1.0, GridUnitType.Star))))
        Next
        For j = 0 To cellen.Count - 1
            raster.RowDefinitions.Add(New RowDefinition(GridLength.Auto))
            For k = 0 To aantalKolommen - 1
                ' Row 0 is the header, in smaller grey text. Header cells and the whole first
                ' column are semibold.
                Dim cel = Tekst(If(k < cellen(j).Count, cellen(j)(k), ""), If(j = 0, 13, 13.5), If(j = 0, Grijs, Ink))
                If j = 0 OrElse k = 0 Then cel.FontWeight = FontWeight.SemiBold
                ' Only the first column is capped: 340 when any first cell contains a backtick,
                ' 220 otherwise, so long first-column text wraps.
                cel.MaxWidth = If(k = 0, If(cellen.Any(Function(r) r.Count > 0 AndAlso r(0).Contains("`"c)), 340, 220), Double.PositiveInfinity)
                ' Striping: the header is grey, then even rows are #FAFBFC and odd rows white.
                ' Only the inner right and bottom edges are drawn here; the outer edge comes from
                ' the wrapping Border, whose ClipToBounds keeps cell backgrounds inside its
                ' rounded corners.
                Dim vak = New Border() With {
                    .Child = cel, .Padding = New Thickness(12, 9),
                    .Background = Thema.Borstel(If(j = 0, "#F4F6F8", If(j Mod 2 = 0, "#FAFBFC", "#FFFFFF"))),
                    .BorderBrush = Thema.Borstel("#E3E7EC"),
                    .BorderThickness = New Thickness(0, 0, If(k < aantalKolommen - 1, 1, 0), If(j < cellen.Count - 1, 1, 0))}
                Grid.SetRow(vak, j) : Grid.SetColumn(vak, k)
                raster.Children.Add(vak)
            Next
        Next
        Return New Border() With {
            .Child = raster, .CornerRadius = New CornerRadius(8), .ClipToBounds = True,
            .BorderBrush = Thema.Borstel("#E3E7EC"), .BorderThickness = New Thickness(1)}
    End Function

    ' Een screenshot via Handleidingen; ontbreekt het bestand, dan wordt niets
    ' getoond. Een klik opent het op ware grootte, het bijschrift staat eronder.
    Private Shared Function Afbeelding(regel As String) As Control
        ' Group 1 is the alt text, used as caption and window title; group 2 is the path passed to
        ' Handleidingen.Afbeelding. Anything after the closing parenthesis is ignored.
        Dim match = Regex.Match(regel, "^!\[([^\]]*)\]\(([^)]+)\)")
        If Not match.Success Then Return Nothing
        Dim bmp = Handleidingen.Afbeelding(match.Groups(2).Value.Trim())
        ' Both callers check for Nothing before adding the result.
        If bmp Is Nothing Then Return Nothing
        ' MaxWidth at the bitmap width keeps the screenshot from being enlarged, while Uniform
        ' shrinks it to fit a narrower column.
        Dim beeld = New Image() With {.Source = bmp, .Stretch = Stretch.Uniform, .MaxWidth = bmp.Size.Width, .HorizontalAlignment = HorizontalAlignment.Left}
        Dim kadertje As New Border() With {
            .Child = beeld, .CornerRadius = New CornerRadius(8), .ClipToBounds = True,
            .BorderBrush = Thema.Borstel("#D5DBE2"), .BorderThickness = New Thickness(1),
            .HorizontalAlignment = HorizontalAlignment.Left, .Cursor = New Cursor(StandardCursorType.Hand),
            .BoxShadow = BoxShadows.Parse("0 6 18 0 #1A1F2933")}
        ToolTip.SetTip(kadertje, "Klik om groot te bekijken")
        ' The handler captures bmp and the caption; each click opens another window.
        AddHandler kadertje.PointerPressed, Sub(s, e) ToonGroot(bmp, match.Groups(1).Value)

        Dim figuur As New StackPanel() With {.Spacing = 6, .Margin = New Thickness(0, 4, 0, 6)}
        figuur.Children.Add(kadertje)
        If match.Groups(1).Value <> "" Then figuur.Children.Add(New TextBlock() With {.Text = match.Groups(1).Value, .FontSize = 12.5, .FontStyle = FontStyle.Italic, .Foreground = Thema.Borstel(Grijs), .TextWrapping = TextWrapping.Wrap})
        Return figuur
    End Function

    ' Toont de screenshot op ware grootte in een eigen venster.
    Private Shared Sub ToonGroot(bmp As Bitmap, bijschrift As String)
        ' The window is the image size plus 40 by 60, capped at 1700 by 1000. A 1920 by 1080
        ' screenshot thus gets a 1700 by 1000 window, and Stretch.None keeps the image at full
        ' size inside the ScrollViewer.
        Dim venster = New Window() With {
            .Title = If(bijschrift = "", "Handleiding", bijschrift),
            .Width = Math.Min(bmp.Size.Width + 40, 1700), .Height = Math.Min(bmp.Size.Height + 60, 1000),
            .WindowStartupLocation = WindowStartupLocation.CenterScreen,
            .Content = New ScrollViewer() With {.Content = New Image() With {.Source = bmp, .Stretch = Stretch.None},
                .HorizontalScrollBarVisibility = ScrollBarVisibility.Auto}}
        ' Show opens the window without blocking, so the manual browser stays usable while it is
        ' open.
        venster.Show()
    End Sub

End Class
