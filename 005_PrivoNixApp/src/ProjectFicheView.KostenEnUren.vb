' Builds the costs and hours tabs of the project fiche. Each tab entry awaits a fill routine and
' then returns a container field that the fill routine has just given new Content. A fill routine
' fetches the project's lines for _id from the project service and builds a read-only, sortable
' DataGrid with fixed columns. It wraps the grid with Zoeklijst, passing a search-text selector
' and a summary function. It then puts the result under a toolbar in a two-row grid, and the
' bericht argument appears in that toolbar as muted text.
#Region "Imports"

Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Controls.Primitives
Imports Avalonia.Input
Imports Avalonia.Interactivity
Imports Avalonia.Media
Imports Avalonia.Markup.Xaml
Imports Avalonia.Platform.Storage
Imports Avalonia.Styling
Imports Avalonia.Threading
Imports AvaloniaEdit
Imports PrivoNix.Handleiding
Imports PrivoNix.Projecten
Imports PrivoNix.Werkplaats.Projecten.Detail

#End Region

Partial Public Class ProjectFicheView
    Inherits UserControl
    Implements IHerkenbaar, ILaadbaar

#Region "Tabbladen"

#Region "Kosten"

    ''' <summary>
    ''' Returns the long-lived _kostenVak rather than a new control, so the tab keeps one container
    ''' and only its Content changes on a refill.
    ''' </summary>
    Private Async Function KostenAsync() As Task(Of Control)
        Await VulKostenAsync("")
        Return _kostenVak
    End Function

    ''' <summary>
    ''' Every call builds a fresh grid, fresh buttons and a fresh CostsTab handler object, so
    ''' nothing wired by an earlier fill is reused.
    ''' </summary>
    Private Async Function VulKostenAsync(bericht As String) As Task
        Dim kosten As List(Of ProjectKostLijn) = Await _diensten.Projecten.KostenAsync(_id)

        Dim raster As New DataGrid With {.AutoGenerateColumns = False, .IsReadOnly = True,
                                           .CanUserSortColumns = True, .SelectionMode = DataGridSelectionMode.Single}
        Dim melding As TextBlock = Kaart.CreateTextBlock(bericht, "Muted")
        ' When MagIngeven is false, both cost buttons are hidden rather than disabled.
        Dim ingevenKnop As New Button With {.Content = "+  Kosten ingeven…", .IsVisible = MagIngeven}
        ingevenKnop.Classes.Add("Primary")
        ToolTip.SetTip(ingevenKnop, "Verkorte ingave: kosten die niet via een bestelbon, aankoopfactuur, werkbon of de voorraad komen (materiaal, materieel, onderaanneming, diversen).")
        ' CostsTab receives the status text, the grid and this view so that its two click handlers
        ' can reach them. The grid allows only single selection.
        Dim kostenTab As New CostsTab With {.StatusText = melding, .CostGrid = raster, .View = Me}
        AddHandler ingevenKnop.Click, AddressOf kostenTab.OnShowCostsClicked

        Dim verwijderKnop As New Button With {.Content = "Kostlijn verwijderen", .IsVisible = MagIngeven}
        verwijderKnop.Classes.Add("Secondary")
        ToolTip.SetTip(verwijderKnop, "Enkel een kostlijn die met de hand ingegeven werd en nog niet gefactureerd is.")
        AddHandler verwijderKnop.Click, AddressOf kostenTab.OnRemoveCostClicked

        raster.Columns.Add(Kolom.Tekst("Datum", "Datum", 100R, , "{0:dd/MM/yyyy}"))
        raster.Columns.Add(ProjectTaal.KolomInTaal(Kolom.Tekst("Soort", "Soort", 115R)))
        raster.Columns.Add(ProjectTaal.KolomInTaal(Kolom.Tekst("Bron", "Bron", 115R)))
        raster.Columns.Add(Kolom.Tekst("Document", "Document", 110R))
        raster.Columns.Add(Kolom.Lang("Omschrijving", "Omschrijving", 220R, , 3R))
        raster.Columns.Add(Kolom.Rechts("Aantal", "Aantal", "{0:#,##0.##}", 80R))
        raster.Columns.Add(Kolom.Tekst("Eenh.", "Eenheid", 60R))
        ' The three-section format shows positive amounts, then negative amounts with a minus
        ' sign, then zero as "€ 0".
        raster.Columns.Add(Kolom.Rechts("Kost", "Kost", "{0:€ #,##0.00;−€ #,##0.00;€ 0}", 110R))
        raster.Columns.Add(Kolom.Rechts("Verkoop", "Verkoop", "{0:€ #,##0.00;−€ #,##0.00;€ 0}", 110R))
        raster.Columns.Add(Kolom.Tekst("Doorrekenen", "Doorrekenen", 95R))
        raster.Columns.Add(ProjectTaal.KolomInTaal(Kolom.Tekst("Validatie", "Validatie", 115R)))

        ' The search text joins soort, bron, document, omschrijving and validatie. The summary
        ' counts the lines it receives and sums every Kost, but it sums Verkoop only where
        ' Doorrekenen is set. For example, costs 100 and 50 with sales 120 (passed on) and 60 (not
        ' passed on) give a cost total of 150 and 120 to pass on.
        Dim zoeklijst As Control = ProjectFicheView.Zoeklijst(Of ProjectKostLijn)(kosten, Function(r) $"{r.Soort} {r.Bron} {r.Document} {r.Omschrijving} {r.Validatie}",
                                                                 Function(l) VtF($"{l.Count} kostlijnen · kost {Fmt.Euro(l.Sum(Function(r) r.Kost))} · door te rekenen {Fmt.Euro(l.Where(Function(r) r.Doorrekenen).Sum(Function(r) r.Verkoop))}"),
                                                                 raster)

        ' Row 0 sizes to the toolbar and row 1 takes the remaining height for the searchable list.
        Dim zij As New Grid With {.RowDefinitions = New RowDefinitions("Auto,*")}
        zij.Children.Add(Balk(melding, ingevenKnop, verwijderKnop))
        Grid.SetRow(zoeklijst, 1)
        zij.Children.Add(zoeklijst)

        _kostenVak.Content = zij
    End Function

