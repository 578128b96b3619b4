' A relations list screen in which a text box, a filter combo and an archive checkbox drive a
' search whose results, capped at Maximum rows, fill a data grid. Every input change restarts the
' _pauze timer, and only its tick runs ZoekAsync, so a search starts 250 ms after the last change.
' Each search cancels the one before it through _bezig and drops its own results once a newer
' search has started. Enter or a double-click opens the chosen relation in a detail view. Users
' with write rights can add the selected rows to a group or compute km for them. A valid
' btw-number with no hits offers to create a relation prefilled with it.
Imports Avalonia.Controls.Primitives
Imports Avalonia.Controls
Imports PrivoNix.Afdrukken
Imports Avalonia.Interactivity
Imports PrivoNix.Relaties
Imports Avalonia.Threading
Imports Avalonia.Input
Imports Avalonia.Layout
Imports Avalonia.Markup.Xaml
Imports PrivoNix.Aanmelding
Imports System.Threading

Public Class RelatiesView : Inherits UserControl
    ''' <summary>
    ''' Passed to the search as its row limit; when the result count reaches it, the label asks the
    ''' user to narrow the search instead of showing the count.
    ''' </summary>
    Private Const Maximum As Integer = 200

    Private ReadOnly _diensten As Diensten
    ''' <summary>
    ''' Debounce timer: Herstart restarts it on every change, so typing quickly leads to only one
    ''' search.
    ''' </summary>
    Private ReadOnly _pauze As New DispatcherTimer With {
        .Interval = TimeSpan.FromMilliseconds(250)
    }
    ''' <summary>
    ''' Token source of the most recent search; ZoekAsync stops it before replacing it with a new
    ''' one.
    ''' </summary>
    Private _bezig As CancellationTokenSource

    Sub New()
        ' Without services, the list setup, the initial search and the context menu are skipped,
        ' and BtnNieuw stays hidden.
        Me.New(Nothing)
    End Sub

    Sub New(ByVal diensten As Diensten)
        _diensten = diensten
        ' Loading must come before MaakKolommen and every FindControl call, because those controls
        ' only exist once the XAML is loaded.
        AvaloniaXamlLoader.Load(Me)
        MaakKolommen()
        If _diensten IsNot Nothing Then
            Overzichtschermen.MetLijstEnEigen(CType(Content, Grid),
                New EigenWeergave("Relaties", "relaties", _diensten.Relaties,
                    Sub(id As String) _diensten.Ga(New RelatieFicheView(_diensten, CInt(id), "", "")), ""))
        End If

        AddHandler _pauze.Tick,
            Async Sub(s, e)
                ' Stopping before the await keeps the timer from ticking again while the search
                ' runs; the next input change restarts it.
                _pauze.Stop()
                Await ZoekAsync()
            End Sub
        AddHandler FindControl(Of TextBox)("TxtZoek").TextChanged, Sub(s, e) Herstart()
        AddHandler FindControl(Of ComboBox)("CmbFilter").SelectionChanged, Sub(s, e) Herstart()
        AddHandler FindControl(Of CheckBox)("ChkArchief").IsCheckedChanged, Sub(s, e) Herstart()

        AddHandler AttachedToVisualTree,
            Sub(s, e)
                ' The focus call is posted rather than run inside the attach handler, so it runs
                ' on a later dispatcher pass at Input priority.
                Dispatcher.UIThread.Post(Sub()
                                             FindControl(Of TextBox)("TxtZoek").Focus()
                                         End Sub, DispatcherPriority.Input)
            End Sub

        Dim gridRelaties = FindControl(Of DataGrid)("GridRelaties")
        ' Enter en dubbelklik openen een fiche (zie EnterOpent).
        EnterOpent.Aan(gridRelaties)
        AddHandler gridRelaties.DoubleTapped, Sub(s, e) OpenGekozen()
        ' Extended selection allows Ctrl+click and Shift+click, which the group and km actions
        ' need to receive several rows.
        gridRelaties.SelectionMode = DataGridSelectionMode.Extended
        ' The context menu and the km button appear only with write rights on relations.
        If _diensten IsNot Nothing AndAlso _diensten.Mag(TaltenixMenu.Relaties, Toegang.Schrijven) Then
            Dim menu As New ContextMenu
            Dim groepItem As New MenuItem With {
                .Header = "Aan een groep toevoegen…"
            }
            ' The selection is read and copied into a list at click time, keeping only RelatieKort
            ' rows.
            AddHandler groepItem.Click,
                Async Sub(s, e) Await AanGroepAsync(gridRelaties.SelectedItems.OfType(Of RelatieKort)().ToList())
            menu.Items.Add(groepItem)
            Dim kmItem As New MenuItem With {
                .Header = "Km berekenen…"
            }
            AddHandler kmItem.Click,
                Async Sub(s, e) Await KmAsync(gridRelaties.SelectedItems.OfType(Of RelatieKort)().ToList())
            menu.Items.Add(kmItem)
            gridRelaties.ContextMenu = menu
            With FindControl(Of Button)("BtnKm")
                .IsVisible = True
                AddHandler .Click,
                    Async Sub(s, e) Await KmAsync(gridRelaties.SelectedItems.OfType(Of RelatieKort)().ToList())
            End With
        End If
        ' Enter in het zoekvak opent de gekozen fiche: de gebruiker zoekt en
        ' drukt op enter.
        AddHandler FindControl(Of TextBox)("TxtZoek").KeyDown,
            Sub(s, e)
                ' With no row selected, Enter first selects row 0 and then opens it; on an empty
                ' list nothing is selected and OpenGekozen does nothing. The Down key moves focus
                ' into the grid.
                If e.Key = Key.Enter AndAlso gridRelaties.ItemsSource IsNot Nothing Then
                    If gridRelaties.SelectedItem Is Nothing Then gridRelaties.SelectedIndex = 0
                    OpenGekozen()
                ElseIf e.Key = Key.Down Then
                    If gridRelaties.SelectedItem Is Nothing Then gridRelaties.SelectedIndex = 0
                    gridRelaties.Focus()
                End If
            End Sub
        With FindControl(Of Button)("BtnNieuw")
            ' Needs the add right; ZoekAsync also uses this visibility to decide whether to show
            ' BtnNieuwBtw.
            .IsVisible = _diensten IsNot Nothing AndAlso
                _diensten.Mag(TaltenixMenu.Relaties, Toegang.Toevoegen)
            AddHandler .Click, Sub(s, e) _diensten.Ga(New RelatieFicheView(_diensten, 0, "", ""))
        End With
        Dim nieuwBtw = FindControl(Of Button)("BtnNieuwBtw")
        ' The Tag holds the normalized btw-number that the last ZoekAsync stored.
        AddHandler nieuwBtw.Click,
            Sub(s, e)
                ' Een btw-nummer dat nog niets kent valt zo in: de klant- of
                ' leveranciersfiche opent mee met het ingevulde nummer, waarna
                ' het bedrijf automatisch wordt opgezocht.
                _diensten.Ga(New RelatieFicheView(_diensten, 0, CStr(nieuwBtw.Tag), ""))
            End Sub

        If _diensten IsNot Nothing Then
            ' Posted so the first search runs after construction has finished.
            Dispatcher.UIThread.Post(Async Sub() Await ZoekAsync())
        End If
    End Sub

    Private Sub Herstart()
        ' Stop followed by Start makes the full 250 ms count again from this change.
        _pauze.Stop()
        _pauze.Start()
    End Sub

    Private Sub OpenGekozen()
        Dim relatie = TryCast(FindControl(Of DataGrid)("GridRelaties").SelectedItem,
            RelatieKort)
        ' An Id of 0 is what the new-relation buttons pass, so here the id of an existing row is
        ' passed.
        If relatie IsNot Nothing Then _diensten.Ga(New RelatieFicheView(_diensten, relatie.Id, "", ""))
    End Sub

    Private Sub MaakKolommen()
        With FindControl(Of DataGrid)("GridRelaties")
            .Columns.Add(Kolom.Tekst("Nummer", "Nummer", 100))
            .Columns.Add(Kolom.Lang("Naam", "Naam", 220, Nothing, 2, True))
            .Columns.Add(Kolom.Tekst("Gemeente", "Gemeente", 0, 120))
            .Columns.Add(Kolom.Tekst("Telefoon", "Telefoon", 140))
            .Columns.Add(Kolom.Tekst("E-mail", "Email", 0, 160))
            .Columns.Add(Kolom.Tekst("Btw-nummer", "Btw", 150))
            .Columns.Add(Kolom.Tekst("Soort", "Soort", 0, 120))
        End With
    End Sub

    ' Een gekozen stel relaties verzamelen in een groep.
    Private Async Function AanGroepAsync(relaties As List(Of RelatieKort)) As Task
        ' An empty selection returns before any dialog is shown.
        If relaties.Count = 0 Then Exit Function
        Dim groepen = Await _diensten.RelatieGroepen.GroepenAsync()
        Dim groep As New ComboBox With {
            .ItemsSource = groepen, .HorizontalAlignment = HorizontalAlignment.Stretch,
            .SelectedIndex = If(groepen.Count > 0, 0, -1)
        }
        Dim nieuw As New TextBox With {.Watermark = "… of een nieuwe groep: naam"}
        Dim keuze As New StackPanel With {.Spacing = 8}
        ' The summary names at most four relations, e.g. 6 selected shows "6 relatie(s):", four
        ' names and ", …".
        keuze.Children.Add(
            Kaart.CreateTextBlock(VtF($"{relaties.Count} relatie(s): {String.Join(", ", relaties.Take(4).Select(Function(r) r.Naam))}{If(relaties.Count > 4, ", …", "")}"), "Muted"))
        keuze.Children.Add(groep)
        keuze.Children.Add(nieuw)
        ' Dialoog.ToonAsync returns 1 for the second button, "Toevoegen"; any other result
        ' cancels.
        If Await Dialoog.ToonAsync(Me, "Aan een groep toevoegen", keuze, 480,
            "Annuleren", "Toevoegen") <> 1 Then Exit Function
        Dim fout = ""
        Try
            ' A non-empty trimmed name takes priority: it creates a new group whose id replaces
            ' the combo's id. With no group selected and no name, groepId stays 0 and the method
            ' exits silently.
            Dim groepId = If(TryCast(groep.SelectedItem, RelatieGroep)?.Id, 0), groepnaam = If(nieuw.Text, "").Trim()
            If groepnaam <> "" Then groepId = Await _diensten.RelatieGroepen.BewaarGroepAsync(
                New RelatieGroep() With {.Naam = groepnaam})
            If groepId = 0 Then Exit Function
            Dim aantal = Await _diensten.RelatieGroepen.ToevoegenAsync(
                groepId, relaties.Select(Function(r) r.Id))
            ' ToevoegenAsync returns how many were actually added, e.g. 5 selected and 3 added
            ' gives the suffix "(2 zaten er al in)".
            FindControl(Of TextBlock)("TxtAantal").Text =
                VtF($"{aantal} relatie(s) toegevoegd aan de groep") &
                If(aantal < relaties.Count, VtF($" ({relaties.Count - aantal} zaten er al in)"), "") & "."
        Catch ex As Exception
            ' VB does not allow Await inside a Catch, so the message is kept and the dialog is
            ' shown after the Try.
            fout = ex.Message
        End Try
        If fout <> "" Then Await Dialoog.VraagAsync(Me, "Niet gelukt", fout, "Sluiten")
    End Function

    Private Async Function ZoekAsync() As Task
        ' The previous search is stopped before this search's own source becomes current.
        ZoekVak.StopVorige(_bezig)
        Dim bron As New CancellationTokenSource
        _bezig = bron

        Dim zoekterm = FindControl(Of TextBox)("TxtZoek").Text
        ' SelectedIndex is -1 when nothing is chosen, so it is clamped to 0 before the cast to
        ' RelatieFilter.
        Dim filter = CType(Math.Max(0,
            FindControl(Of ComboBox)("CmbFilter").SelectedIndex), RelatieFilter)
        Dim archief = FindControl(Of CheckBox)("ChkArchief").IsChecked.GetValueOrDefault()
        Dim aantal = FindControl(Of TextBlock)("TxtAantal")

        Try
            Dim lijst As List(Of RelatieKort)
            Dim klok = Stopwatch.StartNew()
            lijst = Await _diensten.Relaties.ZoekAsync(zoekterm, filter, archief, Maximum, bron.Token)
            ' A newer search has taken over, so these results are dropped without touching the
            ' screen.
            If bron.IsCancellationRequested Then Exit Try
            ' Tikt de gebruiker een volledig, geldig btw-nummer, dan wijst ook
            ' de lokale database een eerder beheerd bedrijf met dat nummer al aan.
            Dim btw = RelatieRegels.NormaalBtw(zoekterm)
            ' The btw check needs at least 10 characters, a leading letter and at least 8 digits
            ' after the first two characters. Numbers starting with BE must also pass
            ' GeldigBelgischBtw, so BE followed by 10 digits has the right shape but can still
            ' fail.
            Dim geldig =
                btw.Length >= 10 AndAlso Char.IsLetter(btw(0)) AndAlso
                btw.Skip(2).Count(AddressOf Char.IsDigit) >= 8 AndAlso
                (Not btw.StartsWith("BE") OrElse RelatieRegels.GeldigBelgischBtw(btw))
            If geldig Then
                Dim metBtw = Await _diensten.Relaties.MetBtwAsync(btw)
                If bron.IsCancellationRequested Then Exit Try
                ' Btw matches are appended after the search hits, skipping any Id already in the
                ' list.
                lijst = lijst.Concat(metBtw.Where(Function(x) Not lijst.Any(Function(l) l.Id = x.Id))).ToList()
            End If
            With FindControl(Of Button)("BtnNieuwBtw")
                ' Offered only for a valid number that found nothing, and only to users who may
                ' add relations.
                .IsVisible = geldig AndAlso lijst.Count = 0 AndAlso
                    FindControl(Of Button)("BtnNieuw").IsVisible
                .Content = VtF($"+ Nieuwe relatie met btw-nummer {btw} (gegevens ophalen)")
                .Tag = btw
            End With
            FindControl(Of DataGrid)("GridRelaties").ItemsSource = lijst
            ' The elapsed time includes the btw lookup as well as the main search.
            aantal.Text = If(lijst.Count >= Maximum,
                VtF($"De eerste {Maximum} — verfijn de zoekopdracht"),
                VtF($"{lijst.Count} relaties")) & $" · {klok.ElapsedMilliseconds} ms"
        Catch ex As OperationCanceledException
        Catch ex As Exception
            ' Cancellations are ignored; other errors are shown only while this search is still
            ' the current one.
            If Not bron.IsCancellationRequested Then aantal.Text = Vt("Zoeken mislukt: ") & ex.Message
        End Try
    End Function

    Private Async Function KmAsync(ByVal relaties As List(Of RelatieKort)) As Task
        ' Niets gekozen: dan gaat het om alle klanten, niet om de lijst in beeld.
        Dim nummers As IList(Of Integer) = Nothing
        Dim onderwerp As String = ""
        ' With nothing selected, confirming means all non-archived customers, which is passed on
        ' as Nothing for nummers and an empty onderwerp.
        If relaties.Count = 0 Then
            If Await Dialoog.VraagAsync(Me, "Km berekenen voor alle klanten?",
                "Er is geen relatie gekozen. Kies er eerst in de lijst " &
                    "(Ctrl+klik of Shift+klik), of bereken de km voor alle klanten die " &
                    "niet gearchiveerd zijn. Je ziet ze eerst; bewaard wordt enkel wat " &
                    "je aanvinkt.",
                "Annuleren", "Alle klanten") <> 1 Then Exit Function
        Else
            nummers = relaties.Select(Function(r) r.Id).ToList()
            onderwerp = If(relaties.Count = 1, relaties(0).Naam,
                VtF($"{relaties.Count} gekozen relaties"))
        End If
        ' The ids, or Nothing for all customers, go to AfstandenView together with the subject
        ' text.
        _diensten.Ga(New AfstandenView(_diensten, nummers, onderwerp, Function() Me))
    End Function

End Class
