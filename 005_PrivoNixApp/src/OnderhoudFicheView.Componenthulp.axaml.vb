' Nested helper classes for the maintenance-contract view: they build its form controls and handle
' the actions of its component panel. FieldFactory makes text boxes, date pickers and choice combo
' boxes. ComponentenPaneelScope holds the panel's grid, buttons, search box and total, and routes
' taps, edits, deletions and element additions back to the view. Changes that touch the contract
' first save it, then reload the view with a message. ComponentFormData holds the state of one
' component form, and the small holder classes store values so their methods can be passed as
' callbacks.
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Input
Imports Avalonia.Interactivity
Imports Avalonia.Layout
Imports Avalonia.Media
Imports PrivoNix.Beheer
Imports PrivoNix.Onderhoud
Imports PrivoNix.Relaties

Partial Public Class OnderhoudFicheView
    Inherits UserControl
    Implements IHerkenbaar, ILaadbaar

    Partial Friend NotInheritable Class FieldFactory
        ''' <summary>
        ''' One shared instance; the class keeps no state of its own.
        ''' </summary>
        Public Shared ReadOnly Instance As OnderhoudFicheView.FieldFactory = New OnderhoudFicheView.FieldFactory()
        Friend Function CreateTextBox(ByVal w As String) As TextBox
            Return New TextBox With {
                .Text = w
            }
        End Function
        Friend Function CreateDatePicker(ByVal d As Date?) As CalendarDatePicker
            Dim r As CalendarDatePicker = New CalendarDatePicker With {
                .SelectedDate = d,
                .SelectedDateFormat = CalendarDatePickerFormat.Short
            }
            r.HorizontalAlignment = HorizontalAlignment.Stretch
            Return r
        End Function
        ''' <summary>
        ''' ToList copies the list, so the caller's list stays unchanged. If w is not among the
        ''' choices, an entry for it is added with the number in brackets. For example, w = 7
        ''' missing gives a choice (7, "(7)"). This lets First on the selection line find a match,
        ''' so the stored value is still shown.
        ''' </summary>
        Friend Function CreateChoiceComboBox(ByVal lijst As List(Of Keuze), ByVal w As Integer) As ComboBox
            Dim filter As OnderhoudFicheView.ChoiceFilter = New OnderhoudFicheView.ChoiceFilter()
            filter.ExpectedValue = w
            Dim keuzes As List(Of Keuze) = lijst.ToList()
            If (Not keuzes.Any(AddressOf filter.IsMatch)) Then
                keuzes.Add(New Keuze With {
                    .Waarde = filter.ExpectedValue,
                    .Tekst = $"({filter.ExpectedValue})"
                })
            End If
            Dim r As ComboBox = New ComboBox()
            r.ItemsSource = keuzes
            r.SelectedItem = keuzes.First(AddressOf filter.IsSelectedMatch)
            r.HorizontalAlignment = HorizontalAlignment.Stretch
            Return r
        End Function
        ''' <summary>
        ''' True only when x holds a character other than whitespace; for example, "  " gives False.
        ''' </summary>
        Friend Function HasTrimmedText(ByVal x As String) As Boolean
            Return x.Trim() <> ""
        End Function
        ''' <summary>
        ''' Unlike HasTrimmedText, whitespace counts as text here. In VB, Nothing compares equal to
        ''' "", so Nothing also gives False.
        ''' </summary>
        Friend Function HasText(ByVal x As String) As Boolean
            Return x <> ""
        End Function
        ''' <summary>
        ''' CRLF is replaced before LF; in the other order a stray carriage return would stay before
        ''' each comma.
        ''' </summary>
        Friend Function ToChoice(ByVal a As Documenten.Afleveradres) As Keuze
            Return New Keuze With {
                .Waarde = a.Volgnr,
                .Tekst = a.Tekst.Replace(vbCrLf, ", ").Replace(vbLf, ", ")
            }
        End Function
    End Class

    ''' <summary>
    ''' Holds the panel's controls and the owning view, so its methods can be attached as event
    ''' handlers and still reach them.
    ''' </summary>
    Friend NotInheritable Class ComponentenPaneelScope
        Public ComponentGrid As DataGrid
        Public ButtonPanel As WrapPanel
        Public SearchBox As ZoekVak
        Public TotalAmount As Double
        Public View As OnderhoudFicheView
        ''' <summary>
        ''' Buttons appear in ButtonPanel in the order this is called; the right and bottom margins
        ''' space them in the wrap layout.
        ''' </summary>
        Friend Function CreateButton(ByVal tekst As String, ByVal uitleg As String) As Button
            Dim b As Button = New Button With {
                .Content = tekst,
                .Margin = New Thickness(0, 0, 8, 6)
            }
            b.Classes.Add("Secondary")
            ToolTip.SetTip(b, uitleg)
            ButtonPanel.Children.Add(b)
            Return b
        End Function
        ''' <summary>
        ''' Writes the component sum into the invoice-amount field with the current culture's
        ''' decimal separator. It only changes the text; nothing is saved until the user saves.
        ''' </summary>
        Friend Sub ApplyTotalAmount(ByVal s As Object, ByVal e As RoutedEventArgs)
            View._bedrag.Text = TotalAmount.ToString("0.00")
            View.Melding(VtF($"Bedrag per factuur op {Fmt.Prijs(TotalAmount)} gezet (som van de componenten). Vergeet niet te bewaren."))
        End Sub
        ''' <summary>
        ''' Acts on the grid's selected item, so a tap that leaves no component selected does
        ''' nothing.
        ''' </summary>
        Friend Async Sub OnComponentTapped(ByVal s As Object, ByVal e As TappedEventArgs)
            Dim component As OnderhoudComponent = TryCast(ComponentGrid.SelectedItem, OnderhoudComponent)
            If (component Is Nothing) Then
                Return
            End If

            Await View.ComponentBewerkenAsync(component)
        End Sub
        ''' <summary>
        ''' The search box is cleared first. The contract is then saved, because the element is
        ''' added to the contract by id. If saving fails, nothing is added. The service returns how
        ''' many components it added, and zero gets its own message.
        ''' </summary>
        Friend Async Sub AddSelectedElementAsync(ByVal o As Object)
            Dim k As ElementKandidaat = DirectCast(o, ElementKandidaat)
            SearchBox?.Leeg()
            If (Not Await View.EerstBewarenAsync()) Then
                Return
            End If
            Try
                Dim aantal As Integer = Await View._diensten.Onderhoud.ElementToevoegenAsync(View._contract.Id, k.Id)
                Await View.HerlaadAsync(If(aantal = 0, VtF($"Element {k.Code} heeft geen materiaal of materieel: niets toegevoegd."), VtF($"{aantal} componenten van element {k.Code} toegevoegd.")))
            Catch ex As Exception
                View.Melding(Vt("Element toevoegen lukte niet: ") + Vt(ex.Message))
            End Try
        End Sub
        ''' <summary>
        ''' Same path as a tap on the grid.
        ''' </summary>
        Friend Async Sub OnEditComponentClicked(ByVal s As Object, ByVal e As RoutedEventArgs)
            Dim component As OnderhoudComponent = TryCast(ComponentGrid.SelectedItem, OnderhoudComponent)
            If (component Is Nothing) Then
                Return
            End If

            Await View.ComponentBewerkenAsync(component)
        End Sub
        Friend Async Sub OnDeleteComponentClicked(ByVal s As Object, ByVal e As RoutedEventArgs)
            Dim component As OnderhoudComponent = TryCast(ComponentGrid.SelectedItem, OnderhoudComponent)
            If (component Is Nothing) Then
                Return
            End If

            ' Answer 1 is "Verwijderen"; any other answer, including closing the dialog, stops
            ' here.
            Dim keuze As Integer = Await Dialoog.VraagAsync(View, "Component verwijderen?", VtF($"{component.Middel} wordt van dit contract verwijderd."), {"Annuleren", "Verwijderen"})
            If (keuze <> 1) Then
                Return
            End If

            ' Pending edits are saved before the delete. The reload afterwards makes the grid
            ' match the stored contract.
            If (Not Await View.EerstBewarenAsync()) Then
                Return
            End If
            Try
                Await View._diensten.Onderhoud.ComponentVerwijderAsync(View._contract.Id, component)
                Await View.HerlaadAsync(VtF($"{component.Middel} verwijderd."))
            Catch ex As Exception
                View.Melding(Vt("Verwijderen lukte niet: ") + Vt(ex.Message))
            End Try
        End Sub
    End Class

    ''' <summary>
    ''' ElementId and ElementType link the form to a picked element; zero means no link.
    ''' </summary>
    Friend NotInheritable Class ComponentFormData
        Public Culture As System.Globalization.CultureInfo
        Public ElementId As Integer
        Public ElementType As Integer
        Public CodeBox As TextBox
        Public DescriptionBox As TextBox
        Public PriceBox As TextBox
        Public SearchBox As ZoekVak
        Public FormGrid As Grid
        Public RowIndex As Integer
        ''' <summary>
        ''' Formats with the form's culture, so the decimal separator matches what the user types
        ''' back.
        ''' </summary>
        Friend Function CreateAmountBox(ByVal w As Double, ByVal f As String) As TextBox
            Return New TextBox With {
                .Text = w.ToString(f, Culture),
                .TextAlignment = TextAlignment.Right
            }
        End Function
        ''' <summary>
        ''' Fills the form from a picked search candidate, with the price shown to two decimals.
        ''' </summary>
        Friend Sub LoadCandidate(ByVal o As Object)
            Dim k As ElementKandidaat = DirectCast(o, ElementKandidaat)
            ElementId = k.Id
            ElementType = k.Type
            CodeBox.Text = k.Code
            DescriptionBox.Text = k.Omschrijving
            PriceBox.Text = k.Kostprijs.ToString("0.00", Culture)
            SearchBox.Leeg()
        End Sub
        ''' <summary>
        ''' Only typing in the focused code box unlinks the element. Setting the text from
        ''' LoadCandidate while focus is elsewhere keeps the link just made.
        ''' </summary>
        Friend Sub OnCodeChanged(ByVal s As Object, ByVal e As TextChangedEventArgs)
            If (Not CodeBox.IsFocused) Then
                Return
            End If

            ElementId = 0
            ElementType = 0
        End Sub
        ''' <summary>
        ''' Each form row takes two grid rows, with the label above the control. Column 0 starts a
        ''' new pair of rows, and later columns reuse it. Controls go in even grid columns (kol *
        ''' 2), so kol 1 lands in column 2. A wide control spans 5 columns.
        ''' </summary>
        Friend Sub AddFormRow(ByVal label As String, ByVal c As Control, ByVal kol As Integer, ByVal breed As Boolean)
            If (kol = 0) Then
                FormGrid.RowDefinitions.Add(New RowDefinition(GridLength.Auto))
                FormGrid.RowDefinitions.Add(New RowDefinition(GridLength.Auto))
                RowIndex += 2
            End If

            If (label <> "") Then
                Dim lb As TextBlock = Kaart.CreateTextBlock(label, "FieldLabel")
                Grid.SetColumn(lb, kol * 2)
                Grid.SetRow(lb, RowIndex - 1)
                FormGrid.Children.Add(lb)
            End If

            c.Margin = New Thickness(0, 2, 0, 8)
            Grid.SetColumn(c, kol * 2)
            Grid.SetRow(c, RowIndex)
            If (breed) Then
                Grid.SetColumnSpan(c, 5)
            End If

            FormGrid.Children.Add(c)
        End Sub
    End Class

    ''' <summary>
    ''' Matches choices on Waarde alone. Both methods give the same result, and each is passed as a
    ''' delegate to a LINQ call.
    ''' </summary>
    Friend NotInheritable Class ChoiceFilter
        Public ExpectedValue As Integer
        Friend Function IsMatch(ByVal k As Keuze) As Boolean
            Return k.Waarde = ExpectedValue
        End Function
        Friend Function IsSelectedMatch(ByVal k As Keuze) As Boolean
            Return k.Waarde = ExpectedValue
        End Function
    End Class

    ''' <summary>
    ''' Stores the relation id so the load can run as a callback with no parameters. Being an Async
    ''' Sub, it cannot be awaited.
    ''' </summary>
    Friend NotInheritable Class LoadContractHelper
        Public RelatieId As Integer
        Public View As OnderhoudFicheView
        Friend Async Sub RunLoadAsync()
            Await View.LaadAsync(RelatieId)
        End Sub
    End Class

    ''' <summary>
    ''' Stores the search box so focusing it can be passed as a callback with no parameters.
    ''' </summary>
    Friend NotInheritable Class SearchFocusHelper
        Public SearchBox As ZoekVak
        Friend Sub FocusSearch()
            SearchBox.Focus2()
        End Sub
    End Class

    Partial Friend NotInheritable Class BouwContext
    End Class

End Class
