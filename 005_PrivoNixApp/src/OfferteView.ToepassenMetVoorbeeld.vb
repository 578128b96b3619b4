' Previews a bulk edit of quote rows, asks for confirmation and then applies it to the real rows.
' The preview runs the edit on clones and recalculates them, keeping each element's adjusted
' resources in a dictionary keyed by row. The apply pass reuses those entries and rebuilds the
' `_middelen` lookup after each replacement. Afterwards the state is remembered and the detail
' view is redrawn.
Imports Avalonia.Controls
Imports Avalonia.Media
Imports PrivoNix.Offertes

Partial Public Class OfferteView
    Inherits UserControl

    ''' <summary>Toont een voorbeeld (oud → nieuw) en past na bevestiging toe. Het voorbeeld wordt
    ''' berekend op een <em>kloon</em> van elke lijn, waarop <c>zet</c> wordt toegepast. Is de lijn een
    ''' element, dan mag <c>middelenAanpassen</c> daarbovenop ook de middelen aanpassen.
    ''' <c>extraUitleg</c> wordt onder het voorbeeld getoond en kan een waarschuwing bevatten. Tijdens
    ''' het toepassen staat <c>_zelfdeBezig</c> aan.</summary>
    Private Async Function ToepassenMetVoorbeeldAsync(titel As String, rijen As List(Of OfferteRij), zet As Action(Of Offertes.OfferteLijn), Optional middelenAanpassen As Action(Of Offertes.OfferteLijn, List(Of Offertes.ElementMiddel)) = Nothing, Optional extraUitleg As String = "") As Task(Of Boolean)
        ' An empty selection only sets a message and returns False, without opening a dialog.
        If rijen.Count = 0 Then
            _melding.Text = "Er zijn geen posten om aan te passen (vergrendelde posten blijven zoals ze zijn)."
            Return False
        End If
        ' Each total is weighted by its Titelfactor, so a line totalling 100 with factor 2 adds
        ' 200.
        Dim somOud = rijen.Sum(Function(rw) rw.Lijn.Totaal * rw.Titelfactor)
        Dim somNieuw As Double = 0 : Dim middelen As New Dictionary(Of OfferteRij, List(Of Offertes.ElementMiddel))
        For Each rw In rijen
            Dim nieuw = Kloon(rw.Lijn)
            zet(nieuw)
            If nieuw.IsElement Then
                ' The resources are copied with KloonMiddel, so the preview leaves the shared
                ' lookup untouched.
                Dim m = _middelen(nieuw.CompositionId).Select(Function(x) KloonMiddel(x)).ToList()
                If middelenAanpassen IsNot Nothing Then middelenAanpassen(nieuw, m)
                ' An element with no resources is not recalculated and keeps the totals that `zet`
                ' produced.
                If m.Count > 0 Then Offerteberekening.HerrekenElement(nieuw, m)
                ' The list is always stored, but it is written back only when `middelenAanpassen`
                ' was given.
                middelen(rw) = m
            Else
                Offerteberekening.BerekenPost(nieuw)
            End If
            somNieuw += nieuw.Totaal * rw.Titelfactor
        Next
        Dim vb As New StackPanel With {.Spacing = 6}
        vb.Children.Add(Kaart.CreateTextBlock(VertaalFuncties.VtF($"{rijen.Count} {If(rijen.Count = 1, VertaalFuncties.Vt("post"), VertaalFuncties.Vt("posten"))}: samen {Fmt.Euro(somOud)} → {Fmt.Euro(somNieuw)} ({If(somNieuw >= somOud, "+", "")}{Fmt.Euro(somNieuw - somOud)})."), "FieldLabel"))
        If extraUitleg <> "" Then
            Dim uitleg = Kaart.CreateTextBlock(extraUitleg, "Muted") : uitleg.TextWrapping = TextWrapping.Wrap : vb.Children.Add(uitleg)
        End If
        vb.Children.Add(Kaart.CreateTextBlock("Vergrendelde posten blijven zoals ze zijn. Niets wordt bewaard tot je zelf bewaart.", "Muted"))
        ' Only result 1 continues; any other result returns False before any row changes.
        If Await Dialoog.ToonAsync(Me.Vanaf, titel, vb, 560, "Annuleren", "Toepassen") <> 1 Then Return False
        _zelfdeBezig = True
        Try
            For Each rw In rijen
                If rw.Lijn.IsElement AndAlso middelenAanpassen IsNot Nothing Then
                    Dim compositionId = rw.Lijn.CompositionId
                    ' The composition's resources are replaced as a whole by the previewed list.
                    _offerte.Middelen.RemoveAll(Function(m) m.CompositionId = compositionId)
                    _offerte.Middelen.AddRange(middelen(rw))
                    _offerte.GewijzigdeElementen.Add(compositionId)
                    ' Rebuilding the lookup lets later rows read the replaced resources.
                    _middelen = _offerte.Middelen.ToLookup(Function(m) m.CompositionId)
                End If
                ' `zet` runs again on the real row, and the preview clone is discarded.
                rw.ZetComponent(zet)
            Next
        Finally
            _zelfdeBezig = False
        End Try
        OnthoudStand() : ToonDetail()
        ' The totals shown are the preview sums; they are not recalculated after applying.
        _melding.Text = VertaalFuncties.VtF($"{VertaalFuncties.Vt(titel)}: {rijen.Count} posten aangepast ({Fmt.Euro(somOud)} → {Fmt.Euro(somNieuw)}). Niet bewaard.")
        Return True
    End Function

End Class
