' Builds the worksheet window's side menu and the drag-handle column of the lines table. BouwMenu
' fills a StackPanel with group headings and ghost buttons, each wired to an action on _offerte
' and enabled by flags read at build time. It then places that panel in _menuVak and arranges the
' columns of _midden according to MenuRechts. Toggling the side or the width saves the settings
' and calls BouwMenu again, which rebuilds the whole menu. SleepKolom supplies the grip cells: a
' left press records _sleepStart, moving far enough drags the chosen block held in _sleepBlok, and
' releasing clears the start.
Imports Avalonia
Imports Avalonia.Input
Imports Avalonia.Controls
Imports Avalonia.Controls.Templates
Imports Avalonia.Layout
Imports Avalonia.Media
Imports Avalonia.Controls.Primitives
Imports PrivoNix.Data
Imports PrivoNix.Offertes

Partial Public Class OfferteView
    Inherits UserControl
    Implements IHerkenbaar, ILaadbaar

    Partial Private Class Werkblad
        Inherits Window

        ''' <summary>
        ''' Every button's enabled state is a snapshot of _magToevoegen, _magWeg, _wijzigen and
        ''' GeenKost taken while the menu is built, so a change to those flags shows up only after
        ''' another BouwMenu call.
        ''' </summary>
        Private Sub BouwMenu()
            Const tussenruimte As Double = 3
            ' Both lambdas below capture this value, so switching width always needs a full
            ' rebuild. The panel is then 46 wide in narrow mode and 196 otherwise.
            Dim smal = _inst.MenuSmal
            Dim paneel As New StackPanel With {.Spacing = tussenruimte, .Width = If(smal, 46, 196)}

            ' In narrow mode a heading cannot fit, so each group is separated by a 1-pixel line
            ' instead of its name.
            Dim titel = Sub(naam As String)
                            If smal Then
                                ' een dun streepje als rust tussen de groepen
                                paneel.Children.Add(New Border With {.Height = 1, .Margin = New Thickness(4, 6),
                                                                     .Background = Thema.Borstel("#DDE3EA")})
                                Return
                            End If
                            Dim kop = Kaart.CreateTextBlock(naam, "FieldLabel")
                            ' The first heading gets no top margin and later ones get 10. For
                            ' example, the first call sees Children.Count = 0 and gets top 0,
                            ' while the "Lijnen" heading follows buttons and gets top 10.
                            kop.Margin = New Thickness(4, If(paneel.Children.Count = 0, 0, 10), 0, 2)
                            paneel.Children.Add(kop)
                        End Sub
            ' Adds one button to the panel and returns it, so a caller can keep a reference, as
            ' done for undo and redo. Plain Sub actions are passed through Doe so they fit the
            ' Func(Of Task) parameter, while async methods are passed directly.
            Dim knop = Function(teken As String, tekst As String, uitleg As String, aan As Boolean, actie As Func(Of Task)) As Button
                           Dim k As New Button With {.IsEnabled = aan, .HorizontalAlignment = HorizontalAlignment.Stretch,
                                                     .HorizontalContentAlignment = If(smal, HorizontalAlignment.Center, HorizontalAlignment.Left),
                                                     .Padding = New Thickness(If(smal, 4, 10), 5)}
                           k.Classes.Add("Ghost")
                           Dim rij As New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 8}
                           rij.Children.Add(New TextBlock With {.Text = teken, .Width = 20, .TextAlignment = TextAlignment.Center,
                                                                .FontSize = 14, .VerticalAlignment = VerticalAlignment.Center})
                           ' Narrow mode shows only the glyph, which is why the tooltip below
                           ' carries the label as well.
                           If Not smal Then rij.Children.Add(New TextBlock With {.Text = tekst, .FontSize = 13, .VerticalAlignment = VerticalAlignment.Center})
                           k.Content = rij
                           ' Without a visible label, the narrow tooltip joins the translated
                           ' label and explanation ("Titel. Een nieuwe titel…"). The wide tooltip
                           ' shows only the explanation.
                           ToolTip.SetTip(k, If(smal, VertaalFuncties.Vt(tekst) & ". " & VertaalFuncties.Vt(uitleg), uitleg))
                           ' Each click awaits the action, so a long action runs without blocking
                           ' the UI thread.
                           AddHandler k.Click, Async Sub() Await actie()
                           paneel.Children.Add(k)
                           Return k
                       End Function

            titel("Invoegen (onder de gekozen lijn)")
            ' The line kind is passed as a one-letter code: T title, S subtitle, P post and X text
            ' line.
            knop("T", "Titel", "Een nieuwe titel onder de gekozen lijn (Ctrl+Shift+T).", _offerte._magToevoegen, Function() Doe(Sub() _offerte.VoegToe("T")))
            knop("S", "Subtitel", "Een nieuwe subtitel onder de gekozen lijn (Ctrl+Shift+S).", _offerte._magToevoegen, Function() Doe(Sub() _offerte.VoegToe("S")))
            knop("P", "Post", "Een lege post om zelf op te bouwen: kost, norm, uurkost in de tabel (Ctrl+Shift+P).", _offerte._magToevoegen, Function() Doe(Sub() _offerte.VoegToe("P")))
            knop("¶", "Tekst", "Een tekstlijn onder de gekozen lijn (Ctrl+T).", _offerte._magToevoegen, Function() Doe(Sub() _offerte.VoegToe("X")))
            knop("📚", "Bibliotheek…", "De bibliotheek in een eigen venster (Ctrl+B), bv. op je tweede scherm: materiaal, elementen, arbeid, materieel en onderaanneming. Wat je daar toevoegt, komt onder de gekozen lijn.", _offerte._magToevoegen, Function() Doe(AddressOf OpenBibliotheek))
            knop("▤", "Bloklijst invoegen…", "Een bewaarde bloklijst invoegen.", _offerte._magToevoegen, AddressOf _offerte.BloklijstInvoegenAsync)

            titel("Lijnen")
            ' Undo and redo are kept in fields because they are the buttons whose state must
            ' follow the edit history. They are replaced on every rebuild.
            _wbOngedaan = knop("↶", "Ongedaan maken", "De laatste wijziging ongedaan maken (Ctrl+Z), tot je bewaart.", _wijzigen, Function() Doe(AddressOf _offerte.OngedaanMaken))
            _wbOpnieuw = knop("↷", "Opnieuw", "Wat je ongedaan maakte toch weer doen (Ctrl+Y).", _wijzigen, Function() Doe(AddressOf _offerte.Opnieuw))
            ' Always enabled, but it does nothing unless the selected row is an OfferteRij whose
            ' line is a post.
            knop("✎", "Openen en bewerken…", "De gekozen post openen (of dubbelklik), bij een element ook zijn middelen.", True, Async Function()
                                                                                                                                    Dim r = TryCast(_tabel.SelectedItem, OfferteRij)
                                                                                                                                    If r IsNot Nothing AndAlso r.Lijn.IsPost Then Await _offerte.OpenPostAsync(r)
                                                                                                                                End Function)
            ' The argument is the step: -1 moves one place up and 1 moves one place down.
            knop("↑", "Omhoog", "De gekozen lijn één plaats hoger (Alt+↑).", _wijzigen, Function() Doe(Sub() _offerte.Verplaats(-1)))
            knop("↓", "Omlaag", "De gekozen lijn één plaats lager (Alt+↓).", _wijzigen, Function() Doe(Sub() _offerte.Verplaats(1)))
            knop("✂", "Knippen", "De gekozen lijnen knippen (Ctrl+X); een titel neemt alles eronder mee.", _offerte._magWeg, AddressOf _offerte.KnipAsync)
            knop("⧉", "Kopiëren", "De gekozen lijnen kopiëren (Ctrl+C), ook naar een andere offerte.", True, AddressOf _offerte.KopieerAsync)
            knop("📋", "Plakken", "Plakken onder de gekozen lijn (Ctrl+V).", _offerte._magToevoegen, AddressOf _offerte.PlakAsync)
            knop("⊞", "Dupliceren", "Een kopie van de gekozen lijnen meteen eronder (Ctrl+D); een titel neemt alles eronder mee.", _offerte._magToevoegen, AddressOf _offerte.DupliceerAsync)
            knop("🗑", "Verwijderen", "De gekozen lijnen verwijderen (Delete).", _offerte._magWeg, AddressOf _offerte.VerwijderAsync)
            knop("💾", "Bewaren als bloklijst…", "De gekozen lijnen bewaren als bloklijst.", True, AddressOf _offerte.BewaarBloklijstAsync)
            knop("⇊", "Hoeveelheid doorvoeren", OfferteView.TipDoorvoeren, _wijzigen, AddressOf _offerte.HoeveelheidDoorvoerenAsync)
            knop("⤓", "Pagina-einde", OfferteView.TipPaginaEinde, _wijzigen, AddressOf _offerte.PaginaEindeWisselenAsync)
            ' Merging needs both editing and deleting rights, because the chosen lines are
            ' combined into resources.
            knop("◆", "Samenvoegen als middelen…", OfferteView.TipSamenvoegen, _wijzigen AndAlso _offerte._magWeg, AddressOf _offerte.SamenvoegenAlsMiddelenAsync)

            titel("Offerte")
            ' The renumber flag is set before Hernummer runs. The offer is then marked as changed
            ' and redrawn so the new numbers appear.
            knop("#", "Hernummeren", "Hernummeren zoals TALTENIX (1 · 1.1 · 1.1.1).", _offerte._magToevoegen, Function() Doe(Sub()
                                                                                                                          _offerte._hernummeren = True
                                                                                                                          _offerte.Hernummer()
                                                                                                                          _offerte._gewijzigd = True
                                                                                                                          _offerte.Herteken()
                                                                                                                      End Sub))
            ' Calculation and analysis are built only for offers that carry costs. For a cost-free
            ' offer these two buttons are simply absent, not disabled.
            If Not _offerte.GeenKost Then
                ' Always enabled. The editing flag is handed to CalculatieAsync instead of being
                ' used to disable the button.
                knop("Σ", "Calculatie…", "Standaard voor nieuwe posten en de calculatie toepassen op de posten (tabblad Calculatie in TALTENIX).", True, Function() _offerte.CalculatieAsync(_wijzigen))
                knop("📊", "Analyse…", "Het overzicht met grafieken (F9): marges per soort, per titel en per post, uren en winst per uur, en wat aandacht vraagt.", True, Function() Doe(AddressOf _offerte.OpenAnalyse))
            End If
            knop("⇄", "Zoeken en vervangen…", OfferteView.TipVervangen, _wijzigen, AddressOf _offerte.ZoekenEnVervangenAsync)
            knop("0", "Posten met 0 verwijderen…", OfferteView.TipNul, _wijzigen AndAlso _offerte._magWeg, AddressOf _offerte.PostenMetNulVerwijderenAsync)
            knop("ƒ", "Formules…", OfferteView.TipFormules, True, AddressOf _offerte.FormulesVensterAsync)
            knop("🌐", "Taal omschrijvingen…", OfferteView.TipTaal, _wijzigen, AddressOf _offerte.TaalOmschrijvingenAsync)

            titel("Weergave")
            knop("▦", "Kolommen en kleuren…", "Kies de kolommen, hun volgorde en kleur, de kleuren per soort lijn en de lettergrootte.", True, AddressOf KolommenEnKleurenAsync)
            ' The glyph and label describe the target side: with the menu on the right, the button
            ' offers "Menu links".
            knop(If(_inst.MenuRechts, "⇤", "⇥"), If(_inst.MenuRechts, "Menu links", "Menu rechts"), "Dit menu aan de andere kant zetten.", True,
                 Function() Doe(Sub()
                                    _inst.MenuRechts = Not _inst.MenuRechts
                                    ' The setting is saved before the rebuild, so the new layout
                                    ' is also the stored one.
                                    Werkbladkolommen.Bewaar(_inst)
                                    ' Rebuilding replaces _menuVak.Child below, so the old panel
                                    ' and its buttons are dropped.
                                    BouwMenu()
                                End Sub))
            knop(If(smal, "»", "«"), If(smal, "Breed menu", "Smal menu"), "Enkel de tekens tonen (meer plaats voor de tabel), of weer met tekst.", True,
                 Function() Doe(Sub()
                                    _inst.MenuSmal = Not _inst.MenuSmal
                                    Werkbladkolommen.Bewaar(_inst)
                                    BouwMenu()
                                End Sub))
            knop("⛶", "Volledig scherm", "Zonder titelbalk en taakbalk (F11; nog eens F11 om terug te gaan).", True, Function() Doe(AddressOf ToggleWindowState))

            ' Horizontal scrolling is disabled so the panel keeps its fixed width. Only vertical
            ' scrolling remains for when the menu is taller than the window.
            _menuVak.Child = New ScrollViewer With {.Content = paneel, .HorizontalScrollBarVisibility = ScrollBarVisibility.Disabled}
            ' The 10-pixel gap always sits on the side facing the table.
            _menuVak.Margin = If(_inst.MenuRechts, New Thickness(10, 0, 0, 0), New Thickness(0, 0, 10, 0))
            ' The menu column is Auto and the table column takes the rest. With MenuRechts True
            ' the layout is "*,Auto": the menu goes to column 1 and the table to column 0.
            _midden.ColumnDefinitions = New ColumnDefinitions(If(_inst.MenuRechts, "*,Auto", "Auto,*"))
            Grid.SetColumn(_menuVak, If(_inst.MenuRechts, 1, 0))
            ' The second child of _midden is moved to the column the menu does not use, so the
            ' menu and the table swap places.
            Grid.SetColumn(_midden.Children(1), If(_inst.MenuRechts, 0, 1))

            ' Called last, once _wbOngedaan and _wbOpnieuw refer to the freshly built buttons.
            WerkStapknoppenBij()
        End Sub

        ''' <summary>Onthoudt waar het slepen begint: enkel met de linkerknop.</summary>
        Private Sub SleepBegin(s As Object, e As PointerPressedEventArgs)
            ' A press with another button leaves _sleepStart untouched. The position is taken
            ' relative to the window, the same reference the move handler uses.
            If e.GetCurrentPoint(Me).Properties.IsLeftButtonPressed Then _sleepStart = e.GetPosition(Me)
        End Sub

        ''' <summary>
        ''' Every grip cell gets its own handlers, but they all share the window's _sleepStart and
        ''' _sleepBlok, so only one drag can be pending at a time.
        ''' </summary>
        Private Function SleepKolom() As DataGridTemplateColumn
            ' De kolom met het greepje om de lijn te verplaatsen (slepen). Zonder kop, smal
            ' en vast.
            Dim sleep As New DataGridTemplateColumn With {.Header = "", .Width = New DataGridLength(28),
                                                          .IsReadOnly = True, .CanUserReorder = False,
                                                          .CanUserResize = False}
            sleep.CellTemplate = New FuncDataTemplate(Of OfferteRij)(Function(r, ns)
                                                                         Dim greep As New Border With {.Background = Brushes.Transparent,
                                                                                                      .Cursor = New Cursor(StandardCursorType.SizeNorthSouth)}
                                                                         greep.Child = New TextBlock With {.Text = "⠿", .FontSize = 15,
                                                                                                          .Foreground = Thema.Borstel("#9AA3AE"),
                                                                                                          .HorizontalAlignment = HorizontalAlignment.Center,
                                                                                                          .VerticalAlignment = VerticalAlignment.Center}
                                                                         ToolTip.SetTip(greep, "Slepen om te verplaatsen; een titel neemt alles eronder mee. Gekozen lijnen gaan samen.")
                                                                         AddHandler greep.PointerPressed, AddressOf SleepBegin
                                                                         AddHandler greep.PointerMoved, Async Sub(s, e)
                                                                                                           If Not _sleepStart.HasValue Then Return
                                                                                                           Dim p = e.GetPosition(Me)
                                                                                                           ' The threshold is the sum of the horizontal and
                                                                                                           ' vertical distances. Moving 3 down and 1 right
                                                                                                           ' gives 4, so no drag starts; 3 down and 2 right
                                                                                                           ' gives 5, and the drag starts.
                                                                                                           If Math.Abs(p.Y - _sleepStart.Value.Y) + Math.Abs(p.X - _sleepStart.Value.X) < 5 Then Return
                                                                                                           ' The start is cleared first, so further move events
                                                                                                           ' during the drag return at the check above and
                                                                                                           ' cannot start a second drag.
                                                                                                           _sleepStart = Nothing
                                                                                                           _sleepBlok = _offerte.GekozenBlok()
                                                                                                           ' Without chosen lines, no drag is started.
                                                                                                           If _sleepBlok.Count = 0 Then Return
                                                                                                           Dim obj As New DataObject
                                                                                                           ' The data object carries only a marker under
                                                                                                           ' SleepFormaat. The lines themselves stay in
                                                                                                           ' _sleepBlok for the length of the drag.
                                                                                                           obj.Set(SleepFormaat, "lijnen")
                                                                                                           Await DragDrop.DoDragDrop(e, obj, DragDropEffects.Move)
                                                                                                           ' Cleared once DoDragDrop completes, whether the
                                                                                                           ' lines were dropped or not.
                                                                                                           _sleepBlok = Nothing
                                                                                                       End Sub
                                                                         ' A release before the threshold is reached cancels
                                                                         ' the pending drag.
                                                                         AddHandler greep.PointerReleased, Sub() _sleepStart = Nothing
                                                                         Return greep
                                                                     End Function)
            Return sleep
        End Function

    End Class

End Class
