' Imports a measurement schedule from a spreadsheet or CSV file as new quote lines. The file is
' chosen in a picker and read off the UI thread. A dialog then lets the user pick a worksheet, map
' each detected column to a MeetstaatVeld and review a preview whose row kinds can be edited. The
' lambdas share the locals det, toewijzing, voorbeeldrijen and kolomKiezers and rebuild them on
' every sheet or column change. On confirm, the last preview list is turned into OfferteLijn
' objects and handed to VoegLijnenInAsync, with progress and errors reported through _melding.
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Controls.ApplicationLifetimes
Imports Avalonia.Controls.Documents
Imports Avalonia.Controls.Primitives
Imports Avalonia.Controls.Templates
Imports Avalonia.Data
Imports Avalonia.Input
Imports Avalonia.Layout
Imports Avalonia.Media
Imports Avalonia.Platform.Storage
Imports PrivoNix.Offertes

Partial Public Class OfferteView
    Inherits UserControl
    Implements IHerkenbaar, ILaadbaar

#Region "Meetstaat importeren"

    ''' <summary>Importeert een bestaande meetstaat: lezen → instellen → controleren → invoegen.</summary>
    Private Async Function ImporteerMeetstaatAsync() As Task
        ' When adding is not allowed, the method returns without any message.
        If Not _magToevoegen Then
            Return
        End If
        ' The storage provider hangs off the TopLevel, so a control that is not attached to a
        ' window cannot open the picker and quietly stops.
        Dim top = TopLevel.GetTopLevel(Me)
        If top Is Nothing Then
            Return
        End If

        ' 1. Bestand kiezen.
        Dim bestanden = Await top.StorageProvider.OpenFilePickerAsync(New FilePickerOpenOptions With {
            .Title = "Meetstaat importeren",
            .AllowMultiple = False,
            .FileTypeFilter = {New FilePickerFileType("Excel of CSV") With {
                .Patterns = {"*.xlsx", "*.xlsm", "*.xls", "*.csv", "*.txt"}}}})
        ' A cancelled picker gives an empty or null list, and nothing happens.
        If bestanden Is Nothing OrElse bestanden.Count = 0 Then
            Return
        End If
        ' The reader needs a file-system path, so a picked item that has no local path ends the
        ' import.
        Dim pad = bestanden(0).TryGetLocalPath()
        If String.IsNullOrEmpty(pad) Then
            Return
        End If

        ' 2. Inlezen (in de achtergrond; werkmap-readers zijn synchroon).
        Dim werkbladen As List(Of Tabelbestand.Werkblad)
        ' Any exception from the reader, such as a locked or malformed file, is shown in the
        ' status text and the method stops with nothing changed.
        Try
            _melding.Text = "Meetstaat lezen…"
            ' The reader runs through Task.Run so the window stays responsive while a large
            ' workbook is parsed.
            werkbladen = Await Task.Run(Function() Tabelbestand.Lees(pad))
        Catch ex As Exception
            _melding.Text = VertaalFuncties.Vt("Het bestand lezen lukte niet: ") & ex.Message
            Return
        End Try
        If werkbladen.Count = 0 Then
            _melding.Text = "Het bestand is leeg."
            Return
        End If
        ' Clears the "reading" text once at least one sheet was found.
        _melding.Text = ""

        ' 3. Dialoog: werkblad (bij meerdere), kolomtoewijzing, opties en voorbeeld.
        Dim kiezer As New ComboBox() With {
            .ItemsSource = werkbladen, .SelectedIndex = 0, .MinWidth = 220, .IsVisible = werkbladen.Count > 1}
        Dim samenvatting = Kaart.CreateTextBlock("", "Muted")
        Dim kolommenPaneel As New WrapPanel() With {.Orientation = Orientation.Horizontal}
        Dim status = Kaart.CreateTextBlock("", "Muted")
        ' Ticked by default, but it only counts while visible, because the import reads IsVisible
        ' together with IsChecked.
        Dim behoudVink As New CheckBox() With {.Content = "Posities uit de meetstaat behouden (niet hernummeren)", .IsChecked = True}
        ToolTip.SetTip(behoudVink, "Bij een aanbesteding moet de nummering van de meetstaat blijven. Uit: hernummeren zoals TALTENIX (1 · 1.1 · 1.1.1).")
        ' Created hidden; the import requires both visibility and the tick, so article linking
        ' only runs if the box is shown.
        Dim koppelVink As New CheckBox() With {.Content = "Artikelnummers koppelen aan de artikels (met hun prijzen)", .IsChecked = True,
            .IsVisible = False}
        ' The grid stays editable only so the kind combo in the first column can be changed; every
        ' text column is set read-only.
        Dim voorbeeldGrid As New DataGrid() With {.AutoGenerateColumns = False, .Height = 380, .CanUserSortColumns = False, .IsReadOnly = False}
        voorbeeldGrid.Columns.Add(New DataGridTemplateColumn() With {
            .Header = "Soort", .Width = New DataGridLength(110),
            .CellTemplate = New FuncDataTemplate(Of ImportRij)(Function(r, ns)
                                                                   ' The options are indexed from 0 (Titel) to 3
                                                                   ' (Tekst), and that position is what is written back
                                                                   ' to SoortIndex, so reordering them changes which
                                                                   ' kind a row gets.
                                                                   Dim soortKeuze As New ComboBox() With {
                                                                       .ItemsSource = New String() {"Titel", "Subtitel", "Post", "Tekst"}, .HorizontalAlignment = HorizontalAlignment.Stretch,
                                                                       .FontSize = 12, .MinHeight = 28, .Padding = New Thickness(6, 2)}
                                                                   soortKeuze.Bind(SelectingItemsControl.SelectedIndexProperty,
                                                                                   New Binding("SoortIndex") With {.Mode = BindingMode.TwoWay})
                                                                   Return soortKeuze
                                                               End Function)})
        voorbeeldGrid.Columns.Add(New DataGridTextColumn() With {.Header = "Pos.", .Binding = New Binding("Positie"), .Width = New DataGridLength(85), .IsReadOnly = True})
        voorbeeldGrid.Columns.Add(New DataGridTextColumn() With {.Header = "Omschrijving", .Binding = New Binding("Omschrijving"), .Width = New DataGridLength(1, DataGridLengthUnitType.Star), .IsReadOnly = True})
        voorbeeldGrid.Columns.Add(New DataGridTextColumn() With {.Header = "Aard", .Binding = New Binding("Meettype"), .Width = New DataGridLength(55), .IsReadOnly = True})
        voorbeeldGrid.Columns.Add(New DataGridTextColumn() With {.Header = "Eenh.", .Binding = New Binding("Eenheid"), .Width = New DataGridLength(55), .IsReadOnly = True})
        voorbeeldGrid.Columns.Add(New DataGridTextColumn() With {.Header = "Hoev.", .Binding = New Binding("Hoeveelheid"), .Width = New DataGridLength(80), .IsReadOnly = True})
        voorbeeldGrid.Columns.Add(New DataGridTextColumn() With {.Header = "E.P.", .Binding = New Binding("Prijs"), .Width = New DataGridLength(75), .IsReadOnly = True})
        voorbeeldGrid.Columns.Add(New DataGridTextColumn() With {.Header = "Let op", .Binding = New Binding("Opmerking"), .Width = New DataGridLength(150), .IsReadOnly = True})

        ' De toestand van de dialoog: de gekozen bladdata en de toewijzing erop.
        Dim det As MeetstaatbestandData = Nothing
        Dim toewijzing As MeetstaatToewijzing = Nothing
        Dim voorbeeldrijen As New List(Of ImportRij)()
        Dim kolomKiezers As New List(Of ComboBox)()

        ' 4. Voorbeeld, kolomkeuzes en werkbladkeuze, telkens opnieuw op te bouwen.
        Dim vernieuwVoorbeeld = Sub()
                                    ' kolommen(i) is the field chosen for det.Velden(i), which
                                    ' holds because the pickers are added in the same order as the
                                    ' fields.
                                    Dim kolommen = kolomKiezers.Select(Function(k) CType(k.SelectedItem, MeetstaatVeld)).ToArray()
                                    status.Text = MeetstaatToewijzing.Samenvatting(det, kolommen)
                                    ' The mapping and preview are rebuilt from scratch, so the
                                    ' import later uses the list assigned by the last refresh.
                                    toewijzing = MeetstaatToewijzing.Maak(det, kolommen)
                                    voorbeeldrijen = toewijzing.Rijen().ToList()
                                    voorbeeldGrid.ItemsSource = voorbeeldrijen
                                End Sub
        Dim bouwKolomKiezers = Sub()
                                   ' The panel and the picker list are cleared together so their
                                   ' indices stay aligned with det.Velden.
                                   kolommenPaneel.Children.Clear()
                                   kolomKiezers.Clear()
                                   ' With no fields, kolomKiezers stays empty and the refresh
                                   ' receives an empty column array.
                                   If det.Velden.Count = 0 Then
                                       kolommenPaneel.Children.Add(Kaart.CreateTextBlock("Geen kolommen gevonden.", "Muted"))
                                       Return
                                   End If
                                   ' Raadt supplies one initial guess per field index; it is
                                   ' preselected in the matching picker.
                                   Dim geraden = MeetstaatToewijzing.Raadt(det)
                                   For i = 0 To det.Velden.Count - 1
                                       Dim v = det.Velden(i)
                                       ' SelectedItem is set before the handler is attached, so
                                       ' building the pickers fires no refresh per column;
                                       ' kiesWerkblad refreshes once afterwards.
                                       Dim kolomKeuze As New ComboBox() With {.ItemsSource = [Enum].GetValues(Of MeetstaatVeld)(), .SelectedItem = geraden(i), .MinWidth = 225}
                                       AddHandler kolomKeuze.SelectionChanged, Sub(s, e) vernieuwVoorbeeld()
                                       kolomKiezers.Add(kolomKeuze)
                                       Dim kolom As New StackPanel() With {.Spacing = 2, .Margin = New Thickness(0, 0, 12, 6)}
                                       kolom.Children.Add(Kaart.CreateTextBlock($"Kolom {MeetstaatToewijzing.ExcelNaam(v.Kolom)}: {v.Naam}", "Muted"))
                                       kolom.Children.Add(kolomKeuze)
                                       kolommenPaneel.Children.Add(kolom)
                                   Next
                               End Sub
        Dim kiesWerkblad = Sub()
                               ' A SelectedIndex of -1 (nothing selected) falls back to the first
                               ' sheet.
                               Dim idx = Math.Max(0, kiezer.SelectedIndex)
                               det = Meetstaatbestand.Detecteer(DirectCast(kiezer.Items(idx), Tabelbestand.Werkblad))
                               ' The old mapping is dropped because it belongs to the previous
                               ' sheet's columns.
                               toewijzing = Nothing
                               ' Row numbers in det are zero-based and get +1 for display, so a
                               ' header at index 0 is shown as row 1.
                               samenvatting.Text = If(det.Werkblad IsNot Nothing,
                    $"{det.HeaderRij + 1} van de eerste kolommen als kop, gegevens vanaf rij {det.DataStartRij + 1} tot {det.LaatsteDataRij + 1}.",
                    "Geen geldige kruistafel gevonden.")
                               bouwKolomKiezers()
                               vernieuwVoorbeeld()
                           End Sub
        AddHandler kiezer.SelectionChanged, Sub(s, e) kiesWerkblad()

        ' Builds the summary, pickers and preview for the first sheet before the dialog opens, so
        ' toewijzing is never Nothing once the dialog returns.
        kiesWerkblad.Invoke()

        Dim inhoud As New StackPanel() With {.Orientation = Orientation.Horizontal, .Spacing = 10}
        inhoud.Children.Add(Kaart.CreateTextBlock(IO.Path.GetFileName(pad), "FieldLabel"))
        inhoud.Children.Add(kiezer)
        Dim detail As New StackPanel() With {.Spacing = 8}
        detail.Children.Add(inhoud)
        samenvatting.TextWrapping = TextWrapping.Wrap
        detail.Children.Add(samenvatting)
        detail.Children.Add(New ScrollViewer With {.Content = kolommenPaneel, .MaxHeight = 140,
            .HorizontalScrollBarVisibility = ScrollBarVisibility.Disabled})
        detail.Children.Add(voorbeeldGrid)
        detail.Children.Add(status)
        detail.Children.Add(behoudVink)
        detail.Children.Add(koppelVink)
        Dim uitleg = Kaart.CreateTextBlock("Komt onder de gekozen lijn. Onderbouw daarna elke post met een artikel of element: kies de post en zoek rechts bij ""Onderbouwen"". Tekst, hoeveelheid en positie blijven.",
            "Muted")
        uitleg.TextWrapping = TextWrapping.Wrap
        detail.Children.Add(uitleg)

        ' The result is the index of the pressed button; only 1 ("Importeren") continues, and
        ' closing or cancelling ends here.
        Dim keuze = Await Dialoog.ToonAsync(Me.Vanaf, "Meetstaat importeren", detail, 1180, {"Annuleren", "Importeren"})
        If keuze <> 1 Then
            Return
        End If
        ' Rows without a description column cannot become lines, so the import is refused until
        ' one column is mapped to Omschrijving.
        If Not toewijzing.Kolommen.Contains(MeetstaatVeld.Omschrijving) Then
            _melding.Text = "Niet geïmporteerd: kies welke kolom de omschrijving is."
            Return
        End If

        Try
            _melding.Text = "Importeren…"

            ' 5. Per meettype-code het id ophalen.
            Dim meettypes As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
            ' Codes are trimmed and de-duplicated case-insensitively, so "m2", "M2 " and " m2"
            ' cost a single lookup.
            For Each mt In voorbeeldrijen.Select(Function(x) x.Lijn.Meettype.Trim()).Where(Function(x) Not x = "").Distinct(StringComparer.OrdinalIgnoreCase)
                ' Lookups run one after another; if one fails, the catch below reports it before
                ' any line is inserted.
                meettypes(mt) = Await _diensten.Offertes.MeettypeAsync(mt)
            Next

            ' 6. De posten naar nieuwe lijnen (zonder Id).
            Dim positiesBehouden = (behoudVink.IsVisible AndAlso behoudVink.IsChecked.GetValueOrDefault())
            Dim koppelen = (koppelVink.IsVisible AndAlso koppelVink.IsChecked.GetValueOrDefault())
            Dim teBewaren As New List(Of OfferteLijn)
            Dim nietGevonden = 0
            For Each rij In voorbeeldrijen
                Dim regel = rij.Lijn

                ' SeqNr -1 and no Id mark the line as new; the row kind code goes into Titel, and
                ' the line starts approved.
                Dim lijn As New OfferteLijn() With {.SeqNr = -1, .Titel = regel.Soort, .Goedgekeurd = True}

                ' Without the kept-positions option, the position is left empty for renumbering.
                lijn.Positie = If(positiesBehouden, regel.Positie, "")
                lijn.Omschrijving = regel.Omschrijving
                ' Units longer than 20 characters are cut, so a 25-character unit keeps its first
                ' 20.
                lijn.Eenheid = If(regel.Eenheid.Length > 20, regel.Eenheid.Substring(0, 20), regel.Eenheid)
                ' Onbekende aard → Naamloos, net als bij handmatig intypen.
                lijn.Meettype = If(Not regel.Meettype = "" AndAlso meettypes.ContainsKey(regel.Meettype.Trim()), meettypes(regel.Meettype.Trim()), 0)

                ' Aantal, prijs en artikel alleen bij posten.
                If regel.Soort = "P" Then
                    ' Only posts ("P") get a quantity, unit price and article; titles, subtitles
                    ' and text keep their defaults.
                    lijn.Aantal = regel.Hoeveelheid
                    lijn.ExtraKost = regel.Eenheidsprijs
                    ' The article number is stored as the line code even when it is not linked.
                    If Not regel.Artikelnummer = "" Then
                        lijn.Code = regel.Artikelnummer
                        If koppelen Then
                            Dim kandidaten = Await _diensten.Beheer.ElementKandidatenAsync(regel.Artikelnummer, System.Threading.CancellationToken.None)
                            ' Only an exact, case-insensitive code match among the candidates
                            ' links the article; every miss is counted for the final message.
                            Dim gevonden = kandidaten.FirstOrDefault(Function(c) String.Equals(c.Code, regel.Artikelnummer, StringComparison.OrdinalIgnoreCase))
                            If gevonden Is Nothing Then
                                nietGevonden += 1
                            Else
                                lijn.ArtType = gevonden.Type
                                lijn.ArtId = gevonden.Id
                                ' Marks the line so the insert step treats the linked article as
                                ' newly set.
                                lijn.ArtikelGewijzigd = True
                            End If
                        End If
                    End If
                End If

                teBewaren.Add(lijn)
            Next

            ' Kept positions switch renumbering off; nothing here switches it back on.
            If positiesBehouden Then
                _hernummeren = False
            End If

            ' Inserts the lines with an empty element list and returns the number of lines
            ' inserted, which is shown below.
            Dim aantal = Await VoegLijnenInAsync(teBewaren, New List(Of ElementMiddel), koppelen)
            ' The post count comes from the preview rows with kind "P", and the text reminds the
            ' user that nothing has been saved yet.
            _melding.Text =
                VertaalFuncties.VtF($"Meetstaat geïmporteerd: {aantal} lijnen ({voorbeeldrijen.Where(Function(r) r.Lijn.Soort = "P").Count()} posten)") &
                If(0 < nietGevonden, VertaalFuncties.VtF($", {nietGevonden} artikelnummer(s) niet gevonden"), "") & VertaalFuncties.Vt(". Onderbouw de posten rechts bij ""Onderbouwen"". Niet bewaard.")
        Catch ex As Exception
            ' Any failure during lookups, conversion or insertion is reported with the exception
            ' message.
            _melding.Text = VertaalFuncties.Vt("Importeren lukte niet: ") & ex.Message
        End Try
    End Function

#End Region

End Class
