' Imports a starting stock from an Excel or CSV file as an inventory count, and writes a sample
' CSV to fill in. ImporteerAsync lets the user pick a file, reads all worksheets off the UI
' thread, then re-evaluates the chosen sheet whenever the sheet or the create option changes: each
' row is matched to an article, location and place, merged with earlier rows of the same key, and
' shown through Toon wrappers in a grid. After confirmation it creates missing locations, then
' missing places, then books the counts in batches of 500, collecting errors instead of stopping.
' The rows list is shared between the refresh closure and the booking steps, so booking uses
' whatever the last refresh left.
Imports Avalonia.Controls
Imports Avalonia.Platform.Storage
Imports PrivoNix.Voorraad

''' <summary>
''' Beginvoorraad uit Excel of CSV boeken: de stand op een locatie en plaats wordt het aantal uit
''' het bestand (een inventaris). Het bestand bevat per rij een artikelcode, een aantal en waar
''' dat aantal ligt. Het werkblad is te kiezen. Per rij: artikel bij code; locatie en plaats zoals
''' ze al bestaan; een lege locatie is de standaardlocatie. Locatie en plaats die nog niet bestaan
''' mogen aangemaakt worden – alléén voor een rij die geboekt wordt. Rijen met hetzelfde
''' artikel, dezelfde locatie en plaats worden samengeteld tot één telling.
''' </summary>
Public Module BeginvoorraadImport

    ''' <summary>Weergaverij voor de tabel: een nieuwe locatie of plaats krijgt "(nieuw)" erbij.</summary>
    Private Class Toon
        ''' <summary>
        ''' Wrapped import row; every display property below reads from it on each call, so none of
        ''' them is a snapshot.
        ''' </summary>
        Public Property Row As BeginvoorraadRij
        Public ReadOnly Property Rij As Integer
            Get
                Return Row.Rij
            End Get
        End Property

        Public ReadOnly Property Code As String
            Get
                Return Row.Code
            End Get
        End Property

        Public ReadOnly Property Artikel As String
            Get
                ' Falls back to the file's own description while no article is matched, since each
                ' refresh clears Artikel before matching.
                Return If(Row.Artikel = "", Row.Omschrijving, Row.Artikel)
            End Get
        End Property

        Public ReadOnly Property Locatie As String
            Get
                ' Marks a location the refresh found missing and that will be created when
                ' booking.
                Return Row.Locatie & If(Row.NieuweLocatie, Vt(" (nieuw)"), "")
            End Get
        End Property

        Public ReadOnly Property Plaats As String
            Get
                Return Row.Plaats & If(Row.NieuwePlaats, Vt(" (nieuw)"), "")
            End Get
        End Property

        Public ReadOnly Property Nu As String
            Get
                ' Current stock is only shown for rows that passed every check; rejected rows get
                ' an empty cell.
                Return If(Row.Ok, Row.Huidig.ToString("#,##0.##"), "")
            End Get
        End Property

        Public ReadOnly Property Wordt As String
            Get
                ' Accepted rows show the possibly summed number with group separators and at most
                ' two decimals, e.g. 1234.567 becomes 1,234.57 under an English culture; other
                ' rows show the raw text from the file, so an unparsable amount stays visible.
                Return If(Row.Ok AndAlso Row.Aantal IsNot Nothing, Row.Aantal.Value.ToString("#,##0.##"), Row.AantalTekst)
            End Get
        End Property

        Public ReadOnly Property Wat As String
            Get
                Return Row.Wat
            End Get
        End Property

    End Class

    ''' <summary>Kiest het bestand, toont de rijen met hun te boeken aantal, en boekt na bevestiging. Geeft True als iets is geboekt.</summary>
    Public Async Function ImporteerAsync(vanaf As Control, d As Diensten) As Task(Of Boolean)
        ' The storage provider comes from the top-level window; without one the import ends with
        ' False.
        Dim tl = TopLevel.GetTopLevel(vanaf)
        If tl Is Nothing Then Return False
        Dim kies = Await tl.StorageProvider.OpenFilePickerAsync(New FilePickerOpenOptions With {
            .Title = Vt("Beginvoorraad importeren"), .AllowMultiple = False,
            .FileTypeFilter = {New FilePickerFileType(Vt("Excel of CSV")) With {.Patterns = {"*.xlsx", "*.xlsm", "*.xls", "*.csv", "*.txt"}}}})
        If kies Is Nothing OrElse kies.Count = 0 Then Return False
        ' Only a picked file with a local path can be read; otherwise the import ends.
        Dim pad = kies(0).TryGetLocalPath()
        If String.IsNullOrEmpty(pad) Then Return False

        'het bestand lezen
        Dim werkbladen As List(Of Tabelbestand.Werkblad) = Nothing
        Dim fout = ""
        Try
            ' Reading runs on a thread-pool task so a large workbook does not block the UI; any
            ' exception is caught and its message shown.
            werkbladen = Await Task.Run(Function() Tabelbestand.Lees(pad))
        Catch ex As Exception
            fout = ex.Message
        End Try
        If fout <> "" OrElse werkbladen Is Nothing OrElse werkbladen.Count = 0 Then
            Await Dialoog.VraagAsync(vanaf, "Beginvoorraad", If(fout <> "", Vt("Het bestand lezen lukte niet: ") & fout, Vt("Het bestand is leeg.")), "OK")
            Return False
        End If

        'locaties ophalen, en de standaardlocatie
        Dim locaties = Await d.Voorraadbeheer.LocatiesAsync()
        ' May be Nothing; rows without a location are then rejected in the refresh.
        Dim standaardLocatie = locaties.FirstOrDefault(Function(l) l.IsStandaard)

        'het scherm. Locaties en plaatsen die nog niet bestaan mogen aangemaakt worden.
        Dim nieuwOpen As New Dictionary(Of Integer, HashSet(Of String))
        ' The sheet picker only appears when there is more than one sheet; index 0 is preselected
        ' so the first refresh has a sheet to read.
        Dim blad As New ComboBox With {.ItemsSource = werkbladen, .SelectedIndex = 0, .MinWidth = 240, .IsVisible = werkbladen.Count > 1}
        Dim aanmaken As New CheckBox With {.Content = "Locaties en plaatsen die nog niet bestaan, meteen aanmaken", .IsChecked = True}
        Dim doelToon = Kaart.CreateTextBlock("", "Muted")
        doelToon.TextWrapping = Avalonia.Media.TextWrapping.Wrap
        Dim totaal As New TextBlock With {.FontWeight = Avalonia.Media.FontWeight.SemiBold, .TextWrapping = Avalonia.Media.TextWrapping.Wrap}
        Dim tabel As New DataGrid With {.AutoGenerateColumns = False, .IsReadOnly = True, .Height = 380, .CanUserSortColumns = True}
        tabel.Columns.Add(Kolom.Tekst("Rij", "Rij", 50, 0, Nothing))
        tabel.Columns.Add(Kolom.Tekst("Code", "Code", 110, 0, Nothing))
        tabel.Columns.Add(Kolom.Lang("Artikel", "Artikel", 200, Nothing, 3, True))
        tabel.Columns.Add(Kolom.Tekst(Vt("Locatie", "voorraad"), "Locatie", 140, 0, Nothing))
        tabel.Columns.Add(Kolom.Tekst(Vt("Plaats", "voorraad"), "Plaats", 90, 0, Nothing))
        tabel.Columns.Add(Kolom.Tekst("Nu", "Nu", 70, 0, Nothing))
        tabel.Columns.Add(Kolom.Tekst("Wordt", "Wordt", 70, 0, Nothing))
        tabel.Columns.Add(Kolom.Lang("Wat", "Wat", 170, Nothing, 2, True))

        ' Replaced by each refresh; the booking steps after the dialog read this list as the last
        ' refresh left it, including Ok and summed amounts.
        Dim rijen As New List(Of BeginvoorraadRij)
        ' Recognises the chosen sheet and re-evaluates all its rows against articles, locations,
        ' places and current stock, then rebinds the grid and rewrites the summary.
        Dim vernieuw = Async Function()
                           'het gekozen werkblad herkennen
                           Dim gekozenBlad = TryCast(blad.SelectedItem, Tabelbestand.Werkblad)
                           If gekozenBlad Is Nothing Then Exit Function
                           ' Item1 holds the parsed rows and Item2 a description of what was
                           ' recognised, which starts the explanation line.
                           Dim herkend = PrivoNix.Voorraad.BeginvoorraadRegels.HerkenBeginvoorraad(gekozenBlad.Rijen)
                           doelToon.Text = herkend.Item2 & If(standaardLocatie IsNot Nothing,
                               VtF($" Zonder locatie: {standaardLocatie.Naam} (de standaardlocatie)."), Vt(" Er is geen standaardlocatie: geef bij elke rij een locatie."))
                           rijen = herkend.Item1
                           ' All codes are looked up in one call; a result with ArtId 0 stands for
                           ' a code shared by several articles, reported below with its Meerdere
                           ' count.
                           Dim artikelen = Await d.Voorraadbeheer.ArtikelenOpCodeAsync(rijen.Select(Function(r) r.Code))
                           ' Current stock for every uniquely matched article, fetched once and
                           ' filtered per row further down.
                           Dim standen = Await d.Voorraadbeheer.StandenAsync(artikelen.Values.Where(Function(a) a.ArtId <> 0).Select(Function(a) a.ArtId))
                           ' aanwezig maps article|location|place to the first accepted row with
                           ' that key, case-insensitively; ongewijzigd and overgeslagen only feed
                           ' the summary counts.
                           Dim aanwezig As New Dictionary(Of String, BeginvoorraadRij)(StringComparer.OrdinalIgnoreCase)
                           Dim ongewijzigd As New HashSet(Of BeginvoorraadRij)
                           Dim overgeslagen As New HashSet(Of BeginvoorraadRij)
                           For Each r In rijen
                               ' Derived fields are cleared so no row keeps a verdict or id from
                               ' an earlier pass.
                               r.Ok = False : r.NieuweLocatie = False : r.NieuwePlaats = False : r.LocatieId = 0 : r.ArtId = 0 : r.Artikel = ""
                               ' 1: elke rij levert een telling op of wordt overgeslagen
                               If r.Code = "" Then
                                   r.Wat = Vt("geen artikelcode")
                                   Continue For
                               End If
                               If r.Aantal Is Nothing Then
                                   r.Wat = VtF($"geen getal: ‘{r.AantalTekst}’")
                                   Continue For
                               End If
                               If r.Aantal.Value < 0 Then
                                   r.Wat = Vt("negatief aantal")
                                   Continue For
                               End If
                               Dim art As ImportArtikel = Nothing
                               If Not artikelen.TryGetValue(r.Code, art) Then
                                   r.Wat = Vt("artikel niet gevonden")
                                   Continue For
                               End If
                               If art.ArtId = 0 Then
                                   r.Wat = VtF($"{art.Meerdere} artikels met deze code")
                                   Continue For
                               End If
                               r.ArtId = art.ArtId
                               r.Artikel = art.Omschrijving
                               ' An empty location takes the default location's name, so it groups
                               ' and matches exactly like a row that named that location.
                               If r.Locatie = "" Then
                                   If standaardLocatie Is Nothing Then
                                       r.Wat = Vt("geen locatie")
                                       Continue For
                                   End If
                                   r.Locatie = standaardLocatie.Naam
                               End If
                               Dim locatieNaam = r.Locatie
                               ' Stored names are trimmed before a case-insensitive compare.
                               Dim locatie = locaties.FirstOrDefault(Function(l) String.Equals(l.Naam.Trim(), locatieNaam, StringComparison.OrdinalIgnoreCase))
                               ' A missing location is only accepted when creation is on; its
                               ' place is then new too when given, since a new location has no
                               ' places yet.
                               If locatie Is Nothing Then
                                   If aanmaken.IsChecked Then
                                       r.NieuweLocatie = True
                                       r.NieuwePlaats = r.Plaats <> ""
                                   Else
                                       r.Wat = Vt("onbekende locatie")
                                       Continue For
                                   End If
                               Else
                                   r.LocatieId = locatie.Id
                                   If r.Plaats <> "" Then
                                       Dim plaatsen As HashSet(Of String) = Nothing
                                       ' Places are fetched once per location and kept in
                                       ' nieuwOpen, which lives outside the refresh, so later
                                       ' refreshes reuse them.
                                       If Not nieuwOpen.TryGetValue(locatie.Id, plaatsen) Then
                                           plaatsen = New HashSet(Of String)((Await d.Voorraadbeheer.PlaatsenAsync(locatie.Id)).Select(Function(p) p.Trim()), StringComparer.OrdinalIgnoreCase)
                                           nieuwOpen(locatie.Id) = plaatsen
                                       End If
                                       If Not plaatsen.Contains(r.Plaats) Then
                                           If aanmaken.IsChecked Then
                                               r.NieuwePlaats = True
                                           Else
                                               r.Wat = Vt("onbekende plaats")
                                               Continue For
                                           End If
                                       End If
                                   End If
                               End If
                               ' 2: dezelfde code/locatie/plaats als een eerdere tel-lijn komt gewoon bij die tel-lijn
                               If r.Plaats.Length > 20 Then
                                   r.Wat = Vt("plaats langer dan 20 tekens")
                                   r.NieuwePlaats = False
                                   Continue For
                               End If
                               ' The key uses the location name, not its id, so rows for the same
                               ' not-yet-created location merge too. Example: rows 4 and 9 for
                               ' article 12 at MAGAZIJN / Rek A1 with 5 and 3 give key
                               ' 12|MAGAZIJN|Rek A1; row 4 becomes 8 and row 9 reads "opgeteld bij
                               ' rij 4".
                               Dim sleutel = String.Format("{0}|{1}|{2}", r.ArtId, r.Locatie, r.Plaats)
                               Dim eerder As BeginvoorraadRij = Nothing
                               If aanwezig.TryGetValue(sleutel, eerder) Then
                                   ' The earlier row keeps its Huidig, so only its target changes;
                                   ' it leaves ongewijzigd without a recheck and so counts as
                                   ' changed in the summary.
                                   eerder.Aantal = eerder.Aantal.Value + r.Aantal.Value
                                   eerder.Wat = VtF($"{eerder.Huidig:#,##0.##} → {eerder.Aantal.Value:#,##0.##} (samen met rij {r.Rij})")
                                   ongewijzigd.Remove(eerder)
                                   r.Wat = VtF($"opgeteld bij rij {eerder.Rij}")
                                   overgeslagen.Add(r)
                                   Continue For
                               End If
                               Dim locatieId = r.LocatieId
                               Dim plaatsNaam = r.Plaats
                               ' Sums every stock record for the article, location id and trimmed
                               ' place; for a new location LocatieId is 0, so Huidig is 0 unless a
                               ' record carries location id 0.
                               r.Huidig = standen.Where(Function(s) s.ArtId = r.ArtId AndAlso s.LocatieId = locatieId AndAlso String.Equals(s.Plaats.Trim(), plaatsNaam, StringComparison.OrdinalIgnoreCase)).Sum(Function(s) s.Aantal)
                               r.Ok = True
                               ' Near-equal amounts count as unchanged to absorb floating-point
                               ' noise.
                               If Math.Abs(r.Huidig - r.Aantal.Value) < 0.0000001 Then
                                   r.Wat = Vt("ongewijzigd")
                                   ongewijzigd.Add(r)
                               Else
                                   r.Wat = String.Format("{0:#,##0.##} → {1:#,##0.##}", r.Huidig, r.Aantal.Value)
                               End If
                               ' Only accepted rows become merge targets, so a rejected row never
                               ' absorbs later ones.
                               aanwezig(sleutel) = r
                           Next
                           tabel.ItemsSource = rijen.Select(Function(r) New Toon With {.Row = r}).ToList
                           Dim tellend = rijen.Where(Function(r) r.Ok).ToList
                           ' New locations and places are counted distinct and case-insensitively
                           ' over accepted rows, matching what booking will create.
                           Dim ecoLocaties = tellend.Where(Function(r) r.NieuweLocatie).Select(Function(r) r.Locatie.ToLowerInvariant()).Distinct().Count()
                           Dim ecoPlaatsen = tellend.Where(Function(r) r.NieuwePlaats).Select(Function(r) (r.Locatie & "|" & r.Plaats).ToLowerInvariant()).Distinct().Count()
                           ' Merged rows are left out of the skipped count because their amount is
                           ' booked through the earlier row.
                           totaal.Text = VtF($"{tellend.Count} lijn(en) te boeken ({tellend.Where(Function(r) Not ongewijzigd.Contains(r)).Count()} met een ander aantal)") & If(ecoLocaties + ecoPlaatsen > 0, VtF($", {ecoLocaties} nieuwe locatie(s) en {ecoPlaatsen} nieuwe plaats(en)"), "") & ". " &
                               VtF($"{rijen.Where(Function(r) Not r.Ok AndAlso Not overgeslagen.Contains(r)).Count()} rij(en) worden overgeslagen (zie Wat).")
                       End Function
        ' Both handlers rerun the whole evaluation; the call below fills the grid before the
        ' dialog opens.
        AddHandler blad.SelectionChanged, Async Sub(s, e) Await vernieuw()
        AddHandler aanmaken.IsCheckedChanged, Async Sub(s, e) Await vernieuw()
        Await vernieuw()

        Dim inhoud As New StackPanel With {.Spacing = 8}
        inhoud.Children.Add(Kaart.CreateTextBlock(System.IO.Path.GetFileName(pad), "SectionTitle"))
        inhoud.Children.Add(blad)
        inhoud.Children.Add(doelToon)
        inhoud.Children.Add(tabel)
        inhoud.Children.Add(totaal)
        inhoud.Children.Add(aanmaken)
        Dim toelichting = Kaart.CreateTextBlock("Zoals een inventaris: de voorraad op die locatie en plaats wordt het aantal uit het bestand, met een historiekregel (correctie). Andere locaties en plaatsen van het artikel blijven zoals ze zijn.", "Muted")
        toelichting.TextWrapping = Avalonia.Media.TextWrapping.Wrap
        inhoud.Children.Add(toelichting)
        ' Anything other than the Boeken button, at index 1, cancels without booking.
        Dim keus = Await Dialoog.ToonAsync(vanaf, "Beginvoorraad importeren", inhoud, 1050, "Annuleren", "Boeken")
        If keus <> 1 Then Return False
        ' Only accepted rows are booked, carrying any amounts merged into them.
        Dim teBoeken = rijen.Where(Function(r) r.Ok).ToList()

        If teBoeken.Count = 0 Then
            Await Dialoog.VraagAsync(vanaf, "Beginvoorraad", "Er is niets om te boeken.", "OK")
            Return False
        End If

        'de nieuwe locaties maken
        Dim fouten As New List(Of String)
        ' Existing locations map trimmed name to the first id, case-insensitively; newly created
        ' ones are added so place creation and counts find their ids.
        Dim locatieIds = locaties.GroupBy(Function(l) l.Naam.Trim(), StringComparer.OrdinalIgnoreCase).ToDictionary(Function(g) g.Key, Function(g) g.First().Id, StringComparer.OrdinalIgnoreCase)
        For Each naam As String In teBoeken.Where(Function(r) r.NieuweLocatie).Select(Function(r) r.Locatie).Distinct(StringComparer.OrdinalIgnoreCase)
            ' Skips a name that already exists among the loaded locations.
            If locatieIds.ContainsKey(naam) Then Continue For
            Dim resultaat = Await d.Voorraadbeheer.LocatieBewaarAsync(New Locatie With {.Naam = naam}, False)
            If resultaat.Item2 <> "" Then
                fouten.Add(VtF($"locatie {naam}: {Vt(resultaat.Item2)}"))
            Else
                ' The new id is recorded so places and counts for this name find it below. If
                ' creation failed, the name stays absent and its places and counts are
                ' dropped; the error is already listed in fouten.
                locatieIds(naam) = resultaat.Item1
            End If
        Next

        'de nieuwe plaatsen maken
        For Each t As BeginvoorraadRij In teBoeken.Where(Function(r) r.NieuwePlaats).GroupBy(Function(r) (r.Locatie & "|" & r.Plaats).ToLowerInvariant()).Select(Function(g) g.First())
            ' One create call per distinct location/place pair; places whose location has no id
            ' are skipped.
            Dim locatieId As Integer
            If locatieIds.TryGetValue(t.Locatie, locatieId) Then
                Dim resultaat = Await d.Voorraadbeheer.PlaatsBewaarAsync(New Plaats With {.LocatieId = locatieId, .Naam = t.Plaats})
                ' An answer saying the place already exists is treated as success and not
                ' reported.
                If resultaat.Item2 <> "" AndAlso Not resultaat.Item2.Contains("al een plaats") Then
                    fouten.Add(VtF($"plaats {t.Locatie}/{t.Plaats}: {Vt(resultaat.Item2)}"))
                End If
            End If
        Next

        'dan alle tellingen boeken, per 500
        Dim tellingen = New List(Of VoorraadTelling)
        ' Rows whose location got no id are dropped here; the creation error is already in fouten.
        For Each t As BeginvoorraadRij In teBoeken
            Dim locatieId As Integer
            If locatieIds.TryGetValue(t.Locatie, locatieId) Then
                tellingen.Add(New VoorraadTelling With {.ArtId = t.ArtId, .ArtType = 1, .LocatieId = locatieId, .Plaats = t.Plaats, .Geteld = t.Aantal.Value})
            End If
        Next
        Dim geboekte = 0
        For begin = 0 To tellingen.Count - 1 Step 500
            Dim reeks = tellingen.Skip(begin).Take(500).ToList
            Dim melding = Await d.Voorraadbeheer.TellingenAsync(reeks)
            If melding <> "" Then fouten.Add(VtF($"lijnen {begin + 1}–{begin + reeks.Count}: {Vt(melding)}")) Else geboekte += reeks.Count
        Next
        ' Only the first ten errors are listed.
        Await Dialoog.VraagAsync(vanaf, "Beginvoorraad", VtF($"{geboekte} lijn(en) geboekt.") & If(fouten.Count > 0, Vt(" Niet gelukt: ") & String.Join("; ", fouten.Take(10)) & ".", ""), "OK")
        ' True as soon as any batch was booked, even when others failed.
        Return geboekte > 0
    End Function

    ''' <summary>Een voorbeeld beginvoorraad in de tijdelijke map, om uit te vullen.</summary>
    Public Sub OpenVoorbeeld()
        ' Fixed path in the temp folder, so each call overwrites the previous sample.
        Dim pad = IO.Path.Combine(IO.Path.GetTempPath(), "PrivoNix", "beginvoorraad-voorbeeld.csv")
        IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(pad))
        Dim sb As New Text.StringBuilder
        sb.AppendLine("Artikel;Omschrijving;Locatie;Plaats;Aantal")
        sb.AppendLine("1234567;Kabel XVB 3G2,5 (ter info);MAGAZIJN;Rek A1;150")
        sb.AppendLine("5412345000013;Op EAN-code kan ook;MAGAZIJN;Rek A2;12")
        sb.AppendLine("7654321;Zonder locatie = standaardlocatie;;;4")
        ' Written with a UTF-8 byte-order mark; the semicolon-separated header shows the expected
        ' columns, and the last row shows that empty location and place fall back to the default
        ' location.
        IO.File.WriteAllText(pad, sb.ToString(), New Text.UTF8Encoding(True))
        ' The shell opens the file with the program associated with .csv.
        Process.Start(New ProcessStartInfo(pad) With {.UseShellExecute = True})
    End Sub

End Module
