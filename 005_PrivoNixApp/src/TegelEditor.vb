''' <summary>
''' Offers only a shared dialog helper; the private constructor blocks instances. A new tile gets
''' defaults from the "erp:facturen" dataset, or from the first dataset if that one is absent, with
''' shape "kpi". An existing tile is edited as a copy, so cancelling leaves the caller's tile
''' unchanged. The edited copy is returned only when the dialog result is 1; otherwise the result is
''' Nothing.
''' </summary>
Public NotInheritable Class TegelEditor

    Private Sub New()
    End Sub

    Public Shared Async Function ToonAsync(vanaf As Avalonia.Controls.Control, d As Diensten, datasets As List(Of Dashboards.DashboardDataset), tegel As Dashboards.DashboardTegel) As Task(Of Dashboards.DashboardTegel)
        Dim werktegel As Dashboards.DashboardTegel

        If tegel Is Nothing Then
            'Een nieuwe tegel start met een sensible standaardinstelling.
            Dim eerste = datasets.FirstOrDefault(Function(x) x.Sleutel = "erp:facturen")
            ' When tegel is Nothing, datasets must hold at least one entry, since index 0 is read.
            If eerste Is Nothing Then eerste = datasets(0)
            werktegel = New Dashboards.DashboardTegel() With {
                .Instelling = New Dashboards.TegelInstelling() With {
                            .Dataset = eerste.Sleutel,
                            .Vorm = "kpi",
                            .Maat = eerste.StandaardMaat,
                            .Groep = eerste.StandaardGroep,
                            .Periode = eerste.StandaardPeriode}}
        Else
            werktegel = tegel.Kopie()
        End If

        Dim paneel As New TegelEditorPaneel(d, datasets, werktegel)
        Dim keuze = Await Dialoog.ToonAsync(
            vanaf,
            If(tegel Is Nothing, "Nieuwe tegel", "Tegel instellen"),
            paneel,
            1080,
            "Annuleren",
            "Bewaren")

        ' Lees runs only on result 1, just before werktegel is returned.
        If keuze <> 1 Then Return Nothing
        paneel.Lees()
        Return werktegel
    End Function

End Class
