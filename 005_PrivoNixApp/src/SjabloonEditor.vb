' Provides a window for editing the template of one document kind, laid out in three columns:
' searchable field buttons, an editor with HTML highlighting, and a rendered image preview. Every
' text change goes through Vernieuw, which cancels the previous wait and then lets VoorbeeldAsync
' render a preview from the current editor text. Fields are loaded once when the window opens, and
' the first preview is then rendered with no delay. Overnemen puts the text in Resultaat, and
' closing the window deletes the PNG of the preview being shown.
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Interactivity
Imports Avalonia.Layout
Imports Avalonia.Media
Imports Avalonia.Media.Imaging
Imports Avalonia.Threading
Imports AvaloniaEdit
Imports AvaloniaEdit.Document
Imports AvaloniaEdit.Highlighting
Imports System.IO
Imports PrivoNix.Afdrukken
Imports System.Text.RegularExpressions
''' <summary>Het eigen sjabloon van een documentsoort bewerken, met de velden, de editor en een voorbeeld.</summary>
Public Class SjabloonEditor : Inherits Window

    Private ReadOnly _diensten As Diensten
    Private ReadOnly _stijl As Huisstijl
    ''' <summary>
    ''' Document number used for loading the field values and for rendering every preview; it also
    ''' appears in the explanation above the fields.
    ''' </summary>
    Private ReadOnly _nummer As String
    Private ReadOnly _editor As New TextEditor With {.ShowLineNumbers = True, .FontFamily = New FontFamily("Cascadia Mono, Consolas, monospace"), .FontSize = 12.5, .WordWrap = False, .Background = Brushes.White, .Foreground = Brushes.Black}
    Private ReadOnly _velden As New StackPanel With {.Spacing = 1}
    Private ReadOnly _zoek As New TextBox With {.Watermark = "veld zoeken…"}
    Private ReadOnly _voorbeeld As New Image With {.Stretch = Avalonia.Media.Stretch.Uniform, .MaxWidth = 794, .VerticalAlignment = VerticalAlignment.Top}
    Private ReadOnly _fout As New TextBlock With {.Foreground = Brushes.IndianRed, .TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(0, 6, 0, 0)}
    Private ReadOnly _toestand As TextBlock = Kaart.CreateTextBlock("", "Muted")
    ''' <summary>
    ''' Filled once in the Opened handler, so ToonVelden shows no fields before loading finishes or
    ''' after it fails.
    ''' </summary>
    Private _alle As New List(Of LayoutVeld)
    ''' <summary>
    ''' Token of the most recent pending preview; each Vernieuw cancels the previous one, so only
    ''' the last change of a burst replaces the preview.
    ''' </summary>
    Private _wacht As System.Threading.CancellationTokenSource
    ''' <summary>
    ''' Path of the PNG currently displayed; it is deleted when a newer preview replaces it or when
    ''' the window closes.
    ''' </summary>
    Private _png As String = ""
    ''' <summary>
    ''' Kept so that each finished preview resets the status line to the field-loading error instead
    ''' of blanking it.
    ''' </summary>
    Private _laadFout As String = ""
    ''' <summary>
    ''' Stays Nothing after Annuleren or closing the window; an empty string means the standard
    ''' template applies; otherwise it holds the edited text.
    ''' </summary>
    Property Resultaat As String
    Private ReadOnly _soort As DocumentSoort

    Public Sub New(diensten As Diensten, stijl As Huisstijl, nummer As String, Optional soort As DocumentSoort = DocumentSoort.Factuur)
        _diensten = diensten
        _stijl = stijl.Kopie
        _nummer = nummer
        _soort = soort
        ' When Layoutsoorten.Van gives Nothing for this kind, the first layout kind supplies the
        ' title, the standard template and the wording.
        Dim layoutsoort = If(Layoutsoorten.Van(soort), Layoutsoorten.Alle(0))
        Title = Vt("Eigen sjabloon ") & Vt(layoutsoort.Naam).ToLowerInvariant : Width = 1500 : Height = 900 : WindowStartupLocation = WindowStartupLocation.CenterOwner
        Dim standaard = diensten.Huisstijlen.StandaardSjabloon(layoutsoort.Sleutel)
        ' An empty or whitespace-only template on the style means the standard is in use, so
        ' editing starts from the standard text.
        _editor.Text = If(String.IsNullOrWhiteSpace(stijl.Sjabloon), standaard, stijl.Sjabloon)
        _editor.SyntaxHighlighting = HighlightingManager.Instance.GetDefinition("HTML")
        ' Each change restarts a 700 ms wait, so continuous typing postpones the preview until a
        ' pause.
        AddHandler _editor.TextChanged, Sub() Vernieuw(700)

        ' Links: de te gebruiken velden, gegroepeerd (invoegen op klik, zoeken)
        Dim titel = Kaart.CreateTextBlock("Velden", "FieldLabel")
        Dim uitleg = Kaart.CreateTextBlock(VtF($"Klik om in te voegen. Rechts de waarde in {Vt(layoutsoort.Woord, "woord")} {nummer}."), "Muted")
        uitleg.TextWrapping = TextWrapping.Wrap
        AddHandler _zoek.TextChanged, Sub() ToonVelden()
        Dim velden = New DockPanel With {.Margin = New Thickness(0, 0, 10, 0)}
        Dim kop = New StackPanel With {.Spacing = 6, .Margin = New Thickness(0, 0, 0, 6)}
        kop.Children.Add(titel)
        kop.Children.Add(uitleg)
        kop.Children.Add(_zoek)
        DockPanel.SetDock(kop, Dock.Top)
        velden.Children.Add(kop)
        velden.Children.Add(New ScrollViewer With {.Content = _velden})
        ' Het midden: de editor met een uitlegregel erboven
        Dim regels = Kaart.CreateTextBlock("{{ veld }} toont een waarde · {{ if voorwaarde }} … {{ else }} … {{ end }} · {{ for l in lijnen }} … {{ end }} herhaalt per lijn", "Muted")
        regels.TextWrapping = TextWrapping.Wrap
        Dim rand = New Border With {.BorderBrush = Brushes.LightGray, .BorderThickness = New Thickness(1), .Child = _editor}
        Dim midden = New DockPanel
        DockPanel.SetDock(regels, Dock.Top)
        regels.Margin = New Thickness(0, 0, 0, 6)
        DockPanel.SetDock(_fout, Dock.Bottom)
        midden.Children.Add(regels)
        midden.Children.Add(_fout)
        midden.Children.Add(rand)
        ' Rechts: het voorbeeld van het document
        Dim balk = New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 8, .Margin = New Thickness(0, 0, 0, 6)}
        balk.Children.Add(Kaart.CreateTextBlock("Voorbeeld", "FieldLabel"))
        balk.Children.Add(_toestand)
        Dim voorbeeldKolom = New DockPanel With {.Margin = New Thickness(10, 0, 0, 0)}
        DockPanel.SetDock(balk, Dock.Top)
        voorbeeldKolom.Children.Add(balk)
        voorbeeldKolom.Children.Add(New ScrollViewer With {.Content = New Border With {.Background = Brushes.White, .Child = _voorbeeld, .BoxShadow = BoxShadows.Parse("0 2 8 0 #33000000")}})

        ' Knoppen: overnemen (en sluiten), terug naar het standaard, annuleren
        Dim opslaan = New Button With {.Content = "Overnemen"}
        opslaan.Classes.Add("Primary")
        Dim terug = New Button With {.Content = "Terug naar het standaardsjabloon"}
        terug.Classes.Add("Secondary")
        Dim annuleren = New Button With {.Content = "Annuleren"}
        annuleren.Classes.Add("Secondary")
        AddHandler opslaan.Click, Sub()
                                      Dim t = If(_editor.Text, "")
                                      ' The comparison ignores surrounding whitespace: text that
                                      ' differs from the standard only by leading or trailing
                                      ' blanks is returned as "", meaning the standard applies.
                                      Resultaat = If(t.Trim = standaard.Trim, "", t) : Close()
                                  End Sub
        ' Setting Text raises TextChanged, so the preview refreshes after the usual 700 ms.
        AddHandler terug.Click, Sub() _editor.Text = standaard
        AddHandler annuleren.Click, Sub() Close()
        Dim knoppen = New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 8, .HorizontalAlignment = HorizontalAlignment.Right, .Margin = New Thickness(0, 10, 0, 0)}
        knoppen.Children.Add(terug)
        knoppen.Children.Add(annuleren)
        knoppen.Children.Add(opslaan)
        Dim voettekst = Kaart.CreateTextBlock("Pas bij Bewaren in Beheer geldt het; bij het bewaren wordt ook nagekeken of het belangrijkste (bij een factuur: de wettelijke gegevens) erop staat.", "Muted")
        voettekst.VerticalAlignment = VerticalAlignment.Center
        Dim voet = New DockPanel
        DockPanel.SetDock(knoppen, Dock.Right)
        voet.Children.Add(knoppen)
        voet.Children.Add(voettekst)
        ' Columns are 300 px for the fields, the rest for the editor and 560 px for the preview;
        ' the footer row spans all three.
        Dim rooster = New Grid With {.ColumnDefinitions = New ColumnDefinitions("300,*,560"), .RowDefinitions = New RowDefinitions("*,Auto"), .Margin = New Thickness(14)}
        rooster.Children.Add(velden)
        Grid.SetColumn(midden, 1)
        rooster.Children.Add(midden)
        Grid.SetColumn(voorbeeldKolom, 2)
        rooster.Children.Add(voorbeeldKolom)
        Grid.SetRow(voet, 1)
        Grid.SetColumnSpan(voet, 3)
        rooster.Children.Add(voet)
        Content = rooster
        Background = Thema.Borstel("#FFFFFF")
        ' A loading failure leaves _alle empty and the message in the status line; the first
        ' preview is still rendered immediately either way.
        AddHandler Opened, Async Sub(s, e)
                               Try
                                   _alle = Await diensten.Huisstijlen.VeldenAsync(_soort, _nummer, _stijl)
                               Catch ex As Exception
                                   _laadFout = Vt("Velden laden lukte niet: ") & ex.Message
                                   _toestand.Text = _laadFout
                               End Try
                               ToonVelden()
                               Vernieuw(0)
                           End Sub
        AddHandler Closed, Sub()
                               ' Cancelling makes a render that finishes after closing delete its
                               ' own PNG instead of storing it; then the displayed PNG is removed.
                               _wacht?.Cancel()
                               VerwijderStil(_png)
                           End Sub
    End Sub

    ''' <summary>De velden, gegroepeerd en gefilterd; elk veld is ook de knop om het in te voegen (op klik, bij de cursor).</summary>
    Private Sub ToonVelden()
        ' The list is rebuilt from scratch on every call, both after loading and on every search
        ' change.
        _velden.Children.Clear()
        Dim filter = If(_zoek.Text, "").Trim
        Dim groep As String = ""
        ' An empty filter shows everything; otherwise code, explanation or example must contain
        ' it, ignoring case. A heading is added whenever Groep differs from the previous item's,
        ' so a group that is not contiguous in _alle gets its heading twice.
        For Each item As LayoutVeld In _alle.Where(Function(v) filter = "" OrElse v.Code.Contains(filter, StringComparison.OrdinalIgnoreCase) OrElse v.Uitleg.Contains(filter, StringComparison.OrdinalIgnoreCase) OrElse v.Voorbeeld.Contains(filter, StringComparison.OrdinalIgnoreCase))
            If item.Groep <> groep Then
                groep = item.Groep : Dim kop = Kaart.CreateTextBlock(groep, "FieldLabel") : kop.Margin = New Thickness(0, 10, 0, 2) : kop.TextWrapping = TextWrapping.Wrap : _velden.Children.Add(kop)
            End If
            ' Gives each button's click handler its own field to capture.
            Dim veld = item
            Dim vorm = New StackPanel With {.Spacing = 0}
            vorm.Children.Add(New TextBlock With {.Text = "{{ " & veld.Code & " }}", .FontFamily = New FontFamily("Cascadia Mono, Consolas, monospace"), .FontSize = 12})
            Dim omschrijving = Kaart.CreateTextBlock(If(veld.Uitleg <> "", veld.Uitleg & " · ", "") & veld.Voorbeeld, "Muted")
            omschrijving.TextTrimming = TextTrimming.CharacterEllipsis
            vorm.Children.Add(omschrijving)
            Dim knop = New Button With {.Content = vorm, .HorizontalAlignment = HorizontalAlignment.Stretch, .HorizontalContentAlignment = HorizontalAlignment.Left, .Padding = New Thickness(6, 3), .Background = Brushes.Transparent}
            ToolTip.SetTip(knop, If(veld.Uitleg <> "", Vt(veld.Uitleg) & vbLf, "") & Vt("Hier: ") & veld.Voorbeeld)
            AddHandler knop.Click, Sub() VoegIn("{{ " & veld.Code & " }}")
            _velden.Children.Add(knop)
        Next
    End Sub

    ''' <summary>Vervangt de selectie (of plaatst op de cursor) in de editor door de tekst, en zet de cursor achter het ingevoegde stuk.</summary>
    Private Sub VoegIn(tekst As String)
        ' With an empty selection, Replace is a plain insertion at the cursor; either way
        ' TextChanged fires and schedules a preview.
        _editor.Document.Replace(_editor.SelectionStart, _editor.SelectionLength, tekst)
        _editor.SelectionLength = 0
        ' Places the caret just after the inserted text, for example start 10 plus the 7
        ' characters of "{{ x }}" gives 17, clamped to the document length.
        _editor.CaretOffset = Math.Min(_editor.Document.TextLength, _editor.SelectionStart + tekst.Length)
        ' Returns focus to the editor, since clicking the field button moved it away.
        _editor.Focus()
    End Sub

    ''' <summary>Wacht kort na de laatste wijziging en maakt dan het voorbeeld van het actuele sjabloon.</summary>
    Private Sub Vernieuw(wachten As Integer)
        _wacht?.Cancel()
        Dim token = New System.Threading.CancellationTokenSource()
        _wacht = token
        ' Both the delay and the render run on the UI thread, so VoorbeeldAsync may touch controls
        ' directly; a cancelled delay throws and ends the work without rendering.
        Dispatcher.UIThread.Post(Async Sub()
                                     Try
                                         Await Task.Delay(wachten, token.Token)
                                     Catch
                                         Exit Sub
                                     End Try
                                     Await VoorbeeldAsync(token.Token)
                                 End Sub)
    End Sub

    Private Async Function VoorbeeldAsync(token As System.Threading.CancellationToken) As Task
        ' Renders from the live editor text on a separate Kopie, so _stijl keeps its original
        ' template.
        Dim stijl = _stijl.Kopie : stijl.Sjabloon = If(_editor.Text, "")
        _toestand.Text = "voorbeeld maken…"
        Dim uitkomst As LayoutVoorbeeld
        ' A failing service call becomes a result with Fout set, so it is shown like a template
        ' error.
        Try : uitkomst = Await _diensten.Huisstijlen.VoorbeeldAsync(_soort, _nummer, stijl, False) : Catch ex As Exception : uitkomst = New LayoutVoorbeeld With {.Fout = ex.Message} : End Try
        ' A superseded render discards its PNG and leaves the displayed preview and messages
        ' untouched.
        If token.IsCancellationRequested Then VerwijderStil(uitkomst.Png) : Exit Function
        ' An empty Fout clears the error line below the editor.
        _toestand.Text = _laadFout : _fout.Text = uitkomst.Fout
        If uitkomst.Fout <> "" Then
            Dim regel = Regex.Match(uitkomst.Fout, "\((\d+),(\d+)\)")
            If regel.Success Then
                Dim nummer = Integer.Parse(regel.Groups(1).Value)
                If nummer >= 1 AndAlso nummer <= _editor.Document.LineCount Then
                    Dim lijn = _editor.Document.GetLineByNumber(nummer)
                    _editor.ScrollToLine(nummer)
                    _editor.TextArea.Selection = AvaloniaEdit.Editing.Selection.Create(_editor.TextArea, lijn.Offset, lijn.EndOffset)
                End If
            End If
            ' On an error the previous image stays visible and _png keeps pointing to it.
            Exit Function
        End If
        Try
            ' Reading all bytes into memory first means the Bitmap does not keep the file open, so
            ' it can be deleted later.
            Using stroom As New MemoryStream(Await File.ReadAllBytesAsync(uitkomst.Png))
                _voorbeeld.Source = New Bitmap(stroom)
            End Using
        Catch
        End Try
        ' Checked again because the file read awaited and a newer change may have cancelled this
        ' render meanwhile.
        If token.IsCancellationRequested Then VerwijderStil(uitkomst.Png) : Exit Function
        ' The previous PNG is deleted and the new one becomes the current file.
        VerwijderStil(_png) : _png = uitkomst.Png
    End Function

    ''' <summary>
    ''' Deletes a file while swallowing any error; an empty or Nothing path does nothing.
    ''' </summary>
    Private Shared Sub VerwijderStil(pad As String)
        If String.IsNullOrEmpty(pad) Then Exit Sub
        Try : File.Delete(pad) : Catch : End Try
    End Sub

End Class
