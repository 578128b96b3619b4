Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Headless
Imports Avalonia.Headless.XUnit
Imports Avalonia.Interactivity
Imports Avalonia.LogicalTree
Imports Dapper
Imports PrivoNix.App
Imports PrivoNix.Data.Offertes
Imports PrivoNix.Offertes

<Assembly: AvaloniaTestApplication(GetType(Part005OfferteCalculatieTests))>

''' <summary>
''' The Calculatie dialog of a quote: the factors per kind and the open budget's rows typed there are
''' saved with the quote and show again when the quote is opened anew. The quote screen runs headless in a window
''' with the dialog layer, against the SQL Server stand-in.
''' </summary>
Public Class Part005OfferteCalculatieTests

    Public Shared Function BuildAvaloniaApp() As AppBuilder
        Return AppBuilder.Configure(Of Global.PrivoNix.App.App)().UseHeadless(New AvaloniaHeadlessPlatformOptions)
    End Function

    ''' <summary>The quote screen in a window with a dialog layer, as the main window has it, once loaded.</summary>
    Private Shared Async Function OpenAsync(d As Diensten, id As String) As Task(Of (Scherm As OfferteView, Laag As Grid))
        Dim scherm As New OfferteView(d, id)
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
        Await scherm.Geladen
        Return (scherm, laag)
    End Function

    Private Shared Sub Klik(binnen As ILogical, tekst As String)
        binnen.GetLogicalDescendants().OfType(Of Button)().First(Function(b) tekst.Equals(b.Content)) _
            .RaiseEvent(New RoutedEventArgs(Button.ClickEvent))
    End Sub

    ''' <summary>Opens the Calculatie dialog and gives its number boxes in their order on screen.</summary>
    Private Shared Function Calculatie(s As (Scherm As OfferteView, Laag As Grid)) As List(Of TextBox)
        Klik(s.Scherm, "Calculatie…")
        Return s.Laag.GetLogicalDescendants().OfType(Of TextBox)().ToList()
    End Function

    <AvaloniaFact>
    Public Async Function FactorenBlijvenNaBewarenEnHeropenen() As Task
        Dim d = Await Part005BeheerTests.DienstenAsync()
        Dim nieuw = Await NieuweOfferteAsync("Calculatieklant", "Calculatie")
        Dim klant = nieuw.Klant, id = nieuw.Id
        Try
            Dim s = Await OpenAsync(d, id)
            ' Boxes 1-7: material, labour, equipment, subcontracting, unit price, hours %, extra hours; then the
            ' open budget's three rows (factor, description).
            Dim vakken = Calculatie(s)
            For Each v In {(8, "5"), (9, "Risico"), (10, "2"), (11, "Algemeen"), (12, "8"), (13, "Winst")}
                vakken(v.Item1).Text = v.Item2
            Next
            s.Laag.GetLogicalDescendants().OfType(Of RadioButton)().Last().IsChecked = True
            Klik(s.Laag, "Methode toepassen…")
            s.Laag.GetLogicalDescendants().OfType(Of RadioButton)().First().IsChecked = True
            For i = 1 To 7
                vakken(i).Text = CStr(i * 10)
            Next
            Klik(s.Laag, "Overnemen")
            For wacht = 1 To 200
                If s.Scherm.GetLogicalDescendants().OfType(Of TextBlock)().Any(Function(t) If(t.Text, "").StartsWith("Calculatie bewaard")) Then Exit For
                Await Task.Delay(50)
            Next

            Dim terug = Calculatie(Await OpenAsync(d, id))
            Assert.Equal({"10", "20", "30", "40", "50", "60", "70", "5", "Risico", "2", "Algemeen", "8", "Winst"},
                         terug.Skip(1).Take(13).Select(Function(t) t.Text))
        Finally
            Verwijder(klant, id)
        End Try
    End Function

    ''' <summary>An empty km box on "Transport berekenen" gives the hint, as 0 km does, and no exception.</summary>
    <AvaloniaFact>
    Public Async Function TransportZonderKmGeeftDeHint() As Task
        Dim nieuw = Await NieuweOfferteAsync("Transportklant", "Transport")
        Dim klant = nieuw.Klant, id = nieuw.Id
        Try
            Dim s = Await OpenAsync(Await Part005BeheerTests.DienstenAsync(), id)
            Calculatie(s)
            Dim knop = s.Laag.GetLogicalDescendants().OfType(Of Button)().First(Function(b) "Transport berekenen".Equals(b.Content))
            CType(knop.Parent, StackPanel).Children.OfType(Of TextBox)().First().Text = ""
            Klik(s.Laag, "Transport berekenen")
            Assert.Contains(s.Scherm.GetLogicalDescendants().OfType(Of TextBlock)(), Function(t) t.Text = "Vul de kilometerafstand tot de werf en het aantal mensen in.")
        Finally
            Verwijder(klant, id)
        End Try
    End Function

    ''' <summary>A new customer and a new quote for it, as these tests start from.</summary>
    Private Shared Async Function NieuweOfferteAsync(naam As String, omschrijving As String) As Task(Of (Klant As Integer, Id As String))
        Dim klant As Integer
        Using c = Await StandIn.Database().OpenAsync()
            klant = Await c.ExecuteScalarAsync(Of Integer)("SELECT ISNULL(MAX(id), 0) + 1 FROM TALTENIX.relation")
            Await c.ExecuteAsync("INSERT INTO TALTENIX.relation (id, name, ref, tp_customer) VALUES (@klant, @naam, @ref, 1)", New With {klant, naam, .ref = $"K{klant}"})
        End Using
        Return (klant, Await New SqlOffertes(StandIn.Database()).NieuwAsync(klant, omschrijving, New NieuweOfferteOpties))
    End Function

    ''' <summary>Removes what <see cref="NieuweOfferteAsync"/> made and what the quote gathered.</summary>
    Private Shared Sub Verwijder(klant As Integer, id As String)
        Dim db = StandIn.Database()
        Using c = db.OpenAsync().GetAwaiter().GetResult()
            For Each tabel In {"estimate_calculation", "estimate_item", "estimate_lock"}
                c.Execute($"DELETE FROM TALTENIX.{tabel} WHERE estimate_id = @id", New With {id})
            Next
            c.Execute($"DELETE FROM TALTENIX.estimate WHERE id = @id; DELETE FROM TALTENIX.relation WHERE id = @klant;
DELETE FROM {db.Sys}erp_versie WHERE soort = N'offerte' AND nummer = @id", New With {id, klant})
        End Using
    End Sub

    ''' <summary>The quote's options pop-up: ticking "same articles" makes the list of what to adjust along usable.</summary>
    <AvaloniaFact>
    Public Async Function ZelfdeArtikelsAanvinkenMaaktDeLijstBruikbaar() As Task
        Dim was = OfferteOpties.Lees("ChangeSameArticles")
        OfferteOpties.Zet("ChangeSameArticles", False)
        Dim nieuw = Await NieuweOfferteAsync("Optieklant", "Opties")
        Dim klant = nieuw.Klant, id = nieuw.Id
        Try
            Dim s = Await OpenAsync(Await Part005BeheerTests.DienstenAsync(), id)
            Dim opties = s.Scherm.GetLogicalDescendants().OfType(Of Button)().Select(Function(b) TryCast(TryCast(b.Flyout, Flyout)?.Content, StackPanel)) _
                .First(Function(p) p IsNot Nothing AndAlso p.Children.OfType(Of CheckBox)().Any())
            Dim schakelaar = opties.Children.OfType(Of CheckBox)().First(Function(v) "Artikelen met dezelfde artikelnummers gelijktijdig aanpassen".Equals(v.Content))
            Dim lijst = CType(opties.Children(opties.Children.IndexOf(schakelaar) + 1), StackPanel)
            Assert.False(lijst.IsEnabled)

            schakelaar.IsChecked = True
            schakelaar.RaiseEvent(New RoutedEventArgs(Button.ClickEvent))

            Assert.True(lijst.IsEnabled)
        Finally
            OfferteOpties.Zet("ChangeSameArticles", was)
            Verwijder(klant, id)
        End Try
    End Function

End Class
