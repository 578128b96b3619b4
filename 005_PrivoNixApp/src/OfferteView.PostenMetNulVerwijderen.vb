' Removes quote lines with quantity 0, and resources with quantity 0 inside elements that stay,
' after a single confirmation. Offerteacties.PostenMetNul picks both sets from the current rows
' and the quote's resources. The dialog summarises them, and the removal only starts on
' confirmation. Rows are then unhooked and dropped, resources removed, affected compositions
' marked changed and their element rows recalculated. Afterwards the state is recorded, the grid
' refreshed, the selection restored and a status message shown, without saving.
Imports System.Net.Mail
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Controls.Primitives
Imports Avalonia.Input
Imports Avalonia.Layout
Imports Avalonia.Media
Imports Avalonia.Threading
Imports PrivoNix.Elementen
Imports PrivoNix.Offertes
Imports PrivoNix.Products

Partial Public Class OfferteView
    Inherits UserControl

    ' ====================
    '   POSTEN MET NUL VERWIJDEREN
    ' ====================
    ' Posten met hoeveelheid 0, en middelen met hoeveelheid 0 in de elementen,
    ' worden na één bevestiging in één keer verwijderd.
    Private Async Function PostenMetNulVerwijderenAsync() As Task
        ' Does nothing when _magWeg is false or no quote is loaded.
        If Not _magWeg OrElse _offerte Is Nothing Then Return

        Dim resultaat = Offerteacties.PostenMetNul(_rijen.Select(Function(x) x.Lijn).ToList(), _offerte.Middelen)
        Dim posten = resultaat.Item1
        Dim middelen = resultaat.Item2

        If posten.Count = 0 AndAlso middelen.Count = 0 Then
            Await Dialoog.VraagAsync(Vanaf, "Niets te verwijderen",
                "Er zijn geen posten met hoeveelheid 0, en geen middelen met hoeveelheid 0 in de elementen.", "OK")
            Return
        End If

        Dim uitleg As New StackPanel With {.Spacing = 8}
        If posten.Count > 0 Then
            Dim aantalElementposten = posten.Where(Function(l) l.IsElement).Count()
            uitleg.Children.Add(Kaart.CreateTextBlock(VertaalFuncties.VtF($"{posten.Count} post{VerkoopTaal.PluralSuffix(posten.Count, "en")} met hoeveelheid 0") &
                If(aantalElementposten > 0, VertaalFuncties.VtF($", waarvan {aantalElementposten} element{VerkoopTaal.PluralSuffix(aantalElementposten, "en")} (met hun middelen)"), "") & ":", "FieldLabel"))
            Dim lijst As New StackPanel With {.Spacing = 1}
            ' Only the first 200 lines are listed, but the heading still shows the full count.
            For Each l In posten.Take(200)
                lijst.Children.Add(New TextBlock With {
                    .Text = $"{l.Positie}  {If(l.Code <> "", l.Code & " · ", "")}{l.Omschrijving.Replace(vbCr, " ").Replace(vbLf, " ")}",
                    .FontSize = 12, .TextTrimming = TextTrimming.CharacterEllipsis})
            Next
            uitleg.Children.Add(New ScrollViewer With {.Content = lijst, .MaxHeight = 240})
        End If
        If middelen.Count > 0 Then
            ' Counts distinct CompositionIds, so three resources spread over two elements read as
            ' "uit 2 elementen".
            Dim aantalElementen = middelen.Select(Function(m) m.CompositionId).Distinct().Count()
            uitleg.Children.Add(Kaart.CreateTextBlock(VertaalFuncties.VtF($"{middelen.Count} middel{VerkoopTaal.PluralSuffix(middelen.Count, "en")} met hoeveelheid 0 uit {aantalElementen} element{VerkoopTaal.PluralSuffix(aantalElementen, "en")} die blijven."), "FieldLabel"))
        End If
        Dim uitlegTekst = Kaart.CreateTextBlock("Titels, subtitels en tekstlijnen blijven. Ctrl+Z maakt het ongedaan; bewaard wordt pas als je bewaart.", "Muted")
        uitlegTekst.TextWrapping = TextWrapping.Wrap
        uitleg.Children.Add(uitlegTekst)

        ' Any result other than 1 stops here, so cancelling leaves everything unchanged.
        If Await Dialoog.ToonAsync(Vanaf, "Posten met hoeveelheid 0 verwijderen",
            uitleg, 600, "Annuleren", "Verwijderen") <> 1 Then Return

        ' Taken before any row is removed and passed to NaWijziging afterwards, together with the
        ' selected index.
        Dim hertekenen = VolgtNummering()
        Dim index = _grid.SelectedIndex
        Dim teVerwijderenPosten = posten.ToHashSet()

        ' ToList copies the matches first, so removing from _rijen does not disturb the loop.
        ' Unhooking RijGewijzigd stops removed rows from raising changes.
        For Each r As OfferteRij In _rijen.Where(Function(x) teVerwijderenPosten.Contains(x.Lijn)).ToList()
            RemoveHandler r.Gewijzigd, AddressOf RijGewijzigd
            _rijen.Remove(r)
        Next

        If middelen.Count > 0 Then
            Dim teVerwijderenMiddelen = middelen.ToHashSet()
            _offerte.Middelen.RemoveAll(Function(m) teVerwijderenMiddelen.Contains(m))
            Dim geraaktComposities = middelen.Select(Function(m) m.CompositionId).ToHashSet()
            For Each c In geraaktComposities : _offerte.GewijzigdeElementen.Add(c) : Next
            ' The lookup is rebuilt from the reduced list so that the element rows recalculated
            ' below see it without the removed resources.
            _middelen = _offerte.Middelen.ToLookup(Function(m) m.CompositionId)
            For Each r As OfferteRij In _rijen.Where(Function(x) x.Lijn.IsElement AndAlso geraaktComposities.Contains(x.Lijn.CompositionId))
                Reken(r.Lijn)
            Next
        End If

        ' Called once, after both kinds of removal.
        OnthoudStand()
        NaWijziging(hertekenen)
        ' Clamps the old index to the shorter list. For example, index 9 with 5 rows left selects
        ' 4.
        If _rijen.Count > 0 Then _grid.SelectedIndex = Math.Max(0, Math.Min(index, _rijen.Count - 1))
        ToonDetail()
        _melding.Text = VertaalFuncties.VtF($"{posten.Count} post{VerkoopTaal.PluralSuffix(posten.Count, "en")} met hoeveelheid 0 verwijderd") &
            If(middelen.Count > 0, VertaalFuncties.VtF($", en {middelen.Count} middel{VerkoopTaal.PluralSuffix(middelen.Count, "en")} met hoeveelheid 0"), "") &
            VertaalFuncties.Vt(". Ctrl+Z maakt het ongedaan. Niet bewaard.")
    End Function


End Class
