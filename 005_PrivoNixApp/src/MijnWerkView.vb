' Builds a start page of tiles for work that is waiting. MaakTaken assembles a list of Taak
' records, and each one pairs a load function, which returns a count and a short summary, with an
' action that opens the matching screen. Laad rebuilds that list and posts every load function to
' the UI dispatcher separately, so each tile first shows a loading state with count -1. As each
' load finishes or throws, its Taak is updated and Toon redraws the whole page, sorting tasks into
' clickable tiles under "Te doen" or check-mark lines under "In orde". A refresh swaps in a new
' list, and results still arriving for the old list no longer trigger a redraw.
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Controls.Primitives
Imports Avalonia.Input
Imports Avalonia.Layout
Imports Avalonia.Media
Imports Avalonia.Threading
Imports PrivoNix.Aankoop
Imports PrivoNix.Aanmelding
Imports PrivoNix.Documenten
Imports PrivoNix.Personeel
Imports PrivoNix.Relaties

''' <summary>
''' 'Mijn werk': een overzicht van wat er vandaag op je wacht. Elke wachtende taak is één tegel die
''' het aantal toont en, met één klik, de juiste lijst opent. Wat niets vraagt, staat onder "In orde".
''' Een fout bij het laden van één tegel houdt de andere tegels niet tegen.
''' </summary>
Public Class MijnWerkView
    Inherits UserControl

    ''' <summary>
    ''' One tile's definition and its load result. The definition part (Titel to Open) is set in
    ''' MaakTaken. The result part (Aantal to Duur) is filled in by Laad and read by Toon and Tegel.
    ''' </summary>
    Private Class Taak
        Public Property Titel As String = ""
        Public Property Uitleg As String = ""
        ''' <summary>
        ''' Text for the "In orde" line shown when the count is 0. An empty value means a task with
        ''' nothing to do is not shown at all.
        ''' </summary>
        Public Property InOrde As String = ""
        Public Property Kleur As String = "#E3A21A"
        ''' <summary>
        ''' Permission key passed to _diensten.Mag together with Nodig. Tasks whose check fails are
        ''' dropped in MaakTaken before they are ever loaded.
        ''' </summary>
        Public Property MenuId As Integer
        Public Property Nodig As Toegang = Toegang.Lezen
        ''' <summary>
        ''' Returns the count and the line under it. An exception thrown here is caught in Laad and
        ''' turned into an error tile.
        ''' </summary>
        Public Property Laad As Func(Of Task(Of (Aantal As Integer, Onder As String)))
        Public Property Open As Action
        ''' <summary>
        ''' -1 means "not counted yet". Toon counts these as still loading, and Tegel shows "…" and
        ''' disables the tile.
        ''' </summary>
        Public Property Aantal As Integer = -1
        Public Property Onder As String = ""
        ''' <summary>
        ''' Message of the exception from Laad. A non-empty value forces the task into "Te doen" as
        ''' a disabled "!" tile, even though Aantal is then 0.
        ''' </summary>
        Public Property Fout As String = ""
        ''' <summary>
        ''' Load time in milliseconds, used only for the slowest-tiles line in the startup log. It
        ''' stays 0 when the load throws.
        ''' </summary>
        Public Property Duur As Long
    End Class

    Private ReadOnly _diensten As Diensten
    ''' <summary>
    ''' Column count is replaced on every size change of the content panel by floor((width + 12) /
    ''' 292), with a minimum of 1. The +12 offsets this -12 right margin. Example: a width of 864
    ''' gives 876 / 292 = 3 columns, and a width of 500 gives 1 column.
    ''' </summary>
    Private ReadOnly _teDoen As New UniformGrid With {.Columns = 3, .Margin = New Thickness(0, 0, -12, 0)}
    Private ReadOnly _inOrde As New WrapPanel With {.Orientation = Orientation.Horizontal}
    ''' <summary>
    ''' Shown only while at least one "In orde" line exists, see Toon.
    ''' </summary>
    Private ReadOnly _inOrdeKop As TextBlock = Kaart.CreateTextBlock("Alles in orde", "SectionTitle")
    ''' <summary>
    ''' Shared status line. Toon writes the loading or all-clear text here, and the signed-quotes
    ''' Open handler writes its error here, where the next Toon overwrites it.
    ''' </summary>
    Private ReadOnly _status As TextBlock = Kaart.CreateTextBlock("", "Muted")
    ''' <summary>
    ''' Replaced as a whole on every Laad. Laad compares references to this field to ignore results
    ''' from an earlier refresh.
    ''' </summary>
    Private _taken As New List(Of Taak)

    ''' <summary>
    ''' Name of the current user, or "" when there is none. Used as the approver filter for purchase
    ''' invoices.
    ''' </summary>
    Private ReadOnly Property Ik As String
        Get
            Return If(_diensten.Gebruiker?.Naam, "")
        End Get
    End Property

    ''' <summary>
    ''' Builds an Open action that asks ToonModule for the module with this key and, if it is an
    ''' ILijstScherm, shows its list with the given filter number. If there is no ToonModule, or the
    ''' module is not a list screen, the click does nothing.
    ''' </summary>
    Private Function Lijst(sleutel As String, filter As Integer) As Action
        Return Sub() TryCast(_diensten.ToonModule?.Invoke(sleutel), ILijstScherm)?.ToonLijst(filter, "")
    End Function

    ''' <summary>
    ''' Count plus amount summary. The amount is only formatted when the count is above 0, but the
    ''' extra text is always appended. Example: Bedrag(3, 1250.5, " incl. btw") gives (3,
    ''' Fmt.Euro(1250.5) &amp; " incl. btw"), while Bedrag(0, 0, " x") gives (0, " x"), and that
    ''' summary is never shown because count 0 lands under "In orde".
    ''' </summary>
    Private Shared Function Bedrag(aantal As Integer, euro As Double, Optional extra As String = "") _
        As (Aantal As Integer, Onder As String)
        Return (aantal, If(aantal > 0, Fmt.Euro(euro), "") & extra)
    End Function

    Public Sub New(diensten As Diensten)
        _diensten = diensten

        'een begroeting met de dag, en wat er op staat
        Dim eerste = If(_diensten.Gebruiker?.Naam, "").Split(" "c).FirstOrDefault
        ' Before 12:00 one greeting, from 12:00 until 18:00 the second, otherwise the third.
        ' Date.Now is read twice, so a page built exactly at a boundary can mix hours.
        Dim groet = If(Date.Now.Hour < 12, Vt("Goeiemorgen"), If(Date.Now.Hour < 18, Vt("Goeiemiddag"), Vt("Goeienavond")))
        Dim titel As New StackPanel With {.Spacing = 4}
        titel.Children.Add(Kaart.CreateTextBlock($"{groet}{If(eerste <> "", $", {eerste}", "")}", "PageTitle"))
        ' The weekday and date are formatted with the Belgian French or Belgian Dutch culture,
        ' depending on Vertaling.IsFrans.
        Dim ondertitel = Kaart.CreateTextBlock(VtF($"Wat er vandaag op je wacht, {Date.Today.ToString("dddd d MMMM", New Globalization.CultureInfo(If(Vertaling.IsFrans, "fr-BE", "nl-BE")))}. Klik op een tegel om meteen naar de juiste lijst te gaan."), "PageSubtitle")
        ondertitel.TextWrapping = TextWrapping.Wrap
        titel.Children.Add(ondertitel)

        'opnieuw laden
        Dim vernieuw As New Button With {.Content = "Vernieuwen", .VerticalAlignment = VerticalAlignment.Center}
        vernieuw.Classes.Add("Secondary")
        ' A refresh rebuilds every task and reloads all counts, see Laad.
        AddHandler vernieuw.Click, Sub() Laad()
        ' Title takes the remaining width, and the refresh button sits in the Auto column on the
        ' right.
        Dim boven As New Grid With {.ColumnDefinitions = New ColumnDefinitions("*,Auto"), .Margin = New Thickness(0, 0, 0, 14)}
        boven.Children.Add(titel)
        Grid.SetColumn(vernieuw, 1)
        boven.Children.Add(vernieuw)

        '"Te doen": de wachtende taken; "In orde": wat niets vraagt.
        Dim teDoenKop = Kaart.CreateTextBlock("Te doen", "SectionTitle")
        teDoenKop.Margin = New Thickness(0, 0, 0, 8)
        _inOrdeKop.Margin = New Thickness(0, 14, 0, 8)

        Dim inhoud As New StackPanel
        ' Order of the page: header, "Te doen" heading, status line, tile grid, "In orde" heading,
        ' "In orde" lines.
        For Each d As Control In New Control() {boven, teDoenKop, _status, _teDoen, _inOrdeKop, _inOrde}
            inhoud.Children.Add(d)
        Next
        ' The startup dashboard goes below the task sections, inside the same scroll area.
        inhoud.Children.Add(New DashboardOpStart(_diensten))
        ' The right padding keeps the vertical scrollbar from covering the tiles.
        Content = New ScrollViewer With {.Content = inhoud, .Padding = New Thickness(0, 0, 14, 0)}

        'de kolommen komen mee met de breedte van het venster
        AddHandler inhoud.SizeChanged, Sub(s, e) _teDoen.Columns = Math.Max(1, CInt(Math.Floor((e.NewSize.Width + 12) / (264 + 28))))

        ' First load happens immediately, so the page opens with every allowed tile in its loading
        ' state.
        Laad()
    End Sub

    ''' <summary>
    ''' Builds the task list for the current user, in display order. The permission filter applies
    ''' only to this fixed list and to the inserted Hubspot and prospect tasks. The automation,
    ''' "Mijn taken" and wishes tasks are added after filtering, and "Mijn taken" has its own Mag
    ''' check.
    ''' </summary>
    Private Function MaakTaken() As List(Of Taak)
        Dim l As New List(Of Taak) From {
            New Taak With {.Titel = "Wacht op jouw goedkeuring", .MenuId = 79, .Kleur = "#D64545",
                .Uitleg = "Aankoopfacturen waarvoor jij als goedkeurder bent aangeduid en die nog niet goedgekeurd of afgekeurd zijn.",
                .InOrde = "Geen facturen om goed te keuren",
                .Laad = Async Function()
                            ' Up to 1000 invoices are fetched, filtered for approval with the
                            ' current user as approver, and both count and total come from that
                            ' list.
                            Dim facturen = Await _diensten.Aankoopfacturen.ZoekAsync("", AankoopfactuurFilter.ArtVoorGoedkeuring, 1000, Nothing, Ik, Nothing)
                            ' The summary is the sum of the Incl amounts followed by " incl. btw".
                            Return Bedrag(facturen.Count, facturen.Sum(Function(x) x.Incl), " incl. btw")
                        End Function,
                .Open = Sub()
                            ' The module is activated first so navigation context matches, and
                            ' then a filtered view for this user is pushed with Ga.
                            _diensten.ToonModule?.Invoke("Aankoopfacturen")
                            _diensten.Ga(New AankoopfacturenView(_diensten, AankoopfactuurFilter.ArtVoorGoedkeuring, Ik))
                        End Sub},
            New Taak With {.Titel = "Klaar om te betalen", .MenuId = 79, .Nodig = Toegang.Bewerken, .Kleur = "#E3A21A",
                .Uitleg = "Aankoopfacturen die goedgekeurd zijn voor betaling en nog in geen betaalbestand staan. Eén klik: het betaalbestand voor de bank.",
                .InOrde = "Niets te betalen",
                .Laad = Async Function()
                            ' Rows with any Probleem text are left out of both the count and the
                            ' total.
                            Dim alles = (Await _diensten.Betaalbestanden.TeBetalenAsync(False)).Where(Function(r) r.Probleem = "").ToList
                            ' Overdue means the due date is today or earlier. Rows without a due
                            ' date never count as overdue.
                            Dim klaar = alles.Where(Function(r) r.Vervaldatum.HasValue AndAlso r.Vervaldatum.Value <= Date.Today).Count
                            ' Example: 4 clean rows with 2 due by today give count 4 and the sum
                            ' of Teken followed by " · 2 vervallen". The suffix is omitted when
                            ' none are due.
                            Return (alles.Count, If(alles.Count > 0, $"{Fmt.Euro(alles.Sum(Function(r) r.Teken))}{If(klaar > 0, $" · {klaar} vervallen", "")}", ""))
                        End Function,
                .Open = Sub()
                            _diensten.ToonModule?.Invoke("Aankoopfacturen")
                            _diensten.Ga(New BetalenView(_diensten))
                        End Sub},
            New Taak With {.Titel = "Ontvangsten te boeken", .MenuId = 14, .Kleur = "#0A72C2",
                .Uitleg = "Ontvangsten in de bankafschriften (CODA-map) die nog niet op een factuur geboekt zijn. Doe dit vóór het aanmanen.",
                .InOrde = "Geen ontvangsten te boeken",
                .Laad = Async Function()
                            ' The folder is resolved first and then passed in. Only the second
                            ' item of the read result, the work list, is used here.
                            Dim werk = (Await Bankafschriften.LeesAsync(_diensten, Await _diensten.Coda.MapAsync)).Item2
                            ' Entries marked NaTeKijken are excluded from the count and the amount
                            ' altogether.
                            Dim zeker = werk.Where(Function(v) v.Zekerheid <> CodaZekerheid.NaTeKijken).ToList
                            Dim teBoeken = zeker.Where(Function(v) v.Zekerheid = CodaZekerheid.StrikteMatch).Count
                            ' Example: 5 remaining entries of which 3 are StrikteMatch give count
                            ' 5 and the summed movement amounts followed by "3 zeker, 2 na te
                            ' kijken".
                            Return (zeker.Count, If(zeker.Count > 0, VtF($"{Fmt.Euro(zeker.Sum(Function(v) v.Beweging.Bedrag))} · {teBoeken} zeker, {zeker.Count - teBoeken} na te kijken"), ""))
                        End Function,
                .Open = Sub()
                            _diensten.ToonModule?.Invoke("Facturen")
                            _diensten.Ga(New CodaView(_diensten))
                        End Sub},
            New Taak With {.Titel = "Aanmaningen klaar om te versturen", .MenuId = 14, .Kleur = "#D64545",
                .Uitleg = "Klanten met vervallen facturen waarvoor de termijn sinds de vorige aanmaning voorbij is.",
                .InOrde = "Geen aanmaningen te versturen",
                .Laad = Async Function()
                            ' Only reminders whose IsKlaar is set count. The summary also states
                            ' how many customers that is.
                            Dim klaar = (Await _diensten.Aanmaningen.LijstAsync).Where(Function(x) x.IsKlaar).ToList
                            Return Bedrag(klaar.Count, klaar.Sum(Function(x) x.Totaal), VtF($" bij {klaar.Count} klant(en)"))
                        End Function,
                .Open = Sub() TryCast(_diensten.ToonModule?.Invoke("Facturen"), FacturenView)?.ToonAanmaningen()},
            New Taak With {.Titel = "Werkbonnen te factureren", .MenuId = 71,
                .Uitleg = "Afgewerkte werkbonnen die nog niet gefactureerd of overgezet zijn.",
                .InOrde = "Geen werkbonnen te factureren",
                .Laad = Async Function()
                            Dim o As Documenten.WerkbonOverzicht = Await _diensten.Werkbonnen.OverzichtAsync
                            Return Bedrag(o.TeFacturerenAantal, o.TeFacturerenWaarde)
                        End Function,
                .Open = Lijst("Werkbonnen", 1)},
            New Taak With {.Titel = "Leveringsbonnen te factureren", .MenuId = 34,
                .Uitleg = "Leveringsbonnen die nog niet op een factuur staan.",
                .InOrde = "Geen leveringsbonnen te factureren",
                .Laad = Async Function()
                            ' 30 is passed as the age threshold, matching the "ouder dan 30 dagen"
                            ' suffix built from OudAantal.
                            Dim o As Documenten.LeveringsbonOverzicht = Await _diensten.Leveringsbonnen.OverzichtAsync(30)
                            Return Bedrag(o.OpenAantal, o.OpenWaarde, If(o.OudAantal > 0, VtF($" · {o.OudAantal} ouder dan 30 dagen"), ""))
                        End Function,
                .Open = Lijst("Leveringsbonnen", 1)},
            New Taak With {.Titel = "Orders: leverdatum voorbij", .MenuId = 36, .Kleur = "#D64545",
                .Uitleg = "Open orderbevestigingen waarvan de beloofde leverdatum in de laatste 6 maanden voorbij is gegaan (oudere open orders zijn meestal vergeten af te sluiten, niet te laat).",
                .InOrde = "Geen orders over hun leverdatum",
                .Laad = Async Function()
                            ' Up to 10000 late order confirmations are fetched, and count and
                            ' excl. total are computed from that list.
                            Dim orders = Await _diensten.Orderbevestigingen.ZoekAsync("", OrderbevestigingFilter.TeLaat, 10000, Nothing, Nothing)
                            Return Bedrag(orders.Count, orders.Sum(Function(x) x.TotaalExcl), Vt(" excl. btw"))
                        End Function,
                .Open = Lijst("Orderbevestigingen", 3)},
            New Taak With {.Titel = "Bestelbonnen te laat", .MenuId = 35,
                .Uitleg = "Bestelbonnen met lijnen die nog niet ontvangen zijn, terwijl de leverdatum voorbij is.",
                .InOrde = "Geen bestelbonnen te laat",
                .Laad = Async Function()
                            Dim o As Aankoop.BestelbonOverzicht = Await _diensten.Bestelbonnen.OverzichtAsync
                            Return Bedrag(o.TeLaatAantal, o.TeLaatWaarde, Vt(" nog te ontvangen"))
                        End Function,
                .Open = Lijst("Bestelbonnen", 1)},
            New Taak With {.Titel = "Offertes getekend", .MenuId = 32, .Kleur = "#81C019",
                .Uitleg = "Offertes die de klant digitaal tekende (of weigerde) en die nog niet opgevolgd zijn: goedkeuren, omzetten of afsluiten, en dan op Verwerkt klikken.",
                .InOrde = "Geen getekende offertes op te volgen",
                .Laad = Async Function()
                            ' A failed refresh of the signature status is swallowed, so the count
                            ' below still reflects the last stored state.
                            Try
                                Await _diensten.Handtekeningen.VernieuwAsync()
                            Catch
                                'vernieuwen mag mislukken: dan tonen we wat er al is
                            End Try
                            Dim aanvragen = Await _diensten.Handtekeningen.TeVerwerkenAsync()
                            ' Lists the first three numbers with getekend or geweigerd, plus "…"
                            ' when there are more than three. Example: 5 requests show three
                            ' entries followed by "…".
                            Return (aanvragen.Count, If(aanvragen.Count <> 0, String.Join(", ", aanvragen.Take(3).Select(Function(x) $"{x.Nummer} {If(x.Status = Handtekeningstatus.Getekend, Vt("getekend"), Vt("geweigerd"))}")) & If(aanvragen.Count > 3, "…", ""), ""))
                        End Function,
                .Open = Async Sub()
                            Try
                                ' The list is fetched again on click instead of reusing the loaded
                                ' one, and only its first entry is opened.
                                Dim teVerwerken = Await _diensten.Handtekeningen.TeVerwerkenAsync()
                                Dim eerste = teVerwerken.FirstOrDefault
                                If eerste IsNot Nothing Then
                                    ' Maintenance offers open in OfferteView. Every other document
                                    ' kind opens as a sales offer.
                                    If eerste.Soort = Afdrukken.DocumentSoort.OfferteOnderhoud Then
                                        _diensten.Ga(New OfferteView(_diensten, eerste.Nummer, False))
                                    Else
                                        _diensten.Ga(VerkoopdocumentView.Offerte(_diensten, eerste.Nummer))
                                    End If
                                End If
                            Catch ex As Exception
                                _status.Text = "Openen lukte niet: " & ex.Message
                                _status.IsVisible = True
                            End Try
                        End Sub},
            New Taak With {.Titel = "Offertes op te volgen", .MenuId = 32,
                .Uitleg = "Lopende offertes met een opvolgdatum: tijd om de klant te bellen.",
                .InOrde = "Geen offertes op te volgen",
                .Laad = Async Function()
                            Dim o As Offertes.OffertesOverzicht = Await _diensten.Offertes.OverzichtAsync
                            ' The count is those needing follow-up. The summary states how many
                            ' offers are running in total.
                            Return (o.OpvolgenAantal, If(o.OpvolgenAantal > 0, VtF($"van {o.LopendAantal} lopende offertes"), ""))
                        End Function,
                .Open = Lijst("Offertes", 1)},
            New Taak With {.Titel = "Verkoopoffertes open", .MenuId = 51, .Kleur = "#0A72C2",
                .Uitleg = "Verkoopoffertes die nog niet omgezet zijn naar een order, leveringsbon, factuur of werkbon.",
                .InOrde = "Geen open verkoopoffertes",
                .Laad = Async Function()
                            Dim o As Documenten.OfferteOverzicht = Await _diensten.Verkoopoffertes.OverzichtAsync
                            Return Bedrag(o.OpenAantal, o.OpenWaarde)
                        End Function,
                .Open = Lijst("Verkoopoffertes", 0)},
            New Taak With {.Titel = "Voorraad onder minimum", .MenuId = 54,
                .Uitleg = "Artikels waarvan de voorraad onder de minimumvoorraad zit: tijd om te bestellen (Voorraad › Bestelvoorstel).",
                .InOrde = "Geen artikels onder minimum",
                .Laad = Async Function()
                            ' This service returns a count only, so the summary is a fixed text.
                            Dim aantal = Await _diensten.Voorraadbeheer.OnderMinimumAsync()
                            Return (aantal, If(aantal > 0, Vt("artikel(s) bijbestellen"), ""))
                        End Function,
                .Open = Lijst("Voorraad", 1)},
            New Taak With {.Titel = "Bestelwagens aan te vullen", .MenuId = 54, .Kleur = "#E3A21A",
                .Uitleg = "Bestelwagens met artikels onder hun minimum (Voorraad › Bestelwagens).",
                .InOrde = "Bestelwagens in orde",
                .Laad = Async Function()
                            ' Only vans with something to top up count. The first three are named
                            ' with their top-up figure, with no ellipsis for more.
                            Dim wagens = (Await _diensten.VoorraadProject.BestelwagensAsync).Where(Function(w) w.Aanvullen > 0).ToList
                            Return (wagens.Count, If(wagens.Count > 0, String.Join(", ", wagens.Take(3).Select(Function(w) $"{w.Naam} ({w.Aanvullen})")), ""))
                        End Function,
                .Open = Sub() TryCast(_diensten.ToonModule?.Invoke("Voorraad"), VoorraadView)?.ToonBestelwagens()},
            New Taak With {.Titel = "Personeel: keuring of uit dienst", .MenuId = 42,
                .Uitleg = "Actieve werknemers waarvan de medische keuring verlopen is of binnen 30 dagen verloopt, of die binnen 30 dagen uit dienst gaan.",
                .InOrde = "Geen keuringen of uitdiensttredingen",
                .Laad = Async Function()
                            ' The filter selects the employees, and the first three names are
                            ' shown, followed by "…" when there are more.
                            Dim werknemers = Await _diensten.Personeel.ZoekAsync("", WerknemerFilter.KeuringOfUitdienst)
                            Return (werknemers.Count, If(werknemers.Count > 0, String.Join(", ", werknemers.Take(3).Select(Function(x) x.Naam)) & If(werknemers.Count > 3, "…", ""), ""))
                        End Function,
                .Open = Lijst("Personeel", 3)},
            New Taak With {.Titel = "Vervallen verkoopfacturen", .MenuId = 14, .Kleur = "#B8C0CA",
                .Uitleg = "Facturen waarvan de vervaldag voorbij is en die nog niet betaald zijn.",
                .InOrde = "Geen vervallen facturen",
                .Laad = Async Function()
                            Dim o As Documenten.FactuurOverzicht = Await _diensten.Facturen.OverzichtAsync
                            Return Bedrag(o.VervallenAantal, o.VervallenBedrag, Vt(" nog te ontvangen"))
                        End Function,
                .Open = Lijst("Facturen", 2)},
            New Taak With {.Titel = "Peppol: fouten", .MenuId = 14, .Kleur = "#D64545",
                .Uitleg = "Facturen die via Peppol vertrokken maar geweigerd of fout gelopen zijn.",
                .InOrde = "Geen Peppol-fouten",
                .Laad = Async Function()
                            ' Capped at 500 rows. The count is the number returned.
                            Dim fouten = Await _diensten.Facturen.ZoekAsync("", FactuurFilter.PeppolFout, 500, Nothing, Nothing)
                            Return (fouten.Count, If(fouten.Count > 0, "opnieuw versturen of nakijken", ""))
                        End Function,
                .Open = Lijst("Facturen", 5)},
            New Taak With {.Titel = "Vervallen aankoopfacturen", .MenuId = 79, .Kleur = "#B8C0CA",
                .Uitleg = "Aankoopfacturen waarvan de vervaldag voorbij is en die nog niet betaald zijn (enkel als de betalingen bijgehouden worden).",
                .InOrde = "Geen vervallen aankoopfacturen",
                .Laad = Async Function()
                            Dim o As Aankoop.AankoopOverzicht = Await _diensten.Aankoopfacturen.OverzichtAsync
                            ' When payments are not tracked, the count is 0, so this task always
                            ' shows as "In orde" instead of a figure.
                            If Not o.BetalingBijgehouden Then Return (0, "")
                            Return Bedrag(o.VervallenAantal, o.Vervallen, " te betalen")
                        End Function,
                .Open = Lijst("Aankoopfacturen", 1)},
            New Taak With {.Titel = "Onderhoud te factureren", .MenuId = 74, .Kleur = "#E3A21A",
                .Uitleg = "Geplande facturen van onderhoudscontracten tot vandaag die nog niet gefactureerd zijn.",
                .InOrde = "Geen onderhoudsfacturen te maken",
                .Laad = Async Function()
                            ' This task and the next call OverzichtAsync separately, each reading
                            ' a different field of its result.
                            Dim o As Onderhoud.OnderhoudOverzicht = Await _diensten.Onderhoud.OverzichtAsync
                            Return Bedrag(o.TeFactureren, o.TeFacturerenBedrag, " excl. btw")
                        End Function,
                .Open = Sub() TryCast(_diensten.ToonModule?.Invoke("Onderhoud"), OnderhoudView)?.ToonTab(1)},
            New Taak With {.Titel = "Vervallen onderhoudsbeurten", .MenuId = 74, .Kleur = "#D64545",
                .Uitleg = "Onderhoudsbeurten van actieve contracten met een datum in het verleden en nog zonder werkbon.",
                .InOrde = "Geen vervallen onderhoudsbeurten",
                .Laad = Async Function()
                            Dim o As Onderhoud.OnderhoudOverzicht = Await _diensten.Onderhoud.OverzichtAsync
                            Return (o.VervallenBeurten, If(o.VervallenBeurten > 0, "nog in te plannen", ""))
                        End Function,
                .Open = Sub() TryCast(_diensten.ToonModule?.Invoke("Onderhoud"), OnderhoudView)?.ToonTab(2)}
        }
        ' Hubspot tasks are only added when a Hubspot service is configured. They go right after
        ' "Offertes op te volgen".
        If _diensten.Hubspot IsNot Nothing Then
            l.InsertRange(l.FindIndex(Function(x) x.Titel = "Offertes op te volgen") + 1, HubspotTaken())
        End If
        If _diensten.KboActief Then
            ' Inserted at the same position as the Hubspot tasks, so when both are present the
            ' prospect task ends up in front of the Hubspot block. Example: with "Offertes op te
            ' volgen" at index 9, the Hubspot tasks first take 10 to 12, and then the prospect
            ' task takes 10 and shifts them to 11 to 13.
            l.Insert(l.FindIndex(Function(x) x.Titel = "Offertes op te volgen") + 1, ProspectenTaak())
        End If
        ' Permission filter. Tasks the user may not see are never loaded.
        Dim zichtbaar = l.Where(Function(x) _diensten.Mag(x.MenuId, x.Nodig)).ToList
        Dim login As String = If(_diensten.Gebruiker?.Login, "")
        ' Added after filtering and at the front, so it is shown regardless of permission. Its
        ' empty InOrde makes it disappear entirely when its count is 0.
        zichtbaar.Insert(0, New Taak With {.Titel = "Taken van automatisaties", .Kleur = "#0A72C2",
              .Uitleg = "Taken die een automatisatie voor jou maakte, bv. ""werkbon afgewerkt: factureren"". Vink ze af als ze gedaan zijn.",
              .InOrde = "",
              .Laad = Async Function()
                          ' Loaded for the current login, or for "" when there is no user. The
                          ' first task's text becomes the summary.
                          Dim t = Await _diensten.Automatisatie.TakenAsync(login)
                          Return (t.Count, If(t.Count > 0, t.First.Tekst, ""))
                      End Function,
              .Open = Sub()
                          _diensten.Ga(New TakenView(_diensten))
                      End Sub})
        ' Inserted at position 0 after the automation task, so "Mijn taken" comes first on the
        ' page.
        If _diensten.Mag(93, Toegang.Lezen) Then
            zichtbaar.Insert(0, New Taak With {.Titel = "Mijn taken", .Kleur = "#D64545", .MenuId = 93,
                .Uitleg = "Open taken (tickets) voor jou: jij bent de interne bestemmeling of medewerker 1/2. De te late tellen eerst.",
                .InOrde = "Geen open taken voor jou",
                .Laad = Async Function()
                            Dim t = Await _diensten.Taken.MijnAantalAsync(_diensten.Gebruiker.Id, _diensten.Gebruiker.Naam)
                            ' Item1 is the count, Item2 the number that are late, and Item3 the
                            ' trailing text. Example: (4, 1, "x") gives "1 te laat · x", and (0,
                            ' …) gives an empty summary.
                            Return (t.Item1, If(t.Item1 = 0, "", If(t.Item2 > 0, $"{t.Item2} te laat · ", "") & t.Item3))
                        End Function,
                .Open = Sub() _diensten.ToonModule?.Invoke("Taken")})
        End If
        ' Appended last and without a permission check. Its empty InOrde hides it completely when
        ' there is nothing to review.
        zichtbaar.Add(New Taak With {.Titel = "Nieuwe wensen te beoordelen", .Kleur = "#0A72C2",
                .Uitleg = "Wensen die klanten indienden en die je nog niet beoordeelde: publiceren, plannen of met een reden niet aanvaarden.",
                .InOrde = "",
                .Laad = Async Function()
                            ' Errors are swallowed and reported as 0, so this task never shows an
                            ' error tile and simply vanishes.
                            Try
                                Dim aantal = Await _diensten.Wensen.TeBeoordelenAsync()
                                Return (aantal, If(aantal > 0, Vt("nog niet zichtbaar voor andere klanten"), ""))
                            Catch
                                Return (0, "")
                            End Try
                        End Function,
                .Open = Sub() TryCast(_diensten.ToonModule?.Invoke("Wensen"), WensenView)?.ToonTab("beoordelen")})
        Return zichtbaar
    End Function

    ''' <summary>
    ''' Task for KBO prospects to call. It is only added by MaakTaken when KboActief is set.
    ''' </summary>
    Private Function ProspectenTaak() As Taak
        Return New Taak With {.Titel = "Prospecten te bellen", .MenuId = 11, .Kleur = "#0A72C2",
            .Uitleg = "Prospecten uit de KBO met een opvolgdatum tot vandaag (terugbellen, afspraak, …), van jou of nog van niemand. Klik om de lijst te openen.",
            .InOrde = "Geen prospecten te bellen",
            .Laad = Async Function()
                        ' The service returns the count and the summary text as a pair, and both
                        ' are passed through unchanged.
                        Dim teBellen = Await _diensten.Kbo.TeBellenAsync()
                        Return (teBellen.Item1, teBellen.Item2)
                    End Function,
            .Open = Sub() TryCast(_diensten.ToonModule?.Invoke("Kbo"), KboView)?.ToonOpvolging("vandaag")}
    End Function

    ''' <summary>
    ''' Three Hubspot tiles. Each one resolves the user's owner ID separately, and an empty owner ID
    ''' gives count 0, so the tile lands under "In orde" instead of failing.
    ''' </summary>
    Private Function HubspotTaken() As List(Of Taak)
        'het bedrijf van de laatst geladen takenlijst
        Dim bedrijfUrl As String = ""
        ' bedrijfUrl is a local shared by the first task's Laad and Open lambdas. Laad stores the
        ' URL and Open reads it. It stays "" until a load succeeds, and a new variable exists per
        ' MaakTaken call, so each refresh starts empty.
        Return New List(Of Taak) From {
            New Taak With {.Titel = "Mijn HubSpot-taken", .MenuId = 11, .Kleur = "#0A72C2",
                .Uitleg = "Je open taken in HubSpot (bellen, mailen, to-do) met een vervaldag tot vandaag. Klik om je takenlijst in HubSpot te openen.",
                .InOrde = "Geen HubSpot-taken voor vandaag",
                .Laad = Async Function()
                            Dim eigenaar As String = Await OpenDealsView.MijnEigenaarAsync(_diensten)
                            If eigenaar = "" Then Return (0, "")
                            Dim resultaat As Relaties.HubspotTaken = Await _diensten.Hubspot.MijnTakenAsync(eigenaar)
                            ' Any message from the service is turned into an exception, which Laad
                            ' shows as an error tile.
                            If resultaat.Melding <> "" Then Throw New InvalidOperationException(resultaat.Melding)
                            bedrijfUrl = resultaat.BedrijfUrl
                            ' Due means a due date on or before today. Tasks without a due date
                            ' fall into the "later" remainder.
                            Dim teDoen As List(Of HubspotTaak) = resultaat.Taken.Where(Function(x) x.Vervaldag.HasValue AndAlso x.Vervaldag.Value.Date <= Date.Today).ToList
                            Dim later = resultaat.Taken.Count - teDoen.Count
                            Dim eerste As HubspotTaak = teDoen.FirstOrDefault
                            ' The summary describes the first due task as type, optional customer
                            ' and subject.
                            Dim onder As String = If(eerste Is Nothing, "", $"{eerste.Soort}{If(eerste.Klant <> "", " " & eerste.Klant, "")}: {eerste.Onderwerp}")
                            If teDoen.Any(Function(x) x.IsTeLaat) Then onder = $"{teDoen.Where(Function(x) x.IsTeLaat).Count} te laat · " & onder
                            ' Example: 5 tasks, 3 due, 1 of those late gives count 3 and "1 te
                            ' laat · <first due task> · nog 2 later". The later-count is only
                            ' appended when some task is due.
                            Return (teDoen.Count, onder & If(teDoen.Count > 0 AndAlso later > 0, $" · nog {later} later", ""))
                        End Function,
                .Open = Sub()
                            ' Does nothing until a load has stored a company URL.
                            If bedrijfUrl <> "" Then ContactLinks.Open(bedrijfUrl)
                        End Sub},
            New Taak With {.Titel = "Mijn deals op te volgen", .MenuId = 11, .Kleur = "#E3A21A",
                .Uitleg = "Jouw open deals in HubSpot met een sluitdatum binnen 14 dagen of hoogstens 30 dagen voorbij.",
                .InOrde = "Geen deals op te volgen",
                .Laad = Async Function()
                            Dim eigenaar As String = Await OpenDealsView.MijnEigenaarAsync(_diensten)
                            If eigenaar = "" Then Return (0, "")
                            Dim d As HubspotDeals = Await _diensten.Hubspot.OpenDealsAsync
                            ' A message only counts as an error when no deals came back at all.
                            ' Partial results with a message are still shown.
                            If d.Melding <> "" AndAlso d.Deals.Count = 0 Then Throw New InvalidOperationException(d.Melding)
                            ' Keeps only deals owned by this user. The follow-up count, overdue
                            ' count and total come from this subset.
                            Dim mijn = (From x In d.Deals Where x.EigenaarId = eigenaar).ToList
                            Dim teVolgen = mijn.Where(Function(x) x.IsOpTeVolgen).ToList
                            Dim teLaat = (From x In teVolgen Where x.IsTeLaat).Count
                            ' "Vergeten" is counted over all of the user's open deals, not just
                            ' those needing follow-up.
                            Dim vergeten = (From x In mijn Where x.IsVergeten).Count
                            ' Deals without an amount add 0 to the total.
                            Return (teVolgen.Count, If(teVolgen.Count > 0, Fmt.Euro(teVolgen.Sum(Function(x) x.Bedrag.GetValueOrDefault)) & If(teLaat > 0, $" · {teLaat} voorbij de sluitdatum", "") & If(vergeten > 0, $" · {vergeten} vergeten?", ""), ""))
                        End Function,
                .Open = Sub()
                            _diensten.ToonModule?.Invoke("OpenDeals")
                            _diensten.Ga(New OpenDealsView(_diensten, True, "Op te volgen"))
                        End Sub},
            New Taak With {.Titel = "Mijn open tickets", .MenuId = 11, .Kleur = "#D64545",
                .Uitleg = "Tickets in HubSpot die aan jou toegewezen zijn en nog niet afgewerkt.",
                .InOrde = "Geen open tickets voor jou",
                .Laad = Async Function()
                            Dim eigenaar As String = Await OpenDealsView.MijnEigenaarAsync(_diensten)
                            If eigenaar = "" Then Return (0, "")
                            Dim t As HubspotTickets = Await _diensten.Hubspot.OpenTicketsAsync
                            ' Same rule as for deals: the message is only fatal when the ticket
                            ' list is empty.
                            If t.Melding <> "" AndAlso t.Tickets.Count = 0 Then Throw New InvalidOperationException(t.Melding)
                            Dim mijn = (From x In t.Tickets Where x.EigenaarId = eigenaar).ToList
                            Dim eersteTicket As HubspotTicket = mijn.FirstOrDefault
                            ' The "laatst" summary uses the first of the user's tickets in the
                            ' order the service returned them, with the customer in parentheses
                            ' when known.
                            Return (mijn.Count, If(eersteTicket Is Nothing, "", $"laatst: {eersteTicket.Onderwerp}{If(eersteTicket.Klant <> "", " (" & eersteTicket.Klant & ")", "")}"))
                        End Function,
                .Open = Sub()
                            _diensten.ToonModule?.Invoke("OpenTickets")
                            _diensten.Ga(New OpenTicketsView(_diensten, True))
                        End Sub}
        }
    End Function

    ''' <summary>
    ''' Starts a fresh load round. It rebuilds the task list, draws every tile in its loading state,
    ''' then queues each load function separately so that one slow or failing tile does not hold
    ''' back the others.
    ''' </summary>
    Private Sub Laad()
        _taken = MaakTaken()
        _status.Text = "Laden…"
        Toon()
        For Each tk In _taken
            ' Captures the list this round belongs to. After another refresh, _taken points
            ' elsewhere, and this round's late results only update their own objects without
            ' redrawing.
            Dim teLaden = _taken
            Dim t = tk
            ' Posting runs every load on the UI thread, so the Taak updates and the Toon call
            ' below never run concurrently with each other.
            Dispatcher.UIThread.Post(
                Async Sub()
                    Dim klok = Global.System.Diagnostics.Stopwatch.StartNew
                    Try
                        ' Only the successful path records Duur. A failed load keeps Duur at 0.
                        Dim x = Await t.Laad.Invoke()
                        t.Duur = klok.ElapsedMilliseconds
                        t.Aantal = x.Aantal
                        t.Onder = x.Onder
                    Catch ex As Exception
                        ' Setting 0 ends the loading state. The Fout text then puts the task in
                        ' "Te doen" as an error tile.
                        t.Aantal = 0
                        t.Fout = ex.Message
                    End Try
                    ' Every completed load redraws all tiles. That is what moves a tile from "…"
                    ' to its number or to "In orde".
                    If teLaden Is _taken Then Toon()
                End Sub)
        Next
    End Sub

    ''' <summary>
    ''' Rebuilds both sections from scratch out of the current _taken. It is called once per Laad
    ''' and again after every single load completes.
    ''' </summary>
    Private Sub Toon()
        _teDoen.Children.Clear()
        _inOrde.Children.Clear()
        ' Tasks still at -1 are the loads still outstanding.
        Dim teTellen = _taken.Where(Function(x) x.Aantal < 0).Count
        ' Loading (-1), positive counts and failed loads all get a tile. Only a clean 0 is left
        ' out.
        For Each tk In _taken.Where(Function(x) x.Aantal <> 0 OrElse x.Fout <> "")
            _teDoen.Children.Add(Tegel(tk))
        Next
        ' A clean 0 becomes a check-mark line, unless the task has no InOrde text, in which case
        ' it is not shown at all.
        For Each tk In _taken.Where(Function(x) x.Aantal = 0 AndAlso x.Fout = "" AndAlso x.InOrde <> "")
            _inOrde.Children.Add(InOrdeRegel(tk))
        Next
        _inOrdeKop.IsVisible = _inOrde.Children.Count > 0
        ' The status line shows while counts are still loading, or when no tile is left at all,
        ' which gives the all-clear message.
        _status.IsVisible = teTellen > 0 OrElse _teDoen.Children.Count = 0
        ' Runs each time a redraw finds nothing still loading, which includes after a manual
        ' refresh.
        If teTellen = 0 Then
            'wijst de start zijn vertraging, zodat we zien waar de tijd naartoe verdween
            Opstartlog.Punt("traagste tegels: " & String.Join(", ", _taken.OrderByDescending(Function(x) x.Duur).Take(4).Select(Function(x) $"{x.Titel} {x.Duur}")))
            Opstartlog.Klaar(Instellingen.Huidig.Database)
        End If
        ' Example: 3 loads outstanding gives "Nog 3 telling(en) aan het laden…".
        _status.Text = If(teTellen > 0, VtF($"Nog {teTellen} telling(en) aan het laden…"), "Niets dat op je wacht. Alles is in orde!")
        _status.Margin = New Thickness(0, 0, 0, 8)

        'bij de start: meteen de tegel openen waarvan de titel met de opgegeven tekst begint
        Dim klik = Environment.GetEnvironmentVariable("TALTENIX_START_KLIK") & ""
        ' Only acts once everything has loaded, the environment variable is set, and
        ' Program.Schermafdruk is non-empty.
        If teTellen = 0 AndAlso klik <> "" AndAlso Program.Schermafdruk <> "" Then
            ' Clearing the variable makes the automatic click happen once per process, even though
            ' Toon runs again after every refresh.
            Environment.SetEnvironmentVariable("TALTENIX_START_KLIK", Nothing)
            ' Opens the first task whose title starts with the given text, ignoring case. If
            ' nothing matches, nothing happens.
            _taken.FirstOrDefault(Function(x) x.Titel.StartsWith(klik, StringComparison.OrdinalIgnoreCase))?.Open?.Invoke()
        End If
    End Sub

    ''' <summary>
    ''' Builds one clickable tile. The button only wraps the card so that the whole card reacts to
    ''' clicks.
    ''' </summary>
    Private Function Tegel(tk As Taak) As Control
        'nog aan het laden of niet gelukt: geen getal, maar … of !
        Dim laden = tk.Aantal < 0
        ' The number is formatted with group separators. "…" is shown while loading, and "!" when
        ' the load failed.
        Dim getal = If(laden, "…", If(tk.Fout <> "", "!", tk.Aantal.ToString("N0")))
        ' While loading, the tile uses the grey accent instead of the task's colour. On failure,
        ' the error message replaces the summary.
        Dim kader = Kaart.KpiCard(tk.Titel, getal, If(laden, "laden…", If(tk.Fout <> "", "Laden lukte niet: " & tk.Fout, tk.Onder)),
                tk.Uitleg, "#5F6773", If(laden, "#B8C0CA", tk.Kleur))
        ' Loading or failed tiles are disabled, so Open can only run on a tile that has a count.
        Dim k As New Button With {.Content = kader, .Padding = New Thickness(0),
            .Background = Brushes.Transparent, .HorizontalAlignment = HorizontalAlignment.Left,
            .HorizontalContentAlignment = HorizontalAlignment.Left, .VerticalAlignment = VerticalAlignment.Top,
            .VerticalContentAlignment = VerticalAlignment.Top,
            .BorderThickness = New Thickness(0), .IsEnabled = Not laden AndAlso tk.Fout = "", .Cursor = New Cursor(StandardCursorType.Hand)}
        k.Classes.Add("Tegel")
        ToolTip.SetTip(k, "Klik om de lijst te openen.")
        ' The handler captures this Taak, and any click runs its Open action.
        AddHandler k.Click, Sub(s, e) tk.Open?.Invoke()
        Return k
    End Function

    ''' <summary>
    ''' Builds a small rounded pill with a check mark and the task's InOrde text. It is not
    ''' clickable.
    ''' </summary>
    Private Function InOrdeRegel(tk As Taak) As Control
        Dim p As New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 6}
        p.Children.Add(New TextBlock With {.Text = "✓", .Foreground = Thema.Borstel("#2F855A"), .FontWeight = FontWeight.SemiBold})
        p.Children.Add(New TextBlock With {.Text = tk.InOrde, .Foreground = Thema.Borstel("#4A5568")})
        Return New Border With {.Child = p, .Background = Thema.Borstel("#EEF6F0"), .CornerRadius = New CornerRadius(14),
            .Padding = New Thickness(12, 5), .Margin = New Thickness(0, 0, 8, 8)}
    End Function
End Class
