' Builds three parts of the quote screen: the read-only description column of the lines grid, the
' header card with the quote's own fields, and the totals bar. An edited row goes through
' RijGewijzigd, which recalculates that line with Reken and then calls Herteken. Herteken
' recomputes titles, title factors and totals for every row and rebuilds the bar from Totaalblok
' blocks. The header card and ZetKopTaal share the _kopTaal dropdown and the _kopTaalStil flag.
' Each edit sets _gewijzigd, which Herteken turns into the unsaved notice.
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Controls.Documents
Imports Avalonia.Controls.Templates
Imports Avalonia.Data
Imports Avalonia.Input
Imports Avalonia.Layout
Imports Avalonia.Media
Imports Avalonia.Threading
Imports PrivoNix.Documenten
Imports PrivoNix.Offertes
Imports PrivoNix.Relaties

Partial Public Class OfferteView
    Inherits UserControl
    Implements IHerkenbaar, ILaadbaar

    ''' <summary>De omschrijvingskolom: de lijnen springen naargelang hun type in (titels niet, subtitels wat, de rest meer),
    ''' met de code ervoor, ◆ voor een element en rechts de markering voor een pagina-einde. Lijnen met titel X staan schuin.
    ''' De kolom is enkel leesbaar.</summary>
    Private Function OmschrijvingKolom() As DataGridTemplateColumn
        ' The star width lets the description take whatever width the grid has left, while
        ' MinWidth keeps at least 260 pixels for it.
        Dim k As New DataGridTemplateColumn() With {.Header = "Omschrijving", .Width = New DataGridLength(1, DataGridLengthUnitType.Star), .MinWidth = 260}
        k.IsReadOnly = True
        ' The False argument turns off control recycling, so each row keeps its own cell. The
        ' code, diamond and italic style are read from r.Lijn only once, when the cell is built.
        k.CellTemplate = New FuncDataTemplate(Of OfferteRij)(
            Function(r, naamruimte)
                ' A missing row item gets an empty TextBlock instead of a cell.
                If r Is Nothing Then Return New TextBlock()
                Dim inspringing As Integer = If(r.Lijn.IsTitel, 0, If(r.Lijn.Titel = "S", 10, 22))
                ' De inspringing zit in de marge rond de cel.
                Dim cel As New DockPanel() With {.Margin = New Thickness(6 + inspringing, 4, 6, 4), .VerticalAlignment = VerticalAlignment.Center}

                ' De code links en begrensd in breedte: zo wordt de omschrijving niet weggedrukt wanneer een code lang is.
                If r.Lijn.Code <> "" Then
                    Dim code As New TextBlock() With {.Text = r.Lijn.Code, .FontSize = 11, .Foreground = Thema.Borstel("#5F6773"), .VerticalAlignment = VerticalAlignment.Center, .Margin = New Thickness(0, 0, 8, 0), .MaxWidth = 140, .TextTrimming = TextTrimming.CharacterEllipsis}
                    DockPanel.SetDock(code, Dock.Left)
                    cel.Children.Add(code)
                End If
                ' Only element lines get the blue diamond, docked left after the code so it sits
                ' between the code and the description.
                If r.Lijn.IsElement Then
                    Dim ruit As New TextBlock() With {.Text = "◆", .FontSize = 9, .Foreground = Thema.Borstel("#0A72C2"), .VerticalAlignment = VerticalAlignment.Center, .Margin = New Thickness(0, 0, 6, 0)}
                    ToolTip.SetTip(ruit, "Element: kostprijzen en uren komen uit zijn middelen (rechts).")
                    DockPanel.SetDock(ruit, Dock.Left)
                    cel.Children.Add(ruit)
                End If
                ' De markering voor een pagina-einde na deze lijn, rechts in de cel.
                Dim paginaEinde As New TextBlock() With {.FontSize = 10, .Foreground = Thema.Borstel("#8A5A00"), .VerticalAlignment = VerticalAlignment.Center, .Margin = New Thickness(8, 0, 0, 0)}
                ' The page-break marker is bound to PaginaEindeTekst on the row, so toggling a
                ' break updates it without rebuilding the cell.
                paginaEinde.Bind(TextBlock.TextProperty, New Binding("PaginaEindeTekst"))
                ToolTip.SetTip(paginaEinde, "Bij het afdrukken begint na deze lijn een nieuwe pagina (Acties ▾ of rechtsklik › Pagina-einde).")
                DockPanel.SetDock(paginaEinde, Dock.Right)
                cel.Children.Add(paginaEinde)

                ' The italic style is decided once from Titel "X" when the cell is built, unlike
                ' the bound text.
                Dim omschrijving As New TextBlock() With {.TextTrimming = TextTrimming.CharacterEllipsis, .VerticalAlignment = VerticalAlignment.Center, .FontStyle = If(r.Lijn.Titel = "X", FontStyle.Italic, FontStyle.Normal)}
                omschrijving.Bind(TextBlock.TextProperty, New Binding("Omschrijving"))
                ToolTip.SetTip(omschrijving, r.Lijn.Omschrijving)
                ' The description is added last, so the DockPanel gives it all the width between
                ' the left-docked code and diamond and the right-docked marker.
                cel.Children.Add(omschrijving)
                Return cel
            End Function, False)
        Return k
    End Function

    ''' <summary>Zet de taal van de offerte (de tekst van de rijen wijzigt niet); de dropdown volgt,
    ''' zonder dat zijn wijziging opnieuw verwerkt wordt.</summary>
    Private Sub ZetKopTaal(taal As Integer)
        ' Without a loaded quote nothing changes, not even the dropdown or the modified flag.
        If _offerte Is Nothing Then Exit Sub
        _offerte.Taal = taal
        _gewijzigd = True
        If _kopTaal Is Nothing Then Exit Sub
        ' The flag is raised only while SelectedIndex is assigned. Finally clears it even if that
        ' assignment throws, so later choices by the user are not ignored.
        _kopTaalStil = True
        Try
            ' This uses the same mapping as KopKaart's initial selection: the value from
            ' Documenttaal.OfNederlands minus one, so a result of 1 selects the first language.
            _kopTaal.SelectedIndex = Documenttaal.OfNederlands(taal) - 1
        Finally
            _kopTaalStil = False
        End Try
    End Sub

    ''' <summary>De kaart bovenaan met de gegevens van de offerte: omschrijving, referentie, status, datums, taal en goedkeuring.</summary>
    Private Function KopKaart(bewerk As Boolean) As Control
        ' One binder serves all header fields: it holds the quote, receives their change events
        ' and lays them out in its grid.
        Dim binder As New FormFieldBinder()
        binder.Owner = Me
        binder.Offerte = _offerte
        _omschrijving = New TextBox() With {.Text = binder.Offerte.Omschrijving, .IsEnabled = bewerk}
        _ref = New TextBox() With {.Text = binder.Offerte.ReferentieKlant, .IsEnabled = bewerk}
        ' Prepending (0, "(geen)") makes index 0 the no-status choice. If no status matches,
        ' FindIndex returns -1 and Math.Max turns it into 0. Tag keeps the code and text pairs so
        ' an index can be mapped back to a code.
        Dim statussen As New List(Of (Integer, String)) From {(0, "(geen)")}
        statussen.AddRange(_keuzes.Statussen)
        _status = New ComboBox() With {.ItemsSource = statussen.Select(Function(x) x.Item2).ToList(), .HorizontalAlignment = HorizontalAlignment.Stretch, .SelectedIndex = Math.Max(0, statussen.FindIndex(AddressOf binder.MatchesStatusCode)), .IsEnabled = bewerk, .Tag = statussen}
        _geldig = New CalendarDatePicker() With {.SelectedDate = binder.Offerte.GeldigTot, .HorizontalAlignment = HorizontalAlignment.Stretch, .IsEnabled = bewerk}
        _opvolgen = New CalendarDatePicker() With {.SelectedDate = binder.Offerte.Opvolgen, .HorizontalAlignment = HorizontalAlignment.Stretch, .IsEnabled = bewerk}
        _goedgekeurd = New CheckBox() With {.Content = "Goedgekeurd door de klant", .IsChecked = binder.Offerte.Goedgekeurd, .IsEnabled = bewerk}
        Dim talen As List(Of Keuze) = Documenttaal.Talen()
        ' The dropdown shows only the texts; Tag keeps the full Keuze list in the same order, so
        ' SelectedIndex maps back to a language.
        _kopTaal = New ComboBox() With {.ItemsSource = talen.Select(Function(x) TaalKeuze(x.Tekst)).ToList(), .HorizontalAlignment = HorizontalAlignment.Stretch, .SelectedIndex = Documenttaal.OfNederlands(binder.Offerte.Taal) - 1, .IsEnabled = bewerk, .Tag = talen}
        ToolTip.SetTip(_kopTaal, "De taal van de offerte: nieuwe posten en middelen krijgen de omschrijving van hun artikel in deze taal, en de afdruk is in deze taal. Bij een andere taal kan je ook de bestaande omschrijvingen laten vertalen.")
        ' The Actief flag is reset after the initial values are filled in and before any handler is
        ' attached.
        binder.Actief = False

        ' _kopTaal is not in this list; its changes arrive through SelectionChanged instead.
        Dim velden As Control() = {_omschrijving, _ref, _status, _geldig, _opvolgen, _goedgekeurd}
        For Each veld As Control In velden
            AddHandler veld.PropertyChanged, AddressOf binder.OnPropertyChanged
        Next
        AddHandler _kopTaal.SelectionChanged, AddressOf binder.OnSelectionChangedAsync
        ' Activeer is queued at Background priority, so it runs only after the dispatcher has
        ' handled higher-priority work such as the new controls' first layout.
        Dispatcher.UIThread.Post(New Action(AddressOf binder.Activeer), DispatcherPriority.Background)

        ' There are six field columns with 12-pixel gaps between them, and the first is twice as
        ' wide. The indexes passed to AddField (0, 2, … 10) are the field columns; the odd indexes
        ' are gaps.
        binder.Grid = New Grid() With {.ColumnDefinitions = New ColumnDefinitions("2*,12,*,12,*,12,*,12,*,12,*"), .RowDefinitions = New RowDefinitions("Auto,Auto")}
        Dim veldToevoegen As Action(Of String, Control, Integer) = AddressOf binder.AddField
        veldToevoegen("Omschrijving", _omschrijving, 0)
        veldToevoegen("Referentie klant", _ref, 2)
        veldToevoegen("Status", _status, 4)
        veldToevoegen("Geldig tot", _geldig, 6)
        veldToevoegen("Opvolgen op", _opvolgen, 8)
        veldToevoegen("Taal", _kopTaal, 10)

        Dim inhoud As New StackPanel() With {.Spacing = 6}
        inhoud.Children.Add(binder.Grid)
        Dim onder As New StackPanel() With {.Orientation = Orientation.Horizontal, .Spacing = 24}
        onder.Children.Add(_goedgekeurd)
        ' The price text starts empty and is filled in by KopTekstBijwerken right after it is
        ' created, before it is placed in the card.
        _prijzenTekst = Kaart.CreateTextBlock("", New String() {"Muted"})
        _prijzenTekst.VerticalAlignment = VerticalAlignment.Center
        ToolTip.SetTip(_prijzenTekst, "Hoe ingevoegde artikels en elementen geprijsd worden (Calculatie…).")
        KopTekstBijwerken()
        onder.Children.Add(TekstEnCalculatieKnoppen(bewerk))
        onder.Children.Add(_prijzenTekst)
        inhoud.Children.Add(onder)
        Dim rand As New Border() With {.Child = inhoud}
        rand.Classes.Add("Card")
        Return rand
    End Function

    ''' <summary>Een rij werd aangepast: herreken de lijn, pas dezelfde artikels aan en teken de totalen opnieuw.</summary>
    Private Sub RijGewijzigd(r As OfferteRij)
        ' The order matters: the line is recalculated before matching articles are adjusted, and
        ' Herteken then reads every line for the totals.
        Reken(r.Lijn)
        ZelfdeArtikelsAanpassen(r)
        _gewijzigd = True
        Herteken()
        ' The detail panel is only redrawn when the edited row is the selected one, so it shows
        ' the recalculated values.
        If _grid.SelectedItem Is r Then ToonDetail()
    End Sub

    ''' <summary>Herrekent een post: een element uit zijn middelen, een gewone post op zichzelf.</summary>
    Private Sub Reken(l As OfferteLijn)
        If l.IsPost Then
            ' An element is recalculated only when it has resources. An element without resources
            ' is left as it is, because the gewone-post branch below skips elements too.
            If l.IsElement AndAlso _middelen(l.CompositionId).Any() Then
                Offerteberekening.HerrekenElement(l, _middelen(l.CompositionId))
                Return
            End If
            If Not l.IsElement Then Offerteberekening.BerekenPost(l)
        End If
    End Sub

    ''' <summary>Zet de titels en titelfactoren van alle rijen en bouwt de totalen onderaan opnieuw op.</summary>
    Private Sub Herteken()
        ' The lines are collected in row order, so factoren(i) belongs to _rijen(i).
        Dim lijnen As List(Of OfferteLijn) = _rijen.Select(Function(r) r.Lijn).ToList()
        Offerteberekening.ZetTitels(lijnen)
        Dim factoren As Double() = Offerteberekening.Titelfactoren(lijnen)
        For i As Integer = 0 To _rijen.Count - 1
            _rijen(i).Titelfactor = factoren(i)
            _rijen(i).Meld(Nothing)
        Next
        Dim totaal As OfferteTotalen = Offerteberekening.Totalen(lijnen)
        ' The bar is emptied and rebuilt on every call rather than updated in place.
        _totalen.Children.Clear()
        ' The margin is profit as a percentage of sales, and empty when sales are zero so there is
        ' no division by zero. Example: sales 1000 and cost 750 give (1000 − 750) / 1000 × 100 =
        ' 25%.
        Dim marge As Double? = If(totaal.Verkoop = 0, New Double?(), (totaal.Verkoop - totaal.Kost) / totaal.Verkoop * 100)
        _totalen.Children.Add(Totaalblok("Verkoop", Fmt.Euro(totaal.Verkoop), "excl. btw, posten × titelhoeveelheid", "#0A72C2"))
        ' With GeenKost set, the Kost and Winst blocks are left out, so only Verkoop, Uren and
        ' possibly Varianten remain.
        If Not GeenKost Then
            _totalen.Children.Add(Totaalblok("Kost", Fmt.Euro(totaal.Kost), VertaalFuncties.VtF($"materiaal {Fmt.EuroKort(totaal.KostMateriaal)} · arbeid {Fmt.EuroKort(totaal.KostArbeid)} · materieel {Fmt.EuroKort(totaal.KostMaterieel)} · oa {Fmt.EuroKort(totaal.KostOnderaanneming)}"), "#E3A21A"))
            ' The stripe is red when profit is negative and green otherwise. The subline is empty
            ' when no margin could be computed.
            _totalen.Children.Add(Totaalblok("Winst", Fmt.Euro(totaal.Verkoop - totaal.Kost), If(marge.HasValue, Fmt.Pct(marge, 1) & VertaalFuncties.Vt(" marge"), ""), If(totaal.Verkoop - totaal.Kost < 0, "#D64545", "#81C019")))
        End If
        ' The average price per hour is shown only when there are hours, which avoids dividing by
        ' zero. Example: 2000 of labour sales over 40 hours gives 50 per hour. Hours are shown
        ' with at most one decimal.
        _totalen.Children.Add(Totaalblok("Uren", totaal.Uren.ToString("#,##0.#"), If(totaal.Uren > 0, VertaalFuncties.VtF($"gemiddeld {Fmt.Prijs(totaal.VerkoopArbeid / totaal.Uren)}/u verkocht"), ""), "#B8C0CA"))
        ' Variant posts are summed separately, and their block appears only when that sum is
        ' nonzero.
        Dim varianten As Double = lijnen.Where(Function(l) l.IsPost AndAlso l.IsVariant).Sum(Function(l) l.Totaal)
        If varianten <> 0 Then
            _totalen.Children.Add(Totaalblok("Varianten", Fmt.Euro(varianten), "niet in het totaal", "#B8C0CA"))
        End If
        ' The notice is set only while there are unsaved changes; it is not cleared here
        ' otherwise.
        If _gewijzigd Then _melding.Text = "Niet bewaard."
        LegStapVast()
        ' The worksheet and analysis views are refreshed only if they exist.
        _werkblad?.Vernieuw()
        _analyse?.VernieuwLater()
    End Sub

    ''' <summary>Een blok in de totalenbalk: titel, waarde en een regel eronder, met een gekleurde streep links.</summary>
    Private Shared Function Totaalblok(titel As String, waarde As String, onder As String, kleur As String) As Control
        Dim tekst As New StackPanel() With {.Spacing = 1}
        tekst.Children.Add(New TextBlock() With {.Text = titel, .FontSize = 11, .Foreground = Thema.Borstel("#5F6773")})
        tekst.Children.Add(New TextBlock() With {.Text = waarde, .FontSize = 18, .FontWeight = FontWeight.SemiBold})
        tekst.Children.Add(New TextBlock() With {.Text = onder, .FontSize = 11, .Foreground = Thema.Borstel("#5F6773")})
        ' The 3-pixel stripe is docked left, and the text stack, added last, fills the rest. The
        ' 28-pixel right margin spaces the blocks apart in the bar.
        Dim streep As New Border() With {.Width = 3, .Background = Thema.Borstel(kleur), .CornerRadius = New CornerRadius(2), .Margin = New Thickness(0, 0, 10, 0)}
        Dim blok As New DockPanel() With {.Margin = New Thickness(0, 4, 28, 8)}
        DockPanel.SetDock(streep, Dock.Left)
        blok.Children.Add(streep)
        blok.Children.Add(tekst)
        Return blok
    End Function

End Class
