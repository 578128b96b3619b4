' Imports locations and their places from an Excel or CSV file, adding only what does not exist
' yet, and can write and open a sample file. ImporteerAsync lets the user pick a file and reads
' its sheets in the background. It then builds a preview that labels each recognised row against
' the existing locations and places. After confirmation it creates missing locations first, so
' their new ids are known, and then creates missing places. A summary dialog reports the counts
' and up to ten errors.
Imports System.IO
Imports Avalonia.Controls
Imports Avalonia.Media
Imports Avalonia.Platform.Storage

Public Module LocatiesImport

    ' =====================================================================
    ' Locaties & plaatsen importeren uit een Excel- of CSV-bestand.
    '
    ' Enkel TOEVOEGEN: het bestand bevat bestaande locaties plus nieuwe.
    ' Bestaande locaties en plaatsen blijven onaangeraakt — enkel wat
    ' ontbreekt wordt toegevoegd. Per regel toont de preview wat er gebeurt.
    ' =====================================================================

#Region "OpenVoorbeeld"

    ''' <summary>Schrijft een voorbeeld-CSV naar een tijdelijk bestand en opent het in de
    ''' standaard-app.</summary>
    Public Sub OpenVoorbeeld()
        ' The sample goes into a fixed subfolder of the temp directory and is overwritten on every
        ' call; CreateDirectory does nothing if the folder already exists.
        Dim pad = Path.Combine(Path.GetTempPath(), "PrivoNix", "locaties-voorbeeld.csv")
        Directory.CreateDirectory(Path.GetDirectoryName(pad))
        ' Semicolon-gescheiden, één regel per plaats. 'Locatie' leeg = plaats van
        ' de vorige locatie.
        Dim sb As New Text.StringBuilder
        sb.AppendLine("Locatie;Plaats;Voertuig;Geen minimum")
        sb.AppendLine("MAGAZIJN;Rek A1;;")
        sb.AppendLine(";Rek A2;;")
        sb.AppendLine(";Rek B1;;")
        sb.AppendLine("CAMIONETTE 1-ABC-123;Koffer;ja;ja")
        ' UTF8Encoding(True) writes a byte-order mark, so the opening app can detect UTF-8 for
        ' non-ASCII names.
        File.WriteAllText(pad, sb.ToString(), New Text.UTF8Encoding(True))
        ' UseShellExecute hands the path to the shell, which opens the file in the app associated
        ' with .csv.
        Process.Start(New ProcessStartInfo(pad) With {.UseShellExecute = True})
    End Sub

#End Region

