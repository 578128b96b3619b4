' Builds the line-level parts of the quote view: the nested resource list under an element, adding
' and moving rows, the print-options flyout, the line-action menus, and the page-break and remark
' controls in the detail pane. Row edits work on the shared `_rijen` list and the grid selection.
' Each insert or move captures `VolgtNummering()` before changing `_rijen` and passes that value
' to `NaWijziging` afterwards. Actions that change line data directly end in `NaActie`, which
' records the state, marks the view as changed, redraws and refreshes the detail. Print options
' are read per choice from the user settings, falling back to each choice's default, and each
' checkbox click writes its choice back.
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Input
Imports Avalonia.Media
Imports PrivoNix.Afdrukken
Imports PrivoNix.Offertes

Partial Public Class OfferteView
    Inherits UserControl

    ''' <summary>De middelen van een element: de middelen van niveau 1 in volgorde,
    ''' elk met de middelen van niveau 2 eronder, ingesprongen.</summary>
    Private Function Middelen(l As OfferteLijn) As Control
        Dim paneel As New StackPanel With {.Spacing = 4}
        paneel.Children.Add(Kaart.CreateTextBlock("Middelen", "FieldLabel"))
        ' The resources are looked up by the element's composition id and turned into a list, so
        ' the count check and the two passes below use one snapshot.
        Dim elementMiddelen = _middelen(l.CompositionId).ToList
        If elementMiddelen.Count = 0 Then
            paneel.Children.Add(Kaart.CreateTextBlock("Geen middelen bewaard bij dit element.", "Muted"))
            Return paneel
        End If
        Const inspringing As Double = 14
        ' Level-2 resources are grouped by their parent's sequence number. A lookup yields an
        ' empty sequence for a parent without children, so the inner loop needs no check. Level-2
        ' items whose ParentSeqNr matches no level-1 SeqNr, and items of any other level, are not
        ' shown.
        Dim perOuder = elementMiddelen.Where(Function(m) m.Niveau = 2).ToLookup(Function(m) m.ParentSeqNr)
        For Each m In elementMiddelen.Where(Function(x) x.Niveau = 1).OrderBy(Function(x) x.SeqNr)
            ' The `GeenKost` flag is passed through, and it decides whether the material cost
            ' appears on each line.
            paneel.Children.Add(Middelregel(m, 0, GeenKost))
            For Each kind In perOuder(m.SeqNr).OrderBy(Function(x) x.SeqNr)
                paneel.Children.Add(Middelregel(kind, inspringing, GeenKost))
            Next
        Next
        Return paneel
    End Function

    ''' <summary>Een middel als regel: hoeveelheid, eenheid, code en omschrijving,
    ''' met rechts de materiaalkost, de norm en of het vast is.</summary>
    Private Shared Function Middelregel(m As ElementMiddel, inspring As Double, geenKostprijs As Boolean) As Control
        Dim rij As New Grid With {.ColumnDefinitions = New ColumnDefinitions("*,Auto")}
        rij.Margin = New Thickness(inspring, 0, 0, 0)
        ' A missing quantity shows as 1. The `0.###` format drops trailing zeros, so 2.5 shows as
        ' "2.5" and 3 as "3". The code and its " · " separator are added only when the code is
        ' non-empty.
        rij.Children.Add(New TextBlock With {
            .Text = String.Format("{0:0.###} {1}  {2}{3}", m.Aantal.GetValueOrDefault(1), m.Eenheid,
                                  If(m.Code <> "", m.Code & " · ", ""), m.Omschrijving),
            .FontSize = 12, .TextTrimming = TextTrimming.CharacterEllipsis})

        Dim detail As New List(Of String)
        ' Material cost is shown only when costs are allowed and the cost is non-zero. A null cost
        ' counts as zero through GetValueOrDefault, so `.Value` is only read when a value is
        ' present.
        If Not geenKostprijs AndAlso m.KostMateriaal.GetValueOrDefault <> 0 Then
            detail.Add(Vt("mat ") & m.KostMateriaal.Value.ToString("0.00"))
        End If
        ' A null or zero norm is left out. Otherwise it is shown in hours with up to three
        ' decimals.
        If m.Norm.GetValueOrDefault <> 0 Then detail.Add(VtF($"{m.Norm.Value:0.###} u"))
        If m.Vast Then detail.Add(Vt("vast"))
        ' With no details, the joined text is empty and the right column holds only its margin.
        Dim kost As New TextBlock With {
            .Text = String.Join(" · ", detail), .FontSize = 11,
            .Foreground = Thema.Borstel("#5F6773"),
            .Margin = New Thickness(8, 0, 0, 0)}
        Grid.SetColumn(kost, 1)
        rij.Children.Add(kost)
        ToolTip.SetTip(rij, $"{m.Omschrijving}{Environment.NewLine}{VtF($"Niveau {m.Niveau}")}{If(m.Vast, Vt(", vaste hoeveelheid (wordt over de posthoeveelheid verdeeld)"), "")}")
        Return rij
    End Function

    Private Sub VoegToe(soort As String)
        ' The kind letter picks the default text: T, S and P get a title, subtitle or post text,
        ' and any other letter gets an empty description. Only posts get quantity 1 and unit "st".
        Dim l As New OfferteLijn With {
            .SeqNr = -1, .Titel = soort, .Goedgekeurd = True,
            .Omschrijving = If(soort = "T", "Nieuwe titel", If(soort = "S", "Nieuwe subtitel", If(soort = "P", "Nieuwe post", ""))),
            .Aantal = If(soort = "P", 1, 0),
            .Eenheid = If(soort = "P", "st", "")}
        ' Only posts are calculated before insertion, so the new post's amounts are filled when
        ' the row is created.
        If soort = "P" Then Offerteberekening.BerekenPost(l)
        VoegRijIn(l)
        ' Focusing is posted at ContextIdle, so it runs after the insertion and selection change
        ' have been processed. The description box is then selected for typing, but only if it
        ' exists and is enabled.
        Avalonia.Threading.Dispatcher.UIThread.Post(
            Sub()
                If _omsVak IsNot Nothing AndAlso _omsVak.IsEnabled Then
                    _omsVak.Focus()
                    _omsVak.SelectAll()
                End If
            End Sub, Avalonia.Threading.DispatcherPriority.ContextIdle)
    End Sub

    ''' <summary>Voegt een lijn in de rijenlijst in, na de gekozen rijen.</summary>
    Private Sub VoegRijIn(l As OfferteLijn)
        ' New rows are always editable, and their `Gewijzigd` event is wired to the same handler
        ' as the other rows.
        Dim rij As New OfferteRij(l) With {.MagBewerken = True}
        AddHandler rij.Gewijzigd, AddressOf RijGewijzigd
        ' Selected items that are no longer in `_rijen` give index -1 and are dropped.
        Dim gekozen = _grid.SelectedItems.OfType(Of OfferteRij)().
            Select(Function(x) _rijen.IndexOf(x)).Where(Function(i) i >= 0).ToList
        ' The new row goes after the last selected row; with nothing selected, it is appended. For
        ' example, with rows 2 and 5 selected, it is inserted at 6.
        Dim positie = If(gekozen.Count = 0, _rijen.Count, gekozen.Max + 1)
        ' The numbering state must be read before the insert, because NaWijziging compares against
        ' it afterwards.
        Dim volgdeNummering = VolgtNummering()
        _rijen.Insert(positie, rij)
        NaWijziging(volgdeNummering)
        _grid.SelectedIndex = positie
        _grid.ScrollIntoView(rij, Nothing)
    End Sub

    ''' <summary>Plaatst de gekozen rij een positie omhoog (-1) of omlaag (+1).</summary>
    Private Sub Verplaats(richting As Integer)
        Dim i = _grid.SelectedIndex
        Dim nieuwPositie = i + richting
        ' The bounds check makes edge cases do nothing: the top row moved up gives -1, the bottom
        ' row moved down gives Count, and no selection gives i = -1.
        If i >= 0 AndAlso nieuwPositie >= 0 AndAlso nieuwPositie < _rijen.Count Then
            Dim volgdeNummering = VolgtNummering()
            Dim r = _rijen(i)
            _rijen.RemoveAt(i)
            ' Removing and then inserting at the target works because the move is a single step,
            ' so the target index stays valid after the removal.
            _rijen.Insert(nieuwPositie, r)
            NaWijziging(volgdeNummering)
            ' The moved row is selected again at its new position, so repeated moves keep acting
            ' on the same row.
            _grid.SelectedIndex = nieuwPositie
        End If
    End Sub

    ''' <summary>De afdrukopties zoals bewaard in de gebruikersinstellingen, met de
    ''' standaardwaarde waar niets bewaard is.</summary>
    Private Shared Function Afdrukopties() As AfdrukOpties
        Dim vinkjes As New AfdrukOpties
        ' Each print choice is read by its name from the user settings, using the choice's own
        ' default when nothing is stored.
        For Each k In OfferteAfdruk.Keuzes
            vinkjes.Offerte(k.Naam) = TaltenixGebruikersinstellingen.Lees(AfdrukBestand, AfdrukScherm, k.Naam, k.Standaard, AfdrukGroep)
        Next
        Return vinkjes
    End Function

    ''' <summary>Knop met een Flyout met de afdrukopties als vinkjes, verdeeld over
    ''' twee kolommen.</summary>
    Private Function AfdrukoptiesKnop() As Button
        Dim kolommen As New StackPanel With {.Spacing = 4}
        kolommen.Margin = New Thickness(6)
        kolommen.Children.Add(Kaart.CreateTextBlock("Afdrukopties", "SectionTitle"))
        Dim uitleg = Kaart.CreateTextBlock("Zoals het afdrukvenster van TALTENIX; geldt voor jou op deze pc, ook in TALTENIX.", "Muted")
        uitleg.TextWrapping = TextWrapping.Wrap
        uitleg.MaxWidth = 520
        kolommen.Children.Add(uitleg)
        Dim rijen As New Grid With {.ColumnDefinitions = New ColumnDefinitions("Auto,16,Auto")}
        Dim kolomEen As New StackPanel With {.Spacing = 2}
        Dim kolomTwee As New StackPanel With {.Spacing = 2}
        Grid.SetColumn(kolomTwee, 2)
        rijen.Children.Add(kolomEen)
        rijen.Children.Add(kolomTwee)
        kolommen.Children.Add(rijen)

        Dim alle As New List(Of (Keuze As OfferteAfdrukKeuze, Vink As CheckBox))
        Dim teller As Integer = 0
        For Each k In OfferteAfdruk.Keuzes
            Dim vink = New CheckBox With {.Content = k.Tekst}
            ' The setting is saved on Click rather than on a checked-state change. Setting
            ' IsChecked in code (as the refresh below does) raises no Click, so refreshing never
            ' writes back. The value is stored as "1" or "0".
            AddHandler vink.Click, Sub(s, e) TaltenixGebruikersinstellingen.ZetTekst(AfdrukBestand, AfdrukScherm, k.Naam, If(vink.IsChecked = True, "1", "0"), AfdrukGroep)
            alle.Add((k, vink))
            ' The first half, rounded up, goes to the left column. For example, 7 choices give 4
            ' on the left and 3 on the right.
            If teller < (OfferteAfdruk.Keuzes.Count + 1) \ 2 Then kolomEen.Children.Add(vink) Else kolomTwee.Children.Add(vink)
            teller += 1
        Next
        Dim flyout As New Flyout With {.Content = kolommen}
        flyout.Placement = PlacementMode.BottomEdgeAlignedRight
        flyout.FlyoutPresenterClasses.Add("Breed")
        Dim knop As New Button With {.Content = "Afdrukopties ▾", .Flyout = flyout}
        knop.Classes.Add("Secondary")
        ' Each time the button is clicked, the checkboxes are reloaded from the settings, so
        ' values changed elsewhere show when the flyout opens.
        AddHandler knop.Click, Sub(s, e)
                                   For Each item As (Keuze As OfferteAfdrukKeuze, Vink As CheckBox) In alle
                                       item.Vink.IsChecked = TaltenixGebruikersinstellingen.Lees(AfdrukBestand, AfdrukScherm, item.Keuze.Naam, item.Keuze.Standaard, AfdrukGroep)
                                   Next
                               End Sub
        Return knop
    End Function

    ''' <summary>De acties op de huidige selectie in een menu: hoeveelheid
    ''' doorvoeren, pagina-einde, samenvoegen, posten met 0 verwijderen, zoeken en
    ''' vervangen, formules en taal.</summary>
    Private Sub VoegLijnactiesToe(m As MenuFlyout, magWijzigen As Boolean)
        Dim fabriek As New FlyoutItemFactory With {.Flyout = m}
        Dim voegEr = Sub(naam As String, tip As String, aan As Boolean, uit As Func(Of Task)) fabriek.AddFlyoutItem(naam, tip, aan, uit)
        m.Items.Add(New Separator)
        voegEr("Hoeveelheid doorvoeren (Ctrl+Q)", TipDoorvoeren, magWijzigen, AddressOf HoeveelheidDoorvoerenAsync)
        voegEr("Pagina-einde na de gekozen lijn (aan/uit)", TipPaginaEinde, magWijzigen, AddressOf PaginaEindeWisselenAsync)
        ' Merging needs both edit rights and `_magWeg`, and so does deleting zero-quantity posts.
        voegEr("Samenvoegen als middelen van één post…", TipSamenvoegen, magWijzigen AndAlso _magWeg, AddressOf SamenvoegenAlsMiddelenAsync)
        voegEr("Posten met hoeveelheid 0 verwijderen…", TipNul, magWijzigen AndAlso _magWeg, AddressOf PostenMetNulVerwijderenAsync)
        m.Items.Add(New Separator)
        voegEr("Zoeken en vervangen… (Ctrl+H)", TipVervangen, magWijzigen, AddressOf ZoekenEnVervangenAsync)
        ' Formulas stay enabled even without edit rights.
        voegEr("Formules…", TipFormules, True, AddressOf FormulesVensterAsync)
        voegEr("Taal van de omschrijvingen…", TipTaal, magWijzigen, AddressOf TaalOmschrijvingenAsync)
    End Sub

    Private Sub VoegRechtsklikActiesToe(m As ContextMenu)
        Dim bouwer As New ContextMenuBuilder With {.ContextMenu = m, .View = Me}
        Dim voegEr = Function(naam As String, tip As String, sneltoets As KeyGesture, aan As Boolean, uit As Func(Of Task)) bouwer.CreateMenuItem(naam, tip, sneltoets, aan, uit)
        m.Items.Add(New Separator)
        ' The right-click menu enables its items from `_magVerplaatsen`, not from the
        ' `magWijzigen` flag used by the line-action menu.
        voegEr("Hoeveelheid doorvoeren", TipDoorvoeren, New KeyGesture(Key.Q, KeyModifiers.Control), _magVerplaatsen, AddressOf HoeveelheidDoorvoerenAsync)
        Dim paginaEindeItem = voegEr("Pagina-einde na deze lijn", TipPaginaEinde, Nothing, _magVerplaatsen, AddressOf PaginaEindeWisselenAsync)
        voegEr("Samenvoegen als middelen van één post…", TipSamenvoegen, Nothing, _magVerplaatsen AndAlso _magWeg, AddressOf SamenvoegenAlsMiddelenAsync)
        ' The page-break tick is recomputed each time the menu opens. It is ticked only when
        ' exactly one row is chosen and that row has a page break.
        AddHandler m.Opening, Sub(s, e) paginaEindeItem.IsChecked = GekozenRijen().Count = 1 AndAlso GekozenRijen()(0).Lijn.PaginaEinde
    End Sub

    Private Function GekozenRijen() As List(Of OfferteRij)
        ' The result keeps only rows still in `_rijen` and orders them by list position, not by
        ' the order in which they were selected.
        Return _grid.SelectedItems.OfType(Of OfferteRij)().
            Where(Function(x) _rijen.Contains(x)).OrderBy(Function(x) _rijen.IndexOf(x)).ToList
    End Function

    Private Sub NaActie()
        ' Recording the state comes first, then the view is marked as changed, redrawn, and the
        ' detail pane rebuilt from the new data.
        OnthoudStand()
        _gewijzigd = True
        Herteken()
        ToonDetail()
    End Sub

    ''' <summary>Het vinkje 'Nieuwe pagina na deze lijn': bij het afdrukken begint
    ''' na deze lijn een nieuwe pagina.</summary>
    Private Function PaginaEindeVink(r As OfferteRij) As Control
        Dim vink = New CheckBox With {.Content = "Nieuwe pagina na deze lijn (afdruk)",
            .IsChecked = r.Lijn.PaginaEinde, .IsEnabled = r.MagBewerken AndAlso _magVerplaatsen}
        ToolTip.SetTip(vink, TipPaginaEinde)
        AddHandler vink.IsCheckedChanged, Sub(s, e)
                                              Dim ingesteld = vink.IsChecked = True
                                              ' If the box already matches the line, nothing is
                                              ' changed or recorded.
                                              If ingesteld = r.Lijn.PaginaEinde Then Return
                                              r.Lijn.PaginaEinde = ingesteld
                                              NaActie()
                                          End Sub
        Return vink
    End Function

    ''' <summary>Het vak met de opmerking van de lijn; wordt bewaard bij het
    ''' verlaten van het vak.</summary>
    Private Function OpmerkingVak(r As OfferteRij) As Control
        Dim paneel As New StackPanel With {.Spacing = 2}
        paneel.Children.Add(Kaart.CreateTextBlock("Opmerking", "FieldLabel"))
        ' Without edit rights the box is disabled, so the remark can only be read.
        Dim vak = New TextBox With {.Text = r.Lijn.Opmerking, .AcceptsReturn = True,
            .TextWrapping = TextWrapping.Wrap,
            .MinHeight = 40, .IsEnabled = r.MagBewerken,
            .Watermark = "Typ je in een getalvak een berekening (bv. =12*2,5), dan komt ze hier."}
        ToolTip.SetTip(vak, "De opmerking van de post (zoals in TALTENIX). Een berekening die je in een getalvak typt (=…), komt hier als [=…].")
        Dim opmerking As New OpmerkingContext With {.TextBox = vak, .Row = r}
        ' The remark is saved when the box loses focus, through the `OpmerkingContext` that holds
        ' both the box and its row.
        AddHandler vak.LostFocus, AddressOf opmerking.OnTextChanged
        paneel.Children.Add(vak)
        Return paneel
    End Function

    ''' <summary>Voert de hoeveelheid van de gekozen post (of titel) door naar de
    ''' posten eronder, tot de volgende titel, en rekent die posten opnieuw.</summary>
    Private Function HoeveelheidDoorvoerenAsync() As Task
        If Not _magVerplaatsen OrElse _offerte Is Nothing Then Return Task.CompletedTask
        Dim r = TryCast(_grid.SelectedItem, OfferteRij)
        ' When the current item is missing or no longer in the list, the first chosen row in list
        ' order is used.
        If r Is Nothing OrElse Not _rijen.Contains(r) Then r = GekozenRijen.FirstOrDefault
        If r Is Nothing OrElse Not (r.Lijn.IsPost OrElse r.Lijn.IsTitel) Then
            _melding.Text = "Kies eerst de post (of titel) met de hoeveelheid die je wil doorvoeren naar de posten eronder."
            Return Task.CompletedTask
        End If
        ' `HoeveelheidDoorvoeren` works on the plain lines and the chosen index, and returns the
        ' lines it changed. Each returned line is recalculated below.
        Dim bijgewerkt = Offerteacties.HoeveelheidDoorvoeren(_rijen.Select(Function(x) x.Lijn).ToList, _rijen.IndexOf(r))
        ' The quantity is formatted once, with thousands separators and up to three decimals, and
        ' used in both messages.
        Dim waarde = r.Lijn.Aantal.ToString("#,##0.###")
        ' An empty result means every post up to the next title already had this quantity, so
        ' nothing is recalculated or recorded.
        If bijgewerkt.Count = 0 Then
            _melding.Text = VtF($"De posten eronder (tot de volgende titel) hebben al hoeveelheid {waarde}.")
            Return Task.CompletedTask
        End If
        For Each x In bijgewerkt
            Reken(x)
        Next
        NaActie()
        _melding.Text = VtF($"Hoeveelheid {waarde} doorgevoerd naar {bijgewerkt.Count} post{VerkoopTaal.PluralSuffix(bijgewerkt.Count, "en")} (tot de volgende titel). Ctrl+Z maakt het ongedaan. Niet bewaard.")
        Return Task.CompletedTask
    End Function

    ''' <summary>Wisselt het pagina-einde na de gekozen lijn(en): staat het bij
    ''' alle aan, dan gaat het uit, anders gaat het bij alle aan.</summary>
    Private Function PaginaEindeWisselenAsync() As Task
        If Not _magVerplaatsen OrElse _offerte Is Nothing Then Return Task.CompletedTask
        Dim rijen = GekozenRijen()
        If rijen.Count = 0 Then
            _melding.Text = "Kies eerst de lijn waarna bij het afdrukken een nieuwe pagina moet beginnen."
            Return Task.CompletedTask
        End If
        ' All chosen rows get the same value. For example, with three rows of which two have a
        ' page break, all three get one; if all three have one, all are cleared.
        Dim ingesteld = Not rijen.All(Function(x) x.Lijn.PaginaEinde)
        For Each r As OfferteRij In rijen
            r.Lijn.PaginaEinde = ingesteld
        Next
        NaActie()
        ' Several rows are named by their count. A single row is named by its position, or by a
        ' generic phrase when it has no position.
        Dim aanduiding = If(rijen.Count > 1, VtF($"{rijen.Count} lijnen"),
            If(rijen(0).Positie <> "", Vt("lijn ") & rijen(0).Positie, Vt("de gekozen lijn")))
        _melding.Text = If(ingesteld,
            VtF($"Pagina-einde na {aanduiding}: bij het afdrukken begint daarna een nieuwe pagina. Niet bewaard."),
            VtF($"Pagina-einde na {aanduiding} weggehaald. Niet bewaard."))
        Return Task.CompletedTask
    End Function

    ''' <summary>De knop die het analyse-overzicht van de offerte opent.</summary>
    Private Function AnalyseKnop() As Button
        Dim knop = New Button With {.Content = "Analyse 📊"}
        knop.Classes.Add("Secondary")
        ToolTip.SetTip(knop, "Het overzicht (F9): marges per soort, per titel en per post, uren en winst per uur, wat aandacht vraagt en de grootste posten. Rekent live mee.")
        ' Clicking opens the analysis overview through `OpenAnalyse`.
        AddHandler knop.Click, Sub(s, e) OpenAnalyse()
        Return knop
    End Function

End Class
