' Builds and fills the werkbon-specific parts of the document editor: a photo panel that takes
' files by button or drag-and-drop, a row of chosen technicians, and the status, appointment and
' extra fields. VulExtra copies a Werkbon into the controls with _vullen set, so change handlers
' do not report its own writes as edits, and LeesExtra copies the controls back. Both sides share
' three fields: _magBewaren decides whether anything may be edited, _huidigNummer holds the shown
' werkbon's number (empty while unsaved), and _gekozen keeps technician ids in display order.
' Shared helpers turn hours and numbers into text and back, so that whatever VulExtra shows,
' LeesExtra can read again.
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Controls.Primitives
Imports Avalonia.Input
Imports Avalonia.Interactivity
Imports Avalonia.Layout
Imports Avalonia.Media
Imports PrivoNix.Contract
Imports PrivoNix.Data
Imports PrivoNix.Documenten

Partial Public Class WerkbonBron
  Inherits DocumentBron

  ' de gewone tooltip van de mailknop, terug te zetten zodra de werkbon bewaard is
  Private _afspraakMailTip As Object

  ' het tabblad "Extra": drie vrije velden en hun namen
  ' is een veldnaam gewijzigd (en dus te onthouden bij het bewaren)?

  ' het tabblad "Foto's"
  ' van welke werkbon de foto's op het scherm staan

  Private Function MaakFotos() As Control
    _fotos = New WrapPanel()
    _fotoMelding = Kaart.CreateTextBlock("", "Muted")
    _fotoMelding.VerticalAlignment = VerticalAlignment.Center
    _fotoMelding.TextWrapping = TextWrapping.Wrap
    _fotoToevoegen = New Button With {.Content = "+  Foto's toevoegen…"}
    _fotoToevoegen.Classes.Add("Secondary")
    ToolTip.SetTip(_fotoToevoegen, "Foto's of andere bestanden bij deze werkbon (zoals in TALTENIX; ook die van TaltenixMobile staan hier). Je kan ze ook hierheen slepen.")
    ' The button goes through KiesFotosAsync, while dropped files go straight to
    ' VoegFotosToeAsync.
    AddHandler _fotoToevoegen.Click, Async Sub(s, e)
                                       Await KiesFotosAsync()
                                     End Sub

    Dim bovenrij = New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 12}
    bovenrij.Children.Add(_fotoToevoegen)
    bovenrij.Children.Add(_fotoMelding)

    ' The transparent background makes the empty parts of the panel hit-testable in Avalonia, so a
    ' drag over the gaps between tiles still reaches these handlers.
    Dim dropzone = New StackPanel With {.Spacing = 10, .Background = Brushes.Transparent}
    dropzone.Children.Add(bovenrij)
    dropzone.Children.Add(New ScrollViewer With {.Content = _fotos, .MaxHeight = 250, .HorizontalScrollBarVisibility = ScrollBarVisibility.Disabled})
    ' slepen: zelfde voorwaarden als toevoegen
    DragDrop.SetAllowDrop(dropzone, True)
    ' Copy is offered only when the drag carries files, editing is allowed and the werkbon already
    ' has a number; in every other case the effect is None and the cursor shows the drop is
    ' refused. Listening to Direct and Bubble lets drags over the child tiles bubble up to the
    ' panel.
    dropzone.AddHandler(DragDrop.DragOverEvent,
        New EventHandler(Of DragEventArgs)(
          Sub(s, e)
            e.DragEffects = If(e.Data.Contains(DataFormats.Files) AndAlso _magBewaren AndAlso _huidigNummer <> "",
                               DragDropEffects.Copy, DragDropEffects.None)
          End Sub), RoutingStrategies.Direct Or RoutingStrategies.Bubble, False)
    dropzone.AddHandler(DragDrop.DropEvent,
        New EventHandler(Of DragEventArgs)(
          Async Sub(s, e)
            ' The dropped file list is handed over unchanged.
            Await VoegFotosToeAsync(e.Data.GetFiles())
          End Sub), RoutingStrategies.Direct Or RoutingStrategies.Bubble, False)
    Return dropzone
  End Function

  ' één foto of andere bijlage: het miniatuurtje, de naam eronder; klikken opent het
  Private Function FotoTegel(nummer As String, f As WerkbonFoto) As (Tegel As Control, Miniatuur As Image, Randje As Border)
    ' The image and border are returned beside the tile so the caller can fill in the picture
    ' later. UniformToFill crops the picture to fill the fixed 150×112 frame.
    Dim miniatuur = New Image With {.Stretch = Stretch.UniformToFill}
    Dim randje = New Border With {
        .Width = 150, .Height = 112, .CornerRadius = New CornerRadius(6), .ClipToBounds = True,
        .Background = Thema.Borstel("#F1F3F5"), .Child = miniatuur, .Cursor = New Cursor(StandardCursorType.Hand)}
    ' The size is shown in whole kilobytes: a 3000-byte file gives 3000 / 1024 ≈ 2.93, shown as "3
    ' kB".
    ToolTip.SetTip(randje, VtF($"{f.Bestandsnaam} ({f.Grootte / 1024:0} kB) — klik om te openen"))
    AddHandler randje.PointerReleased, Async Sub(s, e)
                                         Await OpenFotoAsync(nummer, f)
                                       End Sub

    Dim naam = New TextBlock With {.Text = f.Bestandsnaam, .FontSize = 11.5, .VerticalAlignment = VerticalAlignment.Center, .TextTrimming = TextTrimming.CharacterEllipsis}
    naam.Classes.Add("Muted")
    Dim naamrij = New DockPanel With {.Width = 150}
    ' The delete button exists only while editing is allowed. It is docked right and added before
    ' the name, so the name takes the remaining width and is cut off with an ellipsis.
    If _magBewaren Then
      Dim weg As New Button With {.Content = "×", .Padding = New Thickness(6, 0), .MinHeight = 0, .FontSize = 13}
      weg.Classes.Add("Ghost")
      ToolTip.SetTip(weg, "Foto verwijderen")
      AddHandler weg.Click, Async Sub(s, e)
                              ' The button itself is passed along with the werkbon number and the
                              ' photo.
                              Await VerwijderFotoAsync(weg, nummer, f)
                            End Sub
      DockPanel.SetDock(weg, Dock.Right)
      naamrij.Children.Add(weg)
    End If
    naamrij.Children.Add(naam)
    Dim tegel = New StackPanel With {.Spacing = 4, .Margin = New Thickness(0, 0, 12, 12)}
    tegel.Children.Add(randje)
    tegel.Children.Add(naamrij)
    Return (tegel, miniatuur, randje)
  End Function

  ''' <summary>
  ''' An id of 0 and an id already chosen are both ignored. _gewijzigd is raised only for user
  ''' actions and stays quiet while VulExtra is filling.
  ''' </summary>
  Private Sub VoegTechniekerToe(id As Integer)
    If id <> 0 AndAlso Not _gekozen.Contains(id) Then
      _gekozen.Add(id)
      ToonTechniekers()
      If Not _vullen Then _gewijzigd?.Invoke()
    End If
  End Sub

  ' de gekozen techniekers als knoppen vóór de keuzelijst; klikken haalt er een weg
  Private Sub ToonTechniekers()
    ' Every child except the last is removed. The buttons are then inserted before that last child
    ' at rising positions, so their order follows _gekozen.
    While _techniekers.Children.Count > 1
      _techniekers.Children.RemoveAt(0)
    End While
    Dim positie = 0
    For Each id In _gekozen
      ' An id that is missing from the employee list still gets a button, labelled with the bare
      ' number.
      Dim naam = If(_lijsten.Werknemers.FirstOrDefault(Function(w) w.Id = id)?.Naam, VtF($"werknemer {id}"))
      Dim knop = New Button With {.Content = naam & If(_magBewaren, "  ×", ""), .Margin = New Thickness(0, 0, 6, 6), .IsEnabled = _magBewaren}
      knop.Classes.Add("Secondary")
      ToolTip.SetTip(knop, "Klik om weg te halen")
      ' Each button's handler removes its own id and then redraws the row.
      Dim weg = id
      AddHandler knop.Click, Sub(s, e)
                               _gekozen.Remove(weg)
                               ToonTechniekers()
                               If Not _vullen Then _gewijzigd?.Invoke()
                             End Sub
      _techniekers.Children.Insert(positie, knop)
      positie += 1
    Next
    ' The choice list offers only employees not yet chosen, so the same technician cannot be added
    ' twice from it. It is hidden when the werkbon is read-only.
    _kiesTechnieker.ItemsSource = _lijsten.Werknemers.Where(Function(w) Not _gekozen.Contains(w.Id)).ToList()
    _kiesTechnieker.IsVisible = _magBewaren
  End Sub

  Public Overrides Sub VulExtra(doc As Verkoopdocument, magBewaren As Boolean)
    Dim bon = CType(doc, Werkbon)
    ' The Finally block resets _vullen even if filling throws, so later edits are still reported.
    _vullen = True
    Try
      _magBewaren = magBewaren
      _afgewerkt.IsChecked = bon.IsAfgewerkt
      _geannuleerd.IsChecked = bon.IsGeannuleerd
      _inAanvraag.IsChecked = bon.InAanvraag
      _gepland.IsChecked = bon.Gepland
      _naarCloud.IsChecked = bon.NaarCloud
      _vervolgbon.IsChecked = bon.Vervolgbon
      _bonBinnen.IsChecked = bon.BonBinnen
      _inBestelling.IsChecked = bon.InBestelling
      _voorUitvoering.IsChecked = bon.VoorUitvoering
      _betaald.IsChecked = bon.Betaald
      _voorafbetaald.IsChecked = bon.Voorafbetaald
      ToonMeerKnop()
      ' onderaan links: onze referentie, onze interne opmerking
      _onzeRef.Text = bon.OnzeReferentie
      _intern.Text = bon.InterneOpmerking
      ' het tabblad "Extra": de drie vrije velden, met de eigen namen van de onderneming
      Dim waarden As String() = {bon.ExtraVeld1, bon.ExtraVeld2, bon.ExtraVeld3}
      For n = 0 To 2
        _veldWaarden(n).Text = If(waarden(n), "")
        ' When fewer than three field names are configured, the missing name boxes stay empty.
        _veldNaamVakken(n).Text = If(n < _veldNamen.Length, _veldNamen(n), "")
      Next
      ' This is reset after the names are filled, so loaded names do not count as renamed.
      _namenGewijzigd = False
      ToonVeldNamen()
      ' namen bewerken: enkel zolang de werkbon nog niet vastligt
      _namenWijzigen.IsVisible = magBewaren
      ' The photo cache is cleared only when another werkbon is loaded. Refilling the same one
      ' keeps the photos already shown.
      If bon.Nummer <> _huidigNummer Then _fotosVan = Nothing
      _aantalFotos = bon.AantalFotos
      _van.Text = UurTekst(bon.AfspraakVan)
      _tot.Text = UurTekst(bon.AfspraakTot)
      _km.Text = Getal(bon.Afstand)
      _forfait.Text = Getal(bon.Forfait)
      _kmFactureren.IsChecked = bon.KmFactureren
      ' Check boxes and hour and number boxes are disabled. The text fields below are made
      ' read-only instead, which keeps their text selectable.
      For Each controle As Control In New Control() {_afgewerkt, _geannuleerd, _van, _tot, _km, _forfait, _kmFactureren, _kmBerekenen,
                            _inAanvraag, _gepland, _naarCloud, _vervolgbon, _bonBinnen, _inBestelling, _voorUitvoering, _betaald, _voorafbetaald}
        controle.IsEnabled = magBewaren
      Next
      _onzeRef.IsReadOnly = Not magBewaren
      _intern.IsReadOnly = Not magBewaren
      For Each veld In _veldWaarden
        veld.IsReadOnly = Not magBewaren
      Next
      ' This is set after the number comparison above, which needs the previous value.
      _huidigNummer = bon.Nummer
      If _afspraakMail IsNot Nothing Then
        ' The mail button works only for a saved werkbon that is not cancelled.
        _afspraakMail.IsEnabled = bon.Nummer <> "" AndAlso Not bon.IsGeannuleerd
        Dim eerstBewaren = "Eerst bewaren: de mail gebruikt de bewaarde werkbon."
        Dim tip = Vertaalhaak.Nederlands(_afspraakMail, ToolTip.TipProperty)
        ' The current tooltip is remembered unless it is the "save first" text. A werkbon that
        ' goes from unsaved to saved then gets the normal tooltip back.
        If Not eerstBewaren.Equals(tip) Then _afspraakMailTip = tip
        ToolTip.SetTip(_afspraakMail, If(bon.Nummer = "", eerstBewaren, _afspraakMailTip))
      End If
      ' de techniekers, in de opgeslagen volgorde; bij een nieuwe werkbon de eigen werknemer uit de voorkeuren
      _gekozen.Clear()
      _gekozen.AddRange(bon.Werknemers)
      ' A default technician is added only for a new werkbon with nobody chosen, when the
      ' preference is on and the preferred id is nonzero and exists in the employee list.
      If bon.Nummer = "" AndAlso _gekozen.Count = 0 AndAlso _voorkeuren.TechniekerBijNieuweWerkbon AndAlso _voorkeuren.WerknemerId <> 0 AndAlso Not _gekozen.Contains(_voorkeuren.WerknemerId) AndAlso
         _lijsten.Werknemers.Any(Function(x) x.Id = _voorkeuren.WerknemerId) Then _gekozen.Add(_voorkeuren.WerknemerId)
      ' het contract van de laatste urenlijn
      _laatsteContract = If(bon.Lijnen.LastOrDefault(Function(l) l.IsUren)?.ContractId, 0)
      ' Called after _gekozen is filled, so the buttons and the choice list match the loaded
      ' werkbon.
      ToonTechniekers()
      ' de staat
      Dim stukken As New List(Of String)
      If bon.IsGefactureerd Then stukken.Add(Vt("gefactureerd", "werkbon"))
      ' "doorgeboekt" is left out once the werkbon is invoiced: with both flags set, only
      ' "gefactureerd" is shown.
      If bon.IsDoorgeboekt AndAlso Not bon.IsGefactureerd Then stukken.Add(Vt("doorgeboekt", "werkbon"))
      If bon.IsGeblokkeerd Then stukken.Add(Vt("geblokkeerd in TALTENIX", "werkbon"))
      _staat.Text = If(stukken.Count = 0, "", VtF($"Deze werkbon is {String.Join(", ", stukken)}."))
    Finally
      _vullen = False
    End Try
  End Sub

  ''' <summary>
  ''' A null (indeterminate) check box is stored as False. Every text is trimmed except
  ''' InterneOpmerking, which is kept exactly as typed. Unreadable hours become no appointment, and
  ''' unreadable numbers become 0.
  ''' </summary>
  Public Overrides Sub LeesExtra(doc As Verkoopdocument)
    Dim bon = CType(doc, Werkbon)
    bon.IsAfgewerkt = _afgewerkt.IsChecked.GetValueOrDefault()
    bon.IsGeannuleerd = _geannuleerd.IsChecked.GetValueOrDefault()
    bon.InAanvraag = _inAanvraag.IsChecked.GetValueOrDefault()
    bon.Gepland = _gepland.IsChecked.GetValueOrDefault()
    bon.NaarCloud = _naarCloud.IsChecked.GetValueOrDefault()
    bon.Vervolgbon = _vervolgbon.IsChecked.GetValueOrDefault()
    bon.BonBinnen = _bonBinnen.IsChecked.GetValueOrDefault()
    bon.InBestelling = _inBestelling.IsChecked.GetValueOrDefault()
    bon.VoorUitvoering = _voorUitvoering.IsChecked.GetValueOrDefault()
    bon.Betaald = _betaald.IsChecked.GetValueOrDefault()
    bon.Voorafbetaald = _voorafbetaald.IsChecked.GetValueOrDefault()
    bon.OnzeReferentie = If(_onzeRef.Text, "").Trim()
    bon.InterneOpmerking = If(_intern.Text, "")
    bon.ExtraVeld1 = If(_veldWaarden(0).Text, "").Trim()
    bon.ExtraVeld2 = If(_veldWaarden(1).Text, "").Trim()
    bon.ExtraVeld3 = If(_veldWaarden(2).Text, "").Trim()
    bon.AfspraakVan = LeesUur(_van.Text)
    bon.AfspraakTot = LeesUur(_tot.Text)
    bon.Afstand = LeesGetal(_km.Text)
    bon.Forfait = LeesGetal(_forfait.Text)
    bon.KmFactureren = _kmFactureren.IsChecked.GetValueOrDefault()
    ' de toegekende werknemers, in de gekozen volgorde
    bon.Werknemers = New List(Of Integer)(_gekozen)
  End Sub


  ' Uren: "9u30", "9.30", "9:30" — "5" (= 5:00) — "17h45" — leeg = geen afspraak
  Private Shared Function LeesUur(tekst As String) As TimeSpan?
    ' "u", "." and "h" all become ":", and trailing colons are cut off. So "9u30" becomes "9:30",
    ' "17h45" becomes "17:45", and "9u" becomes "9", which the digits branch reads as 9:00.
    Dim o = If(tekst, "").Trim.ToLowerInvariant.Replace("u", ":").Replace(".", ":").Replace("h", ":").TrimEnd(":"c)
    If o = "" Then Return Nothing
    Dim uu, mm As Integer
    If o.Contains(":"c) Then
      Dim delen = o.Split(":"c)
      If Not Integer.TryParse(delen(0), uu) Then Return Nothing
      ' An empty minute part counts as 0 and parts after the second are ignored, so "9:30:15"
      ' gives 9:30. "9:5" gives 9:05.
      If delen.Length > 1 AndAlso delen(1) <> "" AndAlso Not Integer.TryParse(delen(1), mm) Then Return Nothing
    ElseIf o.All(AddressOf Char.IsDigit) Then
      ' Without a separator, the last two digits are the minutes: "930" gives 9:30, "1745" gives
      ' 17:45, and "5" gives 5:00.
      If o.Length <= 2 Then
        uu = Integer.Parse(o)
      Else
        uu = Integer.Parse(o.Substring(0, o.Length - 2))
        mm = Integer.Parse(o.Substring(o.Length - 2))
      End If
    Else
      Return Nothing
    End If
    ' Out-of-range values are rejected: "2460" gives hour 24, so the result is Nothing.
    If uu < 0 OrElse uu > 23 OrElse mm < 0 OrElse mm > 59 Then Return Nothing
    Return New TimeSpan(uu, mm, 0)
  End Function

  Private Shared Function LeesGetal(tekst As String) As Double
    Dim g As Double
    ' Unreadable text gives 0, the same as an empty field.
    If Not LijnRij.LeesGetal(tekst, g) Then Return 0
    Return g
  End Function

  Private Shared Function Getal(d As Double) As String
    ' Zero is shown as an empty field, which LeesGetal reads back as 0. Other values keep at most
    ' two decimals: 12.345 shows as 12.35, with the current culture's decimal separator.
    Return If(d = 0, "", d.ToString("0.##", Globalization.CultureInfo.CurrentCulture))
  End Function

  Private Shared Function UurTekst(t As TimeSpan?) As String
    ' The escaped colon keeps the format literal: 9:05 becomes "09:05".
    Return If(t.HasValue, t.Value.ToString("hh\:mm"), "")
  End Function

  ' Een leesbaar uur komt netjes als uu:mm in het veld; onleesbare tekst blijft staan.
  Private Shared Sub MaakUurOp(veld As TextBox)
    ' For example, "930" is rewritten as "09:30".
    Dim uur = LeesUur(veld.Text)
    If uur.HasValue Then veld.Text = UurTekst(uur)
  End Sub

  ' de lijnknop voegt uren toe
  Public Overrides Function LijnKnopAsync(vanaf As Control, doc As Verkoopdocument) As Task(Of DocumentLijn)
    ' The third argument is passed as Nothing.
    Return UrenAsync(vanaf, doc, Nothing)
  End Function

  ' een veld met een labeltje erboven
  Private Shared Function Blok(label As String, c As Control) As StackPanel
    Dim b = New StackPanel With {.Spacing = 6}
    b.Children.Add(Kaart.CreateTextBlock(label, "FieldLabel"))
    b.Children.Add(c)
    Return b
  End Function

End Class
