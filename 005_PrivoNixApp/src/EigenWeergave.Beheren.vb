Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Controls.Documents
Imports Avalonia.Input
Imports Avalonia.Interactivity
Imports Avalonia.Layout
Imports Avalonia.Media
Imports PrivoNix.Data
Imports PrivoNix.Lijsten
Imports System.Text.Json

Partial Public Class EigenWeergave
    Inherits UserControl

    ' ========================================================================================
    ' Kolommen kiezen (dialoog)
    ' ========================================================================================

    ' ---------------------------------------------------------------------------------------------------------
    ' Alle te kiezen kolommen: eerst de huidige kolommen (in hun volgorde), daarna de andere. Filters op kolommen
    ' die wegvallen, worden verwijderd, net als een sorteerstand op zo'n kolom.
    ' ---------------------------------------------------------------------------------------------------------
    Private Async Function KolommenKiezenAsync() As Task
        LeesKolommenUitTabel()

        ' The current columns come first, in their order, followed by unused columns. Entries
        ' without a column definition are left out here, so applying the dialog drops them.
        Dim kolommen = _instelling.Kolommen.Where(AddressOf HasColumnDefinition).Select(AddressOf GetColumnDefinition).
                    Concat(_alle.Where(AddressOf IsColumnUnused)).ToList()

        Dim zichtbareSleutels As New HashSet(Of String)(_instelling.Kolommen.Select(Function(k) k.Sleutel), StringComparer.OrdinalIgnoreCase)

        ' Zoekfilter: toont de gekozen kolommen en de kolommen die aan de zoektekst voldoen.
        Dim kolomPaneel As New StackPanel With {.Spacing = 2}
        Dim zoekVak As New TextBox With {.Watermark = "Zoek een kolom"}
        Dim vernieuw As Action = Nothing
        vernieuw = Sub()
                        kolomPaneel.Children.Clear()
                        Dim zoekText = If(zoekVak.Text, "").Trim()
                        For Each k In kolommen
                            ' A ticked column is always listed. An unticked one appears only
                            ' when the search text is non-empty and matches its name or title.
                            Dim zichtbaar = zichtbareSleutels.Contains(k.Sleutel) OrElse
                                (zoekText <> "" AndAlso (k.Sleutel.Contains(zoekText, StringComparison.OrdinalIgnoreCase) OrElse k.Titel.Contains(zoekText, StringComparison.OrdinalIgnoreCase)))
                            If zichtbaar Then
                                Dim sleutel = k.Sleutel
                                Dim vink As New CheckBox With {.Content = k.Titel, .IsChecked = zichtbareSleutels.Contains(sleutel)}
                                AddHandler vink.IsCheckedChanged, Sub()
                                                                      If vink.IsChecked = True Then
                                                                          ' Ticks live only in VisibleKeys, so rebuilding the
                                                                          ' panel on every search keystroke keeps them.
                                                                          zichtbareSleutels.Add(sleutel)
                                                                      Else
                                                                          zichtbareSleutels.Remove(sleutel)
                                                                      End If
                                                                  End Sub
                                kolomPaneel.Children.Add(vink)
                            End If
                        Next
                    End Sub
        AddHandler zoekVak.TextChanged, Sub() vernieuw()
        vernieuw()

        Dim inhoud As New StackPanel With {.Spacing = 8}
        Dim uitleg As TextBlock = Kaart.CreateTextBlock("Vink aan wat je wil zien; ▲ ▼ bepalen de volgorde (van links naar rechts). " &
                                    "Breedte en volgorde kan je ook in de tabel zelf slepen.", New String() {"Muted"})
        uitleg.TextWrapping = TextWrapping.Wrap
        inhoud.Children.Add(uitleg)
        inhoud.Children.Add(zoekVak)
        inhoud.Children.Add(New ScrollViewer() With {.Content = kolomPaneel, .MaxHeight = 440})

        Dim knop = Await Dialoog.ToonAsync(Me, VtF($"Kolommen van ‘{Vt(_instelling.Naam)}’"), inhoud, 520,
                                   New String() {"Annuleren", "Standaard", "Toepassen"})
        ' The result is an index into the button array: 1 is "Standaard", 2 is "Toepassen".
        ' Zero or less leaves the view, its filters and its sorting untouched.
        If knop <= 0 Then Exit Function
        If knop = 1 Then
            ' Resetting to the defaults also discards kept widths. Filters and sorting are
            ' still pruned below.
            _instelling.Kolommen = Standaard(_instelling.Naam).Kolommen
        Else
            ' An empty choice is refused before anything changes or is saved.
            If zichtbareSleutels.Count = 0 Then Await Dialoog.VraagAsync(Me, "Kolommen", "Kies minstens één kolom.", New String() {"OK"}) : Exit Function

            ' De breedtes van de bestaande kolommen blijven behouden.
            Dim breedtes = _instelling.Kolommen.ToDictionary(Function(k) k.Sleutel, Function(k) k.Breedte, StringComparer.OrdinalIgnoreCase)
            ' The saved order follows the Columns list, not the order of ticking. A newly
            ' shown column gets width 0.
            _instelling.Kolommen = kolommen.Where(Function(k) zichtbareSleutels.Contains(k.Sleutel)).Select(
                          Function(k) New WeergaveKolomKeuze With {.Sleutel = k.Sleutel, .Breedte = If(breedtes.ContainsKey(k.Sleutel), breedtes(k.Sleutel), 0)}).ToList()
        End If

        ' Filters op kolommen die niet meer getoond worden, vallen weg; hetzelfde geldt voor de sorteerstand.
        For Each naam In _instelling.Filters.Keys.ToList()
            ' Filters are keyed by column name. A filter goes when no kept column has that
            ' name.
            If Not _instelling.Kolommen.Any(Function(k) k.Sleutel = naam) Then _instelling.Filters.Remove(naam)
        Next
        If Not _instelling.Kolommen.Any(AddressOf IsSortedColumn) Then _instelling.Sorteer = ""
        Bewaar()
        Await LaadAsync()
    End Function

    ' ---------------------------------------------------------------------------------------------------------------------------------
    ' Een naam vragen voor een nieuwe of te hernoemen weergave; Nothing als afgebroken. Niet twee weergaven
    ' met dezelfde naam — dat zou twee ‘knoppen’ in de werkbalk geven die beide naar dezelfde kolommen en
    ' filters verwijzen.
    ' ---------------------------------------------------------------------------------------------------------------------------------
    Private Async Function VraagNaamAsync(titel As String, voorstel As String) As Task(Of String)
        Dim vak As New TextBox With {.Text = voorstel}
        Dim paneel As New StackPanel With {.Spacing = 6}
        paneel.Children.Add(Kaart.CreateTextBlock("Naam", New String() {"FieldLabel"}))
        paneel.Children.Add(vak)
        ' The panel is shown again on each retry, so the box gets focus every time.
        AddHandler paneel.AttachedToVisualTree, Sub() vak.Focus()

        ' The same panel is reused on each retry, so the typed text stays after a refusal.
        Do
            ' Only the second button (OK) continues. Any other result returns Nothing.
            If Await Dialoog.ToonAsync(Me, titel, paneel, 420, New String() {"Annuleren", "OK"}) <> 1 Then Return Nothing
            Dim naam = If(vak.Text, "").Trim()

            ' An empty or blank name just reopens the dialog, without a message.
            If naam = "" Then Continue Do
            ' The current view's own name is accepted only when the title starts with
            ' "Hernoem", so a rename may keep its name or change only its case. For new views
            ' and copies, a case-insensitive match with any view is refused.
            If _scherm.Weergaven.Any(Function(w) w.Naam.Equals(naam, StringComparison.OrdinalIgnoreCase)) AndAlso
                Not (titel.StartsWith("Hernoem") AndAlso String.Equals(naam, _instelling.Naam, StringComparison.OrdinalIgnoreCase)) Then

                Await Dialoog.VraagAsync(Me, titel, VtF($"Er is al een weergave ‘{naam}’."), New String() {"OK"})
                Continue Do
            End If
            Return naam
        Loop
    End Function

    ' ========================================================================================
    ' Weergaven beheren: nieuw, hernoemen, verwijderen
    ' ========================================================================================

    ' ----------------------------------------------------------------------------------
    ' Een nieuwe weergave met de standaard-kolommen, of als kopie van de huidige, met
    ' zijn kolommen en filters. De nieuwe wordt meteen gekozen; bij een nieuwe (geen
    ' kopie) volgt meteen de keuze van de kolommen.
    ' ----------------------------------------------------------------------------------
    Private Async Function NieuweWeergaveAsync(alsKopie As Boolean) As Task

        ' The table is read first, so a copy carries the widths and order currently shown.
        LeesKolommenUitTabel()
        ' The suggested number is the count plus one. It may clash with an existing name, and
        ' VraagNaamAsync then refuses it.
        Dim naam = Await VraagNaamAsync(If(alsKopie, "Kopie van de weergave", "Nieuwe weergave"),
                                        If(alsKopie, _instelling.Naam & Vt(" (kopie)"), VtF($"Weergave {_scherm.Weergaven.Count + 1}")))
        If naam Is Nothing Then Exit Function

        Dim w As WeergaveInstelling
        If alsKopie Then
            ' The JSON round trip gives the copy its own column list and filters, so later
            ' edits to one view don't reach the other. Only serialized properties are carried
            ' over.
            w = JsonSerializer.Deserialize(Of WeergaveInstelling)(JsonSerializer.Serialize(_instelling))
            w.Naam = naam
        Else
            w = Standaard(naam)
            w.Periode = _instelling.Periode      ' De keuze blijft, enkel de opzet is nieuw
        End If
        Opschonen(w)
        _scherm.Weergaven.Add(w)
        _instelling = w
        _scherm.Actief = naam
        Bewaar()
        VulKeuze()
        _vullen = True
        _periode.SelectedIndex = PeriodeIndex(_instelling.Periode)
        _vullen = False

        Await LaadAsync()
        ' A copy keeps its columns. Only a new view goes straight to the column choice.
        If alsKopie Then Exit Function
        Await KolommenKiezenAsync()
    End Function

    ' ---------------------------------------------------------------------------------------------------------
    ' De huidige weergave een nieuwe naam geven.
    ' ---------------------------------------------------------------------------------------------------------
    Private Async Function HernoemAsync() As Task
        ' "Hernoemen" starts with "Hernoem", which lets the current name through the duplicate
        ' check.
        Dim naam = Await VraagNaamAsync("Hernoemen", _instelling.Naam)
        If naam Is Nothing Then Exit Function
        _instelling.Naam = naam
        _scherm.Actief = naam
        Bewaar()
        VulKeuze()
    End Function

    ' ----------------------------------------------------------------------------------
    ' De huidige weergave verwijderen; daarna wordt de eerste gekozen (of een nieuwe
    ' standaard-weergave als er geen meer over is). De gegevens zelf blijven, enkel
    ' deze kolommen en filters zijn weg.
    ' ----------------------------------------------------------------------------------
    Private Async Function VerwijderAsync() As Task
        If Await Dialoog.VraagAsync(Me, "Weergave verwijderen?",
                            VtF($"De weergave ‘{Vt(_instelling.Naam)}’ verwijderen? De gegevens zelf blijven, enkel deze kolommen en filters zijn weg."),
                            New String() {"Annuleren", "Verwijderen"}) <> 1 Then Exit Function
        _scherm.Weergaven.Remove(_instelling)
        ' If the last view was removed, a default one is added so there is always a view to
        ' select.
        If _scherm.Weergaven.Count = 0 Then _scherm.Weergaven.Add(Standaard("Mijn weergave"))
        ' After a removal the first remaining view becomes active, not a neighbour of the
        ' removed one.
        _instelling = _scherm.Weergaven(0)
        Opschonen(_instelling)
        _scherm.Actief = _instelling.Naam
        Bewaar()
        VulKeuze()
        _vullen = True
        _periode.SelectedIndex = PeriodeIndex(_instelling.Periode)
        _vullen = False
        Await LaadAsync()
    End Function

End Class
