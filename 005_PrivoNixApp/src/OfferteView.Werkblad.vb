' Defines the wide editing window for an offer, which sits beside the offer screen and shows the
' same row objects in its own DataGrid, along with small helper types for import rows, a stored
' state and replace choices. The window reads its column and position settings from
' Werkbladkolommen when it opens and writes them back after columns change and when it closes.
' Selection is mirrored both ways between the offer screen's grid and this table, with the shared
' _sync flag making both handlers return early. Messages and undo/redo availability are copied
' over from the offer screen, and most actions, including the context menu, are delegated to it.
Option Strict Off
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Controls.Primitives
Imports Avalonia.Controls.Templates
Imports Avalonia.Input
Imports Avalonia.Interactivity
Imports Avalonia.Layout
Imports Avalonia.Media
Imports Avalonia.Styling
Imports PrivoNix.Offertes

Partial Public Class OfferteView
    Inherits UserControl

    Partial Friend Class ImportRij
        Implements System.ComponentModel.INotifyPropertyChanged

        ''' <summary>
        ''' Read-only display properties that format the underlying Lijn for a grid column; none of
        ''' them can be set from the grid.
        ''' </summary>
        Public ReadOnly Property Eenheid As String
            Get
                Return Lijn.Eenheid
            End Get
        End Property
        Public ReadOnly Property Hoeveelheid As String
            Get
                ' A quantity is shown only for lines whose Soort is "P"; every other kind gets an
                ' empty cell. The format keeps up to three decimals and drops trailing zeros, so
                ' 1234.5 shows as 1,234.5, with the separators following the current culture.
                Return If(Lijn.Soort = "P", Lijn.Hoeveelheid.ToString("#,##0.###"), "")
            End Get
        End Property
        Public ReadOnly Property Meettype As String
            Get
                Return Lijn.Meettype
            End Get
        End Property
        Public ReadOnly Property Prijs As String
            Get
                ' A zero unit price shows as an empty cell rather than 0.00; otherwise two
                ' decimals are always shown, so 12.5 becomes 12.50.
                Return If(Lijn.Eenheidsprijs = 0, "", Lijn.Eenheidsprijs.ToString("#,##0.00"))
            End Get
        End Property
        Public ReadOnly Property Opmerking As String
            Get
                Return Lijn.Opmerking
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Three new, empty lists grouped as one value: offer lines, element resources, and the
    ''' integers of elements marked as changed.
    ''' </summary>
    Private Class Toestand
        Public Property Lijnen As New List(Of OfferteLijn)
        Public Property Middelen As New List(Of ElementMiddel)
        Public Property GewijzigdeElementen As New List(Of Integer)
    End Class

    ''' <summary>
    ''' Links a replace candidate (article and proposal) to the CheckBox and TextBlock that show it,
    ''' so the checkbox state and the texts can be read back per candidate.
    ''' </summary>
    Friend Class VervangKeuze
        Public Artikel As VervangArtikel
        Public Naar As VervangVoorstel
        Public Vink As CheckBox
        Public Tekst As TextBlock
    End Class

