' A modal editor for one quote line. It works on copies of the line and its resources, builds
' number fields for quantity and cost or factor values, and recalculates a price preview whenever
' one of those fields loses focus. For an element it also shows the element's resources as a
' two-level grid. The user can add resources found through a search box, optionally one level down
' under a chosen element, and can remove them; every change rebuilds the rows and recalculates the
' element. Only the apply button in edit mode returns the edited copies; any other close returns
' Nothing.
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Data
Imports Avalonia.Layout
Imports Avalonia.Media
Imports System.Collections.ObjectModel
Imports System.Globalization
Imports PrivoNix.Beheer
Imports PrivoNix.Offertes

Public Module PostEditor

    ''' <summary>Prijstype van een lijn: Calc (0) rekent met de factoren van de lijn zelf, 1 tot 3 met die van
    ''' verkoopprijs 1 tot 3 van de middelen.</summary>
    Public Enum PrijsTypes
        ''' <summary>
        ''' Only Calc has a name here, so code can only test for Calc; the values 1 to 3 are
        ''' compared as plain numbers.
        ''' </summary>
        Calc = 0
    End Enum

    ''' <summary>
    ''' Normalises CRLF to LF first so Windows line breaks split the same way, then keeps the first
    ''' line capped at 80 characters. For example, a 100-character first line becomes its first 80
    ''' characters plus "…". The caller only passes a non-empty description, and in VB a Nothing
    ''' string compares equal to "", so Nothing never reaches this function.
    ''' </summary>
    Private Function Eerste(tekst As String) As String
        Dim l = tekst.Replace(vbCrLf, vbLf).Split(vbLf)(0)
        Return If(l.Length <= 80, l, l.Substring(0, 80) & "…")
    End Function

    ''' <summary>
    ''' Result of an applied edit. Middelen is Nothing when the line is not an element.
    ''' </summary>
    Public Class Uitkomst
        Public Property Lijn As OfferteLijn
        Public Property Middelen As List(Of ElementMiddel)
    End Class

    ''' <summary>Bewerkt een offerteregel; wanneer die een element is tevens
    ''' zijn samenstelling. Geeft de gewijzigde regel terug, of Nothing.</summary>
    Public Async Function OpenAsync(vanaf As Control, diensten As Diensten, lijn As OfferteLijn, middelen As IEnumerable(Of ElementMiddel),
            bewerk As Boolean, Optional taal As Integer = 1) As Task(Of Uitkomst)

        ' All edits go to werklijn and werkmiddelen, which come from Kopie. lijn is only read, for
        ' the initial field values and for the "was" price in the preview, so cancelling simply
        ' drops the copies.
        Dim werklijn As OfferteLijn = lijn.Kopie
        Dim iselement = lijn.IsElement
        Dim werkmiddelen = middelen.Select(Function(m) m.Kopie).ToList()

        Dim rijen = New ObservableCollection(Of MiddelRij)()
        Dim PriceLabel = Kaart.CreateTextBlock("", "SectionTitle")
        Dim StatusLabel = Kaart.CreateTextBlock("", "Muted")
        StatusLabel.TextWrapping = TextWrapping.Wrap

        ' Fields are filled even when bewerk is false, so a read-only view still shows every value
        ' but cannot change it.
        Dim omschrijving = New TextBox() With {.Text = lijn.Omschrijving, .AcceptsReturn = True, .TextWrapping = TextWrapping.Wrap}
        omschrijving.MinHeight = 48
        omschrijving.IsEnabled = bewerk
        ' Shows up to three decimals in the current culture, so 2.5 appears as "2,5" under a
        ' comma-decimal culture; LeesGetal must parse that same form back.
        Dim QuantityBox = New TextBox() With {.Text = lijn.Aantal.ToString("0.###", CultureInfo.CurrentCulture), .Width = 90, .TextAlignment = TextAlignment.Right}
        QuantityBox.IsEnabled = bewerk
        Dim eenheid = New TextBox() With {.Text = lijn.Eenheid, .Width = 60}
        eenheid.IsEnabled = bewerk

        ' Registry of every number field made through CreateField: its label, its text box and the
        ' setter that writes a parsed value into a line. Refresh walks this list, so a field only
        ' affects the calculation if it was created through CreateField.
        Dim velden As New List(Of (naam As String, vak As TextBox, zet As Action(Of OfferteLijn, Double)))
        ' Besides returning the labelled block for layout, this registers the box in velden as a
        ' side effect. Values are shown with up to four decimals.
        Dim CreateField = Function(naam As String, waarde As Double, zet As Action(Of OfferteLijn, Double)) As Control
                              Dim vak = New TextBox() With {.Text = waarde.ToString("0.####", CultureInfo.CurrentCulture), .Width = 80, .TextAlignment = TextAlignment.Right}
                              vak.IsEnabled = bewerk
                              velden.Add((naam, vak, zet))
                              Dim blok As New StackPanel() With {.Spacing = 2}
                              blok.Children.Add(Kaart.CreateTextBlock(naam, "FieldLabel"))
                              blok.Children.Add(vak)
                              Return blok
                          End Function

        Dim veldenRij As New WrapPanel() With {.Orientation = Orientation.Horizontal}
        Dim ApplyMargin = Function(c As Control) As Control
                              c.Margin = New Thickness(0, 0, 12, 6)
                              Return c
                          End Function
        Dim hoeveelheid As New StackPanel() With {.Spacing = 2}
        hoeveelheid.Children.Add(Kaart.CreateTextBlock("Aantal", "FieldLabel"))
        Dim hoeveelheidrij As New StackPanel() With {.Orientation = Orientation.Horizontal, .Spacing = 4}
        hoeveelheidrij.Children.Add(QuantityBox)
        hoeveelheidrij.Children.Add(eenheid)
        hoeveelheid.Children.Add(hoeveelheidrij)
        veldenRij.Children.Add(ApplyMargin(hoeveelheid))
        ' When diensten is Nothing, costs count as visible.
        Dim CostsHidden = diensten IsNot Nothing AndAlso diensten.KostprijzenVerborgen
        ' For a post with hidden costs, only the norm is editable. For a post with visible costs,
        ' six cost inputs are shown. An element gets none of these, because its costs come from
        ' its resources in the grid.
        If Not iselement AndAlso CostsHidden Then
            veldenRij.Children.Add(ApplyMargin(CreateField("Norm (u)", lijn.Norm, Sub(x, d) x.Norm = d)))
        ElseIf Not iselement Then
            veldenRij.Children.Add(ApplyMargin(CreateField("Materiaal", lijn.KostMateriaal, Sub(x, d) x.KostMateriaal = d)))
            veldenRij.Children.Add(ApplyMargin(CreateField("Norm (u)", lijn.Norm, Sub(x, d) x.Norm = d)))
            veldenRij.Children.Add(ApplyMargin(CreateField("Uurkost", lijn.Uurkost, Sub(x, d) x.Uurkost = d)))
            veldenRij.Children.Add(ApplyMargin(CreateField("Materieel", lijn.KostMaterieel, Sub(x, d) x.KostMaterieel = d)))
            veldenRij.Children.Add(ApplyMargin(CreateField("Onderaann.", lijn.KostOnderaanneming, Sub(x, d) x.KostOnderaanneming = d)))
            veldenRij.Children.Add(ApplyMargin(CreateField("Extra kost", lijn.ExtraKost, Sub(x, d) x.ExtraKost = d)))
        End If
        If Not CostsHidden Then
            ' Own factors are offered for every post, and for an element only when its price type
            ' is Calc. For price types 1 to 3 the element uses the factors of the resources' sales
            ' prices, so it has no factors of its own to edit.
            If Not iselement OrElse lijn.Prijstype = PrijsTypes.Calc Then
                veldenRij.Children.Add(ApplyMargin(CreateField("Factor mat. %", lijn.FactorMateriaal, Sub(x, d) x.FactorMateriaal = d)))
                veldenRij.Children.Add(ApplyMargin(CreateField("Factor arb. %", lijn.FactorArbeid, Sub(x, d) x.FactorArbeid = d)))
                veldenRij.Children.Add(ApplyMargin(CreateField("Factor mtl. %", lijn.FactorMaterieel, Sub(x, d) x.FactorMaterieel = d)))
                veldenRij.Children.Add(ApplyMargin(CreateField("Factor oa. %", lijn.FactorOnderaanneming, Sub(x, d) x.FactorOnderaanneming = d)))
            End If
        End If

        ' Pushes parsed quantity and field values into werklijn, recalculates it, and rewrites the
        ' price label. Text that LeesGetal rejects leaves the previous value in werklijn, so a box
        ' can show text that is not the value in use. A quantity of 0 gives a cost per unit of 0,
        ' and a unit price of 0 gives a margin of 0. Example: a unit price of 50, total cost of 80
        ' and quantity of 2 give a cost per unit of 40 and a margin of (50−40)/50×100 = 20 %.
        Dim Refresh = Sub()
                          Dim h As Double
                          If OfferteRij.LeesGetal(QuantityBox.Text, h) Then werklijn.Aantal = h
                          For Each v In velden
                              If OfferteRij.LeesGetal(v.Item2.Text, h) Then v.Item3.Invoke(werklijn, h)
                          Next
                          If iselement Then
                              Offerteberekening.HerrekenElement(werklijn, werkmiddelen)
                          Else
                              Offerteberekening.BerekenPost(werklijn)
                          End If
                          Dim kostPerEenh = If(werklijn.Aantal <> 0, werklijn.TotaalKost / werklijn.Aantal, 0)
                          Dim winstpct = If(werklijn.Eenheidsprijs <> 0, (werklijn.Eenheidsprijs - kostPerEenh) / werklijn.Eenheidsprijs * 100, 0)
                          ' The old price is shown only when it differs by more than 0.00005, so
                          ' rounding noise from recalculation does not produce a "was" note.
                          Dim was = If(Math.Abs(werklijn.Eenheidsprijs - lijn.Eenheidsprijs) > 0.00005, VertaalFuncties.VtF($"  (was {Fmt.Prijs(lijn.Eenheidsprijs)})"), "")
                          Dim kost = If(CostsHidden, "", VertaalFuncties.VtF($"  ·  kost {Fmt.Prijs(kostPerEenh)}  ·  marge {winstpct:0.#} %"))
                          PriceLabel.Text = VertaalFuncties.VtF($"Eenheidsprijs {Fmt.Prijs(werklijn.Eenheidsprijs)}") & was & kost &
                              VertaalFuncties.VtF($"  ·  totaal {Fmt.Euro(werklijn.Totaal)}  ·  {werklijn.TotaalUren:0.##} u")
                      End Sub
        ' Recalculation runs on LostFocus rather than on every keystroke. Description and unit are
        ' not hooked because they do not affect the price; they are read only when the edit is
        ' applied.
        For Each v In velden
            AddHandler v.vak.LostFocus, Sub(s, e) Refresh()
        Next
        AddHandler QuantityBox.LostFocus, Sub(s, e) Refresh()

        Dim inhoud = New StackPanel() With {.Spacing = 10, .Width = 1240}
        ' Header made of position, code and kind; an empty position or code is skipped together
        ' with its separator.
        inhoud.Children.Add(Kaart.CreateTextBlock(If(lijn.Positie <> "", lijn.Positie & "  ", "") & If(lijn.Code <> "", lijn.Code & " · ", "") &
                                   If(iselement, VertaalFuncties.Vt("Element: de middelen hieronder gelden enkel in deze offerte."), VertaalFuncties.Vt("Post")), "Muted"))
        inhoud.Children.Add(omschrijving)
        inhoud.Children.Add(veldenRij)
        ' This is only a notice; the fields in this editor stay enabled according to bewerk alone.
        If lijn.Vergrendeld Then inhoud.Children.Add(Kaart.CreateTextBlock("De prijs van deze post is vergrendeld in TALTENIX: de eenheidsprijs blijft staan.", "Muted"))

        ' Stays Nothing for a post, which is why the apply path uses Grid?.CommitEdit.
        Dim Grid As DataGrid = Nothing
        If iselement Then
            ' Rebuilds the flat row list: each level-1 resource in SeqNr order, directly followed
            ' by its level-2 resources (those whose ParentSeqNr equals its SeqNr), also in SeqNr
            ' order. A parent without children gets an empty lookup group. A level-2 resource
            ' whose ParentSeqNr matches no level-1 resource gets no row. Every row receives a
            ' callback that runs Refresh.
            Dim RefreshRows = Sub()
                                  rijen.Clear()
                                  Dim per = werkmiddelen.Where(Function(m) m.Niveau = 2).ToLookup(Function(m) m.ParentSeqNr)
                                  For Each deel In werkmiddelen.Where(Function(x) x.Niveau = 1).OrderBy(Function(x) x.SeqNr)
                                      rijen.Add(New MiddelRij(deel, Sub() Refresh()))
                                      For Each sub_ In per(deel.SeqNr).OrderBy(Function(x) x.SeqNr)
                                          rijen.Add(New MiddelRij(sub_, Sub() Refresh()))
                                      Next
                                  Next
                              End Sub
            RefreshRows()

            ' Sorting is off so the parent-then-children order from RefreshRows stays intact. The
            ' grid is read-only unless bewerk is true.
            Grid = New DataGrid() With {.AutoGenerateColumns = False, .SelectionMode = DataGridSelectionMode.Single,
                                        .CanUserSortColumns = False, .IsReadOnly = Not bewerk, .ItemsSource = rijen, .Height = 340}
            Grid.Columns.Add(Kolom.Tekst("Soort", "Soort", 95, 0, Nothing))
            Grid.Columns.Add(New DataGridTextColumn() With {.Header = "Code", .Binding = New Binding("Code"), .Width = New DataGridLength(110), .IsReadOnly = True})
            Grid.Columns.Add(Kolom.Bewerkbaar("Omschrijving", "Omschrijving", 0, False, 200))
            Grid.Columns.Add(Kolom.Bewerkbaar("Aantal", "Aantal", 80, True, 0))
            Grid.Columns.Add(Kolom.Bewerkbaar("Eenh.", "Eenheid", 60, False, 0))
            ' Cost columns follow CostsHidden; the norm column is always shown.
            If Not CostsHidden Then Grid.Columns.Add(Kolom.Bewerkbaar("Materiaal", "KostMateriaal", 90, True, 0))
            Grid.Columns.Add(Kolom.Bewerkbaar("Norm", "Norm", 70, True, 0))
            If Not CostsHidden Then
                Grid.Columns.Add(Kolom.Bewerkbaar("Uurkost", "Uurkost", 80, True, 0))
                Grid.Columns.Add(Kolom.Bewerkbaar("Materieel", "KostMaterieel", 90, True, 0))
                Grid.Columns.Add(Kolom.Bewerkbaar("Onderaann.", "KostOnderaanneming", 95, True, 0))
            End If
            Grid.Columns.Add(Kolom.Vink("Vast", "Vast", Sub() Refresh(), 60))
            If Not CostsHidden Then Grid.Columns.Add(Kolom.Tekst("Kost", "Kost", 90, 0, Nothing))

            ' Enabled only with bewerk and a non-Nothing diensten, because both the lookup and the
            ' add handler dereference diensten.
            Dim SearchBox As New ZoekVak() With {.Watermark = "Middel toevoegen: zoek materiaal, arbeid, materieel, onderaanneming of een element…",
                                                 .IsEnabled = bewerk AndAlso diensten IsNot Nothing}
            ' Candidate lookup for typed text, passing the box's cancellation token through to the
            ' service.
            SearchBox.Snel = Async Function(t, annuleer) Await diensten.Beheer.ElementKandidatenAsync(t, annuleer)
            ' Each suggestion is a three-column row: type name, description with code and optional
            ' unit, and cost price. The cost price stays blank when costs are hidden.
            SearchBox.Weergave = Function(o)
                                     Dim k = DirectCast(o, ElementKandidaat)
                                     Dim blok As New Avalonia.Controls.Grid() With {.ColumnDefinitions = New ColumnDefinitions("110,*,Auto"), .Margin = New Thickness(4, 2), .MinWidth = 560}
                                     blok.Children.Add(New TextBlock() With {.Text = k.TypeNaam, .VerticalAlignment = VerticalAlignment.Center, .Foreground = Thema.Borstel("#5F6773")})
                                     Dim tekst As New StackPanel()
                                     tekst.Children.Add(New TextBlock() With {.Text = k.Omschrijving, .FontWeight = FontWeight.SemiBold, .MaxWidth = 380, .TextTrimming = TextTrimming.CharacterEllipsis})
                                     tekst.Children.Add(New TextBlock() With {.Text = k.Code & If(k.Eenheid <> "", "  ·  " & k.Eenheid, ""), .FontSize = 11, .Foreground = Thema.Borstel("#5F6773")})
                                     Avalonia.Controls.Grid.SetColumn(tekst, 1)
                                     blok.Children.Add(tekst)
                                     Dim prijs = New TextBlock() With {.Text = If(CostsHidden, "", Fmt.Prijs(k.Kostprijs)), .VerticalAlignment = VerticalAlignment.Center, .Margin = New Thickness(12, 0, 0, 0)}
                                     Avalonia.Controls.Grid.SetColumn(prijs, 2)
                                     blok.Children.Add(prijs)
                                     Return blok
                                 End Function
            ' keuze onderaan het gekozen werkmiddel (= tweede niveau)
            Dim SubElementCheckBox = New CheckBox() With {.Content = "als submiddel onder het gekozen element", .IsEnabled = False, .VerticalAlignment = VerticalAlignment.Center}
            ToolTip.SetTip(SubElementCheckBox, "Element in element: het nieuwe middel komt in de samenstelling van het gekozen element (tweede niveau).")
            ' Resolves the selected row to a level-1 resource; for a level-2 row that is its
            ' parent, found through ParentSeqNr. It returns that resource only if its ArtType is
            ' 5, and otherwise returns Nothing, so it also returns Nothing when no row is
            ' selected.
            Dim GetSelectedElement = Function() As ElementMiddel
                                         Dim SelectedRow = TryCast(Grid.SelectedItem, MiddelRij)
                                         If SelectedRow Is Nothing Then Return Nothing
                                         Dim m = SelectedRow.Middel
                                         If m.Niveau = 2 Then m = werkmiddelen.FirstOrDefault(Function(x) x.Niveau = 1 AndAlso x.SeqNr = SelectedRow.Middel.ParentSeqNr)
                                         Return If(m IsNot Nothing AndAlso m.ArtType = 5, m, Nothing)
                                     End Function
            ' When the checkbox is disabled it is also unticked, so a stale tick cannot place a
            ' later addition under the wrong element.
            AddHandler Grid.SelectionChanged, Sub(s, e)
                                                  SubElementCheckBox.IsEnabled = bewerk AndAlso GetSelectedElement() IsNot Nothing
                                                  If Not SubElementCheckBox.IsEnabled Then SubElementCheckBox.IsChecked = False
                                              End Sub
            ' voeg het gekozen middel uit de lijst toe, met zijn bijbehorende onderdelen
            AddHandler SearchBox.Gekozen, Async Sub(o)
                                              ' Clears the search box, fetches the chosen
                                              ' candidate as a list of new resources, and adds
                                              ' them either as one sub-resource or as a new
                                              ' level-1 resource with its parts. It then rebuilds
                                              ' the rows and recalculates.
                                              Dim k = DirectCast(o, ElementKandidaat)
                                              SearchBox.Leeg()
                                              ' The language is clamped to the range 1 to 4; for
                                              ' example, 0 becomes 1 and 7 becomes 4.
                                              Dim nieuw = Await diensten.Offertes.NieuweMiddelenAsync(k.Type, k.Id, Math.Max(1, Math.Min(4, taal)))
                                              ' An empty result adds nothing and leaves the status
                                              ' text unchanged.
                                              If nieuw.Count = 0 Then Return
                                              ' An unset (Nothing) tick counts as unchecked, and
                                              ' so does a tick whose selected row no longer
                                              ' resolves to an element.
                                              Dim Parent = If(SubElementCheckBox.IsChecked, GetSelectedElement(), Nothing)
                                              If Parent IsNot Nothing Then
                                                  ' More than one result means the candidate brings
                                                  ' parts of its own. Placing it under an element
                                                  ' would need a third level, so the addition is
                                                  ' refused with a message and nothing is added.
                                                  If nieuw.Count > 1 Then
                                                      StatusLabel.Text = "Een element met een eigen samenstelling kan niet als submiddel: TALTENIX gaat niet dieper dan twee niveaus."
                                                      Return
                                                  End If
                                                  Dim middel = nieuw(0)
                                                  middel.Niveau = 2
                                                  middel.ParentSeqNr = Parent.SeqNr
                                                  middel.CompositionId = lijn.CompositionId
                                                  ' The next SeqNr among the chosen parent's children
                                                  ' is the highest plus one, or 0 when it has none.
                                                  ' For example, siblings 0, 1 and 4 give 5.
                                                  middel.SeqNr = (From x In werkmiddelen Where x.Niveau = 2 AndAlso x.ParentSeqNr = Parent.SeqNr Select x.SeqNr + 1).DefaultIfEmpty(0).Max()
                                                  werkmiddelen.Add(middel)
                                              Else
                                                  ' The new level-1 resource gets the next free
                                                  ' level-1 SeqNr, and every other item in the result
                                                  ' is attached under it, numbered 0, 1, 2 in order.
                                                  ' Example: existing level-1 numbers 0 to 2 give
                                                  ' basis 3, and two parts become children (3,0) and
                                                  ' (3,1).
                                                  Dim basis = (From x In werkmiddelen Where x.Niveau = 1 Select x.SeqNr + 1).DefaultIfEmpty(0).Max()
                                                  Dim seq = 0
                                                  For Each m In nieuw
                                                      m.CompositionId = lijn.CompositionId
                                                      If m.Niveau = 1 Then
                                                          m.SeqNr = basis
                                                      Else
                                                          m.ParentSeqNr = basis
                                                          m.SeqNr = seq
                                                          seq += 1
                                                      End If
                                                      werkmiddelen.Add(m)
                                                  Next
                                              End If
                                              StatusLabel.Text = VertaalFuncties.VtF($"{nieuw(0).Omschrijving} toegevoegd") &
                                                  If(nieuw.Count > 1, VertaalFuncties.VtF($" met {nieuw.Count - 1} submiddelen"), "") & "."
                                              ' The rows are rebuilt so the grid shows the new
                                              ' resources, then Refresh recalculates the element
                                              ' with them.
                                              RefreshRows()
                                              Refresh()
                                          End Sub
            Dim teVerwijderen As New Button() With {.Content = "Middel verwijderen", .IsEnabled = bewerk}
            teVerwijderen.Classes.Add("Secondary")
            AddHandler teVerwijderen.Click, Sub(s, e)
                                                ' Removing a level-1 resource also removes its
                                                ' children by ParentSeqNr, so no orphans are left;
                                                ' removing a level-2 resource removes only that one.
                                                ' Remaining SeqNrs are not renumbered, and later
                                                ' additions take max plus one, so gaps do not cause
                                                ' collisions.
                                                Dim SelectedRow = TryCast(Grid.SelectedItem, MiddelRij)
                                                If SelectedRow Is Nothing Then StatusLabel.Text = "Kies eerst het middel dat weg moet." : Return
                                                werkmiddelen.Remove(SelectedRow.Middel)
                                                If SelectedRow.Middel.Niveau = 1 Then werkmiddelen.RemoveAll(Function(x) x.Niveau = 2 AndAlso x.ParentSeqNr = SelectedRow.Middel.SeqNr)
                                                StatusLabel.Text = VertaalFuncties.VtF($"{SelectedRow.Middel.Omschrijving} verwijderd.")
                                                RefreshRows()
                                                Refresh()
                                            End Sub
            ' The search box takes the remaining width, while the checkbox and button take their
            ' own size.
            Dim zoekrij As New Avalonia.Controls.Grid() With {.ColumnDefinitions = New ColumnDefinitions("*,Auto,Auto")}
            zoekrij.Children.Add(SearchBox)
            SubElementCheckBox.Margin = New Thickness(10, 0, 0, 0) : Avalonia.Controls.Grid.SetColumn(SubElementCheckBox, 1) : zoekrij.Children.Add(SubElementCheckBox)
            teVerwijderen.Margin = New Thickness(10, 0, 0, 0) : Avalonia.Controls.Grid.SetColumn(teVerwijderen, 2) : zoekrij.Children.Add(teVerwijderen)
            inhoud.Children.Add(zoekrij)
            inhoud.Children.Add(Grid)
            inhoud.Children.Add(Kaart.CreateTextBlock("Aantal per eenheid van de post; een submiddel per eenheid van zijn element. ""Vast"" = een vaste hoeveelheid voor de hele post (wordt verdeeld).", "Muted"))
        End If

        inhoud.Children.Add(PriceLabel)
        inhoud.Children.Add(StatusLabel)
        ' The first run fills the price label before any interaction and sends the initial field
        ' values through the calculation.
        Refresh()

        ' The title is the first line of the description, or "Post" when it is empty. In edit
        ' mode, index 1 is the apply button.
        Dim uitkomst = Await Dialoog.ToonAsync(vanaf,
            If(lijn.Omschrijving <> "", Eerste(lijn.Omschrijving), "Post"), inhoud, 1300, If(bewerk, {"Annuleren", "Toepassen"}, {"Sluiten"}))

        If bewerk AndAlso uitkomst = 1 Then
            ' Commits a cell still being edited before the final Refresh. That Refresh also picks
            ' up a number field that held focus and never lost it.
            Grid?.CommitEdit()
            Refresh()
            ' A Nothing text becomes an empty string, and the unit is trimmed.
            werklijn.Omschrijving = If(omschrijving.Text, "")
            werklijn.Eenheid = If(eenheid.Text, "").Trim()
            Return New Uitkomst() With {.Lijn = werklijn, .Middelen = If(iselement, werkmiddelen, Nothing)}
        End If
        ' Cancel, close, or any read-only view returns Nothing.
        Return Nothing

    End Function

End Module
