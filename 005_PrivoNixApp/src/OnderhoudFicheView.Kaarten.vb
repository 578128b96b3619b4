' Builds the editing cards and calendar tabs of a maintenance contract sheet from the contract
' held in _contract. Each card function copies the contract's values into input controls stored in
' the class's fields, then passes label/control tuples to Kaartje for layout. These functions
' therefore need _contract set first, and BeurtenKaart also needs _keuzes, _diensten and
' _afleveradressen. Kalenders gathers tabs for components, planned invoices, planned services and,
' once the contract has an id, files. The invoice tab puts KalenderBalk's toolbar above a
' read-only grid of the contract's invoices.
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Layout
Imports Avalonia.Threading
Imports PrivoNix.Data.Routes
Imports PrivoNix.Documenten
Imports PrivoNix.Onderhoud
Partial Public Class OnderhoudFicheView
    Inherits UserControl
    Implements IHerkenbaar, ILaadbaar

    'Facturatie
    'Afleveradressen, voor de knop bij de afstand
    'Toestand

    'Eerste kaart: te factureren.
    Private Function FacturatieKaart() As Control
        ' Every editor is created from the current contract value and kept in a class field, so
        ' calling this again replaces the previous controls in those fields.
        With _contract
            _startFacturatie = Datumvak(.StartFacturatie)
            ' The "0.##" format keeps up to two decimals, so fractional frequencies such as 0,5
            ' (one invoice every two years) survive display.
            _facturenPerJaar = Getalvak(.FacturenPerJaar, "0.##")
            ToolTip.SetTip(_facturenPerJaar, "1 = jaarlijks, 4 = per kwartaal, 12 = maandelijks, 0,5 = om de twee jaar.")
            _bedrag = Getalvak(.Bedrag, "0.00")
            ToolTip.SetTip(_bedrag, "Bedrag per factuur excl. btw (Po bij indexatie). Geldt voor de facturen die je hierna in de kalender aanvult.")
            _factuurOmschrijving = Tekstvak(.FactuurOmschrijving, False)
            _eenheid = Tekstvak(.Eenheid, False)
            _rekening = Tekstvak(.Rekening, False)
            ToolTip.SetTip(_rekening, "Omzetrekening op de factuur; leeg = de standaard van TALTENIX.")
            _metNummer = Vinkje("Contractnummer op de factuur", .MetContractnummer, Nothing)
            _metDatum = Vinkje("Contractdatum op de factuur", .MetDatum, Nothing)
            _metPeriode = Vinkje("Periode op de factuur", .MetPeriode, "Van de geplande datum tot de dag vóór de volgende geplande factuur.")
            _indexeren = Vinkje("Indexeren", .Indexeren, "p = Po × (a × Sn/So + b): a en b via Te factureren › Coëfficiënten, s per maand bij Projecten › Indexen.")
        End With
        Dim vinkjes As New WrapPanel()
        ' The right margin of 16 spaces out the four checkboxes, and the WrapPanel moves them to a
        ' new line when the card is narrow.
        For Each v In {_metNummer, _metDatum, _metPeriode, _indexeren}
            v.Margin = New Thickness(0, 0, 16, 0)
            vinkjes.Children.Add(v)
        Next
        Dim indexinfo = Kaart.CreateTextBlock("", "Muted")
        Dim verversIndex = Sub()
                           End Sub
        AddHandler _bedrag.TextChanged, Sub() verversIndex()
        AddHandler _facturenPerJaar.TextChanged, Sub() verversIndex()
        verversIndex()
        ' Each tuple holds a label, the control and a flag. Here the flag is True only for the
        ' index info, the description and the checkbox row. An empty label is used where the
        ' control needs no caption.
        Return Kaartje("Facturatie", 3, ("Start facturatie", _startFacturatie, False),
                       ("Facturen per jaar", _facturenPerJaar, False),
                       ("Bedrag per factuur", _bedrag, False), ("", indexinfo, True),
                       ("Omschrijving op de factuur", _factuurOmschrijving, True),
                       ("Eenheid", _eenheid, False), ("Rekening", _rekening, False),
                       ("", vinkjes, True))
    End Function

    'Onderhoudsbeurten: de werkopdracht zelf
    Private Function BeurtenKaart() As Control
        With _contract
            ' Like the invoicing card, every editor is filled from _contract and stored in a
            ' field. The route dropdown draws its options from _keuzes.Routes and shows "(geen)"
            ' for no choice.
            _startUitvoering = Datumvak(.StartUitvoering)
            _beurtenPerJaar = Getalvak(.BeurtenPerJaar, "0.##")
            _duurtijd = Getalvak(.Duurtijd, "0")
            ToolTip.SetTip(_duurtijd, "Aantal jaren dat de kalenders vooruit aangevuld worden.")
            _route = Keuzevak(_keuzes.Routes, .Route, "(geen)")
            _afstand = Getalvak(.Afstand, "0.#")
        End With
        ' The message starts hidden and wraps, so it takes no space until something makes it
        ' visible.
        _afstandMelding = Kaart.CreateTextBlock("", "Muted")
        _afstandMelding.TextWrapping = Media.TextWrapping.Wrap
        _afstandMelding.IsVisible = False
        ' The distance field fills the star column and the recalculate button sits in the Auto
        ' column to its right, at its natural width.
        Dim afstandRij As New Grid() With {.ColumnDefinitions = New ColumnDefinitions("*,Auto")}
        afstandRij.Children.Add(_afstand)
        ' The address is passed as a function rather than a value, so Knop gets the address that
        ' applies whenever it calls it. Knop also receives the same distance field and message
        ' block that this card lays out.
        Dim herbereken = Afstandberekening.Knop(_diensten, Function() Installatieadres(),
                                           _afstand, _afstandMelding)
        herbereken.Margin = New Thickness(6, 0, 0, 0)
        ' The button can only be used when _mag is set.
        herbereken.IsEnabled = _mag
        Grid.SetColumn(herbereken, 1)
        afstandRij.Children.Add(herbereken)

        Dim afstandSectie As New StackPanel() With {.Spacing = 4}
        afstandSectie.Children.Add(afstandRij)
        afstandSectie.Children.Add(_afstandMelding)
        Return Kaartje("Onderhoudsbeurten", 3, ("Begin uitvoering", _startUitvoering, False),
                       ("Beurten per jaar", _beurtenPerJaar, False),
                       ("Duurtijd (jaar)", _duurtijd, False),
                       ("Route", _route, False), ("Afstand (km)", afstandSectie, False))
    End Function

    ''' <summary>
    ''' Chooses the delivery number from _adres when that editor exists, otherwise from the
    ''' contract's stored LeveringsadresVolgnr. It then looks that number up among _afleveradressen.
    ''' </summary>
    Private Function Installatieadres() As Routeadres
        Dim nr =
            If(_adres Is Nothing, _contract.LeveringsadresVolgnr, Waarde(_adres))
        Dim adres =
            _afleveradressen.FirstOrDefault(Function(e) e.Volgnr = nr)
        ' When no delivery address has that Volgnr, for example a missing or removed one, the
        ' contract's own street, postcode and town are used instead. In both cases the fourth part
        ' is left empty.
        If adres IsNot Nothing Then
            Return Routeadres.Van(adres.Straat, adres.Postcode, adres.Gemeente, "")
        Else
            Return Routeadres.Van(_contract.Straat, _contract.Postcode, _contract.Gemeente, "")
        End If
    End Function

    'Toestand onder aan
    Private Function ToestandKaart() As Control
        With _contract
            _actief = Vinkje("Actief", .Actief, "Een passief contract staat niet meer in de lijsten en wordt niet gefactureerd.")
            _geblokkeerd = Vinkje("Geblokkeerd", .Geblokkeerd, "Geblokkeerd: geen facturen en geen nieuwe kalender.")
            _statistiek = Vinkje("In de statistieken", .Statistiek, Nothing)
            _opgezegd = Datumvak(.Opgezegd)
            ToolTip.SetTip(_opgezegd, "Opzegdatum. Daarna worden er geen facturen meer gemaakt; met 'Geplande verwijderen' ruim je de kalender op.")
            _reden = Tekstvak(.RedenOpzegging, False)
        End With
        'Actief, geblokkeerd en statistiek naast elkaar, op één rij
        Dim status As New StackPanel With {
                           .Orientation = Orientation.Horizontal, .Spacing = 16,
                           .VerticalAlignment = Layout.VerticalAlignment.Center}
        status.Children.Add(_actief)
        status.Children.Add(_geblokkeerd)
        status.Children.Add(_statistiek)
        Return Kaartje(Vt("Toestand", "naast status"), 3, ("", status, False),
                       ("Opgezegd op", _opgezegd, False), ("Reden van opzegging", _reden, False))
    End Function

    'Onderaan op de fiche: de kalenders. Het tabblad met de bestanden is er pas
    'als het contract een nummer heeft.
    Private Function Kalenders() As Control
        Dim tabs As New TabControl()
        ' Only invoices not yet marked Gefactureerd count as open. A planned service, in the third
        ' tab, is one whose Werkbon is still empty.
        Dim openFacturen = _contract.Facturen.Where(Function(f) Not f.Gefactureerd).Count()
        '1 = Componenten tab
        tabs.Items.Add(New TabItem With {.Header = VtF($"Componenten ({_contract.Componenten.Count})"), .FontSize = 14, .Content = ComponentenPaneel()})
        '2 = Geplande facturen tab
        tabs.Items.Add(New TabItem With {.Header = VtF($"Geplande facturen ({openFacturen} open)"), .FontSize = 14, .Content = FacturenPaneel()})
        '3 = Onderhoudsbeurten
        tabs.Items.Add(New TabItem With {.Header = VtF($"Onderhoudsbeurten ({_contract.Beurten.Where(Function(b) b.Werkbon = "").Count()} gepland)"), .FontSize = 14, .Content = BeurtenPaneel()})
        '4 = Bestanden
        If _id <> "" Then
            Dim bestandTab =
            New TabItem With {.Header = "Bestanden", .FontSize = 14}
            bestandTab.Content =
            New BestandenPaneel(_diensten, Mapsoort.Onderhoud, _id, Sub(aantal)
                                                                        If bestandTab.IsSelected Then
                                                                            bestandTab.Header =
                                               VtF($"Bestanden ({aantal})")
                                                                        End If
                                                                    End Sub) With {.MinHeight = 320}
            tabs.Items.Add(bestandTab)
        End If
        ' Reopens the tab that was last open for this same contract. OpenTab is 1-based, so
        ' OpenTab 2 selects index 1 (Geplande facturen). Only the first three tabs can be restored
        ' this way, never Bestanden.
        If Program.OpenOnderhoud = _id AndAlso Program.OpenTab >= 1 AndAlso Program.OpenTab <= 3 Then
            tabs.SelectedIndex =
            Program.OpenTab - 1
        End If
        Dim kaart As New Border() With {.Child = tabs}
        kaart.Classes.Add("Card")
        Return kaart
    End Function

    'De werkbalk bij beide kalenders.
    Private Function KalenderBalk(ByVal facturen As Boolean) As Control
        ' The whole toolbar is hidden when _mag is not set.
        Dim balk As New WrapPanel() With {.Margin = New Thickness(0, 8, 0, 8), .IsVisible = _mag}
        Dim vullen As New Button() With {.Content = "Kalender aanvullen", .Margin = New Thickness(0, 0, 8, 0)}
        vullen.Classes.Add("Secondary")
        ToolTip.SetTip(vullen, If(facturen,
                               "Geplande facturen toevoegen na de laatste, tot het einde van de duurtijd, met het huidige bedrag per factuur (TALTENIX: Toepassen).",
                               "Geplande beurten toevoegen na de laatste, tot het einde van de duurtijd (TALTENIX: Toepassen)."))
        ' One handler object per toolbar carries whether it works on invoices or services, plus
        ' the owning view. Both buttons below share it.
        Dim handlers As New AsyncEventHandlers With {.IsFacturen = facturen, .Owner = Me}
        AddHandler vullen.Click, AddressOf handlers.OnSaveAndReloadClicked
        balk.Children.Add(vullen)

        Dim wissen As New Button() With {.Content = "Geplande verwijderen vanaf…"}
        wissen.Classes.Add("Secondary")
        ToolTip.SetTip(wissen,
                       "Nog niet gefactureerde (of nog zonder werkbon) rijen vanaf een datum verwijderen, bv. na een opzegging.")
        AddHandler wissen.Click, AddressOf handlers.OnDeletePlannedClicked
        balk.Children.Add(wissen)
        Return balk
    End Function

    'De geplande facturen van het contract in een raster.
    Private Function FacturenPaneel() As Control
        Dim tabel As DataGrid
        ' Rows are sorted by date. An invoice already billed is Gefactureerd. An unbilled one
        ' dated today or earlier is Te factureren, so yesterday's unbilled row shows as due while
        ' tomorrow's shows as Gepland.
        Dim rijen =
            _contract.Facturen.OrderBy(Function(f) f.Datum).Select(
            Function(f) New With {f.Datum, f.Bedrag, f.Factuur,
                         .Toestand = If(f.Gefactureerd, "Gefactureerd", If(f.Datum <= Date.Today, "Te factureren", "Gepland")),
                         .ToestandTekst = Vt(If(f.Gefactureerd, "Gefactureerd", If(f.Datum <= Date.Today, "Te factureren", "Gepland")))}).ToList()
        tabel = New DataGrid With {.AutoGenerateColumns = False, .IsReadOnly = True,
                                  .MaxHeight = 360, .ItemsSource = rijen}
        tabel.Columns.Add(Kolom.Tekst("Gepland", "Datum", 120, 0, "{0:dd/MM/yyyy}"))
        ' The format shows negatives with a minus sign before the euro sign and shows zero as "€
        ' 0".
        tabel.Columns.Add(Kolom.Rechts("Bedrag (basis)", "Bedrag", "{0:€ #,##0.00;−€ #,##0.00;€ 0}", 130, False))
        tabel.Columns.Add(Kolom.Tekst("Factuur", "Factuur", 130, 0, Nothing))
        tabel.Columns.Add(Kolom.Tekst("Toestand", "ToestandTekst", 0, 120, Nothing))

        'Naar de eerste open (geplande) rij scrollen
        Dim eersteOpen = rijen.FindIndex(Function(r) r.Toestand <> "Gefactureerd")
        ' A result of 0 means the first open row is already at the top, and -1 means there is no
        ' open row, so scrolling happens only for a positive index. It is posted at Background
        ' priority so that it runs after the grid has been laid out.
        If eersteOpen > 0 Then Dispatcher.UIThread.Post(
                                  Sub() tabel.ScrollIntoView(rijen(eersteOpen), Nothing),
                                  Avalonia.Threading.DispatcherPriority.Background)
        ' Because rows are sorted by date, Last is the latest planned date. With no rows, a dash
        ' is shown instead, which also avoids calling Last on an empty list.
        Dim samenvatting = Kaart.CreateTextBlock(
            VtF($"{rijen.Count} rijen · {rijen.Where(Function(r) r.Toestand = "Gefactureerd").Count()} gefactureerd · laatste geplande {If(rijen.Count = 0, "—", rijen.Last.Datum.ToString("dd/MM/yyyy"))}. Factureren gebeurt in de lijst, tabblad Te factureren."), "Muted")
        samenvatting.TextWrapping = Media.TextWrapping.Wrap
        Dim paneel As New StackPanel()
        paneel.Children.Add(KalenderBalk(True))
        paneel.Children.Add(tabel)
        samenvatting.Margin = New Thickness(0, 6, 0, 0)
        paneel.Children.Add(samenvatting)
        Return paneel
    End Function
End Class
