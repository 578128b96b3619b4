' Replaces articles throughout an open quote, both in its post lines and in the resources
' (middelen) of its elements, with a replacement article the user picks for each found article,
' keeping quantities. The single async method loads saved conversions and article info, then
' builds a search dialog. It hands that dialog's controls and lists to an OfferteHandlers
' instance, which does the searching and builds the rows. Control loops back to that dialog until
' the user cancels or confirms. Confirmed choices get their target posts fetched, and
' Offertevervangen.Vervang first runs on JSON copies to preview the totals; only after a second
' confirmation does it run on the live lines and rows. Optionally the chosen pairs are stored as a
' named conversion, merged with an existing one of matching name.
Imports System.Text.Json
Imports Avalonia.Controls
Imports Avalonia.Interactivity
Imports Avalonia.Layout
Imports Avalonia.Media
Imports PrivoNix.Documenten
Imports PrivoNix.Offertes

Partial Public Class OfferteView
    Inherits UserControl

    Private _searchInput As TextBox
    Private _summaryText As TextBlock
    Private _vinkArtikelnummer As CheckBox
    Private _vinkOmschrijving As CheckBox
    Private _vinkLeverancier As CheckBox
    Private _vinkGroep As CheckBox
    ''' <summary>
    ''' Snapshot of the lines taken from _rijen at the start of each call. The handlers receive this
    ''' same list object and the final replacement works on it too, so it must not be swapped for
    ''' another list while the dialog is open.
    ''' </summary>
    Private _offerLines As List(Of OfferteLijn)
    ''' <summary>
    ''' Article info for the distinct articles in the quote, loaded once per call in the quote's
    ''' document language and passed to the handlers and to both Vervang runs.
    ''' </summary>
    Private _articleInfoByCode As Dictionary(Of String, ArtikelInfo)
    Private _vervangtekst As TextBox
    Private _zoekKnop As Button
    ''' <summary>
    ''' Found articles with their chosen target, filled by the handlers through the shared
    ''' reference; it is created before the handlers object and never reassigned afterwards.
    ''' </summary>
    Private _zoekKeuzes As List(Of VervangKeuze)
    Private _detailPanel As StackPanel
    Private _conversion As Omzetting
    Private _bouwRij As KeyMapper(Of VervangKeuze, Control)
    Private _omzettingNaam As TextBox
    Private _zoekActie As ResultFunc(Of Task)
    Private _conversionCombo As ComboBox
    Private _conversions As List(Of Omzetting)
    Private _toonNaar As KeyAction(Of VervangKeuze)
    ''' <summary>
    ''' Target per source article key (Artikel.Sleutel). It is recreated each time the search dialog
    ''' is confirmed, so targets from an earlier pass are not carried into a later one.
    ''' </summary>
    Private Doelen As Dictionary(Of String, VervangDoel)
    Private Naam As String
    ''' <summary>
    ''' Pairs for the conversion to be saved; filled only when saving is requested with a non-blank
    ''' name.
    ''' </summary>
    Private Paren As List(Of OmzettingPaar)

    ''' <summary>
    ''' Zoekt een reeks in alle posten van de offerte en in de middelen
    ''' van elementen en vervangt de gevonden artikels door een vervanger
    ''' die je per keuze aanduidt. De hoeveelheden blijven.
    ''' </summary>
    Private Async Function ZoekenEnVervangenAsync() As Task
        ' Nothing happens while moving is not allowed or no quote is loaded.
        If Not _magVerplaatsen OrElse _offerte Is Nothing Then Return
        Dim taal As Integer = 1
        ' Lines are read from the current rows first, so the search and the before-totals both see
        ' the quote as it stands now.
        _offerLines = _rijen.Select(Function(x) x.Lijn).ToList()

        Try
            _melding.Text = "Artikels van de offerte opzoeken…"
            taal = Documenttaal.OfNederlands(_offerte.Taal)
            _conversions = Await _diensten.Offertes.OmzettingenAsync()
            ' Only posts and resources with ArtType 1 to 5 and a positive ArtId are looked up; a
            ' line with ArtType 6 or ArtId 0 is skipped. A post and a resource with the same type
            ' and id collapse into one tuple through Distinct, so each article is requested once.
            Dim artikels = _offerLines.Where(Function(l) l.IsPost AndAlso l.ArtType >= 1 AndAlso l.ArtType <= 5 AndAlso l.ArtId > 0) _
                                      .Select(Function(l) (l.ArtType, l.ArtId)) _
                                      .Concat(_offerte.Middelen.Where(Function(m) m.ArtType >= 1 AndAlso m.ArtType <= 5 AndAlso m.ArtId > 0) _
                                                               .Select(Function(m) (m.ArtType, m.ArtId))) _
                                      .Distinct().ToList()
            _articleInfoByCode = Await _diensten.Offertes.ArtikelInfoAsync(artikels, taal)
            _melding.Text = ""
        Catch ex As Exception
            ' Any loading failure shows the message and ends the method without opening a dialog.
            _melding.Text = Vt("Zoeken en vervangen lukte niet: ") & ex.Message
            Return
        End Try

        ' Each call starts with an empty choice list and no selected conversion.
        _zoekKeuzes = New List(Of VervangKeuze)
        _conversion = Nothing

        ' Een eerder bewaarde omzetting brengt de zoek- en vervangtekst
        ' en de gekozen vervangers terug.
        _conversionCombo = New ComboBox() With {
            .ItemsSource = _conversions,
            .MinWidth = 340,
            .IsEnabled = _conversions.Count > 0,
            .PlaceholderText =
                If(_conversions.Count = 0,
                   "(nog geen omzettingen bewaard)",
                   "Een bewaarde omzetting gebruiken…")
        }
        ToolTip.SetTip(_conversionCombo, "Een omzetting die je eerder bewaarde: de zoek- en vervangtekst en de gekozen vervangers komen terug.")
        ' Disabled when no conversions exist, matching the combo.
        Dim omzetVerwijder As New Button() With {.Content = "Verwijderen",
                                                .IsEnabled = _conversions.Count > 0}
        omzetVerwijder.Classes.Add("Secondary")
        _searchInput = New TextBox() With {.Watermark = "bv. Niko Original wit", .MinWidth = 280}
        _vervangtekst = New TextBox() With {.Watermark = "bv. Niko Intense antraciet", .MinWidth = 280}
        ToolTip.SetTip(_vervangtekst, "Voor de voorstellen: de woorden die verschillen worden gewisseld in het artikelnummer en de omschrijving (Original → Intense, wit → antraciet). Leeg: geen voorstellen, je kiest zelf.")
        _vinkArtikelnummer = New CheckBox() With {.Content = "artikelnummer", .IsChecked = True}
        _vinkOmschrijving = New CheckBox() With {.Content = "omschrijving", .IsChecked = True}
        _vinkLeverancier = New CheckBox() With {.Content = "leverancier en merk", .IsChecked = True}
        _vinkGroep = New CheckBox() With {.Content = "groep", .IsChecked = True}
        _zoekKnop = New Button() With {.Content = "Zoeken"}
        _zoekKnop.Classes.Add("Primary")
        _detailPanel = New StackPanel() With {.Spacing = 2}
        ' Also serves as the status line for the validation and price-fetching messages further
        ' down.
        _summaryText = Kaart.CreateTextBlock("Typ wat je zoekt (alle woorden moeten voorkomen) en wat het wordt, en klik op Zoeken.", "Muted")
        _summaryText.TextWrapping = TextWrapping.Wrap
        Dim bewaarVink As New CheckBox() With {.Content = "Bewaren als omzetting, om in een volgende offerte te hergebruiken:"}
        _omzettingNaam = New TextBox() With {.MinWidth = 340, .MaxLength = 150, .Watermark = "naam, bv. Niko Original wit → Niko Intense antraciet"}

        ' Per keuze het "naar"-voorstel in kleur en een vink om te vervangen;
        ' zonder voorstel is de vervanger leeg tot je er een zoekt.
        _toonNaar = Sub(k)
                        ' Without a target the text turns grey, and the checkbox is disabled
                        ' below, so such a choice cannot be ticked.
                        If k.Naar Is Nothing Then
                            k.Tekst.Text = "Nog geen vervanger: zoek er een hieronder."
                            k.Tekst.Foreground = Thema.Borstel("#9AA3AE")
                        Else
                            ' Example: Score 0.87 appends "(voorstel, 87 %)"; a score of 1 or more
                            ' appends the same-number text; 0 or below appends nothing.
                            k.Tekst.Text = $"{k.Naar.Code} · {k.Naar.Omschrijving}" &
                                If(k.Naar.Score > 0 AndAlso k.Naar.Score < 1,
                                   VtF($"  (voorstel, {k.Naar.Score * 100:0} %)"),
                                   If(k.Naar.Score >= 1, Vt("  (zelfde nummer, reeks gewisseld)"), ""))
                            k.Tekst.Foreground = Thema.Borstel("#1F2933")
                        End If
                        k.Vink.IsEnabled = k.Naar IsNot Nothing
                    End Sub

        ' The search and its handlers work on the same controls and lists as this dialog.
        Dim handlers As New OfferteHandlers(Nothing) With {._owner = Me, ._searchInput = _searchInput, ._summaryText = _summaryText,
            ._vinkArtikelnummer = _vinkArtikelnummer, ._vinkOmschrijving = _vinkOmschrijving, ._vinkLeverancier = _vinkLeverancier, ._vinkGroep = _vinkGroep,
            ._offerLines = _offerLines, ._articleInfoByCode = _articleInfoByCode, ._vervangtekst = _vervangtekst, ._zoekKnop = _zoekKnop,
            ._zoekKeuzes = _zoekKeuzes, ._detailPanel = _detailPanel, ._omzettingNaam = _omzettingNaam,
            ._conversionCombo = _conversionCombo, ._conversions = _conversions, ._toonNaar = _toonNaar}
        ' Both delegates point at methods of the handlers object, so they can only be made once it
        ' exists; they are then copied back into it for its own use.
        _bouwRij = AddressOf handlers.BuildReplacementRow
        _zoekActie = AddressOf handlers.RunSearchAsync
        handlers._bouwRij = _bouwRij
        handlers._zoekActie = _zoekActie
        AddHandler _zoekKnop.Click, AddressOf handlers.OnButtonClick
        AddHandler _searchInput.KeyDown, AddressOf handlers.OnZoektekstKeyDown
        AddHandler _vervangtekst.KeyDown, AddressOf handlers.OnVervangtekstKeyDown
        AddHandler _conversionCombo.SelectionChanged, AddressOf handlers.OnSelectionChanged
        AddHandler omzetVerwijder.Click, AddressOf handlers.OnDeleteClick
        Dim inhoud As New StackPanel() With {.Spacing = 8}
        Dim inleiding = Kaart.CreateTextBlock("Zoek een reeks, merk, leverancier, groep, nummer of omschrijving in alle posten en in de middelen van elementen. Per gevonden artikel kies je de vervanger; met ""wordt"" krijg je een voorstel van hetzelfde merk met de woorden gewisseld. De hoeveelheden blijven, de prijzen worden opnieuw bepaald zoals deze offerte een artikel prijst.", "Muted")
        inleiding.TextWrapping = TextWrapping.Wrap
        inhoud.Children.Add(inleiding)
        Dim omzetRij As New StackPanel() With {.Orientation = Orientation.Horizontal, .Spacing = 8}
        omzetRij.Children.Add(_conversionCombo)
        omzetRij.Children.Add(omzetVerwijder)
        inhoud.Children.Add(omzetRij)
        ' Columns: label, search box, 16-pixel gap, "wordt" label, replace box, 12-pixel gap,
        ' button; the two star columns split the remaining width equally between the text boxes.
        Dim bovenste As New Grid() With {.ColumnDefinitions = New ColumnDefinitions("Auto,*,16,Auto,*,12,Auto")}
        Dim zoekLabel = Kaart.CreateTextBlock("Zoek", "FieldLabel")
        zoekLabel.VerticalAlignment = VerticalAlignment.Center
        zoekLabel.Margin = New Avalonia.Thickness(0, 0, 8, 0)
        bovenste.Children.Add(zoekLabel)
        Grid.SetColumn(_searchInput, 1)
        bovenste.Children.Add(_searchInput)
        Dim wordtLabel = Kaart.CreateTextBlock("wordt", "FieldLabel")
        wordtLabel.VerticalAlignment = VerticalAlignment.Center
        wordtLabel.Margin = New Avalonia.Thickness(0, 0, 8, 0)
        Grid.SetColumn(wordtLabel, 3)
        bovenste.Children.Add(wordtLabel)
        Grid.SetColumn(_vervangtekst, 4)
        bovenste.Children.Add(_vervangtekst)
        Grid.SetColumn(_zoekKnop, 6)
        bovenste.Children.Add(_zoekKnop)
        inhoud.Children.Add(bovenste)
        Dim zoekOpties As New StackPanel() With {.Orientation = Orientation.Horizontal, .Spacing = 14}
        zoekOpties.Children.Add(Kaart.CreateTextBlock("Zoeken in:", "Muted"))
        For Each vink As CheckBox In {_vinkArtikelnummer, _vinkOmschrijving, _vinkLeverancier, _vinkGroep}
            zoekOpties.Children.Add(vink)
        Next
        inhoud.Children.Add(zoekOpties)
        inhoud.Children.Add(_summaryText)
        inhoud.Children.Add(New Border() With {
                .BorderBrush = Thema.Borstel("#E3E7EB"),
                .BorderThickness = New Avalonia.Thickness(0, 1, 0, 1),
                .Padding = New Avalonia.Thickness(0, 4),
                .Child = New ScrollViewer() With {.Content = _detailPanel,
                                                  .MaxHeight = 380,
                                                  .HorizontalScrollBarVisibility = Primitives.ScrollBarVisibility.Disabled}})
        Dim bewaarRij As New StackPanel() With {.Orientation = Orientation.Horizontal, .Spacing = 8}
        bewaarRij.Children.Add(bewaarVink)
        bewaarRij.Children.Add(_omzettingNaam)
        inhoud.Children.Add(bewaarRij)

        AddHandler _searchInput.AttachedToVisualTree, AddressOf handlers.FocusSearchOnAttached

        ' Both options are read once and passed to the preview run and to the real run.
        Dim DescrMax = OfferteOpties.Lees("DescrMax255")
        Dim CopyPics = OfferteOpties.Lees("CopyPics")

