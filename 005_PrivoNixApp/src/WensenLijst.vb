' Shows a filterable, sortable list of wish cards on the left and a detail panel for the selected
' wish on the right. The constructor builds the status and sort choices from the list kind and the
' user's admin flag, and wires every filter change to Vul. Vul filters _v.Alle through HoortBij,
' PastBijStatus and PastBijZoeken, sorts the result, rebuilds the cards and the count text, keeps
' or moves the selection, and then lets Markeer highlight it. _gekozen holds the selected id, and
' _randen maps each shown id to its card border for highlighting and scrolling. _bezig lets Kies
' reset the filters without triggering intermediate refills.
Option Strict On
Option Explicit On

Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Controls.Primitives
Imports Avalonia.Layout
Imports PrivoNix.Wensen

''' <summary>
''' Lijst van wensen met filters en detailkaart ernaast.
''' </summary>
Friend Class WensenLijst
    Inherits UserControl

    ''' <summary>
    ''' These texts serve both as combo box items and as the values that PastBijStatus and Vul
    ''' compare the selected item against, so changing a text changes both the display and the
    ''' matching.
    ''' </summary>
    Private Const AlleStatussen As String = "Alle statussen"
    Private Const OpenVoorStemmen As String = "Open voor stemmen"
    Private Const NietGepubliceerd As String = "Niet gepubliceerd"
    Private Const MeesteStemmen As String = "Meeste stemmen"
    Private Const Nieuwste As String = "Nieuwste eerst"
    Private Const LaatstGewijzigd As String = "Laatst gewijzigd"
    Private Const OpStatus As String = "Op status"

    Private ReadOnly _v As WensenView
    Friend ReadOnly Property Soort As WensenSoort

    Private ReadOnly _zoek As TextBox
    Private ReadOnly _status As ComboBox
    Private ReadOnly _sorteer As ComboBox
    Private ReadOnly _aantal As TextBlock
    Private ReadOnly _kaarten As StackPanel
    Private ReadOnly _detail As WensDetailPaneel
    ''' <summary>
    ''' Holds the border of each card currently shown, keyed by wish id. It is cleared and refilled
    ''' on every Vul.
    ''' </summary>
    Private ReadOnly _randen As Dictionary(Of Integer, Avalonia.Controls.Border)
    ''' <summary>
    ''' Id of the selected wish. It is 0 when the filtered list is empty.
    ''' </summary>
    Private _gekozen As Integer
    ''' <summary>
    ''' True while Kies clears the filters, so that the change events raised by the text box and
    ''' combo box return early from Vul.
    ''' </summary>
    Private _bezig As Boolean

    Friend Sub New(v As WensenView, lijstSoort As WensenSoort)
        _zoek = New TextBox With {.Watermark = "Zoeken in titel, omschrijving en antwoord…", .MinHeight = 34}
        _status = New ComboBox With {.MinWidth = 170, .Margin = New Thickness(8, 0, 0, 0), .VerticalAlignment = VerticalAlignment.Center}
        _sorteer = New ComboBox With {.MinWidth = 150, .Margin = New Thickness(8, 0, 0, 0), .VerticalAlignment = VerticalAlignment.Center}
        _aantal = Kaart.CreateTextBlock("", "Muted")
        _kaarten = New StackPanel With {.Spacing = 8, .Margin = New Thickness(0, 0, 12, 12)}
        _randen = New Dictionary(Of Integer, Avalonia.Controls.Border)
        _v = v : Soort = lijstSoort
        _detail = New WensDetailPaneel(v, Me)

        ' Worked example for an admin on the Alle list: Alle statussen, Nieuw, Open voor stemmen,
        ' the five fixed statuses, Ingetrokken, Niet gepubliceerd. Nieuw is inserted at index 1 so
        ' it follows the catch-all entry.
        Dim statussen = New List(Of String) From {AlleStatussen}
        If lijstSoort = WensenSoort.Alle Then statussen.Add(OpenVoorStemmen)
        For Each s In {WensStatus.InBehandeling, WensStatus.Uitgevoerd, WensStatus.InUitvoering, WensStatus.Afgekeurd, WensStatus.Duplicaat}
            statussen.Add(WensStatussen.Tekst(s))
        Next
        If lijstSoort = WensenSoort.Eigen OrElse v.Wie.Beheerder Then statussen.Insert(1, WensStatussen.Tekst(WensStatus.Nieuw)) : statussen.Add(WensStatussen.Tekst(WensStatus.Ingetrokken))
        If v.Wie.Beheerder AndAlso lijstSoort = WensenSoort.Alle Then statussen.Add(NietGepubliceerd)
        ' The status filter is hidden for TeBeoordelen because HoortBij admits only Nieuw wishes
        ' there. Index 0 keeps every list on the catch-all entry.
        _status.ItemsSource = statussen : _status.SelectedIndex = 0 : _status.IsVisible = lijstSoort <> WensenSoort.TeBeoordelen
        _sorteer.ItemsSource = New List(Of String) From {MeesteStemmen, Nieuwste, LaatstGewijzigd, OpStatus}
        ' Default sort order: Eigen uses index 2 (Laatst gewijzigd), Alle uses index 0 (Meeste
        ' stemmen), and any other kind uses index 1 (Nieuwste eerst).
        _sorteer.SelectedIndex = If(lijstSoort = WensenSoort.Eigen, 2, If(lijstSoort = WensenSoort.Alle, 0, 1))

        ' The handlers are attached only after the initial SelectedIndex values are set, so the
        ' constructor itself causes no refill.
        AddHandler _zoek.TextChanged, Sub(s, e) Vul()
        AddHandler _status.SelectionChanged, Sub(s, e) Vul()
        AddHandler _sorteer.SelectionChanged, Sub(s, e) Vul()

        ' The search box stretches in the star column while both combo boxes take their natural
        ' width. The whole control is split 11:9 between the list and the detail card.
        Dim kop = New Grid With {.ColumnDefinitions = New ColumnDefinitions("*,Auto,Auto"), .Margin = New Thickness(0, 10, 12, 6)}
        kop.Children.Add(_zoek)
        Grid.SetColumn(_status, 1)
        kop.Children.Add(_status)
        Grid.SetColumn(_sorteer, 2)
        kop.Children.Add(_sorteer)
        _aantal.Margin = New Thickness(0, 0, 0, 8)
        Dim links = New Grid With {.RowDefinitions = New RowDefinitions("Auto,Auto,*")}
        links.Children.Add(kop)
        Grid.SetRow(_aantal, 1)
        links.Children.Add(_aantal)
        ' Horizontal scrolling is disabled so that cards are sized to the viewport width and their
        ' text wraps.
        Dim scroller = New ScrollViewer With {.Content = _kaarten, .HorizontalScrollBarVisibility = ScrollBarVisibility.Disabled}
        Grid.SetRow(scroller, 2)
        links.Children.Add(scroller)
        Dim detailRand = New Avalonia.Controls.Border With {.Child = _detail, .Margin = New Thickness(6, 10, 0, 0), .Padding = New Thickness(0)}
        detailRand.Classes.Add("Card")
        Dim geheel = New Grid With {.ColumnDefinitions = New ColumnDefinitions("11*,9*")}
        geheel.Children.Add(links)
        Grid.SetColumn(detailRand, 1)
        geheel.Children.Add(detailRand)
        Content = geheel
    End Sub

    ''' <summary>Hoort de wens bij deze soort lijst?</summary>
    Friend Shared Function HoortBij(w As Wens, lijstSoort As WensenSoort, beheerder As Boolean) As Boolean
        ' Eigen shows own wishes in any status, and TeBeoordelen shows only Nieuw wishes whatever
        ' the admin flag. Every other kind shows everything to admins, and to others only
        ' published wishes that are not withdrawn.
        Select Case lijstSoort
            Case WensenSoort.Eigen : Return w.Eigen
            Case WensenSoort.TeBeoordelen : Return w.Status = WensStatus.Nieuw
            Case Else : Return beheerder OrElse (w.Gepubliceerd AndAlso w.Status <> WensStatus.Ingetrokken)
        End Select
    End Function

    Private Function PastBijStatus(w As Wens) As Boolean
        ' With nothing selected this falls back to the catch-all entry. Real statuses are matched
        ' through their display text, because the combo box holds plain strings.
        Dim s = If(TryCast(_status.SelectedItem, String), AlleStatussen)
        If s = AlleStatussen Then Return True
        If s = OpenVoorStemmen Then Return w.KanStemmen
        If s = NietGepubliceerd Then Return Not w.Gepubliceerd
        Return WensStatussen.Tekst(w.Status) = s
    End Function

    Private Function PastBijZoeken(w As Wens) As Boolean
        ' Each space-separated word must occur, case-insensitively, in at least one field. The
        ' fields include both the raw Onderdeel and its Vt form, and the id as "#id". Because the
        ' match is Contains, "#12" also matches wish 123.
        Dim termen = (If(_zoek.Text, "")).Trim()
        If termen = "" Then Return True
        Return termen.Split(" "c, StringSplitOptions.RemoveEmptyEntries).All(
                Function(woord) {w.Titel, w.Omschrijving, w.Onderdeel, Vt(w.Onderdeel), w.Reden, w.Aanvrager, w.Versie, "#" & w.Id.ToString()}.Any(
                    Function(x) x.Contains(woord, StringComparison.CurrentCultureIgnoreCase)))
    End Function

    ''' <summary>Lijst (her)vullen en detail bijwerken; voorzichtig met de kaart die er al staat.</summary>
    Friend Sub Vul()
        ' Returns early while Kies is resetting the filters, so only the single Vul that Kies
        ' calls itself does the work.
        If _bezig Then Return
        Dim beheerder = _v.Wie.Beheerder
        Dim lijst = _v.Alle.Where(Function(x) HoortBij(x, Soort, beheerder) AndAlso PastBijStatus(x) AndAlso PastBijZoeken(x)).ToList()
        ' When no sort is selected, the Else branch applies: most votes first, with ties broken by
        ' the latest change. OpStatus sorts by StatusVolgorde ascending, then by votes descending.
        Select Case If(TryCast(_sorteer.SelectedItem, String), MeesteStemmen)
            Case Nieuwste : lijst = lijst.OrderByDescending(Function(x) x.Aangemaakt).ToList()
            Case LaatstGewijzigd : lijst = lijst.OrderByDescending(Function(x) x.Gewijzigd).ToList()
            Case OpStatus : lijst = lijst.OrderBy(Function(x) StatusVolgorde(x.Status)).ThenByDescending(Function(x) x.Stemmen).ToList()
            Case Else : lijst = lijst.OrderByDescending(Function(x) x.Stemmen).ThenByDescending(Function(x) x.Gewijzigd).ToList()
        End Select

        ' _randen is cleared together with the cards so that it only ever refers to borders that
        ' are on screen.
        _kaarten.Children.Clear() : _randen.Clear()
        For Each w In lijst
            _kaarten.Children.Add(Kaartje(w))
        Next
        ' The total ignores the status and search filters. With 10 wishes in the list and 3 left
        ' after filtering, the text reads "3 van 10 wens(en)"; with nothing hidden it reads "10
        ' wens(en)".
        Dim totaal = _v.Alle.Where(Function(x) HoortBij(x, Soort, beheerder)).Count()
        _aantal.Text = If(lijst.Count = totaal, VtF($"{totaal} wens(en)"), VtF($"{lijst.Count} van {totaal} wens(en)"))
        ' A positive total means the filters hid everything. Otherwise the list kind decides which
        ' empty-state message to show.
        If lijst.Count = 0 Then
            Dim tekst = If(totaal > 0, "Geen wensen gevonden met deze zoekterm of status.",
                    If(Soort = WensenSoort.Eigen, "Jullie hebben nog geen wensen ingediend. Klik op + Nieuwe wens… om er een in te dienen.",
                    If(Soort = WensenSoort.TeBeoordelen, "Geen nieuwe wensen: alles is beoordeeld.",
                            "Nog geen gepubliceerde wensen. Dien de eerste in met + Nieuwe wens…")))
            _kaarten.Children.Add(Kaart.Leeg(tekst, "lamp"))
        End If

        ' The current selection is kept if it is still in the filtered list, otherwise the first
        ' sorted wish is chosen, otherwise 0. For example, with selected id 7 filtered out and the
        ' list [12, 4], the selection becomes 12.
        Dim nu = If(lijst.Any(Function(x) x.Id = _gekozen), _gekozen, If(lijst.Count > 0, lijst(0).Id, 0))
        ' Toon is called only when the selection changes or the panel shows another wish. Markeer
        ' always runs because the card borders are new.
        If nu <> _gekozen OrElse Not _detail.Toont(nu) Then
            _gekozen = nu : _detail.Toon(nu)
        End If
        Markeer()
    End Sub

    ''' <summary>Status op volgorde van belang: in uitvoering, uitgevoerd, in behandeling, dan de rest.</summary>
    Private Shared Function StatusVolgorde(s As WensStatus) As Integer
        ' The numbers serve only as sort keys. Ingetrokken and any other status share the last
        ' place, 6.
        Select Case s
            Case WensStatus.InUitvoering : Return 0
            Case WensStatus.Uitgevoerd : Return 1
            Case WensStatus.InBehandeling : Return 2
            Case WensStatus.Nieuw : Return 3
            Case WensStatus.Afgekeurd : Return 4
            Case WensStatus.Duplicaat : Return 5
            Case Else : Return 6
        End Select
    End Function

    ''' <summary>Kies een wens, eventueel na het wissen van de filters.</summary>
    Friend Sub Kies(id As Integer, Optional filtersWissen As Boolean = False)
        ' The filters are cleared under _bezig, so their change events do not refill the list. A
        ' single Vul follows on the next line.
        If filtersWissen Then _bezig = True : _zoek.Text = "" : _status.SelectedIndex = 0 : _bezig = False
        ' _gekozen is set before Vul so that Vul keeps the id if it is visible. It is set again
        ' afterwards because Vul may have switched to the first wish. Toon and Markeer then force
        ' the requested id even when its card is not in the list.
        _gekozen = id : Vul() : _gekozen = id : _detail.Toon(id) : Markeer()
        Dim rand As Avalonia.Controls.Border = Nothing
        ' Scrolling happens only when the wish has a card among the currently shown ones.
        If _randen.TryGetValue(id, rand) Then Avalonia.Controls.ControlExtensions.BringIntoView(rand)
    End Sub

    ''' <summary>Beoordelen van de gekozen wens via het detailpaneel.</summary>
    Friend Sub BeoordeelGekozen()
        _detail.BeoordeelVanuitProef()
    End Sub

    Private Sub Markeer()
        ' The selected card gets a 2-pixel blue border and the others a 1-pixel grey one. If
        ' _gekozen has no card, none is highlighted.
        For Each paar In _randen
            Dim gekozen = (paar.Key = _gekozen)
            paar.Value.BorderBrush = Thema.Borstel(If(gekozen, "#0A72C2", "#E3E7EC"))
            paar.Value.BorderThickness = New Thickness(If(gekozen, 2.0, 1.0))
        Next
    End Sub

    ''' <summary>Kaartje in de lijst: stemmen-bubbel links, titel + badges + aanvrager/datum rechts.</summary>
    Private Function Kaartje(w As Wens) As Avalonia.Controls.Control
        Dim beheerder = _v.Wie.Beheerder

        Dim aantal = New StackPanel With {.HorizontalAlignment = HorizontalAlignment.Center}
        ' The vote count turns blue when Gestemd is set. The label uses the singular form only for
        ' exactly 1 vote.
        aantal.Children.Add(New TextBlock With {.Text = w.Stemmen.ToString(), .FontSize = 20, .FontWeight = Avalonia.Media.FontWeight.SemiBold, .HorizontalAlignment = HorizontalAlignment.Center, .Foreground = Thema.Borstel(If(w.Gestemd, "#0A72C2", "#1F2933"))})
        aantal.Children.Add(New TextBlock With {.Text = If(w.Stemmen = 1, Vt("stem"), Vt("stemmen")), .FontSize = 11, .HorizontalAlignment = HorizontalAlignment.Center, .Foreground = Thema.Borstel("#5F6773")})
        ' The "jullie" checkmark is shown only to non-admins.
        If w.Gestemd AndAlso Not beheerder Then aantal.Children.Add(New TextBlock With {.Text = "✓ " & Vt("jullie"), .FontSize = 10.5, .HorizontalAlignment = HorizontalAlignment.Center, .Foreground = Thema.Borstel("#0A72C2"), .Margin = New Thickness(0, 2, 0, 0)})
        Dim bolletje = New Avalonia.Controls.Border With {.Child = aantal, .Width = 64, .Padding = New Thickness(4, 8), .CornerRadius = New CornerRadius(8), .VerticalAlignment = VerticalAlignment.Top,
            .Background = Thema.Borstel(If(w.Gestemd, "#E1EEF9", "#F4F6F8")), .Margin = New Thickness(0, 0, 14, 0)}

        Dim tekstblok = New StackPanel With {.Spacing = 4}
        tekstblok.Children.Add(
            New TextBlock With {.Text = w.Titel, .FontSize = 14.5, .FontWeight = Avalonia.Media.FontWeight.SemiBold, .TextWrapping = Avalonia.Media.TextWrapping.Wrap})
        ' Line breaks are replaced by spaces so that the two-line limit with ellipsis applies to
        ' wrapped text rather than to hard breaks.
        If w.Omschrijving <> "" Then tekstblok.Children.Add(New TextBlock With {.Text = w.Omschrijving.Replace(vbCrLf, " ").Replace(vbLf, " "), .FontSize = 12.5, .TextWrapping = Avalonia.Media.TextWrapping.Wrap, .MaxLines = 2, .TextTrimming = Avalonia.Media.TextTrimming.CharacterEllipsis, .Foreground = Thema.Borstel("#5F6773")})
        Dim badges = New Avalonia.Controls.WrapPanel With {.Orientation = Avalonia.Layout.Orientation.Horizontal, .Margin = New Thickness(0, 4, 0, 0)}
        Dim voegToe = Sub(c As Avalonia.Controls.Control)
                          c.Margin = New Thickness(0, 0, 6, 4)
                          badges.Children.Add(c)
                      End Sub
        voegToe(WensenTeksten.StatusBadge(w))
        If w.Onderdeel <> "" Then voegToe(WensenTeksten.Label(Vt(w.Onderdeel)))
        ' This badge is skipped in the Eigen list, where every wish is the user's own.
        If w.Eigen AndAlso Soort <> WensenSoort.Eigen Then voegToe(WensenTeksten.Badge(Vt("Jullie aanvraag"), "#0A72C2", "#E1EEF9"))
        If beheerder Then
            If w.Aanvrager <> "" Then voegToe(WensenTeksten.Label(w.Aanvrager))
            ' Admins see the Niet gepubliceerd badge, except on Nieuw wishes.
            If Not w.Gepubliceerd AndAlso w.Status <> WensStatus.Nieuw Then voegToe(WensenTeksten.Badge(Vt(NietGepubliceerd), "#6B7280", "#F4F6F8"))
        End If
        ' The reaction count appears only when there are reactions. This block is added to the
        ' badge wrap panel, so it flows after the badges and wraps with them.
        Dim rechts = New StackPanel With {.Orientation = Avalonia.Layout.Orientation.Horizontal, .Spacing = 4, .VerticalAlignment = VerticalAlignment.Center}
        If w.Reacties > 0 Then
            rechts.Children.Add(Iconen.Maak("chat", 13, "#5F6773"))
            rechts.Children.Add(New TextBlock With {.Text = w.Reacties.ToString(), .FontSize = 12, .Foreground = Thema.Borstel("#5F6773"), .Margin = New Thickness(0, 0, 8, 0)})
        End If
        rechts.Children.Add(New TextBlock With {.Text = "#" & w.Id.ToString() & " · " & WensenTeksten.Wanneer(w.Aangemaakt), .FontSize = 12, .Foreground = Thema.Borstel("#8A939E")})
        voegToe(rechts)
        tekstblok.Children.Add(badges)

        ' The bubble docks left and tekstblok, as the last child, fills the remaining width under
        ' DockPanel's default last-child fill.
        Dim kaart = New Avalonia.Controls.DockPanel()
        Avalonia.Controls.DockPanel.SetDock(bolletje, Avalonia.Controls.Dock.Left)
        kaart.Children.Add(bolletje)
        kaart.Children.Add(tekstblok)
        Dim rand = New Avalonia.Controls.Border With {.Child = kaart, .Padding = New Thickness(12), .CornerRadius = New CornerRadius(10),
            .Background = Thema.Borstel("#FFFFFF"), .BorderBrush = Thema.Borstel("#E3E7EC"), .BorderThickness = New Thickness(1), .Cursor = New Avalonia.Input.Cursor(Avalonia.Input.StandardCursorType.Hand)}
        ' The id is copied to a local so that the click handler keeps this card's id.
        Dim id = w.Id
        ' A click selects the wish directly without calling Vul: it updates _gekozen, redraws the
        ' highlight and shows the detail.
        AddHandler rand.PointerPressed, Sub(s, e)
                                            _gekozen = id
                                            Markeer()
                                            _detail.Toon(id)
                                        End Sub
        ' Assigning through the indexer means a repeated id overwrites the earlier entry instead
        ' of throwing.
        _randen(w.Id) = rand
        Return rand
    End Function

End Class
