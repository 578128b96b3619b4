' Nested helper classes for the partial VerkoopdocumentView each hold a few references, such as
' the owning view, a grid, a line or a combo box, so that their methods can serve as event
' handlers or predicates. Those handlers cover pricing, origin links, grid navigation, row
' dragging, VAT cells, the remarks header and form rows. Changes flow from these handlers into the
' owner: they update the owner's document or line list and then call owner methods such as
' Gewijzigd, Verschuif or HerrekenLijnenAsync. Row dragging shares state on the owner: a pointer
' press stores _sleepRij and _sleepStart, a large enough move starts the drag, and the drop
' handlers read _sleepRij back. Several copy constructors copy data fields but not Owner, so Owner
' must be assigned separately after copying.
Imports System.ComponentModel
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Controls.Primitives
Imports Avalonia.Input
Imports Avalonia.Interactivity
Imports Avalonia.Layout
Imports Avalonia.Media
Imports Avalonia.Styling
Imports PrivoNix.Afdrukken
Imports PrivoNix.Aanmelding
Imports PrivoNix.Onderhoud
Imports PrivoNix.Contract.Data
Imports PrivoNix.Contract.Infra
Imports PrivoNix.Data
Imports PrivoNix.Documenten
Imports PrivoNix.Relaties


Partial Public Class VerkoopdocumentView
    Inherits UserControl
    Implements IHerkenbaar

#Region "Prijsbepaling"
    Partial Friend NotInheritable Class PricingState
        ''' <summary>
        ''' The flyout is hidden before GetPrijsbepaling is read. The new pricing is stored on the
        ''' owner's document before the change is flagged and before the display refresh, so the
        ''' awaited line recalculation at the end already uses the new pricing.
        ''' </summary>
        Friend Async Sub OnPrijsbepalingClick(s As Object, e As RoutedEventArgs)
            Flyout.Hide()
            Owner._bon.Prijsbepaling = GetPrijsbepaling.Invoke()
            Owner.Gewijzigd()
            Owner.ToonPrijsbepaling()
            Await Owner.HerrekenLijnenAsync()
        End Sub
    End Class
#End Region

#Region "Herkomst"
    Friend NotInheritable Class HerkomstContext
        Public HerkomstNummer As String
        Public Verkoopdocument As Verkoopdocument
        Public Owner As VerkoopdocumentView

        ''' <summary>
        ''' Copies the origin number and the document from other. Owner is left unset. A Nothing
        ''' argument gives an empty context.
        ''' </summary>
        Public Sub New(other As HerkomstContext)
            If other IsNot Nothing Then
                HerkomstNummer = other.HerkomstNummer
                Verkoopdocument = other.Verkoopdocument
            End If
        End Sub

        ''' <summary>
        ''' Compares the address sequence number with the document's LeveringsadresVolgnr, so
        ''' Verkoopdocument must be set before this predicate is used.
        ''' </summary>
        Friend Function MatchesLeveringsadres(a As Afleveradres) As Boolean
            Return a.Volgnr = Verkoopdocument.LeveringsadresVolgnr
        End Function

        Friend Function MatchesStatus(k As Keuze) As Boolean
            Return k.Waarde = Verkoopdocument.Status
        End Function

        ''' <summary>
        ''' Async Sub wrapper so the awaited origin display can be attached where a plain handler is
        ''' expected.
        ''' </summary>
        Friend Async Sub ShowHerkomstAsync()
            Await Owner.ToonHerkomstAsync(HerkomstNummer)
        End Sub
    End Class

    Friend NotInheritable Class HerkomstKnopContext
        Public Herkomst As Herkomst
        Public Owner As VerkoopdocumentView

        Public Sub New(other As HerkomstKnopContext)
            If other IsNot Nothing Then
                Herkomst = other.Herkomst
            End If
        End Sub

        ''' <summary>
        ''' OpenVoorHerkomst can return Nothing, in which case the click does nothing. Otherwise the
        ''' result goes to GaMetTerug together with the owner view.
        ''' </summary>
        Friend Sub OnOpenHerkomst(s As Object, e As RoutedEventArgs)
            Dim open = Owner.OpenVoorHerkomst(Herkomst)
            If open IsNot Nothing Then
                Owner._diensten.GaMetTerug(open, Owner)
            End If
        End Sub
    End Class

    Friend NotInheritable Class HerkomstLijnFilter
        Public Lijn As DocumentLijn

        Public Sub New(other As HerkomstLijnFilter)
            If other IsNot Nothing Then
                Lijn = other.Lijn
            End If
        End Sub

        ''' <summary>
        ''' A blank or whitespace-only number never matches. Otherwise the trimmed number is
        ''' searched as a substring of the line description, with a Nothing description treated as
        ''' empty. For example, Nummer " 123 " matches Omschrijving "Levering 123".
        ''' </summary>
        Friend Function MatchesHerkomstNummer(h As Herkomst) As Boolean
            If h.Nummer.Trim() <> "" Then
                Return If(Lijn.Omschrijving, "").Contains(h.Nummer.Trim())
            End If
            Return False
        End Function
    End Class
