' Builds the option rows of a layout editor pane: header fields and table columns that can be
' switched on, sized, given a title per language and reordered, plus one row per company on the
' main layout, and the text explaining which company the layout applies to. ZetKeuzes fills _kop
' and _kol from the current style and the document kind, then BouwKeuzes draws one row per entry.
' Each edit writes straight into its KolomKeuze or LayoutBedrijf object and then calls Gewijzigd.
' Reordering swaps two list entries and redraws every row, because each row keeps the index it was
' built with. Free-text rows show stored HTML as plain text and hand editing to BewerkTekstAsync.
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Controls.Primitives
Imports Avalonia.Layout
Imports Avalonia.Media
Imports PrivoNix.Afdrukken
Imports PrivoNix.Contract
Imports PrivoNix.Documenten

Partial Public Class LayoutPaneel
    Inherits UserControl

#Region "Keuzes"

    ' Per bedrijf: eigen lay-out per bedrijf of helemaal volgen van de hoofdlay-out.

    ''' <summary>Tekent de keuzelijsten (kolommen/velden) opnieuw.</summary>
    Private Sub BouwKeuzes()
        ' Both panels are cleared first, so a redraw after reordering replaces the rows instead of
        ' appending to them.
        _kopRijen.Children.Clear()
        For i = 0 To _kop.Count - 1
            ' Header fields pass isKolom False, so their rows get no width or title editors.
            _kopRijen.Children.Add(KeuzeRij(_kop, i, False))
        Next
        _kolRijen.Children.Clear()
        For i = 0 To _kol.Count - 1
            _kolRijen.Children.Add(KeuzeRij(_kol, i, True))
        Next
    End Sub

    ''' <summary>Eén rij keuze: aanvinken, (breedte), omhoog/omlaag.</summary>
    Private Function KeuzeRij(lijst As List(Of KolomKeuze), index As Integer, isKolom As Boolean) As Control
        Dim keuze = lijst(index)
        ' Columns are found through _soort.Kolom and header fields by a case-insensitive key
        ' match. When the kind no longer knows the key, onderdeel is Nothing: the raw key becomes
        ' the label and the checkbox stays editable.
        Dim onderdeel = If(
            isKolom,
            _soort.Kolom(keuze.Sleutel),
            _soort.Kopvelden.FirstOrDefault(Function(o) String.Equals(o.Sleutel, keuze.Sleutel, StringComparison.OrdinalIgnoreCase)))

        ' A part marked Vast is still listed but cannot be toggled, and nothing can be toggled
        ' without _mag.
        Dim aan As New CheckBox() With {
            .Content = If(onderdeel?.Naam, keuze.Sleutel),
            .IsChecked = keuze.Aan,
            .MinWidth = 190,
            .IsEnabled = _mag AndAlso (onderdeel Is Nothing OrElse Not onderdeel.Vast),
            .VerticalAlignment = VerticalAlignment.Center
        }
        AddHandler aan.IsCheckedChanged, Sub()
                                             ' IsChecked is nullable, so comparing with True turns
                                             ' Nothing into False.
                                             keuze.Aan = aan.IsChecked = True
                                             Gewijzigd()
                                         End Sub

        Dim rij As New StackPanel() With {.Orientation = Orientation.Horizontal, .Spacing = 6}
        rij.Children.Add(aan)

        If isKolom Then
            ' The width is whole millimetres from 0 to 150. The "omschrijving" column never gets a
            ' fixed width here, and that key is compared case-sensitively.
            Dim breedte As New NumericUpDown() With {
                .Minimum = 0, .Maximum = 150, .Increment = 1, .FormatString = "0", .Width = 92,
                .Value = keuze.Breedte,
                .IsEnabled = _mag AndAlso keuze.Sleutel <> "omschrijving"
            }
            ToolTip.SetTip(breedte, "Breedte in mm (0 = vanzelf)")
            AddHandler breedte.ValueChanged, Sub()
                                                 ' Value is a nullable Decimal, so an emptied box is
                                                 ' stored as 0, which the tooltip calls automatic
                                                 ' width.
                                                 keuze.Breedte = CInt(If(breedte.Value, 0D))
                                                 Gewijzigd()
                                             End Sub

            ' Eigen titel van deze kolom, per taal (een document kan in een ander dan de eigen taal
            ' worden afgedrukt).
            Dim tekstTaal As Integer = _tekstTaal
            ' The language is read once into a local, so this row's handler keeps writing the
            ' title for the language shown when the row was built, even if _tekstTaal changes
            ' before a redraw. Language 1 gets the Dutch watermark and tooltip.
            Dim titel As New TextBox() With {
                .Text = keuze.Titels.TitelIn(tekstTaal), .Width = 110,
                .IsEnabled = _mag,
                .Watermark = If(tekstTaal = 1, "eigen titel", Vt("titel ") & Documenttaal.Afkorting(tekstTaal))
            }
            ToolTip.SetTip(titel, If(tekstTaal = 1,
                "Eigen titel op Nederlandse documenten; leeg = het gewone woord.",
                VtF($"Eigen titel op documenten in het {TaalNaamT(tekstTaal)}; leeg = het gewone woord in het {TaalNaamT(tekstTaal)}.")))
            AddHandler titel.TextChanged, Sub()
                                              ' The title is stored under this row's language
                                              ' only. Per the tooltip, an empty title falls back
                                              ' to the normal word.
                                              keuze.Titels.ZetTitel(tekstTaal, titel.Text)
                                              Gewijzigd()
                                          End Sub

            rij.Children.Add(breedte)
            rij.Children.Add(titel)
        End If

        ' Up is disabled on the first row and down on the last. Verschuif also ignores moves that
        ' would go out of range.
        Dim omhoog As New Button() With {.Content = "↑", .IsEnabled = _mag AndAlso index > 0, .Padding = New Thickness(8, 2)}
        Dim omlaag As New Button() With {.Content = "↓", .IsEnabled = _mag AndAlso index < lijst.Count - 1, .Padding = New Thickness(8, 2)}
        omhoog.Classes.Add("Ghost") : omlaag.Classes.Add("Ghost")
        ' The index is fixed when the row is built. That only stays correct because Verschuif
        ' redraws all rows after each swap, so the moved entry gets handlers with its new index.
        AddHandler omhoog.Click, Sub() Verschuif(lijst, index, -1)
        AddHandler omlaag.Click, Sub() Verschuif(lijst, index, 1)
        rij.Children.Add(omhoog)
        rij.Children.Add(omlaag)

        Return rij
    End Function

    Private Sub Verschuif(lijst As List(Of KolomKeuze), index As Integer, richting As Integer)
        ' richting is -1 or +1. For example, index 0 with -1 gives ander -1, so nothing happens.
        Dim ander = index + richting
        If ander < 0 OrElse ander >= lijst.Count Then Return
        Dim tijdelijk = lijst(index)
        lijst(index) = lijst(ander)
        lijst(ander) = tijdelijk
        ' The redraw comes before Gewijzigd, so the buttons' enabled state and their stored
        ' indexes already match the new order.
        BouwKeuzes()
        Gewijzigd()
    End Sub

    ''' <summary>Zet de keuzes in beeld op basis van de huidige (gekleurde) huisstijl.</summary>
    Private Sub ZetKeuzes()
        ' Fields the style uses come first, in the style's order and switched on. The kind's
        ' remaining fields follow in the kind's order and stay off. For example, style {b, a} with
        ' kind {a, b, c} gives b on, a on, c off. The case-insensitive comparison keeps a key that
        ' differs only in case from being listed twice.
        Dim sleutels = Layoutsoorten.Kopvelden(_stijl, _soort)
        _kop = sleutels.Select(Function(sl) New KolomKeuze() With {.Sleutel = sl, .Aan = True}).ToList()
        _kop.AddRange(_soort.Kopvelden _
            .Where(Function(o) Not sleutels.Any(Function(sl) String.Equals(sl, o.Sleutel, StringComparison.OrdinalIgnoreCase))) _
            .Select(Function(o) New KolomKeuze() With {.Sleutel = o.Sleutel}))

        ' Columns follow the same pattern. Active columns also bring their width and titles from
        ' the style, while the added inactive ones start as bare KolomKeuze objects.
        Dim kolommen = Layoutsoorten.Kolommen(_stijl, _soort)
        _kol = kolommen.Select(Function(c) New KolomKeuze() With {.Sleutel = c.Sleutel, .Aan = True, .Breedte = c.Breedte, .Titels = c.Kopie()}).ToList()
        _kol.AddRange(_soort.Kolommen _
            .Where(Function(o) Not kolommen.Any(Function(c) String.Equals(c.Sleutel, o.Sleutel, StringComparison.OrdinalIgnoreCase))) _
            .Select(Function(o) New KolomKeuze() With {.Sleutel = o.Sleutel}))

        BouwKeuzes()
    End Sub

    ''' <summary>Tekent de bedrijfslijst (achteraan) + de keuze per bedrijf — enkel op de hoofdlay-out.</summary>
    Private Sub ZetBedrijven()
        ' The panel is cleared on every call. It is refilled only on the main layout (_bedrijfId
        ' 0) when there is more than one company, and otherwise stays empty.
        _bedrijfRijen.Children.Clear()
        If _bedrijven.Count > 1 AndAlso _bedrijfId = 0 Then
            ' The list is created on demand so entries for companies can be added below.
            If _stijl.PerBedrijf Is Nothing Then _stijl.PerBedrijf = New List(Of LayoutBedrijf)()
            For Each b In _bedrijven
                Dim bedrijfId = b.Id
                ' A company with its own layout only gets a line of explanation. It gets no engine
                ' or logo choice, and no PerBedrijf entry is created for it.
                If _eigenBedrijven.Contains(bedrijfId) Then
                    Dim uitleg As New WrapPanel()
                    Dim naam = Kaart.CreateTextBlock(b.Naam, {"FieldLabel"})
                    naam.Width = 150
                    naam.VerticalAlignment = VerticalAlignment.Center
                    Dim info = Kaart.CreateTextBlock("Eigen lay-out (kies het bedrijf bovenaan bij Facturatiebedrijf)", {"Muted"})
                    info.VerticalAlignment = VerticalAlignment.Center
                    uitleg.Children.Add(naam)
                    uitleg.Children.Add(info)
                    _bedrijfRijen.Children.Add(uitleg)
                    Continue For
                End If
                ' Find or create the company's entry. Creating it changes _stijl just by drawing
                ' the row, but since existing entries are looked up first, a company never gets a
                ' second one.
                Dim bedrijfStijl = _stijl.PerBedrijf.FirstOrDefault(Function(x) x.BedrijfId = bedrijfId)
                If bedrijfStijl Is Nothing Then
                    bedrijfStijl = New LayoutBedrijf() With {.BedrijfId = bedrijfId}
                    _stijl.PerBedrijf.Add(bedrijfStijl)
                End If
                ' Welke motor voor dit bedrijf bij het gewone (niet-eigen) afdrukken.
                Dim motorKeuze As New ComboBox() With {
                    .ItemsSource = {"Zoals hierboven", "Altijd de eigen lay-out", "Altijd Crystal (TALTENIX)"},
                    .MinWidth = 200, .IsEnabled = _mag,
                    .SelectedIndex = If(bedrijfStijl.Motor = "eigen", 1, If(bedrijfStijl.Motor = "crystal", 2, 0))
                }
                ' Index 1 maps to "eigen", 2 to "crystal" and 0 to an empty string ("Zoals
                ' hierboven"). Any other stored Motor value is shown as index 0. Picking "Altijd
                ' Crystal", for example, stores "crystal".
                AddHandler motorKeuze.SelectionChanged, Sub()
                                                            bedrijfStijl.Motor = If(motorKeuze.SelectedIndex = 1, "eigen", If(motorKeuze.SelectedIndex = 2, "crystal", ""))
                                                            Gewijzigd()
                                                        End Sub
                ' Eigen logo van dit bedrijf; leeg = dat van de lay-out.
                Dim logoVoorbeeld As New Image() With {.Height = 28, .MaxWidth = 120, .Stretch = Stretch.Uniform}
                ' The preview reads bedrijfStijl.Logo on each call, so it is rerun after every change.
                Dim toonLogo As Action = Sub()
                                             logoVoorbeeld.Source = Foto.Beeld(bedrijfStijl.Logo)
                                         End Sub
                ' Shows the stored logo once when the row is built.
                toonLogo()
                Dim logoKies As New Button() With {.Content = "Eigen logo…", .IsEnabled = _mag}
                logoKies.Classes.Add("Secondary")
                AddHandler logoKies.Click, Async Sub()
                                               ' The dialog title includes the company's name.
                                               Dim gevonden = Await KiesAfbeeldingAsync("Eigen logo van " & b.Naam, 2097152)
                                               ' A cancelled pick keeps the current logo.
                                               If gevonden Is Nothing Then Return
                                               bedrijfStijl.Logo = gevonden
                                               toonLogo()
                                               Gewijzigd()
                                           End Sub
                Dim logoWis As New Button() With {.Content = "×", .IsEnabled = _mag, .Padding = New Thickness(8, 2)}
                logoWis.Classes.Add("Ghost")
                ToolTip.SetTip(logoWis, "Geen eigen logo (dat van de lay-out)")
                AddHandler logoWis.Click, Sub()
                                              ' No logo means the layout's own logo is used.
                                              bedrijfStijl.Logo = Nothing
                                              toonLogo()
                                              Gewijzigd()
                                          End Sub
                ' Alles op één lijn (wrap) zodat de rij mee omslaat met de breedte.
                Dim rij As New WrapPanel()
                Dim bedrijfNaam = Kaart.CreateTextBlock(b.Naam, {"FieldLabel"})
                bedrijfNaam.Width = 150
                bedrijfNaam.VerticalAlignment = VerticalAlignment.Center
                ' All five controls get the same right and bottom margin, so the items stay spaced
                ' when the WrapPanel breaks them over several lines.
                For Each kind As Control In New Control() {bedrijfNaam, motorKeuze, logoKies, logoWis, logoVoorbeeld}
                    kind.Margin = New Thickness(0, 0, 8, 4)
                    kind.VerticalAlignment = VerticalAlignment.Center
                    rij.Children.Add(kind)
                Next
                _bedrijfRijen.Children.Add(rij)
            Next
        End If
    End Sub

    Private Function HuidigeSleutel() As String
        ' Combines the kind's key with the company id. Id 0 stands for the main layout.
        Return Layoutsoorten.Sleutel(_soort.Sleutel, _bedrijfId)
    End Function

    Private Function SoortNaamT() As String
        Return Vt(_soort.Naam)
    End Function

    Private Function WoordT() As String
        Return Vt(_soort.Woord, "woord")
    End Function

    Private Function RelatieT() As String
        Return Vt(_soort.Relatie, "relatie")
    End Function

    ''' <summary>Naam (in de taal van de schermtekst) van een taal‑code.</summary>
    Private Shared Function TaalNaamT(taal As Integer) As String
        Dim naam = Documenttaal.Naam(taal)
        ' In a French interface the translated language name is lowercased, because it is used
        ' mid-sentence in the title tooltip. Otherwise the name is returned as Documenttaal gives
        ' it.
        Return If(Vertaling.IsFrans, Vt(naam).ToLowerInvariant(), naam)
    End Function

    Private Function Bedrijfsnaam(id As Integer) As String
        Dim bedrijf = _bedrijven.FirstOrDefault(Function(b) b.Id = id)
        ' An unknown id or an empty name falls back to "Bedrijf {id}".
        Return If(bedrijf IsNot Nothing AndAlso bedrijf.Naam <> "", bedrijf.Naam, VtF($"Bedrijf {id}"))
    End Function

    ''' <summary>Vult de keuzelijst bovenaan (op welk bedrijf handelt deze lay-out) + de bedrijvencheck.</summary>
    Private Sub VulBedrijfKeuze()
        ' _vullen is true only while ItemsSource and SelectedIndex are being set. The Finally
        ' block resets it even if setting them throws.
        _vullen = True
        Try
            Dim namen As New List(Of String) From {"Alle bedrijven (hoofdlay-out)"}
            namen.AddRange(_bedrijven.Select(Function(b) Bedrijfsnaam(b.Id) & If(_eigenBedrijven.Contains(b.Id), "  ·  eigen lay-out", "  ·  volgt de hoofdlay-out")))
            _bedrijfKeuze.ItemsSource = namen
            Dim idx = _bedrijven.FindIndex(Function(b) b.Id = _bedrijfId)
            ' Entry 0 is the main layout, so the company at list position idx appears at idx + 1.
            ' For example, the second company (idx 1) selects entry 2. An id that is not in the
            ' list falls back to entry 0.
            _bedrijfKeuze.SelectedIndex = If(_bedrijfId = 0 OrElse idx < 0, 0, idx + 1)
        Finally
            _vullen = False
        End Try
    End Sub

    Private Sub ToonContext()
        Dim naam = Bedrijfsnaam(_bedrijfId)
        ' eigen requires a real company with the checkbox ticked. A company that follows the main
        ' layout counts as leeg: its editing area is disabled and dimmed to 0.55 opacity.
        Dim eigen = _bedrijfId > 0 AndAlso (_eigenVoorBedrijf.IsChecked = True)
        Dim leeg = (_bedrijfId > 0 AndAlso Not eigen)
        _bewerkVak.IsEnabled = Not leeg
        _bewerkVak.Opacity = If(leeg, 0.55, 1)

        ' "Volg de hoofdlay-out"-check enkel voor een ander dan de basis.
        _eigenVoorBedrijf.IsVisible = _bedrijfId > 0
        _eigenVoorBedrijf.IsEnabled = _mag
        ' The per-company card uses the same condition as ZetBedrijven: the main layout with more
        ' than one company.
        If _bedrijfKaart IsNot Nothing Then _bedrijfKaart.IsVisible = (_bedrijfId = 0 AndAlso _bedrijven.Count > 1)

        _gebruiken.Content =
            If(_bedrijfId = 0,
               VtF($"{SoortNaamT()}: afdrukken met deze lay-out (uit = de Crystal-lay-out van TALTENIX, zoals nu)"),
               VtF($"{naam}: {SoortNaamT().ToLowerInvariant()} afdrukken met deze lay-out (uit = de Crystal-lay-out van TALTENIX)"))

        ' There are three explanations: the main layout (listing which companies have their own),
        ' a company with its own layout, and a company that follows the main layout.
        If _bedrijfId = 0 Then
            Dim metEigen = _bedrijven.Where(Function(b) _eigenBedrijven.Contains(b.Id)).Select(Function(b) Bedrijfsnaam(b.Id)).ToList()
            _bedrijfUitleg.Text =
                Vt("De hoofdlay-out geldt voor elk bedrijf zonder eigen lay-out (met de keuze per bedrijf onderaan).") &
                If(metEigen.Count > 0, VtF($" Een eigen lay-out: {String.Join(", ", metEigen)}."), "") &
                Vt(" Kies een bedrijf om het een volledig eigen lay-out te geven.")
        ElseIf eigen Then
            _bedrijfUitleg.Text =
                VtF($"Alles hieronder geldt enkel voor {naam}: huisstijl, velden, kolommen, teksten, marges en sjabloon. ") &
                VtF($"Vink uit en bewaar om {naam} weer de hoofdlay-out te laten volgen.")
        Else
            ' Een bedrijf dat (nog) de hoofdlay-out volgt: met welke motor het afdrukt.
            Dim bedrijfStijl = If(_hoofd.PerBedrijf, New List(Of LayoutBedrijf)()).FirstOrDefault(Function(x) x.BedrijfId = _bedrijfId)
            ' The engine is read from _hoofd, not _stijl, because a following company prints with
            ' the main layout's per-company setting. A missing list, entry or value adds no
            ' suffix.
            Dim motorNaam As String = If(bedrijfStijl?.Motor, "")
            Dim motorTekst As String = If(
                motorNaam = "crystal", Vt(" (altijd Crystal)"),
                If(motorNaam = "eigen", Vt(" (altijd de eigen lay-out)"), ""))
            _bedrijfUitleg.Text =
                VtF($"{naam} volgt de hoofdlay-out{motorTekst}; rechts zie je een document van {naam}. ") &
                VtF($"Vink aan om {naam} een volledig eigen lay-out te geven (andere huisstijl, kolommen, teksten, marges of sjabloon): je vertrekt van een kopie van de hoofdlay-out.")
        End If
    End Sub

