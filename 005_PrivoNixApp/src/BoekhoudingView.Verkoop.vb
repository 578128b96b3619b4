Option Strict On

Imports Avalonia.Controls
Imports Avalonia.Media
Imports PrivoNix.Boekhouding

Partial Public Class BoekhoudingView
    Inherits UserControl

    ' ===========================================================================
    ' Verkoop doorboeken
    ' ===========================================================================

    Private Async Function LaadVerkoopAsync() As Task
        Dim koppeling = Me.Koppeling
        If koppeling Is Nothing OrElse koppeling.Pakket = Nothing Then Exit Function

        Dim annulering = NieuweAnnulering()

        _vMelding.Text = "Facturen ophalen…"
        Try
            ' Without chosen dates the range runs from three months ago up to today.
            ' Already-posted invoices are left out unless the box is ticked.
            Dim rijen = Await _diensten.Boekhouding.VerkoopAsync(koppeling.Bedrijf,
                                                                 _salesFrom.SelectedDate.GetValueOrDefault(Date.Today.AddMonths(-3)),
                                                                 _salesTo.SelectedDate.GetValueOrDefault(Date.Today),
                                                                 _salesIncludePosted.IsChecked.GetValueOrDefault(False),
                                                                 annulering)
            ' A result that arrives after this load was cancelled is dropped, so it never
            ' overwrites the list.
            If annulering.IsCancellationRequested Then Exit Function
            _verkoop.Clear()
            For Each i In rijen
                ' A problem on the invoice takes precedence over the last posting message.
                _verkoop.Add(New KiesRij(Of VerkoopRij)(i) With {.Melding = If(i.Probleem <> "", i.Probleem, i.LaatsteMelding)})
            Next
            TelVerkoop()
        Catch ex As OperationCanceledException
            ' doet niet terzake
        Catch ex As Exception
            _vMelding.Text = Vt("Ophalen lukte niet: ") &
                ex.Message
        End Try
    End Function

    Private Async Function DoorboekenAsync() As Task
        Dim koppeling = Me.Koppeling
        Dim keuzes = _verkoop.Where(Function(i) i.Kiezen).ToList()
        If koppeling IsNot Nothing AndAlso keuzes.Count > 0 Then

            ' Als de gekozen facturen al (officieel) doorgeboekt staan, en we
            ' sturen ze nog eens, dan zou de boekhouder in het pakket een dubbele
            ' boeking zien verschijnen. Want dat is in 9 van de 10 gevallen
            ' de bedoeling niet. Vraag dus of hij het zéker weet.
            Dim reedsDoorgeboekt = keuzes.Where(Function(i) i.Item.Doorgeboekt).Count
            ' In trial mode nothing is sent, so a double booking cannot happen and there is no
            ' need to ask.
            If reedsDoorgeboekt > 0 AndAlso Not koppeling.Proef Then
                Dim antwoord = Await Dialoog.VraagAsync(Me, "Doorboeken",
                    VtF($"{reedsDoorgeboekt} van de gekozen facturen staan al als doorgeboekt. Toch nog eens naar {Pakket?.Naam} sturen? Dat kan een dubbele boeking geven."), "Annuleren", "Toch sturen")
                ' Only answer 1 ("Toch sturen") goes on. Any other answer stops before
                ' anything is sent.
                If antwoord <> 1 Then Exit Function
            End If

            ' The button stays disabled while posting, so a second click cannot send the same
            ' invoices again. Finally turns it back on, even after a failure.
            _salesPostButton.IsEnabled = False
            Dim voortgang As New Progress(Of String)(AddressOf SetSalesMessage)
            Try
                Dim resultaat = Await _diensten.Boekhouding.DoorboekenAsync(koppeling.Bedrijf, keuzes.Select(Function(i) New Documentsleutel(i.Item.Id, i.Item.Soort)).ToList(), voortgang, Nothing)
                Dim gelukt = resultaat.Where(Function(i) i.Ok).Count
                Dim mislukt = resultaat.Where(Function(i) i.Ok = False).ToList
                For Each r In resultaat
                    ' A row is found by Id and Soort together. A result with no matching
                    ' ticked row is skipped.
                    Dim keuze = keuzes.FirstOrDefault(Function(i) i.Item.Id = r.Sleutel AndAlso i.Item.Soort = r.Soort)
                    If keuze IsNot Nothing Then
                        keuze.Melding = If(r.Ok, If(r.Proef, Vt("Proef: klaargemaakt, niet verstuurd"),
                                                           Vt("Doorgeboekt") & If(r.ExternId <> "", " (" & r.ExternId & ")", "")) &
                                                  If(r.Melding <> "", " · " & r.Melding, ""), r.Melding)
                        keuze.Item.LaatsteStatus = r.Status
                        ' Only a real, non-trial success marks the invoice as posted. That way
                        ' a trial run can be repeated without the confirmation question.
                        If r.Ok AndAlso Not r.Proef Then keuze.Item.Doorgeboekt = True
                        ' The row is unticked so the next run does not send it again.
                        keuze.Kiezen = False
                        keuze.Ververs()
                    End If
                Next
                ' At most the first five failure messages are shown, to keep the status line
                ' short.
                _vMelding.Text = If(koppeling.Proef,
                                   VtF($"Proef: {gelukt} klaargemaakt (er is niets verstuurd). Bekijk met 'Wat werd er gestuurd?' wat er zou vertrekken."),
                                   VtF($"{gelukt} doorgeboekt.")) &
                                 If(mislukt.Count > 0, VtF($" {mislukt.Count} niet: {String.Join(" · ", mislukt.Take(5).Select(Function(i) i.Melding))}"), "")
            Catch ex As Exception
                _vMelding.Text = Vt("Doorboeken lukte niet: ") & ex.Message
            Finally
                _salesPostButton.IsEnabled = True
            End Try
        End If
    End Function

    Private Async Function NietDoorgeboektAsync() As Task
        ' Ticked rows that are not posted yet are ignored here.
        Dim keuzes = _verkoop.Where(Function(i) i.Kiezen AndAlso i.Item.Doorgeboekt).ToList()
        If keuzes.Count = 0 Then
            _vMelding.Text = "Vink de doorgeboekte facturen aan die opnieuw moeten."
            Exit Function
        End If

        Dim antwoord = Await Dialoog.VraagAsync(Me, "Opnieuw doorboeken",
            If(keuzes.Count = 1,
               Vt("1 factuur weer op 'nog niet doorgeboekt' zetten? Doe dat enkel als ze niet (meer) in het pakket staan."),
               VtF($"{keuzes.Count} facturen weer op 'nog niet doorgeboekt' zetten? Doe dat enkel als ze niet (meer) in het pakket staan.")), "Annuleren", "Vinkje weg")
        If antwoord <> 1 Then Exit Function

        Try
            Await _diensten.Boekhouding.NietDoorgeboektAsync(keuzes.Select(Function(i) New Documentsleutel(i.Item.Id, i.Item.Soort)).ToList())
            ' The list is reloaded so it shows the status as the service now has it.
            Await LaadVerkoopAsync()
        Catch ex As Exception
            _vMelding.Text = Vt("Lukte niet: ") & ex.Message
        End Try
    End Function

End Class
