' Builds the tab of open invoices fetched from the package and routes button clicks to async
' loading, comparison and check-mark routines. The fetch button calls LaadOpenstaandAsync, and
' this tab defines the columns of the shared _oGrid, with _oMelding in a panel after it.
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Controls.Primitives
Imports Avalonia.Interactivity
Imports Avalonia.Layout
Imports PrivoNix.Boekhouding

Partial Public Class BoekhoudingView
    Inherits UserControl

    Private Async Sub OnShowLatestClick(s As Object, e As RoutedEventArgs)
        Await ToonLaatsteInhoudAsync()
    End Sub

    Private Function OpenstaandTab() As Control
        Dim ophalen = Knop("Ophalen uit het pakket", False)
        AddHandler ophalen.Click, Async Sub(s As Object, e As RoutedEventArgs)
                                     Await LaadOpenstaandAsync()
                                 End Sub

        ' Tab-specifieke kolommen.
        _oGrid.Columns.Clear()
        ' The columns are cleared first because _oGrid is a field reused across calls, so
        ' rebuilding the tab would otherwise stack duplicate columns.
        _oGrid.Columns.Add(Kolom.Tekst("Factuur", "Factuurnummer", 120, 0, Nothing))
        _oGrid.Columns.Add(Kolom.Lang("Klant", "Klant", 160, Nothing, 2, False))
        _oGrid.Columns.Add(Kolom.Tekst("Vervalt", "Vervaldatum", 130, 0, "{0:dd/MM/yyyy}"))
        ' Positive amounts get grouping and two decimals, negatives get a leading minus before the
        ' euro sign, and exactly zero shows as € 0.
        _oGrid.Columns.Add(Kolom.Rechts("Bedrag", "Bedrag", "{0:€ #,##0.00;−€ #,##0.00;€ 0}", 130, False))
        _oGrid.Columns.Add(Kolom.Rechts("Nog open", "Saldo", "{0:€ #,##0.00;−€ #,##0.00;€ 0}", 130, False))
        _oGrid.Columns.Add(Kolom.Badge(Of PakketOpenPost)(
            "In TALTENIX",
            Function(p)
                ' Not found wins over the paid flag, so a post missing there is never labelled
                ' Betaald or Open.
                If Not p.GevondenInTaltenix Then Return "Niet gevonden"
                Return If(p.BetaaldInTaltenix, "Betaald", "Open")
            End Function, 120))

        Dim boven As New StackPanel() With {.Spacing = 6, .Margin = New Thickness(0, 10, 0, 0)}
        boven.Children.Add(Ouder.Los(_oMelding))

        Return Paneel(Rij(ophalen), _oGrid, boven)
    End Function

    Private Async Sub OnCompareClick(s As Object, e As RoutedEventArgs)
        Await VergelijkAsync()
    End Sub

    Private Async Sub OnCheckAllClick(s As Object, e As RoutedEventArgs)
        Await VinkjeZettenAsync()
    End Sub

    Private Async Sub OnUncheckAllClick(s As Object, e As RoutedEventArgs)
        Await VinkjeWegAsync()
    End Sub

End Class