#End Region

#Region "Vrije teksten"

    ''' <summary>Een rij voor één vrije tekst: weergave + "Bewerken…"-knop die de editor vraagt.</summary>
    Private Function TekstRij(titel As String, weergave As TextBlock,
                              lees As Func(Of String), zet As Action(Of String)) As Control
        ' Long texts are limited to about three lines' height and end in an ellipsis.
        weergave.TextWrapping = TextWrapping.Wrap
        weergave.MaxHeight = 60
        weergave.TextTrimming = TextTrimming.CharacterEllipsis

        Dim bewerken As New Button() With {.Content = "Bewerken…", .IsEnabled = _mag, .VerticalAlignment = VerticalAlignment.Top}
        bewerken.Classes.Add("Secondary")
        AddHandler bewerken.Click, Async Sub()
                                       ' lees is called at click time, so the editor opens with
                                       ' the current stored value. A Nothing result means the edit
                                       ' was cancelled and nothing changes.
                                       Dim nieuwe = Await BewerkTekstAsync(titel, lees())
                                       If nieuwe Is Nothing Then Return
                                       zet(nieuwe)
                                       ToonTekst(weergave, nieuwe)
                                       Gewijzigd()
                                   End Sub

        Dim rij As New DockPanel()
        ' The button is docked right and added first, so the title and preview block fills the
        ' remaining width.
        DockPanel.SetDock(bewerken, Dock.Right)
        rij.Children.Add(bewerken)
        Dim blok As New StackPanel() With {.Spacing = 2}
        blok.Children.Add(Kaart.CreateTextBlock(titel, {"FieldLabel"}))
        blok.Children.Add(weergave)
        rij.Children.Add(blok)
        Return rij
    End Function

    ''' <summary>Toont een HTML-fragment als gewone tekst (leegte krijgt een aanduiding).</summary>
    Private Shared Sub ToonTekst(weergave As TextBlock, html As String)
        ' </p> and <br> become spaces before the tags are stripped, so paragraphs don't run
        ' together. Decoding comes after stripping, so an encoded "&lt;b&gt;" shows as text
        ' instead of being removed as a tag.
        Dim t = System.Net.WebUtility.HtmlDecode(System.Text.RegularExpressions.Regex.Replace(If(html, "").Replace("</p>", " ").Replace("<br>", " "), "<[^>]+>", "")).Trim()
        ' HTML that is empty or only whitespace after stripping shows "(geen)".
        weergave.Text = If(t = "", "(geen)", t)
    End Sub

#End Region

End Class
