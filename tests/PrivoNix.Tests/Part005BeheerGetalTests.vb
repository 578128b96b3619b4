Imports Avalonia.Controls
Imports Avalonia.Headless.XUnit
Imports Avalonia.Interactivity
Imports Avalonia.LogicalTree
Imports Dapper
Imports PrivoNix.App
Imports PrivoNix.Beheer

''' <summary>
''' Beheer's plain number fields: a Dutch decimal typed in a group's "Factor verkoopprijs 1" and saved with
''' Bewaren reaches the database as that number, not with the comma read as a thousands separator.
''' </summary>
Public Class Part005BeheerGetalTests

    Private Shared Async Function WachtAsync(klaar As Func(Of Boolean)) As Task
        For wacht = 1 To 200
            If klaar() Then Return
            Await Task.Delay(50)
        Next
    End Function

    <AvaloniaFact>
    Public Async Function EenNederlandsDecimaalGetalWordtBewaard() As Task
        Dim d = Await Part005BeheerTests.DienstenAsync()
        Dim groep = 37000000 + Random.Shared.Next(1000000)
        Using c = Await StandIn.Database().OpenAsync()
            Await c.ExecuteAsync("INSERT INTO TALTENIX.[group] (id, type_id, call_id, descr_l1, salesprice_1) VALUES (@groep, 3, @code, N'Factoren', 1)",
                                 New With {groep, .code = $"G{groep}"})
        End Using
        Try
            Dim paneel As New BeheerPaneel(d, BeheerDefinities.Van(BeheerSoort.Groep), d.Beheer.KeuzelijstenAsync(), groep)
            Dim venster As New Window With {.Content = paneel}
            venster.Show()
            Dim factor As TextBox = Nothing
            Await WachtAsync(Function()
                                 Dim label = paneel.GetLogicalDescendants().OfType(Of TextBlock)().FirstOrDefault(Function(t) t.Text = "Factor verkoopprijs 1")
                                 factor = TryCast(label?.Parent, StackPanel)?.Children.OfType(Of TextBox)().FirstOrDefault()
                                 Return factor IsNot Nothing
                             End Function)
            factor.Text = "1,3"
            ' As a user does: Bewaren once it lights up after the typing.
            Dim bewaren = paneel.GetLogicalDescendants().OfType(Of Button)().First(Function(b) "Bewaren".Equals(b.Content))
            Await WachtAsync(Function() bewaren.IsEnabled)
            bewaren.RaiseEvent(New RoutedEventArgs(Button.ClickEvent))
            Await WachtAsync(Function() paneel.GetLogicalDescendants().OfType(Of TextBlock)().Any(Function(t) t.Text = "Bewaard."))

            Using c = Await StandIn.Database().OpenAsync()
                Assert.Equal(1.3, Await c.ExecuteScalarAsync(Of Double)("SELECT salesprice_1 FROM TALTENIX.[group] WHERE id = @groep", New With {groep}), 4)
            End Using
        Finally
            Using c = StandIn.Database().OpenAsync().GetAwaiter().GetResult()
                c.Execute("DELETE FROM TALTENIX.[group] WHERE id = @groep", New With {groep})
            End Using
        End Try
    End Function

    ''' <summary>An element line's labour cost typed with a grouping comma, "1,234.5", counts as 1234.5 in cost and total.</summary>
    <Fact>
    Public Sub EenElementlijnLeestEenDuizendtalKomma()
        Dim rij As New ElementLijnRij(New ElementLijn With {.Type = 1, .Aantal = 1, .Norm = 1})
        rij.Loonkost = "1,234.5"
        Assert.Equal(1234.5, rij.Lijn.Totaal, 4)
    End Sub

    ''' <summary>A fiche's number field reads "1,234.5" as 1234.5, as "1.234,5" is.</summary>
    <Fact>
    Public Sub EenFichegetalLeestEenDuizendtalKomma()
        Dim g As Double
        Assert.True(Fichevelden.LeesGetal("1,234.5", g))
        Assert.Equal(1234.5, g, 4)
    End Sub

End Class
