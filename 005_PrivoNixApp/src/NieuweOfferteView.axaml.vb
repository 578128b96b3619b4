Imports Avalonia.Controls
Imports Avalonia.Interactivity
Imports PrivoNix.Offertes
Imports PrivoNix.Relaties

''' <summary>
''' Nieuwe offerte maken — het losse schermpje, naar TALTENIX-trant: de lege offerte krijgt
''' meteen haar nummer, de rekengegevens (uurkost, factoren) en een eerste titel. Je kiest de
''' klant, typt de omschrijving in en kiest hoe de posten geprijsd worden. Na 'Maken' opent de
''' nieuwe offerte meteen.
''' </summary>
Public Class NieuweOfferteView
    Inherits UserControl

    ''' <summary>
    ''' Every read and write uses these two constants, so the loaded preferences and the saved ones
    ''' hit the same entries.
    ''' </summary>
    Private Const Bestand As String = "EstimateSettings.xml"
    Private Const Scherm As String = "FEstimate"

    Private ReadOnly _diensten As Diensten

    ' Waar 'terug' (de knop 'Terug' en bij het maken het openen van de offerte) langs gaat:
    ' het scherm waar je hiervandaan kwam. Bij openen vanop een offerte zelf is dat de offerte
    ' die open staat — zodat 'Terug' je naar diè offerte brengt, niet naar de lijst. Anders
    ' gaat het terug naar de lijst.
    Private ReadOnly _terugNaar As Control

    ' De gekozen klant — 'Nothing' tot ze gekozen is.
    Private _klant As RelatieKort

    Public Sub New(diensten As Diensten, Optional klant As RelatieKort = Nothing)
        _diensten = diensten
        ' The back target is read once here. Rebuilding via 'Andere klant' keeps the same target
        ' instead of asking for it again.
        _terugNaar = diensten.NeemTerug()
        If klant IsNot Nothing Then
            ' Vanop een klantkaart ('Nieuwe offerte' bij een klant): de klant staat al
            ' vast, dus meteen door naar de gegevens van de nieuwe offerte.
            _klant = klant
            BouwGegevens()
        Else
            BouwKlant()
        End If
    End Sub

    ' De knop om terug te gaan (naar waar je hiervandaan kwam — de offerte die open stond, anders
    ' de lijst) plus de titel erbij.
    Private Function Kop(onder As String) As Control
        ' The label tells the user where the button leads: an earlier screen if there is one,
        ' otherwise the quotation list.
        Dim terug As New Button With {.Content = If(_terugNaar IsNot Nothing, "← Terug", "← Lijst"), .VerticalAlignment = Avalonia.Layout.VerticalAlignment.Top, .Margin = New Avalonia.Thickness(0, 0, 12, 0)}
        terug.Classes.Add("Terug")
        AddHandler terug.Click, Sub()
                                    ' Het scherm waar je hiervandaan kwam (de offerte die open
                                    ' stond), anders de lijst.
                                    _diensten.Ga(If(_terugNaar, Lijstschermen.OpLijst(New OffertesView(_diensten))))
                                End Sub

        Dim koptekst As New StackPanel With {.Spacing = 4}
        koptekst.Children.Add(Kaart.CreateTextBlock("Nieuwe offerte", "PageTitle"))
        Dim ondertitel As TextBlock = Kaart.CreateTextBlock(onder, "PageSubtitle")
        ondertitel.TextWrapping = Avalonia.Media.TextWrapping.Wrap
        koptekst.Children.Add(ondertitel)
        Dim kopRaster As New Grid With {.ColumnDefinitions = New ColumnDefinitions("Auto,*")}
        kopRaster.Margin = New Avalonia.Thickness(0, 0, 0, 14)
        kopRaster.Children.Add(terug)
        Grid.SetColumn(koptekst, 1)
        kopRaster.Children.Add(koptekst)
        Return kopRaster
    End Function

    ' De omschrijving en de prijszetting van nieuwe posten kiezen.
    Private Sub BouwGegevens()
        Dim omschrijving As New TextBox With {.Watermark = "bv. Vervangen brandcentrale", .MaxWidth = 640, .HorizontalAlignment = Avalonia.Layout.HorizontalAlignment.Stretch}

        ' Hoe de posten geprijsd worden. De keuzes 1–3 zijn de verkoopprijzen; de laatste keuze
        ' is het prijstype en de korting van de klant. De vorige keuze komt uit de gedeelde
        ' gebruikersinstellingen.
        Dim verkoopprijs As Boolean = TaltenixGebruikersinstellingen.Lees(Bestand, Scherm, "ApplySalesPrices", False, "UserSettings")
        Dim vorigNr As Integer = 1
        Integer.TryParse(TaltenixGebruikersinstellingen.LeesTekst(Bestand, Scherm, "SalesPriceType", "UserSettings"), vorigNr)
        ' TryParse writes 0 into vorigNr when the stored text is missing or not a number, so the
        ' clamp turns that into 1. A stored "7" becomes 3. The result is always a valid
        ' sales-price number from 1 to 3.
        vorigNr = Math.Max(1, Math.Min(3, vorigNr))
        ' The customer price-type flag only counts when sales prices are off. If both flags were
        ' stored as true, the sales price wins.
        Dim alleenPrijstypeKlant As Boolean = Not verkoopprijs AndAlso TaltenixGebruikersinstellingen.Lees(Bestand, Scherm, "ApplyPriceTypeRelation", False, "UserSettings")
        Dim wijzen As String() = {"Kostprijs × factoren van de groep", "Verkoopprijs 1", "Verkoopprijs 2", "Verkoopprijs 3", "Prijstype en korting van de klant"}
        Dim prijzering As New ComboBox With {.ItemsSource = wijzen, .MinWidth = 300,
            .SelectedIndex = If(verkoopprijs, vorigNr, If(alleenPrijstypeKlant, 4, 0))}

        ' Twee kleine voorkeuren, net zoals in TALTENIX ('Lock price', 'Print pics'). Ze staan in
        ' de gedeelde gebruikersinstellingen en worden onthouden.
        Dim prijsVastzetten As New CheckBox With {.Content = "Prijs van nieuwe elementen vergrendelen",
            .IsChecked = TaltenixGebruikersinstellingen.Lees(Bestand, Scherm, "LockPrice", False, "UserSettings")}
        Dim fotosAfdrukken As New CheckBox With {.Content = "Foto's afdrukken",
            .IsChecked = TaltenixGebruikersinstellingen.Lees(Bestand, Scherm, "PrintPics", False, "UserSettings")}

        Dim melding As TextBlock = Kaart.CreateTextBlock("", "Muted")
        Dim knop As New Button With {.Content = "Offerte maken"}
        knop.Classes.Add("Primary")
        Dim andereKlant As New Button With {.Content = "Andere klant"}
        andereKlant.Classes.Add("Secondary")
        ' This rebuilds the search step and discards the typed description. The old _klant remains
        ' until a new customer is picked.
        AddHandler andereKlant.Click, Sub() BouwKlant()
        AddHandler knop.Click,
            Async Sub(s As Object, e As RoutedEventArgs)
                ' De knop dichthouden tot de offerte er is.
                knop.IsEnabled = False
                Try
                    ' Hoe geprijsd: 1–3 = die verkoopprijs, 4 = 'Prijstype en korting van de klant'.
                    Dim gekozen As Integer = Math.Max(0, prijzering.SelectedIndex)
                    ' SelectedIndex is -1 when nothing is selected, so it is raised to 0 above and
                    ' falls back to cost price. Index 1–3 becomes Verkoopprijs 1–3, and index 4
                    ' sets only PrijstypeKlant. At most one pricing mode is ever set.
                    Dim opties As New NieuweOfferteOpties With {.Verkoopprijs = If(gekozen >= 1 AndAlso gekozen <= 3, gekozen, 0), .PrijstypeKlant = (gekozen = 4),
                        .PrijsVergrendelen = prijsVastzetten.IsChecked.GetValueOrDefault, .FotosAfdrukken = fotosAfdrukken.IsChecked.GetValueOrDefault}
                    ' Het nieuwe nummer en de eerste titel worden meteen bij het maken gemaakt.
                    Dim nr = Await _diensten.Offertes.NieuwAsync(_klant.Id, If(omschrijving.Text, ""), opties)
                    ' The choices are saved only after NieuwAsync has succeeded, so a failed
                    ' creation leaves the previous settings untouched. vorigNr is passed so a
                    ' non-sales-price choice does not lose the last sales-price number.
                    Onthoud(opties, vorigNr)
                    ' De nieuwe offerte openen; terug gaat naar het scherm waar we hiervandaan
                    ' kwamen, anders de lijst.
                    _diensten.GaMetTerug(
                        Function() CType(New OfferteView(_diensten, nr, False), Control),
                        If(_terugNaar, New OffertesView(_diensten)))
                Catch ex As Exception
                    melding.Text = VertaalFuncties.Vt("Niet gemaakt: ") & ex.Message
                    ' The button is re-enabled only on failure. On success the screen is replaced,
                    ' so a second click cannot create a second quotation.
                    knop.IsEnabled = True
                End Try
            End Sub

        ' Een onderdeel: kop + het veld eronder.
        Dim deelVeld As Func(Of String, Control, Control) =
            Function(label, c)
                Dim d As New StackPanel With {.Spacing = 3}
                d.Children.Add(Kaart.CreateTextBlock(label, "FieldLabel"))
                d.Children.Add(c)
                Return d
            End Function

        ' De gekozen klant; 'Andere klant' brengt naar die keuze terug.
        Dim klantRij As New StackPanel With {.Orientation = Avalonia.Layout.Orientation.Horizontal, .Spacing = 12}
        ' _klant is always set before BouwGegevens runs, either by the constructor or by the
        ' Gekozen handler. In VB a Nothing string compares equal to "", so a missing number or
        ' municipality is simply left out.
        Dim klantKop As TextBlock = Kaart.CreateTextBlock(_klant.Naam & If(_klant.Klantnummer <> "", $" ({_klant.Klantnummer})", "") & If(_klant.Gemeente <> "", " · " & _klant.Gemeente, ""))
        klantKop.FontWeight = Avalonia.Media.FontWeight.SemiBold
        klantKop.VerticalAlignment = Avalonia.Layout.VerticalAlignment.Center
        klantRij.Children.Add(klantKop)
        klantRij.Children.Add(andereKlant)

        Dim kolom As New StackPanel With {.Spacing = 12, .MaxWidth = 700, .HorizontalAlignment = Avalonia.Layout.HorizontalAlignment.Left}

        kolom.Children.Add(deelVeld("Klant", klantRij))
        kolom.Children.Add(deelVeld("Omschrijving", omschrijving))
        Dim wijzeNota As TextBlock = Kaart.CreateTextBlock("Zoals in TALTENIX: geldt voor de posten die je daarna invoegt. Bij een verkoopprijs worden de factoren uit de verkoopprijs afgeleid; bij het prijstype van de klant komt ook de korting van zijn kortinggroep erbij.", "Muted")
        wijzeNota.TextWrapping = Avalonia.Media.TextWrapping.Wrap
        Dim wijzeInfo As New StackPanel With {.Spacing = 4}
        wijzeInfo.Children.Add(prijzering)
        wijzeInfo.Children.Add(wijzeNota)
        kolom.Children.Add(deelVeld("Prijzen van nieuwe posten", wijzeInfo))
        kolom.Children.Add(prijsVastzetten)
        kolom.Children.Add(fotosAfdrukken)

        ' De actierij: knop + melding.
        Dim actie As New StackPanel With {.Orientation = Avalonia.Layout.Orientation.Horizontal, .Spacing = 8}
        actie.Children.Add(knop)
        actie.Children.Add(melding)
        melding.VerticalAlignment = Avalonia.Layout.VerticalAlignment.Center
        kolom.Children.Add(actie)

        Dim blad As New Border With {.Child = kolom}
        blad.Classes.Add("Card")
        Dim formulier As New StackPanel
        formulier.Children.Add(Kop("Het nummer, de rekengegevens (uurkost, factoren) en een eerste titel worden meteen gemaakt, zoals TALTENIX."))
        formulier.Children.Add(blad)
        Content = formulier
        ' Focus op de omschrijving.
        Avalonia.Threading.Dispatcher.UIThread.Post(Sub() omschrijving.Focus(), Avalonia.Threading.DispatcherPriority.Background)
    End Sub

    ' Bewaar de keuzes voor een volgende keer — een kapotte instellingenmap mag 'Maken' niet
    ' tegenhouden.
    Private Shared Sub Onthoud(o As NieuweOfferteOpties, vorigNr As Integer)
        Try
            ' The checkbox state saved here is derived, not stored separately: any sales price 1–3
            ' counts as true.
            TaltenixGebruikersinstellingen.Zet(Bestand, Scherm, "ApplySalesPrices", o.Verkoopprijs > 0)
            TaltenixGebruikersinstellingen.Zet(Bestand, Scherm, "ApplyPriceTypeRelation", o.PrijstypeKlant)
            TaltenixGebruikersinstellingen.Zet(Bestand, Scherm, "LockPrice", o.PrijsVergrendelen)
            TaltenixGebruikersinstellingen.Zet(Bestand, Scherm, "PrintPics", o.FotosAfdrukken)
            ' With no sales price chosen, the previous number is written back. For example, last
            ' time 2, now cost price: ApplySalesPrices becomes false but SalesPriceType stays "2".
            ' Picking a sales price later then preselects 2 again.
            TaltenixGebruikersinstellingen.ZetTekst(Bestand, Scherm, "SalesPriceType", CStr(If(o.Verkoopprijs > 0, o.Verkoopprijs, vorigNr)), "UserSettings")
        Catch
            ' Onbelangrijk: de offerte moet nog altijd gemaakt kunnen worden.
        End Try
    End Sub

    ' De klant zoeken; daarna volgen de omschrijving, de prijszetting en de voorkeuren.
    Private Sub BouwKlant()
        Dim klantZoek As New ZoekVak With {
            .Watermark = "Zoek de klant: naam, klantnummer, gemeente…",
            .MaxWidth = 640, .HorizontalAlignment = Avalonia.Layout.HorizontalAlignment.Left
                   }
        klantZoek.Snel = Async Function(t As String, annuleer As System.Threading.CancellationToken) As Task(Of IList)
                             ' At most 30 customers are fetched per search. The token is passed
                             ' through so the search box can cancel a search that is no longer
                             ' needed.
                             Return Await _diensten.Relaties.ZoekAsync(t, RelatieFilter.Klanten, False, 30, annuleer)
                         End Function
        klantZoek.Weergave = Function(o)
                                 Dim r = CType(o, RelatieKort)
                                 Dim regel As New StackPanel With {.Margin = New Avalonia.Thickness(4, 2), .MinWidth = 520}
                                 regel.Children.Add(New TextBlock With {.Text = r.Naam, .FontWeight = Avalonia.Media.FontWeight.SemiBold, .TextTrimming = Avalonia.Media.TextTrimming.CharacterEllipsis})
                                 ' Empty or Nothing parts are filtered out so the separator never
                                 ' appears doubled or dangling. With only a municipality, the line
                                 ' shows just that municipality.
                                 regel.Children.Add(New TextBlock With {.Text = String.Join("  ·  ", {r.Klantnummer, r.Gemeente}.Where(Function(x) x <> "")), .FontSize = 11, .Foreground = Thema.Borstel("#5F6773")})
                                 Return regel
                             End Function
        AddHandler klantZoek.Gekozen, Sub(k)
                                          _klant = CType(k, RelatieKort)
                                          BouwGegevens()
                                      End Sub

        Dim formulier As New StackPanel
        formulier.Children.Add(Kop("Voor welke klant? Daarna kies je de omschrijving en hoe de posten geprijsd worden."))
        formulier.Children.Add(klantZoek)
        Content = formulier
        ' Focus is posted at Background priority so it runs after the newly assigned Content is
        ' attached and laid out. BouwGegevens does the same for the description field.
        Avalonia.Threading.Dispatcher.UIThread.Post(Sub() klantZoek.Focus2(), Avalonia.Threading.DispatcherPriority.Background)
    End Sub
End Class
