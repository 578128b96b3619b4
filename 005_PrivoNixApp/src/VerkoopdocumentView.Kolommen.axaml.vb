' Builds the columns of the document's line grid, either in the standard layout or in the user's
' own layout (_mijnWeergave). BouwKolommen turns an ordered list of column keys into DataGrid
' columns through MaakKolom. It places a fixed SleepKolom column in front and a menu/delete column
' at the end, and records each built column's key in _kolomSleutel. In the own layout, the keys,
' order and widths come from _weergave, which Lees parses from stored text, and column reordering
' and resizing are switched on. KoppelLijnweergave connects the grid's pointer, context-menu, edit
' and collection events to this layout and schedules VulLijnInfoAsync.
Imports System.Collections.ObjectModel
Imports System.Collections.Specialized
Imports System.Globalization
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Controls.Primitives
Imports Avalonia.Controls.Templates
Imports Avalonia.Input
Imports Avalonia.Interactivity
Imports Avalonia.Layout
Imports Avalonia.Threading
Imports Avalonia.VisualTree
Imports PrivoNix.Relaties

Partial Public Class VerkoopdocumentView
    Inherits UserControl
    Implements IHerkenbaar

#Region "Kolommen"

    ''' <summary>
    ''' Bouwt de kolom die bij een sleutel hoort; Nothing als de sleutel onbekend is.
    ''' </summary>
    Private Function MaakKolom(ByVal sleutel As String) As DataGridColumn
        ' Keys must match exactly and are case-sensitive. Any key not listed here falls through to
        ' Nothing, and BouwKolommen then skips it without adding a column.
        Select Case sleutel
            Case "code" : Return Kolom.Tekst("Code", "Artikelcode", 150, 0, Nothing)
            Case "omschrijving" : Return Kolom.Bewerkbaar("Omschrijving", "Omschrijving", 0, False, 180)
            Case "aantal" : Return Kolom.Bewerkbaar("Aantal", "Aantal", 80, True, 0)
            Case "eenheid" : Return Kolom.Tekst("Eenh.", "Eenheid", 60, 0, Nothing)
            Case "aanvulling" : Return Kolom.Lang(_bron.AanvullingKolom, "Aanvulling", 200, Nothing, 1, False)
            Case "prijs" : Return Kolom.Bewerkbaar("Prijs", "Prijs", 100, True, 0)
            Case "korting" : Return Kolom.Bewerkbaar("Korting %", "Korting", 82, True, 0)
            Case "btw" : Return BtwKolom()
            Case "totaal" : Return Kolom.Rechts("Totaal", "TotaalTekst", "", 128, False)
            Case "spoor"
                ' Only the "spoor" column is passed through VerkoopTaal.SpoorInTaal before it is
                ' returned; every other case returns the column exactly as the Kolom helpers built
                ' it.
                Dim spoorKolom As DataGridTextColumn = Kolom.Tekst("Van / naar", "Spoor", 200, 0, Nothing)
                VerkoopTaal.SpoorInTaal(spoorKolom)
                Return spoorKolom
            Case "btwtype" : Return BtwTypeKolom()
            Case "kostprijs" : Return Kolom.Rechts("Kostprijs", "KostprijsTekst", "", 100, False)
            Case "marge" : Return Kolom.Rechts("Marge", "MargeTekst", "", 80, False)
            Case "catalogusprijs" : Return Kolom.Rechts("Catalogusprijs", "CatalogusprijsTekst", "", 110, False)
            Case "standaardprijs" : Return Kolom.Rechts("Vóór korting", "StandaardprijsTekst", "", 110, False)
            Case "bijdragen" : Return Kolom.Rechts("Bijdragen", "BijdragenTekst", "", 95, False)
            Case "recupel" : Return Kolom.Rechts("Recupel", "RecupelTekst", "", 85, False)
            Case "auvibel" : Return Kolom.Rechts("Auvibel", "AuvibelTekst", "", 85, False)
            Case "bebat" : Return Kolom.Rechts("Bebat", "BebatTekst", "", 85, False)
            Case "rekening" : Return Kolom.Tekst("Rekening", "RekeningTekst", 100, 0, Nothing)
            Case "fase" : Return Kolom.Tekst("Fase", "FaseTekst", 160, 0, Nothing)
            Case "lot" : Return Kolom.Tekst("Lot", "Lotnummer", 110, 0, Nothing)
            Case "serie" : Return Kolom.Tekst("Serienummer", "Serienummer", 130, 0, Nothing)
            Case "leverancier" : Return Kolom.Tekst("Leverancier", "Leverancier", 180, 0, Nothing)
            Case "groep" : Return Kolom.Tekst("Artikelgroep", "Artikelgroep", 200, 0, Nothing)
        End Select
        Return Nothing
    End Function

    Private Function VerwijderKolom() As DataGridColumn
        Return VerwijderKolomMaken()
    End Function

    ''' <summary>
    ''' Het btw-type van een lijn; zonder eigen type dat van het document.
    ''' </summary>
    Private Function EffectiefBtwType(ByVal r As LijnRij) As Integer
        ' A line whose own type is Nvt inherits the document's type. If _bon is Nothing, the
        ' null-conditional yields Nothing and the fallback 1 is used, so this function always
        ' returns a value.
        If r.BtwType = BtwType.Nvt Then
            Return If(_bon?.BtwType, 1)
        End If
        Return r.BtwType
    End Function

    ''' <summary>
    ''' De omschrijving van een btw-type.
    ''' </summary>
    Private Function BtwTypeNaam(ByVal type As Integer) As String
        ' The text comes from _btwTypen. A type with no matching entry, for example 7, gets the
        ' translated fallback "btw-type 7" instead of an empty tooltip.
        Return If(_btwTypen.FirstOrDefault(Function(k) k.Waarde = type)?.Tekst, VertaalFuncties.VtF($"btw-type {type}"))
    End Function

    Private Function BtwTypeKolom() As DataGridTemplateColumn
        Dim sjabloonKolom As New DataGridTemplateColumn()
        sjabloonKolom.Header = "Btw-type"
        sjabloonKolom.Width = New DataGridLength(170)
        ' The column itself is read-only, so the grid never enters edit mode here; the combo in
        ' each cell writes directly to the row instead.
        sjabloonKolom.IsReadOnly = True
        ' Passing False as the last argument disables control recycling. Each row therefore gets
        ' its own combo, and the closures below keep the LijnRij they captured.
        sjabloonKolom.CellTemplate = New FuncDataTemplate(Of LijnRij)(
            Function(r As LijnRij, ns As INameScope) As Control
                ' Nothing rows, text lines and an empty type list all show a blank cell instead of
                ' an empty combo.
                If r Is Nothing OrElse r.IsTekstlijn OrElse _btwTypen.Count = 0 Then
                    Return New TextBlock()
                End If
                Dim typen As List(Of Keuze) = _btwTypen
                Dim combo As New ComboBox() With {
                    .ItemsSource = typen,
                    .MinWidth = 120,
                    .Padding = New Thickness(6, 2),
                    .VerticalAlignment = VerticalAlignment.Center,
                    .HorizontalAlignment = HorizontalAlignment.Stretch,
                    .IsEnabled = Not r.Lijn.IsDoorgeboekt AndAlso _magBewaren
                }
                Dim verversTip = Sub() ToolTip.SetTip(combo, BtwTypeNaam(EffectiefBtwType(r)))
                ' The initial selection is set before the SelectionChanged handler is attached.
                ' Showing the inherited document type therefore does not write it into r.BtwType.
                combo.SelectedItem = typen.FirstOrDefault(Function(k) k.Waarde = EffectiefBtwType(r))
                verversTip()
                AddHandler combo.SelectionChanged,
                    Sub(s As Object, e As SelectionChangedEventArgs)
                        ' A cleared selection is ignored, so the line keeps its previous type. A
                        ' real choice is stored on the line, after which EffectiefBtwType returns
                        ' it instead of the document's type.
                        Dim gekozen As Keuze = TryCast(combo.SelectedItem, Keuze)
                        If gekozen Is Nothing Then Return
                        r.BtwType = gekozen.Waarde
                        verversTip()
                    End Sub
                Return combo
            End Function, False)
        Return sjabloonKolom
    End Function

    Private Function VerwijderKolomMaken() As DataGridColumn
        Dim knop As New Button() With {
            .Content = "☰",
            .Padding = New Thickness(0),
            .MinWidth = 0,
            .Width = 26,
            .Height = 26,
            .FontSize = 15,
            .HorizontalAlignment = HorizontalAlignment.Left,
            .HorizontalContentAlignment = HorizontalAlignment.Center,
            .VerticalContentAlignment = VerticalAlignment.Center,
            .Margin = New Thickness(-10, 0, 0, 0)
        }
        knop.Classes.Add("Ghost")
        ' The header button turns blue, and its tooltip changes, when the own layout is active, so
        ' users can see which layout they are in.
        If _mijnWeergave Then
            knop.Foreground = Thema.Borstel("#0A72C2")
        End If
        ToolTip.SetTip(knop, If(_mijnWeergave, VertaalFuncties.Vt("Mijn weergave van de lijnen (jouw kolommen, volgorde en breedtes). Klik om te wisselen of de kolommen te kiezen."), VertaalFuncties.Vt("Standaardweergave van de lijnen. Klik voor Mijn weergave: zelf kolommen kiezen, verslepen en breder maken.")))
        AddHandler knop.Click, Sub(s As Object, e As RoutedEventArgs) WeergaveMenu(knop)

        Dim menuKolom As New DataGridTemplateColumn() With {
            .Header = knop,
            .Width = New DataGridLength(44),
            .IsReadOnly = True,
            .CanUserReorder = False,
            .CanUserResize = False
        }
        menuKolom.CellTemplate = New FuncDataTemplate(Of LijnRij)(
            Function(r As LijnRij, ns As INameScope) As Control
                ' The cell shows one of three things: nothing for a Nothing row, a lock icon when
                ' KanVerwijderen is False, and otherwise a delete button bound to that row.
                If r Is Nothing Then
                    Return New TextBlock()
                ElseIf Not r.KanVerwijderen Then
                    Return New ContentControl() With {
                        .Content = Iconen.Maak("slot", 14, "#9AA3AE"),
                        .HorizontalAlignment = HorizontalAlignment.Center,
                        .VerticalAlignment = VerticalAlignment.Center
                    }
                End If
                Dim verwijderKnop As New Button() With {
                    .Content = Iconen.Maak("verwijder", 14, ""),
                    .Padding = New Thickness(8, 4)
                }
                verwijderKnop.Classes.Add("Ghost")
                ToolTip.SetTip(verwijderKnop, "Lijn verwijderen (Delete; met Ctrl+klik of Shift+klik meerdere lijnen tegelijk)")
                AddHandler verwijderKnop.Click,
                    Async Sub(s As Object, e As RoutedEventArgs)
                        Await VerwijderAsync(r)
                    End Sub
                Return verwijderKnop
            End Function, False)
        Return menuKolom
    End Function

    ''' <summary>
    ''' Bouwt de kolommen van de grid volgens de gekozen weergave.
    ''' </summary>
    Private Sub BouwKolommen()
        Dim grid As DataGrid = Me.FindControl(Of DataGrid)("GridLijnen")
        ' _weergaveBouwen stays True while columns are torn down and re-added. The Finally resets
        ' it even if building throws.
        _weergaveBouwen = True
        Try
            ' Pending cell edits are committed before the columns they belong to are removed.
            grid.CommitEdit()
            grid.Columns.Clear()
            ' _kolomSleutel is rebuilt together with the columns, so it never holds entries for
            ' columns that are no longer in the grid.
            _kolomSleutel.Clear()
            Dim sleep As DataGridTemplateColumn = SleepKolom()
            sleep.CanUserReorder = False
            sleep.CanUserResize = False
            grid.Columns.Add(sleep)
            ' The standard layout only keeps the available keys, in StandaardSleutels order. The
            ' own layout takes its order from MijnSleutels.
            For Each sleutel As String In If(_mijnWeergave, MijnSleutels(), StandaardSleutels.Where(Function(x) BeschikbareSleutels().Contains(x)).ToList())
                Dim nieuweKolom As DataGridColumn = MaakKolom(sleutel)
                If nieuweKolom IsNot Nothing Then
                    If _mijnWeergave Then
                        ' A key without a stored entry gives the default tuple, so breedte is 0
                        ' and the column keeps the width the Kolom helper gave it.
                        Dim breedte As Integer = _weergave.Kolommen.FirstOrDefault(Function(k) k.Item1 = sleutel).Item2
                        ' Omschrijving always stretches. A stored 300 becomes its minimum width
                        ' with a star width, so it fills the remaining space. Any other key with a
                        ' stored 120 gets a fixed 120, and its minimum is cleared so the user can
                        ' make it narrower.
                        If breedte > 0 AndAlso sleutel = "omschrijving" Then
                            nieuweKolom.Width = New DataGridLength(1, DataGridLengthUnitType.Star)
                            nieuweKolom.MinWidth = breedte
                        ElseIf breedte > 0 Then
                            nieuweKolom.Width = New DataGridLength(breedte)
                            nieuweKolom.MinWidth = 0
                        End If
                        ' Width changes are only watched in the own layout, because only that
                        ' layout stores widths.
                        AddHandler nieuweKolom.PropertyChanged, AddressOf KolomGewijzigd
                    End If
                    _kolomSleutel(nieuweKolom) = sleutel
                    grid.Columns.Add(nieuweKolom)
                End If
            Next
            grid.Columns.Add(VerwijderKolom())
            ' Users can only drag or resize columns in the own layout; the standard layout stays
            ' fixed.
            grid.CanUserReorderColumns = _mijnWeergave
            grid.CanUserResizeColumns = _mijnWeergave
            ZetKopTip(grid)
        Finally
            _weergaveBouwen = False
        End Try
        ' Widths are only recalculated once the grid is loaded; before that, loading takes care of
        ' layout.
        If grid.IsLoaded Then
            KolomBreedte.Opnieuw(grid)
        End If
        If _mijnWeergave Then
            VulLijnInfoAsync()
        End If
    End Sub

    ''' <summary>
    ''' De eigen kolomsleutels, voor zover nog beschikbaar; anders de standaardweergave. De verplichte sleutels komen er altijd bij.
    ''' </summary>
    Private Function MijnSleutels() As List(Of String)
        Dim beschikbaar = BeschikbareSleutels()
        ' Stored keys that are no longer available are dropped. Duplicates keep only their first
        ' position, so a stored list of prijs, prijs, code becomes prijs, code.
        Dim sleutels As List(Of String) = _weergave.Kolommen.Select(Function(k) k.Item1).Where(Function(x) beschikbaar.Contains(x)).Distinct().ToList()
        ' If nothing usable remains, the own layout starts from the available standard keys.
        If sleutels.Count = 0 Then
            sleutels = StandaardSleutels.Where(Function(x) beschikbaar.Contains(x)).ToList()
        End If
        ' Missing required keys are appended at the end, after the user's own order. They are
        ' added without the availability check used above.
        For Each verplicht As String In VerplichteSleutels
            If Not sleutels.Contains(verplicht) Then
                sleutels.Add(verplicht)
            End If
        Next
        Return sleutels
    End Function

    ''' <summary>
    ''' Koppelt de gebeurtenissen van de lijnengrid aan de weergave.
    ''' </summary>
    Private Sub KoppelLijnweergave()
        Dim grid As DataGrid = Me.FindControl(Of DataGrid)("GridLijnen")
        AddHandler grid.ColumnReordered, Sub(s As Object, e As DataGridColumnEventArgs) VolgordeGewijzigd(grid)
        AddHandler grid.CellEditEnded, Sub(s As Object, e As DataGridCellEditEndedEventArgs) KolomBreedte.Opnieuw(DirectCast(s, DataGrid))
        ' The tunnel route lets KopGedrukt see a press before the header or grid can handle it.
        grid.AddHandler(InputElement.PointerPressedEvent, New EventHandler(Of PointerPressedEventArgs)(AddressOf KopGedrukt), RoutingStrategies.Tunnel, False)
        grid.AddHandler(Control.ContextRequestedEvent, New EventHandler(Of ContextRequestedEventArgs)(
            Sub(s As Object, e As ContextRequestedEventArgs)
                Dim bron As Visual = TryCast(e.Source, Visual)
                ' Right-clicks anywhere inside a column header are marked handled, which
                ' suppresses the context menu there; cells are not affected.
                If bron IsNot Nothing AndAlso bron.GetSelfAndVisualAncestors().OfType(Of DataGridColumnHeader)().Any() Then
                    e.Handled = True
                End If
            End Sub), RoutingStrategies.Tunnel, False)
        grid.AddHandler(InputElement.PointerReleasedEvent, New EventHandler(Of PointerReleasedEventArgs)(
            Sub(s As Object, e As PointerReleasedEventArgs)
                _kopVast = False
            End Sub), RoutingStrategies.Bubble, True)
        grid.AddHandler(InputElement.PointerCaptureLostEvent, New EventHandler(Of PointerCaptureLostEventArgs)(
            Sub(s As Object, e As PointerCaptureLostEventArgs)
                _kopVast = False
            End Sub), RoutingStrategies.Bubble, True)
        AddHandler _lijnen.CollectionChanged,
            Sub(s As Object, e As NotifyCollectionChangedEventArgs)
                If _mijnWeergave AndAlso e.Action = NotifyCollectionChangedAction.Add Then
                    ' New lines are filled at Background priority, after the current batch of UI
                    ' work. Only additions in the own layout trigger this.
                    Dispatcher.UIThread.Post(
                        Async Sub()
                            Await VulLijnInfoAsync()
                        End Sub, DispatcherPriority.Background)
                End If
            End Sub
        ' The first fill happens once services are available. It is posted so it runs after the
        ' current setup code instead of during it.
        If _diensten IsNot Nothing Then
            Dispatcher.UIThread.Post(
                Async Sub()
                    Await VulLijnInfoAsync()
                End Sub)
        End If
    End Sub

    ''' <summary>
    ''' Leest een opgeslagen weergave: veld 1 is "1" als de eigen weergave altijd geldt; veld 2 de kolomcodes, gescheiden door komma's, elk met een optionele breedte achter een dubbele punt.
    ''' </summary>
    Private Shared Function Lees(ByVal tekst As String) As Lijnweergave
        Dim weergave As New Lijnweergave()
        ' Nothing is read as an empty string. It then splits into one part and returns a default
        ' Lijnweergave, as does any text without a "|".
        Dim delen As String() = If(tekst, "").Split("|"c)
        If delen.Length < 2 Then
            Return weergave
        End If
        ' Only the first field matters for AltijdMijn, and only an exact "1" after trimming
        ' counts; any field after the second is ignored.
        weergave.AltijdMijn = delen(0).Trim() = "1"
        ' Codes maps keys to stored codes, so it is inverted here to look up a key from a stored
        ' code.
        Dim sleutelVanCode As Dictionary(Of String, String) = Codes.ToDictionary(Function(x) x.Value, Function(x) x.Key)
        ' Empty entries, for example from a trailing comma, are skipped. With c1 and c2 being
        ' codes in Codes, "1|c1:120,c2" gives AltijdMijn True and the columns (key of c1, 120) and
        ' (key of c2, 0).
        For Each deel As String In delen(1).Split(","c).Select(Function(x) x.Trim()).Where(Function(x) x <> "")
            Dim code As String = deel.Split(":"c)(0)
            Dim sleutel As String = Nothing
            Dim breedte As Integer = 0
            ' Entries with an unknown code are dropped entirely, width included.
            If sleutelVanCode.TryGetValue(code, sleutel) Then
                If deel.Contains(":"c) Then
                    ' A width that cannot be parsed, such as "c1:abc", leaves breedte at 0.
                    ' BouwKolommen then keeps the column's default width.
                    Integer.TryParse(deel.Split(":"c)(1), NumberStyles.Integer, CultureInfo.InvariantCulture, breedte)
                End If
                weergave.Kolommen.Add((sleutel, breedte))
            End If
        Next
        Return weergave
    End Function

#End Region

End Class