#End Region 'Kosten

#Region "Uren"

    Private Async Function UrenAsync() As Task(Of Control)
        Await VulUrenAsync("")
        Return _urenVak
    End Function

    Private Async Function VulUrenAsync(bericht As String) As Task
        Dim uren As List(Of ProjectUurLijn) = Await _diensten.Projecten.UrenAsync(_id)

        Dim basisbericht As TextBlock = Kaart.CreateTextBlock(bericht, "Muted")

        ' The hours button also shows when _diensten.Mag grants Wijzigen for 46, so hour entry can
        ' be allowed without MagIngeven.
        Dim ingevenKnop As New Button With {.Content = "+  Uren ingeven…", .IsVisible = MagIngeven OrElse _diensten.Mag(46, Aanmelding.Toegang.Wijzigen)}
        ingevenKnop.Classes.Add("Primary")
        ToolTip.SetTip(ingevenKnop, "Uren van één of meer medewerkers op dit project, voor de gekozen dagen (ploeg-ingave).")
        AddHandler ingevenKnop.Click, AddressOf OnBookHoursClick

        Dim grid As New DataGrid With {.AutoGenerateColumns = False, .IsReadOnly = True,
                                       .CanUserSortColumns = True}
        grid.Columns.Add(Kolom.Tekst("Datum", "Datum", 100R, , "{0:dd/MM/yyyy}"))
        grid.Columns.Add(Kolom.Tekst("Medewerker", "Medewerker", 160R))
        grid.Columns.Add(Kolom.Lang("Arbeid", "Arbeid", 180R, , 2R))
        grid.Columns.Add(Kolom.Rechts("Uren", "Uren", "{0:#,##0.00}", 70R))
        ' When GeenPersoneelskost is true, the Kost column is left out and the summarizer gets
        ' HideCosts, so staff cost stays hidden in both the grid and the summary line.
        Dim kostVerborgen As Boolean = GeenPersoneelskost
        If Not kostVerborgen Then _
            grid.Columns.Add(Kolom.Rechts("Kost", "Kost", "{0:€ #,##0.00;−€ #,##0.00;€ 0}", 105R))
        grid.Columns.Add(Kolom.Rechts("Verkoop", "Verkoop", "{0:€ #,##0.00;−€ #,##0.00;€ 0}", 105R))
        grid.Columns.Add(Kolom.Tekst("Doorrekenen", "Doorrekenen", 95R))
        grid.Columns.Add(Kolom.Tekst("Werkbon", "Document", 100R))
        grid.Columns.Add(ProjectTaal.KolomInTaal(Kolom.Tekst("Validatie", "Validatie", 110R)))
        grid.Columns.Add(Kolom.Lang("Opmerking", "Opmerking", 150R, , 2R))

        Dim samenvatter As New HoursSummarizer With {.HideCosts = kostVerborgen}
        ' The search text comes from JoinUurLijnFields, and the summary comes from the
        ' HoursSummarizer instance built just above.
        Dim zoeklijst As Control = ProjectFicheView.Zoeklijst(Of ProjectUurLijn)(uren, AddressOf JoinUurLijnFields,
                                                                AddressOf samenvatter.Summarize,
                                                                grid)

        Dim zij As New Grid With {.RowDefinitions = New RowDefinitions("Auto,*")}
        zij.Children.Add(Balk(basisbericht, ingevenKnop))
        ' VB names are case-insensitive, so a bare Grid here would resolve to the local variable
        ' grid, and the type has to be fully qualified.
        Avalonia.Controls.Grid.SetRow(zoeklijst, 1)
        zij.Children.Add(zoeklijst)

        _urenVak.Content = zij
    End Function

    ''' <summary>De zoektekst van een urenlijn: medewerker, arbeid, document, validatie en opmerking.</summary>
    Private Shared Function JoinUurLijnFields(r As ProjectUurLijn) As String
        Return $"{r.Medewerker} {r.Arbeid} {r.Document} {r.Validatie} {r.Opmerking}"
    End Function

#End Region 'Uren

#End Region 'Tabbladen

End Class
