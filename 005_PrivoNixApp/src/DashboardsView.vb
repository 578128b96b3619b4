' Shows the user's dashboard boards as a row of tabs above a grid of tiles, and handles creating,
' renaming, sharing, following, copying, reordering and deleting boards and editing their tiles.
' The constructor builds the fixed layout and posts StartAsync to the UI thread. StartAsync loads
' the datasets and boards, picks a board through Kies, and then loads the BI datasets for
' administrators. Kies sets _huidig and rebuilds the tab strip and the grid through BouwTabs and
' BouwRaster. Each board or tile change edits _huidig in memory, rebuilds, and then persists
' through BewaarAsync, which writes only boards the user owns. The fields _borden, _huidig,
' _datasets and _bewerken are the state every handler reads and changes.
Imports System.Globalization
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Interactivity
Imports Avalonia.Layout
Imports Avalonia.Media
Imports Avalonia.Threading
Imports PrivoNix.Dashboards

''' <summary>
''' De dashboards: bovenaan een rij bord-tabbladen, daaronder een raster
''' met tegels (kerncijfers en grafieken), met eigen gegevens of uit
''' TALTENIX Inzicht (TaltenixBI). Elke gebruiker kan meerdere borden hebben;
''' borden kunnen gedeeld, gevolgd en gekopieerd worden.
''' </summary>
Public Class DashboardsView
    Inherits UserControl
    Implements ILaadbaar, IHerkenbaar

    ''' <summary>
    ''' Services passed in, used for the current user and for every Dashboards call in this view.
    ''' </summary>
    Private ReadOnly _d As Diensten
    ''' <summary>
    ''' Boards in tab order, possibly including an unsaved example with Id 0; every path that
    ''' removes a board adds the example back when the list would become empty, so _borden(0) can be
    ''' chosen.
    ''' </summary>
    Private _borden As New List(Of DashboardBord)
    ''' <summary>
    ''' Board currently shown; stays Nothing until StartAsync calls Kies.
    ''' </summary>
    Private _huidig As DashboardBord
    ''' <summary>
    ''' Starts as an empty list so Dataset and Voorbeeld can run before loading; loads replace the
    ''' whole list rather than adding to it.
    ''' </summary>
    Private _datasets As List(Of DashboardDataset) = New List(Of DashboardDataset)
    ''' <summary>
    ''' True once the BI datasets have been merged in; stops LaadBiAsync from querying again until
    ''' BiInstellenAsync resets it.
    ''' </summary>
    Private _metBi As Boolean
    ''' <summary>
    ''' Edit mode; Kies switches it off whenever the chosen board is not the user's own.
    ''' </summary>
    Private _bewerken As Boolean
    Private ReadOnly _tabs As WrapPanel = New WrapPanel With {
        .Orientation = Orientation.Horizontal,
        .Margin = New Thickness(0, 0, 0, 10)
    }
    Private ReadOnly _raster As BordRaster = New BordRaster()
    Private ReadOnly _melding As TextBlock = Kaart.CreateTextBlock("", "Muted")
    ''' <summary>
    ''' Placeholder shown by BouwRaster when the current board has no tiles.
    ''' </summary>
    Private ReadOnly _leeg As ContentControl = New ContentControl() With {.IsVisible = False}
    Private ReadOnly _vernieuw As Button = New Button() With {
        .Content = "Vernieuwen", .VerticalAlignment = VerticalAlignment.Top
    }
    Private ReadOnly _bewerkKnop As Button = New Button() With {
        .Content = "Bewerken", .VerticalAlignment = VerticalAlignment.Top, .Margin = New Thickness(8, 0, 0, 0)
    }
    Private ReadOnly _nieuweTegel As Button = New Button() With {
        .Content = "+  Tegel", .VerticalAlignment = VerticalAlignment.Top, .Margin = New Thickness(8, 0, 0, 0),
        .IsVisible = False
    }
    Private ReadOnly _bordKnop As Button = New Button() With {
        .Content = "Bord ▾", .VerticalAlignment = VerticalAlignment.Top, .Margin = New Thickness(8, 0, 0, 0)
    }
    ''' <summary>
    ''' Completed by the continuation in BouwRaster; TrySetResult there means only the first grid
    ''' whose tiles all finish sets the result.
    ''' </summary>
    Private ReadOnly _geladen As TaskCompletionSource(Of Boolean) = New TaskCompletionSource(Of Boolean)()

    Public ReadOnly Property Geladen As Task Implements ILaadbaar.Geladen
        Get
            Return _geladen.Task
        End Get
    End Property

    ''' <summary>
    ''' Builds the static layout only; boards and datasets come later from StartAsync.
    ''' </summary>
    Public Sub New(d As Diensten)
        _d = d

        Dim kop = New StackPanel() With {.Spacing = 4}
        kop.Children.Add(Kaart.CreateTextBlock("Dashboards", "PageTitle"))
        Dim uitleg = Kaart.CreateTextBlock("Je eigen borden met kerncijfers en grafieken. Klik op een cijfer, staaf of regel om de lijst te openen; met Bewerken stel je de tegels zelf samen.", "PageSubtitle")
        uitleg.TextWrapping = TextWrapping.Wrap
        kop.Children.Add(uitleg)
        _vernieuw.Classes.Add("Secondary")
        ToolTip.SetTip(_vernieuw, "Alle tegels opnieuw berekenen (trage gegevens van TALTENIX Inzicht blijven uit het geheugen: daarvoor ↻ op die tegel).")
        _bewerkKnop.Classes.Add("Secondary")
        _nieuweTegel.Classes.AddRange(New String() {"Primary", "Nieuw"})
        _bordKnop.Classes.Add("Secondary")
        ' The async lambdas are Async Sub handlers, so their work continues after Click returns.
        AddHandler _vernieuw.Click, Sub(s, e) Vernieuw()
        AddHandler _bewerkKnop.Click, Async Sub(s, e) Await WisselBewerkenAsync()
        AddHandler _nieuweTegel.Click, Async Sub(s, e) Await BewerkTegelAsync(Nothing)
        AddHandler _bordKnop.Click, Sub(s, e) BordMenu()

        Dim knoppen As New StackPanel() With {.Orientation = Orientation.Horizontal}
        For Each knop In {_vernieuw, _nieuweTegel, _bewerkKnop, _bordKnop}
            knoppen.Children.Add(knop)
        Next

        Dim rij As New Grid With {.ColumnDefinitions = New ColumnDefinitions("*,Auto"), .Margin = New Thickness(0, 0, 0, 12)}
        rij.Children.Add(kop)
        Grid.SetColumn(knoppen, 1)
        rij.Children.Add(knoppen)

        _melding.TextWrapping = TextWrapping.Wrap
        _melding.Margin = New Thickness(0, 0, 0, 8)
        _melding.IsVisible = False

        ' Drag-and-drop callback from the grid; VerplaatsAsync reorders the tiles and saves.
        _raster.Verplaatst = Async Sub(gesleept, doel) Await VerplaatsAsync(gesleept, doel)

        Dim stam = New StackPanel()
        ' Order in this array is the vertical order on screen: header row, tabs, message, empty
        ' placeholder, grid.
        For Each onderdeel As Control In New Control() {rij, _tabs, _melding, _leeg, _raster}
            stam.Children.Add(onderdeel)
        Next

        stam.Children.Add(New Border With {.Height = 16})
        Content = New ScrollViewer() With {.Content = stam, .Padding = New Thickness(0, 0, 14, 0)}

        ' Placeholder in the tab strip until the first BouwTabs clears it.
        _tabs.Children.Add(Kaart.Laden("Borden laden…"))
        ' Posting lets the constructor return before any loading starts; StartAsync then runs on
        ' the UI thread, so it may touch controls directly.
        Dispatcher.UIThread.Post(Async Sub() Await StartAsync())
    End Sub

    Private ReadOnly Property Ik As Integer
        Get
            ' Id of the signed-in user, or 0 when there is none.
            Return If(_d.Gebruiker?.Id, 0)
        End Get
    End Property

    Private ReadOnly Property IsBeheerder As Boolean
        Get
            Return If(_d.Gebruiker?.IsAdministrator, False)
        End Get
    End Property

    ''' <summary>Van mij: een eigen bord, niet alleen gevolgd.</summary>
    Private Function IsVanMij(b As DashboardBord) As Boolean
        ' A board with Id 0 (unsaved example or new board) counts as the user's own. A followed
        ' board never does, even when its EigenaarId matches Ik.
        Return b IsNot Nothing AndAlso Not b.Gevolgd AndAlso (b.Id = 0 OrElse b.EigenaarId = Ik)
    End Function

    Private Sub Meld(tekst As String)
        _melding.Text = tekst
        ' An empty text hides the message line entirely.
        _melding.IsVisible = tekst <> ""
    End Sub

    Private Function Dataset(sleutel As String) As DashboardDataset
        ' Returns Nothing for an unknown key, and the first match if keys repeat.
        Return _datasets.FirstOrDefault(Function(x) x.Sleutel = sleutel)
    End Function

    ''' <summary>
    ''' Het voorbeeld, maar alleen met de tegels waarvoor de gebruiker
    ''' rechten heeft.
    ''' </summary>
    Private Function Voorbeeld() As DashboardBord
        ' Drops every tile whose dataset is not in _datasets, is not permitted, or whose measure
        ' is not permitted. If the example has five tiles and one names a dataset missing from the
        ' list, four remain. BI datasets are absent until LaadBiAsync runs, so their tiles are
        ' dropped when this is called earlier.
        Dim b As DashboardBord = DashboardVoorbeelden.Standaard()
        b.Tegels.RemoveAll(Function(tg)
                               Dim ds = Dataset(tg.Instelling.Dataset)
                               Return ds Is Nothing OrElse Not DashboardHulp.MagDataset(_d, ds) OrElse
                                   Not DashboardHulp.MagMaat(_d, ds.Maat(tg.Instelling.Maat))
                           End Function)
        Return b
    End Function


    ''' <summary>
    ''' Leaves edit mode before rebuilding, so a board the user does not own is never shown with
    ''' edit controls.
    ''' </summary>
    Private Sub Kies(b As DashboardBord)
        _huidig = b
        If _bewerken AndAlso Not IsVanMij(b) Then
            _bewerken = False
            _bewerkKnop.Content = "Bewerken"
            _bewerkKnop.Classes.Remove("Actief")
            _nieuweTegel.IsVisible = False
        End If
        BouwTabs()
        BouwRaster()
        ' The notice depends on the kind of board: unsaved example, followed board, or own board
        ' (no notice).
        If b.Id = 0 Then
            Meld("Dit is een voorbeeld. Pas het aan (Bewerken) of maak een nieuw bord: dan wordt het jouw bord.")
        ElseIf b.Gevolgd Then
            Meld(VtF($"Gedeeld door {If(b.EigenaarNaam = "", Vt("een collega"), b.EigenaarNaam)}. Alleen lezen; via Bord ▾ › Kopiëren maak je er je eigen bord van."))
        Else
            Meld("")
        End If
    End Sub

    ' --- Vernieuwen -----------------------------------------------------------

    Private Sub Vernieuw()
        ' Reloads every tile now in the grid; the initial load in BouwRaster differs only in the
        ' first argument (False there).
        For Each t In _raster.Tegels
            t.Laad(True, False)
        Next
    End Sub

    ' --- Het bord-menu ----------------------------------------------------

    Private Sub BordMenu()
        ' The menu is rebuilt on every click, so enabled states and check marks match the current
        ' board.
        Dim m As New ContextMenu()

        ' Adds one entry. The try/catch shows any failure of the action in the message line,
        ' because nothing awaits an Async Sub click handler.
        Dim item = Sub(tekst As String, actie As Func(Of Task), aan As Boolean)
                       Dim mi As New MenuItem() With {.Header = tekst, .IsEnabled = aan}
                       AddHandler mi.Click, Async Sub(s, e)
                                                Try
                                                    Await actie()
                                                Catch ex As Exception
                                                    Meld(ex.Message)
                                                End Try
                                            End Sub
                       m.Items.Add(mi)
                   End Sub

        ' Read once so every label and enabled flag in this menu refers to the same board.
        Dim huidig = _huidig
        Dim vanMij = IsVanMij(huidig)
        item("Nieuw leeg bord…", Function() NieuwBordAsync(False), True)
        item("Nieuw bord uit het voorbeeld…", Function() NieuwBordAsync(True), True)
        item("Kopiëren…", Function() KopieerAsync(), huidig IsNot Nothing)
        item("Naam wijzigen…", Function() HernoemAsync(), vanMij)

        m.Items.Add(New Separator())
        ' The check mark and the message both use the state before the toggle: when the board was
        ' shared, choosing the entry unshares it and shows the "no longer shared" text.
        item($"{If(huidig?.Gedeeld, "✓  ", "")}Delen met iedereen", Function() WisselAsync(
             Sub(b) b.Gedeeld = Not b.Gedeeld,
             If(huidig?.Gedeeld, "Het bord is niet meer gedeeld.",
                "Iedereen kan dit bord nu zien (alleen lezen) en kopiëren: Bord ▾ › Gedeelde borden.")), vanMij)
        item($"{If(huidig?.OpStart, "✓  ", "")}Ook tonen op Mijn werk", Function() WisselAsync(
             Sub(b) b.OpStart = Not b.OpStart,
             If(huidig?.OpStart, "", "Dit bord staat nu ook onderaan Mijn werk.")), vanMij)
        ' Only administrators see the default-board entry; it is still enabled only on their own
        ' board.
        If IsBeheerder Then
            item($"{If(huidig?.Standaard, "✓  ", "")}Standaard voor nieuwe gebruikers", Function() WisselAsync(
                 Sub(b) b.Standaard = Not b.Standaard,
                 If(huidig?.Standaard, "", "Wie nog geen bord heeft, krijgt een kopie van dit bord.")), vanMij)
        End If

        item("Gedeelde borden…", Function() GedeeldeBordenAsync(), True)
        ' Unfollow appears only for a board that is followed.
        If huidig?.Gevolgd Then
            item("Niet meer volgen", Function() NietVolgenAsync(), True)
        End If

        m.Items.Add(New Separator())
        ' Disabled for the first tab and for unsaved boards. SchuifTabAsync sends the order of
        ' saved boards only, so an Id 0 board has no position to store.
        item("Tabblad naar links", Function() SchuifTabAsync(-1),
             huidig IsNot Nothing AndAlso _borden.IndexOf(huidig) > 0 AndAlso huidig.Id <> 0)
        item("Tabblad naar rechts", Function() SchuifTabAsync(1),
             huidig IsNot Nothing AndAlso _borden.IndexOf(huidig) < _borden.Count - 1 AndAlso huidig.Id <> 0)
        ' Deleting is allowed on an own board, or by an administrator on a followed board.
        item("Bord verwijderen…", Function() VerwijderAsync(),
             huidig IsNot Nothing AndAlso (vanMij OrElse (IsBeheerder AndAlso huidig.Gevolgd)))

        If IsBeheerder Then
            m.Items.Add(New Separator())
            item("TALTENIX Inzicht (BI-database)…", Function() BiInstellenAsync(), True)
        End If

        ' Attached to the button before opening so the menu is placed at the button.
        _bordKnop.ContextMenu = m
        m.Open(_bordKnop)
    End Sub

    ' --- Openen via een favoriet --------------------------------------------

    ''' <summary>
    ''' De id van het bord dat geopend moet worden. Wordt eenmalig
    ''' gebruikt en daarna gewist.
    ''' </summary>
    Public Shared Property Begin As String = ""

    ''' <summary>
    ''' Consumes Begin: it is cleared before matching, so a second call returns Nothing. With Begin
    ''' "42" this returns the board with Id 42 if it is in _borden, otherwise Nothing, and
    ''' StartAsync falls back to the first board.
    ''' </summary>
    Private Function GevraagdBord() As DashboardBord
        Dim naam As String = Begin
        Begin = ""
        If naam = "" Then Return Nothing
        Return _borden.FirstOrDefault(Function(b) b.Id <> 0 AndAlso b.Id.ToString(CultureInfo.InvariantCulture) = naam)
    End Function

    ' --- Herkenning: het bord achter dit tabblad ---------------------------

    Public Function Herkenning() As Favorieten.Favoriet Implements IHerkenbaar.Herkenning
        ' Unsaved boards get no favourite, since Id 0 gives no stable key.
        If _huidig Is Nothing OrElse _huidig.Id = 0 Then Return Nothing
        Return New Favorieten.Favoriet() With {
            .Sleutel = "dashboard:" & _huidig.Id.ToString(CultureInfo.InvariantCulture),
            .Titel = Vt("Dashboard") & " › " & _huidig.Naam,
            .Icoon = "grafiek",
            .Soort = "Dashboard"
        }
    End Function

    ''' <summary>
    ''' Datasets are loaded first because Voorbeeld filters on _datasets. The False argument
    ''' excludes the BI sources, which LaadBiAsync adds later.
    ''' </summary>
    Private Async Function StartAsync() As Task
        Try
            _datasets = Await _d.Dashboards.DatasetsAsync(IsBeheerder, False)
            _borden = Await _d.Dashboards.BordenAsync(Ik)
            If _borden.Count = 0 Then
                ' Nog geen eigen borden: een kopie van de standaardborden,
                ' anders het voorbeeld.
                Dim standaard As List(Of DashboardBord) = (Await _d.Dashboards.GedeeldeBordenAsync()) _
                    .Where(Function(b) b.Standaard).ToList()
                ' A user without boards gets copies of every shared board marked Standaard,
                ' keeping their names; with none marked, the filtered example is used.
                _borden = If(standaard.Count > 0,
                    standaard.Select(Function(b) b.Kopie(b.Naam)).ToList(),
                    New List(Of DashboardBord) From {Voorbeeld()})
            End If
        Catch ex As Exception
            ' Anything loaded before the failure is kept; the example is added only when no board
            ' was loaded.
            Meld(Vt("De dashboards laden lukte niet: ") & ex.Message)
            If _borden.Count = 0 Then _borden.Add(Voorbeeld())
        End Try
        ' A board requested through Begin wins; otherwise the first tab is shown.
        Kies(If(GevraagdBord(), _borden(0)))
        ' The grid is already shown before the BI query, so tiles appear without waiting for it.
        Await LaadBiAsync()
    End Function

    ''' <summary>
    ''' Laadt voor beheerders ook de gegevensbronnen uit TALTENIX Inzicht en
    ''' werkt daarna de kop van de tegels bij.
    ''' </summary>
    Private Async Function LaadBiAsync() As Task
        ' Runs at most once per _metBi cycle, and only for administrators.
        If _metBi OrElse Not IsBeheerder Then Return
        Try
            ' True includes the BI sources; the result replaces the list. Tiles read the datasets
            ' through the lambda given in BouwRaster, so ToonKop sees the new list.
            Dim ds = Await _d.Dashboards.DatasetsAsync(IsBeheerder, True)
            _datasets = ds
            _metBi = True
            For Each t In _raster.Tegels
                t.ToonKop()
            Next
        Catch ex As Exception
            ' A failure is only logged; the datasets already loaded stay in use and _metBi stays
            ' False, so a later call tries again.
            Foutvanger.Schrijf(ex, "Dashboards: TALTENIX Inzicht")
        End Try
    End Function

    ' --- Borden beheren ---------------------------------------------------

    Private Async Function BewaarAsync() As Task(Of Boolean)
        ' Does nothing and returns False for boards the user does not own. huidig is captured
        ' because _huidig can change while the save is awaited.
        If Not IsVanMij(_huidig) Then Return False
        Dim huidig = _huidig
        Try
            Dim bord = Await _d.Dashboards.BewaarBordAsync(huidig, Ik, If(_d.Gebruiker?.Naam, ""), IsBeheerder)
            Dim nieuw = huidig.Id = 0
            ' Server-assigned values are copied onto the same instance, so the object held in
            ' _borden and _huidig keeps its identity; a first save turns Id 0 into a real id.
            huidig.Id = bord.Id
            huidig.EigenaarId = bord.EigenaarId
            huidig.EigenaarNaam = bord.EigenaarNaam
            huidig.Standaard = bord.Standaard
            huidig.Gewijzigd = bord.Gewijzigd
            ' A freshly saved example is no longer an example, so its notice is cleared.
            If nieuw Then Meld("")
            BouwTabs()
            Return True
        Catch ex As Exception
            Meld(Vt("Bewaren lukte niet: ") & ex.Message)
            Return False
        End Try
    End Function

    Private Async Function WisselBewerkenAsync() As Task
        If _huidig Is Nothing Then Return
        ' Asking to edit a board the user does not own offers a copy instead of entering edit
        ' mode.
        If Not _bewerken AndAlso Not IsVanMij(_huidig) Then
            Dim k = Await Dialoog.VraagAsync(Me, "Dit bord is niet van jou",
                VtF($"Het bord ‘{_huidig.Naam}’ is gedeeld door {_huidig.EigenaarNaam}. Wil je een kopie maken die je zelf kan aanpassen?"),
                "Annuleren", "Kopie maken")
            ' A result of 1 (the second button, Kopie maken) makes the copy; the board itself
            ' stays unchanged.
            If k = 1 Then Await KopieerAsync()
            Return
        End If

        ' The toggle goes to the grid and to each existing tile without rebuilding them.
        _bewerken = Not _bewerken
        _bewerkKnop.Content = If(_bewerken, "✓  Klaar", "Bewerken")
        If _bewerken Then _bewerkKnop.Classes.Add("Actief") Else _bewerkKnop.Classes.Remove("Actief")
        _nieuweTegel.IsVisible = _bewerken
        _raster.Bewerken = _bewerken
        For Each t In _raster.Tegels
            t.Bewerken = _bewerken
        Next
        If _bewerken Then Meld("Sleep een tegel op een andere om hem te verplaatsen, of gebruik de knoppen onderaan de tegel. Dubbelklik op de titel om hem in te stellen.")
        ' Leaving edit mode clears the hint, except on an unsaved board (Id 0).
        If Not _bewerken AndAlso _huidig.Id <> 0 Then Meld("")
    End Function

    ''' <summary>
    ''' Handles the action strings sent by a tile. i is below 0 when the view's tile is no longer on
    ''' the current board, and then nothing happens.
    ''' </summary>
    Private Async Function TegelActieAsync(v As TegelView, actie As String) As Task
        Dim t = v.Tegel
        Dim lijst = _huidig.Tegels
        Dim i = lijst.IndexOf(v.Tegel)
        If i < 0 Then Return
        Select Case actie
            Case "bewerk"
                ' Returns early because BewerkTegelAsync rebuilds and saves itself.
                Await BewerkTegelAsync(t, False)
                Return
            Case "dupliceer"
                lijst.Insert(i + 1, t.Kopie())
            Case "verwijder"
                Dim k = Await Dialoog.VraagAsync(Me, "Tegel verwijderen?",
                    VtF($"‘{DashboardHulp.Titel(Dataset(t.Instelling.Dataset), t.Instelling)}’ verdwijnt van dit bord."),
                    "Annuleren", "Verwijderen")
                If k <> 1 Then Return
                lijst.RemoveAt(i)
            Case "links"
                If i = 0 Then Return
                ' Removing at i and inserting at i-1 swaps the tile with its left neighbour;
                ' "rechts" does the mirror swap.
                lijst.RemoveAt(i) : lijst.Insert(i - 1, t)
            Case "rechts"
                If i >= lijst.Count - 1 Then Return
                lijst.RemoveAt(i) : lijst.Insert(i + 1, t)
            Case "breder"
                ' Width stays within 1 to 4 and height within 1 to 3, so "breder" on a width-4
                ' tile keeps 4 but still rebuilds and saves.
                t.Breedte = Math.Min(4, t.Breedte + 1)
            Case "smaller"
                t.Breedte = Math.Max(1, t.Breedte - 1)
            Case "hoger"
                t.Hoogte = Math.Min(3, t.Hoogte + 1)
            Case "lager"
                t.Hoogte = Math.Max(1, t.Hoogte - 1)
            Case Else
                ' Unknown actions return before any rebuild or save.
                Return
        End Select
        BouwRaster()
        Await BewaarAsync()
    End Function

    ''' <summary>Sleep van een tegel op een andere: die verplaatsing wordt bewaard.</summary>
    Private Async Function VerplaatsAsync(gesleept As TegelView, doel As TegelView) As Task
        ' Removes the dragged tile and inserts it at the target's old index. In [A,B,C,D],
        ' dragging A onto C gives [B,C,A,D] (after the target); dragging D onto B gives [A,D,B,C]
        ' (before it).
        Dim lijst = _huidig.Tegels
        Dim a = lijst.IndexOf(gesleept.Tegel)
        Dim b = lijst.IndexOf(doel.Tegel)
        If a < 0 OrElse b < 0 OrElse a = b Then Return
        lijst.RemoveAt(a)
        lijst.Insert(b, gesleept.Tegel)
        BouwRaster()
        Await BewaarAsync()
    End Function

    ''' <summary>Een tegel kiezen/bewerken via de tegel-editor.</summary>
    Private Async Function BewerkTegelAsync(t As DashboardTegel,
                                            Optional alleenTonen As Boolean = False) As Task
        ' Bij een eigen bord eerst ook de bronnen uit TALTENIX Inzicht laden.
        If IsVanMij(_huidig) Then Await LaadBiAsync()
        ' The editor is offered only the datasets the user may read; with none, it is not opened
        ' at all.
        Dim rechten = _datasets.Where(Function(x) DashboardHulp.MagDataset(_d, x)).ToList()
        If rechten.Count = 0 Then
            Meld("Je hebt op geen enkele gegevensbron rechten.")
            Return
        End If

        Dim bewaard = Await TegelEditor.ToonAsync(Me, _d, rechten, t)
        If bewaard Is Nothing OrElse alleenTonen Then Return
        If t Is Nothing Then
            _huidig.Tegels.Add(bewaard)
        Else
            ' An existing tile is updated field by field, so its instance stays in the board's
            ' list.
            t.Breedte = bewaard.Breedte
            t.Hoogte = bewaard.Hoogte
            t.Instelling = bewaard.Instelling
        End If
        BouwRaster()
        Await BewaarAsync()
    End Function

    ''' <summary>
    ''' Returns the trimmed name, or Nothing on cancel or a blank entry.
    ''' </summary>
    Private Async Function VraagNaamAsync(titel As String, standaard As String) As Task(Of String)
        Dim veld As New TextBox() With {.Text = standaard}
        veld.MinWidth = 360
        Dim inhoud As New StackPanel() With {.Spacing = 6}
        inhoud.Children.Add(Kaart.CreateTextBlock("Naam van het bord", "FieldLabel"))
        inhoud.Children.Add(veld)
        ' Posted at Background priority so focus and selection run later, once the dialog has
        ' opened.
        Dispatcher.UIThread.Post(Sub()
                                     veld.Focus()
                                     veld.SelectAll()
                                 End Sub, DispatcherPriority.Background)
        Dim keus = Await Dialoog.ToonAsync(Me, titel, inhoud, 480, "Annuleren", "OK")
        Dim tekst = If(veld.Text, "").Trim()
        Return If(keus = 1 AndAlso tekst <> "", tekst, Nothing)
    End Function

    Private Async Function NieuwBordAsync(uitVoorbeeld As Boolean) As Task
        Dim naam = Await VraagNaamAsync("Nieuw bord", If(uitVoorbeeld, "Mijn overzicht", "Mijn bord"))
        If naam Is Nothing Then Return
        ' The example copy is filtered by the current permissions; a plain board starts with no
        ' tiles.
        Dim b As DashboardBord = If(uitVoorbeeld, Voorbeeld(), New DashboardBord())
        b.Naam = naam
        _borden.Add(b)
        Kies(b)
        Await BewaarAsync()
        ' An empty new board switches straight into edit mode so the user can add tiles.
        If b.Tegels.Count = 0 AndAlso Not _bewerken Then Await WisselBewerkenAsync()
    End Function

    Private Async Function KopieerAsync() As Task
        If _huidig Is Nothing Then Return
        Dim naam = Await VraagNaamAsync("Bord kopiëren", Vt(_huidig.Naam) & Vt(" (kopie)"))
        If naam Is Nothing Then Return
        ' The copy is added and selected before saving, so BewaarAsync works on it as _huidig.
        Dim k = _huidig.Kopie(naam)
        _borden.Add(k)
        Kies(k)
        Await BewaarAsync()
    End Function

    Private Async Function HernoemAsync() As Task
        Dim naam = Await VraagNaamAsync("Naam wijzigen", _huidig.Naam)
        If naam Is Nothing Then Return
        _huidig.Naam = naam
        ' Tabs are rebuilt before saving so the new name appears at once.
        BouwTabs()
        Await BewaarAsync()
    End Function

    ''' <summary>
    ''' Past een eigenschap aan en bewaart - voor de aan/uit-keuzes in
    ''' het bord-menu.
    ''' </summary>
    Private Async Function WisselAsync(wijzig As Action(Of DashboardBord), melding As String) As Task
        ' The change is applied before saving. If saving fails it stays on the in-memory board,
        ' and the error from BewaarAsync remains shown instead of the melding.
        wijzig(_huidig)
        If Await BewaarAsync() Then
            BouwTabs()
            Meld(melding)
        End If
    End Function

    Private Async Function NietVolgenAsync() As Task
        ' Unfollows on the server first; on an exception the board stays in the list and the menu
        ' helper shows the error.
        Await _d.Dashboards.VolgAsync(_huidig.Id, Ik, False)
        _borden.Remove(_huidig)
        If _borden.Count = 0 Then _borden.Add(Voorbeeld())
        Kies(_borden(0))
    End Function

    Private Async Function SchuifTabAsync(richting As Integer) As Task
        ' Moves the current board one step; with i=2 and richting -1 it goes to index 1.
        ' Out-of-range moves return unchanged.
        Dim i = _borden.IndexOf(_huidig)
        Dim n = i + richting
        If i < 0 OrElse n < 0 OrElse n >= _borden.Count Then Return
        _borden.RemoveAt(i)
        _borden.Insert(n, _huidig)
        BouwTabs()
        ' Only saved boards (Id not 0) are sent, in their new tab order.
        Await _d.Dashboards.VolgordeAsync(Ik, _borden.Where(Function(b) b.Id <> 0).Select(Function(b) b.Id).ToList())
    End Function

    Private Async Function VerwijderAsync() As Task
        Dim b = _huidig
        Dim k = Await Dialoog.VraagAsync(Me, "Bord verwijderen?",
            VtF($"Het bord ‘{Vt(b.Naam)}’ en zijn {b.Tegels.Count} tegel(s) verdwijnen{If(b.Gedeeld, Vt(", ook voor wie het volgt"), "")}. Dit kan niet ongedaan gemaakt worden."),
            "Annuleren", "Verwijderen")
        If k <> 1 Then Return

        ' Only saved boards are deleted on the server; an unsaved one is just dropped from the
        ' list.
        If b.Id <> 0 Then Await _d.Dashboards.VerwijderBordAsync(b.Id, Ik, IsBeheerder)
        _borden.Remove(b)
        If _borden.Count = 0 Then _borden.Add(Voorbeeld())
        Kies(_borden(0))
    End Function

    ' --- Gedeelde borden: volgen en van anderen overnemen ------------------

    Private Async Function GedeeldeBordenAsync() As Task
        ' The user's own shared boards are left out; the rest are listed with Volgen or Kopiëren
        ' buttons.
        Dim gedeeld = (Await _d.Dashboards.GedeeldeBordenAsync()).Where(Function(b) b.EigenaarId <> Ik).ToList()
        Dim inhoud As New StackPanel() With {.Spacing = 8, .MinWidth = 560}
        If gedeeld.Count = 0 Then inhoud.Children.Add(Kaart.Leeg("Er zijn nog geen gedeelde borden. Deel er zelf een via Bord ▾ › Delen met iedereen.", "relaties"))

        Dim keuze As DashboardBord = Nothing
        Dim wat As String = ""
        For Each b In gedeeld
            Dim bord = b
            ' Computed once while building the row; it decides both the button text and the
            ' action.
            Dim volgt = _borden.Any(Function(x) x.Id = bord.Id)
            Dim regel As New Grid() With {.ColumnDefinitions = New ColumnDefinitions("*,Auto,Auto")}
            Dim tekst As New StackPanel()
            tekst.Children.Add(New TextBlock() With {.Text = b.Naam, .FontWeight = FontWeight.SemiBold})
            tekst.Children.Add(Kaart.CreateTextBlock(VtF($"van {If(b.EigenaarNaam = "", "?", b.EigenaarNaam)} · {b.Tegels.Count} tegel(s)") &
                If(b.Standaard, Vt(" · standaard voor nieuwe gebruikers"), ""), "Muted"))
            regel.Children.Add(tekst)

            Dim volg As New Button() With {.Content = If(volgt, "Niet meer volgen", "Volgen")}
            volg.Margin = New Thickness(8, 0, 0, 0)
            volg.VerticalAlignment = VerticalAlignment.Center
            volg.Classes.Add("Secondary")
            ToolTip.SetTip(volg, "Bij je tabbladen zetten (alleen lezen; wat de eigenaar wijzigt, zie je meteen)")
            Grid.SetColumn(volg, 1)
            regel.Children.Add(volg)

            Dim dup As New Button() With {.Content = "Kopiëren"}
            dup.Margin = New Thickness(8, 0, 0, 0)
            dup.VerticalAlignment = VerticalAlignment.Center
            dup.Classes.Add("Secondary")
            Grid.SetColumn(dup, 2)
            regel.Children.Add(dup)

            ' A button records the choice in the captured locals and closes the dialog; the action
            ' runs only after the dialog has returned.
            AddHandler volg.Click, Sub(s, e)
                                       keuze = bord
                                       wat = If(volgt, "niet", "volg")
                                       Dialoog.KlikKnop(Me, "Sluiten")
                                   End Sub
            AddHandler dup.Click, Sub(s, e)
                                      keuze = bord
                                      wat = "kopie"
                                      Dialoog.KlikKnop(Me, "Sluiten")
                                  End Sub

            inhoud.Children.Add(regel)
        Next

        Await Dialoog.ToonAsync(Me, "Gedeelde borden", New ScrollViewer() With {.Content = inhoud, .MaxHeight = 520}, 720, "Sluiten")

        ' Closing without a choice leaves everything unchanged.
        If keuze Is Nothing Then Return
        Select Case wat
            Case "volg"
                Await _d.Dashboards.VolgAsync(keuze.Id, Ik, True)
                ' Marking it Gevolgd makes IsVanMij false, so the board is shown read-only.
                keuze.Gevolgd = True
                _borden.Add(keuze)
                Kies(keuze)
            Case "niet"
                Await _d.Dashboards.VolgAsync(keuze.Id, Ik, False)
                ' Matched by Id, since the listed instance need not be the one held in _borden.
                _borden.RemoveAll(Function(x) x.Id = keuze.Id)
                If _borden.Count = 0 Then _borden.Add(Voorbeeld())
                Kies(_borden(0))
            Case "kopie"
                ' The copy keeps the original name and is saved as the user's own board.
                Dim k = keuze.Kopie(keuze.Naam)
                _borden.Add(k)
                Kies(k)
                Await BewaarAsync()
        End Select
    End Function

    ' --- Bron: TALTENIX Inzicht (TaltenixBI) ------------------------------------

    Private Async Function BiInstellenAsync() As Task
        ' Fetches the current BI setting and the candidate databases; the message line shows
        ' progress meanwhile.
        Meld("De databases op de server nakijken…")
        Dim toestand = Await _d.Dashboards.BiAsync(True)
        Meld("")

        ' Keuzes: automatisch, uit, of een van de gevonden databases.
        Dim keuzes As New List(Of (Boven As String, Onder As String)) From {
            ("", "Automatisch zoeken (aangeraden)"),
            ("-", "Niet gebruiken")
        }
        keuzes.AddRange(toestand.Kandidaten.Select(
            Function(k) (k.Naam, VtF($"{k.Naam} – leest op {k.TaltenixDatabase}, versie {k.Versie}"))))
        Dim veld As New ComboBox() With {.ItemsSource = keuzes.Select(Function(x) x.Onder).ToList(), .MinWidth = 480}
        veld.SelectedIndex = 0
        ' Maps the current state to a choice: "uit" selects index 1; "ingesteld" selects the
        ' matching database, falling back to 0 when FindIndex gives -1.
        If toestand.Bron = "uit" Then veld.SelectedIndex = 1
        If toestand.Bron = "ingesteld" Then _
            veld.SelectedIndex = Math.Max(0, keuzes.FindIndex(Function(x) x.Boven = toestand.Database))

        Dim inhoud As New StackPanel() With {.Spacing = 8, .MaxWidth = 620}
        Dim uitleg = Kaart.CreateTextBlock("TALTENIX Inzicht (TaltenixBI) is een aparte database met kant-en-klare cijfers (bi.*): projectgezondheid, klanten, nacalculatie, cash … De dashboards lezen er enkel uit. Automatisch = de database waarvan bi.Info naar deze TALTENIX-database wijst.", "Muted")
        uitleg.TextWrapping = TextWrapping.Wrap
        inhoud.Children.Add(uitleg)
        inhoud.Children.Add(Kaart.CreateTextBlock(
            VtF($"Nu: {If(toestand.Database = "", Vt("geen"), toestand.Database)} ({Vt(toestand.Bron)})"), "Body"))
        If toestand.Melding <> "" Then
            Dim m = Kaart.CreateTextBlock(toestand.Melding, "Muted")
            m.TextWrapping = TextWrapping.Wrap
            inhoud.Children.Add(m)
        End If
        inhoud.Children.Add(veld)

        Dim keus = Await Dialoog.ToonAsync(Me, "TALTENIX Inzicht voor de dashboards", inhoud, 680, "Annuleren", "Bewaren")
        If keus <> 1 Then Return

        ' Math.Max guards against SelectedIndex -1, saving the automatic choice in that case.
        Await _d.Dashboards.BewaarBiAsync(keuzes(Math.Max(0, veld.SelectedIndex)).Boven)
        ' De bronnen uit Inzicht opnieuw laden.
        _metBi = False
        Await LaadBiAsync()
        Dim nu = Await _d.Dashboards.BiAsync(False)
        ' Reports the setting now in effect and how many loaded datasets have Bron "bi".
        Meld(VtF($"TALTENIX Inzicht: {If(nu.Database = "", Vt("niet gebruikt"), nu.Database)}. {Enumerable.Count(_datasets, Function(x) x.Bron = "bi")} gegevensbronnen uit Inzicht."))
        ' Rebuilt so tiles reload against the new dataset list.
        BouwRaster()
    End Function

    ' --- Bordtabs -----------------------------------------------------------

    Private Sub BouwTabs()
        ' Rebuilds the whole strip; each Click closure uses its own loop variable b.
        _tabs.Children.Clear()
        For Each b In _borden
            Dim uiterlijk = New StackPanel() With {.Orientation = Orientation.Horizontal, .Spacing = 6}
            uiterlijk.Children.Add(New TextBlock() With {
                .Text = If(b.Naam = "", "(zonder naam)", b.Naam),
                .VerticalAlignment = VerticalAlignment.Center
            })
            If b.Gevolgd OrElse b.Gedeeld Then uiterlijk.Children.Add(Iconen.Maak("relaties", 13, ""))
            If b.OpStart Then uiterlijk.Children.Add(Iconen.Maak("start", 13, ""))
            Dim knop As New Button() With {.Content = uiterlijk, .Margin = New Thickness(0, 0, 6, 6)}
            knop.Classes.Add("Paneeltab")
            ' Only the tab of the current board gets the Actief style.
            If b Is _huidig Then knop.Classes.Add("Actief")
            ToolTip.SetTip(knop, If(b.Gevolgd, VtF($"Gedeeld door {b.EigenaarNaam}"), If(b.Gedeeld, Vt("Gedeeld met iedereen"), If(b.Id = 0, Vt("Voorbeeld (nog niet bewaard)"), Vt("Mijn bord")))) & If(b.OpStart, Vt(" · staat ook op Mijn werk"), ""))
            AddHandler knop.Click, Sub(s, e) Kies(b)
            _tabs.Children.Add(knop)
        Next
        Dim nieuw As New Button() With {.Content = "+  Nieuw bord", .Margin = New Thickness(0, 0, 6, 6)}
        nieuw.Classes.Add("Ghost")
        AddHandler nieuw.Click, Async Sub(s, e) Await NieuwBordAsync(False)
        _tabs.Children.Add(nieuw)
        ' The edit button stays enabled for boards the user does not own, because
        ' WisselBewerkenAsync then offers a copy.
        _bewerkKnop.IsEnabled = _huidig IsNot Nothing
        ToolTip.SetTip(_bewerkKnop, If(IsVanMij(_huidig), "Tegels verschuiven, groter of kleiner maken, toevoegen en instellen", "Dit bord is niet van jou: kopieer het om het aan te passen"))
    End Sub

    ''' <summary>
    ''' Creates a new TegelView for every tile and starts its load. Boards the user does not own get
    ''' read-only tiles.
    ''' </summary>
    Private Sub BouwRaster()
        _raster.Children.Clear()
        _raster.Bewerken = _bewerken
        If _huidig Is Nothing Then Return
        Dim enkel = Not IsVanMij(_huidig)
        Dim meldingen As New List(Of Task)
        For Each t In _huidig.Tegels
            ' Datasets are passed as a lambda so tiles see later replacements of _datasets.
            Dim tv As New TegelView(_d, t, Function() _datasets, enkel)
            tv.Actie = Async Sub(v, actie) Await TegelActieAsync(v, actie)
            tv.Bewerken = _bewerken
            _raster.Children.Add(tv)
            meldingen.Add(tv.Geladen)
            tv.Laad(False, False)
        Next
        _leeg.IsVisible = _huidig.Tegels.Count = 0
        _leeg.Content = Kaart.Leeg(
            If(enkel, "Dit bord is leeg.", "Dit bord is nog leeg. Klik op Bewerken en dan op + Tegel."), "grafiek")

        ' Gemeld wanneer alle tegels geladen zijn.
        Dim klaar = _geladen
        ' ContinueWith runs even if a tile's task faults, and TrySetResult ignores completions
        ' after the first.
        Task.WhenAll(meldingen).ContinueWith(Sub(x) klaar.TrySetResult(True))
    End Sub

End Class
