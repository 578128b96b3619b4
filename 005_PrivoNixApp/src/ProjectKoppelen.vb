' Project linking for a document, done through dialogs. KiesAsync asks the link service for the
' document's current link, then opens the search dialog built by ZoekProjectAsync. From there it
' either unlinks, or fetches a second preview for the chosen project and hands it to
' OvernemenAsync, which lets the user tick what to take over and then links. KoppelStandaardAsync
' links straight away using the service's default take-over list. KiesVoorNieuwAsync only picks a
' project and returns it. In every case the result is a message string or a project, and an empty
' string means the user cancelled.
Imports System.Threading
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Interactivity
Imports Avalonia.Layout
Imports Avalonia.Media
Imports Avalonia.Threading
Imports PrivoNix.Documenten
Imports PrivoNix.Projecten

Public Module ProjectKoppelen
    ''' <summary>
    ''' Laat een project kiezen om aan het document te koppelen, of het huidige project loskoppelen.
    ''' Na de keuze van een project toont OvernemenAsync wat het project anders heeft dan het document,
    ''' en kies je wat je overneemt.
    ''' </summary>
    Public Async Function KiesAsync(vanaf As Control, diensten As Diensten, soort As String, nummer As String, klant As String, relatieId As Integer) As Task(Of String)
        Dim knoppen As String() = Nothing
        ' An empty project id asks only for the current link state, which is used below to decide
        ' the dialog title, the header text and the buttons.
        Dim projectKoppeling = Await diensten.Projectkoppeling.VoorbeeldAsync(soort, nummer, "")
        If projectKoppeling.Fout <> "" Then Return projectKoppeling.Fout
        ' The extra button appears only when a project is already linked. The last button stays
        ' "Verder", because ZoekProjectAsync uses the last button as the double-click default.
        If projectKoppeling.HuidigProject <> "" Then
            knoppen = {"Annuleren", "Project loskoppelen", "Verder"}
        Else
            knoppen = {"Annuleren", "Verder"}
        End If
        Dim project = Await ZoekProjectAsync(vanaf, diensten, If(projectKoppeling.HuidigProject <> "", "Ander project", "Project koppelen"),
                                             If(projectKoppeling.HuidigProject <> "", VtF($"Nu gekoppeld aan project {projectKoppeling.HuidigProject} {projectKoppeling.HuidigProjectNaam}").Trim & ".", ""), "Kies het project. Daarna zie je wat het project anders heeft dan dit document, en kies je wat je overneemt.",
                                              klant, relatieId, knoppen)
        ' Item1 is the caption of the pressed button, so this check and the next one rely on the
        ' captions matching the knoppen array exactly.
        If project.Item1 = "" Then Return "" ' geannuleerd
        If project.Item1 = "Project loskoppelen" Then
            Dim antwoord = Await Dialoog.VraagAsync(vanaf, "Project loskoppelen?",
                                              VtF($"Het document hangt daarna niet meer aan project {projectKoppeling.HuidigProject}. De andere gegevens (klant, adres, prijzen) blijven zoals ze zijn."),
                                              {"Annuleren", "Loskoppelen"})
            ' Index 1 is "Loskoppelen"; index 0 and any other result leave the link unchanged.
            If antwoord <> 1 Then Return ""

            ' An empty project id with no take-over keys is the unlink request.
            Dim fout = Await diensten.Projectkoppeling.KoppelAsync(soort, nummer, "", Nothing)
            Return If(fout <> "", Vt("Niet losgekoppeld: ") & fout,
             VtF($"Losgekoppeld van project {projectKoppeling.HuidigProject}."))
        End If

        ' A button other than cancel was pressed, but no list item was selected, for example
        ' because the search found nothing.
        If project.Item2 Is Nothing Then Return "Geen project gekozen."
        Dim projectId = project.Item2.Id
        ' A second preview, now with the chosen project id, supplies the differences (Wijzigingen)
        ' and lock state that OvernemenAsync shows.
        Dim nieuweKoppeling = Await diensten.Projectkoppeling.VoorbeeldAsync(soort, nummer, projectId)
        If nieuweKoppeling.Fout <> "" Then Return nieuweKoppeling.Fout

        Return Await OvernemenAsync(vanaf, diensten, soort, nummer, nieuweKoppeling)
    End Function


    ''' <summary>
    ''' Laat een project kiezen voor een nieuw document. Geeft het gekozen project terug, of Nothing
    ''' als er geannuleerd wordt.
    ''' </summary>
    Public Async Function KiesVoorNieuwAsync(vanaf As Control, diensten As Diensten) As Task(Of ProjectKort)
        ' With an empty client and relatieId 0, the extra client search is skipped and no row gets
        ' the "same client" marker.
        Dim project = Await ZoekProjectAsync(vanaf, diensten, "Project kiezen", "", "Kies het project: de klant wordt de klant van het project, en het document neemt de gegevens van het project over (werfadres, btw, betalingstermijn, prijzen…). Het document wordt daarvoor meteen bewaard.",
                                              "", 0, {"Annuleren", "Kiezen"})
        ' Any other button gives Nothing. "Kiezen" can still give Nothing when no row was
        ' selected.
        Return If(project.Item1 = "Kiezen", project.Item2, Nothing)
    End Function

    ''' <summary>
    ''' Links without showing the take-over choices and applies the preview's Standaard list. The
    ''' returned message tells the user that other choices are made by clicking the project.
    ''' </summary>
    Public Async Function KoppelStandaardAsync(vanaf As Control, diensten As Diensten, soort As String, nummer As String, projectId As String) As Task(Of String)
        Dim projectKoppeling = Await diensten.Projectkoppeling.VoorbeeldAsync(soort, nummer, projectId)
        If projectKoppeling.Fout <> "" Then Return Vt("Niet gekoppeld: ") & projectKoppeling.Fout
        ' AndAlso means the confirmation is asked only for a locked project; any answer other than
        ' index 1 aborts before anything is linked.
        If projectKoppeling.Vergrendeld AndAlso Await Dialoog.VraagAsync(vanaf,
                        VtF($"Project {projectKoppeling.ProjectId} is vergrendeld"), "Er kan niets meer op geboekt worden. Toch koppelen?",
                        {"Niet koppelen", "Koppelen"}) <> 1 Then Return "Niet gekoppeld: het project is vergrendeld."

        Dim overnamelijst = projectKoppeling.Standaard

        ' Only the keys are sent to the service; the titles are used just for the message below.
        Dim fout = Await diensten.Projectkoppeling.KoppelAsync(soort, nummer, projectKoppeling.ProjectId, overnamelijst.Select(Function(x) x.Sleutel))
        If fout <> "" Then Return Vt("Niet gekoppeld: ") & fout

        Dim t = VtF($"Gekoppeld aan project {projectKoppeling.ProjectId}")
        ' Titles are lower-cased and joined with ", ". With an empty Standaard list, no
        ' "overgenomen" part is added.
        Dim o = If(overnamelijst.Count > 0, VtF($"; overgenomen: {String.Join(", ", overnamelijst.Select(Function(x) Vt(x.Titel).ToLowerInvariant))}"), "")
        Return t & o & Vt(". Andere keuzes: klik op het project.")
    End Function

#Region " Eigen code "
    ''' <summary>
    ''' Opent een dialoog met een zoekveld en een lijst van overeenkomende projecten. Er wordt gezocht
    ''' tijdens het typen; projecten van dezelfde klant komen bovenaan.
    ''' Eenmaal de dialoog afgesloten wordt een Tuple teruggegeven met de gekozen knop en het geselecteerde
    ''' project, of ("", Nothing) als er geannuleerd wordt.
    ''' </summary>
    Private Async Function ZoekProjectAsync(vanaf As Control, diensten As Diensten, titel As String, bovenaan As String, uitlegTekst As String,
                                      klant As String, relatieId As Integer, knoppen As String()) As Task(Of (String, ProjectKort))
        ' Declared up front so the timer and event lambdas below capture these same variables;
        ' zoekBron and lastGeladenProjecten are reassigned inside them.
        Dim zoeken As TextBox = Nothing
        Dim timer As DispatcherTimer = Nothing
        Dim zoekBron As CancellationTokenSource = Nothing
        Dim lijst As ListBox = Nothing
        Dim defaultKnop As String = Nothing, gekozen As String = Nothing
        Dim lastGeladenProjecten As List(Of ProjectKort) = Nothing

        zoeken = New TextBox With {.Watermark = "Zoek op projectnummer, omschrijving, klant of dossier"}
        lijst = New ListBox With {.Height = 320}
        zoekBron = Nothing
        lastGeladenProjecten = New List(Of ProjectKort)
        ' Debounce interval: a search runs 250 ms after the last keystroke, because TextChanged
        ' restarts the timer.
        timer = New DispatcherTimer With {.Interval = TimeSpan.FromMilliseconds(250)}

        AddHandler timer.Tick, Async Sub(s, e)
                                   ' Stopping first makes each tick a one-shot until the text
                                   ' changes again.
                                   timer.Stop()
                                   ZoekVak.StopVorige(zoekBron)
                                   Dim bron = New CancellationTokenSource
                                   zoekBron = bron
                                   Try
                                       ' Each tick replaces the previous search: the old token is
                                       ' cancelled and a new source is kept in zoekBron, so only the
                                       ' newest query may fill the list.
                                       Dim tekst = If(zoeken.Text, "").Trim
                                       ' The typed query returns at most 60 projects.
                                       Dim projecten = Await diensten.Projecten.ZoekAsync(tekst, 60, bron.Token)
                                       ' With an empty query and a known client, the client's
                                       ' projects are fetched by name (at most 40), kept only when
                                       ' KlantId matches, and put first. Projects already among
                                       ' them are dropped from the general list, so each Id
                                       ' appears once.
                                       If tekst = "" AndAlso klant <> "" Then
                                           Dim relatieProjecten = Await diensten.Projecten.ZoekAsync(klant, 40, bron.Token)
                                           Dim relProjecten = relatieProjecten.Where(Function(x) x.KlantId = relatieId).ToList
                                           projecten = relProjecten.Concat(projecten.Where(Function(x) Not relProjecten.Any(Function(y) y.Id = x.Id))).ToList
                                       End If

                                       ' OrderBy is stable, so projects of the same client move to
                                       ' the top while each group keeps its search order.
                                       projecten = projecten.OrderBy(Function(x) If(x.KlantId = relatieId, 0, 1)).ToList
                                       ' Checked after all awaits, so a search that has been
                                       ' replaced never overwrites the list or
                                       ' lastGeladenProjecten.
                                       If bron.IsCancellationRequested Then Return
                                       ' Kept so the Tag of the selected row can be mapped back to
                                       ' a ProjectKort when the dialog closes.
                                       lastGeladenProjecten = projecten
                                       lijst.ItemsSource = projecten.Select(Function(p) New ListBoxItem With {.Content = New TextBlock With {
                                           .Text = $"{p.Id} · {p.Omschrijving}" & If(p.Klant <> "", $" · {p.Klant}", "") &
                                               If(relatieId <> 0 AndAlso p.KlantId = relatieId, Vt("  ✓ zelfde klant"), ""), .TextTrimming = TextTrimming.CharacterEllipsis},
                                                                            .Tag = p.Id}).ToList
                                       ' Preselecting the first row lets the default button or a
                                       ' double-click take it without an extra click.
                                       If projecten.Count > 0 Then lijst.SelectedIndex = 0
                                   Catch ex As OperationCanceledException
                                       'negeren
                                   Catch ex As Exception
                                       ' The error replaces the list with a single disabled row,
                                       ' so no project can be selected from it.
                                       lijst.ItemsSource = {New ListBoxItem With {.Content = Vt("Zoeken lukte niet: ") & ex.Message, .IsEnabled = False}}
                                   End Try
                               End Sub

        AddHandler zoeken.TextChanged, Sub(s, e)
                                           timer.Stop()
                                           timer.Start()
                                       End Sub

        ' Started once on open so the list is filled for the empty query before anything is typed.
        timer.Start()
        Dim inhoud = New StackPanel With {.Spacing = 8}
        If bovenaan <> "" Then inhoud.Children.Add(Kaart.CreateTextBlock(bovenaan, "FieldLabel"))
        Dim tekstUit = Kaart.CreateTextBlock(uitlegTekst, "Muted")
        tekstUit.TextWrapping = TextWrapping.Wrap
        inhoud.Children.Add(tekstUit)
        inhoud.Children.Add(zoeken)
        inhoud.Children.Add(lijst)

        ' The last button acts as the default: in KiesAsync that is "Verder", in
        ' KiesVoorNieuwAsync "Kiezen".
        defaultKnop = knoppen(knoppen.Length - 1)
        ' dubbelklikken = selecteer en bevestig
        AddHandler lijst.DoubleTapped, Sub(s, e) Dialoog.KlikKnop(lijst, defaultKnop)

        ' Posted at background priority instead of called directly, so focusing waits until the
        ' dialog content has been shown.
        Dispatcher.UIThread.Post(Sub() zoeken.Focus(), DispatcherPriority.Background)
        Dim keuze = Await Dialoog.ToonAsync(vanaf, titel, inhoud, 720, knoppen)
        ' Stops further ticks once the dialog is closed.
        timer.Stop()

        ' Index 0 is the first button, "Annuleren" in every caller here, and a negative result is
        ' treated the same way.
        If keuze <= 0 Then Return ("", Nothing)

        ' The Tag holds the project Id, which is looked up in the last loaded list. When nothing
        ' is selected or a row is missing, Item2 is Nothing.
        gekozen = TryCast(TryCast(lijst.SelectedItem, ListBoxItem)?.Tag, String)
        Return (knoppen(keuze), lastGeladenProjecten.FirstOrDefault(Function(x) x.Id = gekozen))
    End Function

    ''' <summary>
    ''' Toont een overzicht van alles wat het project anders heeft dan het document, laat kiezen wat
    ''' overgenomen wordt, en koppelt het project. Het werfadres kan enkel samen met de klant overgenomen worden.
    ''' </summary>
    Private Async Function OvernemenAsync(vanaf As Control, diensten As Diensten, soort As String, nummer As String, v As ProjectKoppeling) As Task(Of String)
        ' A locked project is only warned about inline here; the Koppelen button below is the
        ' confirmation.
        Dim projectId = v.ProjectId
        Dim inhoud = New StackPanel With {.Spacing = 10}
        If v.Vergrendeld Then
            Dim locked = Kaart.CreateTextBlock(VtF($"Project {v.ProjectId} is vergrendeld: er kan niets meer op geboekt worden. Toch koppelen?"), "FieldLabel")
            locked.Foreground = Thema.Borstel("#C53030")
            locked.TextWrapping = TextWrapping.Wrap
            inhoud.Children.Add(locked)
        End If
        ' Each change is paired with its checkbox so the ticked ones can be read after the dialog
        ' closes.
        Dim rijen As New List(Of (ProjectOvername, CheckBox))
        If v.Wijzigingen.Count = 0 Then
            inhoud.Children.Add(Kaart.CreateTextBlock("Het project heeft niets anders dan dit document: enkel het project wordt gekoppeld.", "Muted"))
        Else
            Dim intro = Kaart.CreateTextBlock("Het project heeft andere gegevens. Vink aan wat je op dit document wil overnemen:", "Muted")
            intro.TextWrapping = TextWrapping.Wrap
            inhoud.Children.Add(intro)

            For Each p In v.Wijzigingen
                Dim blok = New StackPanel With {.Spacing = 2}
                ' The initial tick comes from the preview's Aan value.
                Dim wijzigBox = New CheckBox With {.IsChecked = p.Aan, .Content = New TextBlock With {.Text = Vt(p.Titel), .FontWeight = FontWeight.SemiBold}}
                blok.Children.Add(wijzigBox)
                Dim vanTot = Kaart.CreateTextBlock($"{p.Nu}  →  {p.Wordt}", "Muted")
                vanTot.TextWrapping = TextWrapping.Wrap
                vanTot.Margin = New Thickness(28, 0, 0, 0)
                blok.Children.Add(vanTot)
                If p.Uitleg <> "" Then
                    Dim u = Kaart.CreateTextBlock(p.Uitleg, "Muted")
                    u.TextWrapping = TextWrapping.Wrap
                    u.FontSize = 12
                    u.Margin = New Thickness(28, 0, 0, 0)
                    blok.Children.Add(u)
                End If
                inhoud.Children.Add(blok)
                rijen.Add((p, wijzigBox))
            Next
        End If

        ' When a key is missing, FirstOrDefault yields a default tuple whose checkbox is Nothing,
        ' so the rule below applies only when both rows exist.
        Dim klantCheck = rijen.FirstOrDefault(Function(x) x.Item1.Sleutel = "klant").Item2
        Dim adresCheck = rijen.FirstOrDefault(Function(x) x.Item1.Sleutel = "werfadres").Item2
        If klantCheck IsNot Nothing AndAlso adresCheck IsNot Nothing Then
            ' The address box is enabled only while the client box is ticked. Unticking the client
            ' also unticks and disables the address, so the address can never be sent without the
            ' client.
            Dim volgAdres = New NoArgAction(Sub()
                                          adresCheck.IsEnabled = klantCheck.IsChecked.GetValueOrDefault
                                          If Not adresCheck.IsEnabled Then adresCheck.IsChecked = False
                                      End Sub)
            AddHandler klantCheck.IsCheckedChanged, Sub(s, e)
                                                        volgAdres()
                                                        ' Ticking the client also ticks the address, which
                                                        ' the user can still untick.
                                                        If klantCheck.IsChecked.GetValueOrDefault Then adresCheck.IsChecked = True
                                                    End Sub
            ' Run once so the starting state follows the initial Aan values, for example client
            ' off with address on ends as address off and disabled.
            volgAdres()
        End If

        ' Only index 1, "Koppelen", links; cancelling links nothing and returns an empty string.
        If 1 <> Await Dialoog.ToonAsync(vanaf, VtF($"Project {v.ProjectId} {v.Project}").Trim, New ScrollViewer With {.Content = inhoud, .MaxHeight = 560}, 720,
                               {"Annuleren", "Koppelen"}) Then Return ""

        ' Only ticked rows are sent; a disabled address box is always unticked by volgAdres.
        Dim meenemen = rijen.Where(Function(x) x.Item2.IsChecked.GetValueOrDefault).Select(Function(x) x.Item1).ToList
        Dim fout = Await diensten.Projectkoppeling.KoppelAsync(soort, nummer, projectId, meenemen.Select(Function(x) x.Sleutel))
        If fout <> "" Then Return Vt("Niet gekoppeld: ") & fout

        Dim t = VtF($"Gekoppeld aan project {v.ProjectId}")
        Dim o = If(meenemen.Count > 0, VtF($"; overgenomen: {String.Join(", ", meenemen.Select(Function(x) Vt(x.Titel).ToLowerInvariant))}"), "")
        Return t & o & "."
    End Function
#End Region
End Module
