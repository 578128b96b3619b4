Imports Avalonia
Imports Avalonia.Controls
Imports PrivoNix.Contract
Imports PrivoNix.Offertes

Partial Public Class OfferteView
    Inherits UserControl

    ' Offerte doorboeken naar een order, met of zonder werkvoorbereiding;
    ' bij succes naar de nieuwe view gaan.
    Private Async Function OrderAsync(werkvoorbereiding As Boolean) As Task

        ' Onopgeslagen wijzigingen eerst bewaren.
        If Me._gewijzigd Then
            Dim keuze = Await Dialoog.VraagAsync(Me.Vanaf, "Eerst bewaren",
                            "De offerte heeft niet bewaarde wijzigingen. Eerst bewaren en dan doorboeken?",
                            {"Annuleren", "Bewaren en doorboeken"})
            If keuze <> 1 Then Exit Function
            Await Me.BewaarAsync()
            ' BewaarAsync clears _gewijzigd only after a successful store. An early exit while
            ' the save button is disabled also leaves the flag set.
            If Me._gewijzigd Then Exit Function   ' bewaren mislukt: de melding meldt waarom
        End If

        Dim resultaat As (Melding As String, View As Avalonia.Controls.Control)
        If werkvoorbereiding Then
            resultaat = Await OrderDoorboeken.WerkvoorbereidingUitOfferteAsync(Me, Me._diensten, Me._id)
        Else
            resultaat = Await OrderDoorboeken.UitOfferteAsync(Me, Me._diensten, Me._id)
        End If
        ' No view means nothing was booked. A message is shown only when one was returned.
        If resultaat.View Is Nothing Then
            If resultaat.Melding <> "" Then Me._melding.Text = resultaat.Melding
            Exit Function
        End If

        ' Voor het navigeren de offerte ontgrendelen.
        Await Me.OntgrendelAsync()
        Me._diensten.Ga(resultaat.View)
    End Function

    ''' <summary>Dezelfde offerte opnieuw geopend (nieuw scherm).</summary>
    Private Function CreateOfferteView() As Control
        Return New OfferteView(_diensten, _id)
    End Function

    ' Make a new project from this quote and optionally open it.
    Private Async Function NaarProjectAsync() As Task
        ' Onopgeslagen wijzigingen eerst bewaren.
        If Me._gewijzigd Then
            Dim keuze = Await Dialoog.VraagAsync(Me.Vanaf, "Eerst bewaren",
                            "De offerte heeft niet bewaarde wijzigingen. Eerst bewaren en dan omzetten?",
                            {"Annuleren", "Bewaren en omzetten"})
            If keuze <> 1 Then Exit Function
            Await Me.BewaarAsync()
            If Me._gewijzigd Then Exit Function
        End If
        Dim bevestig = Await Dialoog.VraagAsync(Me.Vanaf, "Omzetten naar project",
                        VtF($"Een nieuw project maken uit offerte {Me._id}? Naam, klant, adres en btw komen uit de offerte; de offerte wordt de basisofferte van het project."),
                        {"Annuleren", "Project maken"})
        If bevestig <> 1 Then Exit Function
        Try
            Dim naam = Await Me._diensten.Offertes.NaarProjectAsync(Me._id)
            ' Ask whether to open the new project now or stay with the quote.
            Dim openen = Await Dialoog.VraagAsync(Me.Vanaf, "Project gemaakt", VtF($"Project {naam} is gemaakt uit offerte {Me._id}. Wil je het project openen?"), {"Bij de offerte blijven", "Project openen"})
            ' The quote is unlocked before either navigation, including reopening it.
            Await Me.OntgrendelAsync()
            If openen = 1 Then
                Me._diensten.Ga(New ProjectFicheView(Me._diensten, naam, Nothing))
            Else
                ' Staying rebuilds the quote view with the same back target.
                Me._diensten.GaMetTerug(AddressOf Me.CreateOfferteView, Me._terugNaar)
            End If
        Catch ex As Exception
            Me._melding.Text = Vt("Niet omgezet: ") & ex.Message
        End Try
    End Function

    Private Async Function BewaarAsync() As Task
        ' A disabled button also means a save is already running, so a second call returns
        ' without saving.
        If Me._offerte Is Nothing OrElse Me._bewaar Is Nothing OrElse Not Me._bewaar.IsEnabled Then Exit Function
        Me._bewaar.IsEnabled = False
        Dim opgeslagen = False
        Try
            ' Commit a cell edit that is still in progress (BeginEdit only enters
            ' edit mode; the value is written to the row on CommitEdit), otherwise
            ' the last edited value would be lost.
            Me._grid.CommitEdit()

            ' The status list sits in the 'Tag' of the ComboBox.
            Dim statussen = CType(Me._status.Tag, List(Of (Integer, String)))

            ' Koppel de wijzigingen aan de offerte.
            Me._offerte.Omschrijving = If(Me._omschrijving.Text, "")
            Me._offerte.ReferentieKlant = If(Me._ref.Text, "")
            ' If nothing is selected, SelectedIndex is -1. The first status in the list is
            ' used then.
            Dim statusNaar = statussen(Math.Max(0, Me._status.SelectedIndex)).Item1
            ' Statuscode naar naam.
            Dim toonStatus = Function(status As Integer)
                                 ' An unknown code gives the default tuple, so its name shows
                                 ' as empty in the memo.
                                 Return statussen.FirstOrDefault(
                                     Function(s) s.Item1 = status).Item2
                             End Function
            ' Alleen bij een gewijzigde status, naar het memo.
            Me._offerte.StatusMemo = If(Me._statusNaarMemo AndAlso statusNaar <> Me._offerte.StatusCode,
                $"{Date.Today.ToShortDateString()} ; {If(Me._diensten.Gebruiker?.Login, "")} ; {toonStatus(Me._offerte.StatusCode)} -> {toonStatus(statusNaar)}",
                "")
            ' StatusCode is overwritten only after the memo is built, because the memo needs
            ' the old code for its "old -> new" text.
            Me._offerte.StatusCode = statusNaar
            Me._offerte.GeldigTot = Me._geldig.SelectedDate
            Me._offerte.Opvolgen = Me._opvolgen.SelectedDate
            Me._offerte.Goedgekeurd = Me._goedgekeurd.IsChecked.GetValueOrDefault()
            ' De lijnen in de volgorde van de rijen.
            Me._offerte.Lijnen = Me._rijen.Select(Function(r) r.Lijn).ToList()

            Dim mislukt = Await Me._diensten.Offertes.BewaarAsync(Me._offerte)
            If mislukt <> "" Then
                ' On failure the edits stay in memory, so the resource lookup is rebuilt from
                ' the unsaved quote.
                Me._middelen = Me._offerte.Middelen.ToLookup(Function(m) m.CompositionId)
                Me._melding.Text = Vt("Niet bewaard: ") & mislukt
                Exit Function ' Bewaren mislukt: niet herladen, wijzigingen bewaren.
            End If

            ' Bewaard: de geselecteerde rij onthouden.
            Dim doelRij = Me._grid.SelectedIndex

            ' The flag is cleared right after the store succeeds, before the history and
            ' reload steps run.
            Me._gewijzigd = False
            opgeslagen = True

            ' De versie-historiek enkel bij een geslaagde save vastleggen.
            Await Versiegeschiedenis.VastleggenAsync(Me._diensten, "offerte", Me._id, "ERP")

            ' Na het bewaren herladen.
            Await LaadAsync(False)
            Me._melding.Text = VtF($"Bewaard om {Date.Now:HH:mm}.")
            ' The reload can change the row count, so the old selection is restored only when
            ' it is still in range.
            If doelRij >= 0 AndAlso doelRij < Me._rijen.Count Then
                Me._grid.SelectedIndex = doelRij
            End If
        Catch ex As Exception
            Me._melding.Text = If(opgeslagen, Vt("Bewaard, maar bijwerken mislukt: "), Vt("Niet bewaard: ")) & ex.Message
        Finally
            ' _offerte is not Nothing here, because the early exit comes before Try.
            If Me._bewaar IsNot Nothing Then
                ' De bewaarknop weer aanzetten.
                Me._bewaar.IsEnabled = Me._mag AndAlso Me._vergrendeld AndAlso Not Me._offerte.Vergrendeld
            End If
        End Try
    End Function

End Class
