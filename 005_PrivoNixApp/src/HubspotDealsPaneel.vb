Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Controls.Primitives
Imports Avalonia.Input
Imports Avalonia.Layout
Imports Avalonia.Media
Imports Avalonia.Threading
Imports PrivoNix.Relaties

''' <summary>
''' Het HubSpot-tabblad van een klantkaart: alle deals van de klant. Bovenaan de KPI's
''' (open pijplijn, gewogen verwachting, gewonnen/verloren dit jaar en het jaar ervoor);
''' eronder de deals zelf. Een dubbelklik op een deal opent hem in HubSpot.
''' </summary>
Public Class HubspotDealsPaneel
    Inherits UserControl

    Private ReadOnly _diensten As Diensten
    Private ReadOnly _relatieId As Integer
    Private ReadOnly _btw As String
    Private ReadOnly _aantalOpen As Action(Of Integer)

    Public Sub New(diensten As Diensten, relatieId As Integer, btw As String,
                   aantalOpen As Action(Of Integer))
        _diensten = diensten
        _relatieId = relatieId
        _btw = btw
        _aantalOpen = aantalOpen
        Content = Kaart.Laden("Deals ophalen bij HubSpot…")
        ' A constructor cannot await, so loading is posted to the UI thread; the "loading"
        ' placeholder shows first, and the later Content changes happen on the UI thread.
        Dispatcher.UIThread.Post(Async Sub()
                                     Await LaadAsync()
                                 End Sub)
    End Sub

    Private Async Function LaadAsync() As Task
        Dim reactie As HubspotDeals
        Try
            reactie = Await _diensten.Hubspot.DealsAsync(_relatieId, _btw)
        Catch ex As Exception
            ' On failure the error text replaces the placeholder and _aantalOpen is never called.
            Content = Kaart.CreateTextBlock(Vt("HubSpot lezen lukte niet: ") & ex.Message, "Muted")
            Exit Function
        End Try

        ' Het aantal open deals alvast doorgeven (dat mag ook al wanneer er nog geen deals zijn).
        _aantalOpen?.Invoke(reactie.Open.Count)

        Dim stapel As New StackPanel With {.Spacing = 12, .Margin = New Thickness(0, 0, 14, 14)}

        ' Bedrijf: knop naar HubSpot bovenaan. De knop rechts in de kop zodat
        ' de tekst ernaast de rest van de beschikbare breedte krijgt — in een klein venster
        ' mag hij dan wegvouwen i.p.v. de knop buiten beeld te duwen.
        Dim bedrijfKop As New DockPanel()
        ' Without a company URL there is no button, and the text takes the full width.
        If reactie.BedrijfUrl <> "" Then
            Dim bedrijfKnop As New Button With {.Content = "Bedrijf openen in HubSpot ↗"}
            bedrijfKnop.Classes.Add("Secondary")
            AddHandler bedrijfKnop.Click, Sub(o, e) ContactLinks.Open(reactie.BedrijfUrl)
            DockPanel.SetDock(bedrijfKnop, Dock.Right)
            bedrijfKop.Children.Add(bedrijfKnop)
        End If
        ' Without a company only Melding is shown, as is. With a company, the summary is shown,
        ' with Melding appended only when it is not empty.
        Dim melding = Kaart.CreateTextBlock(If(reactie.BedrijfId = "", reactie.Melding,
                              VtF($"HubSpot-bedrijf {reactie.BedrijfNaam}, gevonden op {Vt(reactie.GevondenOp)}  ·  {reactie.Deals.Count} deals, {reactie.Open.Count} open") &
                              If(reactie.Melding <> "", "  ·  " & Vt(reactie.Melding), "")), "Muted")
        melding.TextWrapping = TextWrapping.Wrap
        melding.VerticalAlignment = VerticalAlignment.Center
        bedrijfKop.Children.Add(melding)
        stapel.Children.Add(bedrijfKop)

        ' Geen deals (of geen bedrijf) — duidelijke uitleg.
        If reactie.BedrijfId = "" OrElse reactie.Deals.Count = 0 Then
            ' No company: the header alone explains why. A company without deals: an explicit
            ' empty state.
            If reactie.BedrijfId <> "" Then
                stapel.Children.Add(Kaart.Leeg("Geen deals voor deze klant in HubSpot.", "zoeken"))
            End If
            Content = New ScrollViewer With {.Content = stapel}
            Exit Function
        End If

        ' Kengetallen van de open pijplijn, en wat er dit jaar en vorig jaar dicht is gegaan.
        Dim jaar As Integer = Date.Today.Year
        ' Counted only among open deals; the note appears only when at least one deal is past its
        ' close date.
        Dim teLaat = reactie.Open.Count(Function(d) d.IsTeLaat)
        Dim kpis As New UniformGrid With {.Columns = 4, .Margin = New Thickness(0, 0, -12, 0)}
        kpis.Children.Add(Kaart.KpiCard("Open", Fmt.Euro(reactie.OpenBedrag),
                                     $"{reactie.Open.Count} deals" & If(teLaat > 0, VtF($" · {teLaat} voorbij de sluitdatum"), ""),
                                     "Het bedrag van alle open deals.", "#5F6773", "#0A72C2"))
        kpis.Children.Add(Kaart.KpiCard("Gewogen", Fmt.Euro(reactie.Gewogen), "open × de kans van de fase",
                                     "Wat je van de open deals mag verwachten: elk bedrag maal zijn kans.", "#5F6773", "#E3A21A"))
        ' The year comes from today's date; the previous year's total is shown as the subline for
        ' comparison.
        kpis.Children.Add(Kaart.KpiCard(VtF($"Gewonnen {jaar}"), Fmt.Euro(reactie.GewonnenIn(jaar)), $"{jaar - 1}: {Fmt.Euro(reactie.GewonnenIn(jaar - 1))}",
                                     "Deals gewonnen met een sluitdatum in dit jaar.", "#5F6773", "#81C019"))
        kpis.Children.Add(Kaart.KpiCard(VtF($"Verloren {jaar}"), Fmt.Euro(reactie.VerlorenIn(jaar)), $"{jaar - 1}: {Fmt.Euro(reactie.VerlorenIn(jaar - 1))}",
                                     "Deals verloren met een sluitdatum in dit jaar.", "#5F6773", "#D64545"))
        stapel.Children.Add(kpis)

        ' De deals.
        Dim grid As New DataGrid With {
            .AutoGenerateColumns = False, .IsReadOnly = True, .SelectionMode = DataGridSelectionMode.Single,
            .CanUserSortColumns = True, .MaxHeight = 620, .ItemsSource = reactie.Deals}
        grid.Columns.Add(Kolom.Badge(Of HubspotDeal)("", Function(d) d.Toestand, 120))
        ' Columns bind by property name as a string, so renaming a HubspotDeal property silently
        ' leaves its column empty.
        grid.Columns.Add(Kolom.Lang("Deal", "Naam", 240, Nothing, 3, True))
        ' The three format sections are positive, negative (with a real minus sign) and zero, so
        ' zero shows as "€ 0".
        grid.Columns.Add(Kolom.Rechts("Bedrag", "Bedrag", "{0:€ #,##0;−€ #,##0;€ 0}", 110, False))
        grid.Columns.Add(Kolom.Lang("Fase", "Fase", 150, Nothing, 2, True))
        grid.Columns.Add(Kolom.Rechts("Kans", "Kans", "{0:0} %", 70, False))
        grid.Columns.Add(Kolom.Tekst("Sluitdatum", "Sluitdatum", 105, 0, "{0:dd/MM/yyyy}"))
        grid.Columns.Add(Kolom.Lang("Eigenaar", "Eigenaar", 130, Nothing, 1, True))
        ' Alleen de kolommen die iets te vertellen hebben.
        If reactie.Deals.Any(Function(d) d.VolgendeStap <> "") Then grid.Columns.Add(Kolom.Lang("Volgende stap", "VolgendeStap", 180, Nothing, 2, True))
        If reactie.Deals.Any(Function(d) d.Soort <> "") Then grid.Columns.Add(Kolom.Tekst("Soort", "Soort", 110, 0, Nothing))
        ' Only shown when the deals span more than one pipeline; with a single pipeline the column
        ' would repeat one value.
        If reactie.Deals.Select(Function(d) d.Pipeline).Distinct().Count() > 1 Then grid.Columns.Add(Kolom.Tekst("Pipeline", "Pipeline", 130, 0, Nothing))
        grid.Columns.Add(Kolom.Tekst("Aangemaakt", "Aangemaakt", 105, 0, "{0:dd/MM/yyyy}"))

        ' Verrijking in een tooltip: wat er verder in HubSpot bekend is van een deal — geen
        ' extra kolom.
        AddHandler grid.LoadingRow, Sub(o, e)
                                        Dim d = TryCast(e.Row.DataContext, HubspotDeal)
                                        If d IsNot Nothing Then
                                            ' Empty parts are dropped before joining, so there are
                                            ' no blank lines between the description, the loss
                                            ' reason and the change date.
                                            Dim tip = String.Join(vbLf, {d.Omschrijving, If(d.RedenVerloren <> "", Vt("Verloren: ") & d.RedenVerloren, ""),
                                                                              If(d.Gewijzigd.HasValue, VtF($"Laatst gewijzigd {d.Gewijzigd:dd/MM/yyyy}"), "")}.Where(Function(x) x <> ""))
                                            ' Nothing, not an empty string, so a deal without
                                            ' details shows no tooltip. Every loaded row gets its
                                            ' tip set again, so a reused row doesn't keep the
                                            ' previous deal's tip.
                                            ToolTip.SetTip(e.Row, If(tip = "", CObj(Nothing), tip))
                                        End If
                                    End Sub
        EnterOpent.Aan(grid)
        AddHandler grid.DoubleTapped, Sub(o, e)
                                          ' Uses the selected deal, and a deal without a Url does
                                          ' nothing.
                                          Dim d = TryCast(grid.SelectedItem, HubspotDeal)
                                          If d IsNot Nothing AndAlso d.Url <> "" Then ContactLinks.Open(d.Url)
                                      End Sub

        stapel.Children.Add(grid)
        stapel.Children.Add(Kaart.CreateTextBlock("Dubbelklik opent de deal in HubSpot. Ga met de muis over een deal voor de omschrijving en (bij verloren) de reden.", "Muted"))
        Content = New ScrollViewer With {.Content = stapel}
    End Function
End Class
