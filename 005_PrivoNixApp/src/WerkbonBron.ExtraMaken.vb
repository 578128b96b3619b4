' Builds the extra editing area of a work order document and its two side panels. MaakExtra
' creates status checkboxes, a toggle for five more checkboxes, appointment hours, a technician
' picker, travel distance and fixed amount with automatic distance calculation, and an appointment
' mail button, then lays them out in a grid. Every editable control reports edits through the
' callback passed to MaakExtra. ExtraPanelen reuses the field and photo panels that MaakExtra
' creates, so MaakExtra must run first.
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Layout
Imports Avalonia.Media
Imports PrivoNix.Documenten

Partial Public Class WerkbonBron
    Inherits DocumentBron

    ''' <summary>
    ''' Keeps the change callback in _gewijzigd and returns the finished grid; the status row in
    ''' _kopVinkjes is kept separately, since the grid does not contain it.
    ''' </summary>
    Public Overrides Function MaakExtra(gewijzigd As Action) As Control
        _gewijzigd = gewijzigd
        ' Helper for each status checkbox: sets the label and tooltip and wires its change event
        ' to the callback parameter, not to the field.
        Dim vinkje = Function(tekst As String, uitleg As String)
                         Dim v = New CheckBox() With {.Content = tekst}
                         ToolTip.SetTip(v, uitleg)
                         AddHandler v.IsCheckedChanged, Sub(s, e) gewijzigd()
                         Return v
                     End Function
        _inAanvraag = vinkje("In aanvraag", "De werkbon is aangevraagd, nog niet ingepland (fl_demand, zoals in TALTENIX).")
        _gepland = vinkje("Gepland", "De werkbon is ingepland (fl_planned).")
        _naarCloud = vinkje("Naar Cloud", "De werkbon gaat naar Taltenix Cloud: de technieker ziet hem in TaltenixMobile (fl_sent). Een nieuwe werkbon volgt de optie ‘Naar Cloud standaard aanvinken’ (⚙).")
        _afgewerkt = vinkje("Afgewerkt", "Het werk is gedaan: klaar om te factureren.")
        _geannuleerd = vinkje("Geannuleerd", "De werkbon gaat niet door; hij wordt niet gefactureerd.")
        _vervolgbon = vinkje("Vervolgbon", "Deze werkbon is een vervolg op een vorige werkbon (fl_continuation).")
        _afboeken = Voorraadactie.AutomatischVinkje(Diensten, VoorraadDocument.Werkbon)
        Dim kopVinkjes = New WrapPanel()
        ' The array order is the display order in the top row.
        For Each v In New CheckBox() {_inAanvraag, _gepland, _naarCloud, _afgewerkt, _geannuleerd, _vervolgbon}
            kopVinkjes.Children.Add(v)
        Next

        ' De andere vinkjes, achter de knop ‘Meer’
        _bonBinnen = vinkje("BON binnen", "De papieren werkbon is terug binnen (fl_docin). TALTENIX zet dit ook aan als het de ingescande werkbon in de archiefmap vindt; de ERP niet.")
        _inBestelling = vinkje("In bestelling", "Er is nog materiaal te bestellen of te leveren (fl_inorder). Met de optie ‘In bestelling automatisch aanvinken’ (⚙) zet de ERP het bij bewaren zelf.")
        _voorUitvoering = vinkje("Voor uitvoering", "Al het materiaal is er: de werkbon kan uitgevoerd worden (fl_tobeexecuted). Met de optie ‘Voor uitvoering automatisch aanvinken’ (⚙) zet de ERP het bij bewaren zelf.")
        _betaald = vinkje("Betaald", "De werkbon is betaald, bv. contant bij de klant (fl_paid).")
        _voorafbetaald = vinkje("Voorafbetaald", "De werkbon werd vooraf betaald (fl_prepaid).")
        _meerVinkjes = New WrapPanel()
        ' Besides reporting the edit, each hidden checkbox refreshes the Meer button, so the
        ' button stays current while the panel is closed.
        For Each v In New CheckBox() {_bonBinnen, _inBestelling, _voorUitvoering, _betaald, _voorafbetaald}
            _meerVinkjes.Children.Add(v)
            AddHandler v.IsCheckedChanged, Sub(s, e) ToonMeerKnop()
        Next
        ' Open of dicht blijft onthouden
        Dim open As String = Nothing
        ' Without a stored dictionary or key, open stays Nothing, and the comparison below keeps
        ' the panel closed.
        If Instellingen.Huidig.OpenPaneel IsNot Nothing Then _
            Instellingen.Huidig.OpenPaneel.TryGetValue("werkbon:meer", open)
        ' Only the exact value "open" shows the panel. The click handler stores an empty string
        ' when closing, which reads back as closed.
        _meerVinkjes.IsVisible = open = "open"
        _meerKnop = New Button() With {.VerticalAlignment = VerticalAlignment.Center,
            .Padding = New Thickness(8, 2), .MinHeight = 0, .Margin = New Thickness(0, 0, 12, 0)}
        _meerKnop.Classes.Add("Ghost")
        ToolTip.SetTip(_meerKnop, "De andere vinkjes van TALTENIX: BON binnen, In bestelling, Voor uitvoering, Betaald, Voorafbetaald.")
        ' Toggles visibility and refreshes the button. The choice is only persisted when
        ' Program.Schermafdruk is empty.
        AddHandler _meerKnop.Click, Sub(s, e)
                                        _meerVinkjes.IsVisible = Not _meerVinkjes.IsVisible
                                        ToonMeerKnop()
                                        If Program.Schermafdruk = "" Then _
                                            Instellingen.BewaarOpenPaneel("werkbon:meer", If(_meerVinkjes.IsVisible, "open", ""))
                                    End Sub
        ' The button comes before the hidden panel in the same wrap panel, so the extra checkboxes
        ' appear inline right after it when opened.
        kopVinkjes.Children.Add(_meerKnop)
        kopVinkjes.Children.Add(_meerVinkjes)
        ' Brings the button in line with the restored visibility before any click.
        ToonMeerKnop()

        ' Onze referentie
        _onzeRef = New TextBox() With {.MaxLength = 255}
        AddHandler _onzeRef.TextChanged, Sub(s, e) gewijzigd()
        ' Intern: komt niet op de afdruk
        _intern = New TextBox() With {.AcceptsReturn = True, .TextWrapping = TextWrapping.Wrap,
                                      .Height = 64, .VerticalContentAlignment = VerticalAlignment.Top}
        ToolTip.SetTip(_intern, "Enkel voor intern gebruik: komt niet op de afdruk (internal_remark, zoals in TALTENIX).")
        AddHandler _intern.TextChanged, Sub(s, e) gewijzigd()
        ' Extra velden
        _veldenPaneel = MaakVelden(gewijzigd)
        ' De foto's
        _fotoPaneel = MaakFotos()
        ' The watermarks only show the expected hour format; they are not default values.
        _van = New TextBox() With {.Watermark = "08:00", .Width = 80, .HorizontalContentAlignment = HorizontalAlignment.Center}
        _tot = New TextBox() With {.Watermark = "12:00", .Width = 80, .HorizontalContentAlignment = HorizontalAlignment.Center}
        AddHandler _van.TextChanged, Sub(s, e) gewijzigd()
        AddHandler _tot.TextChanged, Sub(s, e) gewijzigd()
        ' bij het verlaten het uur netjes zetten
        For Each veld In New TextBox() {_van, _tot}
            ' A For Each variable is fresh per iteration, so each handler tidies its own field
            ' when focus leaves.
            AddHandler veld.LostFocus, Sub(s, e) MaakUurOp(veld)
        Next
        Dim uren = New StackPanel() With {.Orientation = Orientation.Horizontal, .Spacing = 8}
        uren.Children.Add(_van)
        uren.Children.Add(New TextBlock() With {.Text = "tot", .VerticalAlignment = VerticalAlignment.Center})
        uren.Children.Add(_tot)
        ' de techniekers naast de afspraak
        _techniekers = New WrapPanel()
        _kiesTechnieker = New ComboBox() With {.PlaceholderText = "+ technieker", .MinWidth = 170}
        AddHandler _kiesTechnieker.SelectionChanged, Sub(s, e)
                                                         Dim gekozen = TryCast(_kiesTechnieker.SelectedItem, Werknemer)
                                                         ' _vullen suppresses additions while the form is
                                                         ' being filled in code.
                                                         If gekozen IsNot Nothing AndAlso Not _vullen Then
                                                             VoegTechniekerToe(gekozen.Id)
                                                             ' leeg houden, klaar voor de volgende klik
                                                             _kiesTechnieker.SelectedItem = Nothing
                                                         End If
                                                     End Sub
        ' The picker sits inside the technicians panel, as its first child.
        _techniekers.Children.Add(_kiesTechnieker)
        _km = New TextBox() With {.Width = 80, .HorizontalContentAlignment = HorizontalAlignment.Right}
        _forfait = New TextBox() With {.Width = 80, .HorizontalContentAlignment = HorizontalAlignment.Right}
        _kmFactureren = New CheckBox() With {.Content = "factureren", .Margin = New Thickness(6, 0, 0, 0)}
        AddHandler _km.TextChanged, Sub(s, e) gewijzigd()
        AddHandler _forfait.TextChanged, Sub(s, e) gewijzigd()
        AddHandler _kmFactureren.IsCheckedChanged, Sub(s, e) gewijzigd()
        ' Status line for messages from the distance calculation and the appointment mail.
        _staat = Kaart.CreateTextBlock("", "Muted")
        _staat.TextWrapping = TextWrapping.Wrap
        ' de verplaatsing: de km en het vast bedrag
        Dim verplaatsing = New StackPanel() With {.Orientation = Orientation.Horizontal, .Spacing = 6}
        verplaatsing.Children.Add(_km)
        verplaatsing.Children.Add(New TextBlock() With {.Text = "km  +  €", .VerticalAlignment = VerticalAlignment.Center})
        verplaatsing.Children.Add(_forfait)
        verplaatsing.Children.Add(_kmFactureren)
        ToolTip.SetTip(verplaatsing, "Afstand en vast bedrag per verplaatsing: zo starten nieuwe urenlijnen (aan te passen per prestatie).")
        ' Automatisch berekenen naar het werfadres
        _kmBerekenen = Afstandberekening.Knop(Diensten, Function() Werfadres?.Invoke(), _km, _staat)
        _kmBerekenen.Margin = New Thickness(6, 0, 0, 0)
        verplaatsing.Children.Add(_kmBerekenen)
        ' Afspraak mailen: naar de klant en de technieker(s)
        _afspraakMail = New Button() With {.Content = "✉  Afspraak mailen…", .HorizontalAlignment = HorizontalAlignment.Left}
        _afspraakMail.Classes.Add("Secondary")
        ToolTip.SetTip(_afspraakMail, "Bevestiging naar de klant en de opdracht naar de technieker(s), met datum, uur en adres. Je ziet de teksten eerst.")
        AddHandler _afspraakMail.Click, Async Sub(s, e)
                                            ' _huidigNummer is read when the button is clicked,
                                            ' not when the button is built. An empty result leaves
                                            ' the previous status text alone.
                                            Dim melding As String = Await Afspraakmail.ToonAsync(_afspraakMail, Diensten, _huidigNummer)
                                            If melding <> "" Then _staat.Text = melding
                                        End Sub
        _kopVinkjes = kopVinkjes
        ' Content goes in columns 0, 2, 4 and 6, with 28-pixel spacers between them; the second
        ' row holds the status line.
        Dim raster = New Grid() With {.ColumnDefinitions = New ColumnDefinitions("Auto,28,*,28,Auto,28,Auto"),
                                      .RowDefinitions = New RowDefinitions("Auto,Auto")}
        ' Puts a muted title above the content. No row is set, so each block lands in row 0.
        Dim voegToe = Sub(titel As String, inhoud As Control, kolom As Integer)
                          Dim vak = New StackPanel() With {.Spacing = 4}
                          vak.Children.Add(Kaart.CreateTextBlock(titel, "Muted"))
                          vak.Children.Add(inhoud)
                          Grid.SetColumn(vak, kolom)
                          raster.Children.Add(vak)
                      End Sub
        voegToe("Afspraak (uur)", uren, 0)
        voegToe("Techniekers", _techniekers, 2)
        voegToe("Verplaatsing (voor nieuwe uren)", verplaatsing, 4)
        ' Bottom alignment lines the button up with the inputs under the titles in the other
        ' columns.
        _afspraakMail.VerticalAlignment = VerticalAlignment.Bottom
        Grid.SetColumn(_afspraakMail, 6)
        raster.Children.Add(_afspraakMail)
        _staat.Margin = New Thickness(0, 6, 0, 0)
        Grid.SetRow(_staat, 1)
        ' Spans all seven columns, spacers included, so long messages wrap across the full width.
        Grid.SetColumnSpan(_staat, 7)
        raster.Children.Add(_staat)
        Return raster
    End Function


    ''' <summary>
    ''' Relies on _veldenPaneel and _fotoPaneel from MaakExtra. The titles are functions, so they
    ''' are recomputed whenever asked.
    ''' </summary>
    Public Overrides Function ExtraPanelen() As IList(Of Documentpaneel)
        Return New List(Of Documentpaneel) From {
            New Documentpaneel() With {
                        .Sleutel = "velden", .Inhoud = _veldenPaneel,
                        .Titel = Function()
                                     ' Counts fields with non-blank text, treating Nothing as
                                     ' empty. Example: three fields holding "A", "  " and Nothing
                                     ' give 1, so the title becomes the translated "Extra velden"
                                     ' plus " (1)". A count of zero adds no suffix.
                                     Dim aantal = _veldWaarden.Count(Function(v) If(v.Text, "").Trim() <> "")
                                     Return VertaalFuncties.Vt("Extra velden") & If(aantal > 0, String.Format(" ({0})", aantal), "")
                                 End Function},
           New Documentpaneel() With {.Sleutel = "fotos", .Inhoud = _fotoPaneel,
                                      .Titel = Function() VertaalFuncties.Vt("Foto's") & If(_aantalFotos > 0, String.Format(" ({0})", _aantalFotos), ""),
                                      .BijOpenen = Async Sub()
                                                       ' Photos are loaded when the panel opens, not when
                                                       ' the document is built.
                                                       Await LaadFotosAsync(False)
                                                   End Sub}}
    End Function


End Class
