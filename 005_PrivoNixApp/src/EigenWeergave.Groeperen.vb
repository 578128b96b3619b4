Imports System.IO
Imports System.Text.Json
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Input
Imports Avalonia.Layout
Imports Avalonia.Media
Imports PrivoNix.Lijsten

Partial Public Class EigenWeergave
    Inherits UserControl

    ''' <summary>
    ''' Tooltip for group header rows only; OpmaakRij clears it from every other row.
    ''' </summary>
    Private Const KopUitleg As String =
        "Klik: deze groep dicht- of openklappen · Ctrl+klik: alle groepen · Rechtsklik: meer"

    ''' <summary>
    ''' Builds an unsaved setting with the default period and one column choice, without a width,
    ''' for each column in _alle marked Standaard, in _alle order.
    ''' </summary>
    Private Function Standaard(naam As String) As WeergaveInstelling
        Return New WeergaveInstelling With {
            .Naam = naam,
            .Periode = _standaardPeriode,
            .Kolommen = _alle.Where(Function(k) k.Standaard).Select(Function(k) New WeergaveKolomKeuze With {
                .Sleutel = k.Sleutel}).ToList()}
    End Function

    ''' <summary>
    ''' Repairs a loaded setting in place so later code can rely on it: no null lists, only known
    ''' column and filter keys, a known period, and valid grouping and totals.
    ''' </summary>
    Private Sub Opschonen(w As WeergaveInstelling)

        w.Kolommen = If(w.Kolommen, New List(Of WeergaveKolomKeuze)()).
            Where(Function(k) k IsNot Nothing AndAlso _perSleutel.ContainsKey(k.Sleutel)).
            ToList()
        ' If every saved column was dropped, the default columns return, so a view never has zero
        ' columns.
        If w.Kolommen.Count = 0 Then w.Kolommen = Standaard(w.Naam).Kolommen

        ' The rebuilt dictionary compares keys ignoring case, whatever the deserialized one did;
        ' Kop and Gefilterd look filters up by column key.
        Dim filters As New Dictionary(Of String, List(Of String))(StringComparer.OrdinalIgnoreCase)
        For Each kv In If(w.Filters, New Dictionary(Of String, List(Of String))())
            If kv.Value IsNot Nothing AndAlso _perSleutel.ContainsKey(kv.Key) Then filters(kv.Key) = kv.Value
        Next
        w.Filters = filters

        If w.Periode Is Nothing OrElse Not Periodes.Any(Function(x) x.Item1 = w.Periode) Then _
            w.Periode = _standaardPeriode

        ' Besides checking grouping and totals, this resets the collapsed groups and re-arms
        ' collapse-on-open.
        OpschonenGroepen(w)
    End Sub

    Private Sub VulKeuze()
        _vullen = True
        _keuze.ItemsSource = _scherm.Weergaven.Select(Function(x) x.Naam).ToList()
        ' The selected index is the position of _instelling in Weergaven, or -1 when it is not in
        ' that list.
        _keuze.SelectedIndex = _scherm.Weergaven.IndexOf(_instelling)
        _vullen = False
    End Sub

    Friend Shared Function PeriodeIndex(code As String) As Integer
        Dim i = Array.FindIndex(Periodes, Function(x) x.Item1 = code)
        ' An unknown code or Nothing falls back to index 2.
        Return If(i < 0, 2, i)
    End Function

    ''' <summary>
    ''' A missing file or a JSON null gives an empty dictionary; a read or parse error gives
    ''' Nothing.
    ''' </summary>
    Private Shared Function AlleSchermen() As Dictionary(Of String, WeergaveScherm)

        Try
            Dim p = Instellingen.ProfielBestand("weergaven")
            If File.Exists(p) Then
                Return If(JsonSerializer.Deserialize(Of Dictionary(Of String, WeergaveScherm))(
                    File.ReadAllText(p)),
                    New Dictionary(Of String, WeergaveScherm)())
            End If
        Catch
            ' Nothing makes Bewaar and ZetActief skip writing, leaving the unreadable file
            ' untouched, while LeesScherm treats it as empty.
            Return Nothing
        End Try

        Return New Dictionary(Of String, WeergaveScherm)()
    End Function

    Public ReadOnly Property SchermSleutel As String
        Get
            Return _sleutel
        End Get
    End Property

    Public ReadOnly Property WeergaveNaam As String
        Get
            Return If(_instelling?.Naam, "")
        End Get
    End Property

    ''' <summary>
    ''' Marks a view active directly in the file, without an instance. It returns False only when
    ''' the screen has no view of that name; a skipped or failed write still returns True.
    ''' </summary>
    Public Shared Function ZetActief(sleutel As String, naam As String) As Boolean
        Dim scherm = LeesScherm(sleutel)
        If Not scherm.Weergaven.Any(Function(w) w.Naam = naam) Then Return False

        scherm.Actief = naam
        Try
            Dim alle = AlleSchermen()
            If alle Is Nothing Then Exit Try
            alle(sleutel) = scherm
            Dim p = Instellingen.ProfielBestand("weergaven")
            Directory.CreateDirectory(Path.GetDirectoryName(p))
            ' The whole dictionary is written back, so the entries of other screens are kept.
            File.WriteAllText(p, JsonSerializer.Serialize(alle, New JsonSerializerOptions With {.WriteIndented = True}))
        Catch
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Never returns Nothing: a missing or null entry becomes a new screen, Weergaven is never
    ''' null, and nameless views are removed so name lookups cannot hit them.
    ''' </summary>
    Private Shared Function LeesScherm(sleutel As String) As WeergaveScherm
        Dim scherm As WeergaveScherm = Nothing
        If Not If(AlleSchermen(), New Dictionary(Of String, WeergaveScherm)()).TryGetValue(sleutel, scherm) OrElse scherm Is Nothing Then scherm = New WeergaveScherm()
        If scherm.Weergaven Is Nothing Then scherm.Weergaven = New List(Of WeergaveInstelling)()
        scherm.Weergaven.RemoveAll(Function(w) w Is Nothing OrElse String.IsNullOrWhiteSpace(w.Naam))
        Return scherm
    End Function

    ''' <summary>
    ''' Re-reads all screens, replaces only this screen's entry and writes everything back. Errors
    ''' are swallowed, so a failed save leaves the in-memory setting changed but not stored.
    ''' </summary>
    Private Sub Bewaar()

        Try
            Dim alle = AlleSchermen()
            If alle Is Nothing Then Exit Sub
            alle(_sleutel) = _scherm
            Dim p = Instellingen.ProfielBestand("weergaven")
            Directory.CreateDirectory(Path.GetDirectoryName(p))
            File.WriteAllText(p, JsonSerializer.Serialize(alle, New JsonSerializerOptions With {.WriteIndented = True}))
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Collapsing adds every shown group to _dicht; opening clears it. GroepenDicht is stored only
    ''' when it changes, and Toon then rebuilds the rows.
    ''' </summary>
    Private Sub AllesKlappen(dicht As Boolean)
        _dicht.Clear()
        If dicht Then
            For Each g In HuidigeGroepen()
                _dicht.Add(g)
            Next
        End If

        If _instelling.GroepenDicht <> dicht Then
            _instelling.GroepenDicht = dicht
            Bewaar()
        End If

        Toon()
    End Sub

    ''' <summary>
    ''' While any group is open, the all-groups button collapses all; otherwise it opens all.
    ''' Without a group column the list is empty and the result is False.
    ''' </summary>
    Private Function IetsOpen() As Boolean
        Return HuidigeGroepen().Any(Function(g) Not _dicht.Contains(g))
    End Function

    Private Sub KoppelGroeperen(scherm As Grid)
        With _allesKnop
            .Classes.Add("Ghost")
            .HorizontalAlignment = HorizontalAlignment.Right
            .VerticalAlignment = VerticalAlignment.Top
            .Padding = New Thickness(8, 0)
            .Margin = New Thickness(0, -4, 0, 4)
            ToolTip.SetTip(_allesKnop, "Alle groepen dicht- of openklappen (ook: Ctrl+klik op een kopregel). " _
                & "De weergave onthoudt het: dichtgeklapt opent ze voortaan zo, met de " _
                & "totalen per groep meteen in beeld. Eén groep: klik op haar kopregel.")
            Grid.SetRow(_allesKnop, 1)
            scherm.Children.Add(Ouder.Los(_allesKnop))

            AddHandler .Click, Sub() AllesKlappen(IetsOpen())
        End With

        ' An existing context menu is reused so its other items stay; the builder only adds and
        ' removes its own tagged items on each opening.
        If _grid.ContextMenu Is Nothing Then _grid.ContextMenu = New ContextMenu()
        Dim kopMenu As ContextMenu = _grid.ContextMenu
        AddHandler kopMenu.Opening, AddressOf New GroupMenuBuilder(Nothing) With {.TargetMenu = kopMenu, .View = Me}.OnContextMenuOpening

        ' OpmaakRij also clears values, because a row container can be reused for another kind of
        ' row.
        AddHandler _grid.LoadingRow, Sub(s, e) OpmaakRij(e.Row)
        AddHandler _grid.Tapped, AddressOf OnGroupRowTapped
        ' Keys act only on a selected group header: Space toggles, Left only collapses an open
        ' group, Right only opens a collapsed one; other keys pass on.
        AddHandler _grid.KeyDown, Sub(s, e)
                                      Dim r = TryCast(_grid.SelectedItem, WeergaveTabelRij)
                                      If r Is Nothing OrElse r.Soort <> GroepsKopRij Then Return
                                      Select Case e.Key
                                          Case Key.Space
                                              WisselGroep(r.Groep)
                                              e.Handled = True
                                          Case Key.Left
                                              If Not _dicht.Contains(r.Groep) Then
                                                  WisselGroep(r.Groep)
                                                  e.Handled = True
                                              End If
                                          Case Key.Right
                                              If _dicht.Contains(r.Groep) Then
                                                  WisselGroep(r.Groep)
                                                  e.Handled = True
                                              End If
                                      End Select
                                  End Sub
    End Sub

    Private Shared Sub OpmaakRij(rij As DataGridRow)
        Dim r = TryCast(rij.DataContext, WeergaveTabelRij)
        If r IsNot Nothing AndAlso r.Soort <> GewoneRij Then
            rij.FontWeight = FontWeight.SemiBold
            ' Bound to the Hover resource rather than set once, so a theme change is followed.
            rij.Bind(BackgroundProperty, rij.GetResourceObservable("Hover"))
            If r.Soort = GroepsKopRij Then
                ToolTip.SetTip(rij, KopUitleg)
                rij.Cursor = New Cursor(StandardCursorType.Hand)
            Else
                rij.ClearValue(ToolTip.TipProperty)
                rij.ClearValue(InputElement.CursorProperty)
            End If
        Else
            rij.ClearValue(FontWeightProperty)
            rij.ClearValue(BackgroundProperty)
            rij.ClearValue(ToolTip.TipProperty)
            rij.ClearValue(InputElement.CursorProperty)
        End If
    End Sub

    ''' <summary>
    ''' Only known columns of kind Aantal or Bedrag can hold totals; an unknown key gives False.
    ''' </summary>
    Private Function IsSomKolom(sleutel As String) As Boolean
        Dim k As WeergaveKolom = Nothing
        Return _perSleutel.TryGetValue(sleutel, k) AndAlso
            (k.Soort = WeergaveSoort.Aantal OrElse k.Soort = WeergaveSoort.Bedrag)
    End Function

    Private Sub OpschonenGroepen(w As WeergaveInstelling)

        ' A null group key, or one without a column definition, turns grouping off.
        If w.Groeperen Is Nothing OrElse (w.Groeperen <> "" AndAlso Not _perSleutel.ContainsKey(w.Groeperen)) Then
            w.Groeperen = ""
        End If

        w.Totalen = If(w.Totalen, New List(Of String)()).
            Where(Function(k) k IsNot Nothing AndAlso IsSomKolom(k)).
            Distinct(StringComparer.OrdinalIgnoreCase).
            ToList()
        ' With _dicht empty and _startDicht copied from GroepenDicht, the next MetGroepen
        ' collapses all groups once.
        _dicht.Clear()
        _startDicht = w.GroepenDicht
    End Sub

    Private Function GroepKolomIndex() As Integer
        ' A group key not among the chosen columns gives -1, so hiding the group column turns
        ' grouping off while the key stays stored.
        If String.IsNullOrEmpty(_instelling.Groeperen) OrElse
            Not _instelling.Kolommen.Any(Function(k) String.Equals(k.Sleutel, _instelling.Groeperen, StringComparison.OrdinalIgnoreCase)) Then _
            Return -1
        Return Index(_instelling.Groeperen)
    End Function

    Private Function HuidigeGroepen() As List(Of String)
        Dim groepKolom = GroepKolomIndex()
        If groepKolom < 0 Then Return New List(Of String)()
        ' Uses _getoond, the filtered and sorted rows from Toon, so only groups passing the
        ' filters appear, in order of first appearance.
        Return _getoond.Select(Function(r) GroepWaarde(r, groepKolom)).
            Distinct(StringComparer.OrdinalIgnoreCase).
            ToList()
    End Function

    Private Shared Function GroepWaarde(r As WeergaveTabelRij, groepKolom As Integer) As String
        ' Empty texts map to Leeg, so all empty values form one group with a fixed key.
        Return If(r.Teksten(groepKolom) <> "", r.Teksten(groepKolom), Leeg)
    End Function

    Private Sub WisselGroep(groep As String)
        ' Remove returns False for an open group, which is then added, so one call flips the
        ' state.
        If Not _dicht.Remove(groep) Then _dicht.Add(groep)
        Toon()

        ' Toon replaced the items, so the group's new header row is looked up, selected and
        ' scrolled into view for further keyboard toggling.
        Dim kop = TryCast(_grid.ItemsSource, IList(Of WeergaveTabelRij))?.
            FirstOrDefault(Function(r) r.Soort = GroepsKopRij AndAlso r.Groep = groep)
        If kop Is Nothing Then Return
        _grid.SelectedItem = kop
        _grid.ScrollIntoView(kop, Nothing)
    End Sub

    ''' <summary>
    ''' With a group column, each group gets a header row followed by its rows unless collapsed;
    ''' with totals, a grand total row ends the list.
    ''' </summary>
    Private Function MetGroepen(lijst As List(Of WeergaveTabelRij)) As List(Of WeergaveTabelRij)

        _aantalGroepen = 0
        Dim groepKolom = GroepKolomIndex()
        Dim volgorde = _instelling.Kolommen.Select(Function(k) k.Sleutel).ToList()
        Dim totalenIdx As List(Of (Index As Integer, Soort As WeergaveSoort)) = _instelling.Totalen.
            Where(Function(k) volgorde.Contains(k)).
            Select(Function(k) (Index:=Index(k), Soort:=_perSleutel(k).Soort)).
            Where(Function(x) x.Index >= 0).
            ToList()
        _allesKnop.IsVisible = groepKolom >= 0

        ' Without grouping or totals the input list comes back unchanged.
        If groepKolom < 0 AndAlso totalenIdx.Count = 0 Then Return lijst
        Dim totalenSet = totalenIdx.Select(Function(x) x.Index).ToHashSet()
        Dim zichtbaar = volgorde.Select(Function(k) Index(k)).
            Where(Function(i) i >= 0 AndAlso Not totalenSet.Contains(i)).
            ToList()
        ' The label goes to the first chosen non-total column other than the group column, else
        ' the first such column. Example: chosen indexes 3, 5, 7 with group 3 and total 7 give 5;
        ' chosen 3 and 7 give 3.
        Dim labelKolom = zichtbaar.FirstOrDefault(Function(i) i <> groepKolom, If(zichtbaar.Count > 0, zichtbaar(0), -1))
        If labelKolom < 0 Then
            labelKolom = volgorde.Select(Function(k) Index(k)).FirstOrDefault(Function(i) i >= 0, 0)
        End If
        ' Summary rows are as wide as the loaded columns, so their indexes line up with the data
        ' rows.
        Dim kolomAantal = _geladenKolommen.Count
        Dim totaal = Function(niveau As Integer, groep As String, tekst As String,
                              bronnen As IEnumerable(Of WeergaveTabelRij)) As WeergaveTabelRij

                         Dim t As Decimal? = Nothing
                         Dim teksten As New List(Of String)()
                         For i = 0 To kolomAantal - 1
                             If totalenSet.Contains(i) Then
                                 teksten.Add(Nothing)
                             Else
                                 teksten.Add("")
                             End If
                         Next
                         If labelKolom < teksten.Count Then teksten(labelKolom) = tekst
                         For Each si In totalenIdx
                             teksten(si.Index) = WeergaveTotaal.Bereken(bronnen.Select(Function(r) r.Waarden(si.Index)), si.Soort)
                         Next

                         ' An empty Sleutel stops OpenGekozen from opening summary rows.
                         Dim rij As New WeergaveTabelRij() With {
                              .Sleutel = "",
                              .Soort = niveau,
                              .Groep = groep,
                              .Teksten = teksten.ToArray()
                          }
                         ' Raw sums sit only in total columns and Nothing elsewhere, so the Excel
                         ' export fills only their totals.
                         rij.Waarden = Enumerable.Range(0, kolomAantal).Select(Function(i) If(totalenSet.Contains(i), CObj(WeergaveTotaal.Som(bronnen.Select(Function(r) r.Waarden(i)))), Nothing)).ToArray()
                         Return rij
                     End Function

        Dim resultaat As New List(Of WeergaveTabelRij)()

        If groepKolom >= 0 Then
            Dim groepen = lijst.GroupBy(Function(r) GroepWaarde(r, groepKolom), StringComparer.OrdinalIgnoreCase).ToList()
            ' Groups run descending only when the list is sorted descending on the group column
            ' itself; otherwise ascending by key, ordinal and ignoring case.
            Dim aflopend = _instelling.Aflopend AndAlso String.Equals(_instelling.Sorteer, _instelling.Groeperen, StringComparison.OrdinalIgnoreCase)
            groepen.Sort(Function(a, b) If(aflopend,
                                          String.Compare(b.Key, a.Key, StringComparison.OrdinalIgnoreCase),
                                          String.Compare(a.Key, b.Key, StringComparison.OrdinalIgnoreCase)))
            _aantalGroepen = groepen.Count

            ' _startDicht applies once, at the first build with groups, then clears so groups
            ' opened later stay open.
            If _startDicht AndAlso groepen.Count > 0 Then
                For Each g In groepen
                    _dicht.Add(g.Key)
                Next
                _startDicht = False
            End If

            For Each groepering In groepen
                Dim dicht = _dicht.Contains(groepering.Key)
                ' Only the shown name is translated; Groep keeps the raw key so it matches _dicht.
                Dim naam = If(groepering.Key = Leeg, Vt(Leeg), groepering.Key)
                ' A collapsed header still totals all its rows. Example: a collapsed group Gent of
                ' 1234 rows reads ▸  Gent  (1,234) under a culture with comma grouping.
                resultaat.Add(totaal.Invoke(GroepsKopRij, groepering.Key,
                                String.Format("{0}  {1}  ({2:#,##0})",
                                              If(dicht, "▸", "▾"), naam, groepering.Count()),
                                groepering))

                If Not dicht Then resultaat.AddRange(groepering)
            Next

            _allesKnop.Content = If(groepen.Any(Function(g) Not _dicht.Contains(g.Key)),
                                    Vt("Alles dichtklappen"), Vt("Alles openklappen"))
        Else
            resultaat.AddRange(lijst)
        End If

        ' The grand total covers every filtered row, including rows hidden in collapsed groups.
        If totalenIdx.Count > 0 _
            Then resultaat.Add(totaal.Invoke(TotaalRij, "", VtF($"Totaal ({lijst.Count:#,##0})"), lijst))
        Return resultaat
    End Function

End Class
