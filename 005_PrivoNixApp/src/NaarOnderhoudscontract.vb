' Turns the material of a quote, project or order confirmation into components on a maintenance
' contract. DoeAsync checks the edit right and loads the source with one of three fetch calls,
' chosen by the kind string. It then shows a dialog with checkboxes grouped by element and a combo
' box listing the customer's existing contracts. After confirmation it either creates and saves a
' new contract, which needs a separate create right, or uses the chosen existing one. It hands the
' ticked lines to NaarContractAsync and returns a message, plus a contract view only when the user
' asks to open it.
Imports System.Globalization
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Layout
Imports Avalonia.Media
Imports PrivoNix.Aanmelding
Imports PrivoNix.Onderhoud

''' <summary>"Naar onderhoudscontract": het materiaal van een offerte, project of
''' orderbevestiging als componenten op een nieuw of bestaand onderhoudscontract
''' zetten. De eigenlijke verwerking zit in
''' <see cref="OnderhoudService.NaarContractAsync"/>.</summary>
Public Module NaarOnderhoudscontract

    ''' <summary>
    ''' Belgian Dutch culture, used only to format quantities, so decimals get a comma.
    ''' </summary>
    Private ReadOnly Be As CultureInfo = CultureInfo.GetCultureInfo("nl-BE")

    ''' <summary>Naar onderhoud mag wie onderhoudscontracten mag wijzigen.</summary>
    Public Function CanManageContracts(diensten As Diensten) As Boolean
        ' Only the edit right is checked here; creating a new contract also needs the new right,
        ' which DoeAsync checks later.
        Return diensten.Mag(TaltenixMenu.Onderhoud, Toegang.WijzigenRecht)
    End Function

    ''' <summary>De vervolgactie van "Naar onderhoudscontract": laat aanvinken wat
    ''' van de bron op het contract komt, kies het contract en zet het erop.</summary>
    Public Async Function DoeAsync(vanaf As Control, diensten As Diensten, soort As String,
                             nummer As String) As Task(Of (String, Control))

        ' Without the edit right the flow stops before any data is loaded, returning a message and
        ' no view.
        If Not CanManageContracts(diensten) Then Return (Vt("Je hebt in TALTENIX geen recht om onderhoudscontracten te wijzigen."), Nothing)

        ' de bron opbouwen: per soortnaam één haalmethode
        Dim bron As NaarContractBron
        ' Any kind other than "offerte" or "project", including an unknown string, falls through
        ' to the order fetch.
        If soort = "offerte" Then
            bron = Await diensten.Onderhoud.UitOfferteAsync(nummer)
        ElseIf soort = "project" Then
            bron = Await diensten.Onderhoud.UitProjectAsync(nummer)
        Else
            bron = Await diensten.Onderhoud.UitOrderAsync(nummer)
        End If
        ' A non-empty Fout on the source ends the flow with that text as the message.
        If bron.Fout <> "" Then Return (Vt(bron.Fout), Nothing)
        ' de bestaande onderhoudscontracten van de klant, om het contract te kiezen
        Dim bestaande = Await diensten.Onderhoud.ZoekAsync("", True, bron.RelatieId, Nothing, 3000)
        ' Materialised once so that combo index i+1 and contracten(i) keep referring to the same
        ' contract through IndexOf and the later lookup.
        Dim contracten = bestaande.ToList()
        ' Elke componentlijn in een gecheckte checkbox, gegroepeerd per element:
        ' vink uit wat er niet op het contract moet komen
        Dim aangevinkt As New List(Of (lijn As NaarContractLijn, vink As CheckBox))
        Dim lijsten As New StackPanel With {.Spacing = 2}
        Dim huidig = -1
        ' Lines without an element (ElementId 0) come first, then lines ordered by element code
        ' and id, so each element's lines sit together and need only one header.
        For Each lijn In bron.Lijnen.OrderBy(Function(x) If(x.ElementId <> 0, 1, 0)).ThenBy(Function(x) x.ElementCode).ThenBy(Function(x) x.ElementId)
            ' huidig starts at -1, so the first element line always gets a header; lines with
            ' ElementId 0 never get one.
            If lijn.ElementId <> 0 AndAlso lijn.ElementId <> huidig Then
                Dim kop = Kaart.CreateTextBlock(VtF($"Element {lijn.ElementCode} {lijn.ElementOmschrijving}").Trim(), "FieldLabel")
                kop.Margin = New Thickness(0, 6, 0, 0)
                lijsten.Children.Add(kop)
            End If
            huidig = lijn.ElementId
            ' For example, Aantal 2.5 with code "AB" gives "2,5 × AB  Omschrijving", and Aantal 3
            ' gives "3 × …"; lines of type 3 get an extra "(materieel)" suffix.
            Dim regel = $"{lijn.Aantal.ToString("0.##", Be)} × {If(lijn.Code <> "", lijn.Code & "  ", "")}{lijn.Omschrijving}" _
                      & If(lijn.Type = 3, Vt("  (materieel)"), "")
            ' Every line starts ticked; lines that belong to an element are indented 16 under
            ' their header.
            Dim vink As New CheckBox With {.IsChecked = True,
                                           .Content = New TextBlock With {.Text = regel, .TextTrimming = TextTrimming.CharacterEllipsis},
                                           .Margin = New Thickness(If(lijn.ElementId <> 0, 16, 0), 0, 0, 0)}
            lijsten.Children.Add(vink)
            ' Each source line is kept with its checkbox so the ticked lines can be read back
            ' after the dialog closes.
            aangevinkt.Add((lijn, vink))
        Next

        ' het doel: een nieuw contract voor de klant of een bestaand contract
        Dim doel As New ComboBox With {.HorizontalAlignment = HorizontalAlignment.Stretch}
        ' Index 0 is always "new contract"; an existing contract at list position i appears at
        ' combo index i+1.
        Dim keuzes As New List(Of String) From {VtF($"+ Nieuw contract voor {bron.Klant}")}
        keuzes.AddRange(contracten.Select(Function(c) $"{c.Id} · {If(c.Omschrijving <> "", c.Omschrijving, c.Type)}" &
                                                If(c.Gemeente <> "", $" · {c.Gemeente}", "") & If(c.Actief, "", Vt(" (passief)"))))
        doel.ItemsSource = keuzes
        Dim actief = contracten.Where(Function(c) c.Actief).ToList()
        ' Preselected only when exactly one contract is active: for [A passive, B active],
        ' IndexOf(B) is 1, giving index 2; otherwise "new" is selected.
        doel.SelectedIndex = If(actief.Count = 1, contracten.IndexOf(actief(0)) + 1, 0)

        Dim inhoud As New StackPanel With {.Spacing = 8}
        Dim uitleg = Kaart.CreateTextBlock(If(soort = "offerte",
            VtF($"Het materiaal uit de goedgekeurde posten van offerte {nummer} komt als componenten op het contract (een element met zijn materiaal), met leverancier en fabrikant van het artikel. Wat er al op staat, komt er niet dubbel op. De offerte zelf verandert niet."),
            If(soort = "project",
            VtF($"Het materiaal uit de nacalculatie van project {nummer} komt als componenten op het contract (een element met zijn materiaal), met leverancier en fabrikant van het artikel. Wat er al op staat, komt er niet dubbel op. De nacalculatie zelf verandert niet."),
            VtF($"Het materiaal uit orderbevestiging {nummer} komt als componenten op het contract (een element met zijn materiaal), met leverancier en fabrikant van het artikel. Wat er al op staat, komt er niet dubbel op. De orderbevestiging zelf verandert niet."))), "Muted")
        uitleg.TextWrapping = TextWrapping.Wrap
        inhoud.Children.Add(uitleg)
        inhoud.Children.Add(Kaart.CreateTextBlock("Welke componenten?", "FieldLabel"))
        inhoud.Children.Add(New ScrollViewer With {.Content = lijsten, .MaxHeight = 320})
        inhoud.Children.Add(Kaart.CreateTextBlock("Naar welk contract?", "FieldLabel"))
        inhoud.Children.Add(doel)
        Dim titel = If(soort = "offerte", VtF($"Offerte {nummer} naar een onderhoudscontract"),
                    If(soort = "project", VtF($"Project {nummer} naar een onderhoudscontract"),
                    VtF($"Orderbevestiging {nummer} naar een onderhoudscontract")))
        ' Any result other than 1 returns an empty message and no view, and nothing is changed.
        If Await Dialoog.ToonAsync(vanaf, titel, inhoud, 720,
                                   "Annuleren", "Toevoegen") <> 1 Then
            Return ("", Nothing)
        End If
        ' GetValueOrDefault counts an undetermined checkbox state as unticked.
        Dim gekozen = aangevinkt.Where(Function(v) v.vink.IsChecked.GetValueOrDefault()).Select(Function(v) v.lijn).ToList()
        If gekozen.Count = 0 Then Return (Vt("Niets aangevinkt: er is niets toegevoegd."), Nothing)

        ' Index -1 (nothing selected) is also treated as a new contract.
        Dim nieuwContract = doel.SelectedIndex <= 0
        Dim naarId As String
        If nieuwContract Then
            ' The create right is checked only at this point, after the user has already confirmed
            ' the dialog.
            If Not diensten.Mag(TaltenixMenu.Onderhoud, Toegang.NieuwRecht) Then _
                Return (Vt("Je hebt in TALTENIX geen recht om onderhoudscontracten te maken."), Nothing)
            Dim contract = Await diensten.Onderhoud.NieuwAsync(bron.RelatieId)
            If contract Is Nothing Then Return (Vt("De klant bestaat niet meer."), Nothing)
            ' The new contract is linked to the source's project, and its description reads, for
            ' example, "Offerte 123 - " followed by the source description.
            contract.ProjectId = bron.ProjectId
            contract.Omschrijving = $"{If(soort = "offerte", "Offerte", If(soort = "project", "Project", "Orderbevestiging"))} {nummer}" & If(bron.Omschrijving <> "", " - " & bron.Omschrijving, "")
            ' The id returned by saving becomes the target for the components.
            naarId = Await diensten.Onderhoud.BewaarAsync(contract)
        Else
            naarId = contracten(doel.SelectedIndex - 1).Id
        End If
        ' het materiaal op het contract zetten
        Dim uitkomst = Await diensten.Onderhoud.NaarContractAsync(naarId, bron, gekozen)
        ' Item1 counts the components added and Item2 those already present; when Item2 is 0, the
        ' parenthetical part is left out.
        Dim boodschap = If(nieuwContract, VtF($"{uitkomst.Item1} component{VerkoopTaal.PluralSuffix(uitkomst.Item1, "en")} op het nieuwe contract {naarId}"),
                       VtF($"{uitkomst.Item1} component{VerkoopTaal.PluralSuffix(uitkomst.Item1, "en")} op contract {naarId}")) &
                       If(uitkomst.Item2 > 0, VtF($" ({uitkomst.Item2} stond{VerkoopTaal.PluralSuffix(uitkomst.Item2, "en")} er al op)"), "") & "."
        ' Only a new contract gets the reminder to fill in the service visits and invoicing.
        Dim keuze = Await Dialoog.VraagAsync(vanaf, "Naar het onderhoudscontract", boodschap & If(nieuwContract, Vt(" Vul op het contract nog de beurten en de facturatie aan."), ""),
                                       "Hier blijven", "Contract openen")
        ' Choosing 1 ("Contract openen") returns a view on the target contract; any other choice
        ' returns only the message.
        Return (boodschap, If(keuze = 1, New OnderhoudFicheView(diensten, naarId, 0), Nothing))
    End Function

End Module
