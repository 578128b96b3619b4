' Builds and shows a modal dialog where the user chooses how a work order is posted: to a new or
' existing invoice, to a new or existing delivery note, or to a project's follow-up, and how
' material, hours and header lines are laid out. VraagAsync builds every control locally, sets
' visibility and enable rules through event handlers, awaits Dialoog.ToonAsync and then reads the
' controls back. The layout choices come back as a WerkbonFactuurOpties object. The target and any
' existing document number stay in the module's public properties, so callers read both after the
' await. The returned options are also kept in _laatste to prefill the next dialog.
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Layout
Imports Avalonia.Media
Imports PrivoNix.Contract
Imports PrivoNix.Documenten

''' <summary>
''' Vraagt de facturatieopties van een werkbon in een dialoogvenster.
''' </summary>
Public Module WerkbonFacturatie

    ''' <summary>
    ''' Options from the last confirmed dialog, shared by every call in the process. They preset the
    ''' material and hours combo boxes, the header and line checkboxes, the text boxes and whether
    ''' the expander starts open. The field is only replaced when the user confirms and the method
    ''' gets past the project check.
    ''' </summary>
    Private _laatste As New WerkbonFactuurOpties

    ''' <summary>Geldt voor de laatste keuze: factureren op een leveringsbon of op een factuur?</summary>
    Public Property NaarLeveringsbon As Boolean

    ''' <summary>Bestaande leveringsbon waarop bijgeboekt wordt.
    ''' Leeg als het een nieuwe bon is.</summary>
    Public Property BestaandeBon As String = ""

    ''' <summary>Bestaande factuur waarop bijgeboekt wordt.
    ''' Leeg als het een nieuwe factuur is.</summary>
    Public Property BestaandeFactuur As String = ""

    ''' <summary>Geldt voor de laatste keuze: doorboeken naar de opvolging van een project?</summary>
    Public Property NaarProject As Boolean

    ''' <summary>Geldt voor de laatste keuze: bij doorboeken naar project, de materiaallijnen meenemen?</summary>
    Public Property ProjectMateriaal As Boolean

    ''' <summary>Geldt voor de laatste keuze: bij doorboeken naar project, de urenlijnen meenemen?</summary>
    Public Property ProjectUren As Boolean

    ''' <summary>
    ''' Toont de factuuropties en geeft de gekozen opties terug, of Nothing als afgebroken.
    ''' </summary>
    Public Async Function VraagAsync(vanaf As Control, titel As String, opmerking As String,
            Optional metLeveringsbon As Boolean = False,
            Optional bonnen As List(Of Doeldocument) = Nothing,
            Optional project As WerkbonNaarProject = Nothing,
            Optional facturen As List(Of Doeldocument) = Nothing) As Task(Of WerkbonFactuurOpties)

        ' The list order sets the meaning of type.SelectedIndex everywhere below: 0 is invoice, 1
        ' is delivery note and 2 is project. Index 2 exists only when the project entry is added.
        Dim doelen As New List(Of String) From {"Factuur", "Leveringsbon"}
        ' The project target is offered only alongside the delivery-note choice, and only when
        ' there is a project id or an error text to show. A project object with both values empty
        ' adds no third entry.
        Dim metProject = (metLeveringsbon AndAlso project IsNot Nothing AndAlso
                          (project.ProjectId <> "" OrElse project.Fout <> ""))
        If metProject Then doelen.Add(If(project.ProjectId <> "",
            VertaalFuncties.VtF($"Project {project.ProjectId} (materialen en uren)"), "Project (materialen en uren)"))
        Dim type = New ComboBox With {
           .ItemsSource = doelen, .SelectedIndex = 0, .HorizontalAlignment = HorizontalAlignment.Stretch}
        Dim bonSelectie As New List(Of String) From {"Nieuwe leveringsbon"}
        If bonnen IsNot Nothing Then bonSelectie.AddRange(bonnen.Select(
            Function(b) VertaalFuncties.Vt("Bijboeken op ") & VerkoopTaal.DoelTekst(b)))
        ' Hidden at first because the type starts on invoice (index 0). The SelectionChanged
        ' handler shows it only for index 1 when at least one existing bon is listed.
        Dim bon = New ComboBox With {.ItemsSource = bonSelectie, .SelectedIndex = 0, .HorizontalAlignment = HorizontalAlignment.Stretch, .IsVisible = False}
        Dim factuurSelectie As New List(Of String) From {"Nieuwe factuur"}
        If facturen IsNot Nothing Then factuurSelectie.AddRange(facturen.Select(
            Function(f) VertaalFuncties.Vt("Bijboeken op ") & VerkoopTaal.DoelTekst(f)))
        ' With no existing invoices the list holds only "new invoice", so the combo box stays
        ' hidden and a new invoice is the only outcome.
        Dim factuur = New ComboBox With {.ItemsSource = factuurSelectie, .SelectedIndex = 0, .HorizontalAlignment = HorizontalAlignment.Stretch, .IsVisible = factuurSelectie.Count > 1}
        Dim projectPaneel As New StackPanel With {.Spacing = 6, .IsVisible = False}
        ' The line count picks singular or plural. Materiaal = 1 gives "Materialen (1 lijn)", and
        ' 3 gives "Materialen (3 lijnen)". With no project or zero lines the box is unchecked and
        ' disabled, so zero lines can never be sent.
        Dim materiaalOpProject = New CheckBox With {
            .Content = VertaalFuncties.VtF($"Materialen ({If(project?.Materiaal, 0)} {VertaalFuncties.Vt(If(If(project?.Materiaal, 0) = 1, "lijn", "lijnen"), "aantal")})"),
            .IsChecked = (If(project?.Materiaal, 0) > 0), .IsEnabled = (If(project?.Materiaal, 0) > 0)}
        Dim urenOpProject = New CheckBox With {
            .Content = VertaalFuncties.VtF($"Uren en verplaatsing ({If(project?.Uren, 0)} {VertaalFuncties.Vt(If(If(project?.Uren, 0) = 1, "lijn", "lijnen"), "aantal")})"),
            .IsChecked = (If(project?.Uren, 0) > 0), .IsEnabled = (If(project?.Uren, 0) > 0)}
        ' The text is chosen in this order: nothing without a project, then the project's error
        ' text, then a note that everything is already on the project when both counts are 0, and
        ' otherwise a description of what gets posted.
        Dim projectStuk = CreateTextBlock(If(project Is Nothing, "", If(project.Fout <> "", project.Fout,
            If(project.Materiaal + project.Uren = 0, "Alles staat al op het project.",
            VertaalFuncties.VtF($"Naar de opvolging van project {project.ProjectId} {project.Project}: materiaal met kost- en verkoopprijs, uren met de kost van de technieker. Factureren kan daarna nog.")))), "Muted")
        projectStuk.TextWrapping = TextWrapping.Wrap
        projectPaneel.Children.Add(materiaalOpProject)
        projectPaneel.Children.Add(urenOpProject)
        projectPaneel.Children.Add(projectStuk)
        Dim doelbonPaneel As New ContentControl
        ' Runs only when the selection changes. The initial state set when the controls are
        ' created must match index 0: invoice combo box as needed, bon and project panel hidden.
        ' Choosing project hides the whole invoice-layout block in doelbonPaneel.
        AddHandler type.SelectionChanged, Sub(s, e)
                                              bon.IsVisible = (type.SelectedIndex = 1 AndAlso bonSelectie.Count > 1)
                                              factuur.IsVisible = (type.SelectedIndex = 0 AndAlso factuurSelectie.Count > 1)
                                              projectPaneel.IsVisible = (type.SelectedIndex = 2)
                                              doelbonPaneel.IsVisible = Not (type.SelectedIndex = 2)
                                          End Sub
        ' Both combo boxes share this array. Index 1 means "as one total line", and that is how
        ' MateriaalAlsTotaal and UrenAlsTotaal are read back.
        Dim wijzen As String() = {"Lijn per lijn (in detail)", "Alles als 1 lijn"}
        Dim materiaal = New ComboBox With {.ItemsSource =
            wijzen, .SelectedIndex = If(_laatste.MateriaalAlsTotaal, 1, 0), .HorizontalAlignment = HorizontalAlignment.Stretch}
        Dim uren = New ComboBox With {.ItemsSource =
            wijzen, .SelectedIndex = If(_laatste.UrenAlsTotaal, 1, 0), .HorizontalAlignment = HorizontalAlignment.Stretch}
        ' Two equal columns with a fixed 12-pixel gap. The hours column therefore goes in column
        ' index 2, not 1.
        Dim stuk = New Grid With {.ColumnDefinitions = New ColumnDefinitions("*,12,*")}
        Dim materiaalKolom = New StackPanel With {.Spacing = 6}
        materiaalKolom.Children.Add(CreateTextBlock("Materiaal", "FieldLabel"))
        materiaalKolom.Children.Add(materiaal)
        Dim urenKolom = New StackPanel With {.Spacing = 6}
        urenKolom.Children.Add(CreateTextBlock("Uren en verplaatsing", "FieldLabel"))
        urenKolom.Children.Add(uren)
        Grid.SetColumn(urenKolom, 2)
        stuk.Children.Add(materiaalKolom)
        stuk.Children.Add(urenKolom)
        Dim stukje = CreateTextBlock(VertaalFuncties.Vt("Lijn per lijn: elk artikel en elke prestatie op de factuur. Als 1 lijn: één totaal, bv. ""Werkbon W… : materialen"". Per klant komt er één factuur; de werkbon wordt als gefactureerd gemarkeerd, ook in TALTENIX.") &
            If(opmerking <> "", vbCrLf & opmerking, ""), "Muted")
        stukje.TextWrapping = TextWrapping.Wrap

        ' A factory for the option checkboxes. The right margin spaces them apart when the
        ' WrapPanel built by lijn flows them across lines.
        Dim koppen = Function(t As String, aan As Boolean) New CheckBox With {.Content = t, .IsChecked = aan, .Margin = New Thickness(0, 0, 14, 0)}
        Dim paneel As New StackPanel With {.Width = 520, .Spacing = 10}
        ' Without delivery notes the type combo box is never shown and keeps index 0.
        ' NaarLeveringsbon and NaarProject are also gated on metLeveringsbon and metProject below.
        If metLeveringsbon Then
            Dim doelpaneel As New StackPanel With {.Spacing = 6}
            doelpaneel.Children.Add(CreateTextBlock("Doorboeken naar", "FieldLabel"))
            doelpaneel.Children.Add(type)
            doelpaneel.Children.Add(factuur)
            doelpaneel.Children.Add(bon)
            doelpaneel.Children.Add(projectPaneel)
            paneel.Children.Add(doelpaneel)
        Else
            paneel.Children.Add(factuur)
        End If

        Dim kopWerkbonnummer = koppen.Invoke("Werkbonnummer", _laatste.KopWerkbonnummer),
            kopStartdatum = koppen.Invoke("Datum", _laatste.KopStartdatum),
            kopEinddatum = koppen.Invoke("Einddatum", _laatste.KopEinddatum),
            kopProject = koppen.Invoke("Project (nummer + naam)", _laatste.KopProject),
            kopOnderhoudscontract = koppen.Invoke("Onderhoudscontract", _laatste.KopOnderhoudscontract),
            kopProjectadres = koppen.Invoke("Werfadres", _laatste.KopProjectadres),
            kopOnzeReferentie = koppen.Invoke("Onze referentie", _laatste.KopOnzeReferentie),
            kopUwReferentie = koppen.Invoke("Uw referentie", _laatste.KopUwReferentie),
            kopWerkomschrijving = koppen.Invoke("Omschrijving der werken", _laatste.KopWerkomschrijving)
        Dim kopEigenTekst = New TextBox With {.Text = _laatste.KopEigenTekst,
            .Watermark = "Eigen tekst onder de koplijn (leeg = geen)"}
        Dim maarTotaal = koppen.Invoke("Alles van een werkbon als één lijn (algemeen totaal)", _laatste.AlgemeenTotaal),
            verplaatsingTotaal = koppen.Invoke("Verplaatsing samen als één lijn", _laatste.VerplaatsingAlsTotaal),
            peruurMedewerker = koppen.Invoke("Medewerker op elke urenlijn", _laatste.MedewerkerPerLijn),
            peruurOmschrijving = koppen.Invoke("Arbeidsomschrijving op elke urenlijn", _laatste.ArbeidsomschrijvingPerLijn)
        Dim omzetrekening = New TextBox With {.Text = _laatste.Omzetrekening,
            .Watermark = "leeg = die van het artikel of de arbeid", .Width = 220,
            .HorizontalAlignment = HorizontalAlignment.Left}
        ' Packs a row of controls into a WrapPanel so that long checkbox rows wrap inside the
        ' 520-wide panel.
        Dim lijn = Function(c As Control())
                       Dim doos As New WrapPanel
                       For Each ding In c : doos.Children.Add(ding) : Next
                       Return doos
                   End Function
        Dim bonpaneel As New StackPanel With {.Spacing = 8, .Margin = New Thickness(0, 6, 0, 0)}
        bonpaneel.Children.Add(CreateTextBlock("Op de koplijn van elke werkbon", "FieldLabel"))
        bonpaneel.Children.Add(lijn({kopWerkbonnummer, kopStartdatum, kopEinddatum, kopProject,
                                     kopOnderhoudscontract, kopProjectadres, kopOnzeReferentie, kopUwReferentie, kopWerkomschrijving}))
        bonpaneel.Children.Add(kopEigenTekst)
        bonpaneel.Children.Add(CreateTextBlock("Lijnen", "FieldLabel"))
        bonpaneel.Children.Add(lijn({maarTotaal, verplaatsingTotaal, peruurMedewerker, peruurOmschrijving}))
        Dim omzetrij = New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 8}
        omzetrij.Children.Add(New TextBlock With {.Text = "Vaste omzetrekening", .VerticalAlignment = VerticalAlignment.Center})
        omzetrij.Children.Add(omzetrekening)
        bonpaneel.Children.Add(omzetrij)

        ' When "everything as one line" is checked, the per-line layout choices are disabled,
        ' since they do not apply to a single total line. Their values are still read back and
        ' saved.
        Dim toon = Sub()
                       Dim samen = maarTotaal.IsChecked.GetValueOrDefault
                       materiaal.IsEnabled = Not samen
                       uren.IsEnabled = Not samen
                       verplaatsingTotaal.IsEnabled = Not samen
                       peruurMedewerker.IsEnabled = Not samen
                       peruurOmschrijving.IsEnabled = Not samen
                   End Sub
        AddHandler maarTotaal.IsCheckedChanged, Sub(s, e) toon()
        ' Called once directly because IsCheckedChanged does not fire for the value restored from
        ' _laatste.
        Call toon()

        ' Opens on its own when the last choice used any of the listed settings, so those settings
        ' are not hidden from view. KopWerkbonnummer, KopStartdatum, KopOnderhoudscontract,
        ' KopProjectadres, KopOnzeReferentie and KopUwReferentie do not affect this.
        Dim meerOpties As New Expander With {.Header = "Meer opties (zoals TALTENIX): koplijn, totalen, medewerker, omzetrekening",
            .Content = bonpaneel, .HorizontalAlignment = HorizontalAlignment.Stretch,
            .IsExpanded = (_laatste.AlgemeenTotaal OrElse _laatste.VerplaatsingAlsTotaal OrElse
                _laatste.MedewerkerPerLijn OrElse Not _laatste.ArbeidsomschrijvingPerLijn OrElse
                _laatste.KopEinddatum OrElse _laatste.KopProject OrElse _laatste.KopEigenTekst <> "" OrElse
                _laatste.Omzetrekening <> "")}
        Dim model As New StackPanel With {.Spacing = 10}
        model.Children.Add(stuk)
        model.Children.Add(stukje)
        model.Children.Add(meerOpties)
        doelbonPaneel.Content = model
        paneel.Children.Add(doelbonPaneel)
        ' Any result other than 1 counts as cancel. The module properties and _laatste then keep
        ' their earlier values.
        If Await Dialoog.ToonAsync(vanaf, titel, paneel, 600, "Annuleren", If(metLeveringsbon, "Doorboeken", "Factureren")) <> 1 Then Return Nothing
        NaarLeveringsbon = (metLeveringsbon AndAlso type.SelectedIndex = 1)
        NaarProject = (metProject AndAlso type.SelectedIndex = 2)
        ProjectMateriaal = materiaalOpProject.IsChecked.GetValueOrDefault
        ProjectUren = urenOpProject.IsChecked.GetValueOrDefault
        ' A project target without an error and with neither box checked returns Nothing. By this
        ' point NaarProject, ProjectMateriaal and ProjectUren are already updated, but
        ' BestaandeBon, BestaandeFactuur and _laatste are not.
        If NaarProject AndAlso project.Fout = "" AndAlso Not ProjectMateriaal AndAlso Not ProjectUren Then Return Nothing
        ' Subtracting 1 undoes the "new" entry at index 0. For example, SelectedIndex 2 gives
        ' bonnen(1).Nummer, and index 0 leaves the value empty, which means a new bon.
        BestaandeBon = If(NaarLeveringsbon AndAlso bon.SelectedIndex > 0 AndAlso bonnen IsNot Nothing, bonnen(bon.SelectedIndex - 1).Nummer, "")
        ' An existing invoice only counts when the target is neither a delivery note nor a
        ' project. Otherwise a stale combo box choice is ignored and the value is empty.
        BestaandeFactuur = If(Not NaarLeveringsbon AndAlso Not NaarProject AndAlso factuur.SelectedIndex > 0 AndAlso facturen IsNot Nothing, facturen(factuur.SelectedIndex - 1).Nummer, "")
        ' OmschrijvingNaarMemo is not on the dialog; it is read from the stored work-order
        ' document options on every confirm. The text fields are trimmed and Nothing becomes "",
        ' so a blank entry means "none".
        _laatste = New WerkbonFactuurOpties With {.MateriaalAlsTotaal = (materiaal.SelectedIndex = 1),
            .UrenAlsTotaal = (uren.SelectedIndex = 1), .OmschrijvingNaarMemo = Documentopties.Lees(WerkbonBron.WerkbonOpties, "TransferMemo"),
            .KopWerkbonnummer = kopWerkbonnummer.IsChecked.GetValueOrDefault, .KopStartdatum = kopStartdatum.IsChecked.GetValueOrDefault, .KopEinddatum = kopEinddatum.IsChecked.GetValueOrDefault,
            .KopProject = kopProject.IsChecked.GetValueOrDefault, .KopOnderhoudscontract = kopOnderhoudscontract.IsChecked.GetValueOrDefault,
            .KopProjectadres = kopProjectadres.IsChecked.GetValueOrDefault, .KopOnzeReferentie = kopOnzeReferentie.IsChecked.GetValueOrDefault,
            .KopUwReferentie = kopUwReferentie.IsChecked.GetValueOrDefault, .KopWerkomschrijving = kopWerkomschrijving.IsChecked.GetValueOrDefault,
            .KopEigenTekst = If(kopEigenTekst.Text, "").Trim,
            .AlgemeenTotaal = maarTotaal.IsChecked.GetValueOrDefault, .VerplaatsingAlsTotaal = verplaatsingTotaal.IsChecked.GetValueOrDefault,
            .MedewerkerPerLijn = peruurMedewerker.IsChecked.GetValueOrDefault, .ArbeidsomschrijvingPerLijn = peruurOmschrijving.IsChecked.GetValueOrDefault,
            .Omzetrekening = If(omzetrekening.Text, "").Trim}
        ' The caller gets the same instance that prefills the next call.
        Return _laatste
    End Function
End Module
