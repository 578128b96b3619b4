' Two dialog flows of the offer view: saving the chosen lines under a name as a block list, and
' picking a saved block list to insert its lines into the current offer. Both first read the
' existing block lists through the Bloklijsten service and report each failure or result in
' _melding instead of letting exceptions escape. Saving takes its lines from GekozenBlok and their
' resources from MiddelenVan. Inserting fetches the chosen list by Id and passes its lines and
' resources to VoegLijnenInAsync. In every dialog only a result of 1 continues; any other result
' returns without changes.
Imports Avalonia.Controls
Imports Avalonia.Controls.Documents
Imports Avalonia.Controls.Primitives
Imports Avalonia.Input
Imports Avalonia.Interactivity

Partial Public Class OfferteView
    Inherits UserControl

#Region "Bloklijsten"

    ''' <summary>Spaar de gekozen lijnen (standaard de titel met alles eronder) onder een naam.</summary>
    Private Async Function BewaarBloklijstAsync() As Task

        ' An empty selection stops here, before any service call or dialog.
        Dim gekozen = GekozenBlok()
        If gekozen.Count = 0 Then
            _melding.Text = "Kies eerst de lijnen voor de bloklijst (een titel neemt alles eronder mee)."
            Return
        End If

        Dim bloklijsten As List(Of PrivoNix.Offertes.Bloklijst)
        Try
            ' The existing lists are read before the dialog so the overwrite warning shows only
            ' when lists exist. This same snapshot is used for the duplicate-name check after the
            ' dialog.
            bloklijsten = Await _diensten.Bloklijsten.LijstAsync
        Catch ex As Exception
            _melding.Text = Vt("Bloklijsten lezen lukte niet: ") & ex.Message
            Return
        End Try

        Dim lijnen = gekozen.Select(Function(r) r.Lijn).ToList
        ' The first line that is a title (IsTitel, or Titel equal to "S") supplies the proposed
        ' name. With no such line, the name box starts empty.
        Dim eersteTitel = lijnen.FirstOrDefault(Function(l) l.IsTitel OrElse l.Titel = "S")

        Dim naamInvoer As New TextBox With {.Text = If(eersteTitel?.Omschrijving, ""), .Watermark = "Naam van de bloklijst", .MaxLength = 100}
        Dim inhoud As New StackPanel With {.Spacing = 8}
        inhoud.Children.Add(Kaart.CreateTextBlock(VtF($"{lijnen.Count} lijnen, waarvan {lijnen.Where(Function(l) l.IsPost).Count()} posten. Bewaard met omschrijving, aantal, prijzen en (bij elementen) de middelen."), "Muted"))
        inhoud.Children.Add(naamInvoer)
        If bloklijsten.Count > 0 Then
            Dim waarschuwing = Kaart.CreateTextBlock("Dezelfde naam als een bestaande bloklijst overschrijft die (eerst gevraagd).", "Muted")
            waarschuwing.TextWrapping = Avalonia.Media.TextWrapping.Wrap
            inhoud.Children.Add(waarschuwing)
        End If
        ' Focus is requested only once the text box is attached to the visual tree, so it happens
        ' when the dialog actually shows.
        AddHandler naamInvoer.AttachedToVisualTree, Sub(x, y) naamInvoer.Focus()
        If Await Dialoog.ToonAsync(Vanaf, "Bewaren als bloklijst", inhoud, 440, "Annuleren", "Bewaren") <> 1 Then Return

        ' Text may be Nothing and is trimmed, so a name of only spaces counts as no name.
        Dim naam = If(naamInvoer.Text, "").Trim
        If naam = "" Then
            _melding.Text = "Geen naam: niet bewaard."
            Return
        End If

        ' The comparison is exact and case-sensitive against the snapshot read before the dialog.
        ' "Dak" and "dak" count as different names here, and no overwrite question is asked for
        ' them.
        If bloklijsten.Any(Function(b) b.Naam = naam) Then
            If Await Dialoog.VraagAsync(Vanaf, "Bloklijst bestaat al", VtF($"Er is al een bloklijst ""{naam}"". Overschrijven met deze lijnen?"), "Annuleren", "Overschrijven") <> 1 Then Return
        End If

        Try
            Await _diensten.Bloklijsten.BewaarAsync(naam, lijnen, MiddelenVan(lijnen))
            _melding.Text = VtF($"Bloklijst ""{naam}"" bewaard ({lijnen.Count} lijnen). Voeg ze in een andere offerte in met Bloklijst › Bloklijst invoegen.")
        Catch ex As Exception
            _melding.Text = Vt("Bloklijst bewaren lukte niet: ") & ex.Message
        End Try

    End Function

    ''' <summary>Een bewaarde bloklijst kiezen en de lijnen op de gekozen plaats invoegen (prijzen naar actueel, desgewenst).</summary>
    Private Async Function BloklijstInvoegenAsync() As Task

        ' Without permission to add lines, the method returns silently without a message.
        If Not _magToevoegen Then Return

        Dim bloklijsten As List(Of PrivoNix.Offertes.Bloklijst)
        Try
            bloklijsten = Await _diensten.Bloklijsten.LijstAsync
        Catch ex As Exception
            _melding.Text = Vt("Bloklijsten lezen lukte niet: ") & ex.Message
            Return
        End Try

        If bloklijsten.Count = 0 Then
            ' Only a close button is offered, so the dialog result is ignored.
            Await Dialoog.VraagAsync(Vanaf, "Nog geen bloklijsten", "Kies in een offerte de lijnen (een titel neemt alles eronder mee) en kies Bloklijst › Gekozen lijnen bewaren als bloklijst.", "Sluiten")
            Return
        End If

        Dim zoek As New TextBox With {.Watermark = "Zoek een bloklijst…"}
        Dim lijst As New ListBox With {.Height = 300}
        lijst.ItemTemplate = New Avalonia.Controls.Templates.FuncDataTemplate(Of PrivoNix.Offertes.Bloklijst)(
            Function(b, bereik)
                Dim paneel As New StackPanel
                paneel.Children.Add(New TextBlock With {.Text = b.Naam})
                paneel.Children.Add(Kaart.CreateTextBlock(VtF($"{b.AantalLijnen} lijnen, {b.AantalPosten} posten"), "Muted"))
                Return paneel
            End Function, False)

        ' Filters the in-memory list by a case-insensitive substring match on the name. For
        ' example, the search "DAK" keeps "Plat dak", and an empty search keeps all lists. It runs
        ' once now, on every text change and again when the box is attached.
        Dim vernieuw As New NoArgAction(
            Sub()
                Dim zoekTekst = If(zoek.Text, "").ToLowerInvariant
                lijst.ItemsSource = bloklijsten.Where(Function(b) zoekTekst = "" OrElse b.Naam.ToLowerInvariant.Contains(zoekTekst)).ToList
            End Sub)
        vernieuw()
        AddHandler zoek.TextChanged, Sub(x, y) vernieuw()

        AddHandler zoek.AttachedToVisualTree,
            Sub(x, y)
                vernieuw()
                zoek.Focus()
            End Sub

        Dim optiePrijzen As New CheckBox With {.Content = "Prijzen actualiseren (huidige artikelprijzen, zoals deze offerte ze vraagt)", .IsChecked = True}
        ToolTip.SetTip(optiePrijzen, "Uit: de prijzen zoals ze in de bloklijst bewaard werden. Aan: kostprijzen, factoren en elementen opnieuw uit de artikels; omschrijving en aantal blijven.")

        Dim knopVerwijderen As New Button With {.Content = "Gekozen bloklijst verwijderen", .HorizontalAlignment = Avalonia.Layout.HorizontalAlignment.Left}
        knopVerwijderen.Classes.Add("Ghost")
        AddHandler knopVerwijderen.Click,
            Async Sub(x, y)
                ' With nothing selected, the delete button does nothing.
                Dim teVerwijderen = TryCast(lijst.SelectedItem, PrivoNix.Offertes.Bloklijst)
                If teVerwijderen Is Nothing Then Return
                If Await Dialoog.VraagAsync(Vanaf, "Bloklijst verwijderen", VtF($"De bloklijst ""{teVerwijderen.Naam}"" verwijderen?"), "Annuleren", "Verwijderen") <> 1 Then Return
                Try
                    Await _diensten.Bloklijsten.VerwijderAsync(teVerwijderen.Id)
                    ' The deleted list is also removed from the local copy and the list is
                    ' refiltered, so it disappears while the dialog stays open.
                    bloklijsten.Remove(teVerwijderen)
                    vernieuw()
                    _melding.Text = VtF($"Bloklijst ""{teVerwijderen.Naam}"" verwijderd.")
                Catch ex As Exception
                    _melding.Text = "Verwijderen lukte niet: " & ex.Message
                End Try
            End Sub

        Dim inhoud As New StackPanel With {.Spacing = 8}
        inhoud.Children.Add(zoek)
        inhoud.Children.Add(lijst)
        inhoud.Children.Add(optiePrijzen)
        inhoud.Children.Add(Kaart.CreateTextBlock("Komt onder de gekozen lijn en wordt hernummerd.", "Muted"))
        inhoud.Children.Add(knopVerwijderen)
        If Await Dialoog.ToonAsync(Vanaf, "Bloklijst invoegen", inhoud, 520, "Annuleren", "Invoegen") <> 1 Then Return

        ' Confirming without a selection ends the flow without a message.
        Dim gekozen = TryCast(lijst.SelectedItem, PrivoNix.Offertes.Bloklijst)
        If gekozen Is Nothing Then Return

        Try
            ' The full block list is fetched by Id at insert time. Nothing means it no longer
            ' exists, for example after it was deleted elsewhere.
            Dim bloklijst = Await _diensten.Bloklijsten.HaalAsync(gekozen.Id)
            If bloklijst Is Nothing Then
                _melding.Text = "Deze bloklijst bestaat niet meer."
                Return
            End If

            ' An undetermined checkbox state counts as false, so prices are then kept as saved.
            Dim aantal = Await VoegLijnenInAsync(bloklijst.Lijnen, bloklijst.Middelen, optiePrijzen.IsChecked.GetValueOrDefault)
            ' The success message is written only if lines were added and _melding does not
            ' already hold the "niet geactualiseerd" notice. This keeps a price-update warning
            ' written during insertion visible.
            If aantal > 0 AndAlso Not _melding.Text.Contains(Vt("niet geactualiseerd")) Then _melding.Text = VtF($"Bloklijst ""{bloklijst.Naam}"" ingevoegd ({aantal} lijnen{If(optiePrijzen.IsChecked.GetValueOrDefault, Vt(", prijzen geactualiseerd"), "")}). Niet bewaard.")
        Catch ex As Exception
            _melding.Text = Vt("Invoegen lukte niet: ") & ex.Message
        End Try

    End Function

#End Region

End Class
