' Builds and runs a modal crew-entry dialog that books one set of hour lines for a single project
' across several checked days and employees at once. PloegAsync loads the choice lists from
' diensten.Uren and builds the controls. It wires handlers that fill in defaults when a project or
' crew is picked, then shows the panel in a loop through Dialoog.ToonAsync. Each confirmation
' reads the controls into one UrenLijn and sends it, together with the checked employees and days,
' to diensten.Uren.PloegAsync. Errors appear inside the same panel, and the dialog reopens until
' booking succeeds or the user cancels.
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Layout
Imports Avalonia.Media
Imports PrivoNix.Uren

Public Module UrenDialogen

    ''' <summary>Bezettingsraster (ploegingave): één project, meerdere dagen en
    ''' medewerkers in één keer. ProjectStandaard levert looncode/validatie/
    ''' factureren/omschrijving. Met <c>projectId</c> wordt het project vooraf ingevuld.</summary>
    Public Async Function PloegAsync(vanaf As Control, diensten As Diensten,
                                     maandag As Date, Optional projectId As String = "") As Task(Of Boolean)
        ' Employees, crews and wage codes come from this single load, made before any control is
        ' built.
        Dim data = Await diensten.Uren.KeuzesAsync
        Dim projectCombo As New AutoCompleteBox With {.Watermark = "project (nummer, naam of klant)", .MinimumPrefixLength = 1,
            .FilterMode = AutoCompleteFilterMode.None, .HorizontalAlignment = HorizontalAlignment.Stretch}
        ' Each typed prefix is searched on the server, up to 25 hits. FilterMode None shows the
        ' returned list as is, with no second client-side filter.
        projectCombo.AsyncPopulator = Async Function(tekst As String, annuleer As System.Threading.CancellationToken)
                                          Dim r = Await diensten.Uren.ProjectenAsync(tekst, 25)
                                          Return r.Cast(Of Object)()
                                      End Function
        Dim cult = UrenTaal.Datumcultuur()
        ' Aangevinkte weekdagen (default ma–vr).
        Dim dagen = Enumerable.Range(0, 7).Select(Function(i)
                                                       ' Tag carries the actual Date read back at booking,
                                                       ' so the label formatted in cult is display only.
                                                       Return New CheckBox With {
                                                           .Content = maandag.AddDays(i).ToString("ddd dd/MM", cult),
                                                           .IsChecked = (i < 5), .Tag = maandag.AddDays(i), .Margin = New Thickness(0, 0, 10, 0)}
                                                   End Function).ToList
        Dim dagPanel As New WrapPanel
        For Each d In dagen : dagPanel.Children.Add(d) : Next
        Dim medewerkers = data.Medewerkers.Select(Function(m)
                                                      ' Tag holds the employee Id as an Integer. The CInt
                                                      ' casts in the crew handler and the booking loop
                                                      ' depend on that.
                                                      Return New CheckBox With {.Content = m.Naam, .Tag = m.Id, .Margin = New Thickness(0, 0, 12, 0), .MinWidth = 210}
                                                  End Function).ToList
        Dim medePanel As New WrapPanel
        For Each d In medewerkers : medePanel.Children.Add(d) : Next
        ' Vul-van-ploeg: kies een ploeg -> medewerkers vinken.
        Dim ploegCombo As New ComboBox With {
            .ItemsSource = (New List(Of String) From {"(kies een ploeg)"}).Concat(data.Ploegen.Select(Function(p) p.Naam)).ToList,
            .SelectedIndex = 0, .IsVisible = (data.Ploegen.Count > 0)}
        AddHandler ploegCombo.SelectionChanged, Sub(s, e)
                                                    ' Picking a crew overwrites every employee check.
                                                    ' Going back to the placeholder leaves the checks
                                                    ' unchanged.
                                                    If ploegCombo.SelectedIndex > 0 Then
                                                        Dim ids = data.Ploegen(ploegCombo.SelectedIndex - 1).Medewerkers
                                                        For Each d In medewerkers : d.IsChecked = ids.Contains(CInt(d.Tag)) : Next
                                                    End If
                                                End Sub
        ' Two time blocks per day. A block the user leaves empty is still read through
        ' UrenWeekView.LeesTijd at booking.
        Dim van1Tb As New TextBox With {.Text = "07:00"}
        Dim tot1Tb As New TextBox With {.Text = "12:00"}
        Dim van2Tb As New TextBox With {.Text = "12:30"}
        Dim tot2Tb As New TextBox With {.Text = "15:30"}
        Dim looncombo As New ComboBox With {
            .ItemsSource = data.Looncodes, .SelectedItem = data.Looncodes.FirstOrDefault(Function(x) x.Id = 1),
            .HorizontalAlignment = HorizontalAlignment.Stretch}
        Dim valCombo As New ComboBox With {
            .ItemsSource = UrenRegels.Validaties.Select(Function(v, i) If(i = 0, "(geen)", v)).ToList, .SelectedIndex = 0,
            .HorizontalAlignment = HorizontalAlignment.Stretch}
        Dim factCheck As New CheckBox With {.Content = "Te factureren"}
        Dim omsTb As New TextBox With {.Watermark = "omschrijving"}
        ' Shared between the project handler and the booking loop. It supplies Uurcode and Fase,
        ' which have no control of their own.
        Dim projectStandaard As ProjectStandaard = Nothing
        AddHandler projectCombo.SelectionChanged, Async Sub(s, e)
                                                      Dim gekozen = TryCast(projectCombo.SelectedItem, ProjectKeuze)
                                                      If gekozen Is Nothing Then projectStandaard = Nothing : Return
                                                      Dim std = Await diensten.Uren.ProjectStandaardAsync(gekozen.Id)
                                                      ' If the selection changed while the defaults were
                                                      ' loading, this result is dropped, so a slow older
                                                      ' reply cannot overwrite the newer project's
                                                      ' defaults.
                                                      If projectCombo.SelectedItem IsNot gekozen Then Return
                                                      projectStandaard = std
                                                      ' Clamps into the valid index range. With four
                                                      ' validations, 7 becomes 3 and -1 becomes 0.
                                                      valCombo.SelectedIndex = Math.Max(0, Math.Min(UrenRegels.Validaties.Length - 1, projectStandaard.Validatie))
                                                      factCheck.IsChecked = projectStandaard.Factureren
                                                      ' A Looncode of 0 means no project default, so the
                                                      ' current wage code stays.
                                                      If projectStandaard.Looncode <> 0 Then _
                                                          looncombo.SelectedItem = data.Looncodes.FirstOrDefault(Function(x) x.Id = projectStandaard.Looncode)
                                                      ' Fills the description only when empty, so text the
                                                      ' user typed is kept.
                                                      If omsTb.Text = "" Then omsTb.Text = projectStandaard.Omschrijving
                                                  End Sub
        ' Searches by the given id and selects only an exact Id match. Setting SelectedItem fires
        ' the handler above, which loads the defaults. Without a match, only the text is set, and
        ' the booking loop takes the id from that text.
        If projectId <> "" Then
            Dim lijst = Await diensten.Uren.ProjectenAsync(projectId, 10)
            Dim match = lijst.FirstOrDefault(Function(p) p.Id = projectId)
            If match IsNot Nothing Then
                projectCombo.SelectedItem = match
            Else
                projectCombo.Text = projectId
            End If
        End If

        ' Columns 1, 3 and 5 are spacers; the four time boxes sit in columns 0, 2, 4 and 6.
        Dim tijdGrid As New Grid With {.ColumnDefinitions = New ColumnDefinitions("*,8,*,16,*,8,*")}
        For Each v In {(van1Tb, 0), (tot1Tb, 2), (van2Tb, 4), (tot2Tb, 6)}
            Grid.SetColumn(v.Item1, v.Item2) : tijdGrid.Children.Add(v.Item1)
        Next
        Dim regel As New Grid With {.ColumnDefinitions = New ColumnDefinitions("*,8,*,8,Auto")}
        regel.Children.Add(Veld("Looncode", looncombo))
        Dim vw = Veld("Validatie", valCombo) : Grid.SetColumn(vw, 2) : regel.Children.Add(vw)
        factCheck.VerticalAlignment = VerticalAlignment.Bottom : Grid.SetColumn(factCheck, 4) : regel.Children.Add(factCheck)
        Dim panel As New StackPanel With {.Spacing = 10}
        panel.Children.Add(Veld("Project", projectCombo))
        panel.Children.Add(Veld("Dagen", dagPanel))
        panel.Children.Add(Veld("Tijden (leeg laten wat niet nodig is)", tijdGrid))
        panel.Children.Add(regel)
        panel.Children.Add(Veld("Omschrijving", omsTb))
        Dim medewerkersWrap As New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 8}
        medewerkersWrap.Children.Add(Kaart.CreateTextBlock("Medewerkers", "FieldLabel"))
        medewerkersWrap.Children.Add(ploegCombo)
        panel.Children.Add(medewerkersWrap)
        panel.Children.Add(New ScrollViewer With {.Content = medePanel, .MaxHeight = 220})
        Dim resultaatBox = Kaart.CreateTextBlock("", "Muted") : resultaatBox.TextWrapping = TextWrapping.Wrap
        panel.Children.Add(resultaatBox)

        ' The same panel is shown on each pass, so entered values survive an error message.
        Do
            Dim keuze = Await Dialoog.ToonAsync(vanaf, "Ploeg-ingave", panel, 760, "Annuleren", "Boeken")
            ' Result 1 is the "Boeken" button; any other result ends the dialog with False.
            If keuze <> 1 Then Return False
            ' Without a selected item, the id is the text before the first " · ", trimmed. For
            ' example, "1234 · Naam" gives "1234".
            Dim pid = If(TryCast(projectCombo.SelectedItem, ProjectKeuze)?.Id,
                If(projectCombo.Text, "").Split({" · "}, StringSplitOptions.None)(0).Trim)
            Dim gekozenDagen = (From d In dagen Where d.IsChecked Select CDate(d.Tag)).ToList
            Dim gekozenMedewerkers = (From m In medewerkers Where m.IsChecked Select CInt(m.Tag)).ToList
            ' Uurcode and Fase fall back to 0 when no project defaults have loaded.
            Dim lijn As New UrenLijn With {.ProjectId = pid,
                .Van1 = UrenWeekView.LeesTijd(van1Tb.Text), .Tot1 = UrenWeekView.LeesTijd(tot1Tb.Text),
                .Van2 = UrenWeekView.LeesTijd(van2Tb.Text), .Tot2 = UrenWeekView.LeesTijd(tot2Tb.Text),
                .Looncode = If(TryCast(looncombo.SelectedItem, Looncode)?.Id, 0), .Validatie = Math.Max(0, valCombo.SelectedIndex),
                .Factureren = factCheck.IsChecked.GetValueOrDefault, .Omschrijving = If(omsTb.Text, ""),
                .Uurcode = If(projectStandaard?.Uurcode, 0), .Fase = If(projectStandaard?.Fase, 0)}
            ' An empty project id never reaches the server; the message appears and the dialog
            ' reopens.
            If pid = "" Then resultaatBox.Text = "Kies een project." : Continue Do
            Dim res = Await diensten.Uren.PloegAsync(lijn, gekozenMedewerkers, gekozenDagen)
            ' An empty fout means success, and aangemaakt is the number of lines created.
            If res.fout = "" Then
                Await Dialoog.VraagAsync(vanaf, "Ploeg-ingave", VertaalFuncties.VtF($"{res.aangemaakt} lijnen geboekt op {pid}."), "OK")
                Return True
            Else
                resultaatBox.Text = res.fout
            End If
        Loop
    End Function

    ''' <summary>
    ''' Stacks a FieldLabel caption above the given control.
    ''' </summary>
    Private Function Veld(label As String, c As Control) As Control
        Dim p As New StackPanel With {.Spacing = 3}
        p.Children.Add(Kaart.CreateTextBlock(label, "FieldLabel")) : p.Children.Add(c) : Return p
    End Function

End Module
