' Copies the current sales document into a new one of a chosen kind, opens the margin check, and
' changes the document language while translating its lines. The copy path lists the allowed
' kinds, asks for one or takes the kind passed in, builds the new view, fills VoorKlant and
' VoorKopie, and then navigates to it. KiesTaalAsync and NaKlantTaalAsync share _taalMetDeHand: a
' manual choice sets it, and a customer chosen later then keeps that language. Both translate
' through LijnenVertalenAsync, given the old and the new language.
Option Strict On

Imports Avalonia.Controls
Imports Avalonia.Media
Imports PrivoNix.Documenten

Partial Public Class VerkoopdocumentView

    ''' <summary>Kopieer deze bon met zijn lijnen, referentie en opmerkingen naar een nieuw
    ''' document van een gekozen soort.</summary>
    Friend Async Function KopieerNaarNieuwAsync(soort As String) As Task
        ' A customer is required because the new document gets this RelatieId.
        If _bon Is Nothing OrElse _bon.RelatieId = 0 Then
            Melding("Kies eerst de klant.") : Return
        End If
        ' Commits the cell still being edited so that _lijnen and the copied lines include it.
        FindControl(Of DataGrid)("GridLijnen").CommitEdit()
        Dim Services = _diensten
        Dim soorten As New List(Of (Naam As String, Nummer As Integer, Bouw As Func(Of VerkoopdocumentView)))
        soorten.Add(("Factuur", 14, Function() Factuur(Services, "")))
        soorten.Add(("Leveringsbon", 34, Function() Leveringsbon(Services, "")))
        soorten.Add(("Verkoopofferte", 51, Function() Offerte(Services, "")))
        soorten.Add(("Orderbevestiging", 36, Function() Orderbevestiging(Services, "")))
        soorten.Add(("Werkbon", 71, Function() Werkbon(Services, "")))
        ' Keeps only kinds that Services.Mag allows adding with their number; the combo indices
        ' follow this filtered order.
        soorten = soorten.Where(Function(s) Services.Mag(s.Nummer, Aanmelding.Toegang.Toevoegen)).ToList
        If soorten.Count = 0 Then Melding("Je mag in TALTENIX geen nieuwe documenten maken.") : Return
        ' An unrecognised _bron gives an empty name, so FindIndex returns -1 and Math.Max selects
        ' the first remaining kind.
        Dim huidigeSoort As String = If(TypeOf _bron Is FactuurBron, "Factuur",
                   If(TypeOf _bron Is LeveringsbonBron, "Leveringsbon",
                   If(TypeOf _bron Is OfferteBron, "Verkoopofferte",
                   If(TypeOf _bron Is OrderbevestigingBron, "Orderbevestiging",
                   If(TypeOf _bron Is WerkbonBron, "Werkbon", "")))))
        ' For example, a WerkbonBron where Werkbon was filtered out gives index -1, which becomes
        ' 0 and preselects the first allowed kind.
        Dim soortKeuze As New ComboBox With {.ItemsSource = soorten.Select(Function(s) s.Naam).ToList, .MinWidth = 260,
            .SelectedIndex = Math.Max(0, soorten.FindIndex(Function(s) s.Naam = huidigeSoort))}
        Dim aantalLijnen = _lijnen.Count
        Dim tekst As New TextBlock With {
             .Text = VtF($"Een nieuw document voor {_bon.Naam}, met {aantalLijnen} lijn{VerkoopTaal.PluralSuffix(aantalLijnen, "en")}, de referentie en de opmerkingen. ") &
                Vt("De lijnen worden nieuwe lijnen: geen herkomst, voorraad of reservatie, en dit document blijft zoals het is.") &
                If(_lijnen.Any(Function(r) r.Lijn.IsUren), Vt(" Uren worden op een ander document dan een werkbon een gewone lijn."), ""),
             .TextWrapping = TextWrapping.Wrap}
        Dim keuze As New StackPanel With {.Spacing = 10}
        keuze.Children.Add(tekst)
        keuze.Children.Add(New TextBlock With {.Text = "Wat wordt het?", .FontWeight = Avalonia.Media.FontWeight.SemiBold})
        keuze.Children.Add(soortKeuze)
        ' A kind passed in skips the dialog; an unknown name falls back to index 0 the same way.
        If soort IsNot Nothing Then
            soortKeuze.SelectedIndex = Math.Max(0, soorten.FindIndex(Function(s) s.Naam = soort))
        ElseIf Await Dialoog.ToonAsync(Me, "Kopiëren naar een nieuw document", keuze, 480, "Annuleren", "Kopiëren") <> 1 Then
            Return
        End If
        ' Math.Max guards against SelectedIndex -1 when nothing is selected.
        Dim nieuw = soorten(Math.Max(0, soortKeuze.SelectedIndex)).Bouw()
        nieuw.VoorKlant = _bon.RelatieId
        nieuw.VoorKopie = New VerkoopdocumentView.Kopie With {
            .Van = If(_bon.Nummer = "", Vt("een nieuwe " & _bron.Naam), $"{_bron.NaamTaal} {_bon.Nummer}"),
            .Lijnen = _lijnen.Select(Function(r) r.Lijn).ToList,
            .Referentie = Velden.Lees(Me, "TxtReferentie"),
            .Opmerking1 = Velden.Lees(Me, "TxtOpmerking1"),
            .Opmerking2 = Velden.Lees(Me, "TxtOpmerking2")}
        ' Navigation happens only after VoorKlant and VoorKopie are set on the new view.
        _diensten.Ga(nieuw)
    End Function

    Private Async Function MargeAsync() As Task
        ' Nothing is shown when cost prices are hidden.
        If _bon Is Nothing OrElse _diensten.KostprijzenVerborgen Then Return
        FindControl(Of DataGrid)("GridLijnen").CommitEdit()
        Dim titel = If(_bon.Nummer = "", VtF($"Marge – nieuwe {_bron.NaamTaal}"), VtF($"Marge – {_bron.NaamTaal} {_bon.Nummer}"))
        Await Margecontrole.ToonAsync(Me, titel, MargeRijen(),
            If(_bon.KlantkortingPct <> 0, VtF($"Met de klantkorting van {_bon.KlantkortingPct:0.##} %."), ""))
    End Function

    ''' <summary>Een gekozen taal doorvoeren op de bon en zijn lijnen laten vertalen.</summary>
    Private Async Function KiesTaalAsync(taal As Integer) As Task
        ' Read-only documents and invalid language codes are ignored.
        If _bon Is Nothing OrElse Not _magBewaren OrElse Not Documenttaal.IsGeldig(taal) Then Return
        Dim oud = Documenttaal.OfNederlands(_bon.Taal)
        ' Choosing the language already in effect does nothing; OfNederlands normalises the stored
        ' value before comparing.
        If taal = oud Then Return
        ' Marks the language as chosen by hand, which NaKlantTaalAsync respects.
        _bon.Taal = taal : _taalMetDeHand = True
        ToonTaal() : Gewijzigd()
        Await LijnenVertalenAsync(oud, taal, VtF($"Dit document staat nu in het {Vt(Documenttaal.Naam(taal), "taal")}."))
    End Function

    ''' <summary>Na het kiezen van een klant: de lijnen volgen de taal van het document in plaats
    ''' van de taal waarin ze stonden; een zelf gekozen taal blijft staan.</summary>
    Private Async Function NaKlantTaalAsync(taalVoor As Integer, klantTaal As Integer) As Task
        If _bon Is Nothing Then Return
        Dim taal = Documenttaal.OfNederlands(_bon.Taal)
        ' A manual language wins over a different customer language; the user only gets a message.
        If _taalMetDeHand AndAlso Documenttaal.OfNederlands(klantTaal) <> taal Then
            Melding(VtF($"De taal blijft {Vt(Documenttaal.Naam(taal), "taal")} (zelf gekozen); deze klant staat op {Vt(Documenttaal.Naam(klantTaal), "taal")}. ") & Vt("Een andere taal kies je bovenaan bij ‘Taal’.")) : Return
        End If
        ' A valid previous language that differs leads to translating the lines; a previous
        ' language that matches leaves everything as is.
        If Documenttaal.IsGeldig(taalVoor) AndAlso taalVoor <> taal Then
            Await LijnenVertalenAsync(taalVoor, taal, VtF($"Deze klant staat op {Vt(Documenttaal.Naam(taal), "taal")}: het document nu ook."))
        ElseIf Not Documenttaal.IsGeldig(taalVoor) AndAlso taal <> Documenttaal.Nederlands Then
            Melding(VtF($"Deze klant staat op {Vt(Documenttaal.Naam(taal), "taal")}: nieuwe artikels krijgen hun omschrijving in het {Vt(Documenttaal.Naam(taal), "taal")}, en de afdruk is in het {Vt(Documenttaal.Naam(taal), "taal")}."))
        End If
    End Function

End Class
