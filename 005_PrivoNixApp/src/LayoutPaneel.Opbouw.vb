' Builds the whole layout-settings panel once: a scrollable settings column 540 wide on the left
' and a live document preview on the right. Field controls that already exist on the class are
' arranged into titled cards with Projectoverzicht.Kaartje. Some cards and rows appear only when
' flags on _soort allow them or when _bedrijven holds more than one company. Edits reach Gewijzigd
' through handlers attached near the end. The preview reloads through Vernieuw when a document
' number is confirmed or picked from the recent list. When _mag is false, every edit control
' listed at the end is switched off.
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Input
Imports Avalonia.Layout
Imports Avalonia.Media
Imports PrivoNix.Documenten
Imports HS = PrivoNix.Afdrukken.Huisstijl

Partial Public Class LayoutPaneel
    Inherits UserControl

    ''' <summary>
    ''' Bouwt het paneel één keer: instellingen links, echt voorbeeld rechts.
    ''' </summary>
    Private Sub Bouw()
        ' logo kiezen of uitzetten
        Dim logoKies As New Button With {.Content = "Logo kiezen…"}
        logoKies.Classes.Add("Secondary")
        ' The handler is an Async Sub so it can await LogoKiezenAsync without blocking the UI
        ' thread while the choice is made.
        AddHandler logoKies.Click, Async Sub(s, e) Await LogoKiezenAsync()
        Dim logoWeg As New Button With {.Content = "Geen logo"}
        logoWeg.Classes.Add("Secondary")
        AddHandler logoWeg.Click, Sub(s, e)
                                      ' Removing the logo clears it on the style, refreshes the
                                      ' logo display through ToonLogo, and then reports the
                                      ' change, in that order.
                                      _stijl.Logo = Nothing
                                      ToonLogo()
                                      Gewijzigd()
                                  End Sub

        Dim logoRijen As New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 8}
        logoRijen.Children.Add(logoKies)
        logoRijen.Children.Add(logoWeg)
        ' The logo position selector sits on the same row as the two logo buttons.
        logoRijen.Children.Add(Ouder.Los(_logoPositie))

        Dim logoHoogteRij As New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 8}
        ' The height label is centred vertically so it lines up with the height control beside it.
        Dim logoHoogteLabel = Kaart.CreateTextBlock("Hoogte", "FieldLabel")
        logoHoogteLabel.VerticalAlignment = VerticalAlignment.Center
        logoHoogteRij.Children.Add(logoHoogteLabel)
        logoHoogteRij.Children.Add(_logoHoogte)
        Dim logoInhoud As New StackPanel With {.Spacing = 8}
        ' Card content order, top to bottom: the logo preview, the no-logo notice, the buttons
        ' with position, then the height row.
        logoInhoud.Children.Add(_logoBeeld)
        logoInhoud.Children.Add(Ouder.Los(_logoGeen))
        logoInhoud.Children.Add(logoRijen)
        logoInhoud.Children.Add(logoHoogteRij)

        ' kleur: een rij bolletjes + een eigen hex-waarde
        Dim kleurRij As New WrapPanel()
        ' Each entry in Kleuren becomes a clickable 26 by 26 swatch. Wrapping lets the swatches
        ' flow onto more lines when the column is too narrow.
        For Each kleur In Kleuren
            ' Each handler and tooltip gets its own copy of the colour string.
            Dim kleurVan = kleur
            Dim bolletje As New Border With {.Width = 26, .Height = 26,
                                             .Margin = New Thickness(0, 0, 6, 6),
                                             .Background = New SolidColorBrush(Color.Parse(kleurVan), 1),
                                             .CornerRadius = New CornerRadius(4),
                                             .Cursor = New Cursor(StandardCursorType.Hand)}
            ToolTip.SetTip(bolletje, kleurVan)
            AddHandler bolletje.PointerPressed, Sub(s, e)
                                                    ' A swatch only fills the hex field. The TextChanged
                                                    ' handler on _kleur, attached further down, then
                                                    ' reports the change, so a swatch click and typing a
                                                    ' value take the same path.
                                                    _kleur.Text = kleurVan
                                                End Sub
            kleurRij.Children.Add(bolletje)
        Next
        Dim kleurInhoud As New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 8}
        Dim kleurLabel = Kaart.CreateTextBlock("Eigen kleur", "FieldLabel")
        kleurLabel.VerticalAlignment = VerticalAlignment.Center
        kleurInhoud.Children.Add(kleurLabel)
        kleurInhoud.Children.Add(Ouder.Los(_kleur))
        ' The colour sample is placed right after the hex field it belongs to.
        kleurInhoud.Children.Add(Ouder.Los(_staal))

        Dim letterRij As New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 8}
        letterRij.Children.Add(Ouder.Los(_lettertype))
        letterRij.Children.Add(Ouder.Los(_grootte))

        Dim looksInhoud As New StackPanel With {.Spacing = 8}
        looksInhoud.Children.Add(kleurRij)
        looksInhoud.Children.Add(kleurInhoud)
        looksInhoud.Children.Add(letterRij)

        Dim kopTip = Kaart.CreateTextBlock("Vink aan wat bovenaan komt; met ↑ ↓ de volgorde. Een veld zonder waarde valt vanzelf weg.", "Muted")
        kopTip.TextWrapping = TextWrapping.Wrap
        Dim kopInhoud As New StackPanel With {.Spacing = 6}
        kopInhoud.Children.Add(kopTip)
        kopInhoud.Children.Add(Ouder.Los(_kopRijen))

        Dim kolomTip = Kaart.CreateTextBlock("Vink aan welke kolommen er komen, met ↑ ↓ de volgorde. Breedte in mm (0 = vanzelf); de omschrijving krijgt wat overblijft. Een eigen titel is optioneel en geldt per taal: kies de taal hieronder om hem te vertalen (niet vertaald = het gewone woord in de taal van het document).", "Muted")
        kolomTip.TextWrapping = TextWrapping.Wrap
        Dim kolomInhoud As New StackPanel With {.Spacing = 6}
        kolomInhoud.Children.Add(kolomTip)
        ' TaalRij adds a language selector for the column titles. _taalKolommen is filled and
        ' wired in the loop over both language boxes further down.
        kolomInhoud.Children.Add(TaalRij("Titels in", _taalKolommen))
        kolomInhoud.Children.Add(Ouder.Los(_kolRijen))

        Dim onderdeelInhoud As New StackPanel With {.Spacing = 6}
        onderdeelInhoud.Children.Add(Ouder.Los(_totalen))
        ' Each optional part is offered only when the document kind supports it: VAT table,
        ' payment code, or hours.
        If _soort.Btw Then onderdeelInhoud.Children.Add(Ouder.Los(_btwTabel))
        If _soort.Betaalcode Then onderdeelInhoud.Children.Add(Ouder.Los(_qr))
        If _soort.Uren Then onderdeelInhoud.Children.Add(Ouder.Los(_uren))
        onderdeelInhoud.Children.Add(Ouder.Los(_handtekening))
        onderdeelInhoud.Children.Add(Ouder.Los(_bedrijf))
        ' The price tip is added only when _soort.Totalen is false.
        If Not _soort.Totalen Then
            Dim prijsTip = Kaart.CreateTextBlock("Ook als de totalen aan staan: kiest iemand bij het afdrukken 'prijzen verbergen', dan vallen de prijzen en totalen weg.", "Muted")
            prijsTip.TextWrapping = TextWrapping.Wrap
            onderdeelInhoud.Children.Add(prijsTip)
        End If

        ' marges met instelwaarden, per ligging een eigen veld
        Dim margeRooster As New Grid With {.ColumnDefinitions = New ColumnDefinitions("Auto,Auto,24,Auto,Auto"), .RowDefinitions = New RowDefinitions("Auto,6,Auto")}
        ' The label goes in column kolom and its field in kolom + 1. So kolom 0 fills columns 0
        ' and 1, and kolom 3 fills columns 3 and 4, skipping the spacer at 2.
        Dim plaats = Sub(label As String, veld As Control, rij As Integer, kolom As Integer)
                         Dim l = Kaart.CreateTextBlock(label, "FieldLabel")
                         l.VerticalAlignment = VerticalAlignment.Center
                         Grid.SetColumn(l, kolom)
                         Grid.SetRow(l, rij)
                         margeRooster.Children.Add(l)
                         Grid.SetColumn(veld, kolom + 1)
                         Grid.SetRow(veld, rij)
                         margeRooster.Children.Add(veld)
                     End Sub
        ' Top and bottom share grid row 0. Left and right share row 2, because row 1 is the
        ' spacer.
        plaats("Boven", _margeBoven, 0, 0)
        plaats("Onder", _margeOnder, 0, 3)
        plaats("Links", _margeLinks, 2, 0)
        plaats("Rechts", _margeRechts, 2, 3)
        Dim bladTip = Kaart.CreateTextBlock("Marges in mm; 0 = die van het ontwerp. Onderaan blijft plaats nodig voor de voet met de bedrijfsgegevens.", "Muted")
        bladTip.TextWrapping = TextWrapping.Wrap
        Dim bladInhoud As New StackPanel With {.Spacing = 8}
        bladInhoud.Children.Add(margeRooster)
        bladInhoud.Children.Add(bladTip)

        ' de ontwerpen als kiesbare vormgevingen met uitleg
        Dim ontwerpInhoud As New StackPanel With {.Spacing = 6}
        ' Each design is a tuple. Item1 is the key stored in Tag and compared with "briefpapier",
        ' Item2 is the bold title, and Item3 is the explanation below it.
        For Each ontwerp In HS.Ontwerpen
            Dim vormInhoud As New StackPanel With {.Spacing = 0}
            vormInhoud.Children.Add(New TextBlock With {.Text = ontwerp.Item2, .FontWeight = FontWeight.SemiBold})
            Dim uitleg = Kaart.CreateTextBlock(ontwerp.Item3, "Muted")
            uitleg.TextWrapping = TextWrapping.Wrap
            vormInhoud.Children.Add(uitleg)
            ' The group name includes _soort.Sleutel, so each document kind gets its own radio
            ' group. The design key travels in Tag.
            Dim vorm As New RadioButton With {.GroupName = "ontwerp-" & _soort.Sleutel, .Content = vormInhoud, .Tag = ontwerp.Item1, .IsEnabled = _mag}
            ' The handler recomputes visibility from OntwerpKeuze() each time. It gives the same
            ' result whether it fires for the button being checked or for the one being unchecked.
            AddHandler vorm.IsCheckedChanged, Sub(s, e)
                                                  _briefpapierVak.IsVisible = (OntwerpKeuze() = "briefpapier")
                                                  Gewijzigd()
                                              End Sub
            _ontwerpen.Add(vorm)
            ontwerpInhoud.Children.Add(vorm)
            ' briefpapier krijgt onder zijn knop de invoer voor de afbeelding
            If ontwerp.Item1 = "briefpapier" Then
                ' The letterhead block is inserted right under its own radio button. It is still
                ' empty here and gets filled further down, which works because it is the same
                ' panel object.
                ontwerpInhoud.Children.Add(Ouder.Los(_briefpapierVak))
            End If
        Next

        ' briefpapier: de afbeelding en hoeveel er bovenaan/onderaan vrij blijft
        Dim briefpapierKies As New Button With {.Content = "Briefpapier kiezen…", .IsEnabled = _mag}
        briefpapierKies.Classes.Add("Secondary")
        ' Like the other edit buttons, this one starts disabled when _mag is false.
        AddHandler briefpapierKies.Click, AddressOf KiesBriefpapier_Click
        Dim briefpapierTip = Kaart.CreateTextBlock("Een afbeelding (PNG of JPG) van je volledige briefpapier, staand A4. Heb je het als PDF of Word: bewaar het als afbeelding (bv. met Knipprogramma of 'Exporteren als PNG').", "Muted")
        briefpapierTip.TextWrapping = TextWrapping.Wrap

        ' randRij gives both slider rows a label fixed at 150 wide, so the sliders and their mm
        ' labels line up under each other.
        Dim randRij = Function(label As String, sl As Slider, tekst As TextBlock) As Control
                          Dim rij As New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 8}
                          Dim rijLabel = Kaart.CreateTextBlock(label, "FieldLabel")
                          rijLabel.Width = 150
                          rijLabel.VerticalAlignment = VerticalAlignment.Center
                          tekst.VerticalAlignment = VerticalAlignment.Center
                          rij.Children.Add(rijLabel)
                          rij.Children.Add(sl)
                          rij.Children.Add(tekst)
                          Return rij
                      End Function
        _briefpapierVak.Children.Add(briefpapierTip)
        _briefpapierVak.Children.Add(_briefpapierBeeld)
        _briefpapierVak.Children.Add(Ouder.Los(_briefpapierGeen))
        _briefpapierVak.Children.Add(briefpapierKies)
        ' _bpBovenTekst and _bpOnderTekst show the slider values. They are refreshed by the slider
        ' handlers attached at the end.
        _briefpapierVak.Children.Add(randRij("Bovenaan vrijlaten", _bpBoven, _bpBovenTekst))
        _briefpapierVak.Children.Add(randRij("Onderaan vrijlaten", _bpOnder, _bpOnderTekst))

        Dim tekstInhoud As New StackPanel With {.Spacing = 6}
        tekstInhoud.Children.Add(TaalRij("Teksten in", _taalTeksten))
        _taalUitleg.TextWrapping = TextWrapping.Wrap
        tekstInhoud.Children.Add(Ouder.Los(_taalUitleg))
        ' The getter and setter read _tekstTaal each time they run, so after a language switch
        ' they read and write the text for the newly chosen language.
        tekstInhoud.Children.Add(TekstRij("Boven de lijnen", _aanhef, Function() _stijl.Tekst("aanhef", _tekstTaal), Sub(t) _stijl.ZetTekst("aanhef", _tekstTaal, t)))
        tekstInhoud.Children.Add(TekstRij("Onder de totalen", _slot, Function() _stijl.Tekst("slottekst", _tekstTaal), Sub(t) _stijl.ZetTekst("slottekst", _tekstTaal, t)))
        tekstInhoud.Children.Add(Kaart.CreateTextBlock("Onderaan elke pagina (gewone tekst)", "FieldLabel"))
        tekstInhoud.Children.Add(Ouder.Los(_voet))

        For Each box In {_taalKolommen, _taalTeksten}
            ' Each box gets its own list, and index 0 is selected before the handler is attached.
            ' That way the initial selection does not switch the language while the panel is
            ' still being built.  Both lists follow each other through WisselTekstTaal.
            box.ItemsSource = Documenttaal.Talen().Select(Function(x) x.Tekst).ToList()
            box.SelectedIndex = 0
            ' The language is passed 1-based: the first list entry, index 0, becomes 1. A cleared
            ' selection, index -1, would pass 0.
            AddHandler box.SelectionChanged, Sub(s, e) WisselTekstTaal(box.SelectedIndex + 1)
        Next

        ' The sentence about the fixed legal mentions is appended only for the invoice kind.
        ' Otherwise an empty string is appended.
        Dim veldTip = Kaart.CreateTextBlock(VertaalFuncties.Vt("In elke tekst mogen velden, bv. {{ klant.naam }} of {{ document.nummer }}.") & If(_soort.Sleutel = "factuur", VertaalFuncties.Vt(" De wettelijke vermeldingen (medecontractant, intracommunautair, 6 %) komen er vanzelf bij, uit de vaste teksten van TALTENIX."), ""), "Muted")
        veldTip.TextWrapping = TextWrapping.Wrap
        tekstInhoud.Children.Add(veldTip)

        ' The last part of the tip depends on the document kind: for invoices the company is the
        ' invoice's own; otherwise it is the company of the document's project.
        Dim bedrijfTip = Kaart.CreateTextBlock(VertaalFuncties.Vt("Elk bedrijf kan anders: zoals hierboven, altijd de eigen lay-out of altijd Crystal, en een eigen logo. ") & If(_soort.Sleutel = "factuur", VertaalFuncties.Vt("Het bedrijf is dat van de factuur."), VertaalFuncties.Vt("Het bedrijf is dat van het project van het document.")) & VertaalFuncties.Vt(" Een volledig eigen lay-out (andere kleur, kolommen, teksten, …) kies je bovenaan bij Facturatiebedrijf."), "Muted")
        bedrijfTip.TextWrapping = TextWrapping.Wrap
        Dim bedrijfInhoud As New StackPanel With {.Spacing = 8}
        bedrijfInhoud.Children.Add(bedrijfTip)
        bedrijfInhoud.Children.Add(Ouder.Los(_bedrijfRijen))
        ' The per-company card is always created and added to _bewerkVak, but it is shown only
        ' when there is more than one company.
        _bedrijfKaart = Projectoverzicht.Kaartje("Per facturatiebedrijf", "", bedrijfInhoud)
        _bedrijfKaart.IsVisible = _bedrijven.Count > 1

        ' meer dan één bedrijf: welke lay-out bewerk je nu?
        If _bedrijven.Count > 1 Then
            Dim bedrijfKiesRij As New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 8}
            Dim bedrijfKiesLabel = Kaart.CreateTextBlock("Lay-out voor", "FieldLabel")
            bedrijfKiesLabel.VerticalAlignment = VerticalAlignment.Center
            bedrijfKiesRij.Children.Add(bedrijfKiesLabel)
            bedrijfKiesRij.Children.Add(Ouder.Los(_bedrijfKeuze))
            ' The company list is filled before its SelectionChanged handler is attached, so
            ' filling it does not start the switch. Keep this order.
            VulBedrijfKeuze()
            AddHandler _bedrijfKeuze.SelectionChanged, AddressOf BedrijfKeuze_SelectionChanged
            ' The own-layout checkbox gets its handler in this branch only, so with a single
            ' company it never reacts.
            AddHandler _eigenVoorBedrijf.IsCheckedChanged, AddressOf EigenVoorBedrijf_Changed
            _bedrijfUitleg.TextWrapping = TextWrapping.Wrap
            Dim bedrijfKeuzeInhoud As New StackPanel With {.Spacing = 8}
            bedrijfKeuzeInhoud.Children.Add(bedrijfKiesRij)
            bedrijfKeuzeInhoud.Children.Add(Ouder.Los(_eigenVoorBedrijf))
            bedrijfKeuzeInhoud.Children.Add(Ouder.Los(_bedrijfUitleg))
            ' This card is added to the settings block itself, above _bewerkVak, so the company
            ' choice stays outside the editable area.
            _bedrijfKeuzeKaart = Projectoverzicht.Kaartje("Facturatiebedrijf", "Elk bedrijf kan de hoofdlay-out volgen of een volledig eigen lay-out krijgen.", bedrijfKeuzeInhoud)
        End If

        ' de BIC naast de IBAN: TALTENIX kent die velden niet
        Dim bicRij As New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 8}
        Dim bicLabel = Kaart.CreateTextBlock("BIC", "FieldLabel")
        bicLabel.VerticalAlignment = VerticalAlignment.Center
        bicRij.Children.Add(bicLabel)
        bicRij.Children.Add(Ouder.Los(_bic))
        ' The tooltip states the BIC belongs to account 1.
        ToolTip.SetTip(_bic, "De BIC van rekening 1; die komt naast de IBAN op het document. Leeg = geen BIC.")
        AddHandler _bic.TextChanged, Sub(s, e)
                                         ' A BIC edit sets the changed flag directly instead of
                                         ' calling Gewijzigd. Text set while _laden is true does
                                         ' not count as a user edit.
                                         If Not _laden Then _gewijzigd = True
                                     End Sub
        ' _gegevens only displays company data, which is edited elsewhere. Wrapping keeps long
        ' addresses inside the card.
        _gegevens.TextWrapping = TextWrapping.Wrap
        Dim gegevensTip = Kaart.CreateTextBlock("Naam, adres, btw-nummer, KBO, rekening en contact komen uit TALTENIX (Bedrijfsgegevens, of Bedrijfsgegevens facturatiebedrijven): wijzig ze daar. De BIC kent TALTENIX niet: vul ze hier in. Ze geldt voor deze rekening, op elke documentsoort.", "Muted")
        gegevensTip.TextWrapping = TextWrapping.Wrap
        Dim gegevensInhoud As New StackPanel With {.Spacing = 8}
        gegevensInhoud.Children.Add(Ouder.Los(_gegevens))
        gegevensInhoud.Children.Add(bicRij)
        gegevensInhoud.Children.Add(gegevensTip)
        ' The company data card is added to the settings block outside _bewerkVak, so it is placed
        ' apart from the layout cards.
        Dim gegevensKaart = Projectoverzicht.Kaartje("Gegevens van het bedrijf", "Wat er als afzender, onderaan en bij de betaalcode komt.", gegevensInhoud)

        ' het sjabloon: eigen tekst bewerken en de terugweg naar het standaard
        Dim sjabloonBewerk As New Button With {.Content = "Sjabloon bewerken…", .IsEnabled = _mag}
        sjabloonBewerk.Classes.Add("Secondary")
        AddHandler sjabloonBewerk.Click, AddressOf BewerkSjabloon_Click
        Dim sjabloonStandaard As New Button With {.Content = "Terug naar het standaardsjabloon", .IsEnabled = _mag}
        sjabloonStandaard.Classes.Add("Secondary")
        AddHandler sjabloonStandaard.Click, Sub(s, e)
                                                ' Clearing the template string is followed by
                                                ' ToonSjabloon, which refreshes the status text, and
                                                ' then by the change report.
                                                _stijl.Sjabloon = ""
                                                ToonSjabloon()
                                                Gewijzigd()
                                            End Sub
        Dim sjabloonRij As New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 8}
        sjabloonRij.Children.Add(sjabloonBewerk)
        sjabloonRij.Children.Add(sjabloonStandaard)
        Dim sjabloonTip = Kaart.CreateTextBlock("Voor wie verder wil: de hele lay-out als HTML met velden zoals {{ klant.naam }}, {{ for l in lijnen }} en {{ for k in kolommen }}. De keuzes hierboven blijven gelden waar het sjabloon ze gebruikt.", "Muted")
        sjabloonTip.TextWrapping = TextWrapping.Wrap
        Dim sjabloonInhoud As New StackPanel With {.Spacing = 8}
        sjabloonInhoud.Children.Add(sjabloonTip)
        sjabloonInhoud.Children.Add(sjabloonRij)
        ' _sjabloonToestand sits under the buttons. ToonSjabloon refreshes it after a reset.
        sjabloonInhoud.Children.Add(Ouder.Los(_sjabloonToestand))

        ' de knoppen onderaan
        Dim bewaar As New Button With {.Content = "Bewaren", .IsEnabled = _mag}
        bewaar.Classes.Add("Primary")
        ' Saving goes through Bewaar_Click. The button is disabled without edit rights, but the
        ' version list stays usable.
        AddHandler bewaar.Click, AddressOf Bewaar_Click

        Dim vorig As New Button With {.Content = "Vorige versies…"}
        vorig.Classes.Add("Secondary")
        AddHandler vorig.Click, AddressOf Versies_Click

        ' Restoring the defaults needs edit rights. Viewing earlier versions needs none.
        Dim standaard As New Button With {.Content = "Standaard herstellen", .IsEnabled = _mag}
        standaard.Classes.Add("Ghost")
        ToolTip.SetTip(standaard, "Kop, kolommen, onderdelen, marges, ontwerp, kleur en letters terug zoals standaard. Logo, briefpapier en teksten blijven.")
        AddHandler standaard.Click, AddressOf StandaardHerstellen_Click

        Dim knopRij As New WrapPanel()
        ' The first element is cast to Control so the array literal is typed as Control and can
        ' hold the different button objects. The same cast is used in the later loops.
        For Each knop In {CType(bewaar, Control), vorig, standaard}
            knop.Margin = New Thickness(0, 0, 10, 6)
            knopRij.Children.Add(knop)
        Next

        ' _melding holds status and permission messages. Wrapping keeps long messages inside the
        ' 540 column.
        _melding.TextWrapping = TextWrapping.Wrap

        ' het instellingenblok
        Dim instellingen As New StackPanel With {.Spacing = 14}
        ' The right margin of 14 keeps the cards clear of the scroll bar, and the bottom margin of
        ' 20 leaves room after the last card.
        instellingen.Margin = New Thickness(0, 0, 14, 20)
        ' The document kind name is lower-cased with the invariant culture before it is placed
        ' into the translated sentence.
        Dim paginaKop = Kaart.CreateTextBlock(VertaalFuncties.VtF($"Stel zelf de lay-out van {SoortNaamT().ToLowerInvariant()} in: rechts zie je meteen het resultaat met een echt document. Zolang het vinkje hieronder uit staat, verandert er niets aan het afdrukken."), "Muted")
        paginaKop.TextWrapping = TextWrapping.Wrap
        instellingen.Children.Add(paginaKop)
        If _bedrijfKeuzeKaart IsNot Nothing Then instellingen.Children.Add(_bedrijfKeuzeKaart)
        instellingen.Children.Add(Ouder.Los(_bewerkVak))
        ' The use-this-layout checkbox comes first inside _bewerkVak, above all the design cards.
        _bewerkVak.Children.Add(Ouder.Los(_gebruiken))

        ' overnemen van de factuur (bij factuurdocumenten niet)
        If _soort.Sleutel <> "factuur" Then
            Dim overnemen As New Button With {.Content = "Huisstijl overnemen van de factuur", .IsEnabled = _mag}
            overnemen.Classes.Add("Secondary")
            ToolTip.SetTip(overnemen, "Logo, kleur, letters, ontwerp, briefpapier en voettekst van de factuur overnemen, zodat alle documenten er hetzelfde uitzien.")
            AddHandler overnemen.Click, AddressOf NeemHuisstijlOver_Click
            _bewerkVak.Children.Add(overnemen)
        End If
        _bewerkVak.Children.Add(Projectoverzicht.Kaartje(VertaalFuncties.Vt("Ontwerp", "layout"), "Kies een vertrekpunt; logo, kleur en teksten hieronder gelden voor elk ontwerp.", ontwerpInhoud))
        _bewerkVak.Children.Add(Projectoverzicht.Kaartje("Logo", "PNG of JPG; een breed logo met een doorzichtige achtergrond oogt het best.", logoInhoud))
        _bewerkVak.Children.Add(Projectoverzicht.Kaartje("Kleur en letters", "De kleur komt in de titel, de kolomkoppen en het totaal.", looksInhoud))
        _bewerkVak.Children.Add(Projectoverzicht.Kaartje("Velden bovenaan", "", kopInhoud))
        _bewerkVak.Children.Add(Projectoverzicht.Kaartje("Kolommen van de lijnen", "", kolomInhoud))
        _bewerkVak.Children.Add(Projectoverzicht.Kaartje("Onderdelen", "Wat er verder op komt.", onderdeelInhoud))
        _bewerkVak.Children.Add(Projectoverzicht.Kaartje("Pagina", "", bladInhoud))
        ' The card order here is the order the user sees, from design down to texts.
        _bewerkVak.Children.Add(Projectoverzicht.Kaartje("Teksten", VertaalFuncties.VtF($"Vaste teksten op elke {WoordT()}."), tekstInhoud))

        ' per facturatiebedrijf komt tussen teksten en sjabloon
        _bewerkVak.Children.Add(_bedrijfKaart)
        _bewerkVak.Children.Add(Projectoverzicht.Kaartje("Eigen sjabloon (voor gevorderden)", "", sjabloonInhoud))

        instellingen.Children.Add(gegevensKaart)
        instellingen.Children.Add(knopRij)
        instellingen.Children.Add(Ouder.Los(_melding))
        ' Without rights, the message area shows the read-only notice from the start.
        If Not _mag Then _melding.Text = "Enkel bekijken: je hebt in TALTENIX geen recht om de documentinstellingen te wijzigen."

        ' het voorbeeld aan de rechterkant
        Dim openVoorbeeld As New Button With {.Content = "PDF openen"}
        openVoorbeeld.Classes.Add("Secondary")
        AddHandler openVoorbeeld.Click, AddressOf OpenPdf_Click
        ' The preview reloads when the number field loses focus or when Enter is pressed in it.
        AddHandler _nummer.LostFocus, Sub(s, e) Vernieuw(0)
        AddHandler _nummer.KeyDown, Sub(s, e)
                                        If e.Key = Key.Enter Then Vernieuw(0)
                                    End Sub
        AddHandler _recent.SelectionChanged, Sub(s, e)
                                                 ' TryCast yields Nothing for a cleared selection or
                                                 ' an item of another type, and then nothing happens.
                                                 ' Otherwise the chosen number is copied into _nummer
                                                 ' before reloading, so Vernieuw sees it.
                                                 Dim keuze = TryCast(_recent.SelectedItem, PrivoNix.Afdrukken.LayoutDocumentKeuze)
                                                 If keuze IsNot Nothing Then
                                                     _nummer.Text = keuze.Nummer
                                                     Vernieuw(0)
                                                 End If
                                             End Sub
        Dim voorbeeldKop As New WrapPanel()
        voorbeeldKop.Margin = New Thickness(0, 0, 0, 8)
        Dim nummerLabel = Kaart.CreateTextBlock(VertaalFuncties.Vt("Voorbeeld met ") & WoordT(), "FieldLabel")
        nummerLabel.VerticalAlignment = VerticalAlignment.Center
        ' Every header item gets the same right and bottom margin and vertical centring, so they
        ' still line up when the WrapPanel breaks them onto a second line.
        For Each onderdeel In {CType(nummerLabel, Control), _nummer, _recent, openVoorbeeld, _voorbeeldToestand}
            onderdeel.Margin = New Thickness(0, 0, 8, 4)
            onderdeel.VerticalAlignment = VerticalAlignment.Center
            voorbeeldKop.Children.Add(onderdeel)
        Next
        ' A white sheet with a soft shadow frames the preview. It is centred, anchored at the top,
        ' and never shorter than 300.
        Dim bladVak As New Border With {.Background = Brushes.White, .BoxShadow = BoxShadows.Parse("0 2 10 0 #33000000")}
        bladVak.Child = _voorbeeld
        bladVak.HorizontalAlignment = HorizontalAlignment.Center
        bladVak.VerticalAlignment = VerticalAlignment.Top
        bladVak.MinHeight = 300
        Dim rechterKant As New DockPanel()
        rechterKant.Margin = New Thickness(6, 0, 0, 0)
        ' The header is docked at the top. As the last child, the ScrollViewer fills the rest of
        ' the DockPanel.
        DockPanel.SetDock(voorbeeldKop, Dock.Top)
        rechterKant.Children.Add(voorbeeldKop)
        rechterKant.Children.Add(New ScrollViewer With {.Content = bladVak})
        ' The settings column has a fixed width of 540, and the preview column takes all the
        ' remaining width.
        Dim kolommen As New Grid With {.ColumnDefinitions = New ColumnDefinitions("540,*")}
        kolommen.Children.Add(New ScrollViewer With {.Content = instellingen})
        Grid.SetColumn(rechterKant, 1)
        kolommen.Children.Add(rechterKant)
        ' The finished grid replaces the control's content.
        Content = kolommen

        ' elke aanpassing markeert het paneel als gewijzigd
        For Each schakel In {_gebruiken, _qr, _bedrijf, _totalen, _btwTabel, _handtekening, _uren}
            AddHandler schakel.IsCheckedChanged, Sub(s, e)
                                                     Gewijzigd()
                                                 End Sub
        Next
        For Each box In {_logoPositie, _lettertype, _grootte}
            AddHandler box.SelectionChanged, Sub(s, e) Gewijzigd()
        Next
        For Each veld In {_margeBoven, _margeRechts, _margeOnder, _margeLinks}
            AddHandler veld.ValueChanged, Sub(s, e) Gewijzigd()
        Next
        ' PropertyChanged fires for every property, so only changes to the range value count as an
        ' edit of the logo height.
        AddHandler _logoHoogte.PropertyChanged, Sub(s, e)
                                                    If e.Property Is Avalonia.Controls.Primitives.RangeBase.ValueProperty Then Gewijzigd()
                                                End Sub
        For Each sl In {_bpBoven, _bpOnder}
            ' Each slider updates both mm labels, whichever one moved. The "0" format rounds to
            ' whole mm, so 12.6 shows as "13 mm".
            AddHandler sl.PropertyChanged, Sub(s, e)
                                               If e.Property Is Avalonia.Controls.Primitives.RangeBase.ValueProperty Then
                                                   _bpBovenTekst.Text = $"{_bpBoven.Value:0} mm"
                                                   _bpOnderTekst.Text = $"{_bpOnder.Value:0} mm"
                                                   Gewijzigd()
                                               End If
                                           End Sub
        Next
        ' Text edits in the colour and footer fields count as changes. That includes a hex value
        ' filled in by a swatch click.
        For Each veld In {_kleur, _voet}
            AddHandler veld.TextChanged, Sub(s, e) Gewijzigd()
        Next
        ' zonder recht om te wijzigen staat alles op alleen-lezen
        For Each invoer In {CType(_gebruiken, Control), logoKies, logoWeg, _logoPositie, _logoHoogte, _kleur, _lettertype, _grootte, _qr, _bedrijf, _totalen, _btwTabel, _handtekening, _uren, _bpBoven, _bpOnder, _margeBoven, _margeRechts, _margeOnder, _margeLinks}
            ' Controls already created with IsEnabled = _mag are not in this list. This loop
            ' covers the inputs and buttons built before without that setting.
            invoer.IsEnabled = _mag
        Next
        ' Disabling the whole swatch row stops its pointer handlers from changing the colour.
        kleurRij.IsEnabled = _mag
        ' The footer is made read-only rather than disabled, so its text can still be selected and
        ' scrolled.
        _voet.IsReadOnly = Not _mag
    End Sub

End Class
