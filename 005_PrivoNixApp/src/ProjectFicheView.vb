' Builds the project card page: a top row with a back button, the title with badges, a subtitle
' and action buttons, and below it a tab control with the project's tabs. `Bouw` needs `_fiche` to
' be loaded and then replaces the whole `Content`. `GeenKost` (cost prices hidden for the user)
' removes the health badge, the reason line and the Kosten tab, and switches `Analyse` to a
' reduced layout. Most tabs build their content only on first selection through `LuiTab`. The
' analysis tab and the files tab are built right away. `Herkenning`, `Werfadres` and `ToonVanzelf`
' do nothing useful until `_fiche` is set.
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Controls.Primitives
Imports Avalonia.Interactivity
Imports Avalonia.Layout
Imports Avalonia.Media
Imports PrivoNix.Afdrukken
Imports PrivoNix.Aanmelding
Imports PrivoNix.Data.Routes
Imports PrivoNix.Documenten
Imports PrivoNix.Favorieten
Imports PrivoNix.Projecten
''' <summary>Projectfiche: KPI's, project bewerken en acties.</summary>
Partial Public Class ProjectFicheView
    Inherits UserControl
    Implements IHerkenbaar, ILaadbaar

    ''' <summary>
    ''' Shared services: permission checks (`Mag`), module checks, navigation and project settings
    ''' all go through this.
    ''' </summary>
    Private ReadOnly _diensten As Diensten
    ''' <summary>
    ''' Project id. It goes into the favourite key, the opening-tab check and every panel that the
    ''' tabs create.
    ''' </summary>
    Private ReadOnly _id As String
    ''' <summary>
    ''' Invoked by the back button in the top row.
    ''' </summary>
    Private ReadOnly _terug As Action
    ''' <summary>
    ''' Only picks the back button label: "← Terug" when True, "← Lijst" otherwise.
    ''' </summary>
    Private ReadOnly _metTerug As Boolean

    ''' <summary>
    ''' Loaded project data. It stays Nothing until loading has finished, so every method that reads
    ''' it checks for Nothing first.
    ''' </summary>
    Private _fiche As ProjectFiche
    Private _keuzes As ProjectKeuzes
    Private _resultaat As Task(Of List(Of ResultaatRij))
    Private _gewijzigd As Boolean

    'Het project bewerken: de nieuwe waarden naast het fiche.
    Private _afstand As AfstandVeld
    Private _status As ComboBox, _leider As ComboBox, _werfleider As ComboBox
    Private _pct As NumericUpDown, _uren As NumericUpDown, _werking As NumericUpDown
    Private _bewaar As Button


    ''' <summary>
    ''' Returns Nothing while the card is not loaded or the id is empty, so no favourite is made for
    ''' a blank page. For id "P12" the key is "project:P12" and the title joins the id and
    ''' description with " · ".
    ''' </summary>
    Public Function Herkenning() As Favoriet Implements IHerkenbaar.Herkenning
        If _fiche Is Nothing OrElse String.IsNullOrEmpty(_id) Then Return Nothing
        Return New Favoriet With {.Sleutel = $"project:{_id}", .Titel = $"{_id}  ·  {_fiche.Kort.Omschrijving}", .Icoon = "project", .Soort = "Project", .Onder = _fiche.Kort.Klant}
    End Function


    ''' <summary>
    ''' The three site fields are concatenated to test whether any of them is filled. For example,
    ''' only postcode "9000" gives a non-empty result, so the structured address is used with an
    ''' empty fourth part. If all three are empty, the free-text `Adres` is parsed instead.
    ''' </summary>
    Private Function Werfadres() As Routeadres
        If _fiche Is Nothing Then Return Nothing
        Return If(_fiche.WerfStraat & _fiche.WerfPostcode & _fiche.WerfGemeente <> "",
            Routeadres.Van(_fiche.WerfStraat, _fiche.WerfPostcode, _fiche.WerfGemeente, ""),
            Routeadres.VanTekst(_fiche.Adres))
    End Function

    ''' <summary>
    ''' The card's distance always takes the new km, but the distance field is only overwritten
    ''' while it still shows the old value, so a value the user typed stays. For example, with an
    ''' old value of 12 and the field at 12, the field becomes 15; with the field at 20 it is left
    ''' alone. An empty field counts as 0. The message is shown even when km is Nothing.
    ''' </summary>
    Public Sub ToonVanzelf(km As Double?, tekst As String)
        If _fiche Is Nothing Then Return
        If km IsNot Nothing Then
            Dim oud = _fiche.Afstand
            _fiche.Afstand = km.Value
            If _afstand IsNot Nothing AndAlso _afstand.Km.GetValueOrDefault() = oud Then _afstand.Km = km
        End If
        _afstand?.ToonMelding(tekst)
    End Sub

    ''' <summary>
    ''' Raised with the file count that `BestandenPaneel` reports back through the callback passed
    ''' in `Bouw`.
    ''' </summary>
    Public Event BestandenTotaal(sender As Object, aantal As Integer)

    Private Sub MateriaalUitgifteKlik(sender As Object, e As RoutedEventArgs)
        ' Opens the material issue view with a way back to this card.
        _diensten.GaMetTerug(Function() New ProjectMateriaalView(_diensten, _id), Me)
    End Sub

    Private ReadOnly Property GeenKost As Boolean
        Get
            Return _diensten.KostprijzenVerborgen
        End Get
    End Property

    ''' <summary>
    ''' True when cost prices are hidden altogether, or when personnel prices are not shown.
    ''' </summary>
    Private ReadOnly Property GeenPersoneelskost As Boolean
        Get
            Return _diensten.KostprijzenVerborgen OrElse Not _diensten.PersoneelsprijzenTonen
        End Get
    End Property

    ''' <summary>
    ''' Callers await this task to know when loading has finished; it is the task of `_klaar`.
    ''' </summary>
    Public ReadOnly Property Geladen As Task Implements ILaadbaar.Geladen
        Get
            Return _klaar.Task
        End Get
    End Property

    Private Sub Bouw()
        Dim k = _fiche.Kort
        Dim terug = New Button With {.Content = If(_metTerug, "← Terug", "← Lijst"),
            .VerticalAlignment = VerticalAlignment.Top, .Margin = New Thickness(0, 0, 12, 0)}
        terug.Classes.Add("Terug")
        ' The back action is decided by whoever created the view; this button only invokes it.
        AddHandler terug.Click, Sub() _terug.Invoke()

        Dim kop = New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 10}
        kop.Children.Add(Kaart.CreateTextBlock(VtF($"Project {k.Id}"), "PageTitle"))
        ' The health badge and its reason line (reden below) are only shown to users who may see
        ' cost prices.
        If Not GeenKost Then kop.Children.Add(Midden(Kaart.Badge(k.Gezondheid)))
        ' The billing badge only appears for a value that is neither empty nor "In orde".
        If k.Facturatie <> "" AndAlso k.Facturatie <> "In orde" Then
            kop.Children.Add(Midden(Kaart.Badge(k.Facturatie)))
        End If
        If Not k.Actief Then kop.Children.Add(Midden(Kaart.Badge("Afgesloten")))

        ' Empty parts are dropped before joining, so there are no doubled separators. For example,
        ' description "Dak", customer "Janssens" without a number, status "Lopend" and no leaders
        ' gives "Dak · Janssens · Lopend". A customer number is added in parentheses after the
        ' customer.
        Dim ondertitel = String.Join(" · ", New String() {k.Omschrijving,
                                                 k.Klant & If(_fiche.KlantNummer <> "", $" ({_fiche.KlantNummer})", ""),
                                                 k.Status,
                                                 If(k.Projectleider <> "", Vt("projectleider ") & k.Projectleider, ""),
                                                 If(k.Werfleider <> "", Vt("werfleider ") & k.Werfleider, "")}.Where(Function(x) x <> ""))
        Dim ondertitelBlok = Kaart.CreateTextBlock(ondertitel, "PageSubtitle")
        ondertitelBlok.TextWrapping = TextWrapping.Wrap
        'Waarom het project groen, geel of rood is.
        Dim reden = Kaart.CreateTextBlock(ProjectTaal.RedenTekst(k.Reden), "Muted")
        reden.Foreground = Thema.Borstel(Gezondheid.StijlVan(k.Gezondheid).Sterk)
        reden.TextWrapping = TextWrapping.Wrap
        Dim kopInfo = New StackPanel With {.Spacing = 3}
        kopInfo.Children.Add(kop)
        kopInfo.Children.Add(ondertitelBlok)
        If Not GeenKost Then kopInfo.Children.Add(reden)

        ' Hidden when there is no customer id (0 or less). It is added as the last action, after
        ' the permission-gated buttons.
        Dim klant = New Button With {.Content = "Klantfiche", .VerticalAlignment = VerticalAlignment.Top, .IsVisible = (k.KlantId > 0)}
        klant.Classes.Add("Secondary")
        AddHandler klant.Click, Sub() Program.OpenFiche($"klant:{k.KlantId}")

        Dim acties = New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 8, .VerticalAlignment = VerticalAlignment.Top}
        ' Each action button is created only when its write permission check passes. Otherwise it
        ' is simply absent from the row.
        If _diensten.Mag(35, Toegang.Schrijven) Then
            Dim bestelbon = New Button With {.Content = "Bestelbon maken"}
            bestelbon.Classes.Add("Secondary")
            ToolTip.SetTip(bestelbon, "Een nieuwe bestelbon voor dit project (leveradres van het project).")
            AddHandler bestelbon.Click, Sub() Bestellen()
            acties.Children.Add(bestelbon)
        End If
        ' Either of the two write permissions is enough for the stock issue button.
        If _diensten.Mag(55, Toegang.Schrijven) OrElse _diensten.Mag(54, Toegang.Schrijven) Then
            Dim uitgifte = New Button With {.Content = "Materiaal uit voorraad"}
            uitgifte.Classes.Add("Secondary")
            ToolTip.SetTip(uitgifte, "Materiaal van het magazijn of een bestelwagen naar dit project boeken, of retour.")
            AddHandler uitgifte.Click, AddressOf MateriaalUitgifteKlik
            acties.Children.Add(uitgifte)
        End If
        'Materiaal en materieel als componenten op een onderhoudscontract.
        Dim bouwer As New AddProjectTabHandler With {.Owner = Me, .Project = k}
        ' The contract button needs both the right to manage contracts and a linked customer.
        If NaarOnderhoudscontract.CanManageContracts(_diensten) AndAlso k.KlantId > 0 Then
            Dim onderhoud = New Button With {.Content = "Naar onderhoudscontract…"}
            onderhoud.Classes.Add("Secondary")
            ToolTip.SetTip(onderhoud, "Het materiaal en materieel dat op dit project geboekt is, als componenten op een (nieuw) onderhoudscontract van de klant (Doorboeken › Onderhoud in TALTENIX).")
            AddHandler onderhoud.Click, AddressOf bouwer.OpenMaintenanceContract
            acties.Children.Add(onderhoud)
        End If
        acties.Children.Add(klant)

        'De eerste rij: terug, info en acties; daaronder de tabbladen.
        Dim bovenrij = New Grid With {.ColumnDefinitions = New ColumnDefinitions("Auto,*,Auto"), .Margin = New Thickness(0, 0, 0, 10)}
        bovenrij.Children.Add(terug)
        Grid.SetColumn(kopInfo, 1)
        bovenrij.Children.Add(kopInfo)
        Grid.SetColumn(acties, 2)
        bovenrij.Children.Add(acties)

        ' Analysis is built right away and wrapped in a scroll viewer. The tabs added through
        ' `LuiTab` load their content only when first selected.
        Dim tabs = New TabControl With {.Padding = New Thickness(0, 10, 0, 0)}
        tabs.Items.Add(New TabItem With {.Header = "Analyse", .FontSize = 14,
            .Content = New ScrollViewer With {.Content = Analyse(), .Padding = New Thickness(0, 0, 14, 0)}})
        If Not GeenKost Then tabs.Items.Add(LuiTab("Kosten", AddressOf KostenAsync))
        tabs.Items.Add(LuiTab("Uren", AddressOf UrenAsync))
        tabs.Items.Add(LuiTab("Documenten", AddressOf DocumentenAsync))
        ' These panels are built synchronously, so `Task.FromResult` just fits them into
        ' `LuiTab`'s loader signature, which still delays their construction until first
        ' selection.
        If _diensten.HeeftModule(TaltenixModule.Projecten) Then _
            tabs.Items.Add(LuiTab("Vorderingen", Function() Task.FromResult(Of Control)(
                New VorderingenPaneel(_diensten, _id))))
        If _diensten.Mag(14, Toegang.Lezen) Then _
            tabs.Items.Add(LuiTab("Facturatie", Function() Task.FromResult(Of Control)(
                New ProjectFacturatiePaneel(_diensten, _id))))
        'Onderaanneming: bestellingen bij een onderaannemer.
        If _diensten.HeeftModule(TaltenixModule.Projecten) AndAlso _diensten.Mag(96, Toegang.Lezen) Then _
            tabs.Items.Add(LuiTab("Onderaanneming", Function() Task.FromResult(Of Control)(
                New OnderaannemingPaneel(_diensten, _id))))

        Dim bestandenTab = New TabItem With {.Header = "Bestanden", .FontSize = 14}
        ' The files panel is built right away and reports its file count through the callback,
        ' which re-raises `BestandenTotaal`.
        bestandenTab.Content = New BestandenPaneel(_diensten, Mapsoort.Project, _id,
            Sub(aantal) RaiseEvent BestandenTotaal(Me, aantal))
        tabs.Items.Add(bestandenTab)
        ' Post queues AddProjectTab (the own tabs) on the UI thread, so it runs after this method has finished
        ' and the tabs exist.
        bouwer.Tabs = tabs
        Avalonia.Threading.Dispatcher.UIThread.Post(AddressOf bouwer.AddProjectTab)
        ' `Program.OpenTab` is 1-based and only applies when `Program.OpenProject` is this
        ' project. For example, `OpenTab` 3 selects index 2, while 0 or a value above the count
        ' falls back to Analyse. The count does not yet include the tabs queued by
        ' `AddProjectTab`. Selecting a tab here also triggers its lazy load.
        tabs.SelectedIndex = If(Program.OpenProject = _id AndAlso Program.OpenTab >= 1 AndAlso Program.OpenTab <= tabs.Items.Count,
            Program.OpenTab - 1, 0)

        Dim inhoud = New Grid With {.RowDefinitions = New RowDefinitions("Auto,*")}
        inhoud.Children.Add(bovenrij)
        Grid.SetRow(tabs, 1)
        inhoud.Children.Add(tabs)
        Content = inhoud
    End Sub

    ''' <summary>
    ''' Changes the given control itself and returns it, so it can be used inline inside
    ''' `Children.Add`.
    ''' </summary>
    Private Shared Function Midden(c As Control) As Control
        c.VerticalAlignment = VerticalAlignment.Center
        Return c
    End Function

    ''' <summary>Eén tabblad: de laadfunctie haalt de inhoud op, pas wanneer de tab gekozen
    ''' wordt.</summary>
    Private Function LuiTab(titel As String, laad As Func(Of Task(Of Control))) As TabItem
        ' The placeholder shows "Laden…" until the tab is first selected.
        Dim houder = New ContentControl With {.Content = Kaart.CreateTextBlock("Laden…", "Muted")}
        Dim tab = New TabItem With {.Header = titel, .FontSize = 14, .Content = houder}
        ' Captured by the handler so the loader runs at most once per tab, even when the tab is
        ' selected again.
        Dim geladen = False
        AddHandler tab.PropertyChanged, Sub(s, a)
                                            ' Reacts only to `IsSelected` becoming True; other
                                            ' property changes and deselection are ignored.
                                            If a.Property Is TabItem.IsSelectedProperty AndAlso DirectCast(s, TabItem).IsSelected AndAlso Not geladen Then
                                                geladen = True
                                                ' The placeholder is cleared while the loader runs,
                                                ' so the tab shows nothing until the result arrives.
                                                houder.Content = Nothing
                                                laad().ContinueWith(Sub(t)
                                                                        Klaarkomen.Opgebeld(Sub()
                                                                                                ' A failed load shows the innermost exception
                                                                                                ' message in muted text instead of the panel;
                                                                                                ' otherwise the loaded control replaces the
                                                                                                ' placeholder.
                                                                                                houder.Content = If(t.IsFaulted, CType(Kaart.CreateTextBlock(t.Exception.GetBaseException().Message, "Muted"), Control), t.Result)
                                                                                            End Sub)
                                                                    End Sub)
                                            End If
                                        End Sub
        Return tab
    End Function

    'Analyse: cockpit, eindkost, marge, budget, uren, facturatie, verloop, prognose en waar de kost vandaan.
    Private Function Analyse() As Control
        ' The cockpit is added as an empty holder first and filled by `VulCockpit`, so it always
        ' stays at the top. When `GeenKost` is set, the method returns early with only revenue,
        ' billing, hours and an explanatory note.
        Dim k = _fiche.Kort
        Dim st = New StackPanel()

        'De voortgang in een oogopslag: wat is geboekt en gefactureerd tegenover wat is verkocht
        Dim instellingen = _diensten.Projecten.Instellingen
        Dim cockpit = New ContentControl()
        st.Children.Add(cockpit)
        VulCockpit(cockpit)

        If GeenKost Then
            ' The reduced layout shows only two KPI cards, both without any cost figure.
            Dim verkoopKpis = New Primitives.UniformGrid With {.Columns = 2, .Margin = New Thickness(0, 0, -12, 4)}
            verkoopKpis.Children.Add(Kaart.KpiCard(
            "Verwachte omzet", Fmt.Euro(k.Verkoop),
            VtF($"offerte {Fmt.EuroKort(k.VerkoopBasis)} + meerwerk {Fmt.EuroKort(k.VerkoopMeerwerk)} + door te rekenen {Fmt.EuroKort(k.VerkoopNacalculatie)}"),
            "Goedgekeurde offertes (basis en meerwerk, × de hoeveelheid van de titel) plus de nacalculatie die doorgerekend wordt.", "#5F6773", "#0A72C2"))
            verkoopKpis.Children.Add(Kaart.KpiCard(
            "Nog te factureren", Fmt.Euro(k.NogTeFactureren), VtF($"gefactureerd {Fmt.Euro(k.Gefactureerd)}"),
            "Verwachte omzet min wat gefactureerd is (excl. btw).", "#5F6773", "#81C019"))
            st.Children.Add(verkoopKpis)
            st.Children.Add(Projectoverzicht.Naast(Projectoverzicht.Kaartje("Uren", "Begrote uren (offertes) tegenover gepresteerd, en hoe ver het werk volgens de projectleider staat.", Urenkaart(k)),
                                 Projectoverzicht.Kaartje("Facturatie", "Volgt de facturatie het werk?", Facturatiekaart(k))))
            st.Children.Add(Kaart.CreateTextBlock(Vt("Kostprijzen en marges zijn voor jou verborgen (instelling van je gebruiker in TALTENIX).") &
            Vt(" Kost, eindkost, marge en budget van het project zie je daarom niet."), "Muted"))
            Return st
        End If

        'Bovenaan: omzet, kost, eindkost, marge en nog te factureren.
        Dim kpis = New Primitives.UniformGrid With {.Columns = 5, .Margin = New Thickness(0, 0, -12, 4)}
        kpis.Children.Add(Kaart.KpiCard(
            "Verwachte omzet", Fmt.Euro(k.Verkoop),
            VtF($"offerte {Fmt.EuroKort(k.VerkoopBasis)} + meerwerk {Fmt.EuroKort(k.VerkoopMeerwerk)} + door te rekenen {Fmt.EuroKort(k.VerkoopNacalculatie)}"),
            "Goedgekeurde offertes (basis en meerwerk, × de hoeveelheid van de titel) plus de nacalculatie die doorgerekend wordt (kosten en uren met 'factureren').", "#5F6773", "#0A72C2"))
        kpis.Children.Add(Kaart.KpiCard(
            "Kost tot nu", Fmt.Euro(k.Kost),
            If(k.VerwachteEindkost > 0, VtF($"{k.Kost / k.VerwachteEindkost:P0} van de verwachte eindkost"), "nog geen verwachte eindkost"),
            "Werkelijke kost uit de nacalculatie: materiaal, materieel, onderaanneming, diversen, uren en transport.", "#5F6773", "#E3A21A"))
        kpis.Children.Add(Kaart.KpiCard(
            "Verwachte eindkost", Fmt.Euro(k.VerwachteEindkost),
            VtF($"TALTENIX's prognose: {Fmt.Euro(k.TaltenixEindkost)}"),
            "Geboekt + besteld (open bestelbonnen) + wat er volgens het budget nog te maken is. Arbeid: resterende uren × uurkost. TALTENIX's prognose telt niet-bestelde materialen niet mee en arbeid pas vanaf de eerste uren.", "#5F6773", "#1F2933"))
        ' `MargePct` is Nothing when there is no revenue, and then "geen omzet" is shown. Colour:
        ' a negative margin is red and a margin under the target is amber. Nothing counts as 0 in
        ' that comparison, so it is amber as long as the target is above 0. Otherwise the colour
        ' is green; for example, 8 % against a 15 % target is amber.
        Dim marge = k.MargePct
        kpis.Children.Add(Kaart.KpiCard(
            "Verwachte marge", Fmt.Euro(k.VerwachteMarge),
            If(marge IsNot Nothing, VtF($"{Fmt.Pct(marge, 1)} (doel {instellingen.MargeDoel:0} %)"), "geen omzet"),
            "Verwachte omzet min verwachte eindkost.", If(k.VerwachteMarge < 0, "#C53030", "#5F6773"),
            If(k.VerwachteMarge < 0, "#D64545", If(marge.GetValueOrDefault() < instellingen.MargeDoel, "#E3A21A", "#81C019"))))
        kpis.Children.Add(Kaart.KpiCard(
            "Nog te factureren", Fmt.Euro(k.NogTeFactureren),
            VtF($"gefactureerd {Fmt.Euro(k.Gefactureerd)} · onderhanden {Fmt.EuroKort(k.OnderhandenWerk)}"),
            VtF($"Verwachte omzet min wat gefactureerd is (excl. btw). TALTENIX zelf toont {Fmt.Euro(k.NogTeFacturerenTaltenix)}: het telt regielijnen op de facturen niet mee."),
            "#5F6773", "#81C019"))
        st.Children.Add(kpis)

        st.Children.Add(Projectoverzicht.Naast(Projectoverzicht.Kaartje("Budget en kost per kostsoort", "Budget uit de goedgekeurde offertes (zonder offerte: het budget van het project). Verwacht = geboekt + besteld + nog te maken. Rood = boven budget.", MetBudgetknop(Kostsoorttabel(k))),
                               Projectoverzicht.Kaartje("Uren", "Begrote uren (offertes) tegenover gepresteerd, en hoe ver het werk volgens de projectleider staat.", Urenkaart(k))))
        st.Children.Add(Projectoverzicht.Naast(Projectoverzicht.Kaartje("Verloop", "Cumulatieve kost en facturatie per maand, tegenover de verwachte omzet en eindkost.", Verloop(k)),
                               Projectoverzicht.Kaartje("Prognose van de projectleider", "Zoals in TALTENIX (Inlichtingen): wat hier staat, stuurt de verwachte eindkost en de facturatie.", Prognosekaart(k))))
        st.Children.Add(Projectoverzicht.Naast(Projectoverzicht.Kaartje("Facturatie", "Volgt de facturatie het werk?", Facturatiekaart(k)),
                               Projectoverzicht.Kaartje("Waar komt de kost vandaan", "Werkelijke kost per bron (bestelbon, leveringsbon, werkbon, ...) en per soort werk.", Bronkaart())))

        ' Like the cockpit, an empty holder is added last and filled by `VulResultaat`.
        Dim resultaatVak = New ContentControl
        st.Children.Add(resultaatVak)
        VulResultaat(resultaatVak)
        Return st
    End Function

    ''' <summary>
    ''' Builds a grid cell for the cost tables. Numbers are right-aligned by default and use tabular
    ''' figures, so digits line up within a column. The column and row are set on the text block
    ''' itself, so the caller only has to add it to the grid.
    ''' </summary>
    Private Shared Function Cel(tekst As String, kolomNr As Integer, rij As Integer, Optional rechts As Boolean = True,
            Optional vet As Boolean = False, Optional kleur As String = "#1F2933") As TextBlock
        Dim t = New TextBlock With {.Text = tekst, .FontSize = 12, .Margin = New Thickness(6, 4), .FontFeatures = Kolom.Tabulair,
            .HorizontalAlignment = If(rechts, HorizontalAlignment.Right, HorizontalAlignment.Left),
            .FontWeight = If(vet, FontWeight.SemiBold, FontWeight.Normal),
            .Foreground = Thema.Borstel(kleur)}
        Grid.SetColumn(t, kolomNr)
        Grid.SetRow(t, rij)
        Return t
    End Function
End Class
