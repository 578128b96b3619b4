Imports Avalonia.Controls
Imports Avalonia.Headless.XUnit
Imports Avalonia.Interactivity
Imports Avalonia.LogicalTree
Imports Dapper
Imports PrivoNix.App

''' <summary>
''' An article's suppliers (ArtikelLeveranciersPaneel): a gross price typed by hand as "12.50" and saved with
''' Bewaren reaches mat_supplier.catalog_price as 12.5, not with the dot read as a thousands separator (1250).
''' </summary>
Public Class Part005BeheerArtikelLeveranciersTests

    ''' <summary>
    ''' Checks the condition every 50 ms, up to 200 times (about 10 seconds), and returns without
    ''' error on timeout. A condition that is never met therefore fails at a later assertion, not
    ''' here.
    ''' </summary>
    Private Shared Async Function WachtAsync(klaar As Func(Of Boolean)) As Task
        For wacht = 1 To 200
            If klaar() Then Return
            Await Task.Delay(50)
        Next
    End Function

    ''' <summary>
    ''' Writes one material and one supplier relation, drives the panel's supplier dialog the way a
    ''' user would, and reads the stored price back from mat_supplier.
    ''' </summary>
    <AvaloniaFact>
    Public Async Function EenPrijsMetPuntWordtAlsDecimaalBewaard() As Task
        Dim d = Await Part005BeheerTests.DienstenAsync()
        Dim id = 40000000 + Random.Shared.Next(1000000)
        ' The same id is used for material.id and relation.id, so the panel's article and the
        ' offered supplier both point at these rows. Cleanup deletes by that one id.
        Using c = Await StandIn.Database().OpenAsync()
            Await c.ExecuteAsync("INSERT INTO TALTENIX.material (id, call_id, descr_l1, unit, costprice) VALUES (@id, @code, N'Bout', N'st', 0)", New With {id, .code = $"BOUT{id}"})
            Await c.ExecuteAsync("INSERT INTO TALTENIX.relation (id, name, tp_supplier) VALUES (@id, N'Groothandel 40', 1)", New With {id})
        End Using
        Try
            ' The dialog offers only this relation, so setting the combo box's SelectedIndex to 0
            ' below picks it.
            Dim leveranciers As New List(Of Relaties.Keuze) From {New Relaties.Keuze With {.Waarde = id, .Tekst = "Groothandel 40"}}
            Dim paneel As New ArtikelLeveranciersPaneel(d, id, leveranciers, True, Function() Task.CompletedTask)
            ' A window with the dialog layer, as the main window has it.
            Dim laag As New Grid With {.IsVisible = False}
            Dim venster As New Window
            Dim namen As New NameScope
            ' The grid is registered as "DialoogLaag" in the window's name scope, and the test
            ' then looks for the dialog's controls inside that grid.
            NameScope.SetNameScope(venster, namen)
            namen.Register("DialoogLaag", laag)
            Dim basis As New Grid
            basis.Children.Add(paneel)
            basis.Children.Add(laag)
            venster.Content = basis
            venster.Show()

            ' The button text "+  Leverancier" has two spaces and must match exactly. The dialog
            ' opens asynchronously, hence the wait until a RadioButton shows up in the layer.
            paneel.GetLogicalDescendants().OfType(Of Button)().First(Function(b) "+  Leverancier".Equals(b.Content)) _
                .RaiseEvent(New RoutedEventArgs(Button.ClickEvent))
            Await WachtAsync(Function() laag.GetLogicalDescendants().OfType(Of RadioButton)().Any())
            laag.GetLogicalDescendants().OfType(Of ComboBox)().First().SelectedIndex = 0
            ' "Zelf invullen" selects typed entry, which is what makes the code, description and
            ' price boxes the ones that count.
            laag.GetLogicalDescendants().OfType(Of RadioButton)().First(Function(r) "Zelf invullen".Equals(r.Content)).IsChecked = True
            ' Code, description, gross price: the text boxes after the search box, in their order on screen.
            Dim vakken = laag.GetLogicalDescendants().OfType(Of TextBox)().Where(Function(t) t.Watermark Is Nothing OrElse Not t.Watermark.StartsWith("Zoek")).ToList()
            ' With the search box filtered out, index 0 is the code and index 2 the gross price.
            ' Index 1, the description, stays empty.
            vakken(0).Text = "B-40"
            ' With a dot, "12.50" must arrive as 12.5. If the dot were read as a thousands
            ' separator, it would become 1250.
            vakken(2).Text = "12.50"
            laag.GetLogicalDescendants().OfType(Of Button)().First(Function(b) "Bewaren".Equals(b.Content)) _
                .RaiseEvent(New RoutedEventArgs(Button.ClickEvent))

            ' The save runs asynchronously, so catalog_price is polled every 50 ms for up to 200
            ' tries. A null result (no row yet) keeps the loop going.
            Dim prijs As Double? = Nothing
            For wacht = 1 To 200
                Using c = Await StandIn.Database().OpenAsync()
                    prijs = Await c.ExecuteScalarAsync(Of Double?)("SELECT catalog_price FROM TALTENIX.mat_supplier WHERE mat_id = @id", New With {id})
                End Using
                If prijs.HasValue Then Exit For
                Await Task.Delay(50)
            Next
            ' GetValueOrDefault turns a missing row into 0, which fails the comparison. The last
            ' argument compares to four decimals.
            Assert.Equal(12.5, prijs.GetValueOrDefault(), 4)
        Finally
            ' Await is not allowed in a VB Finally block, so cleanup blocks on the open and runs
            ' the deletes synchronously. The mat_supplier row goes first, then the material and
            ' the relation.
            Using c = StandIn.Database().OpenAsync().GetAwaiter().GetResult()
                c.Execute("DELETE FROM TALTENIX.mat_supplier WHERE mat_id = @id", New With {id})
                c.Execute("DELETE FROM TALTENIX.material WHERE id = @id", New With {id})
                c.Execute("DELETE FROM TALTENIX.relation WHERE id = @id", New With {id})
            End Using
        End Try
    End Function

End Class