' Target of every path back to the dialog. The same content panel is shown again, so the typed
' text, ticked boxes and found choices remain as they were.
ToonZoeken:
        Dim ok = Await Dialoog.ToonAsync(Vanaf, "Zoeken en vervangen", inhoud,
                                         1060, {"Annuleren", "Bekijken wat er verandert"})
        ' Only a result of 1 continues; any other result ends the method without changes.
        If ok <> 1 Then Return
        ' A choice counts only with a target and a ticked box; a box left ticked on a choice whose
        ' target is Nothing is ignored.
        Dim Keuzes = _zoekKeuzes.Where(Function(keuze) keuze.Naar IsNot Nothing _
                                       AndAlso keuze.Vink.IsChecked.GetValueOrDefault).ToList()
        ' The message tells apart "nothing searched yet" from "nothing ticked", then the dialog
        ' reopens.
        If Keuzes.Count = 0 Then
            _summaryText.Text = If(_zoekKeuzes.Count = 0,
                "Zoek eerst wat je wil vervangen.",
                "Vink minstens één artikel met een vervanger aan.")
            GoTo ToonZoeken
        End If

        ' Word swaps built from the trimmed search text and the replace text; they are listed in
        ' the preview and passed to both Vervang runs.
        Dim Wissels As List(Of (Van As String, Naar As String)) =
            Offertevervangen.Wissels(If(_searchInput.Text, "").Trim(), If(_vervangtekst.Text, ""))

        ' De prijzen per vervanger ophalen, voor elke vervanger één keer.
        Doelen = New Dictionary(Of String, VervangDoel)
        ' Cache by target key, so that each target is fetched once: three source articles with the
        ' same target cause one NieuwePostAsync call and share one VervangDoel. A Nothing result
        ' is cached too, so a missing target is not requested again.
        Dim doelPerSleutel As New Dictionary(Of String, VervangDoel)
        Dim nietGevonden As New List(Of String)
        Try
            _summaryText.Text = "Prijzen ophalen…"
            For Each keuze In Keuzes
                Dim sleutel = Offerteacties.ArtikelSleutel(keuze.Naar.Type, keuze.Naar.Id)
                Dim Doel As VervangDoel = Nothing
                If Not doelPerSleutel.TryGetValue(sleutel, Doel) Then
                    Dim Post = Await _diensten.Offertes.NieuwePostAsync(_id, keuze.Naar.Type, keuze.Naar.Id, _offerte.Taal)
                    If Post IsNot Nothing Then
                        Dim midNaar As ElementMiddel = Nothing
                        ' Type 5 targets get no resource and keep Middel as Nothing; other types
                        ' take the first resource returned, or Nothing when none comes back.
                        If keuze.Naar.Type <> 5 Then
                            midNaar = (Await _diensten.Offertes.NieuweMiddelenAsync(keuze.Naar.Type, keuze.Naar.Id, taal)).FirstOrDefault()
                        End If
                        Doel = New VervangDoel() With {.Post = Post, .Middel = midNaar}
                    End If
                    doelPerSleutel(sleutel) = Doel
                End If
                ' Unresolved targets are listed by code and left out of Doelen, so their source
                ' articles stay unchanged.
                If Doel Is Nothing Then
                    nietGevonden.Add(keuze.Naar.Code)
                Else
                    Doelen(keuze.Artikel.Sleutel) = Doel
                End If
            Next
            _summaryText.Text = ""
        Catch ex As Exception
            ' A fetch failure reopens the dialog; partly filled Doelen is recreated on the next
            ' pass.
            _summaryText.Text = Vt("Prijzen ophalen lukte niet: ") & ex.Message
            GoTo ToonZoeken
        End Try

        ' With no resolved target at all there is nothing to replace, so the dialog reopens.
        If Doelen.Count = 0 Then
            _summaryText.Text = "De gekozen vervangers bestaan niet (meer) in de bibliotheek."
            GoTo ToonZoeken
        End If
        ' The JSON round trip makes independent copies of lines and resources, so the preview run
        ' of Vervang changes only the copies and the live quote stays untouched until confirmed.
        Dim lijnen As List(Of OfferteLijn) =
            JsonSerializer.Deserialize(Of List(Of OfferteLijn))(
                JsonSerializer.Serialize(_offerLines))
        Dim middelen As List(Of ElementMiddel) =
            JsonSerializer.Deserialize(Of List(Of ElementMiddel))(
                JsonSerializer.Serialize(_offerte.Middelen))
        Dim voorlopig = _voorlopig
        Dim voorbeeld = Offertevervangen.Vervang(lijnen, middelen, Doelen, _articleInfoByCode, Wissels,
                                          voorlopig, DescrMax, CopyPics)

        ' Titles are set on the copies before their totals are computed.
        Offerteberekening.ZetTitels(lijnen)

        ' Wat er verandert, vooraf tonen en pas na instemming doorvoeren
        Dim voordien = Offerteberekening.Totalen(_offerLines)
        ' Before-totals come from the live lines, after-totals from the modified copies.
        Dim nadien = Offerteberekening.Totalen(lijnen)
        Dim toelichting As New StackPanel() With {.Spacing = 8}
        toelichting.Children.Add(Kaart.CreateTextBlock(VtF($"{voorbeeld.Posten} post{VerkoopTaal.PluralSuffix(voorbeeld.Posten, "en")} en {voorbeeld.Middelen} middel{VerkoopTaal.PluralSuffix(voorbeeld.Middelen, "en")} in {voorbeeld.Elementen.Count} element{VerkoopTaal.PluralSuffix(voorbeeld.Elementen.Count, "en")} krijgen een ander artikel."), "FieldLabel"))
        toelichting.Children.Add(Kaart.Regel("Verkoop", $"{Fmt.Euro(voordien.Verkoop)} → {Fmt.Euro(nadien.Verkoop)}", Nothing))
        ' Cost and margin rows are hidden when GeenKost is set; a margin without a value shows as
        ' a dash.
        If Not GeenKost Then
            toelichting.Children.Add(Kaart.Regel("Kost", $"{Fmt.Euro(voordien.Kost)} → {Fmt.Euro(nadien.Kost)}", Nothing))
            toelichting.Children.Add(Kaart.Regel("Marge",
                                     $"{If(voordien.WinstPct.HasValue, Fmt.Pct(voordien.WinstPct, 1), "–")} → " &
                                     $"{If(nadien.WinstPct.HasValue, Fmt.Pct(nadien.WinstPct, 1), "–")}", Nothing))
        End If
        ' Per artikel de gekozen vervanger tonen, tot 300.
        Dim nakijk As New StackPanel() With {.Spacing = 2}
        ' The lookup holds Doelen so its method can filter choices to those with a target; the
        ' review list shows at most 300 of them.
        Dim doelZoeker As New OmzettingLookup With {.Doelen = Doelen}
        For Each keuze In Keuzes.Where(AddressOf doelZoeker.HasDoelForKeuze).Take(300)
            nakijk.Children.Add(New TextBlock() With {
                .Text = $"{keuze.Artikel.Code} {keuze.Artikel.Omschrijving}  →  {keuze.Naar.Code} {keuze.Naar.Omschrijving}",
                .FontSize = 12, .TextTrimming = TextTrimming.CharacterEllipsis})
        Next
        toelichting.Children.Add(New ScrollViewer() With {.Content = nakijk, .MaxHeight = 260})
        Dim uitleg As New List(Of String) From {
            "De hoeveelheden blijven. De prijzen komen uit de bibliotheek zoals deze offerte ze bepaalt; de extra kost van die posten valt weg en een vergrendelde prijs niet meer vergrendeld."}
        ' Skipped resources, unresolved targets and word swaps each add a note only when there is
        ' something to report.
        If voorbeeld.Overgeslagen > 0 Then
            uitleg.Add(VtF($"{voorbeeld.Overgeslagen} middel{VerkoopTaal.PluralSuffix(voorbeeld.Overgeslagen, "en")} dat een element is of zou worden, blijft staan (dieper dan element in element kan niet, zoals in TALTENIX)."))
        End If
        If nietGevonden.Count > 0 Then
            uitleg.Add(VtF($"Niet meer in de bibliotheek: {String.Join(", ", nietGevonden.Distinct())}."))
        End If
        If Wissels.Count > 0 Then
            uitleg.Add(VtF($"Eigen omschrijvingen krijgen de woorden gewisseld ({String.Join(", ", Wissels.Select(Function(w) $"{w.Van} → {w.Naar}"))}); omschrijvingen uit de bibliotheek worden die van het nieuwe artikel."))
        End If
        uitleg.Add("Ctrl+Z maakt het ongedaan; bewaard wordt pas als je bewaart.")
        For Each s In uitleg
            Dim regel = Kaart.CreateTextBlock(s, "Muted")
            regel.TextWrapping = TextWrapping.Wrap
            toelichting.Children.Add(regel)
        Next
        Dim bevestig = Await Dialoog.ToonAsync(Vanaf, "Zoeken en vervangen: nakijken", toelichting,
                                               820, {"Terug", "Vervangen"})
        ' Any result other than 1 returns to the search dialog rather than ending, so the choices
        ' can still be adjusted.
        If bevestig <> 1 Then GoTo ToonZoeken
        If Not _rijen.Any() Then Return

        ' The same call now runs on the live lines and resources with the same targets, swaps and
        ' options as the preview.
        Dim uitkomst = Offertevervangen.Vervang(_offerLines,
                                           _offerte.Middelen, Doelen, _articleInfoByCode, Wissels,
                                           _voorlopig, DescrMax, CopyPics)
        For Each elem In uitkomst.Elementen
            _offerte.GewijzigdeElementen.Add(elem)
        Next
        ' The resource lookup by CompositionId is rebuilt because Vervang changed the resources it
        ' was built from.
        _middelen = _offerte.Middelen.ToLookup(Function(m) m.CompositionId)
        Dim gewijzigd = uitkomst.Gewijzigd.ToHashSet()
        ' Only rows whose line Vervang reports as changed are replaced. Each new row wraps the
        ' same line object and keeps MagBewerken. It also takes over the Gewijzigd handler, which
        ' is detached from the old row.
        For i = 0 To _rijen.Count - 1
            Dim rij = _rijen(i)
            If Not gewijzigd.Contains(rij.Lijn) Then Continue For
            Dim nieuweRij = New OfferteRij(rij.Lijn) With {.MagBewerken = rij.MagBewerken}
            RemoveHandler rij.Gewijzigd, AddressOf RijGewijzigd
            AddHandler nieuweRij.Gewijzigd, AddressOf RijGewijzigd
            _rijen(i) = nieuweRij
        Next
        NaActie()
        ' The after-total in this message is computed from the live lines once the replacement is
        ' done.
        Dim Melding = VtF($"{uitkomst.Posten} post{VerkoopTaal.PluralSuffix(uitkomst.Posten, "en")} en {uitkomst.Middelen} middel{VerkoopTaal.PluralSuffix(uitkomst.Middelen, "en")} vervangen ({Fmt.Euro(voordien.Verkoop)} → {Fmt.Euro(Offerteberekening.Totalen(_offerLines).Verkoop)}). Ctrl+Z maakt het ongedaan. Niet bewaard.")
        Naam = If(_omzettingNaam.Text, "").Trim()
        doelZoeker.Naam = Naam
        ' Saving needs both the ticked box and a non-blank name; otherwise the replacement stands
        ' and only the message is shown.
        If bewaarVink.IsChecked.GetValueOrDefault() Then
            If Naam <> "" Then
                Try
                    ' An existing conversion is picked with NaamMatches, using the name assigned
                    ' to the lookup just above.
                    Dim bestaande = _conversions.FirstOrDefault(AddressOf doelZoeker.NaamMatches)
                    Paren = Keuzes.Where(AddressOf doelZoeker.HasDoelForKeuzeAgain).Select(
                        Function(x) New OmzettingPaar() With {
                            .VanType = x.Artikel.Type, .VanId = x.Artikel.Id,
                            .VanCode = x.Artikel.Code, .VanOmschrijving = x.Artikel.Omschrijving,
                            .NaarType = x.Naar.Type, .NaarId = x.Naar.Id,
                            .NaarCode = x.Naar.Code, .NaarOmschrijving = x.Naar.Omschrijving}).ToList()
                    ' A separate copy, so adding the existing pairs leaves Paren itself unchanged.
                    Dim bewaarParen = Paren.ToList()
                    If bestaande IsNot Nothing Then
                        Dim ontwerp As New OmzettingDraft With {.Paren = Paren}
                        ' Existing pairs for which the draft's HasNoMatchingPair holds are kept
                        ' next to the new ones.
                        bewaarParen.AddRange(bestaande.Paren.Where(AddressOf ontwerp.HasNoMatchingPair))
                    End If
                    ' Id is 0 when no existing conversion was found; otherwise the existing id is
                    ' reused.
                    Await _diensten.Offertes.BewaarOmzettingAsync(New Omzetting() With {
                        .Id = If(bestaande?.Id, 0), .Naam = Naam,
                        .Zoek = If(_searchInput.Text, "").Trim(), .Vervang = If(_vervangtekst.Text, "").Trim(),
                        .Paren = bewaarParen})
                    Melding &= VtF($" Omzetting ""{Naam}"" bewaard ({bewaarParen.Count} paren).")
                Catch ex As Exception
                    ' A save failure only extends the message; the replacement already applied
                    ' stays in place.
                    Melding &= Vt(" Omzetting bewaren lukte niet: ") & ex.Message
                End Try
            End If
        End If
        _melding.Text = Melding
    End Function

End Class
