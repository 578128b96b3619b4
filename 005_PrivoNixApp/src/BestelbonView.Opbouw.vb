' Builds the complete screen for one purchase order from scratch and assigns it to Content. The
' pieces are a title row with a delivery-status badge and a hidden "not saved" marker, a subtitle,
' an optional row for the latest order confirmation, a toolbar whose buttons depend on whether the
' order is new and editable, the line rows, a totals panel and an action bar. While the build
' runs, _vullen is True and _stappen is switched off. A Background-priority dispatcher post clears
' both only after the work queued by the build has run, and it resets the change markers at the
' same time.
Imports System.Collections.ObjectModel
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Controls.Primitives
Imports Avalonia.Input
Imports Avalonia.Interactivity
Imports Avalonia.Layout
Imports Avalonia.Media
Imports Avalonia.Styling
Imports Avalonia.Threading
Imports PrivoNix.Data

Partial Public Class BestelbonView
    Inherits UserControl
    Implements ILaadbaar, IHerkenbaar

    ''' <summary>
    ''' Can run repeatedly on the same control, so each field it assigns is replaced on every call
    ''' and one-time setup is guarded separately.
    ''' </summary>
    Private Sub Bouw(b As Aankoop.Bestelbon)
        ' _vullen stays True until the deferred post at the end, not just until this method
        ' returns.
        _vullen = True
        _stappen.Uit()
        _bon = b
        _gewijzigd = False
        ' An order with an empty number has never been saved.
        Dim nieuw = b.Nummer = ""
        ' Editing needs both the user's permission and an order that is not locked.
        Dim bewerkbaar = _mag AndAlso Not b.Vergrendeld

        Dim titelRij As New WrapPanel With {.ItemSpacing = 10, .LineSpacing = 4}
        titelRij.Children.Add(Kaart.CreateTextBlock(If(nieuw, "Nieuwe bestelbon", VtF($"Bestelbon {b.Nummer}")), {"PageTitle"}))
        If Not nieuw Then
            ' The tolerance keeps rounding leftovers from counting as open, for example ordered 5
            ' and delivered 4.9999995.
            Dim openstaand = b.Lijnen.Where(Function(l) l.Besteld - l.Geleverd > 0.000001).ToList()
            Dim naam As String
            ' Picks the status badge. No lines gives no badge, and nothing open gives "Geleverd".
            ' With no delivery date or a date from today onward, the order is "Open" when every
            ' line is open and partly delivered otherwise. A past date gives late; for example, 3
            ' lines with 1 open and yesterday's date show the late badge.
            If b.Lijnen.Count = 0 Then
                naam = ""
            ElseIf openstaand.Count = 0 Then
                naam = "Geleverd"
            ElseIf b.Leverdatum Is Nothing OrElse b.Leverdatum.Value >= Date.Today Then
                naam = If(openstaand.Count >= b.Lijnen.Count, "Open", "Deels geleverd")
            Else
                naam = "Te laat, nog niet geleverd"
            End If
            If naam <> "" Then
                Dim badge = Kaart.Badge(naam)
                badge.VerticalAlignment = VerticalAlignment.Center
                titelRij.Children.Add(badge)
            End If
        End If
        ' The marker is recreated hidden on every build and is hidden again by the deferred post.
        _nietBewaard = Kaart.CreateTextBlock("Niet bewaard", {"Muted"})
        _nietBewaard.Foreground = Thema.Borstel("#C05621")
        _nietBewaard.VerticalAlignment = VerticalAlignment.Center
        _nietBewaard.IsVisible = False
        titelRij.Children.Add(_nietBewaard)
        ' Blank parts are dropped before joining, so no doubled separators appear. For example,
        ' with no customer and an unlocked order that the user may edit, the result reads
        ' "supplier (number) · door author".
        Dim subtitel = Kaart.CreateTextBlock(String.Join(" · ", {
                           b.Leverancier & If(b.LeverancierNummer <> "", $" ({b.LeverancierNummer})", ""),
                           If(b.Klant <> "", VtF($"voor {b.Klant}"), ""),
                           If(nieuw,
                              Vt("het nummer volgt bij het eerste bewaren"),
                              VtF($"door {b.AangemaaktDoor}")),
                           If(b.Vergrendeld,
                              Vt("geblokkeerd in TALTENIX"),
                              If(Not _mag, Vt("enkel lezen (rechten in TALTENIX)"), ""))
                       }.Where(Function(x) x.Trim() <> "")), {"PageSubtitle"})
        subtitel.TextWrapping = TextWrapping.Wrap

        Dim kop As New StackPanel With {.Spacing = 3}
        kop.Children.Add(titelRij)
        kop.Children.Add(subtitel)
        ' A confirmation answered Ja shows "Bevestigd"; any other answer shows its own text.
        If _laatsteBevestiging IsNot Nothing Then
            Dim hist = _laatsteBevestiging
            Dim rij As New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 8}
            Dim badge = Kaart.Badge(If(hist.Antwoord = Aankoop.Bevestigingsantwoord.Ja, "Bevestigd", hist.AntwoordTekst))
            badge.VerticalAlignment = VerticalAlignment.Center
            rij.Children.Add(badge)
            Dim tekst = Kaart.CreateTextBlock(If(hist.Leverdatum Is Nothing,
                                   VtF($"Orderbevestiging van {hist.Ontvangen:dd/MM/yyyy}: {hist.Samenvatting}"),
                                   VtF($"Orderbevestiging van {hist.Ontvangen:dd/MM/yyyy}, levering {hist.Leverdatum.Value:dd/MM/yyyy}: {hist.Samenvatting}")), {"Muted"})
            tekst.VerticalAlignment = VerticalAlignment.Center
            tekst.TextWrapping = TextWrapping.Wrap
            rij.Children.Add(tekst)
            ' The row is clickable only when the confirmation has a file. The handler captures the
            ' local hist, so later changes to the field do not affect it.
            If hist.MetBestand Then
                rij.Cursor = New Cursor(StandardCursorType.Hand)
                ToolTip.SetTip(rij, "Klik om de bevestiging te openen.")
                AddHandler rij.PointerPressed,
                    Async Sub(sender, e)
                        Await Bevestigingen.OpenAsync(Me, _diensten, hist)
                        e.Handled = True
                    End Sub
            End If
            kop.Children.Add(rij)
        End If

        Dim knoppen As New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 8, .VerticalAlignment = VerticalAlignment.Top}
        ' The save button is created even when editing is not allowed, but it is added to the
        ' toolbar only at the end, which places it last.
        _bewaar = New Button With {.Content = "Bewaren", .IsEnabled = bewerkbaar}
        _bewaar.Classes.Add("Primary")
        ToolTip.SetTip(_bewaar, "Bewaren (Ctrl+S)")
        AddHandler _bewaar.Click, Async Sub() Await BewaarAsync()
        _pdf = New Button With {.Content = "PDF"}
        _pdf.Classes.Add("Secondary")
        ToolTip.SetTip(_pdf,
                       "Afdrukken (Ctrl+P) met de lay-out uit Beheer › Lay-outs: de eigen lay-out of die " &
                       "van TALTENIX. Een nieuwe of gewijzigde bestelbon wordt eerst bewaard.")
        AddHandler _pdf.Click, Async Sub(sender, e) Await PdfAsync()
        ' PDF, print options, the gear menu and sending are hidden only for a new order that
        ' cannot be edited.
        _pdf.IsVisible = Not nieuw OrElse bewerkbaar
        knoppen.Children.Add(_pdf)
        Dim afdrukopties = AfdrukoptiesKnop()
        afdrukopties.IsVisible = _pdf.IsVisible
        knoppen.Children.Add(afdrukopties)
        ' First throws if no option is named "ShowWeight". The callback is replaced on each build,
        ' shows or hides the weight column only if that column exists, and always recomputes the
        ' totals.
        BestelOpties.First(Function(o) o.Naam = "ShowWeight").NaWijziging = Sub()
                                                                                 If _gewichtKolom IsNot Nothing Then _
                                                                                     _gewichtKolom.IsVisible = Documentopties.Lees(BestelOpties, "ShowWeight")
                                                                                 ToonSom()
                                                                             End Sub
        ' Collects the extra actions for the gear menu; each is added only under its own
        ' condition.
        Dim verder As New List(Of Documentactie)
        If Not nieuw OrElse bewerkbaar Then _
            verder.Add(New Documentactie With {
                .Tekst = "Prijsaanvraag…",
                .Uitleg = "Dezelfde bestelling aan meerdere leveranciers vragen (zoals in TALTENIX): elk krijgt de prijsaanvraag " &
                    "per e-mail, je houdt de antwoorden bij en bestelt bij wie de beste prijs gaf.",
                .Actie = AddressOf PrijsaanvraagAsync})
        If Not nieuw Then
            ' Deleting requires an editable order in which every line still allows changes.
            If bewerkbaar AndAlso b.Lijnen.All(Function(l) l.KanWijzigen) Then _
                verder.Add(New Documentactie With {
                    .Tekst = "Bestelbon verwijderen…",
                    .Uitleg = "Er is nog niets van ontvangen: de bestelbon mag weg.",
                    .Actie = AddressOf VerwijderAsync})
        End If
        If Not nieuw Then _
            verder.Add(New Documentactie With {
                .Tekst = "Doorboeking verwijderen…",
                .Uitleg = "De doorboeking van de gekozen lijn verwijderen (ook besteld en geleverd op 0), zoals in TALTENIX.",
                .Actie = AddressOf DoorboekingVerwijderenAsync})
        verder.Add(
            New Documentactie With {
                .Tekst = "Bestelhistoriek van het gekozen artikel…",
                .Uitleg = "Alle eerdere bestellingen van het artikel op de gekozen lijn, bij alle leveranciers (zonder gekozen lijn: alle bestellijnen).",
                .Actie = AddressOf BestelhistoriekAsync
            }
        )
        ' The margin view is offered only when cost prices are not hidden.
        If Not _diensten.KostprijzenVerborgen Then _
            verder.Add(
                New Documentactie With {
                    .Tekst = "Marge (aankoop t.o.v. verkoop)…",
                    .Uitleg = "Per lijn de aankoopprijs naast de verkoopprijs, met de marge; lijnen die duurder " &
                        "ingekocht worden dan ze verkocht worden bovenaan (zoals Inlichtingen en Controle prijzen in TALTENIX).",
                    .Actie = AddressOf MargeAsync
                })
        Dim extra = Documentopties.Tandwiel(_diensten, BestelOpties, verder, False)
        extra.IsVisible = Not nieuw OrElse bewerkbaar
        knoppen.Children.Add(extra)
        _versturen = New Button With {.Content = If(b.Verstuurd, "Opnieuw versturen", "Versturen")}
        _versturen.Classes.Add("Secondary")
        ' Without a link, or with channel Geen, the text mentions only the PDF attachment.
        ' Otherwise it names UBL for Peppolbox or CSV for any other channel. The e-mail address is
        ' read only in that branch and is appended when it is not empty.
        Dim verstuurWijze As String =
            If(_koppeling Is Nothing OrElse _koppeling.Kanaal = Aankoop.Koppelkanaal.Geen,
            Vt("met de PDF als bijlage (begeleidende tekst zoals in TALTENIX)."),
            VtF($"met de PDF en de bestelling als {If(_koppeling.Kanaal = Aankoop.Koppelkanaal.Peppolbox, Vt("UBL-bestand (Peppol)"), "CSV")} (leverancierskoppeling)") &
            If(_koppeling.Email <> "", VtF($", naar {_koppeling.Email}."), "."))
        ToolTip.SetTip(_versturen,
                       Vt("Per e-mail naar de leverancier, ") & verstuurWijze &
                       If(b.Verstuurd, Vt(" Deze bestelbon werd al verstuurd."), ""))
        AddHandler _versturen.Click, Async Sub(sender, e) Await VersturenAsync()
        _versturen.IsVisible = Not nieuw OrElse bewerkbaar
        knoppen.Children.Add(_versturen)
        ' Confirmations can be read only for saved, editable orders. _alsDoel makes sure the drop
        ' target is registered once per control even though Bouw runs again.
        If Not nieuw AndAlso bewerkbaar Then
            Dim bevestigen As New Button With {.Content = "Orderbevestiging…"}
            bevestigen.Classes.Add("Secondary")
            ToolTip.SetTip(bevestigen,
                           "De orderbevestiging van de leverancier inlezen (PDF of UBL): per lijn zien wat bevestigd " &
                           "is en leverdatum, aantal of prijs overnemen. Je kan het bestand ook op de bestelbon slepen.")
            AddHandler bevestigen.Click, AddressOf Bevestigen_Klik
            knoppen.Children.Add(bevestigen)
            If Not _alsDoel Then
                _alsDoel = True
                Bevestigingen.MaakDoel(Me, AddressOf VerwerkBevestigingAsync)
            End If
        End If
        If bewerkbaar Then knoppen.Children.Add(_bewaar)

        ' Three columns hold the back button, the header (taking the remaining width) and the
        ' toolbar.
        Dim doc As New Grid With {.ColumnDefinitions = New ColumnDefinitions("Auto,*,Auto"),
            .Margin = New Thickness(0, 0, 0, 10)}
        doc.Children.Add(_bladeren.MetTerug(TerugKnop()))
        Grid.SetColumn(kop, 1)
        doc.Children.Add(kop)
        Grid.SetColumn(knoppen, 2)
        doc.Children.Add(knoppen)

        ' The row models are rebuilt from the order's lines before MaakLijnen is called. Each row
        ' reports edits through RijGewijzigd and follows the price-hiding setting.
        _rijen.Clear()
        For Each l In b.Lijnen
            _rijen.Add(New BestelRij(l, AddressOf RijGewijzigd) With {.PrijzenVerborgen = GeenPrijzen})
        Next
        _lijnen = MaakLijnen(bewerkbaar)
        ' The totals panel starts empty; ToonSom fills it.
        _som = New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 24, .Margin = New Thickness(0, 10, 0, 6)}

        Dim midden As New StackPanel With {.Spacing = 10}
        midden.Children.Add(doc)
        midden.Children.Add(KopKaart(b, bewerkbaar))
        If bewerkbaar Then midden.Children.Add(Toevoegbalk())
        midden.Children.Add(_som)

        ' The header block and the action bar size to their content, and the lines take the space
        ' in between.
        Dim inhoud As New Grid With {.RowDefinitions = New RowDefinitions("Auto,*,Auto")}
        inhoud.Children.Add(midden)
        Grid.SetRow(_lijnen, 1)
        inhoud.Children.Add(_lijnen)
        Dim actiebalk = Acties(b)
        Grid.SetRow(actiebalk, 2)
        inhoud.Children.Add(actiebalk)
        Content = inhoud
        ' Runs only after _som and the lines exist, because both are created above.
        ToonSom()
        ' Background priority lets the events raised while filling the controls run first, while
        ' _vullen is still True. Only then are the change flags cleared and _stappen restarted, so
        ' a freshly built order does not show as unsaved.
        Dispatcher.UIThread.Post(Sub()
                                     _vullen = False
                                     _gewijzigd = False
                                     _nietBewaard.IsVisible = False
                                     _stappen.Begin()
                                 End Sub, DispatcherPriority.Background)
    End Sub

End Class