#End Region

#Region "navigatie"
    Friend NotInheritable Class EditOmschrijvingHandler
        Public DataGrid As DataGrid
        Public Lijn As LijnRij

        Friend Sub StartEditOmschrijving()
            DataGrid.SelectedItem = Lijn

            ' de eerste cel aanklikken zou met enkel selecteditem te roepen moeten gebeuren,
            ' er werd echter altijd cel 1 geselecteerd, daarom deze truuk
            DataGrid.CurrentColumn = DataGrid.Columns.FirstOrDefault(Function(c As DataGridColumn) Equals(c.Header, "Omschrijving"))
            ' The grid is focused and then put into edit mode on the current column chosen above.
            ' If no column has the header "Omschrijving", CurrentColumn becomes Nothing.
            DataGrid.Focus()
            DataGrid.BeginEdit()
        End Sub
    End Class

    Friend NotInheritable Class GridContext
        Public DataGrid As DataGrid

        ''' <summary>
        ''' Selects the row first and then scrolls it into view, passing Nothing as the column.
        ''' </summary>
        Friend Sub ScrollToLijn(x As LijnRij)
            DataGrid.SelectedItem = x
            DataGrid.ScrollIntoView(x, Nothing)
        End Sub
    End Class
#End Region

#Region "DragDrop"
    Friend NotInheritable Class SleepDragHandler
        Public DragHandle As Border
        Public Lijn As LijnRij
        Public Owner As VerkoopdocumentView

        ''' <summary>
        ''' A drag is only armed for the left button and when the owner grants write access to
        ''' lines. Both the row and the start position relative to the owner are stored, and marking
        ''' the event handled stops it from routing further.
        ''' </summary>
        Friend Sub OnSleepRijPointerPressed(s As Object, e As PointerPressedEventArgs)
            If e.GetCurrentPoint(DragHandle).Properties.IsLeftButtonPressed AndAlso
            Owner.MagLijn(Toegang.Schrijven) Then
                Owner._sleepRij = Lijn
                Owner._sleepStart = e.GetPosition(Owner)
                e.Handled = True
            End If
        End Sub

        Friend Async Sub OnSleepRijPointerMoved(s As Object, e As PointerEventArgs)
            If Owner._sleepRij IsNot Lijn OrElse Not Owner._sleepStart.HasValue Then Return ' alleenlijk doorsturen indien button is ingedrukt

            ' enkel sleepen wanneer de rij voldoende verplaatst wordt, 
            ' dit om justeren aantal uren met sleep-en-neerzet van een datum naar aantal
            ' in te schakelen
            Dim positie = e.GetPosition(Owner)
            ' Uses the sum of horizontal and vertical movement. A move of 3 by 1 pixels totals 4
            ' and is ignored, while 3 by 2 totals 5 and starts the drag.
            If Math.Abs(positie.Y - Owner._sleepStart.Value.Y) + Math.Abs(positie.X - Owner._sleepStart.Value.X) < 5 Then Return
            ' Clearing the start point makes the guard above reject further move events of the
            ' same press, so only one drag starts.
            Owner._sleepStart = Nothing

            ' Only the presence of SleepFormaat matters to the drop handlers; they take the
            ' dragged row from the owner's _sleepRij, not from this data.
            Dim dragData = New DataObject()
            dragData.Set(SleepFormaat, "lijn")
            Await DragDrop.DoDragDrop(e, dragData, DragDropEffects.Move)
            ' Runs after the drag ends, whether it was dropped or cancelled, so later drag events
            ' no longer see this row.
            Owner._sleepRij = Nothing
        End Sub
    End Class

    Friend NotInheritable Class LijnDropHandler
        ''' <summary>
        ''' Resolves the row under the pointer. In OnDropLijn, a True second value means the row is
        ''' inserted after that target.
        ''' </summary>
        Public LijnResolver As EventFunc(Of DragEventArgs, (LijnRij, Boolean))
        Public DataGrid As DataGrid
        Public Owner As VerkoopdocumentView

        Friend Sub OnDragOverLijn(s As Object, e As DragEventArgs)
            ' enkel naar eigen documenten slepen
            Dim gesleepteRij = If(e.Data.Contains(SleepFormaat), Owner._sleepRij, Nothing)

            ' Only drags started in this view allow Move. During such a drag, the row under the
            ' pointer is selected as feedback.
            e.DragEffects = If(gesleepteRij Is Nothing, DragDropEffects.None, DragDropEffects.Move)

            Dim doel = LijnResolver.Invoke(e)
            If gesleepteRij IsNot Nothing AndAlso doel.Item1 IsNot Nothing Then
                DataGrid.SelectedItem = doel.Item1
            End If
        End Sub

        Friend Sub OnDropLijn(s As Object, e As DragEventArgs)
            ' enkel naar eigen documenten slepen
            Dim gesleepteRij = If(e.Data.Contains(SleepFormaat), Owner._sleepRij, Nothing)

            If gesleepteRij Is Nothing Then
                Return
            End If

            Dim doel = LijnResolver.Invoke(e)
            Dim plaats As Integer
            ' Dropping where no row resolves places the dragged row at the last index.
            If doel.Item1 Is Nothing Then
                plaats = Owner._lijnen.Count - 1
            Else
                ' With rows A, B, C, D, dropping A after C gives 2+1=3. Because A sits before that
                ' spot, the index drops to 2, and removing and reinserting A yields B, C, A, D.
                ' Dropping D before B gives 1, which stays 1.
                plaats = Owner._lijnen.IndexOf(doel.Item1) + If(doel.Item2, 1, 0)
                If Owner._lijnen.IndexOf(gesleepteRij) < plaats Then
                    plaats -= 1
                End If
            End If

            Owner.Verschuif(gesleepteRij, plaats)
        End Sub

        Friend Sub OnKeyDownMoveLijn(s As Object, e As KeyEventArgs)
            ' Alt+Up moves the selected row one place earlier, Alt+Down one place later.
            If e.KeyModifiers.HasFlag(KeyModifiers.Alt) AndAlso (e.Key = Key.Up OrElse e.Key = Key.Down) Then
                Dim lijn = TryCast(DataGrid.SelectedItem, LijnRij)
                If lijn IsNot Nothing Then
                    e.Handled = True
                    ' At the first or last row the computed index is -1 or Count; it is passed to
                    ' Verschuif unchanged.
                    Owner.Verschuif(lijn, Owner._lijnen.IndexOf(lijn) + If(e.Key = Key.Up, -1, +1))
                End If
            End If
        End Sub
    End Class
