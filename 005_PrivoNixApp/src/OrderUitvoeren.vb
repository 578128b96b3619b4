' Turns a sales order (order confirmation or work preparation), a work order or a sales quote into
' follow-up documents: supplier purchase orders, a customer delivery note, stock reservations or
' their release, or an invoice. KiesAsync is the entry point for an order. It shows a choice
' dialog and dispatches to BestellenAsync, LeverenAsync, the reservation calls or FacturerenAsync.
' The work order and quote paths run through BestelUitBronAsync. Both purchasing paths share
' KiesTeBestellenAsync to pick lines and NaBestellenAsync to send the purchase orders and offer to
' open one. Every public path returns a status message plus an optional card control, and an empty
' message with Nothing means the user cancelled.
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Layout
Imports Avalonia.Media
Imports PrivoNix.Aanmelding
Imports PrivoNix.Aankoop
Imports PrivoNix.Documenten

Public Module OrderUitvoeren

    ' Gedeelde helpers.
    Private ReadOnly Be As Globalization.CultureInfo = Globalization.CultureInfo.GetCultureInfo("nl-BE")
    ''' <summary>
    ''' Parses a quantity text box and returns 0 for empty, null or unreadable input; callers treat
    ''' 0 as "not chosen" because they require a quantity above zero.
    ''' </summary>
    Private Function Getal(vak As TextBox) As Double
        Dim g As Double
        ' Every dot becomes a comma before parsing, so "2.5" and "2,5" both give 2.5; "1.000"
        ' therefore becomes "1,000", which parses as 1, not 1000.
        If Not Double.TryParse(If(vak.Text, "").Trim().Replace(".", ","), Globalization.NumberStyles.Float, Be, g) Then Return 0
        Return g
    End Function
    ''' <summary>
    ''' The column spec mixes fixed pixel widths with one star column that takes the remaining
    ''' width; header and data rows get the same spec so their columns line up.
    ''' </summary>
    Private Function Rij(kolommen As String) As Grid
        Return New Grid With {.ColumnDefinitions = New ColumnDefinitions(kolommen), .Margin = New Thickness(0, 2, 0, 2)}
    End Function
    ''' <summary>
    ''' Centres the control vertically, places it in the given column and adds it to the row; the
    ''' column index must exist in the row's spec.
    ''' </summary>
    Private Sub Zet(g As Grid, c As Control, kolom As Integer)
        c.VerticalAlignment = VerticalAlignment.Center
        Grid.SetColumn(c, kolom)
        g.Children.Add(c)
    End Sub
    ''' <summary>
    ''' Ellipsis trimming keeps long codes or descriptions from widening their fixed or star column.
    ''' </summary>
    Private Function T(tekst As String, Optional stijl As String = "Muted") As TextBlock
        Dim kt = Kaart.CreateTextBlock(tekst, New String() {stijl})
        kt.TextTrimming = TextTrimming.CharacterEllipsis
        Return kt
    End Function

    ' ─── Wat nog te bestellen is ─────────────────────────────────────────────
    ' Kiest de aan te duiden lijnen met hun leverancier en het te bestellen aantal.
    Private Async Function KiesTeBestellenAsync(vanaf As Control, titel As String, uitlegTekst As String, lijnen As List(Of TeBestellenLijn), aangevinkt As Func(Of TeBestellenLijn, Boolean)) As Task(Of List(Of (TeBestellenLijn, Double, LeverancierPrijs)))
        ' Keeps every line together with its checkbox, quantity box and supplier combo, so the
        ' choices can be read after the dialog closes. Returns Nothing when cancelled and an empty
        ' list when confirmed without a qualifying line, and callers report these two cases
        ' differently.
        Dim keuzes As New List(Of (TeBestellenLijn, CheckBox, TextBox, ComboBox))
        Dim inhoud As New StackPanel()
        Dim kop = Rij("28,110,*,90,240")
        Zet(kop, T("Code", "FieldLabel"), 1) : Zet(kop, T("Omschrijving", "FieldLabel"), 2) : Zet(kop, T("Aantal", "FieldLabel"), 3) : Zet(kop, T("Leverancier", "FieldLabel"), 4)
        inhoud.Children.Add(kop)
        For Each l In lijnen
            Dim r = Rij("28,110,*,90,240")
            ' The caller's predicate decides which lines start checked, e.g. only lines with a
            ' known supplier.
            Dim chk As New CheckBox With {.IsChecked = aangevinkt(l)}
            ' The proposed quantity is shown with at most three decimals in the nl-BE format, e.g.
            ' 2.5 becomes "2,5", and Getal reads it back after confirmation.
            Dim aantal As New TextBox With {.Text = l.Aantal.ToString("0.###", Be), .HorizontalContentAlignment = HorizontalAlignment.Right, .Margin = New Thickness(4, 0)}
            ' Preselects the first supplier flagged TeBestellen, otherwise the first supplier at
            ' all. With no suppliers the selection stays empty and the placeholder shows.
            Dim lev As New ComboBox With {.ItemsSource = l.Leveranciers, .HorizontalAlignment = HorizontalAlignment.Stretch,
                .SelectedItem = If(l.Leveranciers.FirstOrDefault(Function(x) x.TeBestellen), l.Leveranciers.FirstOrDefault()), .PlaceholderText = Vt("geen leverancier gekend")}
            Zet(r, chk, 0) : Zet(r, T(l.Code, "Muted"), 1)
            ' Reeds besteld of gereserveerd op zo'n artikel: dat staat erbij, maar
            ' toch bestellen kan altijd, zonder het aantal stilletjes te verlagen.
            Dim rest = l.Omschrijving
            ' The notes only inform the user; the proposed quantity stays the full line quantity
            ' even when part is already ordered or reserved.
            If l.AlBesteld > 0 Then rest &= VtF($" (al {l.AlBesteld.ToString("0.##", Be)} besteld)")
            If l.Gereserveerd > 0 Then rest &= VtF($" (gereserveerd {l.Gereserveerd.ToString("0.##", Be)})")
            ' The tooltip carries the bare description without the appended notes, because the
            ' visible text may be trimmed with an ellipsis.
            Dim omschrijving = T(rest, "Muted") : ToolTip.SetTip(omschrijving, l.Omschrijving) : Zet(r, omschrijving, 2) : Zet(r, aantal, 3) : Zet(r, lev, 4)
            inhoud.Children.Add(r)
            keuzes.Add((l, chk, aantal, lev))
        Next
        Dim uitleg As New StackPanel With {.Spacing = 8}
        Dim lbl = Kaart.CreateTextBlock(uitlegTekst, New String() {"Muted"}) : lbl.TextWrapping = TextWrapping.Wrap : uitleg.Children.Add(lbl)
        ' The row list scrolls inside the dialog once it exceeds 460 pixels, so long orders keep
        ' the buttons reachable.
        uitleg.Children.Add(New ScrollViewer With {.Content = inhoud, .MaxHeight = 460})
        ' Any dialog result other than 1 counts as cancel and returns Nothing, not an empty list.
        If Await Dialoog.ToonAsync(vanaf, titel, uitleg, 900, "Annuleren", "Bestelbonnen maken") <> 1 Then Return Nothing
        ' A line qualifies only when it is checked, its parsed quantity is above zero and a
        ' LeverancierPrijs is selected. Any other line is dropped without a message, and the
        ' quantity is parsed again for the result.
        Return keuzes.Where(Function(x) x.Item2.IsChecked.GetValueOrDefault AndAlso Getal(x.Item3) > 0 AndAlso TypeOf x.Item4.SelectedItem Is LeverancierPrijs) _
            .Select(Function(x) (x.Item1, Getal(x.Item3), CType(x.Item4.SelectedItem, LeverancierPrijs))).ToList()
    End Function

    ' ─── Werkbon: het materiaal dat nog niet besteld, gereserveerd of van de
    '     voorraad afgeboekt is ──────────────────────────────────────────────
    ' Het materiaal voor de werfklant van de werkbon bestellen: per
    ' leverancier een gewone bestelbon, op het project van de werkbon, met de
    ' werfklant erop en geleverd op het werfadres. Nadien wordt de werkbon
    ' bijgewerkt. Geeft de status van de verrichting en de klikbare aankoopkaarten.
    Public Async Function WerkbonBestellenAsync(vanaf As Control, diensten As Diensten, werkbon As String) As Task(Of (String, Control))
        ' Permission 35 with access level S is checked before any data is loaded.
        If Not diensten.Mag(35, Toegang.S) Then Return ("Je hebt in TALTENIX geen recht om bestelbonnen te maken.", Nothing)
        Dim w = Await diensten.Werkbonnen.TeBestellenAsync(werkbon)
        ' A service error text takes precedence over the line count.
        If w.Fout <> "" Then Return (w.Fout, Nothing)
        If w.Lijnen.Count = 0 Then Return ("Er is niets (meer) te bestellen: elk artikel is al besteld, gereserveerd of van de voorraad afgeboekt.", Nothing)
        ' After each purchase order the work order lines of that supplier group are marked
        ' ordered, using the new order number and the lines' sequence numbers.
        Return Await BestelUitBronAsync(vanaf, diensten, w, "werkbon", werkbon, Function(bon, seqs) diensten.Werkbonnen.MarkeerBesteldAsync(werkbon, bon, seqs))
    End Function

    ' ─── Verkoopofferte: de artikels van de verkoopofferte bestellen, net als
    '     bij een orderbevestiging. Geeft de status van de verrichting en de
    '     klikbare aankoopkaarten. ─────────────────────────────────────────────
    Public Async Function VerkoopofferteBestellenAsync(vanaf As Control, diensten As Diensten, offerte As String) As Task(Of (String, Control))
        If Not diensten.Mag(35, Toegang.S) Then Return ("Je hebt in TALTENIX geen recht om bestelbonnen te maken.", Nothing)
        Dim w = Await diensten.Verkoopoffertes.TeBestellenAsync(offerte)
        If w.Fout <> "" Then Return (w.Fout, Nothing)
        If w.Lijnen.Count = 0 Then Return ("Er staan geen artikels op deze offerte om te bestellen.", Nothing)
        ' The quote callback ignores the sequence numbers and records only the purchase order
        ' number on the quote.
        Return Await BestelUitBronAsync(vanaf, diensten, w, "verkoopofferte", offerte, Function(bon, seqs) diensten.Verkoopoffertes.BesteldAsync(offerte, bon))
    End Function

    ' Het materiaal van een bron (werkbon of verkoopofferte) bestellen: per
    ' leverancier een gewone bestelbon, op het project van de bron, met de
    ' klant erop en geleverd op het werfadres of het adres van het project.
    ' Nadien wordt de bron via 'nadien' bijgewerkt. Geeft de status van de
    ' verrichting en de klikbare aankoopkaarten.
    Private Async Function BestelUitBronAsync(vanaf As Control, diensten As Diensten, w As WerkbonTeBestellen, soort As String, nummer As String, nadien As Func(Of String, IEnumerable(Of Integer), Task)) As Task(Of (String, Control))
        ' True only when some but not all lines are flagged. With 2 of 5 flagged, only the flagged
        ' lines that have a supplier start checked; with 0 or 5 flagged, every line with a
        ' supplier starts checked.
        Dim deelsAangeduid As Boolean = w.Lijnen.Any(Function(l) l.Aangeduid) AndAlso Not w.Lijnen.All(Function(l) l.Aangeduid)
        ' The explanation is assembled from the source: the project clause appears only with a
        ' project, and the delivery wording follows which address will actually be used.
        Dim gekozen = Await KiesTeBestellenAsync(vanaf, VtF($"Materiaal bestellen voor {Vt(soort, "aantal")} {nummer}"),
                                                 Vt("Per gekozen leverancier komt er één bestelbon") &
                                                 If(w.ProjectId <> "", VtF($", op project {w.ProjectId}"), "") &
                                                 VtF($", met de {Vt(soort, "aantal")} en de klant ({w.Naam}) erop. Geleverd op ") &
                                                 If(w.Leveradres <> "", VtF($"het werfadres van de {Vt(soort, "aantal")}"), Vt(If(w.ProjectId <> "", "het adres van het project", "het standaard leveradres"))) &
                                                 ". " &
                                                 If(deelsAangeduid, Vt("De lijnen die op ‘bestellen’ staan, zijn al aangevinkt. "), "") &
                                                 Vt("Zonder leverancier kan een lijn niet besteld worden: vul de leverancier van het artikel aan in TALTENIX."),
                                                 w.Lijnen, Function(l) l.Leveranciers.Count > 0 AndAlso (l.Aangeduid OrElse Not deelsAangeduid))
        ' Nothing from the picker means cancel, so an empty message and no card are returned.
        If gekozen Is Nothing Then Return ("", Nothing)    ' niets gekozen: dan geen overzicht
        If gekozen.Count = 0 Then Return ("Niets gekozen om te bestellen (een lijn heeft een aantal en een leverancier nodig).", Nothing)
        Dim gemaakt As New List(Of String)
        ' Delivery address priority: the source's own site address, then the project address from
        ' the service, else empty, which leaves the address NieuwAsync set.
        Dim leveradres As String = If(w.Leveradres <> "", w.Leveradres, If(w.ProjectId <> "", Await diensten.Bestelbonnen.LeveradresAsync(w.ProjectId), ""))
        ' Lines are grouped by supplier Id; three chosen lines with two for supplier A and one for
        ' B give two purchase orders.
        For Each groep In gekozen.GroupBy(Function(x) x.Item3.Id)        ' één bestelbon per leverancier
            Dim bg = Await diensten.Bestelbonnen.NieuwAsync(groep.Key)
            ' When a supplier no longer exists, the loop stops and the message lists the orders
            ' already saved; those orders and their marked source lines remain.
            If bg Is Nothing Then Return (VtF($"Leverancier {groep.First().Item3.Naam} bestaat niet meer.") & If(gemaakt.Count > 0, VtF($" Wel gemaakt: {String.Join(", ", gemaakt)}."), ""), Nothing)
            bg.ProjectId = w.ProjectId : bg.KlantId = w.RelatieId
            ' Capitalises the first letter of the source kind, giving e.g. "Werkbon 123", followed
            ' by the source date in dd/MM/yyyy when set. soort must not be empty because of
            ' soort(0).
            bg.Referentie = $"{Char.ToUpper(soort(0))}{soort.Substring(1)} {nummer}" & If(w.Datum.HasValue, $" ({w.Datum.Value:dd/MM/yyyy})", "")
            If leveradres <> "" Then bg.Leveradres = leveradres
            ' Every purchase order from this path gets tomorrow as delivery date, and each line
            ' copies it.
            bg.Leverdatum = Date.Today.AddDays(1)
            For Each x In groep
                ' The purchase price is the supplier's cost price when non-zero, otherwise the
                ' article's own cost price. Doel is 1 with a project and 2 without one.
                bg.Lijnen.Add(New BestelLijn With {.ArtType = x.Item1.ArtType, .ArtId = x.Item1.ArtId, .Code = x.Item1.Code, .Omschrijving = x.Item1.Omschrijving, .Eenheid = x.Item1.Eenheid,
                    .Besteld = x.Item2, .Aankoopprijs = If(x.Item3.Kostprijs <> 0, x.Item3.Kostprijs, x.Item1.Kostprijs), .Catalogusprijs = x.Item3.Catalogusprijs, .Korting = x.Item3.Korting, .RefLeverancier = x.Item3.Ref,
                    .ProjectId = w.ProjectId, .Doel = If(w.ProjectId <> "", 1, 2), .Leverdatum = bg.Leverdatum})
            Next
            ' BewaarAsync returns the new order number and an error text, and an empty error means
            ' saved.
            Dim bewaard = Await diensten.Bestelbonnen.BewaarAsync(bg)
            If bewaard.Item2 <> "" Then Return (VtF($"Bestelbon voor {groep.First().Item3.Naam} niet gemaakt: {bewaard.Item2}") & If(gemaakt.Count > 0, VtF($" Wel gemaakt: {String.Join(", ", gemaakt)}."), ""), Nothing)
            ' The source is updated right after each save, so a failure in a later group still
            ' leaves earlier groups marked as ordered.
            Await nadien(bewaard.Item1, groep.Select(Function(x) x.Item1.Volgnr))
            ' Entries have the form "number (supplier name)"; NaBestellenAsync takes everything
            ' before the first space as the number.
            gemaakt.Add($"{bewaard.Item1} ({groep.First().Item3.Naam})")
        Next
        ' gemaakt holds at least one entry here, because gekozen had at least one group and each
        ' group either returns early or adds an entry.
        Return Await NaBestellenAsync(vanaf, diensten, gemaakt)
    End Function

    ' ─── Starten vanaf een verkoopbestelling: per leverancier een bestelbon ─
    ' Per leverancier een bestelbon maken voor de gekozen lijnen van een
    ' orderbevestiging. Geeft de gemaakte bonnen en een eventuele fout.
    Public Async Function MaakBestelbonnenAsync(diensten As Diensten, doc As Documenten.Orderbevestiging, dienst As Documenten.IOrderbevestigingen, keuzes As List(Of (TeBestellenLijn, Double, LeverancierPrijs))) As Task(Of (List(Of String), String))
        Dim gemaakt As New List(Of String)
        ' Here the delivery address comes only from the project; without a project the purchase
        ' orders keep the default address from NieuwAsync.
        Dim leveradres As String = If(doc.ProjectId <> "", Await diensten.Bestelbonnen.LeveradresAsync(doc.ProjectId), "")
        For Each groep In keuzes.GroupBy(Function(x) x.Item3.Id)         ' één bestelbon per leverancier
            Dim bg = Await diensten.Bestelbonnen.NieuwAsync(groep.Key)
            If bg Is Nothing Then Return (gemaakt, VtF($"Leverancier {groep.First().Item3.Naam} bestaat niet meer."))
            ' The order's own reference is used when present, otherwise "Werkvoorbereiding" or
            ' "Order" plus the order number.
            bg.ProjectId = doc.ProjectId : bg.Referentie = If(doc.Referentie <> "", doc.Referentie, $"{If(doc.IsWerkvoorbereiding, "Werkvoorbereiding", "Order")} {doc.Nummer}")
            If leveradres <> "" Then bg.Leveradres = leveradres
            ' Only a delivery date later than today is copied; otherwise the date NieuwAsync set
            ' stays, and each line takes whatever the header holds.
            If doc.Leverdatum.HasValue AndAlso doc.Leverdatum.Value > Date.Today Then bg.Leverdatum = doc.Leverdatum
            For Each x In groep
                bg.Lijnen.Add(New BestelLijn With {.ArtType = x.Item1.ArtType, .ArtId = x.Item1.ArtId, .Code = x.Item1.Code, .Omschrijving = x.Item1.Omschrijving, .Eenheid = x.Item1.Eenheid,
                 .Besteld = x.Item2, .Aankoopprijs = If(x.Item3.Kostprijs <> 0, x.Item3.Kostprijs, x.Item1.Kostprijs), .Catalogusprijs = x.Item3.Catalogusprijs, .Korting = x.Item3.Korting, .RefLeverancier = x.Item3.Ref,
                 .ProjectId = doc.ProjectId, .Doel = If(doc.ProjectId <> "", 1, 2), .Leverdatum = bg.Leverdatum})
            Next
            Dim bewaard = Await diensten.Bestelbonnen.BewaarAsync(bg)
            If bewaard.Item2 <> "" Then Return (gemaakt, VtF($"Bestelbon voor {groep.First().Item3.Naam} niet gemaakt: {bewaard.Item2}"))
            ' De orderlijnen als besteld markeren, met de bestelbon en het bestelde aantal.
            Await dienst.MarkeerBesteldAsync(doc.Nummer, bewaard.Item1, groep.Select(Function(x) (x.Item1.Volgnr, x.Item2)))
            gemaakt.Add($"{bewaard.Item1} ({groep.First().Item3.Naam})")
        Next
        ' An empty error string signals success; BestellenAsync checks Item2 and still reports the
        ' partial list on failure.
        Return (gemaakt, "")
    End Function

    ' ─── Starten vanaf een verkoopbestelling: een leveringsbon op de klant ─
    ' Leveren mag ook voor een deel (er blijft dan een rest — backorder); zit
    ' "Werken met deelleveringen" niet aan, dan is leveren per geheel: aangevinkt
    ' betekent de volledige rest.
    Private Async Function LeverenAsync(vanaf As Control, diensten As Diensten, doc As Documenten.Orderbevestiging, dienst As Documenten.IOrderbevestigingen) As Task(Of (String, Control))
        ' Delivery notes require permission 34 with access level S.
        If Not diensten.Mag(34, Toegang.S) Then Return ("Je hebt in TALTENIX geen recht om leveringsbonnen te maken.", Nothing)
        Dim lijnen = Await dienst.TeLeverenAsync(doc.Nummer)
        ' Read once, this setting decides whether the quantity boxes are editable and how the
        ' chosen quantities are computed after the dialog.
        Dim deelleveringen As Boolean = OrderbevestigingBron.DeelleveringenAan()        ' de instelling 'Werken met deelleveringen'
        If lijnen.Count = 0 Then Return ("Alles is al geleverd.", Nothing)
        Dim keuzes As New List(Of (TeLeverenLijn, CheckBox, TextBox))
        Dim inhoud As New StackPanel()
        Dim kop = Rij("28,110,*,80,80,90")
        Zet(kop, T("Code", "FieldLabel"), 1) : Zet(kop, T("Omschrijving", "FieldLabel"), 2) : Zet(kop, T("Besteld", "FieldLabel"), 3) : Zet(kop, T("Geleverd", "FieldLabel"), 4) : Zet(kop, T("Nu leveren", "FieldLabel"), 5)
        inhoud.Children.Add(kop)
        For Each l In lijnen
            Dim r = Rij("28,110,*,80,80,90")
            Dim chk As New CheckBox With {.IsChecked = True}
            ' The box starts at the full remaining quantity and is read-only when partial
            ' deliveries are off.
            Dim aantal As New TextBox With {.Text = l.Rest.ToString("0.###", Be), .HorizontalContentAlignment = HorizontalAlignment.Right, .Margin = New Thickness(4, 0, 0, 0), .IsReadOnly = Not deelleveringen}
            Zet(r, chk, 0) : Zet(r, T(l.Code, "Muted"), 1) : Zet(r, T(l.Omschrijving, "Muted"), 2)
            Dim besteld = T(l.Aantal.ToString("0.##", Be), "Muted") : besteld.HorizontalAlignment = HorizontalAlignment.Right
            Dim geleverd = T(l.Geleverd.ToString("0.##", Be), "Muted") : geleverd.HorizontalAlignment = HorizontalAlignment.Right
            Zet(r, besteld, 3) : Zet(r, geleverd, 4) : Zet(r, aantal, 5)
            inhoud.Children.Add(r) : keuzes.Add((l, chk, aantal))
        Next
        Dim uitleg As New StackPanel With {.Spacing = 8}
        Dim lbl = Kaart.CreateTextBlock(Vt("Een nieuwe leveringsbon voor de klant, met het werfadres en project van de order. ") & If(deelleveringen, Vt("Minder dan de rest leveren mag: de rest blijft te leveren (backorder). "), Vt("Elke aangevinkte lijn wordt volledig geleverd. Wil je minder leveren, zet dan ‘Werken met deelleveringen’ aan (⚙ bovenaan de orderbevestiging). ")) & Vt("Voorraad afboeken doe je daarna op de leveringsbon."), New String() {"Muted"}) : lbl.TextWrapping = TextWrapping.Wrap : uitleg.Children.Add(lbl)
        uitleg.Children.Add(New ScrollViewer With {.Content = inhoud, .MaxHeight = 460})
        If Await Dialoog.ToonAsync(vanaf, VtF($"Leveren voor {doc.Nummer}"), uitleg, 860, "Annuleren", "Leveringsbon maken") <> 1 Then Return ("", Nothing)
        ' With partial deliveries the typed quantity is capped at the rest: rest 10 and typed 12
        ' gives 10, typed 4 gives 4. Without them every checked line delivers its full rest.
        Dim teLeveren = keuzes.Where(Function(x) x.Item2.IsChecked.GetValueOrDefault AndAlso Getal(x.Item3) > 0).Select(Function(x) (x.Item1, If(deelleveringen, Math.Min(Getal(x.Item3), x.Item1.Rest), x.Item1.Rest))).ToList()
        If teLeveren.Count = 0 Then Return ("Niets gekozen om te leveren.", Nothing)
        ' The delivery note is created for the order's customer, and Nothing means that customer
        ' no longer exists.
        Dim lev = Await diensten.Leveringsbonnen.NieuwAsync(doc.RelatieId)
        If lev Is Nothing Then Return ("De klant bestaat niet meer.", Nothing)
        lev.LeveringsadresVolgnr = doc.LeveringsadresVolgnr : lev.Contactpersoon = doc.Contactpersoon
        If doc.Email <> "" Then lev.Email = doc.Email
        lev.ReferentieKlant = doc.ReferentieKlant
        Dim bronSoort = If(doc.IsWerkvoorbereiding, "Werkvoorbereiding", "Orderbevestiging")
        ' The first line is a text-only line naming the source, e.g. "Orderbevestiging : 1234".
        lev.Lijnen.Add(New DocumentLijn With {.Omschrijving = $"{bronSoort} : {doc.Nummer}"})
        For Each x In teLeveren
            lev.Lijnen.Add(New DocumentLijn With {.ArtikelId = x.Item1.ArtId, .ArtikelType = x.Item1.ArtType, .Artikelcode = x.Item1.Code, .Omschrijving = x.Item1.Omschrijving,
                .Aantal = x.Item2, .Eenheid = x.Item1.Eenheid, .Eenheidsprijs = x.Item1.Eenheidsprijs, .Kostprijs = x.Item1.Kostprijs, .BtwCode = x.Item1.BtwCode})
        Next
        Dim bewaard = Await diensten.Leveringsbonnen.BewaarAsync(lev)
        ' On a save error nothing is written back to the order.
        If bewaard.Fout <> "" Then Return (Vt("Leveringsbon niet gemaakt: ") & bewaard.Fout, Nothing)
        ' De geleverde hoeveelheden naar de bron terugschrijven, zodat "nog te leveren"
        ' stopt bij de volledige hoeveelheid. De voorraad wordt pas bij het verwerken
        ' van de leveringsbon afgeboekt.
        Await dienst.MarkeerGeleverdAsync(doc.Nummer, bewaard.Nummer, teLeveren.Select(Function(x) (x.Item1.Volgnr, x.Item2)))
        ' The returned card opens the saved delivery note, and the message counts only article
        ' lines, not the source text line.
        Return (VtF($"Leveringsbon {bewaard.Nummer} gemaakt ({teLeveren.Count} lijnen)."), VerkoopdocumentView.Leveringsbon(diensten, bewaard.Nummer))
    End Function

    ' ─── Iets uitvoeren met een verkoopbestelling ───────────────────────────
    ' Bestellen (leveranciers en bestelbonnen), leveren (leveringsbon),
    ' reserveren (voorraad vasthouden), reservaties vrijgeven en factureren.
    Public Async Function KiesAsync(vanaf As Control, diensten As Diensten, doc As Documenten.Orderbevestiging, dienst As Documenten.IOrderbevestigingen, herlaad As Func(Of Control)) As Task(Of (String, Control))
        ' This lower-case kind name feeds the option texts and, capitalised, the dialog title.
        Dim soortNaam As String = If(doc.IsWerkvoorbereiding, "werkvoorbereiding", "orderbevestiging")
        ' The option order matters: the position of the checked radio plus one selects the Case
        ' below.
        Dim opties = {("Bestellen…", "Per leverancier een bestelbon voor wat nog niet besteld is."),
                      ("Leveren…", "Een leveringsbon voor de klant, ook voor een deel."),
                      ("Reserveren", "De voorraadartikels opzij leggen voor het project of de klant (14 dagen)."),
                      ("Reservaties vrijgeven", VtF($"De reservaties van deze {Vt(soortNaam, "aantal")} weer vrijgeven.")),
                      ("Factureren…", "Een factuur voor wat nog niet geleverd, besteld of gefactureerd is, bv. een voorschot of een levering zonder leveringsbon.")}
        Dim keuzePaneel As New StackPanel With {.Spacing = 6}
        Dim radios As New List(Of RadioButton)
        For Each optie In opties
            ' Only the first radio starts checked because radios is still empty then; the shared
            ' group name keeps the choice exclusive.
            Dim radio As New RadioButton With {.GroupName = "uitvoeren", .IsChecked = radios.Count = 0}
            Dim paneel As New StackPanel With {.Spacing = 1}
            paneel.Children.Add(New TextBlock With {.Text = optie.Item1, .FontWeight = FontWeight.SemiBold})
            paneel.Children.Add(Kaart.CreateTextBlock(optie.Item2, New String() {"Muted"}))
            radio.Content = paneel
            radios.Add(radio)
            keuzePaneel.Children.Add(radio)
        Next
        Dim kies = Await Dialoog.ToonAsync(vanaf, $"{Vt(Char.ToUpper(soortNaam(0)) & soortNaam.Substring(1))} {doc.Nummer}", keuzePaneel, 520, "Annuleren", "Verder")
        If kies <> 1 Then Return ("", Nothing)
        ' FindIndex gives -1 when nothing is checked, which becomes 0 and falls to Case Else.
        Select Case radios.FindIndex(Function(x) x.IsChecked.GetValueOrDefault()) + 1
            Case 1 : Return Await BestellenAsync(vanaf, diensten, doc, dienst)
            Case 2 : Return Await LeverenAsync(vanaf, diensten, doc, dienst)
            Case 3
                ' The result carries the number of reserved lines, a list of reasons for lines not
                ' reserved, and an error text.
                Dim resultaat = Await dienst.ReserverenAsync(doc.Nummer, False)
                If resultaat.Item3 <> "" Then Return (Vt("Niet gereserveerd: ") & resultaat.Item3, Nothing)
                Dim bericht = If(resultaat.Item1 = 0, Vt("Er was niets (meer) te reserveren."),
                    VtF($"{resultaat.Item1} lijn{VerkoopTaal.PluralSuffix(resultaat.Item1, "en")} gereserveerd (14 dagen).")) &
                    If(resultaat.Item2.Count <= 0, "", VtF($" Niet: {String.Join("; ", resultaat.Item2.Take(5))}{If(resultaat.Item2.Count > 5, "; …", "")}."))
                ' Only a successful reservation gets a confirmation popup, and then herlaad
                ' supplies a refreshed card.
                If resultaat.Item1 > 0 Then Await Dialoog.VraagAsync(vanaf, "Reserveren", bericht, "OK")
                Return (bericht, If(resultaat.Item1 > 0, herlaad(), Nothing))
            Case 4
                Dim n = Await dienst.VrijgevenAsync(doc.Nummer)
                ' The card is reloaded only when at least one reservation was released.
                Return (VtF($"{n} reservatie{VerkoopTaal.PluralSuffix(n, "s")} vrijgegeven."), If(n > 0, herlaad(), Nothing))
            Case 5
                Return Await FacturerenAsync(vanaf, diensten, doc, soortNaam)
            Case Else
                Return ("", Nothing)
        End Select
    End Function

    ' De lijnen die nog niet geleverd, besteld of gefactureerd zijn naar een
    ' nieuwe of een openstaande factuur sturen. Geeft het bericht onderaan het
    ' overzicht en de kaart van de factuur.
    Private Async Function FacturerenAsync(vanaf As Control, diensten As Diensten, doc As Documenten.Orderbevestiging, soort As String) As Task(Of (String, Control))
        ' Invoices require permission 14 with access level S.
        If Not diensten.Mag(14, Toegang.S) Then Return ("Je hebt in TALTENIX geen recht om facturen te maken.", Nothing)
        Dim teFactureren = Await diensten.Facturen.OrderTeFacturerenAsync(doc.Nummer)
        ' teFactureren is a line count; zero ends here before any dialog.
        If teFactureren = 0 Then Return ("Er is niets meer te factureren: alle lijnen zijn al geleverd, besteld of gefactureerd. Wat geleverd is, factureer je via de leveringsbon.", Nothing)
        Dim docs = Await Facturatie.OpenFacturenAsync(diensten, 1, doc.Nummer)
        Dim gekozen As String = ""
        ' With open invoices the user picks one from a list; without them a yes/no question
        ' proposes a new invoice.
        If docs.Count > 0 Then
            gekozen = Await Facturatie.KiesFactuurAsync(vanaf, docs, VtF($"{Vt(Char.ToUpper(soort(0)) & soort.Substring(1))} {doc.Nummer} factureren ({teFactureren} lijn{VerkoopTaal.PluralSuffix(teFactureren, "en")})"))
            ' Nothing from the picker cancels; after this an empty gekozen means a new invoice is
            ' made.
            If gekozen Is Nothing Then Return ("", Nothing)
        ElseIf Await Dialoog.VraagAsync(vanaf, VtF($"{Vt(Char.ToUpper(soort(0)) & soort.Substring(1))} {doc.Nummer} factureren?"),
                If(teFactureren = 1, VtF($"{teFactureren} lijn die nog niet geleverd, besteld of gefactureerd is, gaat naar een nieuwe factuur. De factuur gaat daarna open."),
                    VtF($"{teFactureren} lijnen die nog niet geleverd, besteld of gefactureerd zijn, gaan naar een nieuwe factuur. De factuur gaat daarna open.")),
                "Annuleren", "Factuur maken") <> 1 Then
            Return ("", Nothing)
        End If
        ' A company is asked for only for a new invoice; a negative answer cancels, and appending
        ' to an existing invoice passes 0.
        Dim bedrijf As Integer = 0
        If gekozen = "" Then
            bedrijf = Await Facturatie.KiesBedrijfAsync(vanaf, diensten)
            If bedrijf < 0 Then Return ("", Nothing)
        End If
        Dim r = Await diensten.Facturen.OrderNaarFactuurAsync(doc.Nummer, bedrijf, Nothing, gekozen)
        If r.Fout <> "" Then Return (VtF($"Niet gefactureerd: {r.Fout}."), Nothing)
        ' The message says "Bijgeboekt" when lines went onto an existing invoice and
        ' "Gefactureerd" for a new one.
        Return (VtF($"{Vt(If(gekozen <> "", "Bijgeboekt", "Gefactureerd"))} op factuur {r.Nummer}."), VerkoopdocumentView.Factuur(diensten, r.Nummer, FactuurSoort.Factuur))
    End Function

    ' Leveranciers kiezen, daarvan bestelbonnen maken en ze afwerken. Geeft de
    ' standaardboodschap en, als de gebruiker dat kiest, de kaart van de eerste
    ' bestelbon.
    Private Async Function BestellenAsync(vanaf As Control, diensten As Diensten, doc As Documenten.Orderbevestiging, dienst As Documenten.IOrderbevestigingen) As Task(Of (String, Control))
        ' Purchase orders require permission 35 with access level S, the same as the work order
        ' and quote paths.
        If Not diensten.Mag(35, Toegang.S) Then Return ("Je hebt in TALTENIX geen recht om bestelbonnen te maken.", Nothing)
        Dim lijnen = Await dienst.TeBestellenAsync(doc.Nummer)
        If lijnen.Count = 0 Then Return ("Alles is al besteld (of geleverd).", Nothing)
        Dim keuzes = Await KiesTeBestellenAsync(vanaf, VtF($"Bestellen voor {doc.Nummer}"),
            "Per gekozen leverancier komt er één bestelbon, op het project van de order en met het leveradres van het project. " &
            "Zonder leverancier kan een lijn niet besteld worden: vul de leverancier van het artikel aan in TALTENIX.", lijnen, Function(l) l.Leveranciers.Count > 0)
        If keuzes Is Nothing Then Return ("", Nothing)    ' niets gekozen: dan geen overzicht
        If keuzes.Count = 0 Then Return ("Niets gekozen om te bestellen (een lijn heeft een aantal en een leverancier nodig).", Nothing)
        Dim b = Await MaakBestelbonnenAsync(diensten, doc, dienst, keuzes)
        ' On a partial failure the message lists the purchase orders that were saved before the
        ' error.
        If b.Item2 <> "" Then Return (b.Item2 & If(b.Item1.Count > 0, VtF($" Wel gemaakt: {String.Join(", ", b.Item1)}."), ""), Nothing)
        Return Await NaBestellenAsync(vanaf, diensten, b.Item1)
    End Function

    ' De zojuist gemaakte bestelbonnen afwerken: versturen wat gekoppeld is
    ' ('VerstuurGekoppeld') en vragen of de (eerste) bestelbon open moet.
    ' Geeft de standaardboodschap en, als de gebruiker dat kiest, de kaart van
    ' de eerste bestelbon.
    Private Async Function NaBestellenAsync(vanaf As Control, diensten As Diensten, gemaakt As List(Of String)) As Task(Of (String, Control))
        ' Takes the number part of the first entry; gemaakt must not be empty, which both callers
        ' ensure.
        Dim eerste As String = gemaakt(0).Split(" "c)(0)
        ' The send step returns a text describing what it sent, and when it returns empty the
        ' message falls back to a hint about sending from the purchase order.
        Dim verstuurd = Await Bestelbonverzending.VerstuurGekoppeldAsync(vanaf, diensten, gemaakt.Select(Function(x) x.Split(" "c)(0)))
        Dim keuze = Await Dialoog.VraagAsync(vanaf, "Besteld", VtF($"{gemaakt.Count} bestelbon{VerkoopTaal.PluralSuffix(gemaakt.Count, "nen")} gemaakt: {String.Join(", ", gemaakt)}. ") & If(verstuurd <> "", verstuurd, Vt("Nakijken en versturen doe je op de bestelbon.")), "Hier blijven", If(gemaakt.Count = 1, "Bestelbon openen", "Eerste bestelbon openen"))
        ' A dialog result of 1 returns a card for the first purchase order; any other answer
        ' returns only the message.
        Return (VtF($"Besteld: {String.Join(", ", gemaakt)}.") & If(verstuurd <> "", " " & verstuurd, ""), If(keuze = 1, New BestelbonView(diensten, eerste, 0, ""), Nothing))
    End Function
End Module
