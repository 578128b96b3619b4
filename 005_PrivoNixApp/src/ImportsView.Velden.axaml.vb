' Builds and reads back the field-mapping grid of the import profile editor, where each target
' field gets a source path, a fixed value and a preview from a sample file. BouwVelden fills the
' panel and records each row's text boxes in the _bronnen, _vast, _voorbeelden and _sublijsten
' dictionaries, keyed by field key or group name. UitEditor turns those boxes and the other editor
' controls back into an ImportProfiel. LeesVoorbeeld loads a sample file into _records, which then
' feeds the dropdown choices (BronKeuzes, KeuzeMenu) and the per-field previews
' (VernieuwVoorbeelden). Previews always come from a freshly built profile, so unsaved edits show
' at once.
#Region "Imports"

Imports System.ComponentModel
Imports System.IO
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Controls.Primitives
Imports Avalonia.Layout
Imports Avalonia.Media
Imports Avalonia.Threading
Imports PrivoNix.Importeren

#End Region

Partial Public Class ImportsView
    Inherits UserControl

    ' Editorvelden
    Private _naam As TextBox, _modus As ComboBox, _sleutel As ComboBox,
        _nakijken As CheckBox, _formaat As ComboBox, _lijstPad As TextBox,
        _werkblad As TextBox, _bestandInfo As TextBlock, _actief As CheckBox,
        _map As TextBox, _patroon As TextBox, _minuten As TextBox,
        _meldenAan As TextBox

    Private Sub BouwVelden(p As ImportProfiel)
        ' All four dictionaries are emptied before the rows are rebuilt, so UitEditor and
        ' VernieuwVoorbeelden only ever see the boxes of the current target.
        _veldenPaneel.Children.Clear() : _bronnen.Clear() : _vast.Clear()
        _voorbeelden.Clear() : _sublijsten.Clear()
        Dim velden = VeldenVan(p.Doel, p.EigenTabel)
        ' Index 0 is always the "no key" entry with an empty key; UitEditor relies on this by
        ' treating index 0 as no key.
        _sleutels = New List(Of (Sleutel As String, Label As String)) From {("", "(geen: elke rij is nieuw)")}
        _sleutels.AddRange(velden.Where(Function(v) v.KanSleutel).Select(Function(v) (v.Sleutel, v.Label)))
        _sleutel.ItemsSource = _sleutels.Select(Function(x) x.Label).ToList()
        ' FindIndex returns -1 when the profile's key is not among the keyable fields, and
        ' Math.Max turns that into 0, the "no key" entry; a null profile key is compared as "".
        _sleutel.SelectedIndex = Math.Max(0, _sleutels.FindIndex(
                Function(x) x.Sleutel = If(p.Sleutel, "")))
        ' Columns 0, 2, 4 and 6 hold field, source, fixed value and preview; 1, 3 and 5 are
        ' 8-pixel gaps. Every row reuses this string so the columns line up with the header.
        Dim kolomdeel = "230,8,*,8,170,8,200"
        Dim kop = New Grid With {.ColumnDefinitions = New ColumnDefinitions(kolomdeel)}
        ' Columns up to 2 (field and source) get the Secondary style and later ones Muted; column
        ' 0 gets no left margin and a wider right one.
        Dim kopKol = Sub(tekst As String, n As Integer)
                         Dim t = Kaart.CreateTextBlock(tekst, If(n <= 2, "Secondary", "Muted"))
                         t.Margin = New Thickness(If(n = 0, 0, 4), 0, If(n = 0, 8, 4), 0)
                         Grid.SetColumn(t, n)
                         kop.Children.Add(t)
                     End Sub
        kopKol("Veld", 0) : kopKol("In het bestand", 2) : kopKol("Vaste waarde", 4)
        kopKol("Voorbeeld (eerste rij)", 6)
        _veldenPaneel.Children.Add(kop)
        ' Groups appear in the order in which their first field occurs. The empty group gets no
        ' heading and no sublist row, so its fields always read from the row itself.
        For Each groep In velden.Select(Function(v) v.Groep).Distinct().ToList()
            Dim gNaam = groep
            If gNaam <> "" Then
                Dim groepKop = Kaart.CreateTextBlock(ImportGroep.Label(gNaam), "SectionTitle")
                groepKop.Margin = New Thickness(0, 10, 0, 0)
                _veldenPaneel.Children.Add(groepKop)
                ' Per los-veld-groep bepaal je hier éénmalig de sublijst; de bron-dropdown
                ' gebruikt die lijst om de velden van een eerste rij in die positie te tonen.
                Dim sublijstVak = New TextBox With {
                    .Text = p.Sublijst(gNaam),
                    .Watermark = "leeg = de velden staan in de rij zelf (één per rij)"
                }
                ' One sublist box per group, keyed by group name; BronKeuzes, UitEditor and
                ' LeesVoorbeeld all read it back from here.
                _sublijsten(gNaam) = sublijstVak
                Dim sublijstKnop = New Button With {.Content = "▾", .Padding = New Thickness(8, 4)}
                sublijstKnop.Classes.Add("Secondary")
                ' Picking a list path replaces the sublist text and refreshes the previews at
                ' once, because the preview row for this group now comes from another place.
                Dim toonLijst As Action(Of String) = Sub(lijstPad As String)
                                                         sublijstVak.Text = lijstPad
                                                         VernieuwVoorbeelden()
                                                     End Sub
                ' The list paths are computed on each click from the current _records, so the menu
                ' follows the latest sample file.
                AddHandler sublijstKnop.Click, Sub(s, e) KeuzeMenu(sublijstKnop,
                                                                   ImportBestand.LijstPaden(_records).Select(Function(x) (x, x)).ToList(),
                                                                   toonLijst)
                Dim sublijstRij = New Grid With {.ColumnDefinitions = New ColumnDefinitions(kolomdeel)}
                Dim kopSubLijst = Kaart.CreateTextBlock("Lijst in een rij", "Body")
                kopSubLijst.VerticalAlignment = VerticalAlignment.Center
                ToolTip.SetTip(kopSubLijst,
                    "Het pad naar de lijst in elke rij, bv. contactpersonen of lijnen. " &
                    "De velden hieronder zijn dan binnen één element van die lijst.")
                sublijstRij.Children.Add(kopSubLijst)
                Dim vakMetKnop = New Grid With {.ColumnDefinitions = New ColumnDefinitions("*,4,Auto")}
                vakMetKnop.Children.Add(sublijstVak)
                Grid.SetColumn(sublijstKnop, 2)
                vakMetKnop.Children.Add(sublijstKnop)
                Grid.SetColumn(vakMetKnop, 2)
                sublijstRij.Children.Add(vakMetKnop)
                _veldenPaneel.Children.Add(sublijstRij)
                ' A typed sublist only takes effect in the previews when the box loses focus.
                AddHandler sublijstVak.LostFocus, Sub(s, e) VernieuwVoorbeelden()
            End If
            For Each v In velden.Where(Function(x) x.Groep = gNaam)
                Dim veld = v
                ' Koppeling may return Nothing for a field with no mapping yet; the
                ' null-conditional then leaves both boxes empty.
                Dim koppeling = p.Koppeling(veld.Sleutel)
                Dim bron = New TextBox With {
                    .Text = If(koppeling?.Bron, ""),
                    .Watermark = If(veld.Verplicht, "verplicht bij een nieuwe rij", "")
                }
                Dim vast = New TextBox With {.Text = If(koppeling?.Vast, "")}
                Dim voorbeeld = Kaart.CreateTextBlock("", "Muted")
                voorbeeld.VerticalAlignment = VerticalAlignment.Center
                voorbeeld.TextTrimming = TextTrimming.CharacterEllipsis
                ' Field keys index the dictionaries, so a key occurring twice in the field list
                ' keeps only the last row's boxes.
                _bronnen(veld.Sleutel) = bron : _vast(veld.Sleutel) = vast : _voorbeelden(veld.Sleutel) = voorbeeld
                Dim header = Kaart.CreateTextBlock(Vt(veld.Label) & If(veld.Verplicht, " *", ""), "Body")
                header.VerticalAlignment = VerticalAlignment.Center : header.TextWrapping = TextWrapping.Wrap
                If veld.Uitleg <> "" Then ToolTip.SetTip(header, veld.Uitleg)
                Dim bronKnop = New Button With {.Content = "▾", .Padding = New Thickness(8, 4)}
                bronKnop.Classes.Add("Secondary")
                ToolTip.SetTip(bronKnop, "De velden in het voorbeeldbestand.")
                Dim kies As Action(Of String) = Sub(gekozen) bron.Text = gekozen
                ' BronKeuzes runs at click time with the group's current sublist text, so changing
                ' the sublist changes which paths are offered.
                AddHandler bronKnop.Click, Sub(s, e) KeuzeMenu(bronKnop, BronKeuzes(gNaam), kies)
                AddHandler bron.LostFocus, Sub(s, e) VernieuwVoorbeelden()
                AddHandler vast.LostFocus, Sub(s, e) VernieuwVoorbeelden()
                Dim vakMetKnop = New Grid With {.ColumnDefinitions = New ColumnDefinitions("*,4,Auto")}
                vakMetKnop.Children.Add(bron)
                Grid.SetColumn(bronKnop, 2) : vakMetKnop.Children.Add(bronKnop)
                Dim rij = New Grid With {.ColumnDefinitions = New ColumnDefinitions(kolomdeel)}
                rij.Children.Add(header)
                Grid.SetColumn(vakMetKnop, 2) : rij.Children.Add(vakMetKnop)
                Grid.SetColumn(vast, 4) : rij.Children.Add(vast)
                Grid.SetColumn(voorbeeld, 6) : rij.Children.Add(voorbeeld)
                _veldenPaneel.Children.Add(rij)
            Next
        Next
        VernieuwVoorbeelden()
    End Sub

    ''' <summary>Welke bron-keuzes er zijn voor een veld in de opgegeven groep</summary>
    ''' <remarks>Onder een sublijst de paden uit die sublijst, anders de
    ''' rijniveau-paden. Per pad de eerste waarde, zo zie je wat erin staat.</remarks>
    Private Function BronKeuzes(groep As String) As List(Of (Naam As String, Waarde As String))
        ' Fields outside a group, or in a group without a sublist box, use the row-level paths; a
        ' null sublist text counts as empty.
        Dim sublijst = If(groep = "" OrElse Not _sublijsten.ContainsKey(groep),
                          "", If(_sublijsten(groep).Text, "").Trim())
        Dim databron = If(sublijst = "", _records,
                          _records.SelectMany(Function(r) r.Lijst(sublijst)))
        ' With a sublist set, the elements of that list from every record are pooled before the
        ' paths are collected. Each choice shows the path with a shortened sample value, e.g.
        ' "naam   (Jansen)", but only the bare path is handed back.
        Return ImportBestand.Paden(databron, 200).
            Select(Function(x) ((If(x.voorbeeld <> "",
                                    $"{x.pad}   ({Kort(x.voorbeeld, 40)})", x.pad),
                                 x.pad))).ToList()
    End Function

    ''' <summary>Kort een waarde samen, voor in de keuzelijst</summary>
    Private Shared Function Kort(s As String, n As Integer) As String
        ' Line breaks become spaces so a menu entry or preview stays on one line; a null input
        ' gives "".
        Dim t = If(s, "").Replace(vbCr, " ").Replace(vbLf, " ")
        ' With n = 40, a 45-character value becomes its first 40 characters plus "…"; a value of
        ' 40 characters or fewer is returned unchanged.
        Return If(t.Length <= n, t, t.Substring(0, n) & "…")
    End Function

    ''' <summary>Toont een keuzelijst die een gekozen waarde geeft aan <paramref name="gekozen"/></summary>
    ''' <remarks>Bij de bron-dropdown schrijft dat een bron-pad naar het tekstvak,
    ''' bij de sublijst-dropdown een lijst naar het sublijst-tekstvak.</remarks>
    Private Sub KeuzeMenu(knop As Control, keuzes As List(Of (Naam As String, Waarde As String)),
                          gekozen As Action(Of String))
        Dim menu As New MenuFlyout
        ' With no choices the disabled hint is shown.
        If keuzes.Count = 0 Then
            menu.Items.Add(New MenuItem With {.Header = "Kies eerst een voorbeeldbestand.", .IsEnabled = False})
        End If
        ' At most 150 entries are shown, whatever the number of paths.
        For Each k In keuzes.Take(150)
            ' The value is copied to a local per iteration so each item's click handler passes its
            ' own path.
            Dim waarde = k.Waarde
            Dim item As New MenuItem With {.Header = k.Naam}
            AddHandler item.Click, Sub(s, e) gekozen(waarde)
            menu.Items.Add(item)
        Next
        menu.ShowAt(knop)
    End Sub

    ''' <summary>Toont onder elk veld de waarde uit het voorbeeldbestand</summary>
    Private Sub VernieuwVoorbeelden()
        ' Without a loaded sample all previews are blanked and nothing else is computed.
        If _records.Count = 0 Then
            For Each t In _voorbeelden.Values : t.Text = "" : Next : Exit Sub
        End If
        ' The profile is rebuilt from the editor, so previews use the unsaved source and fixed
        ' values and not the stored profile.
        Dim p = UitEditor()
        Dim r = _records(0)
        For Each kv In _voorbeelden
            Dim k = p.Koppeling(kv.Key)
            If k Is Nothing Then kv.Value.Text = "" : Continue For ' geen koppeling: geen voorbeeld
            ' The group is the part of the key before the first dot, e.g. "contact.naam" gives
            ' "contact"; a key without a dot has no group.
            Dim sleutelGroep = If(kv.Key.Contains("."c), kv.Key.Substring(0, kv.Key.IndexOf("."c)), "")
            Dim rij As ImportRecord = r
            ' When that group has a sublist, the preview comes from the first element of that list
            ' in the first record; an empty list leaves rij Nothing and the preview blank.
            If sleutelGroep <> "" AndAlso p.Sublijst(sleutelGroep) <> "" Then
                rij = r.Lijst(p.Sublijst(sleutelGroep)).FirstOrDefault()
            End If
            Dim waarde = If(rij Is Nothing, "", ImportRegels.Waarde(rij, k))
            kv.Value.Text = Kort(waarde, 60)
            ' The full value stays available as a tooltip when the preview text is cut off; an
            ' empty value removes the tooltip.
            ToolTip.SetTip(kv.Value, If(waarde = "", Nothing, waarde))
        Next
    End Sub

    ''' <summary>Leest het profiel uit de editorvelden</summary>
    Private Function UitEditor() As ImportProfiel
        Dim doel = GekozenDoel()
        ' Text that does not parse leaves minuten at 0, and 0 or less is later replaced by 5
        ' minutes.
        Dim minuten As Integer : Integer.TryParse(If(_minuten?.Text, "").Trim(), minuten)
        ' A ComboBox with no selection has index -1, which Math.Max turns into the first mode or
        ' format. A key index of 0 or outside _sleutels gives an empty key.
        Dim p As New ImportProfiel With {
            .Id = _huidig.Id,
            .Naam = If(_naam.Text, "").Trim,
            .Doel = doel.Item1,
            .EigenTabel = doel.Item2,
            .Modus = ImportModus.Alle(Math.Max(0, _modus.SelectedIndex)).Item1,
            .Sleutel = If(_sleutel.SelectedIndex > 0 AndAlso _sleutel.SelectedIndex < _sleutels.Count,
                          _sleutels(_sleutel.SelectedIndex).Sleutel, ""),
            .EerstNakijken = _nakijken.IsChecked.GetValueOrDefault(),
            .Formaat = ImportFormaat.Alle(Math.Max(0, _formaat.SelectedIndex)).Item1,
            .Lijst = If(_lijstPad.Text, "").Trim,
            .Werkblad = If(_werkblad.Text, "").Trim,
            .Actief = _actief.IsChecked.GetValueOrDefault(),
            .Map = If(_map.Text, "").Trim,
            .Patroon = If(_patroon.Text, "").Trim,
            .ElkeMinuten = If(minuten > 0, minuten, 5),
            .MeldenAan = If(_meldenAan.Text, "").Trim,
            .DoorId = If(_diensten.Gebruiker?.Id, 0),
            .DoorNaam = If(_diensten.Gebruiker?.Naam, "")
        }
        For Each kv In _bronnen
            Dim bron = If(kv.Value.Text, "").Trim, vaste = If(_vast(kv.Key).Text, "").Trim
            ' A field is only saved as a mapping when it has a source path, a fixed value or both;
            ' a field with neither is left out.
            If bron <> "" OrElse vaste <> "" Then
                p.Koppelingen.Add(New ImportKoppeling With {
                    .Doel = kv.Key, .Bron = bron, .Vast = vaste})
            End If
        Next
        ' Koppelingen die nog niet met een voorbeeldbestand op het scherm staan,
        ' verdwijnen anders in stilte: neem ze over.
        If _bronnen.Count = 0 AndAlso _huidig IsNot Nothing Then
            p.Koppelingen.AddRange(_huidig.Koppelingen)
        End If
        ' Every group's sublist is written, including empty ones, so clearing the box clears the
        ' stored sublist.
        For Each kv In _sublijsten
            p.Sublijsten(kv.Key) = If(kv.Value.Text, "").Trim
        Next
        Return p
    End Function

    ''' <summary>Leest een voorbeeldbestand en vult de bron-dropdowns</summary>
    Private Sub LeesVoorbeeld(pad As String)
        ' The profile is read first so the chosen format and list path decide how the sample file
        ' is parsed.
        Dim p = UitEditor()
        Try
            _voorbeeldPad = pad : _jsonLijsten = New List(Of (pad As String, n As Integer))
            ' Top-level JSON lists are only looked up when the format resolves to json; for other
            ' formats _jsonLijsten stays an empty list.
            If ImportFormaat.Van(p.Formaat, pad) = "json" Then _jsonLijsten = ImportBestand.Lijsten(ImportBestand.Tekst(File.ReadAllBytes(pad)))
            _records = ImportUitvoeren.MaakImportUitvoerder(_diensten, False).LeesBestand(p, pad)
            ' Een object op het eerste niveau levert in JSON één element op en er
            ' valt dan niets te koppelen: probeer de eerste lijst die erin staat.
            If _records.Count = 1 AndAlso p.Lijst = "" AndAlso _jsonLijsten.Count = 1 AndAlso _records(0).Velden.Count = 0 Then
                _lijstPad.Text = _jsonLijsten(0).pad
                ' The profile is rebuilt here so the list path just written to _lijstPad is used
                ' for the second read.
                _records = ImportUitvoeren.MaakImportUitvoerder(_diensten, False).LeesBestand(UitEditor(), pad)
            End If
            _bestandInfo.Text = BestandTekst()
            ' Een lege sublijst: stel vanzelf een lijst uit het bestand voor, zodat
            ' niemand die hoeft te raden. Wie zelf iets invulde, houdt dat.
            For Each kv In _sublijsten
                ' Only empty sublist boxes get a suggestion from the list paths found in the file.
                If If(kv.Value.Text, "").Trim = "" Then
                    kv.Value.Text = ImportRegels.StelLijst(kv.Key, ImportBestand.LijstPaden(_records))
                End If
            Next
            ' Bij een nieuw profiel zonder ingevulde bronnen: stel een eerste
            ' invulling voor, zodat niemand van nul hoeft te beginnen.
            If _huidig.Id = 0 AndAlso Not _bronnen.Values.Any(
                    Function(b) If(b.Text, "").Trim <> "") Then
                StelVoor()
            End If
            VernieuwVoorbeelden()
        Catch ex As Exception
            ' On any read failure _records is emptied, so the dropdowns show the "choose a sample
            ' file first" hint and the previews go blank; the message shows only the file name and
            ' the exception text.
            _records = New List(Of ImportRecord)
            _bestandInfo.Text = VtF($"{Path.GetFileName(pad)}: lezen lukte niet: {ex.Message}")
        End Try
    End Sub


#Region "Selectielijsten"

#End Region

End Class
