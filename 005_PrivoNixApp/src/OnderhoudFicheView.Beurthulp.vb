' Adds to OnderhoudFicheView the handler that detaches a work order from a service visit, and a
' small context class for opening a visit's work order. The handler reads the selected visit, asks
' for confirmation, calls the maintenance service, and then reloads the owning view with a status
' message.
Imports Avalonia.Controls
Imports Avalonia.Interactivity
Imports Avalonia.Layout
Imports Avalonia.Media
Imports PrivoNix
Imports PrivoNix.Onderhoud

Partial Public Class OnderhoudFicheView
    Inherits UserControl

    Partial Friend NotInheritable Class BeurtGridHelper

        ' Loskoppelen maakt de beurt weer open, zonder de werkbon te wissen.
        Friend Async Sub OnDetachClicked(s As Object, e As RoutedEventArgs)
            Dim beurt = TryCast(Grid.SelectedItem, OnderhoudBeurt)
            ' A visit is skipped when none is selected or it has no work order.
            If beurt Is Nothing OrElse beurt.Werkbon = "" Then Return
            ' Only a dialog result of 1 continues; any other answer stops here.
            If Await Dialoog.VraagAsync(Owner, "Werkbon loskoppelen?",
                    VtF($"De beurt van {beurt.Datum:dd/MM/yyyy} is daarna weer open; werkbon {beurt.Werkbon} blijft bestaan."),
                    "Annuleren", "Loskoppelen") <> 1 Then Return

            ' The contract id and the visit date identify the visit.
            Await Owner._diensten.Onderhoud.BeurtLosmakenAsync(Owner._contract.Id, beurt.Datum)
            ' The message uses the work order number read before the reload.
            Await Owner.HerlaadAsync(VtF($"Beurt van {beurt.Datum:dd/MM/yyyy} losgekoppeld van werkbon {beurt.Werkbon}."))
        End Sub

    End Class

    Friend NotInheritable Class BeurtTapContext
        Public Beurt As OnderhoudBeurt
        Public Owner As BeurtGridHelper

        ' De werkbon van een gedane beurt, net zo te bekijken als die van
        ' een verkoopdocument.
        Friend Function BuildWerkbonView() As Control
            ' Reaches the view's services through the helper's own Owner.
            Return VerkoopdocumentView.Werkbon(Owner.Owner._diensten, Beurt.Werkbon)
        End Function
    End Class

End Class
