' Runs the search-and-replace flow of the quote view. The search text and checked field boxes
' drive a lookup over the quote lines and resources. If there are swap pairs, the library is also
' asked for replacement proposals. A saved conversion's fixed pairs take priority over those
' proposals. Every result becomes a choice row in the detail panel. Button, Enter key and
' conversion-combo handlers all go through `_zoekActie`, and deleting a conversion refreshes the
' combo from `_conversions`.
Imports Avalonia.Controls
Imports Avalonia.Input
Imports Avalonia.Interactivity
Imports PrivoNix.Contract
Imports PrivoNix.Offertes

Partial Public Class OfferteView
    Inherits UserControl
    Implements IHerkenbaar, ILaadbaar

#Region "Vervangen"

    Partial Friend NotInheritable Class OfferteHandlers

        ''' <summary>
        ''' Zoekt in de posten en middelen en toont per treffer een voorstel om te vervangen.
        ''' </summary>
        Friend Async Function RunSearchAsync() As Task
            Dim zoek = If(_searchInput.Text, "")
            zoek = zoek.Trim()
            ' An empty or whitespace-only search stops here, so the results list and detail panel
            ' keep what the previous search showed.
            If zoek = "" Then
                _summaryText.Text = "Typ eerst wat je zoekt, bv. Niko Original."
                Return
            End If
            Dim velden As VervangVelden = CType(0, VervangVelden)
            If _vinkArtikelnummer.IsChecked Then velden = velden Or VervangVelden.Post
            If _vinkOmschrijving.IsChecked Then velden = velden Or VervangVelden.Middel
            If _vinkLeverancier.IsChecked Then velden = velden Or VervangVelden.Categorie
            If _vinkGroep.IsChecked Then velden = velden Or VervangVelden.Leverancier
            If velden = 0 Then velden = VervangVelden.Post Or VervangVelden.Middel Or VervangVelden.Categorie Or VervangVelden.Leverancier
            Dim artikelen = Offertevervangen.Zoek(_offerLines, _owner._offerte.Middelen, _articleInfoByCode, zoek, velden)
            Dim wisselingen = Offertevervangen.Wissels(zoek, _vervangtekst.Text)
            Dim voorstellen = New Dictionary(Of String, VervangVoorstel)()
            Dim fout As String = Nothing
            ' The search button stays disabled while the library is queried, and the Finally block
            ' turns it back on even when the call throws.
            _zoekKnop.IsEnabled = False
            Try
                ' The library is only asked when the search and replacement text produce swap
                ' pairs and at least one found article has an Id above zero. Articles with Id zero
                ' or less never get a library proposal.
                If wisselingen.Count > 0 AndAlso artikelen.Any(Function(a) a.Id > 0) Then
                    _summaryText.Text = VertaalFuncties.VtF($"{artikelen.Count} artikels gevonden; voorstellen zoeken in de bibliotheek…")
                    voorstellen = Await _owner._diensten.Offertes.VervangVoorstellenAsync(artikelen.Where(Function(a) a.Id > 0).Select(Function(a) (a.Type, a.Id)).ToList(), wisselingen)
                End If
            Catch x As Exception
                fout = VertaalFuncties.Vt("Voorstellen zoeken lukte niet: ") & x.Message
                _summaryText.Text = fout
            Finally
                _zoekKnop.IsEnabled = True
            End Try
            ' Earlier choices and rows are cleared only after the await, so the old results stay
            ' visible during the library call.
            _zoekKeuzes.Clear()
            _detailPanel.Children.Clear()
            Dim vergelijker As ItemCapture = Nothing
            For Each v In artikelen
                ' Each article gets a fresh capture whose `Artikel` is set before the `Matches`
                ' delegate is built. `FirstOrDefault` therefore tests the selected conversion's
                ' pairs against this article only.
                vergelijker = New ItemCapture(vergelijker)
                Dim keuze As New VervangKeuze With {.Artikel = v}
                vergelijker.Artikel = v
                Dim vasteOmzetting = _conversion?.Paren.FirstOrDefault(New Func(Of OmzettingPaar, Boolean)(AddressOf vergelijker.Matches))
                ' A fixed pair with a target Id above zero beats the library proposal and gets
                ' score 0. Without a selected conversion, `vasteOmzetting` is Nothing and the
                ' library proposal keyed by `Sleutel` is used, if there is one.
                If vasteOmzetting IsNot Nothing AndAlso vasteOmzetting.NaarId > 0 Then
                    keuze.Naar = New VervangVoorstel With {.Type = vasteOmzetting.NaarType, .Id = vasteOmzetting.NaarId, .Code = vasteOmzetting.NaarCode, .Omschrijving = vasteOmzetting.NaarOmschrijving, .Score = 0}
                Else
                    Dim aanbod As VervangVoorstel = Nothing
                    If voorstellen.TryGetValue(v.Sleutel, aanbod) Then keuze.Naar = aanbod
                End If
                _zoekKeuzes.Add(keuze)
                _detailPanel.Children.Add(_bouwRij.Invoke(keuze))
            Next
            If artikelen.Count = 0 Then
                _summaryText.Text = VertaalFuncties.VtF($"Niets gevonden met ""{zoek}"" in de posten en de middelen.")
            Else
                ' This counts both fixed and library replacements. For example, 3 articles with 2
                ' filled choices give a summary of 3 found, 2 with a replacement.
                Dim vasteVoorstellen = _zoekKeuzes.Where(Function(k) k.Naar IsNot Nothing).Count()
                _summaryText.Text = VertaalFuncties.VtF($"{artikelen.Count} artikel{VerkoopTaal.PluralSuffix(artikelen.Count, "s")} gevonden, {vasteVoorstellen} met een vervanger. Kijk elk paar na: vink uit wat niet moet, of zoek een ander artikel.")
                If fout IsNot Nothing Then _summaryText.Text &= " " & fout
            End If
            If If(_omzettingNaam.Text, "").Trim() = "" Then
                ' Nog geen naam bedacht: val terug op zoek en vervang.
                If If(_vervangtekst.Text, "").Trim() <> "" Then _omzettingNaam.Text = $"{zoek} → {_vervangtekst.Text.Trim()}"
            End If
        End Function

        Friend Async Sub OnButtonClick(s As Object, e As RoutedEventArgs)
            Await _zoekActie.Invoke()
        End Sub

        Friend Async Sub OnZoektekstKeyDown(s As Object, e As KeyEventArgs)
            If e.Key = Key.Enter Then
                ' Marking Enter as handled keeps the key from being processed further after it
                ' starts the search.
                e.Handled = True
                Await _zoekActie.Invoke()
            End If
        End Sub

        Friend Async Sub OnVervangtekstKeyDown(s As Object, e As KeyEventArgs)
            If e.Key = Key.Enter Then
                e.Handled = True
                Await _zoekActie.Invoke()
            End If
        End Sub

        Friend Async Sub OnSelectionChanged(s As Object, e As SelectionChangedEventArgs)
            Dim gekozen = TryCast(_conversionCombo.SelectedItem, Omzetting)
            If gekozen Is Nothing Then Return
            ' Setting `_conversion` before rerunning the search makes its fixed pairs override
            ' library proposals for the new results.
            _conversion = gekozen
            _searchInput.Text = gekozen.Zoek
            _vervangtekst.Text = gekozen.Vervang
            _omzettingNaam.Text = gekozen.Naam
            Await _zoekActie.Invoke()
        End Sub

        Friend Async Sub OnDeleteClick(s As Object, e As RoutedEventArgs)
            Dim gekozen = TryCast(_conversionCombo.SelectedItem, Omzetting)
            If gekozen Is Nothing Then
                _summaryText.Text = "Kies eerst de omzetting die weg mag."
                Return
            End If
            Dim antwoord = Await Dialoog.VraagAsync(_owner.Vanaf, "Omzetting verwijderen?", VertaalFuncties.VtF($"""{gekozen.Naam}"" verwijderen? Offertes waarin ze gebruikt werd, blijven zoals ze zijn."), New String() {"Annuleren", "Verwijderen"})
            ' Answer index 1 is "Verwijderen"; any other answer cancels.
            If antwoord <> 1 Then Return
            Try
                Await _owner._diensten.Offertes.VerwijderOmzettingAsync(gekozen.Id)
                ' The conversion is removed from the local list only after the service call
                ' succeeds, so a failure leaves the combo unchanged.
                _conversions.Remove(gekozen)
                _conversion = Nothing
                ' Setting `ItemsSource` to Nothing and back makes the combo rebuild its items from
                ' `_conversions` without the removed entry.
                _conversionCombo.ItemsSource = Nothing
                _conversionCombo.ItemsSource = _conversions
                _summaryText.Text = VertaalFuncties.VtF($"Omzetting ""{gekozen.Naam}"" verwijderd.")
            Catch x As Exception
                _summaryText.Text = VertaalFuncties.Vt("Verwijderen lukte niet: ") & x.Message
            End Try
        End Sub

    End Class

    Partial Friend NotInheritable Class ItemCapture

        ''' <summary>
        ''' Each capture starts with the previous capture's article, or with none for the first one.
        ''' </summary>
        Public Sub New(vorige As ItemCapture)
            If vorige IsNot Nothing Then
                Artikel = vorige.Artikel
            End If
        End Sub
    End Class

#End Region

End Class
