Imports System.Threading.Tasks
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Input
Imports Avalonia.Interactivity
Imports Avalonia.Layout
Imports Avalonia.Media
Imports Avalonia.Threading
Imports PrivoNix.Contract
Imports PrivoNix.Dashboards

''' <summary>Een tegel op het bord: een kop met naam, ondertitel en knopjes, en een vak met de uitgewerkte inhoud.
''' Onderaan staat een voetregel wanneer de cijfers uit het geheugen komen. In de bewerkmodus is er ook een bewerkbalkje
''' om de tegel te verplaatsen, te vergroten, te verkleinen, in te stellen of te verwijderen. De hoogte van de tegel
''' telt in rijen van <see cref="Rijhoogte"/>.</summary>
Public Class TegelView
    Inherits Border

    Public Const Rijhoogte As Double = 150
    Public Const Tussenruimte As Double = 12
    Private ReadOnly _diensten As Diensten
    Private ReadOnly _Tegel As DashboardTegel
    Private ReadOnly _datasets As Func(Of List(Of DashboardDataset))
    Private ReadOnly _titel As TextBlock = Kaart.CreateTextBlock("", "SectionTitle")
    Private ReadOnly _onder As TextBlock = Kaart.CreateTextBlock("", "Muted")
    Private ReadOnly _vak As New ContentControl
    Private ReadOnly _voet As TextBlock = Kaart.CreateTextBlock("", "Muted")
    Private ReadOnly _knoppen As New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 2, .VerticalAlignment = VerticalAlignment.Top}
    Private ReadOnly _bewerkBalk As New WrapPanel With {.Orientation = Orientation.Horizontal, .IsVisible = False, .Margin = New Thickness(0, 6, 0, 0)}
    Private _resultaat As TegelResultaat
    Private _versie As Integer
    Private ReadOnly _klaar As New TaskCompletionSource(Of Boolean)

    ''' <summary>De tegel (formaat en instelling).</summary>
    Public ReadOnly Property Tegel As DashboardTegel
        Get
            Return _Tegel
        End Get
    End Property

    ''' <summary>Melding naar het bord van een gevraagde actie op de tegel (links, rechts, breder, hoger, bewerk, verwijder, ...).</summary>
    Public Property Actie As Action(Of TegelView, String)

    ''' <summary>Enkel bekijken: geen bewerkbalkje, en niet instellen, dupliceren of verwijderen.</summary>
    Public Property AlleenLezen As Boolean

    ''' <summary>Klaar zodra deze tegel zijn cijfers heeft (na het laden).</summary>
    Public ReadOnly Property Geladen As Task
        Get
            Return _klaar.Task
        End Get
    End Property

    Public Sub New(d As Diensten, tegel As DashboardTegel, datasets As Func(Of List(Of DashboardDataset)), Optional alleenLezen As Boolean = False)
        MyBase.New()
        _diensten = d
        _Tegel = tegel
        _datasets = datasets
        Me.AlleenLezen = alleenLezen
        Classes.Add("Card")
        Padding = New Thickness(14, 10, 14, 10)
        ClipToBounds = True
        _titel.TextTrimming = TextTrimming.CharacterEllipsis
        _titel.FontSize = 14
        _onder.FontSize = 11
        _onder.TextTrimming = TextTrimming.CharacterEllipsis
        _voet.FontSize = 10
        _voet.IsVisible = False

        ' De kop met de actieknopjes rechts.
        Dim teksten As New StackPanel With {.Spacing = 1}
        teksten.Children.Add(_titel)
        teksten.Children.Add(_onder)
        Dim kop As New DockPanel With {.Margin = New Thickness(0, 0, 0, 6), .Background = Brushes.Transparent}
        DockPanel.SetDock(_knoppen, Dock.Right)
        kop.Children.Add(_knoppen)
        kop.Children.Add(teksten)
        ' De ↻-knop rekent opnieuw, ook een trage dataset.
        Dim vernieuwToets = KleineKnop("↻", "Opnieuw berekenen (ook als het een trage dataset is)")
        AddHandler vernieuwToets.Click, Sub(s, e) Laad(True, True)
        _knoppen.Children.Add(vernieuwToets)
        ' Het meerpuntje opent het menu van de tegel.
        Dim meerToets = KleineKnop("⋯", "Meer")
        AddHandler meerToets.Click, Sub(s, e) Menu(meerToets)
        _knoppen.Children.Add(meerToets)

        ' Het bewerkbalkje: hiermede bepaalt men plaats en grootte van de tegels.
        Dim knopjes As (Pijl As String, Verrichting As String, Tip As String)() = {
            ("◀", "links", "Eerder op het bord"),
            ("▶", "rechts", "Later op het bord"),
            ("↔ −", "smaller", "Smaller"),
            ("↔ +", "breder", "Breder"),
            ("↕ −", "lager", "Minder hoog"),
            ("↕ +", "hoger", Vt("Hoger", "tegel")),
            ("✎", "bewerk", "Instellen…"),
            ("✕", "verwijder", "Verwijderen")
        }
        For Each knopje In knopjes
            ' Each handler gets its own verb, so every button reports its own action.
            Dim verrichting = knopje.Verrichting
            Dim knop = KleineKnop(knopje.Pijl, knopje.Tip)
            AddHandler knop.Click, Sub(s, e) _Actie?.Invoke(Me, verrichting)
            _bewerkBalk.Children.Add(knop)
        Next

        Dim raster As New Grid With {.RowDefinitions = New RowDefinitions("Auto,*,Auto,Auto")}
        raster.Children.Add(kop)
        Grid.SetRow(_vak, 1)
        raster.Children.Add(_vak)
        Grid.SetRow(_voet, 2)
        raster.Children.Add(_voet)
        Grid.SetRow(_bewerkBalk, 3)
        raster.Children.Add(_bewerkBalk)
        Child = raster

        AddHandler kop.DoubleTapped, Sub(s, e) If Not Me.AlleenLezen Then _Actie?.Invoke(Me, "bewerk")
        ToonKop()
    End Sub

    Private Shared Function KleineKnop(tekst As String, tip As String) As Button
        ' The font size reuses Tussenruimte, so changing the spacing also changes these buttons.
        Dim b As New Button With {.Content = tekst, .Padding = New Thickness(6, 1), .MinWidth = 24, .FontSize = Tussenruimte, .Focusable = False}
        b.Classes.Add("Ghost")
        ToolTip.SetTip(b, tip)
        Return b
    End Function

    ''' <summary>De gekoppelde dataset (bij gebruik opgehaald).</summary>
    Public ReadOnly Property Dataset As DashboardDataset
        Get
            Dim x = _datasets?.Invoke()
            If x Is Nothing Then Return Nothing
            ' Looked up again on every access; Nothing when there is no list or no dataset with
            ' the tile's key.
            Return x.FirstOrDefault(Function(y) y.Sleutel = Tegel.Instelling.Dataset)
        End Get
    End Property

    ''' <summary>Bewerkmodus: de tegel toont zijn bewerkbalkje (niet als hij alleen te lezen is).</summary>
    Public Property Bewerken As Boolean
        Get
            Return _bewerkBalk.IsVisible
        End Get
        Set(nieuw As Boolean)
            ' In read-only mode the bar stays hidden, so reading Bewerken gives False even right
            ' after setting it to True.
            _bewerkBalk.IsVisible = nieuw AndAlso Not AlleenLezen
            Cursor = If(_bewerkBalk.IsVisible, New Cursor(StandardCursorType.SizeAll), Cursor.Default)
            ' De cijfers zelf blijven staan: men bewerkt zijn vormgeving, niet de tijdreeks.
            ToonInhoud()
        End Set
    End Property


    ''' <summary>Toont titel, ondertitel en de uitleg in de tooltip van de titel.</summary>
    Public Sub ToonKop()
        Dim ds = Dataset
        _titel.Text = DashboardHulp.Titel(ds, Tegel.Instelling)
        _onder.Text = DashboardHulp.Ondertitel(ds, Tegel.Instelling, _resultaat)
        ' In de tooltip: de notitie, de uitleg van de dataset en die van de maat.
        Dim uitleg As String = If(Tegel.Instelling.Notitie <> "", Tegel.Instelling.Notitie & Environment.NewLine & Environment.NewLine, "") &
            If(ds Is Nothing, "", ds.Uitleg & If(ds.Maat(Tegel.Instelling.Maat)?.Uitleg <> "", Environment.NewLine & ds.Maat(Tegel.Instelling.Maat).Uitleg, ""))
        ' Without notes or explanation the tooltip is removed instead of left empty.
        ToolTip.SetTip(_titel, If(uitleg <> "", New TextBlock With {.Text = uitleg, .TextWrapping = TextWrapping.Wrap, .MaxWidth = 340}, Nothing))
    End Sub

    ''' <summary>Hoogte van de inhoud, alles afgetrokken wat rond de inhoud staat (randjes, kop op twee regels, ...).</summary>
    Private ReadOnly Property Inhoudhoogte As Double
        Get
            ' Worked example: Hoogte 2 gives 2 * 150 + 1 * 12 = 312; minus the 10 + 10 padding and
            ' 44 for the header leaves 248, then 14 less with the footer and 34 less with the edit
            ' bar. It never goes below 40.
            Dim tegelhoogte = Tegel.Hoogte * Rijhoogte + (Tegel.Hoogte - 1) * Tussenruimte
            Return Math.Max(40, tegelhoogte - 20 - 44 - If(_voet.IsVisible, 14, 0) - If(_bewerkBalk.IsVisible, 34, 0))
        End Get
    End Property

    ''' <summary>Laadt de cijfers en tekent ze. Met vernieuwen wordt opnieuw berekend, met ookZwaar ook een trage
    ''' dataset.</summary>
    Public Sub Laad(Optional vernieuwen As Boolean = False, Optional ookZwaar As Boolean = False)
        ' Every load takes a new number, and Toon drops any result whose number is no longer
        ' current. A slow earlier load that finishes after a newer one can then never overwrite
        ' the newer figures.
        _versie += 1
        Dim versie = _versie
        ToonKop()
        Dim ds = Dataset

        ' Eerst de rechten nakijken.
        If Not DashboardRechten.MagInzicht(Tegel.Instelling.Dataset, DashboardHulp.IsBeheerder(_diensten)) Then
            ' Without rights, nothing is calculated, but the message still goes through Toon so
            ' the version check applies and Geladen completes.
            Toon(New TegelResultaat With {.Melding = "De cijfers van TALTENIX Inzicht zijn enkel voor beheerders."}, versie) : Return
        ElseIf ds IsNot Nothing AndAlso Not DashboardHulp.MagDataset(_diensten, ds) Then
            Toon(New TegelResultaat With {.Melding = "Je hebt geen rechten op deze gegevens."}, versie) : Return
        ElseIf _resultaat Is Nothing OrElse vernieuwen Then
            ' Without a refresh the previous figures stay visible while recalculating; only a
            ' first load or a refresh shows the loading text.
            _vak.Content = Kaart.Laden(If(ds?.Zwaar, "Laden (dit kan even duren)…", "Laden…"))
        End If

        ' Berekenen zodanig uitvoeren dat het scherm niet bevriest.
        Dispatcher.UIThread.Post(Async Sub()
                                     Dim r As TegelResultaat
                                     Try
                                         ' Any failure becomes a message result, so Toon is always
                                         ' reached and Geladen still completes. Nothing is thrown
                                         ' out of the Async Sub.
                                         r = Await _diensten.Dashboards.BerekenAsync(Tegel.Instelling, DashboardHulp.Context(_diensten, ds), vernieuwen, ookZwaar, Nothing)
                                     Catch ex As Exception
                                         r = New TegelResultaat With {.Melding = Vt("Laden lukte niet: ") & ex.Message}
                                     End Try
                                     Toon(r, versie)
                                 End Sub)
    End Sub

    Private Sub Toon(r As TegelResultaat, versie As Integer)
        ' Results from an older load end here, so they neither replace _resultaat nor complete
        ' Geladen.
        If versie <> _versie Then Return
        _resultaat = r
        ToonKop()
        ToonInhoud()
        ' TrySetResult because the source completes only once: Geladen stays done after the first
        ' result, and later reloads do not signal again.
        _klaar.TrySetResult(True)
    End Sub

    Private Sub ToonInhoud()
        Dim r = _resultaat
        ' Nothing to draw before the first result arrives.
        If r Is Nothing Then Return
        Dim ds = Dataset
        If r.Melding <> "" Then
            _voet.IsVisible = False
            Dim melding = Kaart.CreateTextBlock(r.Melding, "Muted")
            melding.TextWrapping = TextWrapping.Wrap
            _vak.Content = melding
            Return
        End If
        ' The footer only appears for cached results from a heavy dataset; without a dataset it
        ' counts as not heavy. It must be set before Inhoudhoogte is read below, since that height
        ' subtracts the footer.
        _voet.IsVisible = r.UitCache AndAlso If(ds?.Zwaar, False)
        _voet.Text = VtF($"Uit het geheugen (berekend om {r.Bijgewerkt:HH:mm}); ↻ rekent opnieuw.")
        ' Een klik op de inhoud opent de lijst (niet in de bewerkmodus).
        Dim openen As Action(Of Integer) = Nothing
        ' openen stays Nothing in edit mode or when the dataset cannot open a list; the content is
        ' then drawn without click-through.
        If ds?.Openen IsNot Nothing AndAlso Not Bewerken Then openen = Sub(n) DashboardHulp.OpenLijst(_diensten, ds, Tegel.Instelling, r, n)
        Try
            _vak.Content = DashboardHulp.Inhoud(ds, Tegel.Instelling, r, Inhoudhoogte, openen)
        Catch ex As Exception
            ' De cijfers zijn binnen maar het tonen mislukt: de fout in de tegel tonen.
            _vak.Content = Kaart.CreateTextBlock(Vt("Tonen lukte niet: ") & ex.Message, "Muted")
        End Try
        ' Op een kpi klikken opent de lijst (in de bewerkmodus niet).
        If Tegel.Instelling.Vorm = "kpi" AndAlso openen IsNot Nothing Then
            _vak.Cursor = New Cursor(StandardCursorType.Hand)
            ToolTip.SetTip(_vak, "Klik om de lijst te openen.")
        Else
            _vak.Cursor = Cursor.Default
            ToolTip.SetTip(_vak, Nothing)
        End If
    End Sub

    Protected Overrides Sub OnPointerReleased(e As PointerReleasedEventArgs)
        MyBase.OnPointerReleased(e)
        ' Een linkse klik op de inhoud van een kpi opent de lijst.
        If Not Bewerken AndAlso Tegel.Instelling.Vorm = "kpi" AndAlso _resultaat IsNot Nothing AndAlso _resultaat.Melding = "" AndAlso e.InitialPressMouseButton = MouseButton.Left AndAlso _vak.IsPointerOver Then
            Dim ds = Dataset
            If ds?.Openen IsNot Nothing Then DashboardHulp.OpenLijst(_diensten, ds, Tegel.Instelling, _resultaat, -1)
        End If
    End Sub

    ''' <summary>Opent het menu van de tegel bij de knop.</summary>
    Private Sub Menu(knop As Control)
        Dim keuzemenu As New ContextMenu
        Dim voegToe = Sub(tekst As String, actie As Action, aan As Boolean)
                          Dim item = New MenuItem With {.Header = tekst, .IsEnabled = aan}
                          AddHandler item.Click, Sub(s, e) actie.Invoke()
                          keuzemenu.Items.Add(item)
                      End Sub
        Dim ds = Dataset
        voegToe.Invoke("Opnieuw berekenen", Sub() Laad(True, True), True)
        voegToe.Invoke("De lijst openen", Sub() DashboardHulp.OpenLijst(_diensten, ds, Tegel.Instelling, _resultaat, -1), ds?.Openen IsNot Nothing AndAlso _resultaat IsNot Nothing AndAlso _resultaat.Melding = "")
        ' Only enabled for a result without a message, because Kopieer reads the result without
        ' checking it.
        voegToe.Invoke("Cijfers kopiëren", Sub() Kopieer(), _resultaat IsNot Nothing AndAlso _resultaat.Melding = "")
        If Not AlleenLezen Then
            keuzemenu.Items.Add(New Separator)
            voegToe.Invoke("Instellen…", Sub() _Actie?.Invoke(Me, "bewerk"), True)
            voegToe.Invoke("Dupliceren", Sub() _Actie?.Invoke(Me, "dupliceer"), True)
            voegToe.Invoke("Verwijderen", Sub() _Actie?.Invoke(Me, "verwijder"), True)
        End If
        ' A fresh menu is built on every click, so the enabled items reflect the current result
        ' and rights.
        knop.ContextMenu = keuzemenu
        keuzemenu.Open(knop)
    End Sub

    ''' <summary>
    ''' Cijfers naar het klembord.
    ''' </summary>
    Private Sub Kopieer()
        Dim r = _resultaat
        Dim t As New Text.StringBuilder
        t.AppendLine(_titel.Text)
        If Tegel.Instelling.Vorm = "kpi" Then
            ' A missing total is copied as 0.
            t.AppendLine(DashboardHulp.Opmaak(r.Formaat, r.Totaal.GetValueOrDefault()))
            If r.Vergelijking.HasValue Then t.AppendLine($"{r.VergelijkNaam}{vbTab}{DashboardHulp.Opmaak(r.Formaat, r.Vergelijking.Value)}")
        Else
            t.AppendLine(vbTab & String.Join(vbTab, r.Reeksen.Select(Function(x) x.Naam)))
            For i = 0 To r.Labels.Count - 1
                ' Values use Belgian Dutch formatting with at most two decimals, e.g. 1234.5
                ' becomes "1234,5". Every series needs at least as many values as there are
                ' labels.
                t.AppendLine(r.Labels(i) & vbTab & String.Join(vbTab, r.Reeksen.Select(Function(x) x.Waarden(i).ToString("0.##", Globalization.CultureInfo.GetCultureInfo("nl-BE")))))
            Next
        End If
        ' The copy is not awaited; without a top level or clipboard nothing is copied.
        TopLevel.GetTopLevel(Me)?.Clipboard?.SetTextAsync(t.ToString)
    End Sub

End Class
