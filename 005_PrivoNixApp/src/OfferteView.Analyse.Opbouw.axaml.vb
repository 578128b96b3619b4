Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Controls.Primitives
Imports Avalonia.Layout
Imports Avalonia.Media
Imports Avalonia.Threading

Partial Public Class OfferteView
    Inherits UserControl

    ''' <summary>
    ''' De analyse van deze offerte — enkel wat meetelt, rekenend terwijl je
    ''' werkt. Boven staat alvast het algemene beeld: de grote cijfers, de
    ''' winst, en waar de offerte af wijkt van de standaardprijs. Daaronder
    ''' kan per onderdeel worden doorgekeken — per soort, per titel, per
    ''' artikelgroep. Dat doorkijken gebeurt in het eigen venster, zodat je
    ''' de offerte intussen niet verliest.
    ''' </summary>
    Partial Private Class Analyse
        Inherits Window

        ' Welke titelknopen zijn open geklapt — onthouden over een herbouw
        ' heen, zodat een aanpassing geen dichtgeklapt scherm geeft.
        ' De drempel waar de marge voor het eerst als laag wordt gezien.

        Private Sub Bouw()
            ' The threshold is read again on every rebuild, so a changed setting applies on
            ' the next refresh.
            _drempel = Werkbladkolommen.Lees().MargeDrempel

            ' Al het meetellende werk ophalen; geteld naar titel en soort in
            ' een enkele doorgang.
            Dim posten As New List(Of (Rij As OfferteRij, C As Cijfers))()
            Dim totaal As Cijfers = Nothing
            ' totaal and posten are handed to Boom here. Every figure below reads from them
            ' after this call.
            Dim knopen = Boom(totaal, posten)

            ' Waar de inhoud nu staat — zodat de doorkijk na een herbouw
            ' nergens heen springt.
            Dim pos = TryCast(Content, ScrollViewer)?.Offset

            ' Bouw runs again on every open/close click, so the old content is removed first
            ' to avoid stacking copies.
            _inhoud.Children.Clear()

            ' — kop —
            Dim kop As New StackPanel() With {.Spacing = 2}
            kop.Children.Add(Kaart.CreateTextBlock(VtF($"Analyse van offerte {_scherm._offerte.Id}"), "PageTitle"))
            Dim ondertitel = Kaart.CreateTextBlock(VtF($"{_scherm._offerte.Klant} · enkel wat meetelt (geen varianten of niet goedgekeurde posten) · rekent mee terwijl je werkt · klik op een titel om open te klappen, op een post om ze in de offerte te kiezen"), "PageSubtitle")
            ondertitel.TextWrapping = TextWrapping.Wrap
            kop.Children.Add(ondertitel)
            _inhoud.Children.Add(kop)

            ' — het grote overzicht —
            Dim tegels As New UniformGrid With {.Rows = 1}
            ' This is the profit on labour alone. Material, equipment and subcontracting are
            ' left out.
            Dim arbWinst = totaal.VerkoopArb - totaal.KostArb
            tegels.Children.Add(Tegel("Verkoop", Fmt.Euro(totaal.Verkoop),
                                      VtF($"{totaal.Posten} posten"), "#0A72C2"))
            tegels.Children.Add(Tegel("Kost", Fmt.Euro(totaal.Kost),
                                      "alle soorten samen", "#E3A21A"))
            tegels.Children.Add(Tegel("Winst", Fmt.Euro(totaal.Winst),
                                      If(totaal.Marge IsNot Nothing,
                                         Fmt.Pct(totaal.Marge, 1) & Vt(" marge"), ""),
                                      If(IsLaag(totaal.Marge, totaal.Winst), "#D64545", "#81C019")))
            ' Hours are formatted in the current culture with at most one decimal. In a Dutch
            ' culture, 1234.56 shows as "1.234,6".
            tegels.Children.Add(Tegel("Uren", totaal.Uren.ToString("#,##0.#", Globalization.CultureInfo.CurrentCulture),
                                      If(totaal.Uren > 0, VtF($"{Fmt.Euro(totaal.KostArb)} arbeidskost"), ""), "#B8C0CA"))
            ' The per-hour tiles appear only when there are hours, which keeps every division
            ' below off zero.
            If totaal.Uren > 0 Then
                ' Sales per hour is labour sales divided by hours. For example, 4,500 over 100
                ' hours gives 45 per hour.
                tegels.Children.Add(Tegel("Verkocht per uur", Fmt.Prijs(totaal.VerkoopArb / totaal.Uren),
                                          VtF($"kost {Fmt.Prijs(totaal.KostArb / totaal.Uren)} per uur"), "#B8C0CA"))
                ' Hoeveel er aan de arbeid zelf verdient wordt; de materiaal-,
                ' materieel- en OA-winst vindt ge in de soortentabel.
                tegels.Children.Add(Tegel("Winst per uur (arbeid)", Fmt.Prijs(arbWinst / totaal.Uren),
                                          If(totaal.VerkoopArb <> 0, Fmt.Pct(arbWinst / totaal.VerkoopArb * 100, 1) & Vt(" marge op arbeid"), ""),
                                          If(arbWinst < 0, "#D64545", "#81C019")))
                ' De winst door de uren: wat er per uur overblijft, alle
                ' soorten bij elkaar. Negatief wanneer de offerte verlies
                ' draait.
                tegels.Children.Add(Tegel("Totale winst per uur", Fmt.Prijs(totaal.Winst / totaal.Uren),
                                          "alle winst gedeeld door de uren", "#B8C0CA"))
            End If
            ' Each tile gets a right margin so the tiles in the single-row grid do not touch.
            For Each ch In tegels.Children.OfType(Of Control)()
                ch.Margin = New Thickness(0, 0, 10, 0)
            Next
            _inhoud.Children.Add(tegels)

            ' De wat-als: wat de offerte opbrengt wanneer de opslag per soort
            ' anders wordt gelegd.
            _inhoud.Children.Add(Kaartje("Wat als… de opslag anders is", WatAlsVak(totaal)))

            ' — overzicht per soort (met uitleg) en naast de marge per soort
            ' de winst per soort als balken. Een soort zonder inhoud blijft
            ' achterwege.
            Dim alleSoorten As (Naam As String, V As Double, K As Double)() =
                {("Materiaal", totaal.VerkoopMat, totaal.KostMat),
                 ("Arbeid", totaal.VerkoopArb, totaal.KostArb),
                 ("Materieel", totaal.VerkoopMatl, totaal.KostMatl),
                 ("Onderaanneming", totaal.VerkoopOa, totaal.KostOa),
                 ("Extra (diversen)", totaal.Extra, totaal.Extra)
                }
            ' A type where both sales and cost are zero is dropped. Extra has equal sales and
            ' cost, so it always adds zero profit.
            Dim soorten As List(Of (Naam As String, V As Double, K As Double)) =
                alleSoorten.Where(Function(s) s.V <> 0 OrElse s.K <> 0).ToList()

            ' The margin table gets three fifths of the width and the profit bars get two
            ' fifths.
            Dim naast As New Grid With {.ColumnDefinitions = New ColumnDefinitions("3*,2*")}
            Dim marge = Kaartje("Marge per soort", SoortTabel(soorten, totaal.Verkoop))
            Dim winst = Kaartje("Winst per soort", WinstBalken(soorten))
            ' The left margin separates the profit bars from the margin table next to them.
            winst.Margin = New Thickness(14, 0, 0, 0)
            naast.Children.Add(marge)
            Grid.SetColumn(winst, 1)
            naast.Children.Add(winst)
            _inhoud.Children.Add(naast)

            ' — de marge per artikelgroep —
            ' Welke artikelgroepen het best lopen, en welke niet.
            _inhoud.Children.Add(Kaartje("Marge per artikelgroep", GroepTabel(posten, totaal.Verkoop)))

            ' — de doorkijk per titel, ingeklapt —
            ' Het overzicht boven vertelt de grote lijn; hier kan per titel
            ' open gedoken worden, net zo diep als de offerte gaat.
            Dim per As New StackPanel() With {.Spacing = 0}
            Dim knoppen As New StackPanel() With {.Orientation = Orientation.Horizontal, .Spacing = 8}
            knoppen.Margin = New Thickness(0, 0, 0, 8)
            Dim allesOpen = New Button() With {.Content = "Alles openklappen"}
            allesOpen.Classes.Add("Secondary")
            AddHandler allesOpen.Click, Sub(s, e)
                                          ' Only titles and rows whose Titel is "S" can be
                                          ' opened, so only their keys go into the open set.
                                          For Each r In _scherm._rijen.Where(Function(k) k.Lijn.IsTitel OrElse k.Lijn.Titel = "S")
                                              ' The open state is stored by key rather than by
                                              ' control, so it survives the rebuild that follows.
                                              _open.Add(Sleutel(r))
                                          Next
                                          Bouw()
                                      End Sub
            Dim allesDicht = New Button() With {.Content = "Alles dichtklappen"}
            allesDicht.Classes.Add("Secondary")
            AddHandler allesDicht.Click, Sub(s, e)
                                         ' Emptying the set closes every node at the next
                                         ' rebuild.
                                         _open.Clear()
                                         Bouw()
                                     End Sub
            knoppen.Children.Add(allesOpen)
            knoppen.Children.Add(allesDicht)
            per.Children.Add(knoppen)
            per.Children.Add(BoomKop())
            For Each k In knopen
                VoegBoomToe(per, k, totaal.Verkoop)
            Next
            _inhoud.Children.Add(Kaartje("Per titel", per))

            ' — onderaan: de aandacht en de grootste posten naast elkaar —
            Dim onder As New Grid With {.ColumnDefinitions = New ColumnDefinitions("*,*")}
            Dim aandacht = Kaartje("Vraagt aandacht", AandachtLijst(posten))
            Dim grootste = Kaartje("Grootste posten", GrootstePosten(posten, totaal.Verkoop))
            ' The right-hand card gets a left margin to keep a gap between the two columns.
            grootste.Margin = New Thickness(14, 0, 0, 0)
            onder.Children.Add(aandacht)
            Grid.SetColumn(grootste, 1)
            onder.Children.Add(grootste)
            _inhoud.Children.Add(onder)

            ' — de kostprijzen naast die uit de bibliotheek —
            _inhoud.Children.Add(Kaartje("Kostprijzen t.o.v. de bibliotheek", PrijzenVak()))

            ' — de vergelijking met een vorige versie —
            _inhoud.Children.Add(Kaartje("Vergelijken met een vorige versie", VersieVak()))

            ' Ook na een herbouw naar de zojuist geziene plek terug, zodat
            ' het venster niet wegspringt.
            If pos IsNot Nothing Then
                ' The restore is posted at Background priority so it runs after the rebuilt
                ' content has been laid out. Set straight away, the offset would be limited by
                ' content that has not been measured yet.
                Dispatcher.UIThread.Post(
                    Sub() DirectCast(Content, ScrollViewer).Offset = pos.Value,
                    DispatcherPriority.Background)
            End If
        End Sub

        ''' <summary>
        ''' Is deze marge te laag? Een verliesopdracht is dat altijd; anders
        ''' wanneer de ingestelde ondergrens wordt onderschreden. Stond de
        ''' drempel op nul, dan valt enkel verlies op.
        ''' </summary>
        Private Function IsLaag(ByVal marge As Double?, ByVal winst As Double) As Boolean
            ' Loss always counts as low, even when no margin can be computed. Otherwise the
            ' margin is low only when a threshold is set and the margin falls under it. With a
            ' threshold of 15, a margin of 12 is low and 18 is not. With a threshold of 0,
            ' only loss is flagged.
            Return winst < 0 OrElse (marge IsNot Nothing AndAlso _drempel > 0 AndAlso marge.Value < _drempel)
        End Function

        ''' <summary>
        ''' Een marge-blokje: in het rood zodra de marge te laag is, zodat
        ''' dat meteen in het oog springt.
        ''' </summary>
        Private Function MargeTekst(ByVal marge As Double?, ByVal winst As Double) As TextBlock
            ' Without a margin value, a dash is shown instead of a percentage.
            Dim t As New TextBlock() With {
                .Text = If(marge IsNot Nothing, Fmt.Pct(marge, 1), "—"),
                    .HorizontalAlignment = HorizontalAlignment.Right, .VerticalAlignment = VerticalAlignment.Center
            }
            ' A low margin is shown red and semibold, using the same rule as the profit tile
            ' at the top.
            If IsLaag(marge, winst) Then
                t.Foreground = Thema.Borstel("#C53030")
                t.FontWeight = FontWeight.SemiBold
            End If
            Return t
        End Function

        ''' <summary>Eén overzichtstegel met titel, groot getal en uitleg.</summary>
        Private Shared Function Tegel(ByVal titel As String, ByVal waarde As String,
                                      ByVal onder As String, ByVal kleur As String) As Control
            Dim stapel As New StackPanel() With {.Spacing = 2}
            stapel.Children.Add(New TextBlock() With {.Text = titel, .FontSize = 12,
                .Foreground = Thema.Borstel("#5F6773")})
            stapel.Children.Add(New TextBlock() With {.Text = waarde, .FontSize = 22,
                .FontWeight = FontWeight.SemiBold})
            stapel.Children.Add(New TextBlock() With {.Text = onder, .FontSize = 11,
                .Foreground = Thema.Borstel("#5F6773"), .TextWrapping = TextWrapping.Wrap})
            ' De kleurstreep links.
            Dim streep As New Border() With {.Width = 4, .Background = Thema.Borstel(kleur),
                .CornerRadius = New CornerRadius(2), .Margin = New Thickness(0, 0, 12, 0)}
            Dim rij As New DockPanel()
            DockPanel.SetDock(streep, Dock.Left)
            rij.Children.Add(streep)
            rij.Children.Add(stapel)
            ' The minimum width keeps a tile readable when many tiles share the single row.
            Dim kader As New Border() With {.Child = rij, .MinWidth = 150,
                .Padding = New Thickness(14, 12)}
            kader.Classes.Add("Card")
            Return kader
        End Function

        ''' <summary>
        ''' Een kaartje met een titel erop: de uitleg hoort bij het blokje.
        ''' </summary>
        Private Shared Function Kaartje(ByVal titel As String, ByVal inhoud As Control) As Border
            Dim stapel As New StackPanel() With {.Spacing = 10}
            stapel.Children.Add(Kaart.CreateTextBlock(titel, "SectionTitle"))
            stapel.Children.Add(inhoud)
            Dim kader As New Border() With {.Child = stapel, .Padding = New Thickness(16, 14)}
            kader.Classes.Add("Card")
            Return kader
        End Function

        ''' <summary>
        ''' Een kleine balk met het gevraagde deel ingekleurd — om in een
        ''' tabel in één oogopslag te laten zien hoe groot het deel van de
        ''' som is dat die rij inneemt.
        ''' </summary>
        Private Shared Function Balk(ByVal deel As Double, ByVal kleur As String,
                                     Optional ByVal hoogte As Double = 10) As Control
            ' The share is clamped to 0..1, so values outside that range give an empty or full
            ' bar. A share of 0.25 gives the columns "250*,750*".
            Dim p As Double = Math.Max(0, Math.Min(1, deel))
            Dim raster As New Grid With {.ColumnDefinitions =
                New ColumnDefinitions(String.Format(Globalization.CultureInfo.InvariantCulture, "{0}*,{1}*",
                    (p * 1000).ToString("0", Globalization.CultureInfo.InvariantCulture),
                    ((1 - p) * 1000).ToString("0", Globalization.CultureInfo.InvariantCulture))),
                .Height = hoogte, .VerticalAlignment = VerticalAlignment.Center
            }
            ' De rest ziet ge er ook in: een lege balk is anders niet te
            ' onderscheiden van wat er niet is.
            raster.Children.Add(New Border() With {.Background = Thema.Borstel("#EEF1F4"),
                .CornerRadius = New CornerRadius(hoogte / 2)})
            ' The grey background spans both columns so the unfilled rest stays visible. The
            ' coloured part sits only in column 0.
            Grid.SetColumnSpan(raster.Children(0), 2)
            ' When nothing is filled, no coloured border is added, so only the background
            ' shows.
            If p > 0 Then
                raster.Children.Add(New Border() With {.Background = Thema.Borstel(kleur),
                    .CornerRadius = New CornerRadius(hoogte / 2)})
            End If
            Return raster
        End Function

        ''' <summary>Een cel in een tabel, op de juiste kolom geplaatst.</summary>
        Private Shared Function Cel(ByVal tekst As String, ByVal kolom As Integer,
                                    Optional ByVal rechts As Boolean = True,
                                    Optional ByVal vet As Boolean = False,
                                    Optional ByVal grijs As Boolean = False) As TextBlock
            ' Line breaks are turned into spaces so a cell stays on one line and the ellipsis
            ' trimming can apply. A null text becomes an empty cell.
            Dim t As New TextBlock() With {.Text = (If(tekst, "")).Replace(vbCr, " ").Replace(vbLf, " "),
                .VerticalAlignment = VerticalAlignment.Center,
                .TextTrimming = TextTrimming.CharacterEllipsis,
                .HorizontalAlignment = If(rechts, HorizontalAlignment.Right, HorizontalAlignment.Left),
                .Margin = New Thickness(6, 0)}
            If vet Then t.FontWeight = FontWeight.SemiBold
            If grijs Then t.Foreground = Thema.Borstel("#5F6773")
            Grid.SetColumn(t, kolom)
            Return t
        End Function

    End Class

End Class
