' Shows the rows of one user-defined table in a read-only grid, either as its own screen with a
' title and back button or embedded in a host page that is passed in through pagina. The
' constructor builds the layout and columns, then posts LaadAsync to the UI thread. LaadAsync
' refreshes the table definition, rebuilds the columns only when the field signature changed,
' fetches the rows into _rijen and calls Filter, which narrows them by the search text into the
' grid. Reattaching the view after a first load reloads it, so returning from a row or settings
' screen shows current data.
Option Explicit On
Option Strict On

Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Controls.Primitives
Imports Avalonia.Input
Imports Avalonia.Interactivity
Imports Avalonia.Layout
Imports Avalonia.Threading
Imports PrivoNix.Eigen

''' <summary>Het overzicht van een eigen tabel: de rijen als grid, met zoeken,
''' nieuw en Excel.</summary>
Public Class EigenTabelView
    Inherits UserControl

    ''' <summary>
    ''' Shared across every instance, so the automatic opening of a first row happens at most once
    ''' per process.
    ''' </summary>
    Private Shared _eersteGeopend As Boolean

    Private ReadOnly _diensten As Diensten
    Private _tabel As EigenTabel
    Private ReadOnly _relatieId As Integer?
    Private ReadOnly _projectId As String
    Private ReadOnly _pagina As Func(Of Control)
    Private ReadOnly _aantal As Action(Of Integer)
    Private ReadOnly _terugNaar As Control
    Private ReadOnly _grid As New DataGrid With {.AutoGenerateColumns = False, .IsReadOnly = True, .SelectionMode = DataGridSelectionMode.Extended, .CanUserSortColumns = False}
    Private ReadOnly _acties As New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 8}
    Private ReadOnly _zoek As New TextBox With {.Watermark = "Zoeken…", .MinWidth = 260}
    Private ReadOnly _info As TextBlock = Kaart.CreateTextBlock("Laden…", "Muted")
    ''' <summary>
    ''' All loaded rows, unfiltered. Filter derives the grid contents from this list and never
    ''' changes it.
    ''' </summary>
    Private _rijen As New List(Of EigenRij)
    ''' <summary>
    ''' Stays False until a load succeeds, so the first attach to the visual tree does not start a
    ''' second load next to the one the constructor posts.
    ''' </summary>
    Private _geladen As Boolean
    ''' <summary>
    ''' Used for lowercasing table names and formatting dates, so the output does not depend on the
    ''' machine culture.
    ''' </summary>
    Private Shared ReadOnly Nl As Globalization.CultureInfo = Globalization.CultureInfo.GetCultureInfo("nl-BE")

    Public Sub New(diensten As Diensten, tabel As EigenTabel, Optional relatieId As Integer? = Nothing, Optional projectId As String = Nothing,
                   Optional pagina As Func(Of Control) = Nothing, Optional aantal As Action(Of Integer) = Nothing)
        _diensten = diensten : _tabel = tabel
        _relatieId = relatieId : _projectId = If(projectId, "") : _pagina = pagina : _aantal = aantal
        ' A back target is taken only for stand-alone use. When embedded, _terugNaar stays Nothing
        ' and no back button is built.
        If pagina Is Nothing Then _terugNaar = diensten.NeemTerug()

        ' Shown only to users who may change this table. Open makes the same check for new rows.
        Dim nieuw = New Button With {.Content = Vt("+  Nieuwe ") & tabel.Enkelvoud.ToLower(Nl), .IsVisible = EigenTabelTekst.MagWijzigen(diensten, tabel)}
        nieuw.Classes.AddRange({"Primary", "Nieuw"})
        AddHandler nieuw.Click, Sub() Open(Nothing)
        Dim xls = New Button With {.Content = "Excel"}
        xls.Classes.Add("Secondary")
        AddHandler xls.Click, Async Sub(s As Object, e As RoutedEventArgs) Await TabelExport.ExporteerAsync(_grid, Nothing, tabel.Naam)

        ' Velden- en instellingenbeheer van deze tabel, als scherm. Verborgen in de afdeling.
        Dim velden = New Button With {.Content = "Velden…", .IsVisible = Not pagina IsNot Nothing _
            AndAlso diensten.Gebruiker IsNot Nothing AndAlso diensten.Gebruiker.IsAdministrator}
        ' Besides being hidden when embedded, this button appears only for an administrator.
        velden.Classes.Add("Secondary")
        ToolTip.SetTip(velden, "De velden en instellingen van deze tabel (Beheer › Eigen tabellen).")
        AddHandler velden.Click, Sub() _diensten.GaMetTerug(Function() New EigenTabellenBeheerView(_diensten, _tabel.Id), Me)

        Dim rechts = New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 8, .VerticalAlignment = VerticalAlignment.Top}
        ' Order left to right: fields, custom action buttons (filled later by LaadAsync), Excel,
        ' new.
        rechts.Children.Add(velden) : rechts.Children.Add(_acties) : rechts.Children.Add(xls) : rechts.Children.Add(nieuw)

        ' The grid takes the star row. When embedded, only rows 0 and 2 are used.
        Dim rooster = New Grid With {.RowDefinitions = New RowDefinitions("Auto,Auto,*")}
        If pagina IsNot Nothing Then
            ' ingebed in de afdeling: geen eigen titel of terug-knop, die voert de afdeling
            Dim balk = New Grid With {.ColumnDefinitions = New ColumnDefinitions("Auto,*,Auto"), .Margin = New Thickness(0, 0, 0, 8)}
            balk.Children.Add(_zoek)
            _info.VerticalAlignment = VerticalAlignment.Center : _info.Margin = New Thickness(12, 0, 0, 0)
            Grid.SetColumn(_info, 1) : balk.Children.Add(_info)
            Grid.SetColumn(rechts, 2) : balk.Children.Add(rechts)
            rooster.Children.Add(balk)
        Else
            Dim kop = New StackPanel With {.Spacing = 4}
            kop.Children.Add(Kaart.CreateTextBlock(tabel.Naam, "PageTitle"))
            Dim ondertitel = Kaart.CreateTextBlock(If(tabel.Omschrijving <> "", tabel.Omschrijving, "Eigen tabel. Dubbelklik of Enter opent een rij."), "PageSubtitle")
            ondertitel.TextWrapping = Avalonia.Media.TextWrapping.Wrap
            kop.Children.Add(ondertitel)
            Dim koprij = New Grid With {.ColumnDefinitions = New ColumnDefinitions("Auto,*,Auto"), .Margin = New Thickness(0, 0, 0, 12)}
            If _terugNaar IsNot Nothing Then
                Dim terug = New Button With {.Content = Lijstschermen.TerugTekst(_terugNaar), .VerticalAlignment = VerticalAlignment.Top, .Margin = New Thickness(0, 0, 12, 0)}
                terug.Classes.Add("Terug")
                AddHandler terug.Click, Sub() _diensten.Ga(_terugNaar)
                koprij.Children.Add(terug)
            End If
            Grid.SetColumn(kop, 1) : koprij.Children.Add(kop)
            Grid.SetColumn(rechts, 2) : koprij.Children.Add(rechts)
            rooster.Children.Add(koprij)

            Dim zoekrij = New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 12, .Margin = New Thickness(0, 0, 0, 8)}
            zoekrij.Children.Add(_zoek)
            _info.VerticalAlignment = VerticalAlignment.Center : zoekrij.Children.Add(_info)
            Grid.SetRow(zoekrij, 1) : rooster.Children.Add(zoekrij)
        End If
        ' The grid sits in row 2 in both layouts, so it always gets the remaining height.
        Grid.SetRow(_grid, 2) : rooster.Children.Add(_grid)
        Content = rooster

        MaakKolommen()
        ' Enter opent de rij
        EnterOpent.Aan(_grid)
        ' With no selected row, Open receives Nothing and treats it as a new row, so a double tap
        ' on empty space can open a blank form for users who may edit.
        AddHandler _grid.DoubleTapped, Sub() Open(TryCast(_grid.SelectedItem, EigenRij))
        ' Filtering runs in memory on every keystroke, with no new query.
        AddHandler _zoek.TextChanged, Sub() Filter()
        ' Posting defers the reload until attaching has finished. The first attach is skipped
        ' because _geladen is still False then.
        AddHandler AttachedToVisualTree, Sub() If _geladen Then Dispatcher.UIThread.Post(Async Sub() Await LaadAsync())
        Dispatcher.UIThread.Post(Async Sub() Await LaadAsync())
    End Sub

    ''' <summary>Een kolom per veld dat in de lijst staat. Daarvoor de vaste kolommen
    ''' relatie (enkel als de tabel bij een relatie hoort en geen enkele gekozen) en
    ''' project (idem); als laatste gewijzigd.</summary>
    Private Sub MaakKolommen()
        ' Clearing first lets LaadAsync call this again without duplicating columns.
        _grid.Columns.Clear()
        ' A fixed relation means every row shares it, so the column is added only when no relation
        ' was given. The project column follows the same rule.
        If _tabel.Koppeling = "relatie" AndAlso Not _relatieId.HasValue Then
            _grid.Columns.Add(Kolom("Klant of leverancier", Function(r) r.RelatieNaam, 180))
        End If
        If _tabel.Koppeling = "project" AndAlso _projectId = "" Then
            _grid.Columns.Add(Kolom("Project", Function(r) r.ProjectNaam, 200))
        End If
        For Each veld In _tabel.Velden.Where(Function(x) x.InLijst)
            Dim v = veld
            Dim rechts = v.Soort = "getal" OrElse v.Soort = "bedrag"
            ' Width by field kind: datum 125, janee 90, getal or bedrag 120 and right-aligned,
            ' lang 260, anything else 170.
            Dim breedte = If(v.Soort = "datum", 125, If(v.Soort = "janee", 90, If(rechts, 120, If(v.Soort = "lang", 260, 170))))
            _grid.Columns.Add(Kolom(v.Label, Function(r) EigenTabelTekst.Toon(v, r), breedte, rechts))
        Next
        ' Always the last column. It stays empty when a row has no change date.
        _grid.Columns.Add(Kolom("Gewijzigd", Function(r) If(r.Gewijzigd.HasValue, r.Gewijzigd.Value.ToString("dd/MM/yyyy", Nl), ""), 125))
    End Sub

    ''' <summary>Maakt een sjabloonkolom die per rij de tekst toont; de Tag geeft
    ''' dezelfde celtekst door.</summary>
    Private Shared Function Kolom(titel As String, tekst As Func(Of EigenRij, String), breedte As Double, Optional rechts As Boolean = False) As DataGridTemplateColumn
        Dim k As New DataGridTemplateColumn With {.Header = titel,
            .Width = New DataGridLength(breedte, If(breedte >= 170, DataGridLengthUnitType.Star, DataGridLengthUnitType.Pixel)),
            .MinWidth = Math.Min(breedte, 110), .Tag = New Global.PrivoNix.App.Kolom.Meting With {.Tekst = Function(o) If(TypeOf o Is EigenRij, tekst(DirectCast(o, EigenRij)), "")}}
        ' The text is set once when the cell is built, not bound. The False argument turns off
        ' template recycling, so a reused TextBlock cannot keep another row's text.
        k.CellTemplate = New Templates.FuncDataTemplate(Of EigenRij)(
            Function(r, ns) As Control
                Dim t As New TextBlock With {.Text = If(r Is Nothing, "", tekst(r)), .VerticalAlignment = VerticalAlignment.Center,
                    .TextTrimming = Avalonia.Media.TextTrimming.CharacterEllipsis, .Margin = New Thickness(12, 6, 12, 6),
                    .HorizontalAlignment = If(rechts, HorizontalAlignment.Right, HorizontalAlignment.Left)}
                Return t
            End Function, False)
        Return k
    End Function

    Private Sub Filter()
        ' An empty or whitespace-only query shows the full list itself, not a copy.
        Dim q = If(_zoek.Text, "").Trim().ToLowerInvariant()
        Dim lijst = If(q = "", _rijen, _rijen.Where(Function(r) EigenTabelTekst.Zoektekst(_tabel, r).Contains(q)).ToList())
        _grid.ItemsSource = lijst
        ' With no rows, it shows an empty message plus a hint if the user may edit. With no query,
        ' it shows a count with singular or plural, such as 1 with Enkelvoud or 3 with Naam. With
        ' a query, it shows the matches against the total, such as "4 van 12".
        _info.Text = If(_rijen.Count = 0, VtF($"Nog geen {_tabel.Naam.ToLower(Nl)}.") &
            If(EigenTabelTekst.MagWijzigen(_diensten, _tabel), VtF($" Klik op '+ Nieuwe {_tabel.Enkelvoud.ToLower(Nl)}'."), ""),
            If(q = "", $"{_rijen.Count} {If(_rijen.Count = 1, _tabel.Enkelvoud, _tabel.Naam).ToLower(Nl)}", VtF($"{lijst.Count} van {_rijen.Count}")))
    End Sub

    ''' <summary>
    ''' Wraps the current selection, as a new list of rows, in a completed task to match the
    ''' delegate KnoppenbalkAsync expects.
    ''' </summary>
    Private Function GekozenRijenAsync() As Task(Of IList(Of EigenRij))
        Return Task.FromResult(Of IList(Of EigenRij))(_grid.SelectedItems.OfType(Of EigenRij)().ToList())
    End Function

    Private Sub Open(r As EigenRij)
        ' Nothing stands for a new row, which is refused for users without edit rights.
        If r Is Nothing AndAlso Not EigenTabelTekst.MagWijzigen(_diensten, _tabel) Then Return
        ' When embedded, the host page becomes the back target rather than this view.
        Dim v As Control = If(_pagina?.Invoke(), Me)
        _diensten.GaMetTerug(Function() New EigenRijView(_diensten, _tabel, r, _relatieId, _projectId), v)
    End Sub

    Private Async Function LaadAsync() As Task
        Try
            Dim tabellen = Await _diensten.EigenTabellen.TabellenAsync(True, Nothing)
            Dim recent = tabellen.FirstOrDefault(Function(x) x.Id = _tabel.Id)
            ' The table was removed: the grid is emptied and loading stops.
            If recent Is Nothing Then _info.Text = "Deze tabel bestaat niet meer." : _grid.ItemsSource = Nothing : Return

            ' Is de tabel intussen gewijzigd, dan zijn de kolommen veranderd: bouw ze opnieuw.
            Dim oudeKolommen = String.Join("|", _tabel.Velden.Select(Function(v) $"{v.Sleutel}:{v.Label}:{v.Soort}:{v.InLijst}"))
            Dim nieuweKolommen = String.Join("|", recent.Velden.Select(Function(v) $"{v.Sleutel}:{v.Label}:{v.Soort}:{v.InLijst}"))
            If oudeKolommen <> nieuweKolommen Then
                _tabel = recent : MaakKolommen()
            Else
                _tabel = recent
            End If

            ' At most 5000 rows are fetched. An empty project id is passed as Nothing, meaning no
            ' project filter.
            Dim rijen = Await _diensten.EigenTabellen.RijenAsync(_tabel.Id, _relatieId, If(_projectId = "", Nothing, _projectId), 5000, Nothing)
            ' _rijen must be set before Filter runs. _aantal receives the total loaded count, not
            ' the filtered one.
            _rijen = rijen : _geladen = True : _aantal?.Invoke(_rijen.Count) : Filter()

            ' The action buttons are rebuilt on each load and get LaadAsync as their reload
            ' callback.
            Await EigenKnopUitvoeren.KnoppenbalkAsync(_acties, Me, _diensten, _tabel, AddressOf GekozenRijenAsync, AddressOf LaadAsync, True)
            ' When an environment variable is "1", the first row opens automatically, once per
            ' process and only if rows exist.
            If Environment.GetEnvironmentVariable("TALTENIX_EIGEN_OPEN") = "1" AndAlso Not _eersteGeopend AndAlso _rijen.Count > 0 Then _eersteGeopend = True : Open(_rijen(0))
        Catch ex As Exception
            ' On failure, only the message is shown. The grid keeps whatever it showed before.
            _info.Text = Vt("Laden lukte niet: ") & ex.Message
        End Try
    End Function
End Class
