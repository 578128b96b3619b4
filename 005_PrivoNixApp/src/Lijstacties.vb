' Attaches list actions to a DataGrid of documents or relations. These appear as a right-click
' menu and as a floating action bar once two or more rows are selected. KoppelLijstacties wires
' everything through local closures: geselecteerd turns the current selection into keys,
' bouwActies assembles the actions that apply to the screen name and the user's rights, and
' voerUit runs one action and reports its outcome or error in a dialog. Each dialog-driven action
' function below returns a summary string, and an empty string means cancelled, so nothing is
' shown or refreshed. The lookup tables are matched case-insensitively on screen name, and a
' screen missing from a table simply lacks that action.
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Controls.Primitives
Imports Avalonia.Input
Imports Avalonia.Interactivity
Imports Avalonia.Layout
Imports Avalonia.Media
Imports Avalonia.Threading
Imports Avalonia.VisualTree
Imports PrivoNix.Afdrukken
Imports PrivoNix.Aanmelding
Imports PrivoNix.Lijsten
Imports PrivoNix.Relaties

Public Module Lijstacties
    ''' <summary>
    ''' Tags every menu item and separator this module inserts, so each menu opening can remove
    ''' exactly its own entries and leave any other context-menu items in place.
    ''' </summary>
    Private Const Merk = "Lijstactie"

    ''' Van lijstscherm → rechten-menunummer (voor de rechtencheck).
    Private ReadOnly Menus As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase) From {
        {"Werkbonnen", 71}, {"Facturen", 14}, {"Offertes", 32},
        {"Verkoopoffertes", 51}, {"Orderbevestigingen", 36},
        {"Werkvoorbereidingen", 89}, {"Leveringsbonnen", 34},
        {"Dossiers", 69}, {"Projecten", 38}, {"Bestelbonnen", 35},
        {"Onderhoud", 74}, {"Aankoopfacturen", 79}
    }

    ''' Van lijstscherm → woorden voor de dialoogteksten (enkel/meervoud).
    Private ReadOnly Namen As New Dictionary(Of String, (String, String))(StringComparer.OrdinalIgnoreCase) From {
        {"Werkbonnen", ("werkbon", "werkbonnen")},
        {"Facturen", ("factuur", "facturen")},
        {"Offertes", ("offerte", "offertes")},
        {"Verkoopoffertes", ("verkoopofferte", "verkoopoffertes")},
        {"Orderbevestigingen", ("orderbevestiging", "orderbevestigingen")},
        {"Werkvoorbereidingen", ("werkvoorbereiding", "werkvoorbereidingen")},
        {"Leveringsbonnen", ("leveringsbon", "leveringsbonnen")},
        {"Dossiers", ("dossier", "dossiers")},
        {"Projecten", ("project", "projecten")},
        {"Bestelbonnen", ("bestelbon", "bestelbonnen")},
        {"Onderhoud", ("contract", "contracten")},
        {"Aankoopfacturen", ("aankoopfactuur", "aankoopfacturen")},
        {"Relaties", ("relatie", "relaties")}
    }

    ''' Van lijstscherm → documentsoort voor de lijstactie "PDF's maken".
    Private ReadOnly PdfSoorten As New Dictionary(Of String, DocumentSoort)(StringComparer.OrdinalIgnoreCase) From {
        {"Werkbonnen", DocumentSoort.Werkbon},
        {"Facturen", DocumentSoort.Factuur},
        {"Verkoopoffertes", DocumentSoort.Verkoopofferte},
        {"Orderbevestigingen", DocumentSoort.Orderbevestiging},
        {"Werkvoorbereidingen", DocumentSoort.Werkvoorbereiding},
        {"Leveringsbonnen", DocumentSoort.Leveringsbon},
        {"Bestelbonnen", DocumentSoort.Bestelbon}
    }

    ''' Lijst-sleutel → (documentsoort, documentsleutel). Een factuursleutel
    ''' met uitbreiding '|2' wordt als ontvangstbewijs gedrukt.
    Private Function PdfVan(soort As DocumentSoort, sleutel As String) As (DocumentSoort, String)
        ' A null key becomes empty before splitting, and the part before the first '|' is always
        ' the document key. Example: "1234|2" on Facturen gives (Ontvangstbewijs, "1234"), while
        ' "1234" or "1234|1" gives (Factuur, "1234").
        Dim onderdelen = (If(sleutel, "")).Split("|"c)
        ' Only invoices reinterpret the suffix; for other kinds "5|2" on Werkbon still gives
        ' (Werkbon, "5"). The Length check avoids indexing past the end for keys without '|'.
        If soort = DocumentSoort.Factuur AndAlso onderdelen.Length > 1 AndAlso onderdelen(1) = "2" Then
            Return (DocumentSoort.Ontvangstbewijs, onderdelen(0))
        End If
        Return (soort, onderdelen(0))
    End Function

    ''' "12 offertes" / "1 werkbon" — voor dialoogteksten.
    Public Function Aantal(scherm As String, n As Integer) As String
        Dim naam As (String, String)
        ' An unmapped screen falls back to generic words, so the count text never fails for a
        ' screen missing from Namen.
        If Not Namen.TryGetValue(scherm, naam) Then naam = ("lijn", "lijnen")
        ' Only n = 1 takes the singular; 0 and every other count take the plural, e.g.
        ' ("Offertes", 12) builds "12 offertes" and ("Werkbonnen", 1) builds "1 werkbon" before Vt
        ' is applied to the word.
        Return $"{n} {Vt(If(n = 1, naam.Item1, naam.Item2), "aantal")}"
    End Function