#Region "Werkblad"

    ''' <summary>Het venster voor het breed bewerken van een offerte, naast het
    ''' offertescherm; de rijen zijn die van het offertescherm zelf.</summary>
    Partial Private Class Werkblad
        Inherits Window

        Private Const SleepFormaat As String = "taltenix-offertelijnen"
        Private ReadOnly _offerte As OfferteView
        ''' <summary>
        ''' Column choices, font size and window placement, loaded in the constructor and written
        ''' back by Werkbladkolommen.Bewaar after column edits and on closing.
        ''' </summary>
        Private _inst As WerkbladInstelling
        ''' <summary>
        ''' Sorting is off, so the displayed order always follows the order of the shared row list;
        ''' column reordering and resizing are allowed and are saved.
        ''' </summary>
        Private ReadOnly _tabel As New DataGrid With {
            .AutoGenerateColumns = False, .SelectionMode = DataGridSelectionMode.Extended,
            .CanUserSortColumns = False, .CanUserReorderColumns = True,
            .CanUserResizeColumns = True, .GridLinesVisibility = DataGridGridLinesVisibility.Horizontal}
        ''' <summary>De eigen stapknoppen, bijgewerkt naar die van het
        ''' offertescherm (WerkStapknoppenBij).</summary>
        Private _wbOngedaan, _wbOpnieuw As Button
        Private ReadOnly _totalen As New WrapPanel With {.Orientation = Orientation.Horizontal}
        Private ReadOnly _selectie As TextBlock = Kaart.CreateTextBlock("", "Muted")
        Private ReadOnly _status As TextBlock = Kaart.CreateTextBlock("", "Muted")
        Private ReadOnly _menuVak As New Border
        Private ReadOnly _midden As New Grid
        Private ReadOnly _zoeker As ZoekVak
        ''' <summary>
        ''' Taken once from the offer grid's IsReadOnly at construction; changes to the offer grid
        ''' afterwards do not reach this window.
        ''' </summary>
        Private ReadOnly _wijzigen As Boolean
        Private _sync As Boolean
        Private _sleepBlok As List(Of OfferteRij)
        Private _sleepStart As Point?
        ''' <summary>
        ''' A 700 ms delay for saving column layout, so a run of width or order changes leads to one
        ''' write; its Tick handler stops it before doing anything.
        ''' </summary>
        Private ReadOnly _bewaarLater As New Avalonia.Threading.DispatcherTimer With {.Interval = TimeSpan.FromMilliseconds(700)}
        Private _bibliotheek As Window
        ''' <summary>
        ''' A single Styles collection added to the window once; BouwKolommen clears and refills it,
        ''' so colour styles from a previous build never linger.
        ''' </summary>
        Private ReadOnly _kleurStijlen As New Styles
        ''' <summary>
        ''' Kept in fields because RemoveHandler only removes a handler when it receives the same
        ''' delegate instance that was added.
        ''' </summary>
        Private ReadOnly _buitenSelectie As EventHandler(Of SelectionChangedEventArgs)
        Private ReadOnly _buitenMelding As EventHandler(Of AvaloniaPropertyChangedEventArgs)

        ''' <summary>
        ''' Both buttons stay Nothing until they are assigned, so the checks let this run earlier;
        ''' each is enabled only when the offer screen allows stepping and the matching undo or redo
        ''' stack is not empty.
        ''' </summary>
        Public Sub WerkStapknoppenBij()
            If _wbOngedaan IsNot Nothing Then _wbOngedaan.IsEnabled = _offerte.KanStappen AndAlso _offerte._ongedaan.Count > 0
            If _wbOpnieuw IsNot Nothing Then _wbOpnieuw.IsEnabled = _offerte.KanStappen AndAlso _offerte._opnieuw.Count > 0
        End Sub

        ''' <summary>
        ''' Set to the main layout grid, not to the root, so the dialog overlay stacked on top is
        ''' not part of it.
        ''' </summary>
        Public ReadOnly Property Inhoud As Control

        Public Sub New(scherm As OfferteView)
            _offerte = scherm
            ' Settings are read before anything else because ZetPositie and BouwKolommen depend on
            ' them.
            _inst = Werkbladkolommen.Lees()
            _wijzigen = Not scherm._grid.IsReadOnly
            Title = VtF($"Calculatie · offerte {scherm._offerte.Id} · {scherm._offerte.Klant} · PRIVONIX")
            MinWidth = 900 : MinHeight = 560
            Bind(BackgroundProperty, Me.GetResourceObservable("PageBg"))
            Dim hoofd = TryCast(TopLevel.GetTopLevel(scherm), Window)
            If hoofd IsNot Nothing Then Icon = hoofd.Icon
            ' The colour style collection is attached before BouwKolommen fills it, so column
            ' colours apply as soon as the columns exist.
            Styles.Add(_kleurStijlen)

            'Koptekst: de offerte, de zoeker en de knoppen.
            Dim onderwerp = New StackPanel With {.Spacing = 2, .VerticalAlignment = VerticalAlignment.Center, .Margin = New Thickness(0, 0, 18, 0)}
            onderwerp.Children.Add(Kaart.CreateTextBlock(VtF($"Offerte {scherm._offerte.Id}"), "SectionTitle"))
            Dim klantTekst = Kaart.CreateTextBlock(scherm._offerte.Klant, "Muted")
            klantTekst.MaxWidth = 280
            klantTekst.TextTrimming = Avalonia.Media.TextTrimming.CharacterEllipsis
            onderwerp.Children.Add(klantTekst)
            _zoeker = scherm.ArtikelZoeker(scherm._magToevoegen)
            _zoeker.Margin = New Thickness(0) : _zoeker.VerticalAlignment = VerticalAlignment.Center
            ' The enabled state is copied once from the offer screen's save button; later changes
            ' to that button are not followed here.
            Dim bewaarKnop = New Button With {.Content = "Bewaren (Ctrl+S)", .IsEnabled = scherm._bewaar IsNot Nothing AndAlso scherm._bewaar.IsEnabled, .Margin = New Thickness(12, 0, 0, 0), .VerticalAlignment = VerticalAlignment.Center}
            bewaarKnop.Classes.Add("Primary")
            AddHandler bewaarKnop.Click, Async Sub(s, e) Await BewaarAsync()
            Dim vormKnop = New Button With {.Content = "Kolommen en kleuren…", .Margin = New Thickness(8, 0, 0, 0), .VerticalAlignment = VerticalAlignment.Center}
            vormKnop.Classes.Add("Secondary")
            AddHandler vormKnop.Click, Async Sub(s, e) Await KolommenEnKleurenAsync()
            Dim sluitKnop = New Button With {.Content = "Terug naar de offerte", .Margin = New Thickness(8, 0, 0, 0), .VerticalAlignment = VerticalAlignment.Center}
            sluitKnop.Classes.Add("Secondary")
            ToolTip.SetTip(sluitKnop, "Dit venster sluiten. Je wijzigingen staan ook in het offertescherm; bewaar daar of hier.")
            AddHandler sluitKnop.Click, Sub() Close()
            Dim koptekst As New Grid With {.ColumnDefinitions = New ColumnDefinitions("Auto,*,Auto,Auto,Auto"), .Margin = New Thickness(16, 10, 16, 6)}
            koptekst.Children.Add(onderwerp)
            Grid.SetColumn(_zoeker, 1) : koptekst.Children.Add(_zoeker)
            Grid.SetColumn(bewaarKnop, 2) : koptekst.Children.Add(bewaarKnop)
            Grid.SetColumn(vormKnop, 3) : koptekst.Children.Add(vormKnop)
            Grid.SetColumn(sluitKnop, 4) : koptekst.Children.Add(sluitKnop)

            _totalen.Margin = New Thickness(16, 0, 16, 4)
            _tabel.Classes.Add("EigenBreedte")
            _tabel.IsReadOnly = Not _wijzigen
            ' Because the rows are shared, edits made in either window show up in the other
            ' without copying.
            _tabel.ItemsSource = scherm._rijen 'dezelfde rijobjecten als in het offertescherm
            AddHandler _tabel.LoadingRow, Sub(s, e) KleurRij(e.Row)
            AddHandler _tabel.SelectionChanged, Sub(s, e)
                                                    ' While _sync is set, selection changes are ignored,
                                                    ' so mirroring from one grid does not trigger
                                                    ' mirroring back from the other.
                                                    If _sync Then Return
                                                    Spiegel(_tabel, _offerte._grid)
                                                    ToonSelectie()
                                                End Sub
            AddHandler _tabel.DoubleTapped, AddressOf DubbelTikt
            AddHandler _tabel.ColumnReordered, Sub(s, e) BewaarKolommenLater()
            AddHandler _bewaarLater.Tick, Sub(s, e)
                                              _bewaarLater.Stop()
                                              ' When Program.Schermafdruk is set, nothing is
                                              ' written.
                                              If Program.Schermafdruk <> "" Then Return 'op de schermafdruk niets wegschrijven
                                              LeesKolommenUitTabel()
                                              Werkbladkolommen.Bewaar(_inst)
                                          End Sub
            ' The offer screen builds the menu, so its items act on the same rows and the same
            ' undo history.
            _tabel.ContextMenu = _offerte.RechtsklikMenu() 'hetzelfde rechtsklikmenu als in het offertescherm
            MaakSleepdoel()
            BouwKolommen()
            _buitenSelectie = Sub(s As Object, e As SelectionChangedEventArgs)
                                  If _sync Then Return
                                  Spiegel(_offerte._grid, _tabel)
                                  ' After mirroring from the offer screen, the first selected row
                                  ' is scrolled into view here as well.
                                  If _tabel.SelectedItem IsNot Nothing Then _tabel.ScrollIntoView(_tabel.SelectedItem, Nothing)
                                  ToonSelectie()
                              End Sub
            AddHandler _offerte._grid.SelectionChanged, _buitenSelectie
            'Meldingen van het offertescherm ook hier tonen.
            _buitenMelding = Sub(s As Object, e As AvaloniaPropertyChangedEventArgs)
                                 ' Only changes to the Text property are copied; other property
                                 ' changes on the message block are ignored.
                                 If e.Property Is TextBlock.TextProperty Then _status.Text = _offerte._melding.Text
                             End Sub
            AddHandler _offerte._melding.PropertyChanged, _buitenMelding
            ' Copies the current message once at start, since the handler only fires on later
            ' changes.
            _status.Text = _offerte._melding.Text
            _selectie.TextWrapping = TextWrapping.Wrap
            'Onderaan: de selectie, de melding en de sneltoetsen.
            Dim ondertekst = Kaart.CreateTextBlock("Dubbelklik: post openen · Del: verwijderen · Alt+↑/↓ of slepen aan ⠿: verplaatsen · Ctrl+C/X/V · Ctrl+Q: hoeveelheid doorvoeren · Ctrl+H: zoeken en vervangen · Ctrl+F: zoeken · F11: volledig scherm", "Muted")
            ondertekst.FontSize = 11
            Dim onderkant As New Grid With {.ColumnDefinitions = New ColumnDefinitions("*,Auto"),
                .RowDefinitions = New RowDefinitions("Auto,Auto"), .Margin = New Thickness(16, 6, 16, 8)}
            onderkant.Children.Add(_selectie)
            Grid.SetColumn(_status, 1) : onderkant.Children.Add(_status)
            Grid.SetRow(ondertekst, 1) : Grid.SetColumnSpan(ondertekst, 2) : onderkant.Children.Add(ondertekst)

            Dim rooster As New Border With {.Child = _tabel, .Margin = New Thickness(0)}
            rooster.Classes.Add("Card")
            rooster.Padding = New Thickness(0)
            _midden.Margin = New Thickness(16, 4, 16, 0)
            _midden.Children.Add(_menuVak)
            _midden.Children.Add(rooster)
            BouwMenu()
            Dim hoofdRaster As New Grid With {.RowDefinitions = New RowDefinitions("Auto,Auto,*,Auto")}
            hoofdRaster.Children.Add(koptekst)
            Grid.SetRow(_totalen, 1) : hoofdRaster.Children.Add(_totalen)
            Grid.SetRow(_midden, 2) : hoofdRaster.Children.Add(_midden)
            Grid.SetRow(onderkant, 3) : hoofdRaster.Children.Add(onderkant)
            ' A hidden, semi-transparent overlay over the whole window, registered by name so that
            ' dialog code can find it under "DialoogLaag".
            Dim dialoogLaag As New Grid With {.IsVisible = False, .Background = New SolidColorBrush(Color.Parse("#66000000"))}
            Dim namen = New NameScope
            NameScope.SetNameScope(Me, namen)
            namen.Register("DialoogLaag", dialoogLaag)
            Dim wortel As New Grid
            wortel.Children.Add(hoofdRaster)
            wortel.Children.Add(dialoogLaag)
            Content = wortel
            _Inhoud = hoofdRaster
            ' Ctrl+S, Ctrl+Q, Del and the other shortcuts listed in the footer are handled from
            ' this window-wide key handler.
            AddHandler KeyDown, Async Sub(s, e) Await ToetsAsync(e)
            ZetPositie(hoofd)
            AddHandler Closing, Sub(s, e) OnthoudPositie()
            AddHandler Closed, AddressOf DetachAndClose
            ' On opening, the selection is first taken from the offer screen, then the view is
            ' refreshed and the keyboard focus goes to the table.
            AddHandler Opened, Sub(s, e)
                                   Spiegel(_offerte._grid, _tabel)
                                   Vernieuw()
                                   _tabel.Focus()
                               End Sub
        End Sub

        ''' <summary>
        ''' Chooses the window's place and size. Screenshot mode fixes the size at 1600×860 and
        ''' returns before the maximise step. A remembered position is used only when both X and Y
        ''' are stored and the point moved by Vensterverschuiving lies inside some screen's working
        ''' area; the stored size is used, with 1400×850 when it is missing. Otherwise the window
        ''' opens at the main window's position moved by Vensterverschuiving, and with no main
        ''' window the defaults apply. In every case except screenshot mode, a remembered maximised
        ''' state is restored at the end.
        ''' </summary>
        Private Sub ZetPositie(hoofdvenster As Window)
            If Program.Schermafdruk <> "" Then Width = 1600 : Height = 860 : Return
            If _inst.VensterX IsNot Nothing Then
                'De onthouden plek, als die nog op een scherm valt.
                If _inst.VensterY IsNot Nothing AndAlso Screens.All.Any(
                   Function(sc) sc.WorkingArea.Contains(
                       New PixelPoint(_inst.VensterX.Value + Vensterverschuiving, _inst.VensterY.Value + Vensterverschuiving))) Then
                    WindowStartupLocation = WindowStartupLocation.Manual
                    Position = New PixelPoint(_inst.VensterX.Value, _inst.VensterY.Value)
                    Width = If(_inst.VensterBreedte, 1400) : Height = If(_inst.VensterHoogte, 850)
                    ' Skips the fallback placement next to the main window.
                    GoTo Voort
                End If
            End If
            If hoofdvenster IsNot Nothing Then 'anders iets verschoven ten opzichte van het hoofdvenster
                WindowStartupLocation = WindowStartupLocation.Manual
                Position = New PixelPoint(hoofdvenster.Position.X + Vensterverschuiving, hoofdvenster.Position.Y + Vensterverschuiving)
                Width = 1400 : Height = 850
            End If
