' Links a quote line to a chosen candidate article without saving, refreshes that line and the
' view, and reports the result in the message label. A separate loader reads the company settings
' and sets whether status goes to memo.
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Controls.Primitives
Imports Avalonia.Input
Imports Avalonia.Layout
Imports Avalonia.Media
Imports PrivoNix.Afdrukken
Imports PrivoNix.Beheer
Imports PrivoNix.Beheer.Gebruikers
Imports PrivoNix.Data
Imports PrivoNix.Offertes

Partial Public Class OfferteView
    Inherits UserControl

#Region "Leden : onderbouwing"

    Private Async Function OnderbouwAsync(r As OfferteRij, k As ElementKandidaat) As Task
        ' Bewaar de post niet eerst; de gebruiker ziet het resultaat voor hij het
        ' zelf bewaart.
        Dim lijn = r.Lijn
        Try
            Dim nieuw = Await Me.KoppelAanArtikelAsync(lijn, k.Type, k.Id, False)
            ' A Nothing result stops here, before any refresh or change flag.
            If nieuw Is Nothing Then
                _melding.Text = "Dit artikel bestaat niet (meer)."
                Return
            End If
            Dim artikel = nieuw.Lijn
            Await Me.ActualiseerAsync(New List(Of OfferteLijn) From {lijn})
            ' Marks unsaved changes, matching the "Niet bewaard." message.
            _gewijzigd = True
            r.Meld(Nothing)
            Me.Herteken()
            Me.ToonDetail()
            _melding.Text = VtF($"Post {lijn.Positie} onderbouwd met {Vt(k.TypeNaam).ToLowerInvariant()} {artikel.Code} ({nieuw.Uitleg}). Niet bewaard.")
        Catch ex As Exception
            ' Errors from linking or refreshing end up here; the change flag stays unset if the
            ' error comes first.
            _melding.Text = Vt("Onderbouwen lukte niet: ") & ex.Message
        End Try
    End Function

#End Region

    Private Async Function LaadBedrijfsoptiesAsync() As Task
        Try
            Dim instellingen = Await _diensten.Bedrijfsinstellingen.LeesAsync()
            Dim t As String = Nothing
            ' True only when the key exists and equals exactly "1"; otherwise False.
            _statusNaarMemo = instellingen.TryGetValue("Bedrijf:fl_estimate_statetomemo", t) AndAlso t = "1"
        Catch
            ' A failed read falls back to False instead of propagating.
            _statusNaarMemo = False
        End Try
    End Function

End Class
