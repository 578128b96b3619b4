' Builds the editable cells of the cost rows in a quote and turns typed values or formulas into
' updates of the quote lines. It also holds small handler objects that carry state into Avalonia
' event handlers, covering print-option checkboxes, flyout and context menus, page-break and
' remark edits, line filters and a formula panel. For a cell, the flow is: CreateCell wires a
' TextBox to a CellEditor. On lost focus the CellEditor parses the text into a ValueUpdate.
' ValueUpdate.ApplyUpdate is passed to Rij.ZetComponent, which applies the value setter and
' records the formula on an OfferteLijn.
Imports System.ComponentModel
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Controls.Primitives
Imports Avalonia.Input
Imports Avalonia.Interactivity
Imports Avalonia.Layout
Imports Avalonia.Media
Imports PrivoNix.Afdrukken
Imports PrivoNix.Offertes

Partial Public Class OfferteView
    Inherits UserControl

    Partial Friend NotInheritable Class ComponentContext

        ''' <summary>
        ''' When the context is disabled, a read-only right-aligned TextBlock is returned instead,
        ''' and no editor handlers are attached. When it is enabled, the TextBox keeps the
        ''' CellEditor alive through its event handlers. The editor remembers the starting value so
        ''' that an unchanged entry can be ignored later.
        ''' </summary>
        Friend Function CreateCell(waarde As Double, formaat As String, zet As Action(Of OfferteLijn, Double), kol As Integer) As Control
            Dim editor As New CellEditor()
            editor.Parent = Me
            editor.Value = waarde
            editor.SetValue = zet
            If Not Enabled Then
                Dim lbl As New TextBlock() With {.Text = editor.Value.ToString(formaat)}
                lbl.HorizontalAlignment = HorizontalAlignment.Right
                lbl.VerticalAlignment = VerticalAlignment.Center

                Return lbl
            End If
            Dim invoer As New TextBox With {
                .Text = editor.Value.ToString(formaat),
                .TextAlignment = TextAlignment.Right,
                .MinWidth = 50,
                .Padding = New Thickness(4, 2),
                .Margin = New Thickness(4, 1, 0, 1)
            }
            editor.InputBox = invoer

            AddHandler editor.InputBox.LostFocus, AddressOf editor.OnLostFocus

            ' Enter moves focus to the grid, so the TextBox loses focus and OnLostFocus commits
            ' the entry. Enter does not commit anything directly.
            AddHandler editor.InputBox.KeyDown,
                Sub(o, e)
                    If e.Key = Avalonia.Input.Key.Enter Then Owner._grid.Focus()
                End Sub
            Return editor.InputBox
        End Function

        ' Voegt een rij met naam, kost, factor en brutoprijs toe aan het grid
        Friend Sub AddRow(naam As String, kost As Double, factor As Double, zetKost As Action(Of OfferteLijn, Double), zetFactor As Action(Of OfferteLijn, Double))
            ' GridRow is advanced before anything is placed, so every control of this call lands
            ' on the new row. Columns are fixed: 0 holds the name, 1 the cost, 2 the factor and 3
            ' the gross price.
            GridRow += 1
            Grid.RowDefinitions.Add(New RowDefinition(GridLength.Auto))

            Dim h As TextBlock = Kaart.CreateTextBlock(naam)
            h.VerticalAlignment = VerticalAlignment.Center
            Avalonia.Controls.Grid.SetRow(h, GridRow)
            Grid.Children.Add(h)

            ' The cost cell uses "0.00##", which shows at least two decimals and at most four, so
            ' 12.5 displays as 12.50 and 12.34567 as 12.3457.
            Dim kostbedrag As Control = CellFactory.Invoke(kost, "0.00##", zetKost, 1)
            Avalonia.Controls.Grid.SetColumn(kostbedrag, 1)
            Avalonia.Controls.Grid.SetRow(kostbedrag, GridRow)
            Grid.Children.Add(kostbedrag)

            Dim factorbedrag As Control = CellFactory.Invoke(factor, "0.##", zetFactor, 2)
            Avalonia.Controls.Grid.SetColumn(factorbedrag, 2)
            Avalonia.Controls.Grid.SetRow(factorbedrag, GridRow)
            Grid.Children.Add(factorbedrag)

            Dim brutoprijs = New TextBlock()
            With brutoprijs
                ' The factor is a percentage surcharge on cost. With kost 10 and factor 25 this
                ' gives 10 × 1.25 = "12.50". The text is computed once from the arguments passed
                ' to AddRow.
                .Text = (kost * (1 + factor / 100)).ToString("0.00")
                .HorizontalAlignment = HorizontalAlignment.Right
                .VerticalAlignment = VerticalAlignment.Center
            End With
            Avalonia.Controls.Grid.SetColumn(brutoprijs, 3)
            Avalonia.Controls.Grid.SetRow(brutoprijs, GridRow)
            Grid.Children.Add(brutoprijs)
        End Sub
    End Class

    Friend NotInheritable Class CellEditor
        Public InputBox As TextBox
        Public Value As Double
        Public SetValue As Action(Of OfferteLijn, Double)
        Public Parent As ComponentContext

        ''' <summary>
        ''' A new ValueUpdate is made per commit, so the delegate handed to ZetComponent carries
        ''' exactly this entry's value and formula. Nothing happens when LeesInvoer rejects the
        ''' text.
        ''' </summary>
        Friend Sub OnLostFocus(o As Object, e As RoutedEventArgs)
            Dim update As New ValueUpdate()
            update.Owner = Me
            update.Formula = Nothing
            If OfferteRij.LeesInvoer(InputBox.Text, update.NewValue, update.Formula) Then
                ' Tiny floating differences up to 1e-7 count as unchanged. A non-empty formula
                ' still forces an update even when the number is the same. In Visual Basic a
                ' Formula of Nothing compares equal to "", so it counts as no formula.
                If Math.Abs(update.NewValue - Value) > 0.0000001 OrElse update.Formula <> "" Then
                    Parent.Rij.ZetComponent(AddressOf update.ApplyUpdate)
                End If
            End If
        End Sub
    End Class

    Friend NotInheritable Class ValueUpdate
        Public NewValue As Double
        Public Formula As String
        Public Owner As CellEditor

        ''' <summary>
        ''' The value is written first through the column's setter, and then the formula is recorded
        ''' on the same line.
        ''' </summary>
        Friend Sub ApplyUpdate(x As OfferteLijn)
            Owner.SetValue.Invoke(x, NewValue)
            OfferteRij.NoteerFormule(x, Formula)
        End Sub
    End Class

#Region "Afdruk"
    Friend NotInheritable Class AfdrukKeuzeContext
        Public Choice As OfferteAfdrukKeuze
        Public CheckBox As CheckBox
        Public Parent As AfdrukOptiesContext

        ''' <summary>
        ''' The copy takes Choice and CheckBox only. Parent must be assigned separately before
        ''' OnSaveSetting can report an error.
        ''' </summary>
        Public Sub New(other As AfdrukKeuzeContext)
            If other IsNot Nothing Then
                Choice = other.Choice
                CheckBox = other.CheckBox
            End If
        End Sub

        Friend Sub OnSaveSetting(s As Object, e As RoutedEventArgs)
            Try
                ' The setting is stored as "1" when checked. It is stored as "0" when unchecked or
                ' indeterminate, because GetValueOrDefault turns a null IsChecked into False.
                TaltenixGebruikersinstellingen.ZetTekst(AfdrukBestand, AfdrukScherm, Choice.Naam, If(CheckBox.IsChecked.GetValueOrDefault, "1", "0"), AfdrukGroep)
            Catch ex As Exception
                ' Any failure while saving is shown in the options' error text instead of being
                ' rethrown.
                Parent.ErrorText.Text = Vt("Bewaren lukte niet: ") & ex.Message
            End Try
        End Sub
    End Class

    Friend NotInheritable Class AfdrukOptiesContext
        Public ErrorText As TextBlock
        Public Choices As List(Of (OfferteAfdrukKeuze, CheckBox))

        Public Sub New(other As AfdrukOptiesContext)
            If other IsNot Nothing Then
                ErrorText = other.ErrorText
                Choices = other.Choices
            End If
        End Sub

        Friend Sub OnLoadOptions(s As Object, e As RoutedEventArgs)
            ' De keuzes goedzetten
            Dim keuzes = Afdrukopties()
            For Each spec In Choices
                ' Each checkbox is set from the stored print options, looked up by the choice's
                ' name.
                spec.Item2.IsChecked = keuzes.Offerte(spec.Item1.Naam)
            Next
        End Sub
    End Class
#End Region

    Friend NotInheritable Class LookupByKey
        Public Entries As List(Of (Integer, String))

        Friend Function FindText(w As Integer) As String
            Dim matcher As New KeyMatcher()
            matcher.Key = w
            ' An Integer compared with Nothing is compared with 0, so key 0 returns "" without
            ' searching.
            If matcher.Key = Nothing Then Return ""
            ' When no entry matches, FirstOrDefault yields a default tuple whose Item2 is Nothing.
            Return Entries.FirstOrDefault(AddressOf matcher.MatchesKey).Item2
        End Function
    End Class

    Friend NotInheritable Class KeyMatcher
        Public Key As Integer

        Friend Function MatchesKey(x As (Integer, String)) As Boolean
            Return x.Item1 = Key
        End Function
    End Class

    Friend NotInheritable Class AsyncMenuAction
        Public Action As Func(Of Task)

        ''' <summary>
        ''' This is an Async Sub because Click handlers return nothing. The awaited action runs to
        ''' completion after the click returns control to the UI loop.
        ''' </summary>
        Friend Async Sub OnClick(s As Object, e As RoutedEventArgs)
            Await Action.Invoke()
        End Sub
    End Class

    Friend NotInheritable Class FlyoutItemFactory
        Public Flyout As MenuFlyout

        ''' <summary>
        ''' Each item gets its own AsyncMenuAction, so every item keeps its own action.
        ''' </summary>
        Friend Sub AddFlyoutItem(tekst As String, tip As String, aan As Boolean, actie As Func(Of Task))
            Dim handler As New AsyncMenuAction()
            handler.Action = actie
            Dim item As New MenuItem With {.Header = tekst, .IsEnabled = aan}
            ToolTip.SetTip(item, tip)
            AddHandler item.Click, AddressOf handler.OnClick
            Flyout.Items.Add(item)
        End Sub
    End Class

    Friend NotInheritable Class AsyncContextAction
        Public Action As Func(Of Task)

        Friend Async Sub OnClick(s As Object, e As RoutedEventArgs)
            Await Action.Invoke()
        End Sub
    End Class

    Friend NotInheritable Class ContextMenuBuilder
        Public ContextMenu As ContextMenu
        Public HeaderItem As MenuItem
        Public View As OfferteView

        Friend Function CreateMenuItem(tekst As String, tip As String, toets As KeyGesture, aan As Boolean, actie As Func(Of Task)) As MenuItem
            Dim handler As New AsyncContextAction()
            handler.Action = actie
            Dim item As New MenuItem With {.Header = tekst, .InputGesture = toets, .IsEnabled = aan}
            ToolTip.SetTip(item, tip)
            AddHandler item.Click, AddressOf handler.OnClick
            ContextMenu.Items.Add(item)
            Return item
        End Function

        ''' <summary>
        ''' The header offers removal only when at least one row is chosen and every chosen row
        ''' already ends a page. With two chosen rows where only one has PaginaEinde, or with no
        ''' rows chosen, it shows "Pagina-einde na deze lijn".
        ''' </summary>
        Friend Sub UpdatePageEndHeader(s As Object, e As CancelEventArgs)
            Dim rijen As List(Of OfferteRij) = View.GekozenRijen()
            Dim item As MenuItem = HeaderItem
            item.Header = If(rijen.Count > 0 AndAlso rijen.All(Function(x) x.Lijn.PaginaEinde),
                             "Pagina-einde verwijderen",
                             "Pagina-einde na deze lijn")
        End Sub
    End Class

    Friend NotInheritable Class PaginaEindeContext
        Public CheckBox As CheckBox
        Public Row As OfferteRij

        Friend Sub OnToggled(o As Object, e As RoutedEventArgs)
            ' The row is written only when the checkbox differs from the line. An event that
            ' repeats the current state therefore causes no edit.
            If CheckBox.IsChecked.GetValueOrDefault <> Row.Lijn.PaginaEinde Then
                Row.PaginaEinde = CheckBox.IsChecked.GetValueOrDefault
            End If
        End Sub
    End Class

    Friend NotInheritable Class OpmerkingContext
        Public TextBox As TextBox
        Public Row As OfferteRij

        Friend Sub OnTextChanged(o As Object, e As RoutedEventArgs)
            ' A null TextBox text is treated as "" so that an empty box matching an empty remark
            ' is not reported as an edit.
            If If(TextBox.Text, "") <> Row.Lijn.Opmerking Then
                Row.OpmerkingBewerk = TextBox.Text
            End If
        End Sub
    End Class

    Friend NotInheritable Class RemovalFilterScope
        Public SelectedLines As HashSet(Of OfferteLijn)
        Public Predicate As Func(Of OfferteRij, Boolean)

        ''' <summary>
        ''' Only the selected lines are copied, so Predicate has to be set again on the new
        ''' instance.
        ''' </summary>
        Public Sub New(other As RemovalFilterScope)
            If other IsNot Nothing Then
                SelectedLines = other.SelectedLines
            End If
        End Sub

        Friend Function ContainsLine(x As OfferteRij) As Boolean
            Return SelectedLines.Contains(x.Lijn)
        End Function
    End Class

    Friend NotInheritable Class CompositionFilter
        Public SelectedElements As HashSet(Of ElementMiddel)
        Public CompositionIds As HashSet(Of Integer)
        Public Predicate As Func(Of OfferteRij, Boolean)

        Public Sub New(other As CompositionFilter)
            If other IsNot Nothing Then
                SelectedElements = other.SelectedElements
                CompositionIds = other.CompositionIds
            End If
        End Sub

        Friend Function ContainsElement(m As ElementMiddel) As Boolean
            Return SelectedElements.Contains(m)
        End Function

        Friend Function IsInComposition(x As OfferteRij) As Boolean
            ' A line matches only when it is an element and its composition id is in the set.
            ' Lines that are not elements are excluded whatever their CompositionId is.
            Return x.Lijn.IsElement AndAlso CompositionIds.Contains(x.Lijn.CompositionId)
        End Function
    End Class

    Friend NotInheritable Class FocusOnAttach
        Public TextBox As TextBox

        Public Sub New(other As FocusOnAttach)
            If other IsNot Nothing Then
                TextBox = other.TextBox
            End If
        End Sub

        ''' <summary>
        ''' Selecting all text once the box is in the visual tree lets the first keystroke replace
        ''' the prefilled content.
        ''' </summary>
        Friend Sub OnAttached(s As Object, e As VisualTreeAttachmentEventArgs)
            TextBox.Focus()
            TextBox.SelectAll()
        End Sub
    End Class

    Partial Friend NotInheritable Class FormulaActions
        Public FormulaBox As TextBox
        Public Result As Double?
        Public ResultText As TextBlock
        Public MessageText As TextBlock
        Public Lines As List(Of OfferteLijn)
        Public MateriaallijstRadio As RadioButton
        Public FormulaList As ListBox
        Public SelectedFormulaId As Integer
        Public ErrorText As TextBlock
        Public Changed As NoArgAction
        Public ButtonPanel As WrapPanel
        Public Formulas As List(Of OfferteFormule)
        Public ListHost As StackPanel
        Public View As OfferteView

        ''' <summary>
        ''' A blank formula clears the result and both texts, and it skips evaluation. The
        ''' quantities depend on whether the materials-list radio is checked.
        ''' </summary>
        Friend Sub Recalculate()
            If String.IsNullOrWhiteSpace(FormulaBox.Text) Then
                Result = Nothing
                ResultText.Text = ""
                MessageText.Text = ""
                Return
            End If
            Dim hoeveelheden As Dictionary(Of String, Double) = Offerteformules.Hoeveelheden(Lines, View._offerte.Middelen, MateriaallijstRadio.IsChecked.GetValueOrDefault)
            Dim uitkomst As Double
            Dim melding As String = ""
            If Offerteformules.Reken(FormulaBox.Text, hoeveelheden, uitkomst, melding) Then
                ' Result stores R(uitkomst, 6), while the displayed text formats the raw uitkomst
                ' with up to four decimals and group separators, for example 1234.56789 shows as
                ' 1,234.5679. The message from Reken is shown in both the success and failure
                ' branches.
                Result = Offerteberekening.R(uitkomst, 6)
                ResultText.Text = Vt("Resultaat = ") & uitkomst.ToString("#,##0.####")
            Else
                Result = Nothing
                ResultText.Text = "Geen resultaat"
            End If
            MessageText.Text = melding
        End Sub

        Friend Sub OnFormulaSelected(s As Object, e As SelectionChangedEventArgs)
            Dim formule = TryCast(FormulaList.SelectedItem, OfferteFormule)
            ' A null selection, such as after the list is cleared, leaves the box and the chosen
            ' id untouched.
            If formule IsNot Nothing Then
                SelectedFormulaId = formule.Id
                FormulaBox.Text = formule.Formule
                ErrorText.Text = ""
                Changed.Invoke()
            End If
        End Sub

        Friend Sub OnKeyDown(s As Object, e As KeyEventArgs)
            If e.Key = Avalonia.Input.Key.Enter Then
                Changed.Invoke()
            End If
        End Sub

        Friend Sub OnRecalculateClick(s As Object, e As RoutedEventArgs)
            Changed.Invoke()
        End Sub

        Friend Function AddButton(tekst As String, tip As String, aan As Boolean) As Button
            Dim knop As New Button With {.Content = tekst, .IsEnabled = aan}
            knop.Classes.Add("Secondary")
            ToolTip.SetTip(knop, tip)
            ButtonPanel.Children.Add(knop)
            Return knop
        End Function

        Friend Sub OnSaveClick(s As Object, e As RoutedEventArgs)
            Changed.Invoke()
        End Sub

        Friend Sub OnClearClick(s As Object, e As RoutedEventArgs)
            ' Id 0 marks that no stored formula is chosen. Focus returns to the box so a new
            ' formula can be typed at once.
            SelectedFormulaId = 0
            FormulaList.SelectedItem = Nothing
            FormulaBox.Text = ""
            ErrorText.Text = ""
            Changed.Invoke()
            FormulaBox.Focus()
        End Sub

        Friend Sub OnListRestore(s As Object, e As RoutedEventArgs)
            ' The list is put back into the host's second slot only when it is missing, which
            ' requires the host to already have at least two children.
            If Not ListHost.Children.Contains(FormulaList) Then
                ListHost.Children(1) = FormulaList
            End If
        End Sub

        Friend Sub OnPanelAttached(s As Object, e As VisualTreeAttachmentEventArgs)
            FormulaBox.Focus()
        End Sub
    End Class

End Class
