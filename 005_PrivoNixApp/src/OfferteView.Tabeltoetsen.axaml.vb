' Wires keyboard shortcuts on the offer grid to row actions, handles what happens after a row
' edit, clears the "Diversen" extra cost in bulk, and builds the panel that links a row to another
' article or element. Each shortcut only acts when the matching `_mag…` permission flag allows it.
' After an edit, `NaWijziging` reads the tri-state `_hernummeren` to decide whether to renumber,
' keep the custom numbering, or ask the user once. The article panel pairs a `ZoekVak` search with
' an `ArticleChoiceHandler` that receives the chosen candidate.
Imports System.Threading
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Input
Imports Avalonia.Interactivity
Imports Avalonia.Media
Imports Avalonia.Threading
Imports PrivoNix.Beheer
Imports PrivoNix.Offertes

Partial Public Class OfferteView
    Inherits UserControl

    Private Sub KoppelTabeltoetsen()
        ' Guard so repeated calls don't attach the handlers twice, which would run every shortcut
        ' twice per key press.
        If _tabeltoetsenGekoppeld Then Return
        _tabeltoetsenGekoppeld = True
        ' `Handled` is set before each `Await` because the routing system resumes after the first
        ' await, and a later flag would come too late to stop other handlers.
        AddHandler _grid.KeyDown, Async Sub(s As Object, e As KeyEventArgs)
                                      ' Keys typed into an editor inside a cell belong to that
                                      ' editor, so Delete or Ctrl+C there keep their normal text
                                      ' behaviour.
                                      If TypeOf e.Source Is TextBox OrElse TypeOf e.Source Is ComboBox Then Return

                                      ' `Nothing` for the enum is no modifiers, so Shift+Delete or
                                      ' Ctrl+Delete do not delete rows.
                                      If e.Key = Key.Delete AndAlso e.KeyModifiers = Nothing Then
                                          e.Handled = True
                                          If _magWeg Then Await VerwijderAsync()
                                      ElseIf e.KeyModifiers.HasFlag(KeyModifiers.Control) AndAlso (e.Key <> Key.D OrElse Not e.KeyModifiers.HasFlag(KeyModifiers.Shift)) Then
                                          Select Case e.Key
                                              Case Key.C
                                                  e.Handled = True
                                                  Await KopieerAsync()
                                              ' The key is marked handled even when the permission
                                              ' is missing, so the shortcut is swallowed rather
                                              ' than passed on.
                                              Case Key.X
                                                  e.Handled = True
                                                  If _magWeg Then Await KnipAsync()
                                              Case Key.V
                                                  e.Handled = True
                                                  If _magToevoegen Then Await PlakAsync()
                                              Case Key.D
                                                  e.Handled = True
                                                  If _magToevoegen Then Await DupliceerAsync()
                                              Case Key.Q
                                                  e.Handled = True
                                                  Await HoeveelheidDoorvoerenAsync()
                                              Case Key.H
                                                  e.Handled = True
                                                  Await ZoekenEnVervangenAsync()
                                          End Select
                                      End If
                                  End Sub
        ' Tunnel routing with `handledEventsToo` False runs this before the grid's own arrow
        ' handling, so Alt+Up/Down move the row instead of the selection.
        _grid.AddHandler(InputElement.KeyDownEvent,
                         Sub(s As Object, e As KeyEventArgs)
                             ' Exactly Alt is required; Alt+Shift+Up is ignored here.
                             If e.KeyModifiers <> KeyModifiers.Alt Then Return
                             If e.Key <> Key.Up AndAlso e.Key <> Key.Down Then Return
                             If Not _magVerplaatsen Then Return
                             e.Handled = True
                             Verplaats(If(e.Key = Key.Up, -1, 1))
                         End Sub, RoutingStrategies.Tunnel, False)
    End Sub

    ''' <summary>
    ''' `_hernummeren` is Nothing while undecided, True to renumber, and False to keep the custom
    ''' numbering.
    ''' </summary>
    Private Sub NaWijziging(volgdeNummering As Boolean)
        _gewijzigd = True
        ' With auto-numbering disabled, the renumbering question is never asked and `_hernummeren`
        ' stays untouched.
        If OfferteOpties.Lees("DisableAutoNumbering") Then
            ' Eigen nummering — geen vragen, geen hernummeren
            Herteken()
            Return
        End If
        ' An edit that followed the existing numbering counts as consent, so the user is not
        ' asked.
        If Not _hernummeren.HasValue AndAlso volgdeNummering Then _hernummeren = True
        If _hernummeren.GetValueOrDefault() Then
            Hernummer()
        ElseIf Not _hernummeren.HasValue Then
            ' Laat de wijziging eerst tekenen — de vraag volgt ná het scherm
            Dispatcher.UIThread.Post(Async Sub()
                                         Dim keuze = Await Dialoog.VraagAsync(Vanaf, "Hernummeren?", "Deze offerte heeft een eigen nummering. Wil je hernummeren zoals TALTENIX (1 · 1.1 · 1.1.1)? Je kan het later ook via Bloklijst › Hernummeren.", New String() {"Eigen nummering houden", "Hernummeren"})
                                         ' Index 1 is the second button, "Hernummeren". Any other
                                         ' result stores False, so the question does not come
                                         ' back.
                                         _hernummeren = (keuze = 1)
                                         If keuze = 1 Then
                                             Hernummer()
                                             ' Redraw again because the earlier `Herteken` ran
                                             ' before the renumbering.
                                             Herteken()
                                         End If
                                     End Sub)
        End If
        Herteken()
    End Sub

    Private Async Sub ResetExtraCostClicked(s As Object, e As RoutedEventArgs)
        ' Only rows where the extra cost sits beside another cost are picked. A row with ExtraKost
        ' 50 and all four other costs 0 is left alone.
        Dim rijen As List(Of OfferteRij) = CalcPosten(False).Where(Function(rw) rw.Lijn.ExtraKost <> 0 AndAlso (rw.Lijn.KostMateriaal <> 0 OrElse rw.Lijn.KostArbeid <> 0 OrElse rw.Lijn.KostMaterieel <> 0 OrElse rw.Lijn.KostOnderaanneming <> 0)).ToList()
        Await ToepassenMetVoorbeeldAsync("‘Diversen’ op 0", rijen, Sub(l) l.ExtraKost = 0, Nothing, "")
    End Sub

    Private Function OnderbouwVak(r As OfferteRij) As Control
        Dim lijn As OfferteLijn = r.Lijn
        Dim vak As New StackPanel With {.Spacing = 4}
        ' The label changes once the row is already linked to an article (`ArtId` > 0).
        vak.Children.Add(Kaart.CreateTextBlock(If(lijn.ArtId > 0, "Ander artikel of element", "Onderbouwen met artikel of element"), New String() {"FieldLabel"}))
        Dim zoek As New ZoekVak With {.Watermark = "Zoek materiaal, arbeid, materieel, onderaanneming of element…"}
        zoek.Snel = Async Function(t As String, annuleer As CancellationToken) As Task(Of IList)
                        Return Await _diensten.Beheer.ElementKandidatenAsync(t, annuleer)
                    End Function
        zoek.Weergave = Function(x As Object) As Control
                            ' The cast assumes the search only yields `ElementKandidaat` items;
                            ' any other type throws.
                            Dim k = DirectCast(x, ElementKandidaat)
                            Dim regel As New StackPanel With {.Margin = New Thickness(4, 2), .MinWidth = 300}
                            regel.Children.Add(New TextBlock With {.Text = k.Omschrijving, .FontWeight = FontWeight.SemiBold, .TextTrimming = TextTrimming.CharacterEllipsis, .MaxWidth = 420})
                            regel.Children.Add(New TextBlock With {
                                .Text = String.Format("{0} · {1}{2}{3}", k.TypeNaam, k.Code, If(k.Eenheid <> "", "  ·  " & k.Eenheid, ""), If(GeenKost, "", " · " & Fmt.Prijs(k.Kostprijs))),
                                .FontSize = 11,
                                .Foreground = Thema.Borstel("#5F6773")})
                            Return regel
                        End Function
        ' The handler object carries the search box, row and view that the choice event needs.
        Dim keuze As New ArticleChoiceHandler With {.SearchBox = zoek, .Rij = r, .View = Me}
        AddHandler zoek.Gekozen, AddressOf keuze.HandleArticleChosen
        vak.Children.Add(zoek)
        Dim uitleg As TextBlock = Kaart.CreateTextBlock("Kostprijzen, factoren en (bij een element) de middelen komen uit het artikel; omschrijving, hoeveelheid, eenheid, positie en meettype blijven.", New String() {"Muted"})
        uitleg.TextWrapping = TextWrapping.Wrap
        vak.Children.Add(uitleg)
        Return vak
    End Function

End Class
