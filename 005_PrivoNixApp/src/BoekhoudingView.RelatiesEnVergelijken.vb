Imports Avalonia.Controls
Imports PrivoNix.Boekhouding

''' <summary>
''' Het boekhoudscherm: aankopen uit het pakket bekijken, relaties
''' koppelen aan een TALTENIX-klantnummer, openstaande posten bekijken en
''' de verkoop vergelijken.
''' </summary>
Partial Public Class BoekhoudingView
    Inherits UserControl

#Region "Een bestand openen vanuit het pakket"

    ''' <summary>
    ''' Pakt de geselecteerde rij, haalt de bijbehorende PDF uit het
    ''' pakket op en opent die met het standaardprogramma van het
    ''' systeem. Het bestand komt in een eigen map onder de tijdelijke
    ''' map van de gebruiker.
    ''' </summary>
    Private Async Function ToonAankoopPdfAsync() As Task
        Dim geselecteerd = TryCast(_aGrid.SelectedItem, KiesRij(Of PakketAankoop))
        ' Read Koppeling once so the awaited call and everything after it use the same link,
        ' even if the property changes during the await.
        Dim actieveKoppeling = Me.Koppeling
        If geselecteerd Is Nothing OrElse actieveKoppeling Is Nothing Then Return

        Try
            Dim data = Await _diensten.Boekhouding.AankoopPdfAsync(
                actieveKoppeling.Bedrijf, geselecteerd.Item.ExternId)
            If data Is Nothing OrElse data.Length = 0 Then
                _aMelding.Text = "Bij deze aankoop zit geen PDF."
                Return
            End If

            ' Geen tekens die in een bestandsnaam ongeldig zijn.
            Dim ongeldig = IO.Path.GetInvalidFileNameChars()
            ' Every character invalid in a file name becomes "_", so an invoice number with a
            ' slash still gives one plain file name.
            Dim naam = New String((geselecteerd.Item.Factuurnummer & ".pdf").Select(Function(c) If(ongeldig.Contains(c), "_"c, c)).ToArray())
            ' A fresh GUID folder per opening keeps the invoice number as the file name, so
            ' two purchases with the same number never overwrite each other or a file still
            ' open in a viewer.
            Dim pad = IO.Path.Combine(IO.Path.GetTempPath(), "PrivoNix",
                                      "aankoop-" & Guid.NewGuid().ToString("N"), naam)
            IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(pad))
            IO.File.WriteAllBytes(pad, data)
            ' UseShellExecute must be True so the system opens the PDF with its default
            ' program rather than trying to run it as an executable.
            Process.Start(New ProcessStartInfo(pad) With {.UseShellExecute = True})
        Catch ex As Exception
            _aMelding.Text = VertaalFuncties.Vt("De PDF tonen lukte niet: ") & ex.Message
        End Try
    End Function

#End Region

#Region "Tabblad Relaties: koppelen TALTENIX-klantnummer"

    ''' <summary>
    ''' Laadt de relaties van het pakket. Relaties zonder TALTENIX-relatie
    ''' komen eerst, daarna op naam.
    ''' </summary>
    Private Async Function LaadRelatiesAsync() As Task
        Dim actieveKoppeling = Me.Koppeling
        If actieveKoppeling Is Nothing Then Return
        _rMelding.Text = "Relaties ophalen…"
        Try
            ' On cancellation the catch below does nothing, so the status text keeps its
            ' loading message.
            Dim relaties = Await _diensten.Boekhouding.RelatiesAsync(
                actieveKoppeling.Bedrijf, NieuweAnnulering())
            _rGrid.ItemsSource = relaties _
                .OrderBy(Function(r) r.RelatieId <> 0).ThenBy(Function(r) r.Naam).ToList()
            _rMelding.Text = VertaalFuncties.VtF($"{relaties.Count} relaties in het pakket, {relaties.Where(Function(r) r.RelatieId <> 0).Count()} gevonden in TALTENIX.")
        Catch ex As OperationCanceledException
        Catch ex As Exception
            _rMelding.Text = VertaalFuncties.Vt("Ophalen lukte niet: ") & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Zet, na bevestiging, de code uit het pakket als klantnummer bij
    ''' de gekoppelde TALTENIX-relatie van de geselecteerde relatie.
    ''' </summary>
    Private Async Function KoppelRelatieAsync() As Task
        Dim geselecteerd = TryCast(_rGrid.SelectedItem, PakketRelatie)
        Dim actieveKoppeling = Me.Koppeling
        If geselecteerd Is Nothing OrElse actieveKoppeling Is Nothing Then
            _rMelding.Text = "Kies eerst een relatie."
            Return
        End If
        If geselecteerd.RelatieId = 0 Then
            _rMelding.Text = "Voor deze relatie is er geen TALTENIX-relatie gevonden."
            Return
        End If

        Dim ok = Await Dialoog.VraagAsync(Me, "Klantnummer",
            VertaalFuncties.VtF($"Het klantnummer van {geselecteerd.RelatieNaam} in TALTENIX wordt {geselecteerd.Code}. Doorgaan?"),
            "Annuleren", "Overnemen")
        ' Only the answer 1 continues; any other result leaves the customer number unchanged.
        If ok <> 1 Then Return

        Dim resultaat = Await _diensten.Boekhouding.KoppelRelatieAsync(
            actieveKoppeling.Bedrijf, geselecteerd.RelatieId, geselecteerd.Code)
        ' An empty result means success; any other text is the service's message and is shown
        ' as is.
        _rMelding.Text = If(resultaat = "",
            VertaalFuncties.VtF($"{geselecteerd.RelatieNaam} heeft nu klantnummer {geselecteerd.Code}."),
            resultaat)
    End Function

#End Region

#Region "Tabblad Openstaande posten: markeren als betaald"

    ''' <summary>
    ''' Laadt de openstaande posten van het pakket in de volgorde zoals
    ''' ze uit het pakket komen, en meldt hoeveel daarvan in TALTENIX al op
    ''' betaald staan.
    ''' </summary>
    Private Async Function LaadOpenstaandAsync() As Task
        Dim actieveKoppeling = Me.Koppeling
        If actieveKoppeling Is Nothing Then Return
        _oMelding.Text = "Openstaande posten ophalen…"
        Try
            Dim posten = Await _diensten.Boekhouding.OpenstaandAsync(
                actieveKoppeling.Bedrijf, NieuweAnnulering())
            _oGrid.ItemsSource = posten
            ' Balances within half a cent of zero do not count, so a saldo of 0.004 is not
            ' reported as already paid.
            Dim alBetaald As Integer = posten.Where(Function(p) p.BetaaldInTaltenix AndAlso Math.Abs(p.Saldo) > 0.005).Count()
            _oMelding.Text = VertaalFuncties.VtF($"{posten.Count} openstaande posten, samen {Bedrag(posten.Sum(Function(p) p.Saldo))}.") &
                If(alBetaald > 0, VertaalFuncties.VtF($" {alBetaald} staan in TALTENIX al op betaald."), "")
        Catch ex As OperationCanceledException
        Catch ex As Exception
            _oMelding.Text = VertaalFuncties.Vt("Ophalen lukte niet: ") & ex.Message
        End Try
    End Function

