' Copies a work order after asking the user how to number the copy. It first fetches a copy
' proposal from the work-order service and, if the customer is blocked, asks for confirmation. It
' then builds one dialog panel with two choices: a follow-up number that is prefilled and can be
' edited, or the next free number. The panel also has checkboxes for taking along material lines
' and hour lines. Each confirmed submission goes to the service; on failure the error is shown and
' the dialog reopens, on success a view of the new document is returned. Cancelling at any step
' returns an empty message and Nothing.
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Layout
Imports PrivoNix.Documenten
Imports Avalonia.Media

''' <summary>
''' Kopiëren van een werkbon (= Kopiëren in TALTENIX: de dialoog Werkbon kopiëren).<br/>
''' Als vervolgbon met het voorgestelde nummer, of met een volledig nieuw
''' (het volgende vrije) nummer.
''' </summary>
Public Module WerkbonKopieren

    ''' <summary>
    ''' Stelt de kopie voor, vraagt de opties en laat de database kopiëren.
    ''' <br/>
    ''' Geeft (melding, nieuwe werkbon) terug; lege melding = niets te
    ''' melden, nieuwe werkbon Nothing = geannuleerd.
    ''' </summary>
    Public Async Function KopieerAsync(vanaf As Control, diensten As Diensten, doc As Verkoopdocument) As Task(Of (String, Control))

        ' A Nothing proposal means the source document is gone; this is the only path that returns
        ' a non-empty message.
        Dim voorstel = Await diensten.Werkbonnen.KopieVoorstelAsync(doc.Nummer)
        If voorstel Is Nothing Then Return ("De werkbon bestaat niet meer.", Nothing)

        ' Thanks to AndAlso, the question is asked only for blocked customers; any result other
        ' than 1, the second button, cancels silently with an empty message.
        If voorstel.KlantGeblokkeerd _
        AndAlso Await Dialoog.VraagAsync(vanaf, "Klant geblokkeerd", _
            "Opgelet! Deze klant is geblokkeerd. Toch kopiëren?", _
            {"Annuleren", "Toch kopiëren"}) <> 1 Then Return ("", Nothing)

        Dim alVervolg As New RadioButton() With {.GroupName = "werkbonkopie", .Content = "Als vervolgbon, met nummer", .IsChecked = True}
        alVervolg.VerticalAlignment = VerticalAlignment.Center
        Dim nummer As New TextBox() With {.Text = voorstel.Vervolgnummer}
        nummer.Width = 170
        nummer.MaxLength = 15
        nummer.Margin = New Thickness(10, 0, 0, 0)
        ToolTip.SetTip(nummer, "Het oude nummer met de volgende letter (zoals TALTENIX voorstelt); je mag het aanpassen.")
        Dim nieuw As New RadioButton() With {.GroupName = "werkbonkopie", .Content = "Met een volledig nieuw nummer (het volgende vrije)"}
        ' Both radio buttons share a GroupName, so choosing the new-number option unchecks
        ' alVervolg and this handler disables the number box.
        AddHandler alVervolg.IsCheckedChanged, Sub(s, e) nummer.IsEnabled = alVervolg.IsChecked.GetValueOrDefault()
        Dim nummerKeuze As New StackPanel() With {.Orientation = Avalonia.Layout.Orientation.Horizontal}
        nummerKeuze.Children.Add(alVervolg)
        nummerKeuze.Children.Add(nummer)
        ' Zoals TALTENIX: "Materiaallijnen meenemen" / "Urenlijnen meenemen",
        ' aangevinkt en beschikbaar als er zulke lijnen zijn.
        Dim meeMat As New CheckBox() With {.Content = VertaalFuncties.VtF($"Materiaallijnen meenemen ({voorstel.Materiaallijnen})"), .IsChecked = voorstel.Materiaallijnen > 0, .IsEnabled = voorstel.Materiaallijnen > 0}
        ' Each checkbox is checked and enabled only when the proposal counts at least one such
        ' line, so a count of 0 leaves it disabled and sends False.
        Dim meeUren As New CheckBox() With {.Content = VertaalFuncties.VtF($"Urenlijnen meenemen ({voorstel.Urenlijnen})"), .IsChecked = voorstel.Urenlijnen > 0, .IsEnabled = voorstel.Urenlijnen > 0}
        ToolTip.SetTip(meeUren, "Zoals TALTENIX: dezelfde prestaties (dag, werknemer, uren) komen op de kopie en worden daar opnieuw gefactureerd. Vink uit als de kopie enkel het werk is dat nog moet gebeuren.")

        Dim uitleg = Kaart.CreateTextBlock("Zoals Kopiëren in TALTENIX: de klant, het project, de werf, de teksten en de referenties gaan mee. De kopie krijgt de datum van vandaag en staat weer open: in aanvraag, afgewerkt, BON binnen, in bestelling, betaald en voorafbetaald gaan uit. Een vervolgbon krijgt het vinkje Vervolgbon. Techniekers en foto's gaan niet mee. Het materiaal start zonder voorraadstand (niet afgeboekt, gereserveerd of besteld).", "Muted")
        uitleg.TextWrapping = TextWrapping.Wrap
        Dim panel = New StackPanel With {.Spacing = 10}
        panel.Children.Add(nummerKeuze)
        panel.Children.Add(nieuw)
        panel.Children.Add(New Border() With {.Height = 1, .Background = Thema.Borstel("#E5E7EB"), .Margin = New Thickness(0, 4)})
        panel.Children.Add(meeMat)
        panel.Children.Add(meeUren)
        panel.Children.Add(uitleg)

        ' The panel is built once outside the loop, so after a failed copy the dialog reappears
        ' with the user's earlier choices intact.
        Do
            If Await Dialoog.ToonAsync(vanaf, VertaalFuncties.VtF($"Werkbon {doc.Nummer} kopiëren"), panel, 620, {"Annuleren", "Kopiëren"}) <> 1 Then Return ("", Nothing)

            ' The number is trimmed and Nothing becomes an empty string, and it is sent whichever
            ' option is chosen. The cloud default is read from the work-order options under the
            ' key StandardFlSent.
            Dim uit = Await diensten.Werkbonnen.KopieerAsync(doc.Nummer, New WerkbonKopie() _
                With {.AlsVervolgbon = alVervolg.IsChecked.GetValueOrDefault(),
                .Nummer = If(nummer.Text, "").Trim(),
                .Materiaal = meeMat.IsChecked.GetValueOrDefault(),
                .Uren = meeUren.IsChecked.GetValueOrDefault(),
                .NaarCloudStandaard = Documentopties.Lees(WerkbonBron.WerkbonOpties, "StandardFlSent")})
            ' An empty Fout marks success; the view is opened for the number the service returned,
            ' which can differ from the one typed.
            If uit.Fout = "" Then Return ("", VerkoopdocumentView.Werkbon(diensten, uit.Nummer))
            ' After the error is acknowledged, the loop shows the dialog again rather than
            ' returning the error to the caller.
            Await Dialoog.VraagAsync(vanaf, "Niet gekopieerd", uit.Fout, {"OK"})
        Loop

    End Function

End Module