Voort:      If _inst.Gemaximaliseerd Then WindowState = WindowState.Maximized
        End Sub

        ''' <summary>
        ''' When the window is maximised or full screen, the restored size is not known, so the
        ''' origin of the current screen's working area plus Vensterverschuiving is stored and the
        ''' old size is kept. The check in ZetPositie adds the offset once more, which still lands
        ''' inside that same screen when the offset is smaller than the screen. The column layout is
        ''' saved here as well, so the state on closing is stored even when the timer has not fired
        ''' yet.
        ''' </summary>
        Private Sub OnthoudPositie()
            If Program.Schermafdruk <> "" Then Return
            ' Full screen counts as maximised, so it reopens maximised rather than full screen.
            _inst.Gemaximaliseerd = WindowState = WindowState.Maximized OrElse WindowState = WindowState.FullScreen
            If WindowState = WindowState.Normal Then
                _inst.VensterX = Position.X : _inst.VensterY = Position.Y
                _inst.VensterBreedte = Bounds.Width : _inst.VensterHoogte = Bounds.Height
            ElseIf Me.Screens.ScreenFromWindow(Me) IsNot Nothing Then
                Dim vak = Me.Screens.ScreenFromWindow(Me).WorkingArea
                _inst.VensterX = vak.X + Vensterverschuiving : _inst.VensterY = vak.Y + Vensterverschuiving
            End If
            LeesKolommenUitTabel()
            Werkbladkolommen.Bewaar(_inst)
        End Sub

        ''' <summary>Voert de actie meteen uit en geeft een voltooide taak terug.</summary>
        ''' <summary>Dubbelklik op een post opent ze (bij een element met de middelen).</summary>
        Private Async Sub DubbelTikt(s As Object, e As TappedEventArgs)
            ' Only post lines open; a double-click with no selected row or on any other kind of
            ' line does nothing.
            Dim r = TryCast(_tabel.SelectedItem, OfferteRij)
            If r IsNot Nothing AndAlso r.Lijn.IsPost Then Await _offerte.OpenPostAsync(r)
        End Sub

        ''' <summary>
        ''' Runs the action at once and wraps it in an already completed task, so synchronous work
        ''' fits where a Task is expected; an exception from the action is thrown directly to the
        ''' caller instead of being stored in the task.
        ''' </summary>
        Private Shared Function Doe(actie As Action) As Task
            actie()
            Return Task.CompletedTask
        End Function

#Region "Kolommen"

        ''' <summary>(Her)bouwt alle kolommen naar de huidige keuzes en breedtes.</summary>
        Private Sub BouwKolommen()
            ' Old columns are thrown away together with the width handlers attached to them, so
            ' repeated rebuilds do not stack up handlers.
            _tabel.Columns.Clear()
            _kleurStijlen.Clear()
            _tabel.FontSize = _inst.Lettergrootte
            ' The drag column is always first and is not part of the saved column choices.
            _tabel.Columns.Add(SleepKolom()) 'eerste kolom: slepen
            ' Counts only coloured columns and restarts with every build, so the classes wbk1,
            ' wbk2, … match the rebuilt style collection; for example, if only the second and
            ' fourth choices have a colour, they get wbk1 and wbk2.
            Dim k = 0
            For Each keuze In _inst.Kolommen
                Dim def = Werkbladkolommen.Zoek(keuze.Sleutel)
                If def Is Nothing Then Continue For                    'onbekende sleutel
                ' Cost columns are left out completely when the offer screen hides costs.
                If def.Kost AndAlso _offerte.GeenKost Then Continue For
                Dim kolom = MaakKolom(def)
                ' The key in Tag is what identifies the column again when widths and order are
                ' read back from the table.
                kolom.Tag = def.Sleutel
                ' A width of zero or less keeps the grid's default width for that column.
                If keuze.Breedte > 0 Then kolom.Width = New DataGridLength(keuze.Breedte)
                If keuze.Kleur <> "" Then 'eigen kleur: een stijlklasse per kolom
                    k += 1
                    Dim stijlklasse = $"wbk{k}"
                    kolom.CellStyleClasses.Add(stijlklasse)
                    Dim kleur = Thema.Borstel(keuze.Kleur)
                    Dim stijl As New Style(Function(s) s.Class(stijlklasse).OfType(Of DataGridCell)())
                    stijl.Setters.Add(New Setter(BackgroundProperty, kleur))   'achtergrond van de cel
                    _kleurStijlen.Add(stijl)
                    ' The selected-state style sets a transparent background, so the row selection
                    ' colour shows through instead of the column colour.
                    Dim stijlSelectie As New Style(Function(s) s.Class(stijlklasse).OfType(Of DataGridCell)().Class(":selected"))
                    stijlSelectie.Setters.Add(New Setter(BackgroundProperty, Brushes.Transparent)) 'geselecteerd: de selectiekleur laten zien
                    _kleurStijlen.Add(stijlSelectie)
                End If
                AddHandler kolom.PropertyChanged, Sub(s, e)
                                                      ' Only width changes trigger a delayed save; other
                                                      ' column property changes are ignored.
                                                      If e.Property Is DataGridColumn.WidthProperty Then BewaarKolommenLater()
                                                  End Sub
                _tabel.Columns.Add(kolom)
            Next
        End Sub

#End Region

    End Class

#End Region

End Class
