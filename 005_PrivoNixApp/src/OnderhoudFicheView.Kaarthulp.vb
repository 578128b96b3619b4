' Small helper classes nested in the maintenance-contract view, each holding the state that an
' event handler or callback needs so it can be bound as an instance method. Several of them keep
' an Owner reference and read or write the view's private fields, such as the contract, the amount
' boxes and the services. Grid helpers advance row counters or scroll a selection into view, and
' filters compare against a stored number. The async handlers save pending edits, call the
' maintenance service and then reload the view with a translated status message.
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Controls.Documents
Imports Avalonia.Controls.Primitives
Imports Avalonia.Input
Imports Avalonia.Interactivity
Imports Avalonia.Layout
Imports Avalonia.Media
Imports Avalonia.Threading
Imports PrivoNix.Documenten
Imports PrivoNix.Onderhoud
Imports PrivoNix.Relaties
Imports Velopack
Partial Public Class OnderhoudFicheView
    Inherits UserControl
    Implements IHerkenbaar, ILaadbaar

    Partial Friend NotInheritable Class BouwContext
        Public Contract As Onderhoudscontract
        Public Owner As OnderhoudFicheView

        ''' <summary>
        ''' Sets _gewijzigd to Contract.Nieuw, so only a new contract starts out marked as changed.
        ''' The flags are set before _stappen.Begin runs.
        ''' </summary>
        Friend Sub ApplyLoadedContract()
            Owner._vullen = False
            Owner._gewijzigd = Contract.Nieuw
            Owner._stappen.Begin()
        End Sub
    End Class

    Friend NotInheritable Class GridRowAdder
        Public RowGrid As Grid
        Public NextRow As Integer
        Public NextColumn As Integer

        ''' <summary>
        ''' Passing Nothing leaves RowGrid as Nothing and both counters at 0.
        ''' </summary>
        Public Sub New(other As GridRowAdder)
            If other IsNot Nothing Then
                RowGrid = other.RowGrid
                NextRow = other.NextRow
                NextColumn = other.NextColumn
            End If
        End Sub

        ''' <summary>
        ''' Every call adds two auto-height rows and resets the column. For example, with NextRow at
        ''' 4 the next row starts at 6 in column 0. RowGrid must be set before this is called.
        ''' </summary>
        Friend Sub AddGridRows()
            RowGrid.RowDefinitions.Add(New RowDefinition(GridLength.Auto))
            RowGrid.RowDefinitions.Add(New RowDefinition(GridLength.Auto))
            NextRow = NextRow + 2
            NextColumn = 0
        End Sub
    End Class

    Friend NotInheritable Class KeuzeFilterState
        Public GezochteWaarde As Integer

        ''' <summary>
        ''' Gives the same result as MatchesWaardeFallback: an exact match on Waarde.
        ''' </summary>
        Friend Function MatchesWaarde(k As Keuze) As Boolean
            Return k.Waarde = GezochteWaarde
        End Function

        Friend Function MatchesWaardeFallback(k As Keuze) As Boolean
            Return k.Waarde = GezochteWaarde
        End Function
    End Class

    Friend NotInheritable Class FacturatieKaartScope
        Public TotalText As TextBlock
        Public Changed As NoArgAction
        Public Owner As OnderhoudFicheView

        ''' <summary>
        ''' Only TotalText and Changed are copied, so Owner must be assigned before UpdateTotalText
        ''' runs.
        ''' </summary>
        Public Sub New(other As FacturatieKaartScope)
            If other IsNot Nothing Then
                TotalText = other.TotalText
                Changed = other.Changed
            End If
        End Sub

        ''' <summary>
        ''' Both boxes must parse. For example, an amount of 50 with 12 invoices per year shows
        ''' Fmt.Prijs(600) followed by "per jaar". If either box fails to parse, the text is
        ''' cleared.
        ''' </summary>
        Friend Sub UpdateTotalText()
            Dim bedrag As Double, facturen As Double
            If Fichevelden.LeesGetal(Owner._bedrag.Text, bedrag) AndAlso Fichevelden.LeesGetal(Owner._facturenPerJaar.Text, facturen) Then
                TotalText.Text = VertaalFuncties.VtF($"{Fmt.Prijs(bedrag * facturen)} per jaar")
                Return
            End If
            TotalText.Text = ""
        End Sub

        ''' <summary>
        ''' Both text-change handlers only invoke Changed, so the subscriber decides what to
        ''' recompute. Changed must be non-null.
        ''' </summary>
        Friend Sub OnBedragChanged(s As Object, e As TextChangedEventArgs)
            Changed.Invoke()
        End Sub

        Friend Sub OnFacturenChanged(s As Object, e As TextChangedEventArgs)
            Changed.Invoke()
        End Sub
    End Class

    Friend NotInheritable Class AfleveradresFilter
        Public Volgnr As Integer

        Friend Function MatchesVolgnr(x As Afleveradres) As Boolean
            ' A Volgnr of 0 or less never matches, even if an address carries that same number.
            Return x.Volgnr = Volgnr AndAlso Volgnr > 0
        End Function
    End Class

    Friend NotInheritable Class BestandenTabHeader
        Public Tab As TabItem

        Friend Sub SetHeader(n As Integer)
            ' For example, n = 3 gives the translated "Bestanden (3)". A value of zero or less
            ' shows the plain header.
            Tab.Header = If(n > 0, VertaalFuncties.VtF($"Bestanden ({n})"), "Bestanden")
        End Sub
    End Class

    Friend NotInheritable Class AsyncEventHandlers
        Public IsFacturen As Boolean
        Public Owner As OnderhoudFicheView

        ''' <summary>
        ''' If there are unsaved edits and saving fails, nothing is added. A non-empty Item2 is
        ''' shown translated in place of the count message.
        ''' </summary>
        Friend Async Sub OnSaveAndReloadClicked(s As Object, e As RoutedEventArgs)
            If Owner._gewijzigd AndAlso Not Await Owner.BewaarAsync() Then Return

            Dim resultaat = Await Owner._diensten.Onderhoud.KalenderAanvullenAsync(Owner._contract.Id, IsFacturen)
            Await Owner.HerlaadAsync(If(resultaat.Item2 <> "",
                                        VertaalFuncties.Vt(resultaat.Item2),
                                        If(IsFacturen,
                                           VertaalFuncties.VtF($"{resultaat.Item1} geplande facturen toegevoegd."),
                                           VertaalFuncties.VtF($"{resultaat.Item1} beurten toegevoegd."))))
        End Sub

        Friend Async Sub OnDeletePlannedClicked(s As Object, e As RoutedEventArgs)
            ' The date picker starts at the contract's Opgezegd date when it has one, and
            ' otherwise at today.
            Dim datumKiezer As New CalendarDatePicker With {
                .SelectedDate = If(Owner._contract.Opgezegd, Date.Today),
                .SelectedDateFormat = CalendarDatePickerFormat.Short,
                .Width = 160}
            Dim inhoud As New StackPanel With {.Spacing = 8}
            inhoud.Children.Add(Kaart.CreateTextBlock(If(IsFacturen, "Alle nog niet gefactureerde facturen vanaf deze datum worden verwijderd.", "Alle beurten zonder werkbon vanaf deze datum worden verwijderd."), "Muted"))
            inhoud.Children.Add(datumKiezer)

            ' Index 1 is the "Verwijderen" button. Cancelling, or clearing the date, leaves
            ' everything untouched.
            If Await Dialoog.ToonAsync(Owner, If(IsFacturen, "Geplande facturen verwijderen", "Geplande beurten verwijderen"), inhoud, 480, {"Annuleren", "Verwijderen"}) = 1 AndAlso datumKiezer.SelectedDate.HasValue Then
                Dim aantal = Await Owner._diensten.Onderhoud.VerwijderGeplandAsync(Owner._contract.Id, IsFacturen, datumKiezer.SelectedDate.Value)
                Await Owner.HerlaadAsync(If(IsFacturen,
                                            VertaalFuncties.VtF($"{aantal} geplande facturen verwijderd vanaf {datumKiezer.SelectedDate.Value:dd/MM/yyyy}."),
                                            VertaalFuncties.VtF($"{aantal} beurten verwijderd vanaf {datumKiezer.SelectedDate.Value:dd/MM/yyyy}.")))
            End If
        End Sub
    End Class

    Friend NotInheritable Class FacturenGridScope
        Public Grid As DataGrid
        Public Rows As List(Of (Datum As Date, Bedrag As Double, Factuur As String, Toestand As String, ToestandTekst As String))
        Public Index As Integer

        Friend Sub ScrollToRow()
            ' Scrolls to the row two places above Index, clamped at 0. For example, Index 1
            ' scrolls to row 0, while Index 5 scrolls to row 3.
            Grid.ScrollIntoView(Rows(Math.Max(0, Index - 2)), Nothing)
        End Sub
    End Class

    Partial Friend NotInheritable Class BeurtGridHelper
        Public Grid As DataGrid
        Public SelectedIndex As Integer
        Public Beurten As List(Of OnderhoudBeurt)
        Public Action As ResultFunc(Of Task)
        Public Owner As OnderhoudFicheView

        Friend Sub SelectAndScroll()
            Grid.SelectedIndex = SelectedIndex
            ' Selects first, then scrolls to the beurt up to two rows above it, using the same
            ' clamping as the invoice grid.
            Grid.ScrollIntoView(Beurten(Math.Max(0, SelectedIndex - 2)), Nothing)
        End Sub

        ''' <summary>
        ''' With no selected beurt, nothing happens. An existing werkbon is opened through
        ''' GaMetTerug with a builder from BeurtTapContext. A new werkbon is only created when _mag
        ''' is true.
        ''' </summary>
        Friend Async Function CreateWerkbonAsync() As Task
            Dim context As New BeurtTapContext()
            context.Owner = Me
            context.Beurt = TryCast(Grid.SelectedItem, OnderhoudBeurt)
            If context.Beurt Is Nothing Then Return
            If context.Beurt.Werkbon <> "" Then
                Owner._diensten.GaMetTerug(New Func(Of Control)(AddressOf context.BuildWerkbonView), Owner)
            ElseIf Owner._mag Then
                Await Owner.WerkbonMakenAsync(context.Beurt.Datum)
            End If
        End Function

        Friend Async Sub OnBeurtTapped(s As Object, e As TappedEventArgs)
            ' Runs whatever Action was assigned, typically CreateWerkbonAsync.
            Await Action.Invoke()
        End Sub

        Friend Async Sub OnCreateWerkbonClicked(s As Object, e As RoutedEventArgs)
            Dim beurt = TryCast(Grid.SelectedItem, OnderhoudBeurt)
            ' Unlike CreateWerkbonAsync, this rejects a beurt that already has a werkbon with a
            ' message instead of opening it, and it does not check _mag.
            If beurt Is Nothing OrElse beurt.Werkbon <> "" Then
                Owner.Melding("Kies eerst een beurt zonder werkbon.")
                Return
            End If
            Await Owner.WerkbonMakenAsync(beurt.Datum)
        End Sub
    End Class

End Class
