' Turns the companies selected in the KBO grid into relations. A dialog asks whether they become
' prospects or customers and which relation group they join. Each unlinked company is then
' created, saved and linked in turn, and the saved ids are added to the group in one call.
' Per-company failures are collected instead of stopping the loop, and the list is reloaded before
' the summary appears. A second method opens a phone link for a company when one can be built,
' then shows its contact window.
Imports PrivoNix
Imports PrivoNix.Kbo
Imports PrivoNix.Relaties
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Layout
Imports Avalonia.Media
Imports Avalonia.Threading

Partial Public Class KboView
    Inherits UserControl
    Implements ILaadbaar

    ''' <summary>
    ''' Only selected companies whose RelatieId is 0 are processed. For example, selecting five of
    ''' which two are already linked creates three, and the explanation mentions the two that are
    ''' skipped.
    ''' </summary>
    Private Async Function ProspectToevoegenAsync() As Task
        If Not _magRelaties Then Exit Function
        Dim gekozenBedrijven = _grid.SelectedItems.OfType(Of KboOnderneming)().ToList()
        Dim nieuw = gekozenBedrijven.Where(Function(o) o.RelatieId = 0).ToList()
        If nieuw.Count = 0 Then
            ' Niets te doen: niets gekozen, of alleen bedrijven die al in TALTENIX staan.
            _aantal.Text = If(gekozenBedrijven.Count = 0, Vt("Kies eerst een of meer bedrijven in de lijst (Ctrl+klik, Shift+klik)."), Vt("De gekozen bedrijven staan al in TALTENIX."))
            Exit Function
        End If

        Dim prospRadio As New RadioButton With {.Content = "Andere relatie (prospect)", .IsChecked = True, .GroupName = "KboSoort"}
        Dim klantRadio As New RadioButton With {.Content = "Klant (krijgt meteen een klantnummer)", .GroupName = "KboSoort"}
        Dim groepCheck As New CheckBox With {.Content = "In de relatiegroep", .IsChecked = True}
        Dim groepTekst As New TextBox With {.Text = ProspectGroep, .Width = 280, .HorizontalAlignment = HorizontalAlignment.Left}
        ' The enabled state only affects the text box; the check box itself is read again after
        ' the dialog to decide whether the group name is used.
        AddHandler groepCheck.IsCheckedChanged, Sub() groepTekst.IsEnabled = groepCheck.IsChecked
        Dim uitleg = CreateTextBlock(VtF($"{nieuw.Count} bedrijven worden een relatie in TALTENIX, met naam, adres, btw-nummer, taal (volgens de postcode) en wat de KBO aan contact kent.") &
                                     If(gekozenBedrijven.Count > nieuw.Count, VtF($" {gekozenBedrijven.Count - nieuw.Count} staan al in TALTENIX en worden overgeslagen."), ""), "Muted")
        uitleg.TextWrapping = TextWrapping.Wrap
        Dim keuze As New StackPanel With {.Spacing = 8}
        keuze.Children.Add(uitleg)
        keuze.Children.Add(CreateTextBlock("Als", "FieldLabel"))
        keuze.Children.Add(prospRadio)
        keuze.Children.Add(klantRadio)
        keuze.Children.Add(groepCheck)
        keuze.Children.Add(groepTekst)
        ' Counts sole proprietorships (Rechtspersoon False) among the new companies only, so the
        ' warning appears only when at least one of them would be created.
        Dim eenmans = nieuw.Where(Function(o) Not o.Rechtspersoon).Count
        If eenmans > 0 Then
            Dim waarschuwing = CreateTextBlock(VtF($"Let op: {eenmans} eenmanszaken. Hun gegevens mogen niet gebruikt worden voor direct marketing (voorwaarden FOD Economie)."), "Muted")
            waarschuwing.TextWrapping = TextWrapping.Wrap
            waarschuwing.Foreground = Thema.Borstel("#B7791F")
            keuze.Children.Add(waarschuwing)
        End If
        ' Any result other than 1 cancels here, before any relation is created.
        If Await Dialoog.ToonAsync(Me, Vt("Als prospect toevoegen"), keuze, 520, Vt("Annuleren"), Vt("Toevoegen")) <> 1 Then Exit Function

        Dim alsKlant = klantRadio.IsChecked.GetValueOrDefault()
        ' An unchecked box or a blank name gives an empty string, which later skips the whole
        ' group step.
        Dim groepnaam = If(groepCheck.IsChecked, If(groepTekst.Text, "").Trim(), "")
        ' The button stays disabled for the whole run; Finally re-enables it from NieuweGekozen,
        ' which is called on the current selection.
        _prospect.IsEnabled = False
        Dim gemaakt As New List(Of Integer)
        Dim fouten As New List(Of String)
        Try
            ' The choice lists are fetched once, and their VAT codes are reused for every company.
            Dim keuzes = Await _services.Relaties.KeuzelijstenAsync()
            Dim teller = 0
            For Each b In nieuw
                teller += 1
                _aantal.Text = VtF($"Relaties maken… {teller} van {nieuw.Count}")
                Dim rel = Await _services.Relaties.NieuwAsync()
                b.VulRelatie(rel, alsKlant, keuzes.BtwCodes)
                Try
                    Dim resultaat = Await _services.Relaties.BewaarAsync(rel)
                    ' A save that reports an error records the message and skips both the id and
                    ' the KBO link, so the group later receives only saved relations.
                    If resultaat.Fout <> "" Then fouten.Add(b.Naam & ": " & resultaat.Fout) : Continue For
                    gemaakt.Add(resultaat.Id)
                    Try
                        ' A failed link is reported: the relation is already saved and stays in the
                        ' count and the group.
                        Await _services.Kbo.KoppelRelatieAsync(b, resultaat.Id)
                    Catch koppelFout As Exception
                        fouten.Add(b.Naam & ": " & koppelFout.Message)
                    End Try
                Catch ex As Exception
                    fouten.Add(b.Naam & ": " & ex.Message)
                End Try
            Next
            Dim groepmelding = ""
            If gemaakt.Count > 0 AndAlso groepnaam <> "" Then
                Dim groepen = Await _services.RelatieGroepen.GroepenAsync()
                ' The group name is matched case-insensitively. When nothing matches, the
                ' null-conditional yields Nothing, doel becomes 0, and a new group with that name
                ' is saved and its id is used.
                Dim doel = If(groepen.FirstOrDefault(Function(g) g.Naam.Equals(groepnaam, StringComparison.OrdinalIgnoreCase))?.Id, 0)
                If doel = 0 Then doel = Await _services.RelatieGroepen.BewaarGroepAsync(New RelatieGroep With {.Naam = groepnaam})
                Await _services.RelatieGroepen.ToevoegenAsync(doel, gemaakt)
                groepmelding = VtF($", in de groep {groepnaam}")
            End If
            ' With 3 created and 2 errors this reads "3 relaties gemaakt, in de groep X. 2 niet:",
            ' followed by at most ten error lines joined by line feeds. The status line turns
            ' those line feeds into spaces, while the dialog keeps them.
            Dim samenvatting = VtF($"{gemaakt.Count} relaties gemaakt") & groepmelding & "." &
                               If(fouten.Count > 0, VtF($" {fouten.Count} niet:") & vbLf & String.Join(vbLf, fouten.Take(10)), "")
            Await LijstAsync()
            _aantal.Text = samenvatting.Replace(vbLf, " ")
            If fouten.Count > 0 Then Await Dialoog.VraagAsync(Me, Vt("Als prospect toevoegen"), samenvatting, Vt("Sluiten"))
        Catch ex As Exception
            ' Errors outside the per-company handling land here, for example while fetching the
            ' choice lists or in the group step. Relations saved before that point stay saved.
            _aantal.Text = Vt("Toevoegen lukte niet: ") & ex.Message
        Finally
            _prospect.IsEnabled = _magRelaties AndAlso NieuweGekozen().Count > 0
        End Try
    End Function

    Private Async Function BelAsync(o As KboOnderneming) As Task
        If o Is Nothing Then Exit Function
        ' An empty result means no link is opened, and the contact window is told whether a link
        ' was opened.
        Dim nr = ContactLinks.Uri("telefoon", o.Telefoon)
        If nr <> "" Then ContactLinks.Open(nr)
        Await ContactVensterAsync(o, nr <> "")
    End Function

End Class