#Region "Koppelen aan een lijst"

    ''' Voorziet de DataGrid van een rechtermuisknop-menu met lijstacties voor de
    ''' gekozen lijnen, plus een actiebalk die verschijnt zodra er minstens twee
    ''' lijnen gekozen zijn. 'extra' geeft per lijstscherm de eigen lijstacties.
    Public Sub KoppelLijstacties(grid As DataGrid, d As Diensten, scherm As String,
                                 sleutel As Func(Of Object, String),
                                 open As Action(Of String), ververs As Func(Of Task),
                                 Optional extra As Func(Of IList(Of Lijstactie)) = Nothing)
        ' Without a grid or services nothing is attached and no error is raised.
        If grid Is Nothing OrElse d Is Nothing Then Return

        ' Extended selection is what allows several rows to be chosen, which the action bar and
        ' every multi-row action depend on.
        grid.SelectionMode = DataGridSelectionMode.Extended
        Bladerlijsten.Registreer(grid, scherm, sleutel, open)

        ' Evaluated anew on each call, so a clicked action works on the selection at click time.
        ' Rows whose key is null or empty are dropped, and a null SelectedItems yields an empty
        ' list.
        Dim geselecteerd = Function() As List(Of String)
                               Dim sleutels =
                                   grid.SelectedItems?.Cast(Of Object)().
                                       Select(sleutel).
                                       Where(Function(k) Not String.IsNullOrEmpty(k)).ToList()
                               Return If(sleutels, New List(Of String))
                           End Function

        ' Shared by every bouwActies call for this grid. Statuses are fetched on first need only,
        ' and a failed fetch caches an empty list, which hides the status action and is not
        ' retried.
        Dim statussen As List(Of Keuze) = Nothing

        ' Stelt de lijstacties voor dit scherm samen.
        Dim bouwActies = Async Function() As Task(Of List(Of Lijstactie))
                             ' -- Altijd: openen --
                             Dim acties As New List(Of Lijstactie) From {
                                 New Lijstactie With {.Tekst = "Openen", .Maximum = 1, .InBalk = False,
                                                      .Doe = Function(v, ks)
                                                                 ' Returns an empty string so voerUit neither
                                                                 ' refreshes nor shows a dialog; Maximum 1 keeps this
                                                                 ' action to a single selected row.
                                                                 open(ks(0))
                                                                 Return Task.FromResult("")
                                                             End Function},
                                 New Lijstactie With {.Tekst = "Openen in nieuw venster", .Maximum = 6, .InBalk = False,
                                                      .Doe = Function(v, ks)
                                                                 For Each k In ks
                                                                     ' Each key opens in its own window through
                                                                     ' d.NieuwVenster; Maximum 6 caps how many windows
                                                                     ' one click can open.
                                                                     d.NieuwVenster(Sub() open(k))
                                                                 Next
                                                                 Return Task.FromResult("")
                                                             End Function}
                             }
                             ' Screen-specific actions come right after the two open actions.
                             ' Because the PDF check below compares Tekst, an extra action named
                             ' "PDF's maken" replaces the generic one.
                             If extra IsNot Nothing Then acties.AddRange(extra())

                             ' -- PDF's maken: documenten rechtstreeks van de lijn --
                             Dim soort As DocumentSoort
                             ' The lambda captures soort, which is declared fresh inside each
                             ' bouwActies call, so every build keeps its own document kind.
                             If PdfSoorten.TryGetValue(scherm, soort) _
                                     AndAlso Not acties.Any(Function(x) x.Tekst = "PDF's maken") Then
                                 acties.Add(New Lijstactie With {
                                    .Tekst = "PDF's maken",
                                    .Uitleg = "Van elke gekozen lijn een PDF, samen in één map.",
                                    .Doe = Function(v, ks) PdfsAsync(v, d, ks, Function(k) PdfVan(soort, k))
                                 })
                             End If

                             ' -- In een relatiegroep: alleen op relatielijsten --
                             Dim relatieSoort = If(d.Lijstacties?.RelatieSoort(scherm), "")
                             ' Needs a non-empty relation kind (a missing Lijstacties service
                             ' yields ""), the group service, and change rights on menu 11. Only
                             ' exactly "leveranciers" gets the suppliers text; any other kind gets
                             ' the customers text.
                             If relatieSoort <> "" _
                                     AndAlso d.RelatieGroepen IsNot Nothing _
                                     AndAlso d.Mag(11, Toegang.Wijzigen) Then
                                 acties.Add(New Lijstactie With {
                                    .Tekst = If(relatieSoort = "leveranciers",
                                                "Leveranciers in een groep…",
                                                "Klanten in een groep…"),
                                    .Uitleg = VtF($"De {Vt(relatieSoort, "aantal")} van de gekozen lijnen (elk één keer) in een relatiegroep zetten, bv. om ze te mailen via Mailing en groepen."),
                                    .Doe = Function(v, ks) InGroepAsync(v, d, scherm, relatieSoort, ks)
                                 })
                             End If

                             ' De wijzigende acties: alleen met rechten op het menu-item.
                             Dim menuNummer As Integer
                             ' Mutating actions need the service, a screen listed in Menus and
                             ' change rights on its menu number; Relaties is absent from Menus, so
                             ' relation lists never get them.
                             If d.Lijstacties IsNot Nothing _
                                     AndAlso Menus.TryGetValue(scherm, menuNummer) _
                                     AndAlso d.Mag(menuNummer, Toegang.Wijzigen) Then
                                 ' Only the first build that reaches this point fetches the
                                 ' statuses; later builds reuse the cached list.
                                 If statussen Is Nothing Then
                                     Try
                                         statussen = Await d.Lijstacties.StatussenAsync(scherm)
                                     Catch
                                         statussen = New List(Of Keuze)()
                                     End Try
                                 End If
                                 ' A screen with no statuses gets no status action at all.
                                 If statussen.Count > 0 Then
                                     acties.Add(New Lijstactie With {
                                        .Tekst = "Status wijzigen…",
                                        .Doe = Function(v, ks) StatusAsync(v, d, scherm, ks, statussen)
                                     })
                                 End If

                                 ' Opvolgdatum zetten.
                                 If d.Lijstacties.KanOpvolgen(scherm) Then
                                     ' Follow-up, finishing and active/passive are each gated by
                                     ' their own capability check on the service for this screen.
                                     acties.Add(New Lijstactie With {
                                        .Tekst = "Opvolgdatum…",
                                        .Doe = Function(v, ks) OpvolgAsync(v, d, scherm, ks)
                                     })
                                 End If

                                 ' Afwerken
                                 If d.Lijstacties.KanAfwerken(scherm) Then
                                     acties.Add(New Lijstactie With {
                                        .Tekst = "Afgewerkt zetten",
                                        .Doe = Function(v, ks) AfwerkenAsync(v, d, scherm, ks)
                                     })
                                 End If

                                 ' Passief en weer actief zetten.
                                 If d.Lijstacties.KanPassief(scherm) Then
                                     ' Passive and reactivate come as a pair under one check;
                                     ' reactivate has InBalk False, so it appears only in the
                                     ' right-click menu.
                                     acties.Add(New Lijstactie With {
                                        .Tekst = "Passief zetten",
                                        .Uitleg = "Vinkje Actief uit: ze verdwijnen uit de lijst (Filter › Ook passieve toont ze weer).",
                                        .Doe = Function(v, ks) ActiefAsync(v, d, scherm, ks, False)
                                     })
                                     acties.Add(New Lijstactie With {
                                        .Tekst = "Weer actief zetten", .InBalk = False,
                                        .Doe = Function(v, ks) ActiefAsync(v, d, scherm, ks, True)
                                     })
                                 End If
                             End If

                             ' List order is the order in both the menu and the bar.
                             Return acties
                         End Function

        ' Voert een lijstactie uit en toont de uitkomst of de fout.
        Dim voerUit = Async Function(actie As Lijstactie, ks As List(Of String)) As Task
                          ' Result and error are kept apart so an exception and a normal outcome
                          ' lead to different dialogs.
                          Dim uitkomst As String = ""
                          Dim fout As String = ""
                          Try
                              uitkomst = Await actie.Doe.Invoke(grid, ks)
                          Catch ex As Exception
                              fout = ex.Message
                          End Try
                          ' The failure title drops a trailing ellipsis, e.g. "Status wijzigen…"
                          ' becomes "Status wijzigen lukte niet" before translation. An empty
                          ' result shows nothing and skips the refresh.
                          If fout <> "" Then
                              Await Dialoog.VraagAsync(grid, VtF($"{Vt(actie.Tekst).TrimEnd("…"c)} lukte niet"), fout, "Sluiten")
                          ElseIf uitkomst <> "" Then
                              ' A failing refresh is swallowed so the success dialog still
                              ' appears; the refresh only runs for a non-empty result.
                              Try
                                  Await ververs()
                              Catch
                              End Try
                              Await Dialoog.VraagAsync(grid, "Klaar", uitkomst, "OK")
                          End If
                      End Function

        ' Rechtsklik op een rij die nog niet gekozen is: die rij kiezen. Op een
        ' gekozen rij blijft de hele selectie staan.
        grid.[AddHandler](InputElement.PointerPressedEvent,
                          Sub(s As Object, e As PointerPressedEventArgs)
                              ' Registered for the tunnel phase, so it runs before the row handles
                              ' the press. The row is found by walking up the visual tree from the
                              ' event source. An already selected row keeps the whole
                              ' multi-selection; otherwise the selection becomes that row alone.
                              If e.GetCurrentPoint(grid).Properties.IsRightButtonPressed Then
                                  Dim bron = TryCast(e.Source, Visual)
                                  Dim rij As DataGridRow = bron?.GetSelfAndVisualAncestors().OfType(Of DataGridRow)().FirstOrDefault()
                                  If rij IsNot Nothing AndAlso rij.DataContext IsNot Nothing Then
                                      If grid.SelectedItems Is Nothing OrElse Not grid.SelectedItems.Contains(rij.DataContext) Then
                                          grid.SelectedItem = rij.DataContext
                                      End If
                                  End If
                              End If
                          End Sub, RoutingStrategies.Tunnel, False)

        ' Het rechtermuisknop-menu; eigen items dragen de Tag Merk.
        If grid.ContextMenu Is Nothing Then grid.ContextMenu = New ContextMenu()
        ' An existing context menu is reused rather than replaced, so its own items survive
        ' alongside ours.
        Dim lijstMenu = grid.ContextMenu
        ' Incremented on every opening; an async build only fills the menu if no newer opening
        ' started meanwhile, so a slow earlier build cannot add stale items.
        Dim menuVersie As Integer = 0

        AddHandler lijstMenu.Opening,
            Sub(s, e)
                ' Enkel eigen items weg; andere menu-items blijven staan.
                For Each oud In lijstMenu.Items.OfType(Of Control)().Where(Function(c) Object.Equals(c.Tag, Merk)).ToList()
                    ' Removal runs over a ToList snapshot so the Items collection is not modified
                    ' while being enumerated.
                    lijstMenu.Items.Remove(oud)
                Next
                ' This snapshot decides which actions fit the count; the click itself reads the
                ' selection again.
                Dim gekozen = geselecteerd()
                menuVersie += 1
                ' With nothing selected, only the old items are removed and the menu shows just
                ' the other entries.
                If gekozen.Count <> 0 Then
                    ' A disabled "…" placeholder sits at the top while the actions load.
                    Dim wachten As New MenuItem With {.Header = "…", .IsEnabled = False, .Tag = Merk}
                    lijstMenu.Items.Insert(0, wachten)
                    Dim versie = menuVersie
                    ' Posting defers the build to the UI thread queue, so the Opening handler
                    ' returns at once and the menu opens showing the placeholder.
                    Dispatcher.UIThread.Post(
                        Async Sub()
                            Dim acties = Await bouwActies()
                            ' A stale build does nothing; the newer opening already removed this
                            ' placeholder along with every other Merk-tagged item.
                            If versie = menuVersie Then
                                lijstMenu.Items.Remove(wachten)
                                Dim plek As Integer = 0
                                ' Filters on the snapshot count, e.g. with 3 rows chosen "Openen"
                                ' (Maximum 1) is left out and "Openen in nieuw venster" (Maximum
                                ' 6) stays.
                                For Each actie As Lijstactie In acties.Where(Function(x) gekozen.Count >= x.Minimum AndAlso Not gekozen.Count > x.Maximum)
                                    Dim item As New MenuItem With {.Header = actie.Tekst, .Tag = Merk}
                                    If actie.Uitleg <> "" Then ToolTip.SetTip(item, actie.Uitleg)
                                    Dim geklikt = actie
                                    AddHandler item.Click, Async Sub(bron, args) Await voerUit(geklikt, geselecteerd())
                                    ' Inserting at increasing positions from 0 puts our actions at
                                    ' the top, in list order, above any other menu items.
                                    lijstMenu.Items.Insert(plek, item)
                                    plek += 1
                                Next
                                ' A separator is added only when our items exist and other items
                                ' follow. Example: 3 own items and 2 others give Count 5 > 3, so
                                ' the separator goes at index 3.
                                If plek > 0 AndAlso lijstMenu.Items.Count > plek Then
                                    lijstMenu.Items.Insert(plek, New Separator() With {.Tag = Merk})
                                End If
                            End If
                        End Sub)
                End If
            End Sub

        ' Actiebalk: een rij knoppen onderaan over de lijst.
        Dim balk As New Border With {
            .CornerRadius = New CornerRadius(12),
            .Padding = New Thickness(14, 8),
            .BorderThickness = New Thickness(1),
            .HorizontalAlignment = HorizontalAlignment.Center,
            .VerticalAlignment = VerticalAlignment.Bottom,
            .Margin = New Thickness(0, 0, 0, 14),
            .IsVisible = False,
            .ZIndex = 20,
            .BoxShadow = BoxShadows.Parse("0 8 24 0 #33000000")
        }
        ' Background and border follow the AppWhite and Line resources through observables, so
        ' they update when those resources change.
        balk.Bind(Border.BackgroundProperty, balk.GetResourceObservable("AppWhite"))
        balk.Bind(Border.BorderBrushProperty, balk.GetResourceObservable("Line"))
        Dim vak As New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 8}
        balk.Child = vak
        ' The same versioning scheme as the menu keeps only the newest bar rebuild.
        Dim knoppenVersie As Integer = 0

        Dim verversKnoppen = Async Function() As Task
                                 knoppenVersie += 1
                                 Dim versie = knoppenVersie
                                 Dim gekozen = geselecteerd()
                                 ' Fewer than two rows hides the bar at once. Since the version
                                 ' was already raised, a pending build for a larger selection
                                 ' cannot show it again.
                                 If gekozen.Count < 2 Then
                                     balk.IsVisible = False
                                 Else
                                     Dim acties = Await bouwActies()
                                     ' Children are cleared and rebuilt only for the newest
                                     ' request.
                                     If versie = knoppenVersie Then
                                         vak.Children.Clear()
                                         ' Shows a count such as "3 werkbonnen gekozen" before
                                         ' translation.
                                         Dim tellerTekst As New TextBlock With {
                                             .Text = VtF($"{Aantal(scherm, gekozen.Count)} gekozen"),
                                             .FontWeight = FontWeight.SemiBold,
                                             .VerticalAlignment = VerticalAlignment.Center,
                                             .Margin = New Thickness(0, 0, 6, 0)
                                         }
                                         vak.Children.Add(tellerTekst)
                                         ' Only actions marked InBalk are shown here, so "Openen"
                                         ' and "Weer actief zetten" never appear in the bar.
                                         For Each actie As Lijstactie In acties.Where(Function(o) o.InBalk AndAlso gekozen.Count >= o.Minimum AndAlso Not gekozen.Count > o.Maximum)
                                             Dim knop As New Button With {.Content = actie.Tekst}
                                             knop.Classes.Add("Secondary")
                                             If actie.Uitleg <> "" Then ToolTip.SetTip(knop, actie.Uitleg)
                                             Dim geklikt = actie
                                             AddHandler knop.Click, Async Sub(bron, args) Await voerUit(geklikt, geselecteerd())
                                             vak.Children.Add(knop)
                                         Next

                                         ' Sluiten-X aan de balk: haalt de selectie weg en dus de balk.
                                         Dim sluitKnop As New Button With {.Content = Iconen.Maak("verwijder", 14, ""),
                                              .Padding = New Thickness(6)}
                                         sluitKnop.Classes.Add("Ghost")
                                         ToolTip.SetTip(sluitKnop, "Niets meer kiezen")
                                         ' Clearing the selection raises SelectionChanged, whose
                                         ' handler finds fewer than two rows and hides the bar.
                                         AddHandler sluitKnop.Click, Sub(bron, args) grid.SelectedItems.Clear()
                                         vak.Children.Add(sluitKnop)

                                         balk.IsVisible = True
                                     End If
                                 End If
                             End Function

        ' Every selection change rebuilds or hides the bar.
        AddHandler grid.SelectionChanged, Async Sub(s, e) Await verversKnoppen()

        ' Zet de balk in dezelfde container als de lijst.
        Dim plaatsBalk = Sub()
                             ' The bar is placed at most once; the Parent check stops repeated
                             ' attach events from adding it twice.
                             If balk.Parent Is Nothing Then
                                 ' Only a Panel parent can host the bar; under any other parent
                                 ' the bar is never shown.
                                 Dim ouder = TryCast(grid.Parent, Panel)
                                 If ouder IsNot Nothing Then
                                     If TypeOf ouder Is Avalonia.Controls.Grid Then
                                         ' Copying the grid's row, column and spans makes the bar
                                         ' cover the same cell; bottom alignment and ZIndex 20
                                         ' float it over the bottom of the list.
                                         Avalonia.Controls.Grid.SetRow(balk, Avalonia.Controls.Grid.GetRow(grid))
                                         Avalonia.Controls.Grid.SetColumn(balk, Avalonia.Controls.Grid.GetColumn(grid))
                                         Avalonia.Controls.Grid.SetRowSpan(balk, Avalonia.Controls.Grid.GetRowSpan(grid))
                                         Avalonia.Controls.Grid.SetColumnSpan(balk, Avalonia.Controls.Grid.GetColumnSpan(grid))
                                         ouder.Children.Add(balk)
                                     ElseIf TypeOf ouder Is DockPanel Then
                                         ' Inserted just before the grid and docked to the bottom,
                                         ' so the DockPanel lays it out ahead of the grid.
                                         DockPanel.SetDock(balk, Dock.Bottom)
                                         ouder.Children.Insert(ouder.Children.IndexOf(grid), balk)
                                     Else
                                         ' In any other panel the bar goes directly after the
                                         ' grid.
                                         ouder.Children.Insert(ouder.Children.IndexOf(grid) + 1, balk)
                                     End If
                                 End If
                             End If
                         End Sub
        ' Places the bar now if the grid already has a parent; otherwise this waits for the attach
        ' event below.
        If grid.Parent IsNot Nothing Then plaatsBalk()
        ' Covers grids that get a parent only when attached, and grids that are attached again
        ' later.
        AddHandler grid.AttachedToVisualTree, Sub(s, e) plaatsBalk()
    End Sub

#End Region

    ''' <summary>
    ''' Builds e.g. "5 gezet." and, with 11 skipped keys, appends the first 8 plus "en nog 3". With
    ''' no skipped keys only the count sentence remains.
    ''' </summary>
    Private Function Samenvatting(r As LijstactieUitkomst, gedaanWoord As String) As String
        Dim tekst = $"{r.Gedaan} {Vt(gedaanWoord, "uitkomst")}."
        If r.Overgeslagen.Count > 0 Then
            tekst &= Vt(" Overgeslagen: ") &
                     String.Join(", ", r.Overgeslagen.Take(8)) &
                     If(r.Overgeslagen.Count > 8, VtF($" en nog {r.Overgeslagen.Count - 8}"), "") & "."
        End If
        Return tekst
    End Function

#Region "Gedeelde acties"

    ''' Kiest een opvolgdatum (kalender + snel-kiezen) en zet hem voor de
    ''' geselecteerde lijnen.
    Private Async Function OpvolgAsync(vanaf As Control, d As Diensten, scherm As String,
                                       sleutels As List(Of String)) As Task(Of String)
        ' Defaults to one week from today.
        Dim datum As New CalendarDatePicker With {.SelectedDate = Date.Today.AddDays(7), .HorizontalAlignment = HorizontalAlignment.Left}
        Dim snel As New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 6}
        For Each voorkeur In {("morgen", 1), ("over een week", 7), ("over twee weken", 14), ("over een maand", 30)}
            Dim knop As New Button With {.Content = voorkeur.Item1}
            knop.Classes.Add("Ghost")
            Dim aantalDagen As Integer = voorkeur.Item2
            ' Each quick button sets the date relative to today at click time.
            AddHandler knop.Click, Sub() datum.SelectedDate = Date.Today.AddDays(aantalDagen)
            snel.Children.Add(knop)
        Next
        Dim vak As New StackPanel With {.Spacing = 8}
        vak.Children.Add(New TextBlock With {
            .Text = VtF($"Opvolgen op (voor {Aantal(scherm, sleutels.Count)}):"),
            .TextWrapping = TextWrapping.Wrap
        })
        vak.Children.Add(datum)
        vak.Children.Add(snel)
        ' Any dialog result other than 1 counts as cancel and returns "" so nothing is reported.
        If Await Dialoog.ToonAsync(vanaf, "Opvolgdatum", vak, 460, "Annuleren", "Zetten") <> 1 Then Return ""
        ' A cleared date is also treated as a cancel.
        If datum.SelectedDate Is Nothing Then Return ""
        Dim r = Await d.Lijstacties.ZetOpvolgdatumAsync(scherm, sleutels, datum.SelectedDate.Value)
        ' The summary is prefixed with the chosen date in dd/MM/yyyy form.
        Return VtF($"Opvolgen op {datum.SelectedDate.Value:dd/MM/yyyy}: ") & Samenvatting(r, "gezet")
    End Function

    Private Async Function ActiefAsync(vanaf As Control, d As Diensten, scherm As String,
                                       sleutels As List(Of String), actief As Boolean) As Task(Of String)
        ' Only deactivating asks for confirmation; reactivating runs straight away.
        If Not actief AndAlso
           Await Dialoog.VraagAsync(vanaf, "Passief zetten?",
                                    VtF($"{Aantal(scherm, sleutels.Count)} op passief zetten (vinkje Actief uit). Ze verdwijnen uit de lijst; Filter › ‘Ook passieve documenten tonen’ toont ze weer."),
                                    "Annuleren", "Passief zetten") <> 1 Then Return ""
        Dim r = Await d.Lijstacties.ZetActiefAsync(scherm, sleutels, actief)
        Return Samenvatting(r, If(actief, "actief gezet", "passief gezet"))
    End Function

    Private Async Function AfwerkenAsync(vanaf As Control, d As Diensten, scherm As String,
                                         sleutels As List(Of String)) As Task(Of String)
        ' Finishing always asks for confirmation; keys the service skips appear in the summary's
        ' skipped list.
        If Await Dialoog.VraagAsync(vanaf, "Afgewerkt zetten?",
                                    VtF($"{Aantal(scherm, sleutels.Count)} op afgewerkt zetten. Wat geannuleerd of al afgewerkt is, wordt overgeslagen."),
                                    "Annuleren", "Afgewerkt zetten") <> 1 Then Return ""
        Dim r = Await d.Lijstacties.AfwerkenAsync(scherm, sleutels)
        Return Samenvatting(r, "afgewerkt")
    End Function

    ''' Maakt van de gekozen lijnen een PDF, samen in één map. 'soortVan'
    ''' vertaalt een sleutel (met '|'-uitbreiding) naar de te drukken
    ''' DocumentSoort en documentsleutel.
    Public Async Function PdfsAsync(vanaf As Control, d As Diensten, sleutels As List(Of String),
                                    soortVan As Func(Of String, (DocumentSoort, String))) As Task(Of String)
        ' Confirmation is asked only above 25 keys; 25 or fewer start immediately.
        If sleutels.Count > 25 _
                AndAlso Await Dialoog.VraagAsync(vanaf, VtF($"{sleutels.Count} PDF's maken?"),
                                                 "Dat kan even duren.", "Annuleren", "Maken") <> 1 Then Return ""
        ' The folder sits under Documents\PRIVONIX and is named to the minute, so two runs in the
        ' same minute share one folder and same-named files are overwritten.
        Dim map = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments),
                                  "PRIVONIX", $"PDF's {Date.Now:yyyy-MM-dd HHmm}")
        IO.Directory.CreateDirectory(map)

        Dim gemaakt As Integer = 0
        Dim mislukt As New List(Of String)()
        ' Keys are printed one at a time. A failure for one key does not stop the rest; a reported
        ' error and an exception both record the document key with the message.
        For Each sleutel As String In sleutels
            Dim doc = soortVan(sleutel)
            Try
                Dim r = Await d.Afdrukken.PdfAsync(doc.Item1, doc.Item2, Documentopties.Afdrukopties(doc.Item1))
                If r.Fout <> "" Then
                    mislukt.Add($"{doc.Item2} ({r.Fout})")
                Else
                    ' The copy keeps the file name of the generated PDF.
                    IO.File.Copy(r.PdfPad, IO.Path.Combine(map, IO.Path.GetFileName(r.PdfPad)), True)
                    gemaakt += 1
                End If
            Catch ex As Exception
                mislukt.Add($"{doc.Item2} ({ex.Message})")
            End Try
        Next
        ' The folder is opened only when at least one PDF was made, and a failed open is ignored.
        If gemaakt > 0 Then
            Try
                Global.System.Diagnostics.Process.Start(New Global.System.Diagnostics.ProcessStartInfo(map) With {.UseShellExecute = True})
            Catch
                ' Geen bestandsverkenner beschikbaar: niet erg.
            End Try
        End If
        ' Always non-empty, so voerUit refreshes and shows it even if every PDF failed; only the
        ' first 8 failures are listed, with no count of the rest.
        Return VtF($"{gemaakt} PDF's gemaakt in {map}.") &
               If(mislukt.Count > 0,
                  Vt(" Niet gelukt: ") & String.Join(", ", mislukt.Take(8)) & ".", "")
    End Function

    ''' Zet de relaties van de gekozen lijnen in een relatiegroep (elk één keer);
    ''' 'soort' = "klanten" of "leveranciers", afgeleid van het lijstscherm.
    ''' Biedt ook een nieuwe groep aan.
    Private Async Function InGroepAsync(vanaf As Control, d As Diensten, scherm As String,
                                        soort As String, sleutels As List(Of String)) As Task(Of String)
        Dim relatieIds = Await d.Lijstacties.RelatiesVanAsync(scherm, sleutels)
        ' With no relations, a message is returned without any dialog; being non-empty, it shows
        ' as a result.
        If relatieIds.Count = 0 Then Return VtF($"Bij de gekozen lijnen staan geen {Vt(soort, "aantal")}.")

        Dim groepen = Await d.RelatieGroepen.GroepenAsync()
        Dim combo As New ComboBox With {
            .ItemsSource = groepen,
            .HorizontalAlignment = HorizontalAlignment.Stretch,
            .SelectedIndex = If(groepen.Count > 0, 0, -1)
        }
        Dim nieuw As New TextBox With {.Watermark = "… of een nieuwe groep: naam"}
        ' Singular only for exactly one relation; any kind other than "leveranciers" reads as
        ' "klant".
        Dim naam = Vt(If(relatieIds.Count = 1, If(soort = "leveranciers", "leverancier", "klant"), soort), "aantal")
        Dim uitleg = Kaart.CreateTextBlock(VtF($"{relatieIds.Count} {naam} van {Aantal(scherm, sleutels.Count)}, elk één keer. Wie al in de groep zit, blijft erin; er gaat niemand uit."), "Muted")
        uitleg.TextWrapping = TextWrapping.Wrap
        Dim vak As New StackPanel With {.Spacing = 8}
        vak.Children.Add(uitleg)
        vak.Children.Add(combo)
        vak.Children.Add(nieuw)
        If Await Dialoog.ToonAsync(vanaf, "In een relatiegroep", vak, 480, "Annuleren", "Toevoegen") <> 1 Then Return ""

        ' A typed name wins over the combo choice: it creates a new group, and the id returned by
        ' BewaarGroepAsync is used.
        Dim nieuwNaam = If(nieuw.Text, "").Trim()
        Dim gekozen = TryCast(combo.SelectedItem, RelatieGroep)
        Dim groepId = If(gekozen?.Id, 0)
        Dim groepNaam = If(gekozen?.Naam, "")
        If nieuwNaam <> "" Then
            groepId = Await d.RelatieGroepen.BewaarGroepAsync(New RelatieGroep With {.Naam = nieuwNaam})
            groepNaam = nieuwNaam
        End If
        ' Thrown when no group results; voerUit catches it and shows the message in the failure
        ' dialog.
        If groepId = 0 Then Throw New InvalidOperationException("Kies een groep of typ de naam van een nieuwe groep.")

        Dim toegevoegd = Await d.RelatieGroepen.ToevoegenAsync(groepId, relatieIds)
        ' The difference is reported as already present, e.g. 5 relations with 3 added gives "(2
        ' zaten er al in)".
        Return VtF($"{toegevoegd} {Vt(soort, "aantal")} toegevoegd aan de groep ‘{groepNaam}’") &
               If(relatieIds.Count > toegevoegd, VtF($" ({relatieIds.Count - toegevoegd} zaten er al in)"), "") &
               Vt(". Mailen kan via Relaties › Mailing en groepen.")
    End Function

    ''' Zet de status van de gekozen lijnen op een gekozen waarde. Geeft een
    ''' samenvatting.
    Private Async Function StatusAsync(vanaf As Control, d As Diensten, scherm As String,
                                       sleutels As List(Of String),
                                       statussen As List(Of Keuze)) As Task(Of String)
        ' The list is the one cached by bouwActies, which only offers this action when it has at
        ' least one entry, so index 0 exists.
        Dim combo As New ComboBox With {.ItemsSource = statussen, .HorizontalAlignment = HorizontalAlignment.Stretch,
                                        .SelectedIndex = 0}
        Dim vak As New StackPanel With {.Spacing = 8}
        vak.Children.Add(New TextBlock With {.Text = VtF($"De status van {Aantal(scherm, sleutels.Count)} wordt:"),
                                             .TextWrapping = TextWrapping.Wrap})
        vak.Children.Add(combo)
        If Await Dialoog.ToonAsync(vanaf, "Status wijzigen", vak, 460, "Annuleren", "Wijzigen") <> 1 Then Return ""

        Dim gekozen = TryCast(combo.SelectedItem, Keuze)
        ' No selected status counts as a cancel.
        If gekozen Is Nothing Then Return ""
        Dim r = Await d.Lijstacties.ZetStatusAsync(scherm, sleutels, gekozen.Waarde)
        ' Waarde goes to the service, while Tekst is only used in the returned message.
        Return VtF($"Status ‘{gekozen.Tekst}’: ") & Samenvatting(r, "gewijzigd")
    End Function

#End Region

End Module
