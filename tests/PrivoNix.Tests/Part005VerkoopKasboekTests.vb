Imports Avalonia.Controls
Imports Avalonia.Headless.XUnit
Imports Avalonia.Interactivity
Imports Avalonia.LogicalTree
Imports Dapper
Imports PrivoNix.App

''' <summary>
''' The cash book screen, under Verkoop: an expense typed with a decimal point, "12.50", is booked as 12.50, not with the
''' dot read as a thousands separator.
''' </summary>
Public Class Part005VerkoopKasboekTests

    <AvaloniaFact>
    Public Async Function UitgaveMetDecimalePuntWordtJuistGeboekt() As Task
        Dim d = Await Part005BeheerTests.DienstenAsync()
        Dim naam = "Kasuitgave " & Random.Shared.Next(1000000)
        Dim scherm As New KasboekView(d)
        ' The hidden grid is registered as "DialoogLaag" in the window's name scope; the dialog
        ' opened by the "+ Uitgave…" button shows up inside it, which is where the test then finds
        ' its fields.
        Dim laag As New Grid With {.IsVisible = False}
        Dim venster As New Window
        Dim namen As New NameScope
        NameScope.SetNameScope(venster, namen)
        namen.Register("DialoogLaag", laag)
        Dim basis As New Grid
        basis.Children.Add(scherm)
        basis.Children.Add(laag)
        venster.Content = basis
        venster.Show()
        Try
            scherm.GetLogicalDescendants().OfType(Of Button)().First(Function(b) "+ Uitgave…".Equals(b.Content)) _
                .RaiseEvent(New RoutedEventArgs(Button.ClickEvent))
            ' Relies on the dialog's field order: the first text box takes the amount and the
            ' second the name.
            Dim vakken = laag.GetLogicalDescendants().OfType(Of TextBox)().ToList()
            ' The amount uses a point; if the point were read as a thousands separator, the stored
            ' amount would not be 12.5.
            vakken(0).Text = "12.50"
            vakken(1).Text = naam
            laag.GetLogicalDescendants().OfType(Of Button)().First(Function(b) "Bewaren".Equals(b.Content)) _
                .RaiseEvent(New RoutedEventArgs(Button.ClickEvent))
            ' Saving does not finish at the click, so the row is polled by its random name, up to
            ' 200 times at 50 ms (about ten seconds).
            Dim uit As Double? = Nothing
            For wacht = 1 To 200
                Using c = Await StandIn.Database().OpenAsync()
                    uit = Await c.QueryFirstOrDefaultAsync(Of Double?)("SELECT amount_out FROM TALTENIX.cashbook WHERE name = @naam", New With {naam})
                End Using
                If uit.HasValue Then Exit For
                Await Task.Delay(50)
            Next
            ' A missing row leaves uit empty, which gives 0 and fails this check at four decimals.
            Assert.Equal(12.5, uit.GetValueOrDefault(), 4)
        Finally
            ' The cleanup blocks on the open call because Visual Basic allows no Await inside
            ' Finally; the row is deleted by the name the test gave it.
            Using c = StandIn.Database().OpenAsync().GetAwaiter().GetResult()
                c.Execute("DELETE FROM TALTENIX.cashbook WHERE name = @naam", New With {naam})
            End Using
        End Try
    End Function

End Class