#End Region

#Region "btw"
    Friend NotInheritable Class BtwCelContext
        Public Lijn As LijnRij
        Public BtwComboBox As ComboBox
        Public BtwCodes As List(Of BtwCode)

        Friend Function MatchesBtwCode(c As BtwCode) As Boolean
            Return c.Code = Lijn.BtwCode
        End Function

        ''' <summary>
        ''' Writes the code only when it differs. Together with OnLijnPropertyChanged this keeps the
        ''' combo box and the line in sync without each update echoing back.
        ''' </summary>
        Friend Sub OnBtwSelectionChanged(s As Object, e As SelectionChangedEventArgs)
            Dim gekozen = TryCast(BtwComboBox.SelectedItem, BtwCode)
            If gekozen IsNot Nothing Then
                If gekozen.Code <> Lijn.BtwCode Then
                    Lijn.BtwCode = gekozen.Code
                End If
            End If
        End Sub

        Friend Sub OnLijnPropertyChanged(s As Object, e As PropertyChangedEventArgs)
            If e.PropertyName = NameOf(LijnRij.BtwCode) Then
                ' With no selection the comparison uses -1. If no VAT code matches the line,
                ' FirstOrDefault clears the selection.
                If If(TryCast(BtwComboBox.SelectedItem, BtwCode)?.Code, -1) <> Lijn.BtwCode Then
                    BtwComboBox.SelectedItem = BtwCodes.FirstOrDefault(Function(c) c.Code = Lijn.BtwCode)
                End If
            End If
        End Sub

        Friend Function MatchesCurrentBtwCode(c As BtwCode) As Boolean
            Return c.Code = Lijn.BtwCode
        End Function
    End Class

    Friend NotInheritable Class BtwMatchFilter
        Public Lijn As LijnRij

        Friend Function MatchesBtwCode(c As BtwCode) As Boolean
            Return c.Code = Lijn.BtwCode
        End Function
    End Class
