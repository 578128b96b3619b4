' Shows one supplier invoice as a screen. The constructor sets a loading placeholder and posts
' LaadAsync to the UI thread; LaadAsync fetches the invoice and hands it to Bouw, which rebuilds
' the whole Content. Bouw lays out a header with amounts, a tab strip (approval, purchase order,
' payments, and articles and projects when present) and a card with the posting lines. Every
' action that changes the invoice through the service (approver, approval, flags, purchase-order
' link, posting to a project) ends by awaiting LaadAsync again, so the screen is rebuilt from
' fresh data instead of being patched. The fields _melding and _goedMelding outlive these rebuilds
' and carry status and error text, and _klaar completes after the first load attempt.
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Layout
Imports Avalonia.Media
Imports Avalonia.Threading
Imports System.Collections.ObjectModel
Imports PrivoNix.Aankoop
Imports PrivoNix.Aanmelding

''' <summary>
''' Leverancierfactuur: kop en bedragen, goedkeuring, bestelbon, betalingen, artikels
''' en boekingslijnen met het project waarop de kost hoort.
''' </summary>
Public Class AankoopfactuurView
    Inherits UserControl
    Implements ILaadbaar

    Private ReadOnly _diensten As Diensten
    Private ReadOnly _id As Integer
    ''' <summary>
    ''' Completed in the Finally of LaadAsync, so it finishes after the first load attempt whether
    ''' that attempt succeeds, finds no invoice or throws; TrySetResult ignores later reloads.
    ''' Exposed through Geladen.
    ''' </summary>
    Private ReadOnly _klaar As New TaskCompletionSource(Of Boolean)()
    ''' <summary>
    ''' Created once, so it survives every rebuild by Bouw; text set right after an awaited
    ''' LaadAsync (as after posting lines to a project) appears in the freshly built posting-lines
    ''' card.
    ''' </summary>
    Private ReadOnly _melding As TextBlock = Kaart.CreateTextBlock("", "Muted")
    ''' <summary>
    ''' Taken once from NeemTerug at construction; reused by the back button and passed along when
    ''' another invoice is opened, so browsing between invoices keeps the same back target.
    ''' </summary>
    Private ReadOnly _terugNaar As Control
    Private ReadOnly _bladeren As Documentbladeren
    ''' <summary>
    ''' True only after a fetch returned an invoice; until then the browsing key below is an empty
    ''' string.
    ''' </summary>
    Private _geladen As Boolean
    ''' <summary>
    ''' Nothing until the first Bouw, which is why callbacks that may fire earlier (payments panel,
    ''' purchase-order lookup) use ?. on it.
    ''' </summary>
    Private _tabs As Paneeltabs
    ''' <summary>
    ''' Read lazily by the purchase-order tab title function; VulBestelbonnenAsync overwrites it
    ''' after its lookup and then asks the tabs to refresh their titles.
    ''' </summary>
    Private _bestelbonTitel As String = "Bestelbon"
    ''' <summary>
    ''' Message line for the approval tab; a field so that messages set before a reload remain in
    ''' the rebuilt panel.
    ''' </summary>
    Private ReadOnly _goedMelding As TextBlock = Kaart.CreateTextBlock("", "Muted")

    Public Sub New(diensten As Diensten, id As Integer)
        _diensten = diensten
        _terugNaar = diensten.NeemTerug()
        _id = id
        ' The browser settings are lambdas, so they read _geladen, _id and _terugNaar at the
        ' moment they are used, not at construction.
        _bladeren = New Documentbladeren() With {
            .Naam = Function() "aankoopfactuur",
            .Schermen = Function() {"Aankoopfacturen"},
            .TerugNaar = Function() _terugNaar,
            .Sleutel = Function() If(_geladen, _id.ToString(Globalization.CultureInfo.InvariantCulture), ""),
            .OpNummer = Async Function(vooruit)
                            ' Asks the database for the neighbouring invoice number in the
                            ' direction given by vooruit.
                            Dim res = Await PrivoNix.Data.Documenten.Documentnummers.AankoopfactuurBuurAsync(_diensten.Database, _id, vooruit)
                            ' A returned number of 0 becomes an empty key; any other number
                            ' becomes invariant-culture text, and Item2 is passed on unchanged.
                            Return (If(res.Item1 = 0, "", res.Item1.ToString(Globalization.CultureInfo.InvariantCulture)), res.Item2)
                        End Function,
            .Openen = Sub(k) _diensten.GaMetTerug(Function() New AankoopfactuurView(_diensten, CInt(k)), _terugNaar),
            .Tekst = Function(rij, k) If(TypeOf rij Is AankoopfactuurKort, CType(rij, AankoopfactuurKort).Journaal, ""),
            .Melding = Sub(t) _melding.Text = t
        }
        _bladeren.KoppelToetsen(Me)

        ' The placeholder appears immediately; the actual load is posted to the UI thread so the
        ' constructor returns without waiting, and every later Content swap happens on that
        ' thread. LaadAsync catches its own exceptions, so the Async Sub does not throw.
        Content = Kaart.Laden("Factuur laden…")
        Dispatcher.UIThread.Post(Async Sub()
                                     Await LaadAsync()
                                 End Sub)
    End Sub

    ''' <summary>
    ''' Lets callers await the first load attempt; it never faults, because _klaar is only ever
    ''' given a result.
    ''' </summary>
    Public ReadOnly Property Geladen As Task Implements ILaadbaar.Geladen
        Get
            Return _klaar.Task
        End Get
    End Property

    ''' <summary>
    ''' Builds the complete screen from one fetched invoice and replaces Content. It runs on every
    ''' reload, so all controls, handlers and tabs are recreated each time, and the open tab is
    ''' restored through _tabs.Onthouden.
    ''' </summary>
    Private Sub Bouw(f As Aankoopfactuur)
        Dim k = f.Kort

        Dim terug As New Button() With {.Content = Lijstschermen.TerugTekst(_terugNaar), .VerticalAlignment = VerticalAlignment.Top, .Margin = New Thickness(0, 0, 12, 0)}
        terug.Classes.Add("Terug")
        ' Goes to the stored back target, or to a new purchase-invoice list when there is none.
        AddHandler terug.Click, Sub(o1, e) _diensten.Ga(If(_terugNaar, Lijstschermen.OpLijst(New AankoopfacturenView(_diensten))))

        Dim titelrij As New WrapPanel() With {.ItemSpacing = 10, .LineSpacing = 4}
        ' Credit notes get a different title word; the journal number follows in both cases.
        titelrij.Children.Add(Kaart.CreateTextBlock(If(k.IsCreditnota, VertaalFuncties.VtF($"Creditnota {k.Journaal}"), VertaalFuncties.VtF($"Aankoopfactuur {k.Journaal}")), "PageTitle"))
        If k.Toestand <> "" Then
            Dim badge = Kaart.Badge(k.Toestand)
            badge.VerticalAlignment = VerticalAlignment.Center
            titelrij.Children.Add(badge)
        End If
        ' Optional parts (supplier number, due date, status, OGM, project) become empty strings
        ' when absent and are dropped by the Where on trimmed text. For example, a supplier
        ' without a number, no due date, no OGM and no project yields four parts: supplier,
        ' invoice number, date and status, joined with " · ".
        Dim ondertitel = Kaart.CreateTextBlock(String.Join(" · ", {k.Leverancier & If(f.LeverancierNummer <> "", $" ({f.LeverancierNummer})", ""), VertaalFuncties.VtF($"factuur {k.Factuurnummer}"), VertaalFuncties.VtF($"datum {Fmt.Datum(k.Datum)}"), If(k.Vervaldatum.HasValue, VertaalFuncties.VtF($"vervaldag {Fmt.Datum(k.Vervaldatum)}"), ""), k.Status, If(f.Ogm <> "", "OGM " & f.Ogm, ""), If(k.ProjectId <> "", VertaalFuncties.VtF($"project {k.ProjectId}"), "")}.Where(Function(x) x.Trim() <> "")), "PageSubtitle")
        ondertitel.TextWrapping = TextWrapping.Wrap

        Dim kop As New StackPanel() With {.Spacing = 3}
        kop.Children.Add(titelrij)
        kop.Children.Add(ondertitel)
        ' A long remark is cut to two lines with an ellipsis; the tooltip shows the full text,
        ' wrapped at 520 pixels.
        If f.Opmerking <> "" Then
            Dim opm = Kaart.CreateTextBlock(f.Opmerking, "Muted")
            opm.TextWrapping = TextWrapping.Wrap
            opm.MaxLines = 2
            opm.TextTrimming = TextTrimming.CharacterEllipsis
            ToolTip.SetTip(opm, New TextBlock() With {.Text = f.Opmerking, .TextWrapping = TextWrapping.Wrap, .MaxWidth = 520})
            kop.Children.Add(opm)
        End If

        ' Credit notes show all three amounts multiplied by -1, so an Excl of 100 is displayed as
        ' the formatted price of -100.
        Dim teken As Integer = If(k.IsCreditnota, -1, 1)
        Dim bedragen As New StackPanel() With {.Orientation = Orientation.Horizontal, .Spacing = 28, .Margin = New Thickness(16, 2, 0, 0), .VerticalAlignment = VerticalAlignment.Top}
        bedragen.Children.Add(Bedrag("Excl. btw", Fmt.Prijs(teken * k.Excl), "", "Totaal zonder btw."))
        bedragen.Children.Add(Bedrag("Btw", Fmt.Prijs(teken * f.Btw), "", "Btw op de factuur."))
        ' The text under the total says paid or not paid only when payment is tracked; otherwise
        ' it points to the accounting.
        bedragen.Children.Add(Bedrag("Incl. btw", Fmt.Prijs(teken * k.Incl), If(k.BetalingBijgehouden, If(k.Betaald, "betaald", "nog niet betaald"), "betaling in de boekhouding"), "Te betalen bedrag."))

        ' Three columns: back and browse buttons, then the header taking the remaining width, then
        ' the amounts and the edit button on the right.
        Dim rij1 As New Grid() With {.ColumnDefinitions = New ColumnDefinitions("Auto,*,Auto"), .Margin = New Thickness(0, 0, 0, 8)}
        rij1.Children.Add(_bladeren.MetTerug(terug))
        Grid.SetColumn(kop, 1)
        rij1.Children.Add(kop)
        Dim knop As New StackPanel() With {.Spacing = 8, .HorizontalAlignment = HorizontalAlignment.Right}
        knop.Children.Add(bedragen)
        ' The edit button exists only when Mag(79, Toegang.Volledig) holds; it opens the entry
        ' view for the same id with the same back target.
        If _diensten.Mag(79, Toegang.Volledig) Then
            Dim wijzig As New Button() With {.Content = "Wijzigen", .HorizontalAlignment = HorizontalAlignment.Right}
            wijzig.Classes.Add("Secondary")
            ToolTip.SetTip(wijzig, "Kop, bedragen en boekhoudlijnen wijzigen (niet als de factuur goedgekeurd is voor de boekhouding of doorgeboekt is).")
            AddHandler wijzig.Click, Sub(o1, e) _diensten.GaMetTerug(Function() New AankoopfactuurIngaveView(_diensten, _id, 0, 1), _terugNaar)
            knop.Children.Add(wijzig)
        End If
        Grid.SetColumn(knop, 2)
        rij1.Children.Add(knop)

        'tabs: goedkeuring, bestelbon, betalingen, artikels en projecten
        _tabs = New Paneeltabs("aankoopfactuur")
        ' Tab titles are functions, evaluated again each time the titles are refreshed; the
        ' approval title appends the summary from GoedkeuringSamenvatting.
        _tabs.Voeg("goedkeuring", GoedkeuringPaneel(f), Function() VertaalFuncties.Vt("Goedkeuring") & "  ·  " & GoedkeuringSamenvatting(k), Nothing)

        'titel wordt dynamisch (zoekt de bestelbonnen bij de leverancier); tijdens laden een neutrale kop
        _bestelbonTitel = VertaalFuncties.Vt("Bestelbon", "kort")
        ' Until VulBestelbonnenAsync finishes, this title function returns the neutral text set
        ' just above.
        _tabs.Voeg("bestelbon", BestelbonPaneel(), Function() _bestelbonTitel, Nothing)

        ' The payments panel gets LaadAsync so it can trigger a full reload, and it calls BijTitel
        ' to refresh the tab titles; _tabs?. guards against a call while _tabs is not yet set.
        Dim betaling As New AankoopBetalingenPaneel(_diensten, _id, AddressOf LaadAsync)
        betaling.BijTitel = Sub() _tabs?.WerkTitelsBij()
        _tabs.Voeg("betalingen", betaling, Function() betaling.Titel, Nothing)

        ' The articles tab exists only when the invoice has articles.
        If f.Artikels.Count > 0 Then
            ' Only articles with a non-zero order price count, so articles without an order price
            ' add nothing to the difference.
            Dim verschil As Double = f.Artikels.Where(Function(a) a.Bestelprijs <> 0).Sum(Function(a) a.Verschil)
            ' The title warns only above 0.5: a total difference of 0.40 shows just the count, a
            ' difference of 1.20 adds the amount and the warning.
            _tabs.Voeg("artikels", ArtikelsPaneel(f, verschil), Function() VertaalFuncties.VtF($"Artikels ({f.Artikels.Count})") & If(verschil > 0.5, VertaalFuncties.VtF($"  ·  {Fmt.Euro(verschil)} duurder dan besteld"), ""), Nothing)
        End If
        If f.OpProjecten.Count > 0 Then
            Dim projectenPaneel As New StackPanel() With {.Spacing = 8}
            projectenPaneel.Children.Add(Kaart.CreateTextBlock("Wat deze factuur of zijn bestelbonnen al in de nacalculatie zette. Klik om het project te openen.", "Muted"))
            ' Each tuple is reordered to (Item1, Item3, Item2) for the bar list, and a click on
            ' bar i opens the project fiche of f.OpProjecten(i).Item1.
            projectenPaneel.Children.Add(Balkenlijst.Maak(f.OpProjecten.Select(Function(x) (x.Item1, x.Item3, x.Item2)).ToList(), "#E3A21A", AddressOf Fmt.EuroKort, Sub(i) _diensten.Ga(New ProjectFicheView(_diensten, f.OpProjecten(i).Item1, Nothing))))
            _tabs.Voeg("projecten", projectenPaneel, Function() VertaalFuncties.VtF($"Op projecten ({f.OpProjecten.Count})"), Nothing)
        End If
        'Onthouden welke tab geopend was
        Dim bewaard = _tabs.Onthouden()
        ' Nothing falls back to the approval tab, and so does a remembered non-empty key this
        ' invoice lacks (for example "artikels" on an invoice without articles); an empty
        ' remembered key is kept as it is.
        _tabs.Open = If(bewaard Is Nothing OrElse (bewaard <> "" AndAlso Not _tabs.Heeft(bewaard)), "goedkeuring", bewaard)
        ' When Program.Schermafdruk is non-empty and Program.OpenTab equals 8, the payments tab is
        ' forced open.
        If Program.Schermafdruk <> "" AndAlso Program.OpenTab = 8 Then _tabs.Open = "betalingen"
        _tabs.Vak.Margin = New Thickness(0, 6, 0, 0)

        ' Rows: header, tab buttons, tab area, a fixed 12-pixel gap, then the posting-lines card
        ' in the star row.
        Dim inhoud As New Grid() With {.RowDefinitions = New RowDefinitions("Auto,Auto,Auto,12,*")}
        inhoud.Children.Add(rij1)
        Grid.SetRow(_tabs.Knoppen, 1)
        inhoud.Children.Add(_tabs.Knoppen)
        Grid.SetRow(_tabs.Vak, 2)
        inhoud.Children.Add(_tabs.Vak)

        Dim lijnen = BoekingslijnenKaart(f)
        Grid.SetRow(lijnen, 4)
        inhoud.Children.Add(lijnen)
        Dim sv As New ScrollViewer() With {.Content = inhoud, .Padding = New Thickness(0, 0, 14, 0)}
        'Hoogte: altijd voldoende, en meegroeien met het tabvak
        Dim volgHoogte = Sub()
                             ' Needed height of the rows above the card: header, tab buttons, the
                             ' tab area plus its 6-pixel top margin when it is visible, and the
                             ' 12-pixel gap.
                             Dim benodigd As Double = rij1.Bounds.Height + _tabs.Knoppen.Bounds.Height + If(_tabs.Vak.IsVisible, _tabs.Vak.Bounds.Height + 6, 0) + 12
                             ' The content height is set explicitly: it is at least the viewport
                             ' height, at least 520, and always leaves 260 pixels for the card.
                             ' For example, header 90, buttons 40 and a visible tab area of 300
                             ' give 448; 448 + 260 = 708, which wins over a 600-pixel viewport.
                             inhoud.Height = Math.Max(sv.Bounds.Height, Math.Max(520, benodigd + 260))
                         End Sub
        ' The height is recomputed when the viewport resizes, when the tab area resizes, and when
        ' the tab area's IsVisible changes.
        AddHandler sv.SizeChanged, Sub(s, e) volgHoogte()
        AddHandler _tabs.Vak.SizeChanged, Sub(s, e) volgHoogte()
        AddHandler _tabs.Vak.PropertyChanged, Sub(s, e)
                                                  If e.Property Is Visual.IsVisibleProperty Then volgHoogte()
                                              End Sub

        ' The new scroll viewer replaces whatever Content held, either the placeholder or the
        ' previous build.
        Content = sv
        _tabs.Toon()
    End Sub

    ''' <summary>
    ''' Stacks a label, the value and an optional third line (skipped when empty), with the
    ''' explanation as tooltip on the whole stack.
    ''' </summary>
    Private Shared Function Bedrag(label As String, waarde As String, onder As String, uitleg As String) As Control
        Dim p As New StackPanel() With {.Spacing = 1}
        p.Children.Add(Kaart.CreateTextBlock(label, "FieldLabel"))
        p.Children.Add(Kaart.CreateTextBlock(waarde, "SectionTitle"))
        If onder <> "" Then p.Children.Add(Kaart.CreateTextBlock(onder, "Muted"))
        ToolTip.SetTip(p, uitleg)
        Return p
    End Function

    ''' <summary>Samenvatting van de goedkeuringsgang voor de tabtitel.</summary>
    Private Shared Function GoedkeuringSamenvatting(k As AankoopfactuurKort) As String
        ' Fixed priority: approval for payment beats rejection, rejection beats a waiting list,
        ' and the general approval text comes last, lowercased. A waiting list "X; Y" becomes "X,
        ' Y" after the "wacht op" text.
        If k.GoedgekeurdBetaling Then Return VertaalFuncties.Vt("goedgekeurd voor betaling")
        If k.Afgekeurd Then Return VertaalFuncties.Vt("afgekeurd")
        If k.Wachtend <> "" Then Return VertaalFuncties.Vt("wacht op ") & k.Wachtend.Replace("; ", ", ")
        Return If(k.Goedkeuring <> "", VertaalFuncties.Vt(k.Goedkeuring).ToLowerInvariant(), VertaalFuncties.Vt("geen goedkeurders"))
    End Function

    ''' <summary>De boekhoudlijnen van de factuur, met de link naar de nacalculatie.</summary>
    Private Function BoekingslijnenKaart(f As Aankoopfactuur) As Control
        ' Computed once per build; it decides whether the post-to-project button is offered.
        Dim magAan As Boolean = _diensten.Mag(79, Toegang.Volledig)
        Dim lijnen As New DataGrid() With {
            .AutoGenerateColumns = False,
            .IsReadOnly = True,
            .SelectionMode = DataGridSelectionMode.Extended,
            .Margin = New Thickness(0, 8, 0, 0)
        }
        lijnen.Columns.Add(Kolom.Tekst("Rekening", "Rekening", 200, 0, Nothing))
        lijnen.Columns.Add(Kolom.Lang("Omschrijving", "Omschrijving", 200, Nothing, 2, True))
        ' Three format sections: positive amounts, negative amounts with a minus sign in front of
        ' the euro sign, and zero shown as "€ 0".
        lijnen.Columns.Add(Kolom.Rechts("Bedrag", "Bedrag", "{0:€ #,##0.00;−€ #,##0.00;€ 0}", 130, False))
        lijnen.Columns.Add(Kolom.Rechts("Btw", "Btw", "{0:€ #,##0.00;−€ #,##0.00;€ 0}", 105, False))
        lijnen.Columns.Add(Kolom.Tekst("Project", "ProjectId", 110, 0, Nothing))
        Dim metArtikels As Boolean = f.Artikels.Count > 0
        ' The badge stays empty without a project; Doorgeboekt = 5 shows Uitgevoerd; otherwise the
        ' invoice having articles decides between "Via bestelbon" and "Open".
        lijnen.Columns.Add(Kolom.Badge(Of Boekingslijn)("Nacalculatie", Function(b) If(b.ProjectId = "", "", If(b.Doorgeboekt = 5, "Uitgevoerd", If(metArtikels, "Via bestelbon", "Open"))), 120))
        lijnen.ItemsSource = f.Boekingslijnen

        'wat met projectnummer op de factuur nog open staat → wegschrijven (zoals 'doorboeken naar project')
        Dim openLijnen = f.Boekingslijnen.Where(Function(b) b.ProjectId <> "" AndAlso b.Doorgeboekt = 0).ToList()
        Dim knoppen As New StackPanel() With {.Orientation = Orientation.Horizontal, .Spacing = 8, .Margin = New Thickness(0, 8, 0, 0)}
        ' The button needs rights, at least one open line and no articles; an invoice with
        ' articles and open lines gets the explanation in the ElseIf instead, whatever the rights.
        If magAan AndAlso openLijnen.Count > 0 AndAlso f.Artikels.Count = 0 Then
            Dim naar As New Button() With {.Content = VertaalFuncties.VtF($"{openLijnen.Count} lijnen naar het project boeken")}
            naar.Classes.Add("Primary")
            ToolTip.SetTip(naar, "Zoals 'doorboeken naar project' in TALTENIX: elke boekingslijn met een project wordt een kost in de nacalculatie (bron aankoopfactuur).")
            AddHandler naar.Click, Async Sub(o2, e)
                                       ' The confirmation names the line count and the summed
                                       ' Bedrag of the captured lines; only result 1 continues.
                                       Dim vraag As Integer = Await Dialoog.VraagAsync(Me, "Naar het project", VertaalFuncties.VtF($"{openLijnen.Count} boekingslijnen, samen {Fmt.Euro(openLijnen.Sum(Function(x) x.Bedrag))}, als kost naar hun project?"), "Annuleren", "Doorboeken")
                                       If vraag <> 1 Then Return
                                       ' Disabled during the call so a second click cannot post
                                       ' twice; it is re-enabled only on failure, because success
                                       ' rebuilds the whole card.
                                       naar.IsEnabled = False
                                       ' Sends the (Rekening, SeqNr) pairs of the captured open
                                       ' lines; a non-empty Item2 is handled as the error text.
                                       Dim res = Await _diensten.Aankoopfacturen.NaarProjectAsync(_id, openLijnen.Select(Function(b) (b.Rekening, b.SeqNr)))
                                       If res.Item2 <> "" Then
                                           _melding.Text = VertaalFuncties.Vt("Niet doorgeboekt: ") & VertaalFuncties.Vt(res.Item2) & "."
                                           naar.IsEnabled = True
                                           Return
                                       End If
                                       ' The reload comes first and the message second: _melding
                                       ' is a field, so text set afterwards shows in the rebuilt
                                       ' card with the count from Item1.
                                       Await LaadAsync()
                                       _melding.Text = VertaalFuncties.VtF($"{res.Item1} lijnen doorgeboekt naar het project.")
                                   End Sub
            knoppen.Children.Add(naar)
        ElseIf openLijnen.Count > 0 AndAlso f.Artikels.Count > 0 Then
            knoppen.Children.Add(Kaart.CreateTextBlock("Deze factuur heeft artikellijnen: die gaan via de bestelbon naar het project.", "Muted"))
        End If
        knoppen.Children.Add(Kaart.Detach(_melding))

        Dim kop As New StackPanel() With {.Orientation = Orientation.Horizontal, .Spacing = 12}
        kop.Children.Add(Kaart.CreateTextBlock("Boekingslijnen", "SectionTitle"))
        Dim uitleg = Kaart.CreateTextBlock("per rekening, met het project waarop de kost hoort", "Muted")
        uitleg.VerticalAlignment = VerticalAlignment.Center
        kop.Children.Add(uitleg)
        Dim raster As New Grid() With {.RowDefinitions = New RowDefinitions("Auto,*,Auto")}
        raster.Children.Add(kop)
        Grid.SetRow(lijnen, 1)
        raster.Children.Add(lijnen)
        Grid.SetRow(knoppen, 2)
        raster.Children.Add(knoppen)
        Dim kaartrand As New Border() With {.Child = raster}
        kaartrand.Classes.Add("Card")
        kaartrand.Classes.Add("Compact")
        Return kaartrand
    End Function

    ''' <summary>Per artikel van de factuur: de prijs, de prijs van de bestelbon en het verschil (factuurcontrole), en het project.</summary>
    Private Function ArtikelsPaneel(f As Aankoopfactuur, verschil As Double) As Control
        ' MaxHeight keeps a long article list from pushing the rest of the tab down; the grid
        ' scrolls instead.
        Dim dg As New DataGrid() With {.AutoGenerateColumns = False, .IsReadOnly = True, .MaxHeight = 280}
        dg.Columns.Add(Kolom.Tekst(VertaalFuncties.Vt("Bestelbon", "kort"), "Bestelbon", 100, 0, Nothing))
        dg.Columns.Add(Kolom.Tekst("Code", "Code", 110, 0, Nothing))
        dg.Columns.Add(Kolom.Lang("Omschrijving", "Omschrijving", 200, Nothing, 2, True))
        dg.Columns.Add(Kolom.Rechts("Aantal", "Aantal", "{0:#,##0.###}", 70, False))
        dg.Columns.Add(Kolom.Rechts("Prijs", "Prijs", "{0:€ #,##0.00;−€ #,##0.00;€ 0}", 95, False))
        dg.Columns.Add(Kolom.Rechts("Bestelprijs", "Bestelprijs", "{0:€ #,##0.00;−€ #,##0.00;€ 0}", 95, False))
        dg.Columns.Add(Kolom.Rechts("Verschil", "Verschil", "{0:€ #,##0.00;−€ #,##0.00;€ 0}", 95, True))
        dg.Columns.Add(Kolom.Tekst("Project", "ProjectId", 100, 0, Nothing))
        dg.ItemsSource = f.Artikels
        EnterOpent.Aan(dg)
        ' A double tap opens the purchase order of the selected article, and does nothing for
        ' articles without an order number.
        AddHandler dg.DoubleTapped, Sub(o2, e)
                                        Dim a = TryCast(dg.SelectedItem, Factuurartikel)
                                        If a IsNot Nothing AndAlso a.Bestelbon <> "" Then _diensten.Ga(New BestelbonView(_diensten, a.Bestelbon, 0, ""))
                                    End Sub
        Dim p As New StackPanel() With {.Spacing = 8}
        ' Repeats the summed difference from Bouw and adds the "more expensive" remark only above
        ' 0.5, the same threshold as the tab title.
        Dim uitlegTekst = Kaart.CreateTextBlock(VertaalFuncties.VtF($"Met de prijs van de bestelbon ernaast (factuurcontrole). Verschil: {Fmt.Euro(verschil)}{If(verschil > 0.5, VertaalFuncties.Vt(" duurder gefactureerd"), "")}. Dubbelklik opent de bestelbon."), "Muted")
        uitlegTekst.TextWrapping = TextWrapping.Wrap
        p.Children.Add(uitlegTekst)
        p.Children.Add(dg)
        Return p
    End Function

    ''' <summary>Tab: bij welke bestelbon(nen) deze factuur hoort (opzoeken bij de leverancier), met een knop om hem te koppelen.</summary>
    Private Function BestelbonPaneel() As Control
        ' Returns a placeholder panel at once and posts the lookup, which later clears and refills
        ' this same panel; since Bouw runs on every reload, every reload starts a new lookup.
        Dim rij As New StackPanel() With {.Spacing = 8}
        rij.Children.Add(Kaart.CreateTextBlock("Bestelbonnen zoeken…", "Muted"))
        Dispatcher.UIThread.Post(Async Sub()
                                     Await VulBestelbonnenAsync(rij)
                                 End Sub)
        Return rij
    End Function

    Private Function GoedkeuringPaneel(f As Aankoopfactuur) As Control
        ' An empty string when there is no user, so a row without a name can never count as the
        ' user's own.
        Dim mijn As String = If(_diensten.Gebruiker?.Naam, "")
        Dim mag As Boolean = _diensten.Mag(79, Toegang.Volledig)
        Dim paneel As New StackPanel() With {.Spacing = 10}
        ' Shared by every approver box; it starts empty and is filled asynchronously at the end of
        ' this method, and only when the user has rights.
        Dim mensen As New ObservableCollection(Of String)
        Dim raster As New Grid()
        For Each g In f.Goedkeuringen
            ' One star column per approval slot, with a 20-pixel spacer before each slot but the
            ' first. Three slots give star, 20, star, 20, star, with the blocks in columns 0, 2
            ' and 4.
            If raster.ColumnDefinitions.Count > 0 Then raster.ColumnDefinitions.Add(New ColumnDefinition(20, GridUnitType.Pixel))
            raster.ColumnDefinitions.Add(New ColumnDefinition(1, GridUnitType.Star))
            Dim blok As New StackPanel() With {.Spacing = 6}
            Grid.SetColumn(blok, raster.ColumnDefinitions.Count - 1)
            raster.Children.Add(blok)

            Dim lijn As New StackPanel() With {.Orientation = Orientation.Horizontal, .Spacing = 8}
            Dim label = Kaart.CreateTextBlock(VertaalFuncties.VtF($"Goedkeurder {g.Plaats}"), "FieldLabel")
            label.VerticalAlignment = VerticalAlignment.Center
            lijn.Children.Add(label)
            blok.Children.Add(lijn)

            'De naam kies je uit de gebruikers en medewerkers; bij het verlaten van het vak wordt hij bewaard.
            Dim naam As New AutoCompleteBox() With {.Text = g.Naam, .ItemsSource = mensen, .FilterMode = AutoCompleteFilterMode.ContainsOrdinal, .MinimumPrefixLength = 0, .Watermark = VertaalFuncties.Vt("(niemand)"), .IsEnabled = mag AndAlso Not g.Goed}
            ToolTip.SetTip(naam, If(g.Goed, "Al goedgekeurd: zet eerst het vinkje uit om iemand anders te kiezen.", "Kies een gebruiker of medewerker; Enter of klik ernaast om te bewaren."))
            ' Saving happens when the box loses focus; the name is trimmed, and a change of letter
            ' case alone counts as unchanged.
            AddHandler naam.LostFocus, Async Sub(o1, e)
                                           Dim nieuw As String = If(naam.Text, "").Trim()
                                           If String.Equals(nieuw, g.Naam, StringComparison.OrdinalIgnoreCase) Then Return 'ongewijzigd
                                           ' Names are checked only once the list has loaded; an
                                           ' empty name always passes (it clears the slot), and
                                           ' while the list is empty or failed to load any name
                                           ' goes to the service.
                                           If nieuw <> "" AndAlso mensen.Count > 0 AndAlso Not mensen.Contains(nieuw, StringComparer.OrdinalIgnoreCase) Then
                                               _goedMelding.Text = VertaalFuncties.VtF($"'{nieuw}' is geen gebruiker of medewerker.")
                                               naam.Text = g.Naam
                                               Return
                                           End If
                                           ' A non-empty result is an error: it is shown and the
                                           ' box reverts to the stored name; success triggers a
                                           ' full reload.
                                           Dim fout As String = Await _diensten.Aankoopfacturen.ZetGoedkeurderAsync(_id, g.Plaats, nieuw)
                                           If fout <> "" Then
                                               _goedMelding.Text = fout
                                               naam.Text = g.Naam
                                               Return
                                           End If
                                           Await LaadAsync()
                                       End Sub
            blok.Children.Add(naam)

            ' The status badge appears only for a slot with someone assigned.
            If g.Naam <> "" Then
                Dim toestand = Kaart.Badge(g.Toestand)
                toestand.VerticalAlignment = VerticalAlignment.Center
                lijn.Children.Add(toestand)
            End If
            If g.Opmerking <> "" Then
                Dim opm = Kaart.CreateTextBlock(g.Opmerking, "Muted")
                opm.TextWrapping = TextWrapping.Wrap
                opm.MaxLines = 2
                opm.TextTrimming = TextTrimming.CharacterEllipsis
                ToolTip.SetTip(opm, g.Opmerking)
                blok.Children.Add(opm)
            End If

            'Knoppen: zelf goedkeuren of namens de goedkeurder, afkeuren, terugzetten
            Dim mijnRij As Boolean = g.Naam <> "" AndAlso String.Equals(g.Naam, mijn, StringComparison.OrdinalIgnoreCase)
            ' Buttons appear for an assigned slot when it is the user's own or the user has
            ' rights; a user without either sees none.
            If g.Naam <> "" AndAlso (mijnRij OrElse mag) Then
                Dim keurKnoppen As New WrapPanel() With {.ItemSpacing = 6, .LineSpacing = 6}
                ' A pending slot gets approve and reject; an approved slot gets reject and reset;
                ' a rejected slot gets approve and reset.
                If Not g.Goed Then
                    Dim ok As New Button() With {.Content = If(mijnRij, "Goedkeuren", "Goedkeuren namens…")}
                    ok.Classes.Add(If(mijnRij, "Primary", "Secondary"))
                    AddHandler ok.Click, Async Sub(o1, e) Await KeurAsync(g, True, mijnRij)
                    keurKnoppen.Children.Add(ok)
                End If
                If Not g.Afgekeurd Then
                    Dim nee As New Button() With {.Content = "Afkeuren…"}
                    nee.Classes.Add("Secondary")
                    AddHandler nee.Click, Async Sub(o1, e) Await KeurAsync(g, False, mijnRij)
                    keurKnoppen.Children.Add(nee)
                End If
                If g.Goed OrElse g.Afgekeurd Then
                    Dim weg As New Button() With {.Content = "Terugzetten"}
                    weg.Classes.Add("Secondary")
                    ToolTip.SetTip(weg, "Terug naar 'te keuren' (vinkje uit, opmerking weg).")
                    AddHandler weg.Click, Async Sub(o1, e)
                                              ' In the calls made from this screen, only the reset
                                              ' sends goed False with an empty remark, because
                                              ' KeurAsync refuses a rejection without a reason.
                                              Dim fout As String = Await _diensten.Aankoopfacturen.KeurAsync(_id, g.Plaats, False, "")
                                              If fout <> "" Then
                                                  _goedMelding.Text = fout
                                                  Return
                                              End If
                                              Await LaadAsync()
                                          End Sub
                    keurKnoppen.Children.Add(weg)
                End If
                blok.Children.Add(keurKnoppen)
            End If
        Next
        paneel.Children.Add(raster)
        'vinkjes: goedgekeurd voor betaling en voor de boekhouding
        Dim stap As New WrapPanel() With {.ItemSpacing = 16, .LineSpacing = 6}
        ' Offered only with rights and when at least one slot has no name.
        If mag AndAlso f.Goedkeuringen.Any(Function(g) g.Naam = "") Then
            Dim voorstel As New Button() With {.Content = "Voorstel invullen"}
            voorstel.Classes.Add("Secondary")
            ToolTip.SetTip(voorstel, "Projectleider van het project + vaste goedkeurder (instellen via Goedkeuring… in de lijst).")
            AddHandler voorstel.Click, Async Sub(s, e)
                                           ' Sends an array with only this invoice; an Item1 of 0
                                           ' shows Item2, or a default text when Item2 is empty,
                                           ' and anything else reloads.
                                           Dim res = Await _diensten.Aankoopfacturen.ToewijzenAsync({_id}, Nothing)
                                           If res.Item1 = 0 Then
                                               _goedMelding.Text = If(res.Item2 <> "", res.Item2, "Geen voorstel: geen projectleider op het project en geen vaste goedkeurder ingesteld.")
                                               Return
                                           End If
                                           Await LaadAsync()
                                       End Sub
            stap.Children.Add(voorstel)
        End If
        Dim betaling As New CheckBox() With {.Content = "Goedgekeurd voor betaling", .IsChecked = f.Kort.GoedgekeurdBetaling, .IsEnabled = mag}
        Dim boekhouding As New CheckBox() With {.Content = "Goedgekeurd voor boekhouding", .IsChecked = f.GoedgekeurdBoekhouding, .IsEnabled = mag}
        ' The handlers are attached after IsChecked is initialised, so the initial value does not
        ' trigger a call; each box sends only its own flag and passes Nothing for the other.
        AddHandler betaling.IsCheckedChanged, Async Sub(s, e) Await VlagAsync(betaling.IsChecked.GetValueOrDefault(), Nothing)
        AddHandler boekhouding.IsCheckedChanged, Async Sub(s, e) Await VlagAsync(Nothing, boekhouding.IsChecked.GetValueOrDefault())
        stap.Children.Add(betaling)
        stap.Children.Add(boekhouding)
        Dim hulp = Kaart.CreateTextBlock("Elke stap komt met datum en naam in de opmerking van de factuur, zoals in TALTENIX.", "Muted")
        hulp.VerticalAlignment = VerticalAlignment.Center
        stap.Children.Add(hulp)
        paneel.Children.Add(stap)
        paneel.Children.Add(Kaart.Detach(_goedMelding))

        'Keuzelijst voor de goedkeurders: alle gebruikers en medewerkers
        If mag Then
            Dispatcher.UIThread.Post(Async Sub()
                                         Try
                                             ' Keeps only entries with a non-zero user or employee
                                             ' id. A failure is swallowed and leaves the list
                                             ' empty, which also turns off the name check in the
                                             ' LostFocus handler.
                                             Dim namen = (Await _diensten.Aankoopfacturen.GoedkeurdersAsync()).Where(Function(x) x.GebruikerId <> 0 OrElse x.MedewerkerId <> 0).Select(Function(x) x.Naam).ToList()
                                             For Each n In namen
                                                 mensen.Add(n)
                                             Next
                                         Catch
                                         End Try
                                     End Sub)
        End If
        Return paneel
    End Function

    ''' <summary>
    ''' Fills the panel given by BestelbonPaneel and sets the purchase-order tab title.
    ''' </summary>
    Private Async Function VulBestelbonnenAsync(inhoud As StackPanel) As Task
        Dim bonnen As List(Of BestelbonMatch)
        Try
            bonnen = Await _diensten.Aankoopfacturen.BestelbonnenVoorAsync(_id)
        Catch ex As Exception
            inhoud.Children.Clear()
            inhoud.Children.Add(Kaart.CreateTextBlock(VertaalFuncties.Vt("De bestelbonnen ophalen lukte niet: ") & ex.Message, "Muted"))
            Return
        End Try
        inhoud.Children.Clear()
        'De bonnen waar al artikellen van op de factuur staan, de andere erbij om bij te voegen
        Dim gekoppeld = bonnen.Where(Function(m) m.Gekoppeld).ToList()
        Dim rest = bonnen.Where(Function(m) Not m.Gekoppeld).ToList()

        'Voor de tabtitel (ook als je er niet opent)
        If gekoppeld.Count > 0 Then
            ' Linked orders are listed, then judged: all "Past" gives the fit text, any "Meer dan
            ' geleverd" gives the over-billing warning, anything else gives "not everything
            ' delivered". Linked B1 and B2, both "Past", list "B1, B2" followed by the fit text.
            _bestelbonTitel = VertaalFuncties.Vt("Bestelbon", "kort") & "  ·  " & String.Join(", ", gekoppeld.Select(Function(x) x.Bestelbon)) & ", " & If(gekoppeld.All(Function(x) x.Oordeel = "Past"), VertaalFuncties.Vt("past"), If(gekoppeld.Any(Function(x) x.Oordeel = "Meer dan geleverd"), VertaalFuncties.Vt("meer dan geleverd!"), VertaalFuncties.Vt("nog niet alles geleverd")))
        ElseIf rest.Count > 0 Then
            ' Without linked orders, the first unlinked entry in the returned order is proposed
            ' when its Score is at least 40; otherwise the title gives the number of open orders.
            _bestelbonTitel = VertaalFuncties.Vt("Bestelbon", "kort") & "  ·  " & If(rest(0).Score >= 40, VertaalFuncties.VtF($"voorstel {rest(0).Bestelbon}"), VertaalFuncties.VtF($"{rest.Count} open bij de leverancier"))
        Else
            _bestelbonTitel = VertaalFuncties.Vt("Bestelbon", "kort") & "  ·  " & VertaalFuncties.Vt("geen", "bestelbon")
        End If
        ' Refreshes the titles even when this tab is not open.
        _tabs?.WerkTitelsBij()

        If gekoppeld.Count = 0 AndAlso rest.Count = 0 Then
            inhoud.Children.Add(Kaart.CreateTextBlock("Geen open bestelbonnen bij deze leverancier.", "Muted"))
            Return
        End If
        Dim magKoppelen As Boolean = _diensten.Mag(79, Toegang.Volledig)

        'Tabel met de bestelbonnen van de leverancier, met waarom het een voorstel is
        Dim tabel As New DataGrid() With {.AutoGenerateColumns = False, .IsReadOnly = True, .SelectionMode = DataGridSelectionMode.Single, .MaxHeight = 260}
        tabel.Columns.Add(Kolom.Tekst(VertaalFuncties.Vt("Bestelbon", "kort"), "Bestelbon", 110, 0, Nothing))
        tabel.Columns.Add(Kolom.Tekst("Datum", "Datum", 120, 0, "{0:dd/MM/yyyy}"))
        tabel.Columns.Add(Kolom.Tekst("Project", "ProjectId", 100, 0, Nothing))
        tabel.Columns.Add(Kolom.Rechts("Besteld", "Besteld", "{0:€ #,##0.00;−€ #,##0.00;€ 0}", 115, False))
        tabel.Columns.Add(Kolom.Rechts("Geleverd", "Geleverd", "{0:€ #,##0.00;−€ #,##0.00;€ 0}", 115, False))
        tabel.Columns.Add(Kolom.Rechts("Al gefactureerd", "AlGefactureerd", "{0:€ #,##0.00;−€ #,##0.00;€ 0}", 130, False))
        ' Linked rows show their judgement; unlinked rows show "Voorstel" from a score of 40,
        ' otherwise nothing.
        tabel.Columns.Add(Kolom.Badge(Of BestelbonMatch)("", Function(m) If(m.Gekoppeld, m.Oordeel, If(m.Score >= 40, "Voorstel", "")), 130))
        tabel.Columns.Add(Kolom.Lang("Waarom", "Reden", 140, Nothing, 2, False))
        tabel.ItemsSource = gekoppeld.Concat(rest).ToList()
        EnterOpent.Aan(tabel)
        AddHandler tabel.DoubleTapped, Sub(s, e)
                                           Dim r = TryCast(tabel.SelectedItem, BestelbonMatch)
                                           If r IsNot Nothing Then _diensten.Ga(New BestelbonView(_diensten, r.Bestelbon, 0, ""))
                                       End Sub

        Dim uitleg As String
        If gekoppeld.Count > 0 Then
            Dim eerste = gekoppeld(0)
            ' The delivered-but-unbilled amount is summed over all linked orders; the invoice
            ' amount is taken from the first linked entry.
            uitleg = VertaalFuncties.VtF($"Gekoppeld aan {String.Join(", ", gekoppeld.Select(Function(x) x.Bestelbon))}. ") & VertaalFuncties.VtF($"Geleverd en nog niet gefactureerd: {Fmt.Prijs(gekoppeld.Sum(Function(x) x.OpenGeleverd))}, deze factuur: {Fmt.Prijs(eerste.FactuurExcl)} excl. btw. ") & If(gekoppeld.All(Function(x) x.Oordeel = "Past"), VertaalFuncties.Vt("Dat past."), If(gekoppeld.Any(Function(x) x.Oordeel = "Meer dan geleverd"), VertaalFuncties.Vt("Er wordt meer gefactureerd dan geleverd: nakijken voor je goedkeurt."), VertaalFuncties.Vt("Nog niet alles geleverd of gefactureerd.")))
        Else
            ' Proposes the first unlinked order when its score is at least 40, with its reason;
            ' otherwise asks the user to choose.
            uitleg = If(rest(0).Score >= 40, VertaalFuncties.VtF($"Waarschijnlijk bestelbon {rest(0).Bestelbon} ({rest(0).Reden})."), VertaalFuncties.Vt("Open bestelbonnen van deze leverancier; kies de juiste.")) & VertaalFuncties.Vt(" Dubbelklik opent de bestelbon.")
        End If
        Dim reden = Kaart.CreateTextBlock(uitleg, "Muted")
        reden.TextWrapping = TextWrapping.Wrap
        inhoud.Children.Add(reden)
        inhoud.Children.Add(tabel)
        Dim knopmelding = Kaart.CreateTextBlock("", "Muted")
        ' The link controls need rights; the message line below is added either way.
        If magKoppelen Then
            ' Checked by default; its value goes to KoppelBestelbonAsync.
            Dim met As New CheckBox() With {.Content = "Gefactureerde aantallen invullen met wat geleverd en nog niet gefactureerd is", .IsChecked = True}
            ToolTip.SetTip(met, "Uit: zoals TALTENIX, alle regels met aantal 0 en je typt ze zelf in TALTENIX.")
            Dim koppelen As New Button() With {.Content = "Gekozen bestelbon koppelen"}
            koppelen.Classes.Add(If(gekoppeld.Count = 0, "Primary", "Secondary"))
            AddHandler koppelen.Click, Async Sub(s, e)
                                           Dim m = TryCast(tabel.SelectedItem, BestelbonMatch)
                                           ' With nothing selected, nothing linked yet and a first
                                           ' unlinked entry scoring at least 40, that entry is
                                           ' used. For example, a score of 55 links it after
                                           ' confirmation, while a score of 30 asks for a
                                           ' selection.
                                           If m Is Nothing AndAlso gekoppeld.Count = 0 AndAlso rest.Count > 0 AndAlso rest(0).Score >= 40 Then m = rest(0)
                                           If m Is Nothing Then
                                               knopmelding.Text = "Kies eerst een bestelbon in de lijst."
                                               Return
                                           End If
                                           ' An order that is already linked is refused before any
                                           ' dialog.
                                           If m.Gekoppeld Then
                                               knopmelding.Text = VertaalFuncties.VtF($"Bestelbon {m.Bestelbon} is al gekoppeld.")
                                               Return
                                           End If
                                           Dim vraag As Integer = Await Dialoog.VraagAsync(Me, "Bestelbon koppelen", VertaalFuncties.VtF($"Bestelbon {m.Bestelbon} aan deze factuur koppelen? Alle regels van de bon komen op de factuur, en het project, de klant en de werkbon van de bon ook (zoals in TALTENIX)."), "Annuleren", "Koppelen")
                                           If vraag <> 1 Then Return
                                           ' Disabled during the call; re-enabled only when an
                                           ' error comes back, since success rebuilds the screen.
                                           koppelen.IsEnabled = False
                                           Dim fout As String = Await _diensten.Aankoopfacturen.KoppelBestelbonAsync(_id, m.Bestelbon, met.IsChecked.GetValueOrDefault())
                                           If fout <> "" Then
                                               knopmelding.Text = fout
                                               koppelen.IsEnabled = True
                                               Return
                                           End If
                                           Await LaadAsync()
                                       End Sub
            Dim knoprij As New StackPanel() With {.Orientation = Orientation.Horizontal, .Spacing = 12}
            knoprij.Children.Add(koppelen)
            met.VerticalAlignment = VerticalAlignment.Center
            knoprij.Children.Add(met)
            inhoud.Children.Add(knoprij)
        End If
        inhoud.Children.Add(knopmelding)
    End Function

    ''' <summary>
    ''' Approves or rejects one slot. zelf False means acting on behalf of the named approver, which
    ''' adds an explanation to the dialog.
    ''' </summary>
    Private Async Function KeurAsync(g As Goedkeuring, goed As Boolean, zelf As Boolean) As Task
        'de opmerking komt met datum en naam in de factuur (zoals in TALTENIX)
        Dim opm As New TextBox() With {.Watermark = If(goed, "opmerking (niet verplicht)", "waarom afgekeurd?"), .AcceptsReturn = False, .MaxLength = 85}
        Dim blok As New StackPanel() With {.Spacing = 8}
        If Not zelf Then
            Dim uitleg = Kaart.CreateTextBlock(If(goed, VertaalFuncties.VtF($"Je keurt goed namens {g.Naam}; dat komt zo in de opmerking van de factuur."), VertaalFuncties.VtF($"Je keurt af namens {g.Naam}; dat komt zo in de opmerking van de factuur.")), "Muted")
            uitleg.TextWrapping = TextWrapping.Wrap
            blok.Children.Add(uitleg)
        End If
        blok.Children.Add(opm)
        ' Any result other than 1 (the second button) cancels without a call.
        If Await Dialoog.ToonAsync(Me, If(goed, "Goedkeuren", "Afkeuren"), blok, 480, "Annuleren", If(goed, "Goedkeuren", "Afkeuren")) <> 1 Then Return
        Dim reden As String = If(opm.Text, "").Trim()
        ' Checked after the dialog closes, so an empty rejection reason only shows a message and
        ' the user has to start again.
        If Not goed AndAlso reden = "" Then
            _goedMelding.Text = "Geef bij het afkeuren een reden op."
            Return
        End If
        ' A non-empty result is an error message; success reloads the screen.
        Dim fout As String = Await _diensten.Aankoopfacturen.KeurAsync(_id, g.Plaats, goed, reden)
        If fout <> "" Then
            _goedMelding.Text = fout
            Return
        End If
        Await LaadAsync()
    End Function

    ''' <summary>
    ''' Only the flag that is not Nothing is meant to change. The reload also runs on failure, so
    ''' the checkbox returns to the stored state; the message, set first, survives because
    ''' _goedMelding is a field.
    ''' </summary>
    Private Async Function VlagAsync(betaling As Boolean?, boekhouding As Boolean?) As Task
        Dim res = Await _diensten.Aankoopfacturen.VlaggenAsync({_id}, betaling, boekhouding)
        If res.Item2 <> "" Then
            _goedMelding.Text = VertaalFuncties.Vt("Niet gelukt: ") & res.Item2
            Await LaadAsync()
            Return
        End If
        Await LaadAsync()
    End Function

    ''' <summary>
    ''' Fetches the invoice and rebuilds the screen. A missing invoice clears _geladen and shows a
    ''' message, and any exception (also from Bouw) replaces the content with the error text.
    ''' </summary>
    Private Async Function LaadAsync() As Task
        Try
            Dim f As Aankoopfactuur = Await _diensten.Aankoopfacturen.HaalAsync(_id)
            _geladen = f IsNot Nothing
            If f Is Nothing Then
                Content = Kaart.CreateTextBlock("Deze aankoopfactuur bestaat niet (meer).", "Muted")
            Else
                Bouw(f)
            End If
        Catch ex As Exception
            Content = Kaart.CreateTextBlock(VertaalFuncties.Vt("Laden mislukt: ") & ex.Message, "Muted")
        Finally
            ' Runs after every load, but only the first completes the task that Geladen returns.
            _klaar.TrySetResult(True)
        End Try
    End Function

End Class
