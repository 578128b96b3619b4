' Shows a two-column screen where a list on the left selects a document type, or the article
' labels, and the right side shows the editor for that choice. The constructor builds one list row
' per entry and remembers each row's status text block in _items. ToestandenAsync later fills
' those status lines. Changing the selection makes Toon replace the right-hand content, and saving
' in a lay-out panel triggers a fresh status pass.
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Layout
Imports Avalonia.Media
Imports Avalonia.Threading
Imports PrivoNix.Afdrukken

''' <summary>
''' De lay-outs per documentsoort: links kies je een documentsoort (of de etiketten
''' van artikels), rechts staat het lay-out-paneel van die soort. Per soort toont de
''' lijst of de eigen lay-out of de Crystal-lay-out gebruikt wordt, en hoeveel
''' bedrijven een eigen lay-out hebben.
''' </summary>
Public Class LayoutsView
    Inherits UserControl

    Private ReadOnly _diensten As Diensten
    Private ReadOnly _lijst As New ListBox With {.SelectionMode = SelectionMode.Single, .MinWidth = 230}
    Private ReadOnly _inhoud As New ContentControl
    ''' <summary>
    ''' Each entry keeps its key, display name and the very TextBlock placed in its list row, so
    ''' writing to Toestand updates the visible row directly.
    ''' </summary>
    Private ReadOnly _items As New List(Of (Sleutel As String, Naam As String, Toestand As TextBlock))

    ''' <summary>De sleutel van het extra "onderwerp" in de lijst: de lay-out van de etiketten van artikels.</summary>
    Public Const EtikettenSleutel As String = "etiketten"

    Public Sub New(diensten As Diensten, Optional start As String = "")
        _diensten = diensten
        'Kop
        Dim kop As New StackPanel With {.Spacing = 4, .Margin = New Thickness(0, 0, 0, 12)}
        kop.Children.Add(Kaart.CreateTextBlock("Lay-outs", "PageTitle"))
        Dim uitleg = Kaart.CreateTextBlock("Stel zelf samen hoe je documenten en etiketten eruitzien. Per " &
            "documentsoort kies je of de ERP afdrukt met de eigen lay-out of (zoals nu) met de " &
            "Crystal-lay-out van TALTENIX.", "PageSubtitle")
        uitleg.TextWrapping = TextWrapping.Wrap
        kop.Children.Add(uitleg)

        'De lijst: alle documentsoorten, en daaronder de etiketten van artikels.
        For Each soort In Layoutsoorten.Alle
            _items.Add((soort.Sleutel, soort.Naam, Kaart.CreateTextBlock("…", "Muted")))
        Next
        ' The labels entry is appended last with a fixed description; ToestandenAsync skips it, so
        ' this text is never overwritten.
        _items.Add((EtikettenSleutel, "Etiketten van artikels", Kaart.CreateTextBlock("Rekken, magazijn, labelprinter", "Muted")))
        Dim regels As New List(Of Control)
        For Each i In _items
            ' The key is stored in Tag so Toon can recover which entry a selected row stands for.
            Dim regel As New StackPanel With {.Spacing = 1, .Margin = New Thickness(2, 4, 2, 4), .Tag = i.Sleutel}
            regel.Children.Add(New TextBlock With {.Text = i.Naam, .FontWeight = FontWeight.SemiBold})
            regel.Children.Add(i.Toestand)
            regels.Add(regel)
        Next
        _lijst.ItemsSource = regels
        ' The handler is attached before SelectedIndex is set below, so the initial selection
        ' already opens a panel.
        AddHandler _lijst.SelectionChanged, Sub(s, e) Toon()

        Dim raster As New Grid With {.ColumnDefinitions = New ColumnDefinitions("250,16,*"),
                                     .RowDefinitions = New RowDefinitions("Auto,*")}
        Grid.SetColumnSpan(kop, 3)
        raster.Children.Add(kop)
        Grid.SetRow(_lijst, 1)
        raster.Children.Add(_lijst)
        Grid.SetRow(_inhoud, 1)
        Grid.SetColumn(_inhoud, 2)
        raster.Children.Add(_inhoud)
        Content = raster
        ' An unknown or empty start key gives -1, which falls back to the first entry.
        Dim index = _items.FindIndex(Function(x) x.Sleutel = start)
        _lijst.SelectedIndex = If(index < 0, 0, index)
        ' Posted to the UI thread so the status lines fill after construction instead of blocking
        ' it.
        Dispatcher.UIThread.Post(Async Sub() Await ToestandenAsync())
    End Sub

    ''' <summary>Vult de toestand per documentsoort (eigen·Crystal) — opnieuw aanroepbaar na een wijziging.</summary>
    Public Async Function ToestandenAsync() As Task
        For Each i In _items
            If i.Sleutel = EtikettenSleutel Then Continue For
            Try
                Dim huisstijl = Await _diensten.Huisstijlen.LeesAsync(i.Sleutel)
                ' Counts per-company entries whose Motor is non-empty; a missing PerBedrijf list
                ' counts as zero.
                Dim eigenBedrijven = If(huisstijl.PerBedrijf, New List(Of LayoutBedrijf)()).Where(
                    Function(b) b.Motor <> "").Count()
                Dim perBedrijf = Await _diensten.Huisstijlen.EigenBedrijvenAsync(i.Sleutel)
                ' Example: own lay-out in use and three companies returned by EigenBedrijvenAsync
                ' gives "Eigen lay-out · 3 bedrijven met eigen lay-out". With none returned but
                ' eigenBedrijven above zero, the suffix is " · per bedrijf anders".
                Dim som = String.Concat(If(huisstijl.Gebruiken, VertaalFuncties.Vt("Eigen lay-out"), "Crystal (TALTENIX)"),
                    If(perBedrijf.Count > 0, If(perBedrijf.Count = 1, VertaalFuncties.Vt(" · 1 bedrijf met eigen lay-out"), VertaalFuncties.VtF($" · {perBedrijf.Count} bedrijven met eigen lay-out")),
                    If(eigenBedrijven > 0, VertaalFuncties.Vt(" · per bedrijf anders"), "")))
                i.Toestand.Text = som
            Catch
                ' A failure blanks only this row's status and the loop continues with the next
                ' type.
                i.Toestand.Text = ""
            End Try
        Next
    End Function

    Private Sub Toon()
        Dim regel = TryCast(_lijst.SelectedItem, StackPanel)
        If regel Is Nothing Then Return
        Dim sleutel = CStr(regel.Tag)
        If sleutel = EtikettenSleutel Then
            _inhoud.Content = New EtiketOntwerper(_diensten)
            Return
        End If
        ' A fresh panel is built on every selection; its Bewaard event refreshes all status lines.
        Dim paneel As New LayoutPaneel(_diensten, sleutel)
        AddHandler paneel.Bewaard, Async Sub(s, e) Await ToestandenAsync()
        _inhoud.Content = paneel
    End Sub

End Class
