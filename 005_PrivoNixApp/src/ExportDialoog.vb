' Builds and runs a modal editor for one scheduled export, assembling its Avalonia controls in
' code and then looping over a button dialog until the user closes, deletes or saves. The controls
' share closure state: the mutable `instelling` view settings are read from the export's JSON and
' replaced when the source changes or columns are picked. They drive the column button label and
' the period combo, and they are serialized into `Weergave` on save. Each pass validates the input
' and copies the field values onto the export itself or, for a trial, onto a fresh object. It then
' calls the trial, save or save-and-run services, and failed validation returns to the same dialog
' with the entered values intact.
Imports System.Text.Json
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Interactivity
Imports Avalonia.Layout
Imports Avalonia.Platform.Storage
Imports PrivoNix.Data
Imports PrivoNix.Lijsten

''' <summary>
''' De dialoog waarin je een datapush (een geplande export, hier kortweg "export" genoemd) bewerkt:
''' welke gegevens, naar welke map en welk bestand, in welk formaat en wanneer. Hetzelfde scherm
''' voor nieuw en bewerken; een bestaande export kan ook verwijderd worden. Leest en bewaart via
''' <c>Diensten.Exports</c>.
''' </summary>
Public Module ExportDialoog

    ''' <summary>
    ''' Toont de dialoog voor de export <paramref name="x"/>. Geeft True na het bewaren (of na de
    ''' bevestigde verwijdering), False bij Sluiten. <paramref name="weergaveNu"/> is de open
    ''' weergave en <paramref name="weergaveNaam"/> diens naam. Zonder open weergave kies je de
    ''' bron, de kolommen en de periode in de dialoog zelf.
    ''' </summary>
    Public Async Function BewerkAsync(vanaf As Control, d As Diensten, x As GeplandeExport,
            Optional weergaveNu As String = Nothing, Optional weergaveNaam As String = "") As Task(Of Boolean)
        ' An Id of 0 marks an unsaved export. Without an open view (`eigen`), source, columns and
        ' period are chosen here; with one, those fields stay hidden and the "overnemen" checkbox
        ' is shown instead.
        Dim nieuw = x.Id = 0,
            eigen = weergaveNu Is Nothing                            ' geen open weergave: bron, kolommen en periode hier kiezen
        ' The source can only be picked for a new export, so an existing export keeps its Scherm.
        Dim scherm As New ComboBox() With {.HorizontalAlignment = HorizontalAlignment.Stretch,
            .ItemsSource = WeergaveExport.Schermen.Select(Function(s) s.Item2).ToList, .IsEnabled = nieuw}
        ' FindIndex gives -1 when the stored key is not in Schermen, for example on a new export,
        ' and Math.Max turns that into the first entry.
        scherm.SelectedIndex = Math.Max(0, Array.FindIndex(WeergaveExport.Schermen,
            Function(s) s.Item1 = x.Scherm))
        ' De bewaarde weergave van de export: kolommen, filters en periode
        Dim instelling As WeergaveInstelling = Nothing
        ' Any deserialization error is swallowed, so an unreadable Weergave leaves `instelling`
        ' Nothing; in `eigen` mode the defaults are then built further down.
        Try
            If x.Weergave <> "" Then instelling = JsonSerializer.Deserialize(Of WeergaveInstelling)(x.Weergave)
        Catch
        End Try
        Dim kolommen As New Button() With {.HorizontalAlignment = HorizontalAlignment.Left}
        kolommen.Classes.Add("Secondary")
        Dim periode As New ComboBox() With
            {.ItemsSource = EigenWeergave.Periodes.Select(Function(pe) pe.Item2).ToList, .MinWidth = 200}
        ' Reads the current selection on every call; -1 falls back to the first source.
        Dim schermSleutel = Function() WeergaveExport.Schermen(Math.Max(0, scherm.SelectedIndex)).Item1
        ' Replaces the settings with a fresh set holding only the source's columns marked
        ' Standaard and an empty period; if the source yields Nothing, the previous settings stay.
        Dim leegMaken = Sub()
                            Dim bron = WeergaveExport.Bron(d, schermSleutel())
                            If bron IsNot Nothing Then
                                instelling = New WeergaveInstelling() With {.Naam = x.Naam, .Periode = "",
                                    .Kolommen = bron.WeergaveKolommen().Where(Function(k) k.Standaard).Select(
                                        Function(k) New WeergaveKolomKeuze() With {.Sleutel = k.Sleutel}).ToList}
                            End If
                        End Sub
        ' Stored settings win; defaults are only built when there is nothing usable to show.
        If eigen AndAlso instelling Is Nothing Then leegMaken()
        ' Must be called after every replacement of `instelling`, so the column count on the
        ' button and the selected period match it.
        Dim toonKolommen = Sub()
                               kolommen.Content = VtF($"Kolommen… ({If(instelling?.Kolommen.Count, 0)} gekozen)")
                               periode.SelectedIndex = EigenWeergave.PeriodeIndex(If(instelling?.Periode, ""))
                           End Sub
        toonKolommen()
        ' A source change throws away the chosen columns, filters and period, since column keys
        ' come from the source's own column list.
        AddHandler scherm.SelectionChanged, Sub(s, e)
                                                leegMaken()
                                                toonKolommen()
                                            End Sub
        ' The picker lists every column of the current source, pre-checking the chosen keys
        ' case-insensitively.
        AddHandler kolommen.Click, Async Sub(s, e)
                                       Dim bron = WeergaveExport.Bron(d, schermSleutel())
                                       If bron Is Nothing Then Return
                                       Dim gekozen = If(instelling?.Kolommen.Select(Function(k) k.Sleutel),
                                               Array.Empty(Of String)()),
                                           objs As New HashSet(Of String)(gekozen, StringComparer.OrdinalIgnoreCase),
                                           lijst As New StackPanel() With {.Spacing = 2},
                                           wisselknoppen As New List(Of (String, CheckBox))
                                       For Each k In bron.WeergaveKolommen()
                                           Dim wk As New CheckBox() With {.Content = k.Titel,
                                                       .IsChecked = objs.Contains(k.Sleutel)}
                                           If k.Uitleg <> "" Then ToolTip.SetTip(wk, k.Uitleg)
                                           wisselknoppen.Add((k.Sleutel, wk))
                                           lijst.Children.Add(wk)
                                       Next
                                       ' Result 1 is the second button, "OK"; cancelling leaves
                                       ' `instelling` untouched.
                                       If Await Dialoog.ToonAsync(kolommen, "Kolommen",
                                               New ScrollViewer() With {.Content = lijst, .MaxHeight = 480},
                                               460, "Annuleren", "OK") = 1 Then
                                           ' Keeps already-chosen entries in their old order, with
                                           ' their other settings, and appends newly checked keys
                                           ' in source order. Example: chosen [B, A], now checked
                                           ' A, B and C, gives [B, A, C].
                                           Dim geselecteerd = wisselknoppen.Where(
                                                   Function(t) t.Item2.IsChecked.GetValueOrDefault).Select(
                                                   Function(t) t.Item1).ToList,
                                               nieuwe = If(instelling?.Kolommen, New List(Of WeergaveKolomKeuze)).Where(
                                                   Function(k) geselecteerd.Contains(k.Sleutel, StringComparer.OrdinalIgnoreCase)).ToList
                                           nieuwe.AddRange(geselecteerd.Where(
                                               Function(sl) Not nieuwe.Any(Function(k) String.Equals(k.Sleutel, sl, StringComparison.OrdinalIgnoreCase))).Select(
                                               Function(sl) New WeergaveKolomKeuze() With {.Sleutel = sl}))
                                           ' Settings are created here when none existed yet, for
                                           ' instance after an unreadable Weergave outside `eigen`
                                           ' mode.
                                           If instelling Is Nothing Then instelling = New WeergaveInstelling()
                                           instelling.Kolommen = nieuwe
                                           toonKolommen()
                                       End If
                                   End Sub
        ' Ignored while there are no settings or the selection is cleared.
        AddHandler periode.SelectionChanged, Sub(s, e)
                                                 If instelling Is Nothing _
                                                     OrElse periode.SelectedIndex < 0 Then Return
                                                 instelling.Periode = EigenWeergave.Periodes(periode.SelectedIndex).Item1
                                             End Sub
        ' `formaatvelden` is index-aligned with the labels, so index 2 is "week" and "Elke week".
        ' Minuut holds minutes since midnight: 390 shows as "06:30".
        Dim formaatvelden = New String() {"uur", "dag", "week", "maand"},
            freq As New ComboBox() With {.ItemsSource = New String() _
                {"Elk uur", "Elke dag", "Elke week", "Elke maand"}},
            minuut As New TextBox() With {.Text = TimeSpan.FromMinutes(x.Minuut).ToString("hh\:mm"), .Width = 80},
            dagen As New ComboBox() With {.MinWidth = 150},
            schikbaar = Sub()
                            ' Shows the day picker only for weekly and monthly runs, and the time
                            ' only when not hourly. Week offers the seven weekdays; month offers
                            ' days 1 to 28 only.
                            Dim format = formaatvelden(Math.Max(0, freq.SelectedIndex))
                            dagen.IsVisible = format = "week" OrElse format = "maand"
                            minuut.IsVisible = format <> "uur"
                            If format = "week" Then
                                dagen.ItemsSource = New String() {"maandag", "dinsdag", "woensdag", "donderdag",
                                    "vrijdag", "zaterdag", "zondag"}
                            ElseIf format = "maand" Then
                                dagen.ItemsSource = Enumerable.Range(1, 28).Select(
                                    Function(i) VtF($"de {i}e")).ToList
                            End If
                            ' Replacing the items can leave no selection, so the first day is
                            ' taken.
                            If dagen.SelectedIndex < 0 Then dagen.SelectedIndex = 0
                        End Sub
        AddHandler freq.SelectionChanged, Sub(s, e) schikbaar()
        ' An unknown Frequentie falls back to index 0, "uur". The explicit call after it covers
        ' the case where the index does not change and no change event fires.
        freq.SelectedIndex = Math.Max(0, Array.IndexOf(formaatvelden, x.Frequentie))
        schikbaar()
        ' Weekdag and Maanddag are stored 1-based, so Maanddag 15 selects index 14, "de 15e".
        ' Other frequencies select the first item.
        dagen.SelectedIndex = If(x.Frequentie = "week", x.Weekdag - 1, If(x.Frequentie = "maand", x.Maanddag - 1, 0))
        Dim frequentie As StackPanel
        frequentie = New StackPanel() With {.Orientation = Orientation.Horizontal, .Spacing = 8}
        frequentie.Children.Add(freq)
        frequentie.Children.Add(dagen)
        frequentie.Children.Add(minuut)
        Dim incr As New CheckBox() With {.Content = "Enkel wat nieuw, gewijzigd of weg is sinds de vorige keer (met de kolommen Sleutel en Wijziging)", .IsChecked = x.Incrementeel}
        ToolTip.SetTip(incr, "Elke rij wordt vergeleken met de vorige keer. De eerste keer gaat alles mee als nieuw. 'Weg' = verwijderd, of valt nu buiten de periode of de filters.")
        ' Only shown for a saved incremental export.
        Dim opnieuw As New Button() With {.Content = "Opnieuw alles", .IsVisible = Not nieuw AndAlso x.Incrementeel} ' De toestand wissen
        opnieuw.Classes.Add("Ghost")
        ToolTip.SetTip(opnieuw, "De volgende keer gaat alles weer mee (bv. als de ontvanger opnieuw begint).")
        AddHandler opnieuw.Click, Async Sub(s, e)
                                      ' Clears the stored comparison state at once, independent of
                                      ' Bewaren. The button is then disabled, so it works once per
                                      ' opening.
                                      Await d.Exports.ToestandWissenAsync(x.Id)
                                      opnieuw.Content = "De volgende keer: alles"
                                      opnieuw.IsEnabled = False
                                  End Sub
        Dim incrementeelRij As New StackPanel() With {.Orientation = Orientation.Horizontal, .Spacing = 8}
        incrementeelRij.Children.Add(incr)
        incrementeelRij.Children.Add(opnieuw)
        Dim manifest As New CheckBox() With
            {.Content = "Manifest erbij (<bestand>.manifest.json: wanneer, hoeveel, kolommen en controlesom)",
            .IsChecked = x.Manifest}
        Dim veldkaart As StackPanel

        Dim uitleg = Kaart.CreateTextBlock("Loopt op de pc waar ‘Automatisaties uitvoeren op deze pc’ aanstaat " &
                         "(Beheer › Automatisaties), of op de server via Windows Taakplanner " &
                         "(PrivoNix.exe --automatisaties), ook als niemand de ERP open heeft. " &
                         "De map moet vanaf die pc bereikbaar zijn. Het bestand wordt in één keer " &
                         "vervangen; het manifest komt als laatste.",
                         "Muted")
        uitleg.TextWrapping = Media.TextWrapping.Wrap
        veldkaart = New StackPanel()
        veldkaart.Spacing = 6
        veldkaart.Children.Add(uitleg)
        Dim tekst As New TextBox() With {.Text = x.Bestand,
                                         .Watermark = "leeg = bron - naam (telkens overschreven); {datum} en {tijd} worden ingevuld"}
        Dim naam As New TextBox() With {.Text = x.Naam},
            map As New TextBox() With {.Text = x.Map, .Watermark = "\\server\share\map (bereikbaar vanaf de pc of server die de automatisaties uitvoert)"},
            bladerknop As New Button() With {.Content = "…", .Margin = New Thickness(6, 0, 0, 0)}
        bladerknop.Classes.Add("Secondary")
        ' Only a folder with a local path is taken; otherwise the map field keeps its text.
        AddHandler bladerknop.Click, Async Sub(s, e)
                                         Dim k = TopLevel.GetTopLevel(vanaf)
                                         If k Is Nothing Then Return
                                         Dim ks = Await k.StorageProvider.OpenFolderPickerAsync(
                        New FolderPickerOpenOptions() With {.Title = "Map voor de export"})
                                         Dim pad = ks?.FirstOrDefault()?.TryGetLocalPath()
                                         If Not String.IsNullOrEmpty(pad) Then map.Text = pad
                                     End Sub
        Dim mapvak As New Grid() With {.ColumnDefinitions = New ColumnDefinitions("*,Auto")}
        mapvak.Children.Add(map)
        Grid.SetColumn(bladerknop, 1)
        mapvak.Children.Add(bladerknop)
        Dim formatkeuze As New ComboBox() With {.ItemsSource = Exportformaten.Alle.Select(Function(f) f.Item2).ToList,
                                    .HorizontalAlignment = HorizontalAlignment.Stretch}
        ' Same fallback: an unknown Formaat selects the first format.
        formatkeuze.SelectedIndex = Math.Max(0, Array.FindIndex(Exportformaten.Alle, Function(f) f.Item1 = x.Formaat))
        Dim actief As New CheckBox() With {.Content = "Actief", .IsChecked = x.Actief}
        ' De kolommen, filters en periode van de open weergave overnemen
        Dim overnemen As New CheckBox() With
            {.Content = VtF($"De kolommen, filters en periode van weergave ‘{Vt(weergaveNaam)}’ gebruiken"),
             .IsChecked = nieuw, .IsVisible = Not eigen}
        Dim staat As String
        If Not nieuw Then
            ' Shows the last run with either its error or the file written, plus the next run only
            ' when one is known and the export is active.
            staat = If(x.Laatste Is Nothing, Vt("Nog niet gelopen."),
                VtF($"Laatst: {x.Laatste:dd/MM/yyyy HH:mm}") &
                If(x.LaatsteFout <> "", Vt(" – mislukt: ") & x.LaatsteFout, $" → {x.LaatsteBestand}")) &
            If(x.Volgende Is Nothing OrElse Not x.Actief, "",
                VtF($" Volgende: {x.Volgende:dd/MM/yyyy HH:mm}."))
        Else
            staat = ""
        End If
        Dim staatTekst As TextBlock = Kaart.CreateTextBlock(staat, "Muted")
        staatTekst.TextWrapping = Media.TextWrapping.Wrap
        ' Bron and the column and period controls are only added in `eigen` mode.
        Dim velden As New List(Of (String, Control)) From {("Naam", naam)}
        If eigen Then
            velden.Add(("Bron", scherm))
            Dim kolomperiode As New StackPanel() _
                With {.Orientation = Orientation.Horizontal, .Spacing = 8}
            kolomperiode.Children.Add(kolommen)
            kolomperiode.Children.Add(periode)
            velden.Add(("Kolommen en periode", kolomperiode))
        End If
        velden.AddRange(New (String, Control)() {("Map", mapvak), ("Bestandsnaam", tekst),
                        ("Formaat", formatkeuze), ("Wanneer", frequentie)})
        For Each v In velden
            veldkaart.Children.Add(Kaart.CreateTextBlock(v.Item1, "FieldLabel"))
            veldkaart.Children.Add(v.Item2)
        Next
        veldkaart.Children.Add(incrementeelRij)
        veldkaart.Children.Add(manifest)
        veldkaart.Children.Add(overnemen)
        veldkaart.Children.Add(actief)
        veldkaart.Children.Add(staatTekst)

        Dim scroll As New ScrollViewer() With {.Content = veldkaart, .MaxHeight = 640}
        ' Every pass shows the same scroll content again, so entered values survive a validation
        ' message, a cancelled delete or a trial.
        Do
            ' Verwijderen alleen bij een bestaande export
            Dim knoppen = If(nieuw, {"Sluiten", "Proef", "Bewaren en nu uitvoeren", "Bewaren"},
                             {"Sluiten", "Verwijderen", "Proef", "Bewaren en nu uitvoeren", "Bewaren"})
            Dim keuze = Await Dialoog.ToonAsync(vanaf, "Datapush (automatisch exporteren)",
                scroll, 760, knoppen)
            ' "Sluiten" (index 0) or any negative result ends without saving.
            If keuze <= 0 Then Return False
            Dim knop = knoppen(keuze)
            If knop = "Verwijderen" Then
                If Await Dialoog.VraagAsync(vanaf, "Export verwijderen?",
                    VtF($"‘{x.Naam}’ loopt daarna niet meer. Bestanden die al gemaakt werden, blijven staan."),
                    "Annuleren", "Verwijderen") = 1 Then
                    Await d.Exports.VerwijderAsync(x.Id)
                    Return True
                End If
                Continue Do
            End If
            Dim uur As TimeSpan
            ' The time is only checked when it is visible; an hourly export keeps its old Minuut.
            ' Parsing uses the invariant culture, so "06:00" is the expected form.
            If minuut.IsVisible AndAlso Not TimeSpan.TryParse(If(minuut.Text, "").Trim(),
                    System.Globalization.CultureInfo.InvariantCulture, uur) Then
                Await Dialoog.VraagAsync(vanaf, "Datapush (automatisch exporteren)",
                    "Geef het uur als 06:00.", "OK") : Continue Do
            End If
            ' A trial needs no map because it writes to a temporary folder.
            If If(naam.Text, "").Trim() = "" OrElse (knop <> "Proef" AndAlso If(map.Text, "").Trim() = "") Then
                Await Dialoog.VraagAsync(vanaf, "Datapush (automatisch exporteren)",
                    "Geef een naam en een map.", "OK") : Continue Do
            End If
            ' Zonder open weergave moet er minstens één kolom gekozen zijn
            If eigen AndAlso (instelling Is Nothing OrElse instelling.Kolommen.Count = 0) Then
                Await Dialoog.VraagAsync(vanaf, "Datapush (automatisch exporteren)",
                    "Kies minstens één kolom.", "OK") : Continue Do
            End If
            ' The trial object has only the Id and the fields set below; everything else keeps the
            ' defaults of a new GeplandeExport.
            Dim item As GeplandeExport = If(knop = "Proef", New GeplandeExport() With {.Id = x.Id}, x)
            ' Een proef werkt op een kopie: de export zelf blijft ongewijzigd
            item.Naam = naam.Text.Trim()
            item.Map = If(map.Text, "").Trim()
            item.Bestand = If(tekst.Text, "").Trim()
            item.Formaat = Exportformaten.Alle(Math.Max(0, formatkeuze.SelectedIndex)).Item1
            item.Incrementeel = incr.IsChecked.GetValueOrDefault()
            item.Manifest = manifest.IsChecked.GetValueOrDefault()
            item.Frequentie = formaatvelden(Math.Max(0, freq.SelectedIndex))
            ' For example 06:30 gives 390 minutes.
            item.Minuut = If(minuut.IsVisible, CInt(uur.TotalMinutes), x.Minuut)
            ' Only the day field of the chosen frequency is overwritten; the other keeps its old
            ' value.
            If item.Frequentie = "week" Then item.Weekdag = Math.Max(0, dagen.SelectedIndex) + 1
            If item.Frequentie = "maand" Then item.Maanddag = Math.Max(0, dagen.SelectedIndex) + 1
            item.Actief = actief.IsChecked.GetValueOrDefault()
            If eigen Then
                ' Bron, kolommen en periode komen uit de dialoog
                item.Scherm = schermSleutel()
                ' `instelling` is non-null here because of the column check above. Its name is
                ' kept equal to the export's name before it is stored as JSON.
                instelling.Naam = item.Naam
                item.Weergave = JsonSerializer.Serialize(instelling)
            Else
                ' De bron blijft; met het vinkje (of zonder eigen weergave) komt de open weergave mee
                item.Scherm = x.Scherm
                ' Checked "overnemen", or an export without a stored view, takes the open view;
                ' otherwise the stored view is kept.
                item.Weergave = If(overnemen.IsChecked.GetValueOrDefault() OrElse x.Weergave = "", weergaveNu, x.Weergave)
            End If
            If knop = "Proef" Then
                ' Een proef maakt het bestand in een tijdelijke map; er wordt niets bewaard
                Dim uitkomst = Await WeergaveExport.ProefAsync(d, item)
                ' Item2 holds the error text and is empty on success; Item1 then carries the path,
                ' the summary and the manifest path.
                If uitkomst.Item2 <> "" Then
                    Await Dialoog.VraagAsync(vanaf, "Proef",
                        Vt("De proef lukte niet: ") & uitkomst.Item2, "OK")
                Else
                    If Await Dialoog.VraagAsync(vanaf, "Proef",
                        VtF($"Gemaakt in een tijdelijke map ({uitkomst.Item1.Samenvatting}): {uitkomst.Item1.Pad}") &
                        If(uitkomst.Item1.ManifestPad <> "",
                           Vt(" met het manifest ernaast."), ".") &
                        Vt(" Er werd niets bewaard."), "OK", "Map openen") = 1 Then
                        Try
                            ' Opens the containing folder through the shell; a failure to open it
                            ' is ignored.
                            Process.Start(New ProcessStartInfo(System.IO.Path.GetDirectoryName(uitkomst.Item1.Pad)) With {.UseShellExecute = True})
                        Catch
                        End Try
                    End If
                End If
                Continue Do
            End If
            ' `bewaard` separates a failed save, which reopens the dialog, from a failed run after
            ' a successful save.
            Dim fout = "", nu = "", bewaard = False
            Try
                Await d.Exports.BewaarAsync(item)
                bewaard = True
                If knop = "Bewaren en nu uitvoeren" Then
                    ' The run uses the item that has just been saved.
                    Dim uitvoer = Await WeergaveExport.VoerUitAsync(d, item)
                    fout = uitvoer.Item2
                    If uitvoer.Item1 IsNot Nothing Then
                        ' Waar het bestand staat, en hoe groot
                        nu = VtF($" Nu gemaakt: {uitvoer.Item1.Pad} ({uitvoer.Item1.Samenvatting}).")
                    End If
                End If
            Catch ex As Exception
                fout = ex.Message
            End Try
            ' When the save fails the dialog reopens with the same values. After a failed run it
            ' closes with True.
            If fout <> "" Then
                Await Dialoog.VraagAsync(vanaf, "Datapush (automatisch exporteren)",
                    Vt(If(Not bewaard, "Niet bewaard: ", "Bewaard, maar het uitvoeren lukte niet: ")) & fout, "OK")
                If Not bewaard Then Continue Do
                Return True
            End If
            ' The confirmation describes the schedule through item.Wanneer and notes when the
            ' export is switched off.
            Await Dialoog.VraagAsync(vanaf, "Datapush (automatisch exporteren)",
                VtF($"Bewaard: ‘{item.Naam}’ loopt {item.Wanneer}") &
                If(item.Actief, "", Vt(" (staat uit)")) & "." & nu, "OK")
            Return True
        Loop
    End Function

End Module
