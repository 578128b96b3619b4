Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Controls.Primitives
Imports Avalonia.Input
Imports Avalonia.Interactivity
Imports Avalonia.Layout
Imports Avalonia.Media
Imports Avalonia.Threading
Imports PrivoNix.Beheer
Imports PrivoNix.Documenten
Imports PrivoNix.Relaties

''' <summary>
''' Window with two modes chosen by the constructor. With an Artikel callback it browses catalogues
''' and shows prices. With an ElementKandidaat callback it browses the groups of one or more soorten
''' and can act as a drag source.
''' </summary>
Public Class Bibliotheek
    Inherits Window

    ''' <summary>Onthoudt welke <i>catalogus</i> men voor het laatst koos — zo start
    ''' men de volgende keer op dezelfde catalogus.</summary>
    Private Shared _laatsteCatalogus As Integer

    Private ReadOnly _diensten As Diensten
    Private ReadOnly _relatieId As Integer
    Private ReadOnly _prijsbepaling As Prijsbepaling
    Private ReadOnly _toevoegen As Action(Of Artikel, Double)
    Private ReadOnly _catalogus As ComboBox, _zoek As TextBox, _groepen As ListBox
    Private ReadOnly _grid As DataGrid
    Private ReadOnly _aantal As TextBox, _toestand As TextBlock
    ''' <summary>
    ''' Token source of the most recent search. Each new search cancels it and replaces it.
    ''' </summary>
    Private _bezig As System.Threading.CancellationTokenSource
    ''' <summary>
    ''' Counts rows added or dragged while this window is open. It survives new searches and is
    ''' shown in the status text.
    ''' </summary>
    Private _toegevoegd As Integer
    ''' <summary>
    ''' Set while lists are filled from code, so the SelectionChanged handlers that fire from that
    ''' do not start extra loads or searches.
    ''' </summary>
    Private _vullen As Boolean

    ' ── Het terrein voor bv. de *elementen* van een kostprijsblok (geen catalogi):
    '    er is een *soort* en die kiest men boven de zoekbalk. Dan werkt de
    '    bibliotheek met *kandidaten* (PrivoNix.Beheer.ElementKandidaat) en meldt
    '    men een keuze via _toevoegenSoort. ─────────────────────────────────────────
    Private ReadOnly _toevoegenSoort As Action(Of ElementKandidaat, Double)
    ''' <summary>
    ''' Never empty after the constructor. A missing or empty array becomes {1}.
    ''' </summary>
    Private ReadOnly _soorten As Integer(), _soort As ComboBox
    Private ReadOnly _catalogusVak As StackPanel

    ''' <summary>De taal waarin de bibliotheek de artikels zoekt en toont; wordt aan
    ''' het zoeken in de catalogus meegegeven.</summary>
    Public Property Taal As Integer

    ''' <summary>Naam van het <b>artikel</b>-sleepformaat naar een offerte.</summary>
    Public Const SleepFormaat As String = "taltenix-bibliotheek"

    ''' <summary>Het sleep-object zoals het van de bibliotheek naar de offerte
    ''' (<see cref="SleepFormaat"/>) wordt meegegeven: de gekozen <i>kandidaten</i>
    ''' tezamen met het aantal. Gedeeld (procesbreed): de ontvanger leest het tijdens
    ''' de sleep. Wordt gewist zodra de sleep voorbij is.</summary>
    Public Shared Property Gesleept As List(Of (Soort As ElementKandidaat, Aantal As Double))

    ''' <summary>Onthoudt welke <i>soort</i> men voor het laatst koos voor het terrein
    ''' van de elementen — zo start men de volgende keer op dezelfde.</summary>
    Private Shared _laatsteSoort As Integer = 1

    ''' <summary>Bibliotheek voor een document (catalogusregels): catalogus, groep en zoeken.</summary>
    Public Sub New(diensten As Diensten, relatieId As Integer, prijsbepaling As Prijsbepaling, toevoegen As Action(Of Artikel, Double))
        ' Catalogue mode is soort 1 only, with no ElementKandidaat callback, so the price columns
        ' are shown and dragging stays off.
        Me.New(diensten, relatieId, prijsbepaling, toevoegen, Nothing, {1})
    End Sub

    ''' <summary>Bibliotheek voor het <i>terrein</i> van de elementen van een kostprijsblok
    ''' — zonder catalogus: een <i>soort</i> kiezen en (desgewenst) zoeken. De keuzes komen
    ''' als <see cref="ElementKandidaat"/>s met het aantal via <paramref name="toevoegen"/>.</summary>
    Public Sub New(diensten As Diensten, relatieId As Integer, soorten As Integer(), toevoegen As Action(Of ElementKandidaat, Double))
        Me.New(diensten, relatieId, Nothing, Nothing, toevoegen, soorten)
    End Sub

    Private Sub New(diensten As Diensten, relatieId As Integer, prijsbepaling As Prijsbepaling, toevoegen As Action(Of Artikel, Double), toevoegenSoort As Action(Of ElementKandidaat, Double), soorten As Integer())
        _diensten = diensten
        _relatieId = relatieId
        _prijsbepaling = prijsbepaling
        _toevoegen = toevoegen
        _toevoegenSoort = toevoegenSoort
        ' Defaulting to {1} lets HuidigeSoort index _soorten(0) without a length check.
        _soorten = If(soorten Is Nothing OrElse soorten.Length = 0, {1}, soorten)
        Title = "Bibliotheek"
        Width = 1400
        Height = 780
        WindowStartupLocation = WindowStartupLocation.CenterOwner

        ' links: catalogus + zoekbalk + groepen
        Dim links As New DockPanel() With {.Margin = New Thickness(0, 0, 12, 0)}
        Dim bovenkant As New StackPanel() With {.Spacing = 8, .Margin = New Thickness(0, 0, 0, 8)}
        _catalogus = New ComboBox() With {.HorizontalAlignment = HorizontalAlignment.Stretch, .PlaceholderText = "Catalogus"}
        _catalogusVak = New StackPanel() With {.Spacing = 8}
        _zoek = New TextBox() With {.Watermark = "Zoek in deze catalogus: code of woorden…"}
        _groepen = New ListBox()
        _aantal = New TextBox() With {.Text = "1", .Width = 80, .HorizontalContentAlignment = HorizontalAlignment.Right}
        _toestand = Kaart.CreateTextBlock("", "Muted")
        _soort = New ComboBox() With {.HorizontalAlignment = HorizontalAlignment.Stretch}
        ' The soort choice appears only when there is something to choose. With one soort,
        ' HuidigeSoort ignores the combo box.
        If _soorten.Length > 1 Then
            bovenkant.Children.Add(Kaart.CreateTextBlock("Soort", "FieldLabel"))
            bovenkant.Children.Add(_soort)
        End If
        _catalogusVak.Children.Add(Kaart.CreateTextBlock("Catalogus", "FieldLabel"))
        _catalogusVak.Children.Add(_catalogus)
        bovenkant.Children.Add(_catalogusVak)
        bovenkant.Children.Add(_zoek)
        bovenkant.Children.Add(Kaart.CreateTextBlock("Groepen", "FieldLabel"))
        DockPanel.SetDock(bovenkant, Dock.Top)
        links.Children.Add(bovenkant)
        links.Children.Add(_groepen)

        ' rechts: artikelen-rooster + de onderbalk (aantal, toevoegen, sluiten)
        _grid = New DataGrid() With {
            .AutoGenerateColumns = False, .IsReadOnly = True,
            .SelectionMode = DataGridSelectionMode.Extended             ' meerdere tegelijk toevoegen
        }
        _grid.Columns.Add(Kolom.Tekst("Code", "Artikelcode", 150, 0))
        _grid.Columns.Add(Kolom.Lang("Omschrijving", "Omschrijving", 300, , 3))
        _grid.Columns.Add(Kolom.Tekst("Eenheid", "Eenheid", 70, 0))
        ' The column set is fixed at construction by the mode. Element mode shows cost price at
        ' most, never price or margin.
        If _toevoegenSoort IsNot Nothing Then
            ' Het terrein van de elementen van een kostprijsblok: alleen de kostprijs
            ' van een kandidaat — geen prijs of marge.
            If Not diensten.KostprijzenVerborgen Then _grid.Columns.Add(Kolom.Rechts("Kostprijs", "Kostprijs", "{0:#,##0.00}", 110))
        Else
            _grid.Columns.Add(Kolom.Rechts("Prijs", "Prijs", "{0:#,##0.00}", 100))
            _grid.Columns.Add(Kolom.Lang("Prijs volgens", "Prijsbron", 150, , 1))
            ' Kostprijs en marge niet tonen als ze verborgen zijn.
            If Not diensten.KostprijzenVerborgen Then
                _grid.Columns.Add(Kolom.Rechts("Kostprijs", "Kostprijs", "{0:#,##0.00}", 95))
                _grid.Columns.Add(Kolom.Rechts("Marge", "Marge", "{0:0.0} %", 80))
            End If
        End If

        Dim toevoegenKnop As New Button() With {.Content = "Toevoegen"}
        toevoegenKnop.Classes.Add("Primary")
        Dim sluiten As New Button() With {.Content = "Sluiten"}
        sluiten.Classes.Add("Secondary")
        AddHandler toevoegenKnop.Click, Sub() VoegToe()
        AddHandler sluiten.Click, Sub() Close()
        Dim onderbalk As New DockPanel() With {.Margin = New Thickness(0, 10, 0, 0)}
        Dim rechterknoppen As New StackPanel() With {.Orientation = Orientation.Horizontal, .Spacing = 8}
        Dim aantalKop = Kaart.CreateTextBlock("Aantal", "FieldLabel")
        aantalKop.VerticalAlignment = VerticalAlignment.Center
        rechterknoppen.Children.Add(aantalKop)
        rechterknoppen.Children.Add(_aantal)
        rechterknoppen.Children.Add(toevoegenKnop)
        rechterknoppen.Children.Add(sluiten)
        DockPanel.SetDock(rechterknoppen, Dock.Right)
        onderbalk.Children.Add(rechterknoppen)
        _toestand.VerticalAlignment = VerticalAlignment.Center
        onderbalk.Children.Add(_toestand)

        Dim rechts As New DockPanel()
        DockPanel.SetDock(onderbalk, Dock.Bottom)
        rechts.Children.Add(onderbalk)
        rechts.Children.Add(_grid)

        Dim samen As New Grid() With {.Margin = New Thickness(14), .ColumnDefinitions = New ColumnDefinitions("320,*")}
        samen.Children.Add(links)
        Grid.SetColumn(rechts, 1)
        samen.Children.Add(rechts)
        Content = samen

        AddHandler _catalogus.SelectionChanged, Async Sub(s, e)
                                                    ' Skips the event raised while StartAsync fills the
                                                    ' list. StartAsync records the catalogue and loads
                                                    ' the groups itself after filling.
                                                    If _vullen Then Return
                                                    ' Stores 0 when nothing is selected.
                                                    _laatsteCatalogus = If(TryCast(_catalogus.SelectedItem, Keuze)?.Waarde, 0)
                                                    Await GroepenAsync()
                                                    Zoek(0)
                                                End Sub
        ' Also suppressed while GroepenAsync resets the list to index 0. The caller then searches
        ' once itself.
        AddHandler _groepen.SelectionChanged, Sub() If Not _vullen Then Zoek(0)
        ' Bij een wissel van soort: zoekbalk en catalogusvak aanpassen, de groepen
        ' van die soort laden en opnieuw zoeken.
        AddHandler _soort.SelectionChanged, Async Sub(s, e)
                                                If _vullen Then Return
                                                _laatsteSoort = HuidigeSoort()
                                                ToonSoort()
                                                Await GroepenAsync()
                                                Zoek(0)
                                            End Sub
        ' Typing waits 350 ms. Each keystroke cancels the pending search, so only the last pause
        ' triggers a query.
        AddHandler _zoek.TextChanged, Sub() Zoek(350)
        EnterOpent.Aan(_grid)                 ' Enter/Space kiest de geselecteerde rij
        AddHandler _grid.DoubleTapped, Sub() VoegToe()

        ' Sleepbron: de geselecteerde rijen kunnen in een offerte geschoven worden.
        MaakSleepbron()
        ' Escape sluit de bibliotheek, ongeacht de focus.
        AddHandler KeyDown, Sub(s, e)
                                If e.Key = Key.Escape Then Close()
                            End Sub
        AddHandler Opened, Async Sub(s, e) Await StartAsync()
    End Sub

    ''' <summary>De gekozen <i>soort</i> — het terrein van de elementen.
    ''' Bij slechts één soort is er geen keuze, dan ís dit die soort.</summary>
    Private Function HuidigeSoort() As Integer
        If _soorten.Length = 1 Then Return _soorten(0)
        ' SelectedIndex is -1 with no selection. It is clamped into range, so -1 picks the first
        ' soort.
        Return _soorten(Math.Max(0, Math.Min(_soort.SelectedIndex, _soorten.Length - 1)))
    End Function

    ''' <summary>De naam van een soort, zoals in de soortkeuze getoond.</summary>
    Private Shared Function SoortNaam(type As Integer) As String
        Select Case type
            Case 1 : Return "Materiaal (catalogi)"
            Case 2 : Return "Arbeid"
            Case 3 : Return "Materieel"
            Case 4 : Return "Onderaanneming"
            Case 5 : Return "Elementen"
            Case Else : Return BeheerDefinities.TypeNaam(type)
        End Select
    End Function

    ''' <summary>Past de zoekbalk en het catalogusvak aan de gekozen soort aan: een
    ''' <i>materiaal</i> werkt met catalogi, de andere soorten direct over de groepen der soort.</summary>
    Private Sub ToonSoort()
        ' Soort 1 is the only soort that works through catalogues. All others search their groups
        ' directly.
        Dim isMateriaal = HuidigeSoort() = 1
        _catalogusVak.IsVisible = isMateriaal
        _zoek.Watermark = If(isMateriaal, "Zoek in deze catalogus: code of woorden…", VertaalFuncties.VtF($"Zoek in {VertaalFuncties.Vt(SoortNaam(HuidigeSoort())).ToLowerInvariant()}: code of woorden…"))
    End Sub

    ''' <summary>Maakt van het rooster een sleepbron (alleen voor het terrein van de
    ''' elementen): de geselecteerde rijen kunnen naar een offerte gesleept worden.</summary>
    Private Sub MaakSleepbron()
        ' Dragging exists only in element mode. Catalogue rows can only be added through the
        ' button, a double-tap or Enter.
        If _toevoegenSoort Is Nothing Then Return
        ToolTip.SetTip(_grid, "Dubbelklik of Toevoegen, of sleep een artikel naar de offerte (boven of onder een lijn).")
        ' We onthouden het begin van de muisdruk op de tabel.
        _grid.AddHandler(InputElement.PointerPressedEvent,
            Sub(s As Object, e As PointerPressedEventArgs) _sleepVan = If(e.GetCurrentPoint(_grid).Properties.IsLeftButtonPressed AndAlso e.ClickCount = 1,
                                                                          New Point?(e.GetPosition(Me)), New Point?()),
            RoutingStrategies.Tunnel, True)
        ' Like the press handler, this is registered as a tunnel handler that also sees handled
        ' events. The grid's own selection handling therefore cannot hide the release, which ends
        ' any pending drag.
        _grid.AddHandler(InputElement.PointerReleasedEvent, Sub(s As Object, e As PointerReleasedEventArgs) _sleepVan = Nothing, RoutingStrategies.Tunnel, True)
        _grid.AddHandler(InputElement.PointerMovedEvent, Async Sub(s As Object, e As PointerEventArgs)
                                                             ' pas slepen na een verplaatsing van 8 pixels met de linkerknop ingedrukt
                                                             If Not _sleepVan.HasValue Then Return
                                                             Dim wijzer = e.GetCurrentPoint(_grid)
                                                             If Not wijzer.Properties.IsLeftButtonPressed Then Return
                                                             Dim stand = e.GetPosition(Me)
                                                             ' Threshold on the sum of horizontal and vertical
                                                             ' movement. A move of 5 by 4 pixels gives 9 and
                                                             ' starts the drag; 4 by 3 gives 7 and does not.
                                                             If Math.Abs(stand.X - _sleepVan.Value.X) + Math.Abs(stand.Y - _sleepVan.Value.Y) < 8 Then Return
                                                             ' Cleared before the drag so one press starts at
                                                             ' most one drag.
                                                             _sleepVan = Nothing
                                                             Dim gekozen = _grid.SelectedItems.OfType(Of Artikel)().ToList()
                                                             If gekozen.Count = 0 Then Return
                                                             Dim soort = HuidigeSoort()
                                                             Dim aantal = GekozenAantal()
                                                             ' The payload travels through the shared Gesleept,
                                                             ' not the DataObject. The DataObject carries only
                                                             ' the format marker. It must be set before
                                                             ' DoDragDrop because the receiver reads it during
                                                             ' the drag.
                                                             Gesleept = gekozen.Select(Function(p) (New ElementKandidaat() With {.Type = soort, .TypeNaam = BeheerDefinities.TypeNaam(soort), .Id = p.Id, .Code = p.Artikelcode, .Omschrijving = p.Omschrijving, .Eenheid = p.Eenheid, .Kostprijs = p.Kostprijs}, aantal)).ToList()
                                                             Dim sleepData = New DataObject()
                                                             sleepData.Set(SleepFormaat, "artikels")
                                                             Dim resultaat = Await DragDrop.DoDragDrop(e, sleepData, DragDropEffects.Copy)
                                                             ' Only a drop that was accepted counts toward the
                                                             ' total and resets the quantity.
                                                             If resultaat <> DragDropEffects.None Then
                                                                 _toegevoegd += gekozen.Count
                                                                 _toestand.Text = VertaalFuncties.VtF($"{String.Join(", ", gekozen.Select(Function(p) p.Artikelcode).Take(3))}{If(gekozen.Count > 3, " …", "")} naar de offerte gesleept ({_toegevoegd} in totaal).")
                                                                 _aantal.Text = "1"
                                                             End If
                                                             ' Cleared after every drag, dropped or not, so a
                                                             ' later drop cannot see stale rows.
                                                             Gesleept = Nothing
                                                         End Sub,
                     RoutingStrategies.Direct Or RoutingStrategies.Bubble, True)
    End Sub

    Private _sleepVan As Point?     ' het begin van de muisdruk op de tabel

    ''' <summary>Het gekozen aantal: bij een foutief getal, geen getal of nul wordt
    ''' één gehanteerd.</summary>
    Private Function GekozenAantal() As Double
        Dim aantal As Double
        ' Zero or unparsable text becomes 1. A negative number passes through unchanged.
        If Not LijnRij.LeesGetal(_aantal.Text, aantal) OrElse aantal = 0 Then aantal = 1
        Return aantal
    End Function

    Private Async Function StartAsync() As Task
        Dim catalogi As List(Of Keuze)
        Try
            Dim keuzelijsten = Await _diensten.Beheer.KeuzelijstenAsync()
            catalogi = keuzelijsten.Van("catalogus")
        Catch ex As Exception
            _toestand.Text = VertaalFuncties.Vt("Catalogi laden lukte niet: ") & ex.Message
            Return
        End Try
        _vullen = True
        _catalogus.ItemsSource = catalogi
        ' Falls back to the first catalogue when the remembered one is not in the list. An empty
        ' list leaves nothing selected.
        _catalogus.SelectedItem = If(catalogi.FirstOrDefault(Function(c) c.Waarde = _laatsteCatalogus), catalogi.FirstOrDefault())
        _soort.ItemsSource = _soorten.Select(AddressOf SoortNaam).ToList()
        ' IndexOf gives -1 when the remembered soort is not among this window's soorten. That
        ' becomes index 0.
        _soort.SelectedIndex = Math.Max(0, Array.IndexOf(_soorten, _laatsteSoort))
        _vullen = False
        ToonSoort()
        ' de gekozen catalogus onthouden, dan de groepen laden en zoeken
        _laatsteCatalogus = If(TryCast(_catalogus.SelectedItem, Keuze)?.Waarde, 0)
        Await GroepenAsync()
        Zoek(0)
        _zoek.Focus()    ' de focus in het zoeksel: begin meteen te typen
    End Function

    ''' <summary>Vult de lijst van groepen, met "(alle groepen)" bovenaan: bij materiaal
    ''' de groepen van de gekozen catalogus, bij een andere soort de groepen van die soort.
    ''' Lukt het laden niet, dan blijft alleen "(alle groepen)" over.</summary>
    Private Async Function GroepenAsync() As Task
        ' 0 when no catalogue is selected.
        Dim catalogi = If(TryCast(_catalogus.SelectedItem, Keuze)?.Waarde, 0)
        Dim soort = HuidigeSoort()
        Dim keuzes = New List(Of Keuze) From {New Keuze() With {.Waarde = 0, .Tekst = "(alle groepen)"}}
        Try
            ' Materiaal without a catalogue gets only "(alle groepen)". Other soorten ignore the
            ' catalogue and pass 0.
            If soort = 1 AndAlso catalogi <> 0 Then keuzes.AddRange(Await _diensten.Beheer.GroepenAsync(1, catalogi))
            If soort <> 1 Then keuzes.AddRange(Await _diensten.Beheer.GroepenAsync(soort, 0))
        Catch
        End Try
        ' A newer choice of catalogue or soort loads its own groups; this result is outdated.
        If catalogi <> If(TryCast(_catalogus.SelectedItem, Keuze)?.Waarde, 0) OrElse soort <> HuidigeSoort() Then Return
        ' Replacing the list and selecting index 0 would otherwise trigger a search from the
        ' groups handler.
        _vullen = True
        _groepen.ItemsSource = keuzes
        _groepen.SelectedIndex = 0
        _vullen = False
    End Function

    ''' <summary>Zoekt in de bibliotheek binnen de gekozen catalogus, groep en soort
    ''' (hoogstens 300 resultaten). <paramref name="wachten"/> (in ms) voert een korte
    ''' pauze in; een nieuwe aanvraag annuleert de vorige.</summary>
    Private Sub Zoek(wachten As Integer)
        ' Cancels the running or waiting search. Its result checks then drop its output.
        _bezig?.Cancel()
        _bezig = New System.Threading.CancellationTokenSource()
        Dim bezig = _bezig     ' vastgelegd: een latere aanvraag vervangt _bezig, deze zoekopdracht houdt haar eigen token
        ' Posted, so even Zoek(0) runs after the current event. Catalogue, group and search text
        ' are read when it runs, not when it was requested.
        Dispatcher.UIThread.Post(
            Async Sub()
                Try
                    ' A cancel during the wait throws OperationCanceledException, which is caught
                    ' silently below.
                    If wachten > 0 Then Await Task.Delay(wachten, bezig.Token)
                    Dim catalogi = If(TryCast(_catalogus.SelectedItem, Keuze)?.Waarde, 0)
                    Dim groepering = If(TryCast(_groepen.SelectedItem, Keuze)?.Waarde, 0)
                    Dim zoeksel = If(_zoek.Text, "").Trim()
                    _toestand.Text = "zoeken…"
                    Dim soort = HuidigeSoort()
                    ' Het terrein der elementen: een soort, zonder catalogus — kandidaten.
                    If soort <> 1 Then
                        ' Limited to 300. A full 300 is reported as a truncated result.
                        Dim kandidaten = Await _diensten.Beheer.BibliotheekAsync(soort, groepering, zoeksel, 300, bezig.Token)
                        ' A newer search may have started during the await. Its results must not
                        ' be overwritten by these.
                        If bezig.IsCancellationRequested Then Return
                        ' Candidates are wrapped as Artikel so the same columns, add and drag code
                        ' apply. The Id, code and cost price are copied back into an
                        ' ElementKandidaat when adding.
                        _grid.ItemsSource = kandidaten.Select(Function(k) New Artikel() With {.Id = k.Id, .Artikelcode = k.Code, .Omschrijving = k.Omschrijving, .Eenheid = k.Eenheid, .Kostprijs = k.Kostprijs, .Prijsbron = "kostprijs"}).ToList()
                        _toestand.Text = If(kandidaten.Count >= 300, VertaalFuncties.Vt("De eerste 300: kies een groep of zoek verder."), $"{kandidaten.Count} {VertaalFuncties.Vt(SoortNaam(soort)).ToLowerInvariant()}") & If(_toegevoegd > 0, VertaalFuncties.VtF($" · {_toegevoegd} lijn(en) toegevoegd"), "")
                        Return
                    End If
                    ' eerst alleen op code, daarna ook in de omschrijving
                    Dim artikels = Await _diensten.Artikelen.BibliotheekAsync(catalogi, groepering, zoeksel, _relatieId, 300,
                                    False, bezig.Token, _prijsbepaling, Taal)
                    ' Same stale-result check as in element mode.
                    If bezig.IsCancellationRequested Then Return
                    _grid.ItemsSource = artikels
                    ' The description search runs only from two characters on. Shorter input keeps
                    ' the code-only result.
                    If zoeksel.Length >= 2 Then
                        ' de resultaten op code staan er al — de omschrijving volgt
                        _toestand.Text = VertaalFuncties.VtF($"{artikels.Count} op code · ook in de omschrijving zoeken…") & If(groepering = 0, VertaalFuncties.Vt(" (in een grote catalogus kan dat even duren; een groep kiezen gaat sneller)"), "")
                        artikels = Await _diensten.Artikelen.BibliotheekAsync(catalogi, groepering, zoeksel, _relatieId, 300,
                                        True, bezig.Token, _prijsbepaling, Taal)
                        ' The second query is the slow one, so a newer search is especially likely
                        ' to have started by now.
                        If bezig.IsCancellationRequested Then Return
                        _grid.ItemsSource = artikels
                    End If
                    _toestand.Text = If(artikels.Count >= 300, VertaalFuncties.Vt("De eerste 300: kies een groep of zoek verder."), VertaalFuncties.VtF($"{artikels.Count} artikels")) & If(_toegevoegd > 0, VertaalFuncties.VtF($" · {_toegevoegd} lijn(en) toegevoegd"), "")
                Catch ex As OperationCanceledException
                Catch ex As Exception
                    ' A failure caused by cancellation is not shown, because a newer search owns
                    ' the status text.
                    If Not bezig.IsCancellationRequested Then _toestand.Text = VertaalFuncties.Vt("Zoeken lukte niet: ") & ex.Message
                End Try
            End Sub)
    End Sub

    ''' <summary>Voegt alle gekozen rijen toe, als artikel of als kandidaat van de
    ''' gekozen soort, elk met het ingevulde aantal; een leeg of foutief getal telt als één.</summary>
    Private Sub VoegToe()
        ' Works on every selected row, since the grid allows extended selection.
        Dim gekozen = _grid.SelectedItems.OfType(Of Artikel)().ToList()
        If gekozen.Count = 0 Then
            _toestand.Text = "Kies eerst een artikel in de lijst."
            Return
        End If
        ' One quantity applies to every selected row.
        Dim aantal = GekozenAantal()
        Dim soort = HuidigeSoort()
        For Each p In gekozen
            If _toevoegenSoort IsNot Nothing Then
                _toevoegenSoort(New ElementKandidaat() With {.Type = soort, .TypeNaam = BeheerDefinities.TypeNaam(soort),
                                                             .Id = p.Id, .Code = p.Artikelcode, .Omschrijving = p.Omschrijving,
                                                             .Eenheid = p.Eenheid, .Kostprijs = p.Kostprijs}, aantal)
            Else
                _toevoegen(p, aantal)
            End If
            ' Counts one per row, not the quantity.
            _toegevoegd += 1
        Next
        _toestand.Text = VertaalFuncties.VtF($"{String.Join(", ", gekozen.Select(Function(p) p.Artikelcode).Take(3))}{If(gekozen.Count > 3, " …", "")} toegevoegd ({_toegevoegd} in totaal).")
        ' Resets to 1 so the next addition does not reuse a larger quantity by accident.
        _aantal.Text = "1"
    End Sub
End Class