#End Region

#Region "Verkoop vergelijken"

    ''' <summary>
    ''' Haalt de verkoop per maand op, zowel uit TALTENIX als uit het
    ''' pakket, en laat daarna de samengevoegde rijen zien.
    ''' </summary>
    Private Async Function VergelijkAsync() As Task
        Dim actieveKoppeling = Me.Koppeling
        If actieveKoppeling Is Nothing OrElse actieveKoppeling.Pakket = Boekhoudpakket.Onbekend Then Return

        ' Without chosen dates the range runs from one month ago to today, and .Date drops the
        ' time so the check below compares whole days.
        Dim van As Date = If(_compareFrom.SelectedDate, Date.Today.AddMonths(-1)).Date
        Dim tot As Date = If(_compareTo.SelectedDate, Date.Today).Date
        ' Equal dates are allowed and compare a single day.
        If tot < van Then
            _cMelding.Text = "De einddatum ligt voor de begindatum."
            Return
        End If

        Dim annulering = NieuweAnnulering()
        _cMelding.Text = VertaalFuncties.VtF($"Ophalen uit TALTENIX en {Pakket?.Naam}…")
        Try
            Dim rijen = Await _diensten.Boekhouding.VergelijkVerkoopAsync(
                actieveKoppeling.Bedrijf, van, tot, annulering)
            ' A run cancelled while the call was finishing must not overwrite _cRijen or the
            ' grid.
            If annulering.IsCancellationRequested Then Return
            _cRijen = rijen
            ToonVergelijking()
        Catch ex As OperationCanceledException
        Catch ex As Exception
            _cMelding.Text = VertaalFuncties.Vt("Vergelijken lukte niet: ") & ex.Message
        End Try
    End Function

#End Region

End Class
