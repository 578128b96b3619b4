' Builds a modal form to create, edit or delete an appointment in the remote planning, and reloads
' the board after a successful change. AfspraakAsync first gets a connection and loads the choice
' lists once into _cmKeuzes. It then fills an appointment, either the given one or a new one for
' the clicked cell, and builds the fields with AfspraakVeld. It shows them through
' Dialoog.ToonAsync, then writes the edited values back and saves or deletes through the planning
' service in _diensten. Service failures are reported with Melding instead of being thrown.
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Layout
Imports Avalonia.Media
Imports PrivoNix.Uren

Partial Public Class PlanbordView
    Inherits UserControl

    '---------------------------------------------------------------------------
    '  Afspraak toevoegen of bewerken
    '---------------------------------------------------------------------------

    ''' <summary>Formulier voor een afspraak in de planning van TaltenixMobile; na het bewaren wordt de planning opnieuw geladen.</summary>
    ''' <param name="bestaand">Te bewerken afspraak, of Nothing voor een nieuwe afspraak op de lege cel.</param>
    Private Async Function AfspraakAsync(bestaand As TaltenixMobileAfspraak, mw As Integer, d As Date, van As TimeSpan?) As Task
        ' If sign-in is incomplete, the method shows a message and stops before anything is loaded
        ' or shown.
        Dim verbinding = Await TaltenixMobileVerbindingAsync() : If Not verbinding.IsVolledig Then Melding("Geen aanmelding voor TaltenixMobile (synctool of Instellingen): afspraken maken kan niet.", True) : Return
        Try
            ' The choice lists are fetched only on first use and reused after that. If the fetch
            ' fails, _cmKeuzes stays Nothing, so the next open tries again.
            If _cmKeuzes Is Nothing Then _cmKeuzes = Await _diensten.TaltenixMobilePlanning.KeuzesAsync(verbinding)
        Catch ex As Exception
            Melding(Vt("TaltenixMobile: ") & ex.Message, True) : Return
        End Try

        ' A new appointment counts as whole-day when the clicked cell carries no hour.
        Dim afspraak = If(bestaand, New TaltenixMobileAfspraak With {.MedewerkerId = mw, .HeleDag = Not van.HasValue})
        ' If the cell has an hour of 09:00, Van is that day at 09:00 and Tot is 11:00. If it has
        ' no hour, Van is the day at 08:00 and Tot is the bare date.
        If bestaand Is Nothing Then afspraak.Van = d.Date + (If(van, TimeSpan.FromHours(8))) : afspraak.Tot = If(van.HasValue, d.Date + van.Value + TimeSpan.FromHours(2), d.Date)

        Dim medewerkers = _cmKeuzes.Medewerkers.Select(AddressOf ResolveMedewerker).OrderBy(Function(m) m.Naam).ToList()
        Dim kiesMedewerker As New ComboBox With {.ItemsSource = medewerkers.Select(Function(m) m.Naam).ToList(), .HorizontalAlignment = HorizontalAlignment.Left}
        ' If the employee is not in the list, FindIndex gives -1 and nothing is selected, so
        ' saving is refused later.
        kiesMedewerker.SelectedIndex = medewerkers.FindIndex(Function(m) m.MedewerkerId = afspraak.MedewerkerId)
        Dim kiesDag As New CalendarDatePicker With {.SelectedDate = afspraak.Van.Date, .SelectedDateFormat = CalendarDatePickerFormat.Short, .HorizontalAlignment = HorizontalAlignment.Left}
        ' For a whole-day appointment the end picker starts on Tot's date; otherwise it starts on
        ' the start date.
        Dim kiesTot As New CalendarDatePicker With {.SelectedDate = If(afspraak.HeleDag, afspraak.Tot, afspraak.Van).Date, .SelectedDateFormat = CalendarDatePickerFormat.Short, .HorizontalAlignment = HorizontalAlignment.Left}
        Dim heleDag As New CheckBox With {.Content = "Hele dag", .IsChecked = afspraak.HeleDag}
        Dim vanTijd As New TextBox With {.Text = afspraak.Van.ToString("HH:mm"), .Width = 80}
        Dim totTijd As New TextBox With {.Text = If(afspraak.HeleDag, "", afspraak.Tot.ToString("HH:mm")), .Width = 80}
        Dim onderwerp As New TextBox With {.Text = afspraak.Onderwerp, .MaxLength = 256, .Watermark = "bv. Plaatsbezoek, opleiding, keuring bestelwagen"}
        Dim locatie As New TextBox With {.Text = afspraak.Locatie, .MaxLength = 256}
        Dim omschrijving As New TextBox With {.Text = afspraak.Omschrijving, .AcceptsReturn = True, .TextWrapping = TextWrapping.Wrap, .MinHeight = 70, .MaxLength = 4000}
        ' "(geen)" takes index 0, so every label sits one place after its index in
        ' _cmKeuzes.Labels.
        Dim labelKeuzes As New List(Of String) From {"(geen)"} : labelKeuzes.AddRange(_cmKeuzes.Labels.Select(Function(l) l.Item2))
        Dim labelKeuze As New ComboBox With {.ItemsSource = labelKeuzes, .HorizontalAlignment = HorizontalAlignment.Left}
        ' If LabelId matches Labels(2), the combo index is 3. If nothing matches, -1 + 1 gives 0,
        ' which selects "(geen)".
        labelKeuze.SelectedIndex = Math.Max(0, _cmKeuzes.Labels.FindIndex(Function(l) l.Item1 = afspraak.LabelId) + 1)

        Dim uurVak As New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 8}
        uurVak.Children.Add(vanTijd) : uurVak.Children.Add(New TextBlock With {.Text = "tot", .VerticalAlignment = VerticalAlignment.Center}) : uurVak.Children.Add(totTijd)
        Dim totVak = AfspraakVeld("Tot en met", kiesTot)
        Dim uurVeld = AfspraakVeld("Uur", uurVak)
        ' The hour row and the end-date row are hidden for whole-day appointments. Using "<> True"
        ' treats an undetermined checkbox as unchecked.
        Dim bijwerkenJuisteVelden = Sub()
                                        totVak.IsVisible = (heleDag.IsChecked <> True)
                                        uurVeld.IsVisible = (heleDag.IsChecked <> True)
                                    End Sub
        AddHandler heleDag.IsCheckedChanged, Sub() bijwerkenJuisteVelden()
        ' Run once so the starting visibility matches the checkbox before any change event fires.
        bijwerkenJuisteVelden()

        Dim form As New StackPanel With {.Spacing = 8}
        form.Children.Add(AfspraakVeld("Medewerker", kiesMedewerker))
        ' The columns are the day field, a 12-pixel gap, and the checkbox sized to fit.
        Dim datumrij As New Grid With {.ColumnDefinitions = New ColumnDefinitions("*,12,Auto")}
        datumrij.Children.Add(AfspraakVeld("Dag", kiesDag))
        heleDag.VerticalAlignment = VerticalAlignment.Bottom : heleDag.Margin = New Thickness(0, 0, 0, 6) : Grid.SetColumn(heleDag, 2) : datumrij.Children.Add(heleDag)
        form.Children.Add(datumrij) : form.Children.Add(uurVeld) : form.Children.Add(totVak)
        form.Children.Add(AfspraakVeld("Onderwerp", onderwerp))
        form.Children.Add(AfspraakVeld("Locatie", locatie))
        form.Children.Add(AfspraakVeld("Label", labelKeuze))
        form.Children.Add(AfspraakVeld("Omschrijving", omschrijving))
        Dim uitleg = Kaart.CreateTextBlock("De afspraak komt in de planning van TaltenixMobile, ook in de app van de medewerker.", "Muted") : uitleg.TextWrapping = TextWrapping.Wrap : form.Children.Add(uitleg)
        ' With no employees the combo is empty, so any save ends at the "Kies een medewerker"
        ' message.
        If medewerkers.Count = 0 Then form.Children.Add(Kaart.CreateTextBlock("Er is niemand gekoppeld tussen TaltenixMobile en TALTENIX (MAPPING).", "Muted"))

        ' An Id of 0 marks an appointment that has not been saved yet.
        Dim nieuw = afspraak.Id = 0
        ' Delete is offered only for a saved appointment when MagAfspraak allows it. The returned
        ' index is looked up in this same array, so the button order decides the action.
        Dim acties = If(nieuw, {"Annuleren", "Bewaren"}, If(MagAfspraak(PrivoNix.Aanmelding.Toegang.BewerkingUitvoeren), {"Annuleren", "Verwijderen", "Bewaren"}, {"Annuleren", "Bewaren"}))
        Dim keuze = Await Dialoog.ToonAsync(Me, If(nieuw, "Nieuwe afspraak in TaltenixMobile", "Afspraak in TaltenixMobile"), form, 480, acties)
        ' 0 is "Annuleren", and negative values are treated as no choice.
        If keuze <= 0 Then Return
        Try
            If acties(keuze) = "Verwijderen" Then
                ' A second confirmation is asked; only index 1 ("Verwijderen") continues.
                If Await Dialoog.VraagAsync(Me, "Afspraak verwijderen", VtF($"De afspraak '{afspraak.Onderwerp}' verwijderen uit de planning van TaltenixMobile?"), {"Annuleren", "Verwijderen"}) <> 1 Then Return
                Await _diensten.TaltenixMobilePlanning.VerwijderAfspraakAsync(verbinding, afspraak.Id) : Melding(VtF($"Afspraak '{afspraak.Onderwerp}' verwijderd uit TaltenixMobile."), False)
            Else
                If kiesMedewerker.SelectedIndex < 0 Then Melding("Kies een medewerker.", True) : Return
                ' If the day picker is cleared, the day falls back to the appointment's start
                ' date.
                Dim m = medewerkers(kiesMedewerker.SelectedIndex), dag = If(kiesDag.SelectedDate, afspraak.Van).Date
                afspraak.CloudMedewerker = m.CloudMedewerker : afspraak.MedewerkerId = m.MedewerkerId : afspraak.HeleDag = (heleDag.IsChecked = True)
                ' The description is not trimmed, so its line breaks and spacing are kept.
                afspraak.Onderwerp = If(onderwerp.Text, "").Trim() : afspraak.Locatie = If(locatie.Text, "").Trim() : afspraak.Omschrijving = If(omschrijving.Text, "")
                afspraak.LabelId = If(labelKeuze.SelectedIndex > 0, _cmKeuzes.Labels(labelKeuze.SelectedIndex - 1).Item1, 0)
                If afspraak.HeleDag Then
                    ' Whole-day appointments store dates only, and a cleared end picker gives an
                    ' end equal to the start day.
                    afspraak.Van = dag : afspraak.Tot = If(kiesTot.SelectedDate, dag).Date
                Else
                    ' Both hours are read with UrenWeekView.LeesTijd, and either one failing to
                    ' parse stops the save.
                    Dim beginUur = UrenWeekView.LeesTijd(vanTijd.Text), eindUur = UrenWeekView.LeesTijd(totTijd.Text)
                    If Not beginUur.HasValue OrElse Not eindUur.HasValue Then Melding("Geef het uur als 08:00 tot 10:30.", True) : Return
                    ' Equal hours are accepted. Both times are added to the same day, so a timed
                    ' appointment never crosses midnight.
                    If eindUur.Value < beginUur.Value Then Melding("Het einduur ligt voor het beginuur.", True) : Return
                    afspraak.Van = dag + beginUur.Value : afspraak.Tot = dag + eindUur.Value
                End If
                ' The service returns the appointment's number, which is shown in the
                ' confirmation.
                Dim id = Await _diensten.TaltenixMobilePlanning.BewaarAfspraakAsync(verbinding, afspraak) : Melding(VtF($"Afspraak '{afspraak.Onderwerp}' bewaard in TaltenixMobile (nr. {id})."), False)
            End If
            ' The board is reloaded only after a delete or save succeeds; an exception goes
            ' straight to the message below.
            Await LaadAsync()
        Catch ex As Exception : Melding(ex.Message, True) : End Try
    End Function

    ''' <summary>Een veld van het afspraakformulier: het label boven het invulvak.</summary>
    Private Shared Function AfspraakVeld(label As String, c As Control) As Control
        ' Places the label above the given control with 2 pixels between them.
        Dim veld As New StackPanel With {.Spacing = 2}
        veld.Children.Add(Kaart.CreateTextBlock(label, "FieldLabel"))
        veld.Children.Add(c)
        Return veld
    End Function

    ''' <summary>Een medewerker uit de keuzes van TaltenixMobile: zijn nummer in de cloud, in TALTENIX en zijn naam.</summary>
    Private Shared Function ResolveMedewerker(m As (Mw As Integer, Id As Integer, Naam As String)) As (CloudMedewerker As Integer, MedewerkerId As Integer, Naam As String)
        ' The tuple is converted by position: Mw becomes CloudMedewerker and Id becomes
        ' MedewerkerId.
        Return (m.Mw, m.Id, m.Naam)
    End Function

End Class
