' Builds the accounting view for the selected company. It shows only the tabs that the company's
' package supports and fills the sales tab with a selectable invoice grid whose status line and
' post button follow the ticks. Choosing a company runs BedrijfGekozen, which cancels any running
' request and rebuilds every tab. It then queues the sales load. The grid, checkbox, post button
' and status text are fields reused across rebuilds, so they are detached from their old parents
' and their handlers are removed before being added again. NieuweAnnulering keeps one
' CancellationTokenSource in _bezig, so each new request cancels the previous one.
Imports System.Collections.ObjectModel
Imports System.Globalization
Imports System.Threading
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Controls.ApplicationLifetimes
Imports Avalonia.Interactivity
Imports Avalonia.Layout
Imports Avalonia.Media
Imports Avalonia.Threading
Imports PrivoNix.Boekhouding

Partial Public Class BoekhoudingView
    Inherits UserControl

    ''' <summary>
    ''' Fixed Belgian-Dutch culture, so amounts use a dot for thousands and a comma for decimals
    ''' whatever the machine's settings are.
    ''' </summary>
    Private Shared ReadOnly DutchCulture As CultureInfo =
        CultureInfo.GetCultureInfo("nl-BE")

    Private ReadOnly _diensten As Diensten
    ''' <summary>
    ''' When False, the sales tab hides both the post button and the button that removes the posted
    ''' mark.
    ''' </summary>
    Private ReadOnly _magDoen As Boolean

    ' ─────────────────────────────────────────────────────────────────────
    '  Toestand
    ' ─────────────────────────────────────────────────────────────────────

    ' De tabs van het gekozen bedrijf.

    ' Welke bedrijven er gekoppeld zijn.

    ' Wat de pakketten kunnen.

    ' De laatste aanvraag; een nieuwe annuleert de oude.
    Private _bezig As CancellationTokenSource

    ' ── Verkoop ────────────────────────────────────────────────────────

    ' ── Aankopen ──────────────────────────────────────────────────────

    ' ── Relaties / openstaand ──────────────────────────────────────────

    ' ── Vergelijken ───────────────────────────────────────────────────

    ' ── Logboek ────────────────────────────────────────────────────────

    ' ── Instellingen ──────────────────────────────────────────────────

    Private ReadOnly Property Koppeling As BoekhoudKoppeling
        Get
            ' Nothing when no company is selected or the selected item is not a BoekhoudKoppeling.
            Return TryCast(_bedrijf.SelectedItem, BoekhoudKoppeling)
        End Get
    End Property

    Private ReadOnly Property Pakket As PakketBeschrijving
        Get
            Dim k As BoekhoudKoppeling = Koppeling
            If k IsNot Nothing Then
                ' Takes the first description whose Soort equals the link's package, or Nothing
                ' when none matches.
                Return _pakketten.FirstOrDefault(Function(p) p.Soort = k.Pakket)
            End If
            Return Nothing
        End Get
    End Property

    Private Sub BedrijfGekozen()
        Dim gekozen As BoekhoudKoppeling = Koppeling
        If gekozen IsNot Nothing Then
            ' The request still running belongs to the previous company, so it is cancelled before
            ' the tabs are replaced.
            _bezig?.Cancel()
            ' The trial badge shows only when a real package is linked and the link is in trial
            ' mode.
            _proefBadge.IsVisible = gekozen.Pakket <> Boekhoudpakket.Geen AndAlso gekozen.Proef
            ' Without a matching package description the flags fall back to Geen. Then only
            ' Instellingen is added, plus Logboek if the link names a package.
            Dim kan As Mogelijkheden = If(Pakket?.Kan, Mogelijkheden.Geen)
            _tabs.Items.Clear()
            If kan.HasFlag(Mogelijkheden.Verkoop) Then
                _tabs.Items.Add(New TabItem With {.Header = "Verkoop", .FontSize = 14, .Content = VerkoopTab(kan)})
            End If
            If kan.HasFlag(Mogelijkheden.Vergelijken) Then
                _tabs.Items.Add(New TabItem With {.Header = "Vergelijken", .FontSize = 14, .Content = VergelijkTab()})
            End If
            If kan.HasFlag(Mogelijkheden.Aankopen) Then
                _tabs.Items.Add(New TabItem With {.Header = "Aankopen", .FontSize = 14, .Content = AankopenTab(kan)})
            End If
            If kan.HasFlag(Mogelijkheden.Relaties) Then
                _tabs.Items.Add(New TabItem With {.Header = "Relaties", .FontSize = 14, .Content = RelatiesTab()})
            End If
            If kan.HasFlag(Mogelijkheden.Openstaand) Then
                _tabs.Items.Add(New TabItem With {.Header = "Openstaand", .FontSize = 14, .Content = OpenstaandTab()})
            End If
            ' Logboek depends on the link having a package, not on a capability flag.
            If gekozen.Pakket <> Boekhoudpakket.Geen Then
                _tabs.Items.Add(New TabItem With {.Header = "Logboek", .FontSize = 14, .Content = LogboekTab()})
            End If
            _tabs.Items.Add(New TabItem With {.Header = "Instellingen", .FontSize = 14, .Content = InstellingenTab()})
            Standaardtab.Koppel(_tabs, "Boekhoudkoppeling")
            ' Selects the first tab added. This is Verkoop whenever the package supports sales.
            _tabs.SelectedIndex = 0
            If kan.HasFlag(Mogelijkheden.Verkoop) Then
                ' Posting queues the load on the UI thread, so it starts after this handler has
                ' finished and the new tabs are in place.
                Dispatcher.UIThread.Post(Async Sub() Await LaadVerkoopAsync())
            End If
        End If
    End Sub

    Private Function NieuweAnnulering() As CancellationToken
        _bezig?.Cancel()
        ' The token returned belongs to this new source, so a later call or a company change
        ' cancels it.
        _bezig = New CancellationTokenSource()
        Return _bezig.Token
    End Function

    Private Shared Function Knop(tekst As String, Optional primair As Boolean = False) As Button
        Dim knopje As New Button With {.Content = tekst}
        ' Adds the style class Primary or Secondary, e.g. Knop("Doorboeken", True) gets Primary.
        knopje.Classes.Add(If(primair, "Primary", "Secondary"))
        Return knopje
    End Function

    Private Shared Function Rij(ParamArray onderdelen As Control()) As StackPanel
        Dim rijPaneel As New StackPanel With {
            .Orientation = Orientation.Horizontal,
            .Spacing = 8,
            .Margin = New Thickness(0, 0, 0, 10)
        }
        For Each onderdeel As Control In onderdelen
            onderdeel.VerticalAlignment = VerticalAlignment.Center
            ' The view's own fields come back on every rebuild (another company, Bewaren), so they
            ' leave their former row first.
            rijPaneel.Children.Add(Ouder.Los(onderdeel))
        Next
        Return rijPaneel
    End Function

    Private Shared Function Paneel(boven As Control, lijst As Control, onder As Control) As Grid
        ' Three rows: the top and bottom controls take their natural height and the list fills the
        ' remaining space.
        Dim g As New Grid With {.RowDefinitions = New RowDefinitions("Auto,*,Auto")}
        g.Children.Add(Ouder.Los(boven))
        Grid.SetRow(lijst, 1)
        g.Children.Add(Ouder.Los(lijst))
        Grid.SetRow(onder, 2)
        g.Children.Add(Ouder.Los(onder))
        Return g
    End Function

    Private Shared Function Bedrag(v As Double) As String
        ' Example: 1234.5 becomes "€ 1.234,50" with the nl-BE separators.
        Return v.ToString("€ #,##0.00", DutchCulture)
    End Function

    Private Function VerkoopTab(kan As Mogelijkheden) As Control
        Dim vernieuwen As Button = Knop("Vernieuwen")
        AddHandler vernieuwen.Click, AddressOf OnSalesFilterChanged
        ' The tab is built again on every company choice and Bewaren; the view's own controls keep one handler.
        RemoveHandler _salesIncludePosted.IsCheckedChanged, AddressOf OnSalesFetchRequested
        AddHandler _salesIncludePosted.IsCheckedChanged, AddressOf OnSalesFetchRequested
        ' The date fields and the checkbox are view fields, and Rij detaches them from the
        ' previous build's row.
        Dim kop As StackPanel = Rij(Kaart.CreateTextBlock("Van", New String() {}), _salesFrom,
                                    Kaart.CreateTextBlock("tot", New String() {}), _salesTo,
                                    _salesIncludePosted, vernieuwen)

        ' _vGrid survives rebuilds, so its columns are cleared first; otherwise each company
        ' choice would add another full set.
        _vGrid.Columns.Clear()
        ' The tick column receives TelVerkoop as its callback, so the button and status line can
        ' follow each tick.
        _vGrid.Columns.Add(Kolom.Vink("", "Kiezen", Sub() TelVerkoop(), 44))
        _vGrid.Columns.Add(Kolom.Tekst("Nummer", "Item.Id", 120, 0, Nothing))
        _vGrid.Columns.Add(Kolom.Tekst("Soort", "Item.SoortTekst", 120, 0, Nothing))
        _vGrid.Columns.Add(Kolom.Tekst("Datum", "Item.Datum", 130, 0, "{0:dd/MM/yyyy}"))
        _vGrid.Columns.Add(Kolom.Lang("Klant", "Item.Klant", 160, Nothing, 2, False))
        ' Three format sections: positive, negative with a minus sign, and zero shown as "€ 0".
        _vGrid.Columns.Add(Kolom.Rechts("Bedrag", "Item.Bedrag", "{0:€ #,##0.00;−€ #,##0.00;€ 0}", 130, False))
        _vGrid.Columns.Add(Kolom.Badge(Of KiesRij(Of VerkoopRij))("", Function(r) r.Item.Toestand, 118))
        _vGrid.Columns.Add(Kolom.Lang("Opmerking", "Melding", 160, Nothing, 2, False))
        _vGrid.ItemsSource = _verkoop

        ' The class list is reset so that repeated builds do not keep adding Primary to the same
        ' button.
        _salesPostButton.Classes.Clear()
        _salesPostButton.Classes.Add("Primary")
        _salesPostButton.IsVisible = _magDoen
        RemoveHandler _salesPostButton.Click, AddressOf OnPostRequested
        AddHandler _salesPostButton.Click, AddressOf OnPostRequested

        Dim allesAan As Button = Knop("Alles aanvinken")
        AddHandler allesAan.Click,
            Sub(s, e)
                ' Ticks only rows without a problem text that are not yet posted; all other rows
                ' are unticked.
                VinkVerkoop(Function(r) r.Item.Probleem = "" AndAlso Not r.Item.Doorgeboekt)
            End Sub

        Dim nietsAan As Button = Knop("Niets aanvinken")
        AddHandler nietsAan.Click,
            Sub(s, e)
                VinkVerkoop(Function(r) False)
            End Sub

        Dim gestuurd As Button = Knop("Wat werd er gestuurd?")
        ToolTip.SetTip(gestuurd, "De laatste poging van de gekozen factuur, zoals ze naar het pakket ging (of in proef zou gaan).")
        AddHandler gestuurd.Click, AddressOf OnShowLatestClick

        Dim vinkjeWeg As Button = Knop("Vinkje doorgeboekt weg")
        ToolTip.SetTip(vinkjeWeg, "Voor de aangevinkte facturen: opnieuw als 'nog niet doorgeboekt' (bv. als ze in het pakket verwijderd zijn).")
        vinkjeWeg.IsVisible = _magDoen
        AddHandler vinkjeWeg.Click, AddressOf OnUnpostedRequested

        ' Falls back to "het pakket" when no package description is found.
        Dim vergelijken As Button = Knop(VertaalFuncties.VtF($"Vergelijken met {If(Pakket?.Naam, "het pakket")}…"))
        ToolTip.SetTip(vergelijken, "Dezelfde periode naast wat in het pakket staat: ontbreekt er iets, verschilt een bedrag, klopt het vinkje 'doorgeboekt'?")
        vergelijken.IsVisible = kan.HasFlag(Mogelijkheden.Vergelijken)
        AddHandler vergelijken.Click, AddressOf OnCompareRequested

        Dim onder As New StackPanel With {
            .Spacing = 6,
            .Margin = New Thickness(0, 10, 0, 0)
        }
        onder.Children.Add(Rij(allesAan, nietsAan, _salesPostButton, gestuurd, vinkjeWeg, vergelijken))
        ' The status text is also a reused field, so it leaves its previous panel first.
        onder.Children.Add(Ouder.Los(_vMelding))
        Return Paneel(kop, _vGrid, onder)
    End Function

    Private Sub VinkVerkoop(regel As Func(Of KiesRij(Of VerkoopRij), Boolean))
        For Each r As KiesRij(Of VerkoopRij) In _verkoop
            ' Every row gets the rule's result, so rows it rejects are unticked, not left as they
            ' were.
            r.Kiezen = regel(r)
        Next
        ' Called once after the loop, so the button and status line are updated once, not per row.
        TelVerkoop()
    End Sub

    Private Sub TelVerkoop()
        Dim gekozen As List(Of KiesRij(Of VerkoopRij)) = _verkoop.Where(Function(r) r.Kiezen).ToList()
        Dim nogOpen As Integer = _verkoop.Where(Function(r) Not r.Item.Doorgeboekt).Count()
        ' Trial links relabel the button, since in trial mode posting only prepares the invoices.
        Dim proef As Boolean = Koppeling IsNot Nothing AndAlso Koppeling.Proef
        _salesPostButton.Content = If(proef, "Proef: klaarmaken", "Doorboeken") &
            If(gekozen.Count > 0, String.Format(" ({0})", gekozen.Count), "")
        ' With nothing ticked the button is disabled and shows no count.
        _salesPostButton.IsEnabled = gekozen.Count > 0
        ' Example: ticking a row of 100 with another Soort and a Soort 2 row of 30 or −30 adds "·
        ' 2 gekozen, samen € 70,00". Soort 2 amounts always count as negative, whatever sign they
        ' are stored with.
        _vMelding.Text = VertaalFuncties.VtF($"{_verkoop.Count} facturen en creditnota's, {nogOpen} nog niet doorgeboekt") &
            If(gekozen.Count <= 0,
               "",
               VertaalFuncties.VtF($" · {gekozen.Count} gekozen, samen {Bedrag(gekozen.Sum(Function(r) If(r.Item.Soort = 2, -Math.Abs(r.Item.Bedrag), r.Item.Bedrag)))}"))
    End Sub

End Class
