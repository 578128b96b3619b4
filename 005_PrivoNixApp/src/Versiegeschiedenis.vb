' Records saved states of invoices, credit notes and sales quotes through the version service on
' diensten, and shows a dialog to browse and restore those states. A kind that VersieSoort maps to
' an empty string makes recording do nothing, and recording failures never reach the caller. The
' dialog fetches the versions once, then keeps a timeline slider sorted by Id and a list in the
' service's order pointing at the same version, coordinated through shared local variables. Each
' selection loads the difference with the present state. A successful restore closes the dialog
' and makes ToonAsync return True so the caller can reload.
Imports System.Globalization
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Controls.Primitives
Imports Avalonia.Layout
Imports Avalonia.Media
Imports PrivoNix.Documenten

''' <summary>
''' De versiegeschiedenis van documenten: elke opgeslagen stand vastleggen,
''' een tijdlijn tonen met wat er sinds een versie veranderde, en een vorige
''' stand terugzetten.
''' </summary>
Public Module Versiegeschiedenis

    Private ReadOnly Be As CultureInfo = CultureInfo.GetCultureInfo("nl-BE")

    ''' <summary>
    ''' De documentsoort voor de versiegeschiedenis: factuur, creditnota of
    ''' verkoopofferte; voor elke andere soort een lege tekst.
    ''' </summary>
    Public Function VersieSoort(projectSoort As String) As String
        ' Only these three kinds pass through unchanged; any other value yields "", which
        ' VastleggenAsync treats as a reason not to record.
        Dim soort As String
        Select Case projectSoort
            Case "factuur", "creditnota", "verkoopofferte"
                soort = projectSoort
            Case Else
                soort = ""
        End Select
        Return soort
    End Function

    ''' <summary>
    ''' Builds one list row: a bold line with time, author ("?" when Wie is empty) and source, then
    ''' the summary below it in small, wrapped, muted text.
    ''' </summary>
    Private Function Regel(v As DocumentVersie) As Control
        Dim panel As New StackPanel() With {.Spacing = 1}
        panel.Children.Add(New TextBlock() With {
            .Text = $"{v.Tijd:dd/MM/yyyy HH:mm} · {If(v.Wie <> "", v.Wie, "?")} · {BronTekst(v.Bron)}",
            .FontWeight = FontWeight.SemiBold})
        Dim samenvatting = Kaart.CreateTextBlock(v.Samenvatting, "Muted")
        samenvatting.TextWrapping = TextWrapping.Wrap
        samenvatting.FontSize = 12
        panel.Children.Add(samenvatting)
        Return panel
    End Function

    Private Function BronTekst(b As String) As String
        Dim tekst As String
        ' ERP and TALTENIX get a fixed phrase; any other source is shown lowercased, so "IMPORT"
        ' appears as "import".
        Select Case b
            Case "ERP"
                tekst = Vt("in de ERP")
            Case "TALTENIX"
                tekst = Vt("in TALTENIX (of elders)")
            Case Else
                tekst = b.ToLowerInvariant()
        End Select
        Return tekst
    End Function

    Private Function Kort(t As String) As String
        ' Both CR and LF become spaces, so a CRLF pair leaves two spaces; Nothing is treated as
        ' empty.
        t = If(t, "").Replace(vbCr, " ").Replace(vbLf, " ")
        If t = "" Then Return Vt("(leeg)")
        ' Longer values keep their first 120 characters plus an ellipsis, so a 150-character value
        ' is shown as 121 characters. Whitespace-only text is not empty and is shown as it is.
        Return If(t.Length > 120, t.Substring(0, 120) & "…", t)
    End Function

    ''' <summary>
    ''' Legt de huidige (opgeslagen) stand van het document vast in de
    ''' versiegeschiedenis. Zonder soort, nummer of versiedienst gebeurt er
    ''' niets; een fout bij het vastleggen wordt genegeerd.
    ''' </summary>
    Public Async Function VastleggenAsync(diensten As Diensten, soort As String, nummer As String, bron As String) As Task
        ' An empty soort is what VersieSoort returns for unsupported kinds, so those documents
        ' never get history entries.
        If soort = "" OrElse String.IsNullOrWhiteSpace(nummer) OrElse diensten.Versies Is Nothing Then Return
        ' Every exception is swallowed, so a failed recording is invisible to the caller.
        Try : Await diensten.Versies.VastleggenAsync(soort, nummer, bron) : Catch : End Try
    End Function

    ''' <summary>
    ''' Opent de versiegeschiedenis: een tijdlijn en een lijst van versies, met
    ''' rechts wat er sinds de gekozen versie veranderde. Wie mag wijzigen, kan
    ''' de gekozen versie terugzetten; de huidige stand blijft dan in de
    ''' geschiedenis. Geeft <c>True</c> bij een teruggezette stand, opdat het
    ''' formulier verse gegevens laadt.
    ''' </summary>
    Public Async Function ToonAsync(
            vanaf As Control, diensten As Diensten, soort As String,
            nummer As String, magWijzigen As Boolean) As Task(Of Boolean)
        Dim versies As List(Of DocumentVersie) = Nothing
        Dim fout = ""
        ' A read failure is shown with its message, and the history dialog is never opened.
        Try
            versies = Await diensten.Versies.LijstAsync(soort, nummer)
        Catch ex As Exception
            fout = ex.Message
        End Try
        If fout <> "" Then
            Await Dialoog.VraagAsync(vanaf, "Geschiedenis",
                Vt("De geschiedenis lezen lukte niet: ") & fout, "Sluiten")
            Return False
        End If
        If versies.Count = 0 Then
            Await Dialoog.VraagAsync(vanaf, "Geschiedenis",
                "Er is nog geen geschiedenis van dit document.", "Sluiten")
            Return False
        End If

        ' An empty string means restoring is allowed; any other text is the reason it is not.
        ' Because If evaluates only the chosen branch, the service is asked only when the user may
        ' edit.
        Dim terugzettingFout As String =
            If(Not magWijzigen, "Je mag dit document niet wijzigen.",
               Await diensten.Versies.KanTerugzettenAsync(soort, nummer))

        ' The slider works on this copy sorted by ascending Id, so position 0 is the oldest
        ' version and the last position the newest. The list keeps the service's order, and the
        ' code below treats versies(0) as the current state.
        Dim gesorteerd = versies.OrderBy(Function(v) v.Id).ToList()
        ' Snapping to ticks of 1 keeps Value a whole index into gesorteerd: with five versions the
        ' range is 0 to 4 and the thumb starts at 4. With a single version the slider is disabled.
        Dim tijdlijn = New Slider() With {
            .Minimum = 0, .Maximum = Math.Max(0, gesorteerd.Count - 1),
            .TickFrequency = 1, .IsSnapToTickEnabled = True,
            .TickPlacement = TickPlacement.BottomRight,
            .IsEnabled = gesorteerd.Count > 1,
            .Value = gesorteerd.Count - 1}

        ' Labels under the slider's ends: the oldest version's time on the left and "nu" on the
        ' right.
        Dim eerste As New Grid() With {.ColumnDefinitions = New ColumnDefinitions("*,*")}
        Dim eersteTekst = Kaart.CreateTextBlock(gesorteerd.First().Tijd.ToString("dd/MM/yyyy HH:mm"), "Muted")
        Dim laatsteTekst = Kaart.CreateTextBlock("nu", "Muted")
        laatsteTekst.HorizontalAlignment = HorizontalAlignment.Right
        eerste.Children.Add(eersteTekst)
        Grid.SetColumn(laatsteTekst, 1)
        eerste.Children.Add(laatsteTekst)

        Dim lijst As New ListBox() With {.Height = 380, .Width = 380}
        ' Each item carries its version in Tag, and items follow versies order, so a list index
        ' equals a versies index, which the slider handler relies on.
        lijst.ItemsSource = versies.Select(Function(v) _
            New ListBoxItem() With {.Tag = v, .Content = Regel(v)}).ToList()

        Dim inhoud = Kaart.CreateTextBlock("", "FieldLabel")
        inhoud.TextWrapping = TextWrapping.Wrap
        Dim bijlage As New StackPanel() With {.Spacing = 4}
        ' Stays disabled until a version other than the current one is chosen and restoring is
        ' allowed.
        Dim terugzetten As New Button() With {.Content = "Terugzetten naar deze versie",
            .IsEnabled = False}
        terugzetten.Classes.Add("Secondary")
        ' When restoring is blocked, the tooltip and the text above the timeline give the reason
        ' instead of the explanation.
        ToolTip.SetTip(terugzetten, If(terugzettingFout <> "", terugzettingFout,
            "Het document wordt weer zoals in deze versie (kop, lijnen en teksten). De huidige stand blijft in de geschiedenis staan, zodat je ook dit ongedaan kan maken."))
        Dim terugzetText = Kaart.CreateTextBlock(If(terugzettingFout <> "",
            Vt("Terugzetten kan niet: ") & Vt(terugzettingFout),
            "Kies een versie op de tijdlijn of in de lijst; rechts zie je wat er sindsdien veranderde."), "Muted")
        terugzetText.TextWrapping = TextWrapping.Wrap

        ' The synchroniserend flag stops the list and the timeline from updating each other in
        ' a loop. When the slider moves, it sets the list selection with the flag raised. The
        ' list handler then still loads that version but does not write the slider back.
        ' verzoek counts the difference requests: only the last one fills the panel.
        Dim toegepast = False, synchroniserend = False, verzoek = 0
        ' Fills the right-hand panel for a chosen version; the list handler calls it and awaits
        ' it.
        Dim binnengeladen As ValueReader(Of DocumentVersie, Task) =
            Async Function(v)
                ' The counter rises on every call, even for the current version, so a slower
                ' comparison started earlier finds its number outdated and drops its result.
                ' Example: choose A (request 1), then B (request 2) before A returns; A's answer
                ' sees 1 <> 2 and is discarded.
                verzoek += 1
                Dim dit = verzoek
                inhoud.Text = $"{v.Tijd:dd/MM/yyyy HH:mm} · {If(v.Wie <> "", v.Wie, "?")} · {BronTekst(v.Bron)}"
                bijlage.Children.Clear()
                Dim isLaatste = (versies(0).Id = v.Id)
                terugzetten.IsEnabled = (terugzettingFout = "" AndAlso Not isLaatste)

                ' The current state needs no comparison, so nothing is fetched and restoring stays
                ' disabled.
                If isLaatste Then
                    bijlage.Children.Add(Kaart.CreateTextBlock("Dit is de huidige stand.", "Muted"))
                    Return
                End If
                bijlage.Children.Add(Kaart.CreateTextBlock("Laden…", "Muted"))

                Try
                    Dim verschil As List(Of VersieVerschil)
                    verschil = Await diensten.Versies.VerschilAsync(soort, nummer, v.Id)
                    ' Checked again after the await, because another selection may have started
                    ' meanwhile.
                    If dit <> verzoek Then Return
                    bijlage.Children.Clear()
                    If verschil.Count = 0 Then
                        bijlage.Children.Add(Kaart.CreateTextBlock("Geen verschil met nu.", "Muted"))
                        Return
                    End If
                    ' The count covers all changes, including those cut off by the limits below.
                    bijlage.Children.Add(Kaart.CreateTextBlock(VtF($"Sindsdien veranderd ({verschil.Count}): toen → nu"), "Muted"))

                    ' Changes are grouped by Waar in the order the keys first appear. At most 60
                    ' groups with 20 lines each are shown, so a group with 25 changes shows 20
                    ' lines.
                    For Each groep In verschil.GroupBy(Function(x) x.Waar).Take(60)
                        Dim groepskop = Kaart.CreateTextBlock(groep.Key, "FieldLabel")
                        groepskop.Margin = New Thickness(0, 6, 0, 0)
                        bijlage.Children.Add(groepskop)
                        For Each x In groep.Take(20)
                            Dim tekst = Kaart.CreateTextBlock($"{Vt(x.Veld)}: {Kort(x.Toen)}  →  {Kort(x.Nu)}")
                            tekst.TextWrapping = TextWrapping.Wrap
                            tekst.Margin = New Thickness(12, 0, 0, 0)
                            bijlage.Children.Add(tekst)
                        Next
                    Next
                Catch ex As Exception
                    ' A stale failure is dropped just like a stale result.
                    If dit <> verzoek Then Return
                    bijlage.Children.Clear()
                    bijlage.Children.Add(Kaart.CreateTextBlock(Vt("Vergelijken lukte niet: ") & ex.Message, "Muted"))
                End Try
            End Function

        AddHandler lijst.SelectionChanged, Async Sub(s, e)
                                               ' A cleared selection or an item without a version
                                               ' tag ends here, leaving the panel unchanged.
                                               Dim v = TryCast(TryCast(lijst.SelectedItem, ListBoxItem)?.Tag, DocumentVersie)
                                               If v Is Nothing Then Return
                                               If Not synchroniserend Then
                                                   synchroniserend = True
                                                   ' Every listed version is also in gesorteerd, so
                                                   ' First finds it. The slider moves to that position,
                                                   ' and the raised flag makes the slider's own handler
                                                   ' ignore the change.
                                                   tijdlijn.Value = gesorteerd.IndexOf(gesorteerd.First(Function(x) x.Id = v.Id))
                                                   synchroniserend = False
                                               End If
                                               Await binnengeladen(v)
                                           End Sub
        AddHandler tijdlijn.PropertyChanged, Sub(s, e)
                                                 ' PropertyChanged fires for every property, so only
                                                 ' Value changes are handled, and none while the list
                                                 ' is driving the slider.
                                                 If e.Property IsNot RangeBase.ValueProperty OrElse synchroniserend Then Return
                                                 Dim i = CInt(tijdlijn.Value)
                                                 If i < 0 OrElse i >= gesorteerd.Count Then Return
                                                 synchroniserend = True
                                                 ' Maps the slider position to the list by Id;
                                                 ' setting SelectedIndex raises SelectionChanged,
                                                 ' which loads that version's difference.
                                                 lijst.SelectedIndex = versies.FindIndex(Function(x) x.Id = gesorteerd(i).Id)
                                                 synchroniserend = False
                                             End Sub
        AddHandler terugzetten.Click, Async Sub(s, e)
                                          Dim gekozen = TryCast(TryCast(lijst.SelectedItem, ListBoxItem)?.Tag, DocumentVersie)
                                          If gekozen Is Nothing Then Return
                                          ' Only a result of 1, matching the second button
                                          ' "Terugzetten", counts as consent; cancelling leaves
                                          ' everything unchanged.
                                          Dim doetHet = Await Dialoog.VraagAsync(vanaf, "Terugzetten?",
                                              VtF($"Het document wordt weer zoals op {gekozen.Tijd:dd/MM/yyyy HH:mm} ({If(gekozen.Wie <> "", gekozen.Wie, "?")}). ") &
                                              Vt("De huidige stand blijft in de geschiedenis, zodat je dit ook ongedaan kan maken."),
                                              "Annuleren", "Terugzetten") = 1
                                          If Not doetHet Then Return
                                          Dim foutmelding = ""
                                          Try
                                              ' The service returns an empty string on success and
                                              ' a message otherwise; an exception's message is
                                              ' treated the same way.
                                              foutmelding = Await diensten.Versies.TerugzettenAsync(soort, nummer, gekozen.Id)
                                          Catch ex As Exception
                                              foutmelding = ex.Message
                                          End Try
                                          ' On failure the message is shown and the history dialog
                                          ' stays open.
                                          If foutmelding <> "" Then
                                              Await Dialoog.VraagAsync(vanaf, "Niet teruggezet", foutmelding, "Sluiten")
                                              Return
                                          End If
                                          ' The flag is set before closing, so ToonAsync returns
                                          ' True once the awaited dialog ends.
                                          toegepast = True
                                          Dialoog.KlikKnop(vanaf, "Sluiten")
                                      End Sub

        Dim paneel As New StackPanel() With {.Spacing = 8}
        paneel.Children.Add(inhoud)
        paneel.Children.Add(New ScrollViewer() With {.Content = bijlage, .Height = 300})
        paneel.Children.Add(terugzetten)

        ' The list sits in an auto-sized column, then comes a 16-pixel gap, and the detail panel
        ' takes the rest.
        Dim deel As New Grid() With {.ColumnDefinitions = New ColumnDefinitions("Auto,16,*")}
        deel.Children.Add(lijst)
        Grid.SetColumn(paneel, 2)
        deel.Children.Add(paneel)

        Dim kolom As New StackPanel() With {.Spacing = 8}
        kolom.Children.Add(terugzetText)
        kolom.Children.Add(tijdlijn)
        kolom.Children.Add(eerste)
        kolom.Children.Add(deel)

        If versies.Count > 0 Then
            ' Starts on the entry after versies(0) when there is more than one. This selection
            ' syncs the slider and loads that version's difference.
            lijst.SelectedIndex = If(versies.Count > 1, 1, 0)
        End If
        ' Waits until the dialog closes, either by the user or after a successful restore, then
        ' reports whether a restore happened.
        Await Dialoog.ToonAsync(vanaf, VtF($"Geschiedenis van {nummer}"), kolom, 1000, "Sluiten")
        Return toegepast
    End Function
End Module
