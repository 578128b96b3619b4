Imports Avalonia.Controls
Imports Avalonia.Controls.Primitives
Imports Avalonia.Data
Imports Avalonia.Interactivity
Imports Avalonia.VisualTree

''' <summary>Tabel (<see cref="DataGrid"/>) naar binnen Excel sturen, als export.</summary>
Public Module TabelExport

    ''' <summary>Herkenning van het contextmenu-item.</summary>
    Private Const Merk As String = "TabelExport"

    ''' <summary>Menukeuze aan elke <see cref="DataGrid"/> hangen.</summary>
    Public Sub Koppel()
        ' The handler runs for every DataGrid each time its template is applied, so one grid
        ' can reach VoegMenuToe more than once.
        TemplatedControl.TemplateAppliedEvent.AddClassHandler(Of DataGrid)(Sub(g, e) VoegMenuToe(g), RoutingStrategies.Direct Or RoutingStrategies.Bubble, False)
    End Sub

    Private Sub VoegMenuToe(g As DataGrid)

        ' A menu filled through ItemsSource does not accept items added to Items, so such
        ' grids get no export choice.
        If g.ContextMenu IsNot Nothing AndAlso g.ContextMenu.ItemsSource IsNot Nothing Then Exit Sub
        ' The Tag marks the added item, so a grid whose template is applied again does not get
        ' a second export choice.
        If g.ContextMenu IsNot Nothing AndAlso g.ContextMenu.Items.OfType(Of MenuItem).Any(Function(i) Equals(i.Tag, Merk)) Then Exit Sub

        Dim item As New MenuItem With {.Header = "Naar Excel", .Tag = Merk}
        AddHandler item.Click, Async Sub(s, e)
                                   Await ExporteerAsync(g)
                               End Sub
        If g.ContextMenu Is Nothing Then
            g.ContextMenu = New ContextMenu
        ElseIf g.ContextMenu.Items.Count > 0 Then
            ' A separator is added only when the menu already has items of its own.
            g.ContextMenu.Items.Add(New Separator)
        End If
        g.ContextMenu.Items.Add(item)

        AddHandler g.ContextMenu.Opening, Sub(s, e)
                                              ' This is re-read on every opening. Only more than
                                              ' one selected row counts as a selection, matching
                                              ' GekozenRijen.
                                              Dim n = If(g.SelectedItems?.Count, 0)
                                              item.Header = If(n > 1, VtF($"Naar Excel ({n} gekozen rijen)"), VtF($"Naar Excel ({Aantal(g)} rijen)"))
                                          End Sub

    End Sub

    ''' <summary>Rijen van grid <paramref name="g"/> binnen Excel sturen.</summary>
    ''' <param name="g">Tabel.</param>
    ''' <param name="rijen">Andere bron van rijen, standaard de gekozen rijen.</param>
    ''' <param name="titel">Andere titel, oorspronkelijk de titel van de pagina.</param>
    Public Async Function ExporteerAsync(g As DataGrid, Optional rijen As IEnumerable = Nothing, Optional titel As String = Nothing) As Threading.Tasks.Task

        ' Rows and title are read here, on the UI thread, before any await.
        Dim basis As New With {
            .Rijen = If(rijen?.Cast(Of Object).ToList, GekozenRijen(g)),
            .Titel = If(titel, Paginatitel(g))
        }

        ' Bewaren en openen.
        Dim fout = ""
        Try
            ' Columns are read from the grid before Task.Run, because only the file writing
            ' runs in the background.
            Dim kolommen = LeesKolommen(g)
            Dim bestand = Await Task.Run(Function() Schrijf(kolommen, basis.Rijen, basis.Titel))
            ' UseShellExecute lets the system open the .xlsx with its associated application
            ' instead of trying to run it as a program.
            Process.Start(New ProcessStartInfo(bestand) With {.UseShellExecute = True})
        Catch ex As Exception
            fout = ex.Message
        End Try

        ' Melding aan gebruiker
        If fout <> "" Then
            Await Dialoog.VraagAsync(g, "Naar Excel lukte niet", fout, {"Sluiten"})
        End If

    End Function

    ''' <summary>Informatie over <see cref="DataGridColumn"/> bijhouden.
    '''  Ook een kolom overslaan als de kopcel "" is.</summary>
    Private Class Kol
        ''' <summary>Kopcel, mogelijk <c>Vt</c>.</summary>
        Public Kop As String = ""
        ''' <summary>Breedte in tekens.</summary>
        Public Breedte As Double
        ''' <summary>Verwerven waarde uit een rij.</summary>
        Public Waarde As Func(Of Object, Object)
    End Class

    ''' <param name="g">Tabel.</param>
    Private Function Aantal(g As DataGrid) As Integer
        Dim c = TryCast(g.ItemsSource, ICollection)
        If c Is Nothing Then
            Dim e = g.ItemsSource
            If e Is Nothing Then Return 0
            Return e.Cast(Of Object).Count
        End If
        Return c.Count
    End Function

    ''' <summary>Vinden gekozen rijen van grid.</summary>
    ''' <param name="g">Tabel.</param>
    Private Function GekozenRijen(g As DataGrid) As List(Of Object)
        Dim gekozen = g.SelectedItems?.Cast(Of Object).ToList
        If gekozen Is Nothing Then gekozen = New List(Of Object)
        ' With two or more rows selected, only those rows are exported, in display order. With
        ' one row or none selected, all shown rows are exported.
        Return If(gekozen.Count > 1, Getoond(g).Where(Function(r) gekozen.Contains(r)).ToList, Getoond(g))
    End Function

    ''' <param name="g">Tabel.</param>
    Private Function Getoond(g As DataGrid) As List(Of Object)
        ' The collection view carries the grid's current sorting and filtering. The raw
        ' ItemsSource is used only when there is no view.
        Dim weergave = g.CollectionView
        If weergave IsNot Nothing Then Return weergave.Cast(Of Object).ToList
        Dim e = g.ItemsSource
        Return If(e?.Cast(Of Object).ToList, New List(Of Object))
    End Function

    ''' <summary>Titel van de pagina rond de tabel.</summary>
    ''' <param name="g">Tabel.</param>
    Private Function Paginatitel(g As DataGrid) As String

        For Each v In g.GetVisualAncestors.OfType(Of UserControl)
            ' The nearest UserControl wins: its first TextBlock with class PageTitle and
            ' non-blank text.
            Dim t = v.GetVisualDescendants.OfType(Of TextBlock).FirstOrDefault(Function(x) x.Classes.Contains("PageTitle") AndAlso Not String.IsNullOrWhiteSpace(x.Text))
            If t IsNot Nothing Then Return t.Text
        Next

        Return "Export"

    End Function

    ''' <summary>Kopcel en waarde per iedere kolom van grid.</summary>
    ''' <param name="g">Tabel.</param>
    Private Function LeesKolommen(g As DataGrid) As List(Of Kol)

        LeesKolommen = New List(Of Kol)

        ' Langs kolommen en plaatsen waarde.
        For Each dgKolom As DataGridColumn In g.Columns.Where(Function(x) x.IsVisible).OrderBy(Function(x) x.DisplayIndex)

            Dim kop = If(TryCast(dgKolom.Header, String), Convert.ToString(dgKolom.Header))
            ' Columns with a blank header are always left out of the export.
            If String.IsNullOrWhiteSpace(kop) Then Continue For

            Dim pad As String = Nothing
            If TypeOf dgKolom Is DataGridBoundColumn Then pad = TryCast(DirectCast(dgKolom, DataGridBoundColumn).Binding, Binding)?.Path
            ' The value comes from the binding path, then from SortMemberPath, then from
            ' Meting.Tekst. A column with none of these is skipped.
            If String.IsNullOrEmpty(pad) Then pad = dgKolom.SortMemberPath
            Dim meting = TryCast(dgKolom.Tag, Kolom.Meting)

            Dim waarde As Func(Of Object, Object)
            If Not String.IsNullOrEmpty(pad) Then
                waarde = Function(r) Lees(r, pad)
            ElseIf meting?.Tekst Is Nothing Then
                Continue For
            Else
                waarde = Function(r) meting.Tekst.Invoke(r)
            End If

            ' Pixels become characters at 7.5 per character, clamped to 8..60. For example,
            ' 150 px gives 20, 30 px gives 8, and 600 px gives 60.
            LeesKolommen.Add(New Kol With {.Kop = Vt(kop), .Breedte = Math.Min(60, Math.Max(8, dgKolom.ActualWidth / 7.5)), .Waarde = waarde})

        Next

    End Function

    ''' <summary>Waarde voor stringpad <paramref name="pad"/> in rij <paramref name="rij"/>.</summary>
    Private Function Lees(rij As Object, pad As String) As Object

        Dim huidig = rij
        ' Each dotted segment is looked up on the runtime type. A null step or a missing
        ' property gives an empty value instead of an error.
        For Each descriptor In pad.Split("."c)
            If huidig Is Nothing Then Return Nothing
            ' A segment such as Teksten[2] reads that element of the list.
            Dim deel = descriptor.TrimEnd("]"c).Split("["c)
            Dim info = huidig.GetType.GetProperty(deel(0))
            If info Is Nothing Then Return Nothing
            huidig = info.GetValue(huidig)
            If deel.Length > 1 Then huidig = TryCast(huidig, IList)?(CInt(deel(1)))
        Next

        ' True becomes "ja" and false becomes an empty cell.
        If TypeOf huidig Is Boolean Then Return If(CBool(huidig), "ja", "")
        ' Offsets are written as the user's local clock time.
        If TypeOf huidig Is DateTimeOffset Then Return CType(huidig, DateTimeOffset).LocalDateTime
        Return huidig

    End Function

    ''' <summary>Bestand met export van gegevens vullen en maken.</summary>
    ''' <param name="kolommen">Kolommen van de export.</param>
    ''' <param name="rijen">Te exporteren gegevens.</param>
    ''' <param name="titel">Titel van export.</param>
    ''' <returns>Bestandspad.</returns>
    Private Function Schrijf(kolommen As List(Of Kol), rijen As List(Of Object), titel As String) As String

        ' Bestand voorberieden.
        Dim bestand As New ExcelBestand
        Dim blad = bestand.NieuwBlad(titel)
        ' The first sheet row holds the column headers.
        blad.Rijen.Add(kolommen.Select(Function(k) DirectCast(k.Kop, Object)).ToArray)
        ' Plaatsen rijen.
        For Each rij In rijen
            blad.Rijen.Add(kolommen.Select(Function(k)
                                               Try
                                                   ' A failing getter leaves that one cell empty
                                                   ' instead of stopping the whole export.
                                                   Return k.Waarde(rij)
                                               Catch
                                                   Return Nothing
                                               End Try
                                           End Function).ToArray)
        Next
        ' Breedtes.
        blad.Breedtes.AddRange(kolommen.Select(Function(k) k.Breedte))

        'Bewaren.
        Dim map = IO.Path.Combine(IO.Path.GetTempPath, "PrivoNix export")
        IO.Directory.CreateDirectory(map)
        ' Characters not allowed in file names are removed. If nothing remains, the name falls
        ' back to "Export".
        Dim stam = New String((titel.Where(Function(c) Not IO.Path.GetInvalidFileNameChars.Contains(c)).ToArray)).Trim
        ' The timestamp, down to the second, gives repeated exports of one page separate
        ' files.
        Dim pad = IO.Path.Combine(map, $"{If(stam = "", "Export", stam)} {DateTime.Now:yyyy-MM-dd HHmmss}.xlsx")
        bestand.Bewaar(pad)
        Return pad

    End Function

End Module
