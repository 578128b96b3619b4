' Lets the user edit a house style (Huisstijl) for documents: Zet copies a style into the
' controls, clamping numbers and falling back to defaults, and Lees builds a new style back from
' the controls. Texts are edited per language number 1 to 4, where 1 is Dutch and its text fills
' in for any empty translation. Edits go through Gewijzigd, which marks the panel changed, updates
' the colour swatch and schedules a delayed preview through Vernieuw. The shared _laden flag is
' set while controls are filled by code, so those assignments are not treated as user edits.
Imports Avalonia.Controls
Imports Avalonia.Controls.Primitives
Imports Avalonia.Layout
Imports Avalonia.Media
Imports Avalonia.Media.Imaging
Imports Avalonia.Threading
Imports PrivoNix.Afdrukken
Imports System.Text.RegularExpressions

Partial Public Class LayoutPaneel
    Inherits UserControl

    ' Algemeen

    ' Inhoud

    ' Ontwerp

    ' Sjabloon

    ' Taal: in welke taal de teksten en de kolomtitels worden bewerkt.

    ' Keuzes voor lettertype en lettergrootte.

    ' Een kolom of kopveld van het document: aan of uit, met breedte en titels.
    Private Class KolomKeuze
        ''' <summary>
        ''' Key of the column or header field; Lees keeps the "omschrijving" column even when Aan is
        ''' off.
        ''' </summary>
        Public Property Sleutel As String = ""
        Public Property Aan As Boolean
        Public Property Breedte As Double

        ' De titels van de kolom in elke taal.
        Public Property Titels As LayoutKolom = New LayoutKolom
    End Class

    ' Afwijkingen per bedrijf.

    ' ------------------------------------------------------------ taal
    Private Function TaalRij(ByVal label As String, ByVal keuze As ComboBox) As Control
        ' The label and the language combo box sit side by side, and the tooltip goes on the combo
        ' box itself.
        Dim r As New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 8}
        Dim l = Kaart.CreateTextBlock(label, "FieldLabel")
        l.VerticalAlignment = VerticalAlignment.Center
        r.Children.Add(l)
        r.Children.Add(keuze)
        ToolTip.SetTip(keuze, "Een document gaat naar de klant in zijn taal: kies hier de taal om de eigen kolomtitels en de teksten te vertalen. Beide keuzelijsten (bij de kolommen en bij de teksten) volgen elkaar.")
        Return r
    End Function

    ''' <summary>
    ''' Shows the opening, closing and footer texts in the current edit language, then explains
    ''' which of them fall back to Dutch.
    ''' </summary>
    Private Sub ToonTeksten()
        ToonTekst(_aanhef, _stijl.Tekst("aanhef", _tekstTaal))
        ToonTekst(_slot, _stijl.Tekst("slottekst", _tekstTaal))
        _voet.Text = _stijl.Tekst("voettekst", _tekstTaal)

        If _tekstTaal = 1 Then
            _taalUitleg.Text = "Deze teksten komen op Nederlandse documenten, en " &
                "op documenten in een andere taal zolang die geen vertaling heeft."
        Else
            Dim taal = TaalNaamT(_tekstTaal)
            ' Counts texts that are empty in this language but filled in Dutch; with only the
            ' opening untranslated, leeg is 1 and the note mentions one untranslated text.
            Dim leeg As Integer = (From n In Huisstijl.Teksten
                                   Where _stijl.Tekst(n, _tekstTaal).Trim() = "" AndAlso _stijl.Tekst(n, 1).Trim() <> "").Count()
            _taalUitleg.Text = VertaalFuncties.VtF($"Teksten voor documenten in het {taal}.") &
                If(leeg > 0, VertaalFuncties.VtF($" Nog niet vertaald ({leeg}): daar komt op een document in het {taal} de Nederlandse tekst."), "") &
                VertaalFuncties.VtF($" Het voorbeeld rechts is in de taal van het gekozen document: kies een document in het {taal} om het te zien.")
        End If

        ' Een lege vertaling: op het document komt de Nederlandse tekst.
        If _tekstTaal > 1 Then
            ' The shown opening reads "(geen)" while a Dutch opening exists, so the user is told
            ' the Dutch text will be printed.
            If CStr(Vertaalhaak.Nederlands(_aanhef, TextBlock.TextProperty)) = "(geen)" _
                    AndAlso _stijl.Tekst("aanhef", 1).Trim() <> "" Then
                _aanhef.Text = "(niet vertaald: de Nederlandse tekst komt erop)"
            End If
            If CStr(Vertaalhaak.Nederlands(_slot, TextBlock.TextProperty)) = "(geen)" _
                    AndAlso _stijl.Tekst("slottekst", 1).Trim() <> "" Then
                _slot.Text = "(niet vertaald: de Nederlandse tekst komt erop)"
            End If
        End If

        ' Het watermerk van de voettekst: een voorbeeld, of dat de
        ' Nederlandse voettekst erop komt.
        _voet.Watermark = If(_tekstTaal = 1,
                    "bv. Op al onze documenten zijn onze algemene voorwaarden van toepassing (zie www…).",
                    If(_stijl.Tekst("voettekst", 1).Trim() <> "", "niet vertaald: de Nederlandse voettekst komt erop", "(geen)"))
    End Sub

    ''' <summary>
    ''' Returns early for a language outside 1 to 4, for the language already shown, or when no
    ''' style is loaded.
    ''' </summary>
    Private Sub WisselTekstTaal(ByVal taal As Integer)
        If taal < 1 OrElse taal > 4 OrElse taal = _tekstTaal OrElse _stijl Is Nothing Then Return
        ' The previous _laden value is kept and restored in Finally, so a call made while loading
        ' does not clear the flag early.
        Dim stil = _laden
        _laden = True
        Try
            ' The footer box is overwritten by ToonTeksten, so its text is stored under the old
            ' language before switching.
            _stijl.ZetTekst("voettekst", _tekstTaal, If(_voet.Text, ""))
            _tekstTaal = taal
            ' Both combo boxes use index taal - 1 and are kept in step; because _laden is set,
            ' their change events do not count as edits.
            _taalKolommen.SelectedIndex = taal - 1
            _taalTeksten.SelectedIndex = taal - 1
            ToonTeksten()

            ' De keuzes van de kolommen volgen de nieuwe taal.
            BouwKeuzes()
        Finally
            _laden = stil
        End Try
    End Sub

    Private Function OntwerpKeuze() As String
        ' Takes the Tag of the first checked design button, or "modern" when none is checked or
        ' the Tag is not a string.
        Return If(TryCast(_ontwerpen.FirstOrDefault(Function(r) r.IsChecked.GetValueOrDefault())?.Tag, String), "modern")
    End Function

    ' ------------------------------------------------------------------ tonen
    Private Sub ToonBriefpapier()
        ' A null or empty image means no letterhead, and only the placeholder is shown.
        Dim heeft = _stijl.Briefpapier IsNot Nothing AndAlso _stijl.Briefpapier.Length > 0
        _briefpapierGeen.IsVisible = Not heeft
        _briefpapierBeeld.IsVisible = heeft
        If heeft Then
            Try
                Using io As New System.IO.MemoryStream(_stijl.Briefpapier)
                    ' The image is decoded at a height of 240 pixels for the preview; if decoding
                    ' fails, the image is cleared and the placeholder stays hidden.
                    _briefpapierBeeld.Source = Bitmap.DecodeToHeight(io, 240, BitmapInterpolationMode.HighQuality)
                End Using
            Catch
                _briefpapierBeeld.Source = Nothing
            End Try
        End If
    End Sub

    ' ---------------------------------------------------------------- zetten
    Private Sub Zet()
        _gebruiken.IsChecked = _stijl.Gebruiken
        _logoPositie.SelectedIndex = If(_stijl.LogoPositie = "rechts", 1, 0)
        ' Stored values outside the slider ranges are clamped; a logo height of 60 shows as 45 and
        ' one of 5 shows as 10.
        _logoHoogte.Value = Math.Max(10, Math.Min(45, _stijl.LogoHoogte))
        _kleur.Text = _stijl.Kleur
        _lettertype.SelectedItem = If(Lettertypes.Contains(_stijl.Lettertype), _stijl.Lettertype, "Segoe UI")
        Dim g = Array.IndexOf(Groottes, _stijl.Lettergrootte)
        ' A font size that is not in Groottes falls back to the index of 9.5.
        _grootte.SelectedIndex = If(g < 0, Array.IndexOf(Groottes, 9.5), g)
        _qr.IsChecked = _stijl.Betaalcode
        _bedrijf.IsChecked = _stijl.Bedrijfsgegevens
        ' An unset value takes the default of the document type (_soort); BtwTabel and Uren
        ' default to on.
        _totalen.IsChecked = If(_stijl.Totalen, _soort.Totalen)
        _btwTabel.IsChecked = If(_stijl.BtwTabel, True)
        _handtekening.IsChecked = If(_stijl.Handtekening, _soort.Handtekening)
        _uren.IsChecked = If(_stijl.Uren, True)
        _margeBoven.Value = Math.Max(0, Math.Min(80, _stijl.MargeBoven))
        _margeRechts.Value = Math.Max(0, Math.Min(60, _stijl.MargeRechts))
        _margeOnder.Value = Math.Max(0, Math.Min(80, _stijl.MargeOnder))
        _margeLinks.Value = Math.Max(0, Math.Min(60, _stijl.MargeLinks))
        ToonTeksten()
        For Each r In _ontwerpen
            ' An unknown design name checks the "modern" button instead.
            r.IsChecked = CStr(r.Tag) = If(Huisstijl.Ontwerpen.Any(Function(o) o.Item1 = _stijl.Ontwerp), _stijl.Ontwerp, "modern")
        Next
        _briefpapierVak.IsVisible = OntwerpKeuze() = "briefpapier"
        _bpBoven.Value = Math.Max(10, Math.Min(120, _stijl.BriefpapierBoven))
        _bpOnder.Value = Math.Max(10, Math.Min(80, _stijl.BriefpapierOnder))
        ' The labels show whole millimetres; a value of 35.6 shows as "36 mm".
        _bpBovenTekst.Text = String.Format("{0:0} mm", _bpBoven.Value)
        _bpOnderTekst.Text = String.Format("{0:0} mm", _bpOnder.Value)

        ZetKeuzes()
        ZetBedrijven()
        ToonBriefpapier()
        ToonLogo()
        ToonSjabloon()
        ToonStaal()
    End Sub

    ' -------------------------------------------------------------- lezen
    Private Function Lees() As Huisstijl
        ' Lees starts from _stijl.Kopie(), so values that no control holds, such as the logo, come
        ' from the current style.
        Dim h = _stijl.Kopie()
        h.Gebruiken = _gebruiken.IsChecked.GetValueOrDefault
        h.LogoPositie = If(_logoPositie.SelectedIndex = 1, "rechts", "links")
        h.LogoHoogte = CInt(_logoHoogte.Value)
        Dim kleur = If(_kleur.Text, "").Trim()
        ' Colour input is normalised: "1a2b3c" becomes "#1A2B3C", while "#12345" does not match
        ' and the previous colour is kept.
        If Not kleur.StartsWith("#") Then kleur = "#" & kleur
        h.Kleur = If(Regex.IsMatch(kleur, "^#[0-9A-Fa-f]{6}$"), kleur.ToUpperInvariant, _stijl.Kleur)
        h.Lettertype = If(TryCast(_lettertype.SelectedItem, String), "Segoe UI")
        ' With no font size selected (index -1), the first entry of Groottes is used.
        h.Lettergrootte = Groottes(Math.Max(0, _grootte.SelectedIndex))
        h.Betaalcode = _qr.IsChecked.GetValueOrDefault
        h.Bedrijfsgegevens = _bedrijf.IsChecked.GetValueOrDefault
        h.Totalen = _totalen.IsChecked.GetValueOrDefault
        h.BtwTabel = _btwTabel.IsChecked.GetValueOrDefault
        h.Handtekening = _handtekening.IsChecked.GetValueOrDefault
        h.Uren = _uren.IsChecked.GetValueOrDefault
        h.MargeBoven = CInt(_margeBoven.Value.GetValueOrDefault)
        h.MargeRechts = CInt(_margeRechts.Value.GetValueOrDefault)
        h.MargeOnder = CInt(_margeOnder.Value.GetValueOrDefault)
        h.MargeLinks = CInt(_margeLinks.Value.GetValueOrDefault)

        ' De voettekst in de taal die nu bewerkt wordt.
        h.ZetTekst("voettekst", _tekstTaal, If(_voet.Text, ""))
        h.Ontwerp = OntwerpKeuze()
        h.BriefpapierBoven = CInt(_bpBoven.Value)
        h.BriefpapierOnder = CInt(_bpOnder.Value)

        ' De kopvelden en kolommen die aan staan; de omschrijving blijft altijd.
        h.Kopvelden = (From k In _kop Where k.Aan Select k.Sleutel).ToList()
        ' Titles are trimmed and a missing title becomes an empty string.
        h.Kolommen = (From k In _kol Where k.Aan OrElse k.Sleutel = "omschrijving" Select New LayoutKolom With {
                          .Sleutel = k.Sleutel,
                          .Breedte = k.Breedte,
                          .Titel = If(k.Titels.Titel, "").Trim(),
                          .TitelFr = If(k.Titels.TitelFr, "").Trim(),
                          .TitelEn = If(k.Titels.TitelEn, "").Trim(),
                          .TitelDe = If(k.Titels.TitelDe, "").Trim()}).ToList()
        ' These flags are derived from the final column list, so they always match it.
        h.KolomArtikel = h.Kolommen.Any(Function(c) c.Sleutel = "artikel")
        h.KolomEenheid = h.Kolommen.Any(Function(c) c.Sleutel = "eenheid")
        h.KolomEenheidsprijs = h.Kolommen.Any(Function(c) c.Sleutel = "eenheidsprijs")
        h.KolomKorting = h.Kolommen.Any(Function(c) c.Sleutel = "korting")
        h.KolomBtw = h.Kolommen.Any(Function(c) c.Sleutel = "btw")

        ' Alleen afwijkingen per bedrijf die iets instellen blijven.
        If h.PerBedrijf IsNot Nothing Then h.PerBedrijf = (From b In h.PerBedrijf Where b.Motor <> "" OrElse (b.Logo IsNot Nothing AndAlso b.Logo.Length > 0)).ToList()
        ' When a specific company is being edited and its own style is checked, all per-company
        ' entries are removed from the result.
        If _bedrijfId > 0 AndAlso _eigenVoorBedrijf.IsChecked.GetValueOrDefault Then
            h.PerBedrijf = Nothing
        End If
        Return h
    End Function

    ' ------------------------------------------------------------ de staal (kleur)
    Private Sub Gewijzigd()
        ' Assignments made while _laden is set are not counted as edits.
        If _laden Then Return
        _gewijzigd = True
        ToonStaal()
        _melding.Text = ""
        ' The preview is refreshed 500 ms after the last edit, not after each keystroke.
        Vernieuw(500)
    End Sub

    Private Sub ToonStaal()
        Dim k = If(_kleur.Text, "").Trim()
        If Not k.StartsWith("#") Then k = "#" & k
        ' Text that is not a six-digit hex colour gives a transparent swatch instead of an
        ' exception from Color.Parse.
        _staal.Background = If(Regex.IsMatch(k, "^#[0-9A-Fa-f]{6}$"), CType(New SolidColorBrush(Color.Parse(k)), IBrush), Brushes.Transparent)
    End Sub

    ' ------------------------------------------------------------ tonen
    Private Sub ToonLogo()
        Dim heeft = _stijl.Logo IsNot Nothing AndAlso _stijl.Logo.Length > 0
        _logoGeen.IsVisible = Not heeft
        _logoBeeld.IsVisible = heeft
        If heeft Then
            Try
                Using io As New System.IO.MemoryStream(_stijl.Logo)
                    ' The logo is decoded at full size, unlike the letterhead; on failure the
                    ' image is cleared.
                    _logoBeeld.Source = New Bitmap(io)
                End Using
            Catch
                _logoBeeld.Source = Nothing
            End Try
        End If
    End Sub

    Private Sub ToonSjabloon()
        ' A template that is only whitespace counts as the standard template.
        _sjabloonToestand.Text = If(String.IsNullOrWhiteSpace(_stijl.Sjabloon),
                    "Nu: het standaardsjabloon.", "Nu: een eigen sjabloon.")
    End Sub

    ' Het voorbeeld even later vernieuwen; een nieuwe wijziging annuleert de vorige.
    Private Sub Vernieuw(ByVal wachten As Integer)
        ' Cancelling the previous token means two edits 200 ms apart cause one Toon call, 500 ms
        ' after the second edit.
        _wacht?.Cancel()
        Dim wacht As New Threading.CancellationTokenSource
        _wacht = wacht
        ' The work is posted to the UI thread, so the await continues there and Toon runs there.
        Dispatcher.UIThread.Post(Async Sub()
                                     Try
                                         Await Task.Delay(wachten, wacht.Token)
                                     Catch ex As OperationCanceledException
                                         Return
                                     End Try
                                     ' The token is checked again after the delay in case
                                     ' cancellation arrived after the delay had finished.
                                     If wacht.IsCancellationRequested Then Return
                                     Toon()
                                 End Sub)
    End Sub

    ' Een bestand verwijderen; een fout wordt genegeerd.
    Private Shared Sub VerwijderStil(ByVal pad As String)
        ' A null or empty path does nothing, and any error from the delete is swallowed.
        If String.IsNullOrEmpty(pad) Then Return
        Try
            IO.File.Delete(pad)
        Catch
        End Try
    End Sub

End Class
