' Manages the line grid of a sales document: the user's own column layout ("Mijn weergave") and
' lazily fetched supplier and group info for article lines. LaadLijnweergaveAsync loads the VAT
' choices, the phase names and the stored layout into _weergave, and switches to that layout if it
' is marked as always used. KolommenKiezenAsync lets the user pick columns, rewrites
' _weergave.Kolommen, rebuilds the grid and saves. VulLijnInfoAsync runs only while the own layout
' is active, and the _infoBezig flag stops two fetches from overlapping.
Imports System.Text.Json
Imports Avalonia
Imports Avalonia.Collections
Imports Avalonia.Controls
Imports Avalonia.Controls.Primitives
Imports Avalonia.Input
Imports Avalonia.Interactivity
Imports Avalonia.Layout
Imports Avalonia.Media
Imports Avalonia.Threading
Imports PrivoNix.Documenten
Imports PrivoNix.Relaties

Partial Public Class VerkoopdocumentView
    Inherits UserControl
    Implements IHerkenbaar

    ' ---------------------------------------------------------------------
    ' Lijnweergave
    ' ---------------------------------------------------------------------

#Region "Lijnweergave"

    Private Async Function LaadLijnweergaveAsync() As Task
        ' Btw-types: alleen de positieve waarden bieden zinvolle keuzes bij
        ' de lijnen.
        Try
            Dim keuzelijsten As RelatieKeuzelijsten = Await _diensten.Relaties.KeuzelijstenAsync
            _btwTypen = New List(Of Keuze)
            ' Choices with Waarde 0 or below are dropped. If the call fails, the empty catch
            ' leaves the lines with whatever VAT list they already had.
            _btwTypen.AddRange(keuzelijsten.BtwTypes.Where(Function(z) z.Waarde > 0))
        Catch
        End Try
        ' De fasenamen van de lijnen, in de taal van de gebruiker.
        Try
            ' The choices are cached in _lijnKeuzes, so they are fetched only once. Item3 is used
            ' in French, Item2 otherwise. A duplicate phase key makes ToDictionary throw, which
            ' the empty catch swallows.
            If _lijnKeuzes Is Nothing Then _lijnKeuzes = Await _diensten.Artikelen.LijnKeuzesAsync
            LijnRij.Fasenamen = _lijnKeuzes.Fasen.ToDictionary(Function(f) f.Item1, Function(f) If(Vertaling.IsFrans, f.Item3, f.Item2))
        Catch
        End Try
        Try
            ' Any failure in fetching or reading the stored value falls back to a default
            ' Lijnweergave.
            _weergave = Lees(Await _diensten.Bedrijfsinstellingen.ErpWaardeAsync(WeergaveSleutel))
        Catch
            _weergave = New Lijnweergave
        End Try
        If _weergave.AltijdMijn Then
            _mijnWeergave = True
            BouwKolommen()
        End If
    End Function

    Private Async Function KolommenKiezenAsync() As Task
        Dim huidige As List(Of String) = MijnSleutels()
        Dim vakjes As New List(Of (sleutel As String, cb As CheckBox))
        Dim panel As New StackPanel With {.Spacing = 4}
        Dim hulp As TextBlock = Kaart.CreateTextBlock(Vt("Vink aan wat je wil zien. Verplaatsen en breder maken doe je daarna in de tabel zelf: sleep de kolomkop, of trek aan de rand."), {"Muted"})
        hulp.TextWrapping = TextWrapping.Wrap
        hulp.Margin = New Thickness(0, 0, 0, 8)
        panel.Children.Add(hulp)
        For Each sleutel As String In BeschikbareSleutels()
            Dim verplicht As Boolean = VerplichteSleutels.Contains(sleutel)
            ' Mandatory columns are disabled, so the user cannot untick them. Their checked state
            ' still follows the current layout.
            Dim cb As New CheckBox With {.Content = Vt(KolomTitel(sleutel)) & If(verplicht, Vt(" (altijd)"), ""), .IsChecked = huidige.Contains(sleutel), .IsEnabled = Not verplicht}
            vakjes.Add((sleutel, cb)) : panel.Children.Add(cb)
        Next
        ' The dialog returns the index of the clicked button. Anything other than 1 ("Toepassen")
        ' leaves the layout unchanged.
        If Await Dialoog.ToonAsync(Me, Vt("Kolommen van Mijn weergave"), panel, 440, {Vt("Annuleren"), Vt("Toepassen")}) <> 1 Then Return
        Dim gekozen As List(Of String) = vakjes.Where(Function(v) v.cb.IsChecked.GetValueOrDefault()).Select(Function(v) v.sleutel).ToList
        ' Widths are copied before Clear, so kept columns keep their width. Newly added columns
        ' get 0 from GetValueOrDefault.
        Dim breedtes As Dictionary(Of String, Integer) = _weergave.Kolommen.ToDictionary(Function(k) k.Item1, Function(k) k.Item2)
        _weergave.Kolommen.Clear()
        ' Bestaande kolommen houden hun plaats; nieuw aangevinkte komen achteraan.
        For Each sleutel As String In huidige.Where(Function(s) gekozen.Contains(s)).Concat(gekozen.Where(Function(s) Not huidige.Contains(s)))
            _weergave.Kolommen.Add((sleutel, breedtes.GetValueOrDefault(sleutel)))
        Next
        _mijnWeergave = True
        BouwKolommen()
        BewaarWeergaveStraks()
    End Function

#End Region


    ' ---------------------------------------------------------------------
    ' Lijninfo
    ' ---------------------------------------------------------------------

#Region "Lijninfo"

    Private Async Function VulLijnInfoAsync() As Task
        If _diensten Is Nothing OrElse _infoBezig OrElse Not _mijnWeergave Then Return
        ' Nothing is fetched unless a supplier or group column is actually shown.
        If Not _kolomSleutel.Values.Any(Function(s) s = "leverancier" OrElse s = "groep") Then Return
        ' Only lines not fetched yet, with an article id and ArtikelType 1, are requested.
        Dim teHalen As List(Of LijnRij) = _lijnen.Where(Function(r) Not r.InfoOpgehaald AndAlso r.Lijn.ArtikelId > 0 AndAlso r.Lijn.ArtikelType = 1).ToList
        If teHalen.Count = 0 Then Return
        _infoBezig = True
        Try
            Dim info As Dictionary(Of Integer, (leverancier As String, groep As String)) = Await _diensten.Artikelen.LijnInfoAsync(teHalen.Select(Function(r) r.Lijn.ArtikelId))
            For Each r In teHalen
                ' A row is marked as fetched even when the result has no entry for it, so it is
                ' not requested again. If the call itself throws, no row is marked and all of them
                ' are retried on the next call.
                r.InfoOpgehaald = True
                Dim i As (leverancier As String, groep As String) = Nothing
                If info.TryGetValue(r.Lijn.ArtikelId, i) Then r.Leverancier = i.leverancier : r.Artikelgroep = i.groep
            Next
        Catch
        Finally
            ' The flag is reset in Finally, so a failed fetch does not block later calls.
            _infoBezig = False
        End Try
    End Function

#End Region

End Class
