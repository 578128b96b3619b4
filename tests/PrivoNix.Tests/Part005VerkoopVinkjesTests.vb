Imports Avalonia.Controls
Imports Avalonia.Headless.XUnit
Imports Avalonia.Interactivity
Imports Avalonia.LogicalTree
Imports Dapper
Imports PrivoNix.App
Imports PrivoNix.Data.Documenten
Imports PrivoNix.Documenten

''' <summary>
''' A sales document's header tick boxes: "Betaald" ticked on an invoice's screen and saved with Bewaren
''' reaches the invoice in the database. The invoice screen runs headless in a window, against the SQL Server stand-in.
''' Also the screen built without services or without a source, as its constructor allows: it shows, and takes a date.
''' </summary>
Public Class Part005VerkoopVinkjesTests

    <AvaloniaFact>
    Public Async Function BetaaldAangevinktOpHetSchermWordtBewaard() As Task
        Dim db = StandIn.Database()
        Dim klant = Await Part005VerkoopTests.KlantAsync("Klant Vinkjes")
        Dim facturen As New SqlFacturen(db)
        Dim nummer = (Await facturen.BewaarAsync(Await facturen.NieuwAsync(klant, FactuurSoort.Factuur))).Nummer
        Try
            Dim scherm = VerkoopdocumentView.Factuur(Await Part005BeheerTests.DienstenAsync(), nummer)
            Call New Window With {.Content = scherm}.Show()
            Dim betaald As CheckBox = Nothing
            For wacht = 1 To 200
                betaald = scherm.GetLogicalDescendants().OfType(Of CheckBox)().FirstOrDefault(Function(v) "betaald".Equals(v.Tag))
                If betaald IsNot Nothing Then Exit For
                Await Task.Delay(50)
            Next
            betaald.IsChecked = True
            scherm.FindControl(Of Button)("BtnBewaar").RaiseEvent(New RoutedEventArgs(Button.ClickEvent))
            For wacht = 1 To 200
                If If(scherm.FindControl(Of TextBlock)("TxtMelding").Text, "").StartsWith("Bewaard") Then Exit For
                Await Task.Delay(50)
            Next

            Using c = Await db.OpenAsync()
                Assert.Equal(1, Await c.ExecuteScalarAsync(Of Integer)("SELECT ISNULL(fl_paid, 0) FROM TALTENIX.invoice WHERE id = @nummer AND relation_id = @klant", New With {nummer, klant}))
            End Using
        Finally
            Using c = db.OpenAsync().GetAwaiter().GetResult()
                c.Execute($"DELETE FROM TALTENIX.txt WHERE txt_id IN (SELECT project_address FROM TALTENIX.invoice WHERE id = @nummer AND relation_id = @klant);
DELETE FROM TALTENIX.invoice_line WHERE invoice_id = @nummer AND type = 1; DELETE FROM TALTENIX.invoice WHERE id = @nummer AND relation_id = @klant;
DELETE FROM TALTENIX.relation WHERE id = @klant; DELETE FROM {db.Sys}erp_versie WHERE soort = N'factuur' AND nummer = @nummer", New With {nummer, klant})
            End Using
        End Try
    End Function

    <AvaloniaFact>
    Public Sub EenOfferteZonderDienstenToontZich()
        Dim scherm As New VerkoopdocumentView(Nothing, New OfferteBron(Nothing), "")
        Call New Window With {.Content = scherm}.Show()
        Assert.Equal("OfferteBron", scherm.Bronsoort)
    End Sub

    <AvaloniaFact>
    Public Sub EenDatumKiezenOpEenSchermZonderBron()
        Dim scherm As New VerkoopdocumentView()
        Call New Window With {.Content = scherm}.Show()
        ' A handler added after the screen's own runs only when the screen's handler finished.
        Dim gezien As Date? = Nothing
        Dim datum = scherm.FindControl(Of CalendarDatePicker)("DatDatum")
        AddHandler datum.SelectedDateChanged, Sub() gezien = datum.SelectedDate
        datum.SelectedDate = New Date(2024, 5, 1)
        Avalonia.Threading.Dispatcher.UIThread.RunJobs()
        Assert.Equal(CType(New Date(2024, 5, 1), Date?), gezien)
    End Sub

End Class
