' Shows a searchable list of dossiers and opens the chosen one in a DossierView. Typing in the
' search box or toggling the active-only checkbox restarts a 250 ms timer, so a search runs only
' after the input has been still for that long. ZoekAsync asks _diensten.Dossiers for at most 200
' matches and fills the grid and the count line. _bezig holds the most recent search, so that a
' slower, older search that finishes late does not overwrite newer results.
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Controls.ApplicationLifetimes
Imports Avalonia.Controls.Primitives
Imports Avalonia.Layout
Imports Avalonia.Media
Imports Avalonia.Platform.Storage
Imports Avalonia.Threading
Imports PrivoNix.Aanmelding
Imports PrivoNix.Afdrukken
Imports PrivoNix.Contract
Imports PrivoNix.Data
Imports PrivoNix.Dossiers
Imports PrivoNix.Lijsten
Imports System.Net.Mail
Imports System.Threading

Public Class DossiersView
    Inherits UserControl

    ''' <summary>
    ''' Cap passed to the search. When the result count reaches it, the count line asks the user to
    ''' narrow the query instead of showing a number.
    ''' </summary>
    Private Const Maximum As Integer = 200
    Private ReadOnly _diensten As Diensten
    ''' <summary>
    ''' Debounce timer: each edit restarts it, and the search runs on its first tick.
    ''' </summary>
    Private ReadOnly _pauze As New DispatcherTimer() With {.Interval = TimeSpan.FromMilliseconds(250)}
    ''' <summary>
    ''' Token source of the search currently in flight. ZoekAsync replaces it on every run, so
    ''' earlier runs can detect that they are stale.
    ''' </summary>
    Private _bezig As CancellationTokenSource
    Private ReadOnly _zoek As New TextBox() With {.Watermark = "Zoek op nummer, omschrijving, aanvrager of offertenummer…", .MinHeight = 36, .FontSize = 14}
    Private ReadOnly _actief As New CheckBox() With {.Content = "Enkel actieve", .IsChecked = True, .Margin = New Thickness(12, 0, 0, 0), .VerticalAlignment = VerticalAlignment.Center}
    Private ReadOnly _aantal As New TextBlock() With {.Margin = New Thickness(0, 0, 0, 6)}
    Private ReadOnly _grid As New DataGrid() With {.AutoGenerateColumns = False, .SelectionMode = DataGridSelectionMode.Single, .IsReadOnly = True}

    Public Sub New(ByVal diensten As Diensten)
        MyBase.New()
        _diensten = diensten
        Dim Toevoegen As New Button() With {.Content = "+  Nieuw dossier", .VerticalAlignment = VerticalAlignment.Top}
        Toevoegen.Classes.Add("Primary")
        ' The button is shown only when Mag grants Schrijven access for this right; otherwise no
        ' new dossier can be started from here.
        Toevoegen.IsVisible = _diensten.Mag(69, Toegang.Schrijven)
        AddHandler Toevoegen.Click, (Sub()
                                         ' Passes an empty id instead of the id of a selected row.
                                         _diensten.Ga(New DossierView(_diensten, ""))
                                     End Sub)

        Dim Kop As New StackPanel() With {.Spacing = 4}
        Kop.Children.Add(Kaart.CreateTextBlock("Dossiers", "PageTitle"))
        Dim uitleg = Kaart.CreateTextBlock("Een dossier is de aanvraag boven de offertes: wie vraagt een prijs (de aanvragers), welke offertes, projecten en orderbevestigingen horen erbij. Dubbelklik of Enter opent het dossier.", "PageSubtitle")
        uitleg.TextWrapping = TextWrapping.Wrap
        Kop.Children.Add(uitleg)
        Dim Koptitels As New Grid() With {.ColumnDefinitions = New ColumnDefinitions("*,Auto"), .Margin = New Thickness(0, 0, 0, 14)}
        Koptitels.Children.Add(Kop)
        Grid.SetColumn(Toevoegen, 1)
        Koptitels.Children.Add(Toevoegen)

        Dim Zoekkolom As New Grid() With {.ColumnDefinitions = New ColumnDefinitions("*,Auto"), .Margin = New Thickness(0, 0, 0, 10)}
        Zoekkolom.Children.Add(_zoek)
        Grid.SetColumn(_actief, 1)
        Zoekkolom.Children.Add(_actief)
        _aantal.Classes.Add("Muted")

        _grid.Columns.Add(Kolom.Tekst("Nummer", "Id", 95))
        _grid.Columns.Add(Kolom.Tekst("Datum", "Datum", 112, , "{0:dd/MM/yyyy}"))
        _grid.Columns.Add(Kolom.Lang("Omschrijving", "Omschrijving", 220, , 3))
        _grid.Columns.Add(Kolom.Lang("Aanvragers", "Aanvragers", 180, , 2))
        _grid.Columns.Add(Kolom.Rechts("Offertes", "AantalOffertes", "{0}", 75))
        _grid.Columns.Add(Kolom.Tekst("Project", "Projecten", 110))
        _grid.Columns.Add(Kolom.Tekst("Status", "Status", 150))
        _grid.Columns.Add(Kolom.Tekst("Wie", "Verantwoordelijke", 130))

        Dim Stel As New Grid() With {.RowDefinitions = New RowDefinitions("Auto,Auto,Auto,*")}
        Stel.Children.Add(Koptitels)
        Grid.SetRow(Zoekkolom, 1)
        Stel.Children.Add(Zoekkolom)
        Grid.SetRow(_aantal, 2)
        Stel.Children.Add(_aantal)
        Grid.SetRow(_grid, 3)
        Stel.Children.Add(_grid)
        Overzichtschermen.MetLijstEnEigen(Stel, New EigenWeergave("Dossiers", "dossiers", _diensten.Dossiers, Sub(i) _diensten.Ga(New DossierView(_diensten, i)), ""))
        Content = Stel

        ' The timer is stopped first, so one pause in typing produces one search and not a
        ' repeating one.
        AddHandler _pauze.Tick, Async Sub(s, e)
                                    _pauze.Stop()
                                    Await ZoekAsync()
                                End Sub
        ' Both inputs feed the same debounce, so a checkbox change is also searched 250 ms later.
        AddHandler _zoek.TextChanged, AddressOf Herstart
        AddHandler _actief.IsCheckedChanged, AddressOf Herstart
        EnterOpent.Aan(_grid)
        AddHandler _grid.DoubleTapped, Sub() Open()
        ' The row-to-id function returns Nothing for any row that is not a DossierKort. ZoekAsync
        ' is handed over together with the same open action used elsewhere.
        Lijstacties.KoppelLijstacties(_grid, _diensten, "Dossiers", Function(r) If(TypeOf r Is DossierKort, DirectCast(r, DossierKort).Id.ToString(), Nothing), Sub(i) _diensten.Ga(New DossierView(_diensten, i)), AddressOf ZoekAsync, Nothing)

        ' Posting delays the first search until the constructor has returned and the control is
        ' assembled.
        Dispatcher.UIThread.Post(Async Sub()
                                     Await ZoekAsync()
                                 End Sub)
    End Sub

    ''' <summary>
    ''' Stop followed by Start resets the interval. For example, five keystrokes 100 ms apart
    ''' produce one search, 250 ms after the last keystroke.
    ''' </summary>
    Private Sub Herstart()
        _pauze.Stop()
        _pauze.Start()
    End Sub

    ''' <summary>
    ''' Does nothing when no row is selected or the selection is not a DossierKort.
    ''' </summary>
    Private Sub Open()
        Dim d = TryCast(_grid.SelectedItem, DossierKort)
        If d IsNot Nothing Then _diensten.Ga(New DossierView(_diensten, d.Id))
    End Sub

    Private Async Function ZoekAsync() As Task
        ' The previous source goes to ZoekVak.StopVorige before this run replaces it.
        ZoekVak.StopVorige(_bezig)
        Dim nu As New CancellationTokenSource()
        _bezig = nu
        Try
            Dim gevonden = Await _diensten.Dossiers.ZoekAsync(If(_zoek.Text, ""), _actief.IsChecked.GetValueOrDefault(), Maximum, nu.Token)
            ' A newer search cancelled this one while it was awaiting, so its results are
            ' discarded.
            If nu.IsCancellationRequested Then Return
            _grid.ItemsSource = gevonden
            ' With Maximum 200, a result of 200 rows shows the "first 200, refine" text, and 37
            ' rows shows "37 dossiers". Because the query is capped, a full page is the only sign
            ' that more may exist.
            _aantal.Text = If(gevonden.Count >= Maximum, VertaalFuncties.VtF($"De eerste {Maximum} — verfijn de zoekopdracht"), VertaalFuncties.VtF($"{gevonden.Count} dossiers"))
        Catch ex As OperationCanceledException
        Catch ex As Exception
            ' Errors are reported only if this run is still the current one, so a superseded
            ' search cannot overwrite the status text.
            If Not nu.IsCancellationRequested Then _aantal.Text = VertaalFuncties.Vt("Zoeken mislukt: ") & ex.Message
        End Try
    End Function
End Class