#End Region

#Region "opmerkingen"
    Friend NotInheritable Class CompactHeaderScope
        Public TextBlock As TextBlock
        Public NamedTextBoxes As IList(Of (String, TextBox))
        Public Owner As VerkoopdocumentView

        Public Sub New(other As CompactHeaderScope)
            If other IsNot Nothing Then
                TextBlock = other.TextBlock
                NamedTextBoxes = other.NamedTextBoxes
            End If
        End Sub

        ''' <summary>
        ''' Mirrors the text block's full text into its tooltip whenever the text changes.
        ''' </summary>
        Friend Sub OnTextPropertyChanged(s As Object, e As AvaloniaPropertyChangedEventArgs)
            If e.Property Is TextBlock.TextProperty Then
                ToolTip.SetTip(TextBlock, TextBlock.Text)
            End If
        End Sub

        Friend Function BuildTekstenHeader() As String
            ' Counts the non-blank fields among the two remark fields read through Velden.Lees,
            ' plus the extra text boxes. Two filled remarks and one filled box give the translated
            ' "Teksten" followed by " (3)"; a count of zero adds no suffix.
            Dim aantal = {"TxtOpmerking1", "TxtOpmerking2"}.Count(Function(x) Velden.Lees(Owner, x).Trim() <> "") +
                NamedTextBoxes.Where(Function(x) If(x.Item2.Text, "").Trim() <> "").Count()
            Return VertaalFuncties.Vt("Teksten") & If(aantal > 0, String.Format(" ({0})", aantal), "")
        End Function
    End Class
#End Region

#Region "velden"
    Friend NotInheritable Class FieldRowBuilder
        Public Row As Integer
        Public Grid As Grid

        Public Sub New(other As FieldRowBuilder)
            If other IsNot Nothing Then
                Row = other.Row
                Grid = other.Grid
            End If
        End Sub

        ''' <summary>
        ''' The label goes in the default column at Row, and the control plus an optional grey hint
        ''' goes in column 1. An empty uitleg adds no hint. Row is incremented so successive calls
        ''' stack downwards.
        ''' </summary>
        Friend Sub AddFieldRow(label As String, c As Control, uitleg As String)
            Dim lbl = Kaart.CreateTextBlock(label, {"FieldLabel"})
            lbl.VerticalAlignment = VerticalAlignment.Center
            Grid.SetRow(lbl, Row)
            Grid.Children.Add(lbl)

            Dim paneel = New StackPanel() With {
                .Orientation = Orientation.Horizontal,
                .Spacing = 8,
                .Margin = New Thickness(0, 4)
            }
            paneel.Children.Add(c)
            If uitleg <> "" Then
                paneel.Children.Add(New TextBlock() With {
                    .Text = uitleg,
                    .VerticalAlignment = VerticalAlignment.Center,
                    .Foreground = Thema.Borstel("#6B7280")
                })
            End If
            Grid.SetRow(paneel, Row)
            Grid.SetColumn(paneel, 1)
            Grid.Children.Add(paneel)
            Row += 1
        End Sub
    End Class

    Friend NotInheritable Class KeuzeLijnContext
        Public SelectedKeys As HashSet(Of (Boolean, Integer))

        ''' <summary>
        ''' The key pairs IsUren with Volgnr, so an hours line and another line with the same number
        ''' are distinct. A line that is already posted is never selected, even when its key is
        ''' present.
        ''' </summary>
        Friend Function IsSelectedLijn(l As DocumentLijn) As Boolean
            Return SelectedKeys.Contains((l.IsUren, l.Volgnr)) AndAlso Not l.IsDoorgeboekt
        End Function
    End Class
#End Region

End Class
