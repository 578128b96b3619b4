' Builds and drives the edit form for one import profile inside ImportsView. ToonEditor creates
' every input control from the profile's values and lays them out in card grids. It wires the
' buttons to async handlers for choosing a sample file, previewing, saving, importing, processing
' the folder, opening the log and deleting, and then builds the field list for the chosen target.
' The target list _doelen is shared state: ToonEditor fills it, the target combo box shows its
' labels by position, and GekozenDoel maps the selected index back to a kind and table key.
' BestandTekst summarises the loaded sample records and JSON lists for the info line under the
' buttons.
Imports PrivoNix.Data
Imports PrivoNix.Eigen
Imports PrivoNix.Importeren
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Controls.Primitives
Imports Avalonia.Interactivity
Imports Avalonia.Layout
Imports Avalonia.Media
Imports System.Globalization

Partial Public Class ImportsView
    Inherits UserControl

    ' ============================================================ editor

    ' Eigen tabellen en het voorbeeld, bewaard zolang de bewerking loopt.

    ' De uitkomst van het voorbeeld, achter de knop 'Voorbeeld'.

    Private Sub ToonEditor(p As ImportProfiel)
        _huidig = p
        _melding.Text = ""
        _uitkomst.Children.Clear()

        ' _doelen holds (kind, own-table key, label) triples in display order. The combo box gets
        ' only the labels, so an index in the box is the same index here, which GekozenDoel relies
        ' on.
        _doelen = New List(Of (String, String, String)) From
            {("relatie", "", ImportDoel.Label("relatie", "")), ("werkbon", "", ImportDoel.Label("werkbon", ""))}
        _doelen.AddRange(_eigenTabellen.Select(Function(t) ("eigen", t.Sleutel, ImportDoel.Label("eigen", t.Naam))))
        ' Een eigen tabel die al weg is, blijft als doel staan.
        If p.Doel = "eigen" AndAlso Not _doelen.Any(Function(d) d.Soort = "eigen" AndAlso d.Eigen = p.EigenTabel) Then
            ' The missing table's key stands in for its name in the label, with a marker added.
            ' The profile then still opens on its own target instead of quietly selecting another
            ' one.
            _doelen.Add(("eigen", p.EigenTabel, ImportDoel.Label("eigen", p.EigenTabel & VertaalFuncties.Vt(" (bestaat niet meer)"))))
        End If

        _naam = New TextBox With {.Text = p.Naam, .Watermark = "bv. Klanten uit de webshop"}
        ' FindIndex gives -1 when nothing matches and Math.Max turns that into 0, so an unknown
        ' target falls back to the first entry, relatie. For relatie and werkbon only the kind is
        ' compared; for an own table the key must match as well.
        _doel = New ComboBox() With
            {.ItemsSource = _doelen.Select(Function(x) x.Label).ToList(), .HorizontalAlignment = HorizontalAlignment.Stretch,
             .SelectedIndex = Math.Max(0, _doelen.FindIndex(Function(x) x.Soort = p.Doel AndAlso (p.Doel <> "eigen" OrElse x.Eigen = p.EigenTabel)))}
        ' Same fallback as the target: an unknown mode code selects the first entry of
        ' ImportModus.Alle rather than leaving the box empty.
        _modus = New ComboBox() With
            {.ItemsSource = ImportModus.Alle.Select(Function(x) x.Uitleg).ToList(), .HorizontalAlignment = HorizontalAlignment.Stretch,
             .SelectedIndex = Math.Max(0, ImportModus.Alle.ToList().FindIndex(Function(x) x.Code = p.Modus))}
        ' The key box gets no items here; it is only created and placed.
        _sleutel = New ComboBox() With {.HorizontalAlignment = HorizontalAlignment.Stretch}
        _nakijken = New CheckBox() With
            {.Content = "Eerst alles nakijken: is er één rij fout, dan wordt niets ingelezen", .IsChecked = p.EerstNakijken}
        _formaat = New ComboBox() With
            {.ItemsSource = ImportFormaat.Alle.Select(Function(x) x.Uitleg).ToList(), .HorizontalAlignment = HorizontalAlignment.Stretch,
             .SelectedIndex = Math.Max(0, ImportFormaat.Alle.ToList().FindIndex(Function(x) x.Code = p.Formaat))}
        _lijstPad = New TextBox() With {.Text = p.Lijst, .Watermark = "leeg = het bestand is de lijst (of één rij)"}
        _werkblad = New TextBox() With {.Text = p.Werkblad, .Watermark = "leeg = het eerste"}
        _bestandInfo = Kaart.CreateTextBlock(If(_voorbeeldPad = "", "Nog geen voorbeeldbestand gekozen.", BestandTekst()), "Muted")
        _bestandInfo.TextWrapping = TextWrapping.Wrap
        _actief = New CheckBox() With {.Content = "Vanzelf inlezen uit deze map", .IsChecked = p.Actief}
        _map = New TextBox() With {.Text = p.Map, .Watermark = "bv. \\server\import\klanten"}
        _patroon = New TextBox() With {.Text = p.Patroon, .Watermark = "*.json"}
        ' Formatted with the invariant culture so the minutes text does not depend on the user's
        ' regional settings.
        _minuten = New TextBox() With {.Text = p.ElkeMinuten.ToString(CultureInfo.InvariantCulture), .Width = 80, .HorizontalAlignment = HorizontalAlignment.Left}

        ' Wie bij een fout een taak krijgt.
        _meldenAan = New TextBox() With {.Text = p.MeldenAan, .Watermark = "naam van een gebruiker (leeg = niemand)"}

        Dim kolommen = New Grid With {.ColumnDefinitions = New ColumnDefinitions("*,16,*"), .RowDefinitions = New RowDefinitions("Auto,Auto,Auto")}
        ' Places a control at (column, row) with a column span and adds it to the grid. Columns 0
        ' and 2 hold fields and column 1 is a 16-pixel gap, so span 3 covers the full width, as
        ' used for the check box.
        Dim plaats = Sub(c As Control, kol As Integer, rij As Integer, span As Integer)
                         Grid.SetColumn(c, kol)
                         Grid.SetRow(c, rij)
                         Grid.SetColumnSpan(c, span)
                         kolommen.Children.Add(c)
                     End Sub
        plaats(Vak("Naam", _naam, ""), 0, 0, 1)
        plaats(Vak("Wat worden de rijen?", _doel, ""), 2, 0, 1)
        plaats(Vak("Als de rij al bestaat", _modus, ""), 0, 1, 1)
        plaats(Vak("Sleutel: hoe een bestaande rij gevonden wordt", _sleutel, "Een veld dat uit het bestand komt en een rij uniek maakt, bv. het btw-nummer of het ticketnummer."), 2, 1, 1)
        plaats(_nakijken, 0, 2, 3)

        ' Het voorbeeldbestand erin zetten: er worden de velden uit gekozen en een
        ' voorbeeld getoond. De echte bestanden komen uit de map via 'vanzelf'.
        Dim kies As New Button With {.Content = "Voorbeeldbestand kiezen…"}
        kies.Classes.Add("Secondary")
        ToolTip.SetTip(kies, "Een bestand zoals de klant het levert: om de velden te kiezen en het voorbeeld te tonen. Er wordt niets ingelezen.")
        AddHandler kies.Click, Async Sub(s, e) Await KiesVoorbeeldAsync()

        Dim voorstel As New Button With {.Content = "Velden voorstellen"}
        voorstel.Classes.Add("Secondary")
        ToolTip.SetTip(voorstel, "Vult de lege velden in op de namen in het voorbeeldbestand (bv. 'postcode', 'zip', 'customerNumber').")
        AddHandler voorstel.Click, Sub(s, e) StelVoor()

        ' Een JSON heeft meer lijsten: de gebruiker kiest er een uit het voorbeeldbestand.
        Dim lijstKnop As New Button() With {.Content = "▾", .Padding = New Thickness(8, 4)}
        lijstKnop.Classes.Add("Secondary")
        ToolTip.SetTip(lijstKnop, "De lijsten in het voorbeeldbestand.")
        ' The menu is built at click time from _jsonLijsten, so it always lists the lists of the
        ' sample file loaded last. Each entry shows the path with its count and hands only the
        ' path to SetListPath.
        AddHandler lijstKnop.Click, Sub(s, e) KeuzeMenu(lijstKnop, _jsonLijsten.Select(Function(x) ($"{x.Pad} ({x.Aantal})", x.Pad)).ToList(), AddressOf SetListPath)

        Dim bestand As New Grid With {.ColumnDefinitions = New ColumnDefinitions("*,4,Auto")}
        bestand.Children.Add(_lijstPad)
        Grid.SetColumn(lijstKnop, 2)
        bestand.Children.Add(lijstKnop)
        Dim lijst As New Grid With {.ColumnDefinitions = New ColumnDefinitions("*,16,*,16,*"), .RowDefinitions = New RowDefinitions("Auto,Auto")}
        ' Same placing helper for the five-column grid: fields sit in columns 0, 2 and 4, so span
        ' 5 takes the whole row.
        Dim plaatsLijst = Sub(c As Control, kol As Integer, rij As Integer, span As Integer)
                              Grid.SetColumn(c, kol)
                              Grid.SetRow(c, rij)
                              Grid.SetColumnSpan(c, span)
                              lijst.Children.Add(c)
                          End Sub
        plaatsLijst(Vak("Formaat", _formaat, ""), 0, 0, 1)
        plaatsLijst(Vak("Lijst in het bestand (JSON)", bestand, "bv. data.klanten"), 2, 0, 1)
        plaatsLijst(Vak("Werkblad (Excel)", _werkblad, ""), 4, 0, 1)

        ' De knoppen, met eronder wat er over het voorbeeldbestand bekend is.
        Dim knoppen As New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 8}
        knoppen.Children.Add(kies)
        knoppen.Children.Add(voorstel)
        Dim keuze As New StackPanel With {.Spacing = 6}
        keuze.Children.Add(knoppen)
        keuze.Children.Add(_bestandInfo)
        plaatsLijst(keuze, 0, 1, 5)

        Dim veldenKolom As New StackPanel With {.Spacing = 8}
        veldenKolom.Children.Add(Kaart.CreateTextBlock("Velden", "SectionTitle"))
        Dim veldenUitleg As TextBlock = Kaart.CreateTextBlock("Per veld: waar de waarde in het bestand staat (het pad, bv. adres.postcode, of de kolom). Met + zet je er meer samen (voornaam + achternaam). Een vaste waarde geldt als het bestand niets heeft. Lege waarden laten een bestaand veld zoals het was.", "Muted")
        veldenUitleg.TextWrapping = TextWrapping.Wrap
        veldenKolom.Children.Add(veldenUitleg)
        veldenKolom.Children.Add(Ouder.Los(_veldenPaneel))

        ' De map met een kiezer erachter.
        Dim kiesMap As New Button With {.Content = "Kiezen…"}
        kiesMap.Classes.Add("Secondary")
        AddHandler kiesMap.Click, Async Sub(s, e) Await KiesMapAsync()
        Dim map As New Grid With {.ColumnDefinitions = New ColumnDefinitions("*,8,Auto")}
        map.Children.Add(_map)
        Grid.SetColumn(kiesMap, 2)
        map.Children.Add(kiesMap)

        ' Het inlezen vanzelf, met bij een fout een taak voor iemand.
        Dim vanzelf As New Grid With {.ColumnDefinitions = New ColumnDefinitions("2*,16,*,16,*"), .RowDefinitions = New RowDefinitions("Auto,Auto,Auto,Auto")}
        ' Same placing helper again. The first column is twice as wide as the others, which gives
        ' the folder box and its picker button more room.
        Dim plaatsVanzelf = Sub(c As Control, kol As Integer, rij As Integer, span As Integer)
                                Grid.SetColumn(c, kol)
                                Grid.SetRow(c, rij)
                                Grid.SetColumnSpan(c, span)
                                vanzelf.Children.Add(c)
                            End Sub
        plaatsVanzelf(Kaart.CreateTextBlock("Vanzelf uit een map", "SectionTitle"), 0, 0, 5)
        plaatsVanzelf(Vak("Map", map, ""), 0, 1, 1)
        plaatsVanzelf(Vak("Bestanden", _patroon, "bv. *.json of *.csv;*.xlsx"), 2, 1, 1)
        plaatsVanzelf(Vak("Elke … minuten", _minuten, ""), 4, 1, 1)
        plaatsVanzelf(Vak("Bij een fout een taak voor", _meldenAan, "Een TALTENIX-gebruiker; hij vindt de taak bij Taken."), 0, 2, 1)
        plaatsVanzelf(_actief, 2, 2, 3)
        ' Waar de bestanden na het inlezen heen gaan.
        Dim vanzelfUitleg As TextBlock = Kaart.CreateTextBlock("Gelukt: het bestand gaat naar de submap 'verwerkt', anders naar 'fout', telkens met een resultaatbestand ernaast. Dat gebeurt in de ronde van de automatisaties: zet op één pc 'Automatisaties uitvoeren' aan, of de geplande taak (Beheer › Automatisaties). De map moet vanaf die pc bereikbaar zijn.", "Muted")
        vanzelfUitleg.TextWrapping = TextWrapping.Wrap
        plaatsVanzelf(vanzelfUitleg, 0, 3, 5)

        ' Voorbeeld toont alleen wat er zou gebeuren.
        Dim bewaar As New Button With {.Content = "Bewaren"}
        bewaar.Classes.Add("Primary")
        AddHandler bewaar.Click, Async Sub(s, e) Await BewaarAsync()
        Dim voorbeeld As New Button With {.Content = "Voorbeeld"}
        voorbeeld.Classes.Add("Secondary")
        ToolTip.SetTip(voorbeeld, "Wat er met de rijen van het voorbeeldbestand zou gebeuren (nieuw, bijwerken, fout en waarom). Er wordt niets bewaard.")
        AddHandler voorbeeld.Click, Async Sub(s, e) Await VoorbeeldAsync()
        Dim inlezen As New Button With {.Content = "Bestand inlezen…"}
        inlezen.Classes.Add("Secondary")
        ToolTip.SetTip(inlezen, "Een bestand nu echt inlezen (het profiel wordt eerst bewaard). Het bestand blijft waar het staat.")
        AddHandler inlezen.Click, Async Sub(s, e) Await InlezenAsync()
        Dim mapNu As New Button With {.Content = "Map nu verwerken"}
        mapNu.Classes.Add("Secondary")
        ToolTip.SetTip(mapNu, "De bestanden in de map nu inlezen, zonder op de ronde te wachten (ook als 'vanzelf' uit staat).")
        AddHandler mapNu.Click, Async Sub(s, e) Await MapNuAsync()

        ' Het logboek van al eerder ingelezen bestanden; bij een nieuw profiel
        ' is er nog niets in te lezen.
        Dim logboek As New Button With {.Content = "Logboek…", .IsVisible = p.Id <> 0}
        logboek.Classes.Add("Secondary")
        ' The handler captures p.Id as it was when the editor was built.
        AddHandler logboek.Click, Async Sub(s, e) Await LogboekAsync(p.Id)

        ' Verwijderen kan alleen bij een bewaard profiel.
        Dim verwijder As New Button With {.Content = "Verwijderen…", .IsVisible = p.Id <> 0}
        verwijder.Classes.Add("Secondary")
        AddHandler verwijder.Click, Async Sub(s, e) Await VerwijderAsync()

        Dim knoppenRij As New WrapPanel With {.Orientation = Orientation.Horizontal}
        ' Margin on the right and bottom only, so buttons keep their gaps both side by side and
        ' when the panel wraps them onto a new row.
        For Each b In {bewaar, voorbeeld, inlezen, mapNu, logboek, verwijder}
            b.Margin = New Thickness(0, 0, 8, 8)
            knoppenRij.Children.Add(b)
        Next

        Dim stapel As New StackPanel With {.Spacing = 12, .MaxWidth = 1150, .HorizontalAlignment = HorizontalAlignment.Left}
        ' Title: for Id 0 it shows "Nieuw profiel", followed by the name if one is filled in; a
        ' saved profile shows just its name.
        stapel.Children.Add(Kaart.CreateTextBlock(If(p.Id = 0, If(p.Naam = "", VertaalFuncties.Vt("Nieuw profiel"), VertaalFuncties.Vt("Nieuw profiel: ") & p.Naam), p.Naam), "SectionTitle"))
        stapel.Children.Add(KaartVan(kolommen))
        stapel.Children.Add(KaartVan(lijst))
        stapel.Children.Add(KaartVan(veldenKolom))
        stapel.Children.Add(KaartVan(vanzelf))
        stapel.Children.Add(knoppenRij)
        stapel.Children.Add(Ouder.Los(_melding))
        stapel.Children.Add(Ouder.Los(_uitkomst))
        _editor.Content = stapel

        ' The fields are built once before the selection handler is attached. SelectedIndex was
        ' set in the initializer, before any handler existed, so the initial selection does not
        ' trigger a second rebuild.
        BouwVelden(p)

        ' Bij een ander doel de velden opnieuw opbouwen.
        AddHandler _doel.SelectionChanged, Sub(s, e)
                                               ' Rebuilds from the result of UitEditor rather than
                                               ' from p, so values typed since the editor opened
                                               ' feed the new field list.
                                               Dim huidig = UitEditor()
                                               BouwVelden(huidig)
                                           End Sub

    End Sub

    Private Function BestandTekst() As String
        ' Counts the distinct paths in the sample records, passing 200 as the limit to Paden.
        Dim velden = ImportBestand.Paden(_records, 200).Count

        ' Heeft het bestand lijsten en komt de keuze op (bijna) niets uit, dan
        ' worden de lijsten getoond zodat er een gekozen kan worden.
        Dim toonLijsten = _jsonLijsten.Count > 0 AndAlso (_records.Count = 0 OrElse _records.Count = 1 AndAlso _records(0).Velden.Count < 4)
        ' The file name comes from the sample path; the row and field counts are inserted before
        ' the text goes through VtF.
        Dim tekst = VertaalFuncties.VtF($"{IO.Path.GetFileName(_voorbeeldPad)}: {_records.Count} rij(en), {velden} veld(en)")
        Dim rest As String
        If Not toonLijsten Then
            rest = "."
        Else
            rest = VertaalFuncties.VtF($". Lijsten in het bestand: {String.Join(", ", _jsonLijsten.Select(Function(x) $"{x.Pad} ({x.Aantal})"))} — kies er een bij 'Lijst in het bestand'.")
        End If
        Return tekst & rest
    End Function

    Private Function GekozenDoel() As (Soort As String, Eigen As String)
        ' The null-conditional gives -1 when the combo box does not exist yet, and that falls
        ' through to the default below.
        Dim i = If(_doel?.SelectedIndex, -1)
        ' Any index outside _doelen, including no selection, falls back to relatie with no table
        ' key.
        If i < 0 OrElse i >= _doelen.Count Then Return ("relatie", "")
        Return (_doelen(i).Soort, _doelen(i).Eigen)
    End Function

    ''' <summary>
    ''' De velden van het gekozen doel: bij een eigen tabel de kolommen van die
    ''' tabel, anders de vaste lijst voor relatie of werkbon.
    ''' </summary>
    Private Function VeldenVan(doel As String, eigen As String) As List(Of ImportVeld)
        ' FirstOrDefault gives Nothing when no own table has this key, as with an empty key for
        ' relatie or werkbon, or a table that no longer exists.
        Return ImportVelden.Voor(doel, _eigenTabellen.FirstOrDefault(Function(t) t.Sleutel = eigen))
    End Function

End Class