#Region "Importeren"

    ''' <summary>
    ''' Returns True only when at least one location or place was actually created; cancelling, a
    ''' read error, an empty file or nothing new all return False.
    ''' </summary>
    Public Async Function ImporteerAsync(vanaf As Control, d As Diensten) As Task(Of Boolean)
        Dim top = TopLevel.GetTopLevel(vanaf)
        If top Is Nothing Then Return False
        Dim bestanden = Await top.StorageProvider.OpenFilePickerAsync(New FilePickerOpenOptions With {.Title = Vt("Locaties en plaatsen importeren"), .AllowMultiple = False, .FileTypeFilter = {New FilePickerFileType(Vt("Excel of CSV")) With {.Patterns = {"*.xlsx", "*.xlsm", "*.xls", "*.csv", "*.txt"}}}})
        If bestanden Is Nothing OrElse bestanden.Count = 0 Then Return False
        ' Picked items without a local file path give no path and end the import.
        Dim pad = bestanden(0).TryGetLocalPath()
        If String.IsNullOrEmpty(pad) Then Return False

        Dim werkbladen As List(Of Tabelbestand.Werkblad)
        Dim leesFout = ""
        Try
            ' Reading runs on the thread pool so large workbooks do not block the UI. Any
            ' exception is kept as a message and shown in a dialog instead of being rethrown.
            werkbladen = Await Task.Run(Function() Tabelbestand.Lees(pad))
        Catch ex As Exception
            werkbladen = Nothing
            leesFout = ex.Message
        End Try
        If leesFout <> "" Then
            Await Dialoog.VraagAsync(vanaf, "Importeren", Vt("Het bestand lezen lukte niet: ") & leesFout, "OK")
            Return False
        End If
        If werkbladen.Count = 0 Then
            Await Dialoog.VraagAsync(vanaf, "Importeren", "Het bestand is leeg.", "OK")
            Return False
        End If

        ' The existing locations are loaded once and used both for the preview labels and for the
        ' id lookup during the import.
        Dim locaties = Await d.Voorraadbeheer.LocatiesAsync()

        ' Plaatsen opzoeken per locatie, lazy — enkel wat in het bestand voorkomt.
        Dim cache As New Dictionary(Of Integer, HashSet(Of String))
        ' Place names are fetched per location id only on first need, trimmed and compared
        ' case-insensitively. Sheet switches reuse the cache, so each location is queried at most
        ' once.
        Dim plaatsenVan =
            Async Function(id As Integer) As Task(Of HashSet(Of String))
                Dim s As HashSet(Of String) = Nothing
                If Not cache.TryGetValue(id, s) Then
                    Dim p = Await d.Voorraadbeheer.PlaatsenBeheerAsync(id)
                    s = New HashSet(Of String)(p.Select(Function(x) x.Naam.Trim()), StringComparer.OrdinalIgnoreCase)
                    cache(id) = s
                End If
                Return s
            End Function

        ' The sheet picker starts on the first sheet and is only visible when the file has more
        ' than one.
        Dim cboWerkblad As New ComboBox With {.ItemsSource = werkbladen, .SelectedIndex = 0, .MinWidth = 240, .IsVisible = werkbladen.Count > 1}
        Dim toelichting = Kaart.CreateTextBlock("", "Muted")
        toelichting.TextWrapping = TextWrapping.Wrap

        Dim preview As New TextBlock With {.FontWeight = FontWeight.SemiBold, .TextWrapping = TextWrapping.Wrap}

        ' DataGrid: de herkende rijen met wat er met elke rij gebeurt.
        Dim dg As New DataGrid With {.AutoGenerateColumns = False, .IsReadOnly = True, .Height = 360, .CanUserSortColumns = False}
        dg.Columns.Add(Kolom.Lang(Vt("Locatie", "voorraad"), "Locatie", 180))
        dg.Columns.Add(Kolom.Lang("Plaats", "Plaats", 140))
        dg.Columns.Add(Kolom.Badge(Of PrivoNix.Voorraad.LocatieImportRegels.ImportRij)("Voertuig", Function(r) If(r.Voertuig, "voertuig", ""), 90))
        dg.Columns.Add(Kolom.Badge(Of PrivoNix.Voorraad.LocatieImportRegels.ImportRij)("Minimum", Function(r) If(r.ZonderMinimum, "geen min.", ""), 90))
        dg.Columns.Add(Kolom.Lang("Wat gebeurt er", "Wat", 160))

        Dim rijen As List(Of PrivoNix.Voorraad.LocatieImportRegels.ImportRij)
        rijen = New List(Of PrivoNix.Voorraad.LocatieImportRegels.ImportRij)()

        ' Each preview run takes a new generation number. A run that awaited a place lookup and
        ' was overtaken by a newer sheet choice then discards its result instead of overwriting
        ' the grid.
        Dim generatie = 0
        Dim vernieuw =
            Async Function()
                generatie += 1
                Dim mijnGeneratie = generatie
                Dim gekozen = TryCast(cboWerkblad.SelectedItem, Tabelbestand.Werkblad)
                If gekozen Is Nothing Then Return
                Dim resultaat = PrivoNix.Voorraad.LocatieImportRegels.HerkenLocaties(gekozen.Rijen)
                toelichting.Text = resultaat.Item2

                ' Dubbel markeren + per regel noteren wat er met de rij gebeurt.
                Dim nieuweLocaties As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                Dim gezien As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                ' Checks run in a fixed order: duplicate key first, then unknown location, then an
                ' empty place on a known location, then the place lookup. Example: rows
                ' MAGAZIJN/Rek A1 and MAGAZIJN/Rek A2 for an unknown MAGAZIJN become "new location
                ' and place" and then "new place", because the second Add on nieuweLocaties
                ' returns False. A second MAGAZIJN/Rek A1 row becomes "duplicate".
                For Each locatieRij In resultaat.Item1
                    ' Stored names are trimmed before the case-insensitive comparison, so "
                    ' Magazijn " matches MAGAZIJN.
                    Dim lok = locaties.FirstOrDefault(Function(l) String.Equals(l.Naam.Trim(), locatieRij.Locatie, StringComparison.OrdinalIgnoreCase))
                    Dim sleutel = locatieRij.Locatie & "|" & locatieRij.Plaats
                    If Not gezien.Add(sleutel) Then
                        locatieRij.Wat = Vt("dubbel in het bestand")
                        locatieRij.Nieuw = False
                    ElseIf lok Is Nothing Then
                        Dim toegevoegdLocatie = nieuweLocaties.Add(locatieRij.Locatie)
                        locatieRij.Nieuw = True
                        locatieRij.Wat = If(locatieRij.Plaats = "", Vt("nieuwe locatie"), If(toegevoegdLocatie, Vt("nieuwe locatie en plaats"), Vt("nieuwe plaats")))
                    ElseIf locatieRij.Plaats = "" Then
                        locatieRij.Wat = Vt("locatie bestaat al")
                        locatieRij.Nieuw = False
                    Else
                        If (Await plaatsenVan(lok.Id)).Contains(locatieRij.Plaats) Then
                            locatieRij.Wat = Vt("bestaat al")
                            locatieRij.Nieuw = False
                        Else
                            locatieRij.Wat = Vt("nieuwe plaats")
                            locatieRij.Nieuw = True
                        End If
                    End If
                Next
                ' A later sheet choice has started its own preview; this one is outdated.
                If mijnGeneratie <> generatie Then Return
                rijen = resultaat.Item1
                dg.ItemsSource = rijen
                ' Rows with an empty place still count as new for a new location but are not
                ' counted as new places.
                Dim aantalNieuwe = rijen.Where(Function(r) r.Nieuw AndAlso r.Plaats <> "").Count
                preview.Text = VertaalFuncties.VtF($"{nieuweLocaties.Count} nieuwe locatie(s), {aantalNieuwe} nieuwe plaats(en). ") & VertaalFuncties.VtF($"{rijen.Where(Function(r) Not r.Nieuw).Count} rij(en) bestaan al of staan dubbel en worden overgeslagen.")
            End Function

        ' Changing the sheet rebuilds the whole preview from that sheet's rows.
        AddHandler cboWerkblad.SelectionChanged, Async Sub(s As Object, e As SelectionChangedEventArgs) Await vernieuw()
        Await vernieuw()

        Dim pnl As New StackPanel With {.Spacing = 8}
        pnl.Children.Add(Kaart.CreateTextBlock(Path.GetFileName(pad), "SectionTitle"))
        pnl.Children.Add(cboWerkblad)
        pnl.Children.Add(toelichting)
        pnl.Children.Add(dg)
        pnl.Children.Add(preview)
        Dim uitleg = Kaart.CreateTextBlock("Er wordt enkel toegevoegd: bestaande locaties en plaatsen blijven zoals ze zijn. Voertuig en ‘geen minimum’ gelden voor een nieuwe locatie.", "Muted")
        uitleg.TextWrapping = TextWrapping.Wrap
        pnl.Children.Add(uitleg)

        Dim keuze = Await Dialoog.ToonAsync(vanaf, "Locaties en plaatsen importeren", pnl, 900, "Annuleren", "Importeren")
        ' Only a result of 1 proceeds to the import; every other result returns False without
        ' changes.
        If keuze <> 1 Then Return False

        ' Uses the rows of the last preview that completed, so the import matches what the grid
        ' showed.
        Dim nieuw = rijen.Where(Function(r) r.Nieuw).ToList()
        If nieuw.Count = 0 Then
            Await Dialoog.VraagAsync(vanaf, "Importeren", "Er is niets nieuws om toe te voegen.", "OK")
            Return False
        End If

        ' Enkel toevoegen: bestaande locaties/plaatsen blijven onaangeraakt.
        ' Locaties eerst (niet-bestaande), id kennen voor de plaats-toevoeging.
        Dim locatieDict = locaties.GroupBy(Function(l) l.Naam.Trim(), StringComparer.OrdinalIgnoreCase).ToDictionary(Function(g) g.Key, Function(g) g.First().Id, StringComparer.OrdinalIgnoreCase)
        Dim fouten As New List(Of String)
        Dim nLocatie = 0, nPlaats = 0

        ' One location is created per distinct new name. Voertuig and ZonderMinimum are set if any
        ' row of that name marks them.
        For Each g In nieuw.Where(Function(r) Not locatieDict.ContainsKey(r.Locatie)).GroupBy(Function(r) r.Locatie, StringComparer.OrdinalIgnoreCase)
            Dim eerste = g.First
            Dim poging = Await d.Voorraadbeheer.LocatieBewaarAsync(New PrivoNix.Voorraad.Locatie() With {.Naam = eerste.Locatie, .IsVoertuig = g.Any(Function(x) x.Voertuig), .ZonderMinimum = g.Any(Function(x) x.ZonderMinimum)}, False)
            ' On success the new id is added to the dictionary, so the place loop below can attach
            ' places to it. Places of a location whose creation failed find no id and are not
            ' attempted.
            If poging.Item2 <> "" Then fouten.Add($"{eerste.Locatie}: {Vt(poging.Item2)}") Else locatieDict(eerste.Locatie) = poging.Item1 : nLocatie += 1
        Next
        ' Rows without a place only served to create their location and are skipped here.
        For Each r In nieuw.Where(Function(x) x.Plaats <> "")
            Dim locId As Integer
            If locatieDict.TryGetValue(r.Locatie, locId) Then
                Dim poging = Await d.Voorraadbeheer.PlaatsBewaarAsync(New PrivoNix.Voorraad.Plaats() With {.LocatieId = locId, .Naam = r.Plaats})
                If poging.Item2 <> "" Then fouten.Add($"{r.Locatie} / {r.Plaats}: {Vt(poging.Item2)}") Else nPlaats += 1
            End If
        Next

        Dim boodschap = VertaalFuncties.VtF($"{nLocatie} locatie(s) en {nPlaats} plaats(en) toegevoegd.")
        ' At most ten errors are listed. For example, 13 errors show ten followed by " en nog 3".
        If fouten.Count > 0 Then boodschap &= Vt(" Niet gelukt: ") & String.Join("; ", fouten.Take(10)) & If(fouten.Count > 10, VertaalFuncties.VtF($" en nog {fouten.Count - 10}"), "") & "."
        Await Dialoog.VraagAsync(vanaf, "Importeren", boodschap, "OK")
        Return nLocatie + nPlaats > 0
    End Function

#End Region

End Module
