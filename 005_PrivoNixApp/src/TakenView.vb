' Shows automation-created tasks as cards, each with an optional button to open its document and a
' button to mark it done. The constructor builds the toolbar and the list panel, then posts the
' first load to the UI thread. The checkbox and every done button call LaadAsync again. LaadAsync
' shares the list panel and a load counter so that only the newest load fills it. Taakkaart asks
' DocumentOpenen for an open action that fits the task's kind.
Imports Avalonia.Controls
Imports Avalonia.Layout
Imports Avalonia.Threading
Imports PrivoNix.Automatisatie

''' <summary>
''' De takenlijst (Beheer › Taken).
''' Toont elke gebruiker de eigen taken. Een administrator ziet er ook
''' die van andere gebruikers. Een taak kan geopend worden (het document
''' van de automatisatie) of afgevinkt.
''' </summary>
Public Class TakenView
    Inherits UserControl

    Private ReadOnly _diensten As Diensten
    ''' <summary>
    ''' Each LaadAsync call increments this and keeps its own copy; after the await, a load only
    ''' writes to _lijst if its copy still matches, so results from older loads are dropped.
    ''' </summary>
    Private _laadNummer As Integer
    Private ReadOnly _lijst As New StackPanel() With {.Spacing = 8}
    Private ReadOnly _alle As New CheckBox() With {
        .Content = "Ook de taken van anderen",
        .VerticalAlignment = VerticalAlignment.Center
    }

    Public Sub New(diensten As Diensten)
        _diensten = diensten

        Dim terug As New Button() With {.Content = "← Mijn werk",
                                        .VerticalAlignment = VerticalAlignment.Top,
                                        .Margin = New Avalonia.Thickness(0, 0, 12, 0)}
        terug.Classes.Add("Terug")
        AddHandler terug.Click, Sub(s, e) _diensten.ToonModule?.Invoke("Start")

        Dim hoofd As New StackPanel() With {.Spacing = 4}
        hoofd.Children.Add(Kaart.CreateTextBlock("Mijn taken", "PageTitle"))
        hoofd.Children.Add(Kaart.CreateTextBlock(
            "Gemaakt door een automatisatie (Beheer › Automatisaties). " &
            "Open het document of vink de taak af als ze gedaan is.", "PageSubtitle"))

        ' Enkel een administrator kan de taken van anderen tonen.
        _alle.IsVisible = (_diensten.Gebruiker?.IsAdministrator = True)
        ' Toggling reloads the list; Taakkaart also reads this box to decide whether each card
        ' names the task's owner.
        AddHandler _alle.IsCheckedChanged, Async Sub(s, e) Await LaadAsync()

        ' De terug-knop staat links; de keuze voor de taken van anderen
        ' staat rechts in dezelfde regel.
        Dim werkbalk As New Grid() With {
            .ColumnDefinitions = New ColumnDefinitions("Auto,*,Auto"),
            .Margin = New Avalonia.Thickness(0, 0, 0, 14)}
        werkbalk.Children.Add(terug)
        Grid.SetColumn(hoofd, 1)
        werkbalk.Children.Add(hoofd)
        Grid.SetColumn(_alle, 2)
        werkbalk.Children.Add(_alle)

        Dim wrap As New DockPanel()
        DockPanel.SetDock(werkbalk, Dock.Top)
        wrap.Children.Add(werkbalk)
        wrap.Children.Add(New ScrollViewer() With {.Content = _lijst})
        Content = wrap

        ' The first load is posted to the UI thread rather than awaited, since a constructor
        ' cannot await.
        Dispatcher.UIThread.Post(Async Sub() Await LaadAsync())
    End Sub

    Private Function Taakkaart(t As ErpTaak) As Control
        ' Linkerzijde: de info. Rechts: de knoppen gegroepeerd (Open + Gedaan).
        Dim raster As New Grid() With {.ColumnDefinitions = New ColumnDefinitions("*,Auto")}
        Dim info As New StackPanel() With {.Spacing = 3}
        info.Children.Add(New TextBlock() With {.Text = t.Tekst, .FontWeight = Avalonia.Media.FontWeight.SemiBold,
                                              .TextWrapping = Avalonia.Media.TextWrapping.Wrap})
        info.Children.Add(Kaart.CreateTextBlock(
            $"{t.Gemaakt:dd/MM/yyyy HH:mm} · regel ""{t.Regel}""" &
            If(_alle.IsChecked = True, " · voor " & t.Voor, ""), "Muted"))
        raster.Children.Add(info)

        Dim knoppen As New StackPanel() With {.Orientation = Orientation.Horizontal, .Spacing = 6,
                                       .VerticalAlignment = VerticalAlignment.Top}
        ' Nothing means the card gets only the done button.
        Dim actie As System.Action = DocumentOpenen(t)
        If actie IsNot Nothing Then
            Dim open As New Button() With {.Content = $"Open {t.DocumentId}"}
            open.Classes.Add("Secondary")
            AddHandler open.Click, Sub(s, e) actie()
            knoppen.Children.Add(open)
        End If
        Dim gedaan As New Button() With {.Content = "✓  Gedaan"}
        gedaan.Classes.Add("Primary")
        AddHandler gedaan.Click, Async Sub(s, e)
                                     ' Uses the current login, or an empty string when no user is
                                     ' set. The whole list is then reloaded instead of only this
                                     ' card being removed.
                                     Await _diensten.Automatisatie.TaakGedaanAsync(t.Id, If(_diensten.Gebruiker?.Login, ""))
                                     Await LaadAsync()
                                 End Sub
        knoppen.Children.Add(gedaan)
        Grid.SetColumn(knoppen, 1)
        raster.Children.Add(knoppen)

        Dim rand As New Border() With {.Child = raster, .Padding = New Avalonia.Thickness(16, 12)}
        rand.Classes.Add("Card")
        Return rand
    End Function

    ''' <summary>De actie die het document van een taak opent, of
    ''' <c>Nothing</c> als de soort geen scherm heeft.</summary>
    Private Function DocumentOpenen(t As ErpTaak) As System.Action
        ' An empty document id yields no action before the kind is even examined.
        If t.DocumentId = "" Then Return Nothing
        Dim d = _diensten
        Select Case t.Soort
            ' Each kind hands GaMetTerug a lambda that builds the view, together with Me. The view
            ' is only constructed when that lambda is invoked, not when the card is built.
            Case "werkbon" : Return Sub() d.GaMetTerug(Function() VerkoopdocumentView.Werkbon(d, t.DocumentId), Me)
            Case "offerte" : Return Sub() d.GaMetTerug(Function() New OfferteView(d, t.DocumentId, False), Me)
            Case "project" : Return Sub() d.GaMetTerug(Function() New ProjectFicheView(d, t.DocumentId, Nothing), Me)
            ' Any kind other than these three, or one with different casing, gets no open button.
            Case Else : Return Nothing
        End Select
    End Function

    Private Async Function LaadAsync() As Task
        _laadNummer += 1
        Dim nummer As Integer = _laadNummer
        ' The list is cleared before the await, so it stays empty while tasks are fetched.
        _lijst.Children.Clear()
        Dim taken As List(Of ErpTaak)
        Try
            ' Unchecked box: filter on the own login, or an empty string without a user. Checked
            ' box: pass an empty string. The box can only be checked by an administrator, since
            ' only then is it visible.
            taken = Await _diensten.Automatisatie.TakenAsync(If(Not _alle.IsChecked.GetValueOrDefault(),
                                                                If(_diensten.Gebruiker?.Login, ""), ""))
        Catch ex As Exception
            ' The error text is only shown if no newer load has started; otherwise that newer load
            ' owns the list.
            If nummer = _laadNummer Then _lijst.Children.Add(Kaart.CreateTextBlock("Laden mislukt: " & ex.Message, "Muted"))
            Exit Function
        End Try
        ' A newer load has started meanwhile; only that one fills the list.
        If nummer <> _laadNummer Then Exit Function
        ' An empty result shows a single empty-state card instead of an empty panel.
        If taken.Count = 0 Then
            _lijst.Children.Add(Kaart.Leeg("Geen open taken.", "klok")) : Exit Function
        End If
        For Each t In taken
            _lijst.Children.Add(Taakkaart(t))
        Next
    End Function

End Class
