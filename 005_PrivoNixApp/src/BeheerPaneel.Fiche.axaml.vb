' Opens, creates and copies records of the kind in `_definitie` and lays them out as cards of
' input controls. `OpenAsync` fetches a saved record, and `NieuwAsync` builds a blank or copied
' one; both hand it to `ToonAsync`. `ToonAsync` stores it in `_fiche`, fills the header, sets
' buttons by the user's rights, rebuilds the cards through `BouwFicheAsync` and then snapshots the
' shown values into `_bewaard` for change tracking. `BouwFicheAsync` refills `_velden` by column
' name and keeps `_vullen` True while it builds.
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Controls.Primitives
Imports Avalonia.Controls.Selection
Imports Avalonia.Input
Imports Avalonia.Layout
Imports Avalonia.Media
Imports Avalonia.Platform.Storage
Imports PrivoNix.Aanmelding
Imports PrivoNix.Beheer
Imports PrivoNix.Data

Partial Public Class BeheerPaneel
    Inherits UserControl

    Private Async Function OpenAsync(id As Integer) As Task
        Try
            ' A missing record returns Nothing rather than throwing, so it gets its own message;
            ' any exception is caught and reported through `Melding` instead of propagating.
            Dim f = Await _diensten.Beheer.HaalAsync(_definitie.Soort, id)
            If f Is Nothing Then
                Melding("Deze fiche bestaat niet (meer).")
                Exit Function
            End If
            Dim samenstelling As List(Of ElementLijn) = Nothing
            ' Only `Elementen` records have a composition; for every other kind `samenstelling`
            ' stays Nothing.
            If _definitie.Soort = BeheerSoort.Elementen Then samenstelling = Await _diensten.Beheer.SamenstellingAsync(id)
            Await ToonAsync(f, samenstelling)
        Catch ex As Exception
            Melding(Vt("Openen lukte niet: ") & ex.Message)
        End Try
    End Function

    Private Async Function NieuwAsync(kopie As Boolean) As Task
        ' Unsaved edits on the current record can cancel the new record before anything is
        ' replaced.
        If Not Await MagWeggaanAsync() Then Exit Function
        Dim f As BeheerFiche
        ' A copy is only possible when a record is shown; otherwise even with `kopie` True a fresh
        ' record is requested.
        If kopie AndAlso _fiche IsNot Nothing Then
            ' The copy is a new `BeheerFiche` that receives only the `Waarden` entries of the
            ' current record.
            f = New BeheerFiche
            For Each kv In _fiche.Waarden
                f.Waarden(kv.Key) = kv.Value
            Next
        Else
            Dim zoekFilter = Filter()
            ' The new record is prefilled from the current search filter's group, catalogue and
            ' group type.
            f = Await _diensten.Beheer.NieuwAsync(_definitie.Soort, zoekFilter.GroepId, zoekFilter.CatalogusId, zoekFilter.GroepType)
        End If
        ' The flag is set only while the grid selection is cleared, so the change is marked as
        ' coming from this code.
        _terugzetten = True
        _grid.SelectedItem = Nothing
        _terugzetten = False
        Await ToonAsync(f, Nothing)
        If kopie Then Melding("Kopie: pas minstens de code aan en bewaar.")
        Dim eerste As Control = Nothing
        ' Focus goes to the `call_id` control when the layout has one; otherwise focus is left
        ' alone.
        If _velden.TryGetValue("call_id", eerste) Then eerste.Focus()
    End Function

    Private Async Function ToonAsync(f As BeheerFiche, samenstelling As List(Of ElementLijn)) As Task
        _fiche = f
        ' Both Nothing and an empty list count as having no composition.
        _metSamenstelling = samenstelling IsNot Nothing AndAlso samenstelling.Count > 0
        Melding("")
        Dim nieuw = f.Id = 0
        ' A new record needs the `Toevoegen` right, while an existing one needs `Wijzigen`.
        Dim magBewerken = Mag(If(nieuw, Toegang.Toevoegen, Toegang.Wijzigen))
        _titel.Text = If(nieuw, VtF($"Nieuw: {Vt(_definitie.Enkelvoud, "enkelvoud")}"), $"{f.Tekst("call_id")}")
        _onder.Text = If(nieuw, Vt("Nog niet bewaard."), f.Tekst("descr_l1")) _
                      & If(nieuw OrElse f.GewijzigdOp Is Nothing, "", Environment.NewLine & VtF($"Laatst gewijzigd {f.GewijzigdOp:dd/MM/yyyy HH:mm} door {f.GewijzigdDoor}")) _
                      & If(magBewerken, "", Environment.NewLine & If(nieuw, Vt("Enkel lezen: je hebt in TALTENIX geen recht om dit te maken."), Vt("Enkel lezen: je hebt in TALTENIX geen recht om dit te wijzigen.")))
        _btnBewaar.IsVisible = magBewerken
        ' Copying and deleting are hidden for an unsaved record, which is one whose `Id` is 0.
        _btnKopie.IsVisible = Not nieuw AndAlso Mag(Toegang.Toevoegen)
        _btnVerwijder.IsVisible = Not nieuw AndAlso Mag(Toegang.Verwijderen)
        Await BouwFicheAsync(f, samenstelling)
        ' Disabling the whole card makes every field read-only at once when editing is not
        ' allowed.
        _kaart.IsEnabled = magBewerken
        ' The snapshot is taken after the controls are built, so the freshly shown values count as
        ' unchanged.
        _bewaard = Momentopname()
        ToonGewijzigd()
    End Function

    Private Async Function BouwFicheAsync(f As BeheerFiche, samenstelling As List(Of ElementLijn)) As Task
        ' Reset in `Finally`, so a failing build never leaves the flag stuck at True.
        _vullen = True
        Try
        _velden.Clear()
        _kaart.Children.Clear()
        Dim TypeId = If(_definitie.Soort = BeheerSoort.Typen, f.Geheel("type_id"), 0)
        Dim kostprijsVerborgen = _diensten.KostprijzenVerborgen
        For Each sectie In _definitie.Secties
            Dim velden = (From v In _definitie.Velden Where v.Sectie = sectie).ToList()
            If velden.Count = 0 Then Continue For
            Dim sectiePaneel As New StackPanel With {.Spacing = 10}
            sectiePaneel.Children.Add(Kaart.CreateTextBlock(sectie, "SectionTitle"))
            ' Two field columns with a 16-pixel gutter; wide fields span all three grid columns.
            Dim rij As New Grid With {.ColumnDefinitions = New ColumnDefinitions("*,16,*")}
            Dim r = 0, k = 0
            For Each v In velden
                Dim bind = Await MaakVeldAsync(v, f)
                ' Keyed by column name; if a column appears twice, the later control replaces the
                ' earlier one.
                _velden(v.Kolom) = bind.Item2
                ' Example with fields A narrow, B wide, C narrow and D narrow: A goes to row 0
                ' column 0 and k becomes 1. B, being wide with k 1, moves to row 1 and spans it,
                ' so r becomes 2. C goes to row 2 column 0, and D to row 2 column 2.
                If v.Breed AndAlso k = 1 Then r += 1 : k = 0
                rij.RowDefinitions.Add(New RowDefinition(GridLength.Auto))
                Grid.SetRow(bind.Item1, r) : Grid.SetColumn(bind.Item1, k * 2)
                If v.Breed Then Grid.SetColumnSpan(bind.Item1, 3)
                bind.Item1.Margin = New Thickness(0, 0, 0, 10)
                rij.Children.Add(bind.Item1)
                If v.Breed OrElse k = 1 Then r += 1 : k = 0 Else k = 1
            Next
            sectiePaneel.Children.Add(rij)
            Dim sectieKaart As New Border With {.Child = sectiePaneel}
            sectieKaart.Classes.Add("Card") : _kaart.Children.Add(sectieKaart)
        Next
        If _definitie.Soort = BeheerSoort.Elementen Then
            _samenKaart = New Border With {.Child = SamenstellingInhoud(f, samenstelling)}
            _samenKaart.Classes.Add("Card")
            _kaart.Children.Add(_samenKaart)
        End If
        ' The files card appears only for saved deliveries, since it is addressed by the record's
        ' `Id`.
        If _definitie.Soort = BeheerSoort.Leveringen AndAlso f.Id <> 0 Then
            Dim bestanden As New StackPanel With {.Spacing = 10}
            bestanden.Children.Add(Kaart.CreateTextBlock("Bestanden", "SectionTitle"))
            bestanden.Children.Add(New BestandenPaneel(_diensten, Documenten.Mapsoort.Leveringen, f.Id.ToString(), Nothing) With {.Height = 320})
            Dim bestandenKaart As New Border With {.Child = bestanden}
            bestandenKaart.Classes.Add("Card") : _kaart.Children.Add(bestandenKaart)
        End If
        ' The suppliers card needs a saved article and visible cost prices; it can change prices
        ' and calls `PrijzenVernieuwenAsync` back.
        If _definitie.Soort = BeheerSoort.Artikels AndAlso f.Id <> 0 AndAlso Not kostprijsVerborgen Then
            Dim leveranciers As New StackPanel With {.Spacing = 10}
            leveranciers.Children.Add(Kaart.CreateTextBlock("Leveranciers", "SectionTitle"))
            leveranciers.Children.Add(New ArtikelLeveranciersPaneel(_diensten, f.Id, _lijsten.Van("leverancier").ToList(), Mag(Toegang.Wijzigen), AddressOf PrijzenVernieuwenAsync))
            Dim leveranciersKaart As New Border With {.Child = leveranciers}
            leveranciersKaart.Classes.Add("Card") : _kaart.Children.Add(leveranciersKaart)
        End If
        ' The creation footer appears only for a saved record with a known creation time.
        If f.Id <> 0 Then
            If f.AangemaaktOp IsNot Nothing Then
                _kaart.Children.Add(Kaart.CreateTextBlock(VtF($"Aangemaakt {f.AangemaaktOp:dd/MM/yyyy} door {f.AangemaaktDoor} · nummer {f.Id}"), "Muted"))
            End If
        End If
        Finally
            _vullen = False
        End Try
    End Function

End Class
