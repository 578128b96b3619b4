' Builds a column's grouping menu, handles the grid's events for a configurable table view and
' loads its rows in the background. Most handlers follow one pattern: change a field of the shared
' setting object _instelling, persist it with Bewaar, then redraw with Toon. Column metadata is
' looked up in _perSleutel by column key, and most key comparisons ignore case. EersteKeerAsync
' lets LaadAsync start only once, and each load keeps its own cancellation source in _bezig so
' that a superseded load drops its results.
Imports System.Threading
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Controls.Primitives
Imports Avalonia.Controls.Documents
Imports Avalonia.Input
Imports Avalonia.Interactivity
Imports Avalonia.Layout
Imports Avalonia.Media
Imports Avalonia.Threading
Imports Avalonia.VisualTree
Imports PrivoNix.Contract
Imports PrivoNix.Data
Imports PrivoNix.Lijsten

Partial Public Class EigenWeergave : Inherits UserControl

    ''' <summary>
    ''' Adds to p the grouping options for column sleutel. isGroep is fixed when the menu is built,
    ''' so the first button acts as a toggle: on the grouped column it clears Groeperen to "", and
    ''' on any other column it replaces the current grouping.
    ''' </summary>
    Private Sub GroepKeuzes(p As StackPanel, sleutel As String, fly As Flyout)
        Dim isGroep = String.Equals(_instelling.Groeperen, sleutel, StringComparison.OrdinalIgnoreCase)
        Dim leeg As New Button With {
            .Content = If(isGroep, "Niet meer groeperen", "Groeperen op deze kolom"),
            .HorizontalAlignment = HorizontalAlignment.Stretch,
            .HorizontalContentAlignment = HorizontalAlignment.Left
        }
        leeg.Classes.Add("Secondary")
        ToolTip.SetTip(leeg, "Per waarde van deze kolom een kopregel met het aantal (en de totalen); klik op de kopregel om de groep dicht of open te doen.")
        AddHandler leeg.Click, Sub(s, e)
                                   _instelling.Groeperen = If(isGroep, "", sleutel)
                                   Bewaar()
                                   Toon()
                                   fly.Hide()
                               End Sub
        p.Children.Add(leeg)

        ' Bij de groepkolom: de start met alle groepen dicht of open.
        If isGroep Then
            ' Only the column currently grouped on gets this start-collapsed option.
            Dim open As New CheckBox With {.Content = "Dichtgeklapt openen", .IsChecked = _instelling.GroepenDicht}
            ToolTip.SetTip(open, "Bij het openen van deze weergave staan alle groepen dicht: meteen de totalen per groep in beeld.")
            AddHandler open.IsCheckedChanged, Sub(s, e)
                                                  ' Comparing the nullable IsChecked with True turns
                                                  ' an indeterminate or Nothing state into False.
                                                  _instelling.GroepenDicht = open.IsChecked = True
                                                  Bewaar()
                                                  Toon()
                                              End Sub
            p.Children.Add(open)
        End If

        ' Een totaal na elke groep.
        If IsSomKolom(sleutel) Then
            Dim som As New CheckBox With {.Content = "Totaal van deze kolom tonen",
                                          .IsChecked = _instelling.Totalen.Contains(sleutel, StringComparer.OrdinalIgnoreCase)}
            ToolTip.SetTip(som, "De som per groep en onderaan, van wat er na de filters zichtbaar is.")
            AddHandler som.IsCheckedChanged, Sub(s, e)
                                                 ' Removes every case-insensitive match before adding
                                                 ' once, so toggling leaves at most one entry for
                                                 ' this key, even if it was stored with different
                                                 ' casing.
                                                 _instelling.Totalen.RemoveAll(Function(k) String.Equals(k, sleutel, StringComparison.OrdinalIgnoreCase))
                                                 If som.IsChecked = True Then _instelling.Totalen.Add(sleutel)
                                                 Bewaar()
                                                 Toon()
                                             End Sub
            p.Children.Add(som)
        End If
        p.Children.Add(New Separator)
    End Sub

    ' Geeft ' · gegroepeerd op …' met het aantal groepen, of leeg zonder groepering.
    Private Function GroepInfo() As String
        ' A negative index means no grouping is active, so no text is added.
        If GroepKolomIndex() < 0 Then Return ""
        ' The count uses a thousands separator, so 1234 groups shows as "1,234" under an English
        ' culture.
        Return VtF($" · gegroepeerd op {Vt(_perSleutel(_instelling.Groeperen).Titel)} ({_aantalGroepen:#,##0} groepen)") _
             & Vt(" · klik op een groep om ze dicht of open te klappen (Ctrl+klik: alle groepen, rechtsklik: meer)")
    End Function

    Private Function IsActiveSetting(x As WeergaveInstelling) As Boolean
        Return x.Naam = _scherm.Actief
    End Function

    ''' <summary>
    ''' Clears both the stored column filters and the free search text before saving and redrawing.
    ''' </summary>
    Private Sub ResetFilters(s As Object, e As RoutedEventArgs)
        _instelling.Filters.Clear()
        _zoek.Text = ""
        Bewaar()
        Toon()
    End Sub

    Private Sub OnSearchTextChanged(s As Object, e As TextChangedEventArgs)
        Toon()
    End Sub

    ''' <summary>
    ''' Marking the event handled stops the grid's own sorting, and SorteerOp does the sorting
    ''' instead. A second click on the sorted column flips Aflopend, while a new column always
    ''' starts ascending (False).
    ''' </summary>
    Private Sub OnColumnSorting(s As Object, e As DataGridColumnEventArgs)
        e.Handled = True
        Dim sleutel = TryCast(e.Column.Tag, String)
        If sleutel IsNot Nothing Then
            SorteerOp(sleutel, If(String.Equals(_instelling.Sorteer, sleutel, StringComparison.OrdinalIgnoreCase), Not _instelling.Aflopend, False))
        End If
    End Sub

    ''' <summary>
    ''' Reordering or resizing columns only schedules a deferred save instead of saving on every
    ''' event.
    ''' </summary>
    Private Sub OnColumnsChanged(s As Object, e As DataGridColumnEventArgs)
        BewaarKolommenLater()
    End Sub

    Private Sub OnOpenSelected(s As Object, e As TappedEventArgs)
        OpenGekozen()
    End Sub

    Private Sub OnSaveTimerElapsed(s As Object, e As EventArgs)
        ' The timer is stopped first so that a burst of column changes leads to a single read and
        ' save.
        _bewaarTimer.Stop()
        LeesKolommenUitTabel()
        Bewaar()
    End Sub

    Private Function GetExtraActions() As IList(Of Lijstactie)
        ' If no ExtraActies delegate is set, or it returns Nothing, an empty list is used.
        Return If(ExtraActies?.Invoke(), New List(Of Lijstactie))
    End Function

    Private Function IsColumnLoaded(k As String) As Boolean
        Return _geladenKolommen.Contains(k, StringComparer.OrdinalIgnoreCase)
    End Function

    Private Function GetColumnKind(k As String) As WeergaveSoort
        Return _perSleutel(k).Soort
    End Function

    Private Function HasColumnDefinition(k As WeergaveKolomKeuze) As Boolean
        Return _perSleutel.ContainsKey(k.Sleutel)
    End Function

    Private Function GetColumnDefinition(k As WeergaveKolomKeuze) As WeergaveKolom
        Return _perSleutel(k.Sleutel)
    End Function

    Private Function IsColumnUnused(kolom As WeergaveKolom) As Boolean
        Return Not _instelling.Kolommen.Any(Function(k) String.Equals(k.Sleutel, kolom.Sleutel, StringComparison.OrdinalIgnoreCase))
    End Function

    Private Function IsSortedColumn(k As WeergaveKolomKeuze) As Boolean
        Return String.Equals(k.Sleutel, _instelling.Sorteer, StringComparison.OrdinalIgnoreCase)
    End Function

    Private Function GetColumnInfo(c As DataGridColumn) As (WeergaveKolom, Integer, Double)
        Return (_perSleutel(CStr(c.Tag)), Index(CStr(c.Tag)), c.ActualWidth)
    End Function

    Private Sub ExpandAllGroups(x As Object, y As RoutedEventArgs)
        AllesKlappen(True)
    End Sub

    Private Sub CollapseAllGroups(x As Object, y As RoutedEventArgs)
        AllesKlappen(False)
    End Sub

    ''' <summary>
    ''' Flips the start-collapsed flag and saves it without calling Toon, so the grid is not redrawn
    ''' here.
    ''' </summary>
    Private Sub ToggleGroupsClosed(x As Object, y As RoutedEventArgs)
        _instelling.GroepenDicht = Not _instelling.GroepenDicht
        Bewaar()
    End Sub

    Private Sub OnGroupRowTapped(s As Object, e As TappedEventArgs)
        Dim bron = TryCast(e.Source, Visual)
        ' Walks up from the tapped visual, itself included, to the enclosing DataGridRow and takes
        ' its data item. Taps outside a group header row are ignored.
        Dim rij = TryCast(bron?.FindAncestorOfType(Of DataGridRow)(True)?.DataContext, WeergaveTabelRij)
        If rij IsNot Nothing AndAlso rij.Soort = GroepsKopRij Then
            ' With Ctrl held, AllesKlappen acts on every group, and the tapped group is not
            ' toggled on its own.
            If e.KeyModifiers.HasFlag(KeyModifiers.Control) Then
                AllesKlappen(IetsOpen())
                Return
            End If
            WisselGroep(rij.Groep)
        End If
    End Sub

    Public Async Function EersteKeerAsync() As Task
        If _geladen Then Return
        ' The flag is set before the await, so a second call during the first load returns at
        ' once.
        _geladen = True
        Await LaadAsync()
    End Function

    ' Laadt de data op de achtergrond en toont de tabel. Zijn de periode en alle kolommen al
    ' geladen, dan worden alleen de kolommen opnieuw gebouwd en getoond.
    Private Async Function LaadAsync() As Task
        Dim sleutels = _instelling.Kolommen.Select(Function(k) k.Sleutel).ToList()
        ' If the period is unchanged and every requested key was already loaded, the columns are
        ' rebuilt from the rows in memory. For example, removing or reordering a column takes this
        ' path, while adding a column that was not loaded forces a new fetch.
        If _geladenPeriode IsNot Nothing AndAlso _geladenPeriode = _instelling.Periode AndAlso sleutels.All(AddressOf IsColumnLoaded) Then
            BouwKolommen()
            Toon()
            Return
        End If
        ' The previous load's source is handed to StopVorige before this load's own source
        ' replaces it.
        ZoekVak.StopVorige(_bezig)
        Dim annuleer As New CancellationTokenSource()
        _bezig = annuleer
        _info.Text = VtF($"{Hoofdletter(Meervoud)} laden…")
        Try
            Dim klok = Stopwatch.StartNew()
            ' The third item of the chosen Periodes entry is a function that computes the start of
            ' the period.
            Dim vanaf = Periodes(PeriodeIndex(_instelling.Periode)).Item3.Invoke()
            Dim data = Await _bron.WeergaveAsync(sleutels, vanaf, Maximum, annuleer.Token)
            ' A load cancelled during the await discards its data, so it cannot overwrite a newer
            ' load's rows.
            If annuleer.IsCancellationRequested Then Return
            _geladenKolommen = data.Kolommen
            _geladenPeriode = _instelling.Periode
            _afgekapt = data.Afgekapt
            ' The kinds follow data.Kolommen, the columns actually returned, so each row value is
            ' converted by the kind at its own position.
            Dim soorten = data.Kolommen.Select(AddressOf GetColumnKind).ToArray()
            Dim rijMaker As New LoadResultContext With {.SoortTypes = soorten}
            _rijen = data.Rijen.Select(AddressOf rijMaker.CreateTableRow).ToList()
            BouwKolommen()
            Toon()
            ' The elapsed time is appended after Toon has run, so it follows whatever text Toon
            ' left.
            _info.Text &= $" · {klok.ElapsedMilliseconds} ms"
        Catch ex As OperationCanceledException
        Catch ex As Exception
            ' A cancelled load stays silent. Other errors are shown only if this load has not been
            ' superseded.
            If Not annuleer.IsCancellationRequested Then
                _info.Text = Vt("Laden lukte niet: ") & ex.Message
            End If
        End Try
    End Function
End Class
