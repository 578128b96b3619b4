' Builds and runs a modal form for creating a maintenance work order from one contract. It loads
' the contract and the option lists, then lays out a date, a technician and a time range, plus a
' live preview of which contract components will go on the order. After the times are checked, it
' calls the maintenance service. If that succeeds, it posts a Slack notification and navigates to
' the new work order. The class has only a private constructor, so its shared function is the
' entry point.
Imports System.Globalization
Imports Avalonia.Controls
Imports Avalonia.Layout
Imports Avalonia.Media
Imports PrivoNix.Documenten
Imports PrivoNix.Onderhoud

Public NotInheritable Class OnderhoudWerkbon
    Private Sub New()
    End Sub

    ''' <summary>Toont een dialoog met datum (standaard de beurtdatum, of vandaag als die voorbij is),
    ''' technieker die uitrukt voor de werkbon, en het uur van de afspraak; maakt de werkbon en
    ''' opent hem. Geeft een foutboodschap, of "" bij gelukt of bij afgebroken dialoog.</summary>
    Public Shared Async Function MaakAsync(vanaf As Control, diensten As Diensten, contractId As String,
                                           beurt As Date?, terug As Control) As Task(Of String)
        ' The contract is reloaded by id, and a message is returned before any dialog is built if
        ' it no longer exists.
        Dim contract = Await diensten.Onderhoud.HaalAsync(contractId)
        If contract Is Nothing Then Return Vt("Het contract bestaat niet meer.")
        Dim keuzelijsten = Await diensten.Werkbonnen.KeuzelijstenAsync()
        ' A past visit date falls back to today. For example, a visit three months ago opens on
        ' today, while a visit next week opens on that date, and no visit at all also gives today.
        Dim datum As New CalendarDatePicker With {.SelectedDate = If(beurt.HasValue AndAlso beurt.Value.Date >= Date.Today, beurt.Value.Date, Date.Today), .SelectedDateFormat = CalendarDatePickerFormat.Short, .Width = 150}
        ' The placeholder with Id 0 sits at index 0 and is the default choice. Id 0 later means no
        ' technician is assigned.
        Dim techniekers = New List(Of Werknemer) From {New Werknemer With {.Id = 0, .Naam = Vt("(nog niemand)")}}
        techniekers.AddRange(keuzelijsten.Werknemers.OrderBy(Function(w) w.Naam))
        Dim cbTechnieker As New ComboBox With {.ItemsSource = techniekers, .SelectedIndex = 0, .MinWidth = 220, .DisplayMemberBinding = New Avalonia.Data.Binding("Naam")}
        Dim uurVan As New TextBox With {.Text = "08:00", .Width = 70}
        Dim uurTot As New TextBox With {.Text = "09:00", .Width = 70}
        Dim voorbeschouwing = Kaart.CreateTextBlock("", "Muted")
        voorbeschouwing.TextWrapping = TextWrapping.Wrap
        Dim bijwerken = Sub()
                            Dim grondslag = If(datum.SelectedDate, Date.Today)
                            ' The component list is recomputed for the chosen date, or for today
                            ' if the picker is cleared. The preview shows at most six names, so
                            ' eight matching components show six names followed by ", …".
                            Dim meegaan = contract.Componenten.Where(Function(m) OnderhoudIndexatie.GaatMee(m, grondslag, contract.BeurtenPerJaar)).ToList()
                            voorbeschouwing.Text = If(meegaan.Count <> 0,
                                                       VtF($"{meegaan.Count} componenten op de werkbon: ") & String.Join(", ", meegaan.Take(6).Select(Function(m) m.Middel)) & If(meegaan.Count > 6, ", …", ""),
                                                       "Geen componenten op de werkbon (geen met 'Opnemen in werkbon' en geen vervangdatum in het venster).")
                        End Sub
        ' The preview is hooked to date changes and also run once, so it is filled before the
        ' dialog opens.
        AddHandler datum.SelectedDateChanged, Sub(s, e) bijwerken()
        bijwerken()
        ' The grid has three columns (label, 12px gap, control), and content sits in rows 0, 2, 4
        ' and 6 with spacer rows between them.
        Dim kies = New Grid With {.ColumnDefinitions = New ColumnDefinitions("Auto,12,*"), .RowDefinitions = New RowDefinitions("Auto,8,Auto,8,Auto,12,Auto")}
        Dim veld = Sub(label As String, ctl As Control, rij As Integer)
                       Dim l = Kaart.Detach(Kaart.CreateTextBlock(label, "FieldLabel"))
                       l.VerticalAlignment = VerticalAlignment.Center
                       Grid.SetRow(l, rij) : kies.Children.Add(l)
                       Grid.SetColumn(ctl, 2) : Grid.SetRow(ctl, rij) : kies.Children.Add(ctl)
                   End Sub
        veld("Datum", datum, 0)
        veld("Technieker", cbTechnieker, 2)
        Dim uur = New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 6}
        uur.Children.Add(uurVan) : uur.Children.Add(Kaart.Detach(Kaart.CreateTextBlock("tot", "Muted"))) : uur.Children.Add(uurTot)
        veld("Afspraak", uur, 4)
        ' The preview spans all three columns on the last row.
        Grid.SetRow(voorbeschouwing, 6) : Grid.SetColumnSpan(voorbeschouwing, 3) : kies.Children.Add(voorbeschouwing)
        Dim titel = VtF($"Werkbon voor {contract.Naam}") & If(beurt.HasValue, VtF($" · beurt van {beurt.Value:dd/MM/yyyy}"), "")
        ' Any result other than button 1 (Werkbon maken) returns "", so cancelling or closing
        ' creates nothing.
        If Await Dialoog.ToonAsync(vanaf, titel, kies, 560, "Annuleren", "Werkbon maken") <> 1 Then Return ""
        Dim uurVanT As TimeSpan, uurTotT As TimeSpan
        ' Both times must match hh:mm in the invariant culture, and the end must be strictly
        ' later. For example, 09:00 to 09:00 or 10:00 to 09:00 is rejected.
        If Not TimeSpan.TryParseExact(If(uurVan.Text, "").Trim(), "hh\:mm", CultureInfo.InvariantCulture, uurVanT) OrElse
           Not TimeSpan.TryParseExact(If(uurTot.Text, "").Trim(), "hh\:mm", CultureInfo.InvariantCulture, uurTotT) OrElse
           uurTotT <= uurVanT Then
            Return Vt("Het uur moet als 08:00 tot 09:00 ingevuld worden. Er is geen werkbon gemaakt.")
        End If
        Dim gekozen = CType(cbTechnieker.SelectedItem, Werknemer)
        ' The date is read again with the same today fallback. The technician is passed as an
        ' empty array for the placeholder or no selection, otherwise as a one-element array of its
        ' Id.
        Dim resultaat = Await diensten.Onderhoud.WerkbonMakenAsync(contract.Id, beurt, If(datum.SelectedDate, Date.Today), If(gekozen Is Nothing OrElse gekozen.Id = 0, {}, {gekozen.Id}), uurVanT, uurTotT)
        If resultaat.fout <> "" Then Return Vt("Werkbon maken lukte niet: ") & Vt(resultaat.fout)
        ' The municipality is added only when it is non-empty, and a technician name only when a
        ' real technician was picked.
        SlackMeldingen.Meld(diensten, "WerkbonOnderhoud",
            $"Werkbon {resultaat.werkbonNummer} gemaakt voor onderhoudscontract {contract.Id} ({contract.Naam}{If(contract.Gemeente <> "", ", " & contract.Gemeente, "")})" &
            If(beurt.HasValue, $", beurt van {beurt.Value:dd/MM/yyyy}", "") &
            $", gepland op {If(datum.SelectedDate, Date.Today):dd/MM/yyyy}" &
            If(gekozen IsNot Nothing AndAlso gekozen.Id <> 0, $" voor {gekozen.Naam}", "") &
            ".")
        ' naar de werkbon zelf
        diensten.GaMetTerug(Function() VerkoopdocumentView.Werkbon(diensten, resultaat.werkbonNummer), terug)
        Return ""
    End Function

End Class
