' Manages import profiles in the imports view: it proposes field sources from sample records,
' shows import outcomes in a grid, builds the profile list entries and loads profiles with their
' own tables. StelVoor reads the editor's current profile, gathers candidate paths from the loaded
' `_records` and passes them to `ImportRegels.Stel`. It then writes the proposals into `_bronnen`
' and refreshes the previews. LaadAsync rebinds `_lijst` and can use environment variables to open
' a built-in example profile with a sample file. Several refresh handlers all route to
' VernieuwVoorbeelden.
Imports System.IO
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Controls.Primitives
Imports Avalonia.Interactivity
Imports Avalonia.Layout
Imports Avalonia.Media
Imports Avalonia.Platform.Storage
Imports Avalonia.Threading
Imports PrivoNix.Eigen
Imports PrivoNix.Importeren

Partial Public Class ImportsView
    Inherits UserControl

    ''' <summary>
    ''' Needs sample records first; without them only a message is shown and no editor state is
    ''' touched.
    ''' </summary>
    Private Sub StelVoor()
        If _records.Count = 0 Then
            _melding.Text = "Kies eerst een voorbeeldbestand."
            Return
        End If

        Dim p = UitEditor()
        Dim veldenNu = VeldenVan(p.Doel, p.EigenTabel)

        Dim lijsten As New Dictionary(Of String, IList(Of String))
        ' Each distinct, non-empty group name among the current fields is visited once.
        For Each g In veldenNu.Select(Function(v) v.Groep).Where(Function(x) x <> "").Distinct()
            Dim sublijst = p.Sublijst(g)
            ' A group gets a candidate list only when its sublist setting is non-empty: the paths
            ' inside that sublist's elements across the sample records.
            If sublijst <> "" Then lijsten(g) = ImportBestand.Paden(_records.SelectMany(Function(r) r.Lijst(sublijst)), 200).Select(Function(x) x.Item1).ToList
        Next

        ' Only fields whose source box is blank or whitespace are offered for a proposal; a
        ' Nothing text counts as blank.
        Dim zonderVeld = veldenNu.Where(Function(v) If(_bronnen(v.Sleutel).Text, "").Trim = "").ToList
        ' Paths already typed in any source box are collected case-insensitively, so "Naam" and
        ' "naam" count as used, and the candidate list below leaves them out.
        Dim ingevuld = _bronnen.Values.Select(Function(b) If(b.Text, "").Trim).Where(Function(x) x <> "").ToHashSet(StringComparer.OrdinalIgnoreCase)
        ' Paden returns tuples; only Item1, the path, is kept as a candidate.
        Dim voorstel = ImportRegels.Stel(zonderVeld,
            ImportBestand.Paden(_records, 200).Select(Function(x) x.Item1).Where(Function(x) Not ingevuld.Contains(x)).ToList, lijsten)
        For Each kv In voorstel
            _bronnen(kv.Key).Text = kv.Value
        Next
        ' The source texts just changed, so the previews are rebuilt to match them.
        VernieuwVoorbeelden()
        _melding.Text = If(voorstel.Count = 0, "Geen nieuwe velden herkend.",
                          VtF($"{voorstel.Count} veld(en) voorgesteld. Kijk ze na en vul aan."))
    End Sub

    ''' <summary>
    ''' With wissen set to False, a new outcome is appended below the earlier ones instead of
    ''' replacing them.
    ''' </summary>
    Private Sub ToonUitkomst(titel As String, uitkomst As ImportUitkomst, Optional wissen As Boolean = True)
        If wissen Then _uitkomst.Children.Clear()
        _uitkomst.Children.Add(Kaart.CreateTextBlock(titel, "SectionTitle"))
        Dim samen = Kaart.CreateTextBlock(uitkomst.Samenvatting, "Body")
        samen.TextWrapping = TextWrapping.Wrap
        _uitkomst.Children.Add(samen)
        ' An outcome with no rows shows only its title and summary, without an empty grid.
        If uitkomst.Rijen.Count = 0 Then Return
        Dim tabel As New DataGrid With {.AutoGenerateColumns = False, .IsReadOnly = True, .MaxHeight = 460, .MinHeight = 120}
        tabel.Columns.Add(Kolom.Tekst("Rij", "Nummer", 60, 0, Nothing))
        tabel.Columns.Add(Kolom.Tekst("Sleutel", "Sleutel", 140, 0, Nothing))
        ' The badge shows the readable ActieTekst of each row rather than its raw action code.
        tabel.Columns.Add(Kolom.Badge(Of ImportRijUitkomst)("Uitkomst", Function(r) r.ActieTekst, 140))
        tabel.Columns.Add(Kolom.Lang("Wat", "Wat", 220, Nothing, 1, True))
        tabel.Columns.Add(Kolom.Lang("Opmerking", "Melding", 260, Nothing, 2, True))
        tabel.ItemsSource = uitkomst.Rijen
        _uitkomst.Children.Add(tabel)
    End Sub

    Private Sub GoBack(s As Object, e As RoutedEventArgs)
        _diensten.Ga(_terugNaar)
    End Sub

    Private Sub NewProfile(s As Object, e As RoutedEventArgs)
        ToonEditor(New ImportProfiel With {.Naam = ""})
    End Sub

    Private Function BuildProfileItem(p As ImportProfiel, ns As INameScope) As Control
        If p Is Nothing Then Return New TextBlock
        Dim regel As New StackPanel With {.Spacing = 1}
        regel.Children.Add(Kaart.CreateTextBlock(p.Naam, "Body"))
        regel.Children.Add(Kaart.CreateTextBlock($"{DoelTekst(p)} · {If(p.Actief, VtF($"vanzelf, elke {p.ElkeMinuten} min."), Vt("met de hand"))}", "Muted"))
        Return regel
    End Function

    Private Sub OnProfileSelectionChanged(s As Object, e As SelectionChangedEventArgs)
        Dim p As ImportProfiel = TryCast(_lijst.SelectedItem, ImportProfiel)
        ' Reselecting the profile already shown in the editor does not call ToonEditor again.
        If p Is Nothing OrElse p Is _huidig Then Return
        ToonEditor(p)
    End Sub

    Private Sub ScrollRightToEnd()
        _rechts.ScrollToEnd()
    End Sub

    Private Sub SetListPath(pad As String)
        _lijstPad.Text = pad
    End Sub

    Private Sub OnRefreshRequested(s As Object, e As RoutedEventArgs)
        VernieuwVoorbeelden()
    End Sub

    Private Sub OnRefreshChanged(s As Object, e As RoutedEventArgs)
        VernieuwVoorbeelden()
    End Sub

    Private Sub OnRefreshSelected(s As Object, e As RoutedEventArgs)
        VernieuwVoorbeelden()
    End Sub

    ''' <summary>
    ''' Row shape for log entries: ActieTekst is derived on each read from Actie through
    ''' ImportActie.Label.
    ''' </summary>
    Private Class LogRij
        Public Property Nummer As Integer
        Public Property Sleutel As String = ""
        Public Property Actie As String = ""
        Public ReadOnly Property ActieTekst As String
            Get
                Return ImportActie.Label(Actie, False)
            End Get
        End Property
        Public Property Wat As String = ""
        Public Property Melding As String = ""
        Public Property Id As String = ""
    End Class

    ''' <summary>
    ''' When kies is non-zero, the profile with that Id is selected after loading. When kies is 0,
    ''' the environment variables below can open an example.
    ''' </summary>
    Private Async Function LaadAsync(Optional kies As Integer = 0) As Task
        Try
            _eigenTabellen = Await _diensten.EigenTabellen.TabellenAsync(False, Nothing)
            _profielen = Await _diensten.Importprofielen.ProfielenAsync()
            ' Clearing ItemsSource first makes the list rebuild its items even when the new
            ' collection holds the same profiles.
            _lijst.ItemsSource = Nothing
            _lijst.ItemsSource = _profielen
            If kies <> 0 Then _lijst.SelectedItem = _profielen.FirstOrDefault(Function(p) p.Id = kies)

            Dim nummer As Integer
            ' The example number is 1-based and checked against the example count, so the value
            ' "2" opens Alle()(1); non-numeric or out-of-range values are ignored.
            If kies = 0 AndAlso Integer.TryParse(Environment.GetEnvironmentVariable("TALTENIX_IMPORT_VOORBEELD"), nummer) _
               AndAlso nummer >= 1 AndAlso nummer <= ImportVoorbeelden.Alle().Count Then
                ToonEditor(ImportVoorbeelden.Alle()(nummer - 1).Item3)
                Dim voorbeeldBestand = Environment.GetEnvironmentVariable("TALTENIX_IMPORT_BESTAND")
                If Not String.IsNullOrEmpty(voorbeeldBestand) AndAlso File.Exists(voorbeeldBestand) Then
                    LeesVoorbeeld(voorbeeldBestand)
                    Await VoorbeeldAsync()
                    ' The scroll is posted at Background priority, so it runs after the queued
                    ' layout work for the freshly built editor.
                    If Environment.GetEnvironmentVariable("TALTENIX_IMPORT_ONDER") = "1" Then
                        Dispatcher.UIThread.Post(AddressOf ScrollRightToEnd, DispatcherPriority.Background)
                    End If
                End If
            End If
        Catch ex As Exception
            ' Any failure while loading replaces the editor content with the error text.
            _editor.Content = Kaart.CreateTextBlock(Vt("Laden lukte niet: ") & ex.Message, "Muted")
        End Try
    End Function

    Private Async Function KiesVoorbeeldAsync() As Task
        Dim top = TopLevel.GetTopLevel(Me)
        If top Is Nothing Then Return
        Dim bestanden = Await top.StorageProvider.OpenFilePickerAsync(New FilePickerOpenOptions With {
                            .Title = "Voorbeeldbestand kiezen",
                            .AllowMultiple = False,
                            .FileTypeFilter = {New FilePickerFileType("JSON, CSV of Excel") With {
                               .Patterns = {"*.json", "*.ndjson", "*.csv", "*.txt", "*.xlsx", "*.xls"}},
                                                FilePickerFileTypes.All}})
        ' A cancelled picker gives Nothing or an empty list. A file without a local path gives
        ' Nothing as well, and in each of these cases no file is read.
        Dim pad = If(bestanden?.Count > 0, bestanden(0).TryGetLocalPath, Nothing)
        If Not String.IsNullOrEmpty(pad) Then LeesVoorbeeld(pad)
    End Function

End Class
