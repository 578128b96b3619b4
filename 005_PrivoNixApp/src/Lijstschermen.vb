Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Threading

''' <summary>
''' Wat de lijstschermen en hun fiches delen: de tekst van de terugknop, een lijstscherm dat op zijn
''' lijst opent, en een lijst die bij de terugkeer van een fiche opnieuw zoekt en de rij van daarnet
''' weer kiest.
''' </summary>
Public NotInheritable Class Lijstschermen

    Private Sub New()
    End Sub

    ''' <summary>"← Terug" naar het scherm van daarnet, anders "← Lijst".</summary>
    Public Shared Function TerugTekst(terugNaar As Control) As String
        Return If(terugNaar IsNot Nothing, "← Terug", "← Lijst")
    End Function

    ''' <summary>Het lijstscherm, op het tabblad met de lijst.</summary>
    Public Shared Function OpLijst(scherm As Control) As Control
        TryCast(scherm, ILijstScherm)?.ToonLijstTab()
        Return scherm
    End Function

    ''' <summary>
    ''' Komt het scherm terug in beeld (na een fiche), dan zoekt het opnieuw (herstart) en kiest het
    ''' de rij met dezelfde sleutel als toen het uit beeld ging.
    ''' </summary>
    Public Shared Sub VernieuwBijTerugkeer(scherm As Control, grid As DataGrid, sleutel As Func(Of Object, String), herstart As Action)
        Dim gekozen As String = Nothing
        Dim weg As Boolean
        AddHandler scherm.DetachedFromVisualTree,
            Sub(s, e)
                weg = True
                gekozen = If(grid.SelectedItem Is Nothing, Nothing, sleutel(grid.SelectedItem))
            End Sub
        AddHandler scherm.AttachedToVisualTree,
            Sub(s, e)
                If Not weg Then Return
                weg = False
                herstart()
            End Sub
        AddHandler grid.PropertyChanged,
            Sub(s, e)
                If e.Property IsNot DataGrid.ItemsSourceProperty OrElse gekozen Is Nothing Then Return
                Dim k = gekozen
                gekozen = Nothing
                ' Posted, so the grid has its new rows before one is chosen.
                Dispatcher.UIThread.Post(
                    Sub()
                        Dim rij = grid.ItemsSource?.Cast(Of Object)().FirstOrDefault(Function(r) sleutel(r) = k)
                        If rij Is Nothing Then Return
                        grid.SelectedItem = rij
                        grid.ScrollIntoView(rij, Nothing)
                    End Sub)
            End Sub
    End Sub

End Class
