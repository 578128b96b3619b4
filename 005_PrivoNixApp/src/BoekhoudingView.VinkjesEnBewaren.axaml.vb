' Lets the user mark or unmark invoices as posted from the comparison grid, shows the action log
' for the chosen company, and saves the current link's package settings. Both marking handlers
' keep only the selected rows whose state fits the action, ask for confirmation, send the rows'
' document keys to the accounting service and then rerun the comparison so the grid shows the new
' state. Saving reads each package field from its input control, keeps secrets apart, then reloads
' the links and restores the company selection.
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Controls.ApplicationLifetimes
Imports Avalonia.Controls.Primitives
Imports Avalonia.Layout
Imports Avalonia.Interactivity
Imports Avalonia.Media
Imports PrivoNix
Imports PrivoNix.Api
Imports PrivoNix.Boekhouding
Imports Avalonia.Threading

Partial Public Class BoekhoudingView
    Inherits UserControl

#Region "Overzicht: iets bewaren"

    Private Async Function VinkjeZettenAsync() As Task
        ' Only rows that are in TALTENIX and in the package but not yet posted qualify; other
        ' selected rows are silently ignored.
        Dim gekozen = _cGrid.SelectedItems.OfType(Of VergelijkRij) _
            .Where(Function(r) r.InTaltenix AndAlso r.InPakket AndAlso Not r.Doorgeboekt).ToList
        If gekozen.Count = 0 Then
            _cMelding.Text = VtF($"Kies eerst de rijen met '{Vt("Niet aangevinkt")}' (Ctrl of Shift voor meer rijen).")
            Exit Function
        End If

        ' The dialog returns the index of the pressed button; only index 1, the confirm button,
        ' goes on, and any other result exits.
        If Not Await Dialoog.VraagAsync(Me, "Vinkje doorgeboekt zetten",
            If(gekozen.Count = 1,
               VtF($"1 factuur in TALTENIX aanvinken als doorgeboekt? Ze staan al in {Pakket?.Naam} en vertrekken dan niet nog eens."),
               VtF($"{gekozen.Count} facturen in TALTENIX aanvinken als doorgeboekt? Ze staan al in {Pakket?.Naam} en vertrekken dan niet nog eens.")),
            {"Annuleren", "Aanvinken"}) = 1 Then Exit Function

        Try
            Await _diensten.Boekhouding.DoorgeboektAsync(
                gekozen.Select(Function(r) New Documentsleutel(r.Nummer, r.Soort)).ToList)
            ' The grid is refreshed only on success; on failure the message is shown and the grid
            ' stays as it was.
            Await VergelijkAsync()
        Catch ex As Exception
            _cMelding.Text = Vt("Lukte niet: ") & ex.Message
        End Try
    End Function

    Private Async Function VinkjeWegAsync() As Task
        Dim gekozen = _cGrid.SelectedItems.OfType(Of VergelijkRij) _
            .Where(Function(r) r.InTaltenix AndAlso Not r.InPakket AndAlso r.Doorgeboekt).ToList
        If gekozen.Count = 0 Then
            _cMelding.Text = VtF($"Kies eerst de rijen met '{Vt("Niet in pakket")}' (Ctrl of Shift voor meer rijen).")
            Exit Function
        End If

        If Not Await Dialoog.VraagAsync(Me, "Vinkje doorgeboekt weg",
            If(gekozen.Count = 1,
               Vt("1 factuur weer op 'nog niet doorgeboekt' zetten? Daarna boek je ze " &
               "opnieuw door in het tabblad Verkoop. "),
               VtF($"{gekozen.Count} facturen weer op 'nog niet doorgeboekt' zetten? Daarna boek je ze opnieuw door in het tabblad Verkoop. ")) &
            VtF($"Kijk eerst in {Pakket?.Naam} na dat ze er echt niet in staan (bv. onder een ander nummer)."),
            {"Annuleren", "Vinkje weg"}) = 1 Then Exit Function

        Try
            Await _diensten.Boekhouding.NietDoorgeboektAsync(
                gekozen.Select(Function(r) New Documentsleutel(r.Nummer, r.Soort)).ToList)
            Await VergelijkAsync()
        Catch ex As Exception
            _cMelding.Text = Vt("Lukte niet: ") & ex.Message
        End Try
    End Function

#End Region

#Region "Logboek"

    Private Async Function LaadLogboekAsync() As Task
        Dim k = Koppeling
        If k Is Nothing Then Exit Function

        Try
            ' Asks for at most 500 entries.
            Dim logboek = Await _diensten.Boekhouding.LogboekAsync(k.Bedrijf, 500)
            _lGrid.ItemsSource = logboek
            _lMelding.Text = If(logboek.Count = 0, "Nog niets gebeurd.",
                VtF($"De laatste {logboek.Count} acties. Dubbelklik op een regel om te zien wat er gestuurd werd."))
        Catch ex As Exception
            _lMelding.Text = Vt("Het logboek laden lukte niet: ") & ex.Message
        End Try
    End Function

    Private Async Function BewaarAsync() As Task
        Dim k = Koppeling
        If k Is Nothing Then Exit Function

        Dim pakket = TryCast(_iPakket.SelectedItem, PakketBeschrijving)
        ' With no package chosen, Pakket becomes Nothing and the field loop below is skipped.
        k.Pakket = If(pakket Is Nothing, Nothing, pakket.Soort)
        ' An indeterminate checkbox counts as test mode.
        k.Proef = _iProef.IsChecked.GetValueOrDefault(True)

        ' Secrets go into a separate case-insensitive map and are never written into k.Waarden.
        Dim geheimen As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        If pakket IsNot Nothing Then
            For Each v In pakket.Velden
                Dim w As Control = Nothing
                ' A field with no input control is skipped, so its stored value stays as it was.
                If Not _iInvoer.TryGetValue(v.Sleutel, w) Then Continue For
                If v.JaNee Then
                    ' An unchecked or indeterminate box gives "0", and so does a control that is
                    ' not a CheckBox.
                    k.Waarden(v.Sleutel) = If(TryCast(w, CheckBox)?.IsChecked.GetValueOrDefault, "1", "0")
                ElseIf v.Geheim Then
                    Dim t = If(TryCast(w, TextBox)?.Text, "")
                    If t <> "" Then geheimen(v.Sleutel) = t ' leeg laten = wat er al staat
                Else
                    k.Waarden(v.Sleutel) = If(TryCast(w, TextBox)?.Text, "").Trim
                End If
            Next
        End If

        Try
            Await _diensten.Boekhouding.BewaarKoppelingAsync(k, geheimen)
            _iMelding.Text = "Bewaard."
            ' LaadAsync rebuilds _koppelingen, so the company is kept first and used to select its
            ' link again; BedrijfGekozen then refreshes the view for that link.
            Dim behoud = k.Bedrijf
            Await LaadAsync()
            _bedrijf.SelectedItem = _koppelingen.FirstOrDefault(Function(x) x.Bedrijf = behoud)
            BedrijfGekozen()
            ' naar de laatste tab
            _tabs.SelectedIndex = _tabs.Items.Count - 1
        Catch ex As Exception
            _iMelding.Text = Vt("Bewaren lukte niet: ") & ex.Message
        End Try
    End Function

#End Region

End Class
