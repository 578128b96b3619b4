' Shows one stock article's card: it loads the article's stock record and movement history, then
' builds a header, a per-location grid, an optional reservation list and a history grid. The
' constructor shows a loading placeholder and posts LaadAsync to the UI thread. LaadAsync fetches
' both data sets and hands them to Bouw, which replaces Content with the finished layout. The
' Geladen task completes after the first load attempt, whether that attempt succeeded, found
' nothing or failed. The add/remove and move buttons open dialogs and then call LaadAsync again,
' so the whole layout is rebuilt after each change.
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Layout
Imports Avalonia.Threading

''' Fiche-weergave van één artikel: totale voorraad per locatie, de
''' reservaties en de historiek.
Public Class VoorraadFicheView
    Inherits UserControl
    Implements ILaadbaar

    Private ReadOnly _diensten As Diensten
    Private ReadOnly _artId As Integer
    Private ReadOnly _artType As Integer
    ''' <summary>
    ''' Target for the back button; when Nothing, the button builds a fresh stock list instead.
    ''' </summary>
    Private ReadOnly _terugNaar As Control
    ''' <summary>
    ''' Completed by the Finally block in LaadAsync; backs the Geladen property.
    ''' </summary>
    Private ReadOnly _klaar As New TaskCompletionSource(Of Boolean)()

    Public ReadOnly Property Geladen As Task Implements ILaadbaar.Geladen
        Get
            Return _klaar.Task
        End Get
    End Property

    Private Sub Bouw(ByVal f As Erp.Voorraad.VoorraadFiche, ByVal hist As List(Of Erp.Voorraad.VoorraadBeweging))
        Dim detail As DataGrid
        ' The label shows whether the button returns to an earlier screen or to the stock list,
        ' and the click handler below makes the same choice.
        Dim terug As New Button With {.Content = If(_terugNaar Is Nothing, "← Voorraad", "← Terug"),
                                      .VerticalAlignment = VerticalAlignment.Top, .Margin = New Thickness(0, 0, 12, 0)}
        terug.Classes.Add("Terug")
        AddHandler terug.Click, Sub(s, e) _diensten.Ga(If(_terugNaar, Lijstschermen.OpLijst(New VoorraadView(_diensten))))
        Dim kopTekst As New StackPanel With {.Spacing = 4}
        kopTekst.Children.Add(Kaart.CreateTextBlock($"{f.Code} · {f.Omschrijving}", "PageTitle"))
        ' Only the non-empty parts are joined with " · ". The purchase price is left out when cost
        ' prices are hidden, and the supplier appears only when set, with its reference in
        ' parentheses if there is one. The ordered quantity appears only when it is non-zero. The
        ' format #,##0.## drops trailing zeros, so 3 shows as "3" and 3.25 as "3.25", with
        ' separators per the current culture.
        kopTekst.Children.Add(Kaart.CreateTextBlock(String.Join(" · ",
                                                  {VtF($"{f.Totaal:#,##0.##} {f.Eenheid} in voorraad"),
                                                   If(_diensten.KostprijzenVerborgen, "", VtF($"aankoopprijs {Fmt.Prijs(f.Aankoopprijs)}")),
                                                   If(f.Leverancier <> "", Vt("leverancier ") & f.Leverancier & If(f.RefLeverancier <> "", $" ({f.RefLeverancier})", ""), ""),
                                                   If(f.Besteld <> 0, VtF($"{f.Besteld:#,##0.##} besteld"), "")}.Where(Function(x) x <> "")),
                                     "PageSubtitle"))
        ' An Auto column holds the back button, and the title block gets the remaining width.
        Dim kop As New Grid With {.ColumnDefinitions = New ColumnDefinitions("Auto,*"), .Margin = New Thickness(0, 0, 0, 12)}
        kop.Children.Add(terug)
        Grid.SetColumn(kopTekst, 1)
        kop.Children.Add(kopTekst)

        ' MaxHeight keeps a long location list from pushing the reservations and history down. The
        ' Bij / af and Verplaatsen buttons read this grid's SelectedItem.
        detail = New DataGrid With {.AutoGenerateColumns = False, .IsReadOnly = True, .MaxHeight = 220, .ItemsSource = f.Locaties}
        detail.Columns.Add(Kolom.Tekst(Vt("Locatie", "voorraad"), "Locatie", 160, 0, Nothing))
        detail.Columns.Add(Kolom.Tekst(Vt("Plaats", "voorraad"), "Plaats", 90, 0, Nothing))
        detail.Columns.Add(Kolom.Rechts("Voorraad", "Aantal", "{0:#,##0.##}", 90, False))
        detail.Columns.Add(Kolom.Rechts("Gereserv.", "Gereserveerd", "{0:#,##0.##}", 90, False))
        detail.Columns.Add(Kolom.Rechts("Vrij", "Vrij", "{0:#,##0.##}", 80, False))
        detail.Columns.Add(Kolom.Rechts("Min", "Minimum", "{0:#,##0.##}", 70, False))
        detail.Columns.Add(Kolom.Rechts("Max", "Maximum", "{0:#,##0.##}", 70, False))
        detail.Columns.Add(Kolom.Badge(Of Erp.Voorraad.VoorraadRij)("Toestand", Function(r) r.Toestand, 150))
        detail.Columns.Add(Kolom.Tekst("Laatste beweging", "LaatsteBeweging", 120, 0, "{0:dd/MM/yyyy}"))

        Dim beweg As New DataGrid With {.AutoGenerateColumns = False, .IsReadOnly = True, .ItemsSource = hist}
        beweg.Columns.Add(Kolom.Tekst("Datum", "Datum", 115, 0, "{0:dd/MM/yyyy}"))
        beweg.Columns.Add(VoorraadTaal.LabelsInTaal(Kolom.Tekst("Bron", "BronNaam", 140, 0, Nothing)))
        beweg.Columns.Add(Kolom.Tekst("Document", "Document", 110, 0, Nothing))
        beweg.Columns.Add(Kolom.Tekst(Vt("Locatie", "voorraad"), "Locatie", 130, 0, Nothing))
        beweg.Columns.Add(Kolom.Tekst(Vt("Plaats", "voorraad"), "Plaats", 70, 0, Nothing))
        ' Signed format: 5 shows as "+5", -2.5 as "-2.5" and zero as plain "0".
        beweg.Columns.Add(Kolom.Rechts("Aantal", "Aantal", "{0:+#,##0.##;-#,##0.##;0}", 80, False))
        beweg.Columns.Add(Kolom.Rechts("Daarna", "Daarna", "{0:#,##0.##}", 80, False))
        beweg.Columns.Add(Kolom.Lang("Relatie / project", "Relatie", 140, Nothing, 1, True))
        beweg.Columns.Add(Kolom.Tekst("Project", "ProjectNaar", 90, 0, Nothing))
        beweg.Columns.Add(Kolom.Tekst("Door", "Gebruiker", 100, 0, Nothing))

        ' Rows are 0 header, 1 per-location bar, 2 location grid, 3 reservations, 4 history title
        ' and 5 history grid. The last row takes the remaining height, and row 3 stays empty when
        ' there are no reservations.
        Dim hoofdGrid As New Grid With {.RowDefinitions = New RowDefinitions("Auto,Auto,Auto,Auto,Auto,*")}
        hoofdGrid.Children.Add(kop)

        ' Per locatie: met de nodige rechten de knoppen Bij / af en Verplaatsen, aansturend
        ' op de gekozen locatie hieronder (de eerste zolang er niets gekozen is).
        Dim perLoc As New DockPanel With {.LastChildFill = False}
        perLoc.Children.Add(Kaart.CreateTextBlock("Per locatie", "SectionTitle"))
        ' The buttons appear when either of the two permission checks allows adding; otherwise the
        ' bar holds just its title.
        If _diensten.Mag(55, Erp.Aanmelding.Toegang.Toevoegen) OrElse _diensten.Mag(54, Erp.Aanmelding.Toegang.Toevoegen) Then
            Kaart.CreateTextBlock("", "Muted")
            ' De BijAf-/verplaats-dialoog op de gekozen locatie (de eerste zolang er niets
            ' gekozen is), waarna het fiche herladen wordt als de dialoog iets deed.
            Dim doeBijAfOpGekozen = Async Function(werk As Func(Of Erp.Voorraad.VoorraadRij, Task(Of String))) As Task
                                        ' When there are no locations, doel stays Nothing and no
                                        ' dialog opens. A Nothing result from the dialog means no
                                        ' reload. Any other result makes LaadAsync rebuild the
                                        ' whole view, which also clears the grid selection.
                                        Dim doel As Erp.Voorraad.VoorraadRij = If(TryCast(detail.SelectedItem, Erp.Voorraad.VoorraadRij), f.Locaties.FirstOrDefault())
                                        If doel IsNot Nothing AndAlso (Await werk(doel)) IsNot Nothing Then Await LaadAsync()
                                    End Function
            Dim bijAf As New Button With {.Content = "Bij / af…", .Margin = New Thickness(8, 0, 0, 0)}
            bijAf.Classes.Add("Secondary")
            AddHandler bijAf.Click, Async Sub(s, e) Await doeBijAfOpGekozen(Function(r) VoorraadDialogen.BijAfAsync(Me, _diensten, r, False))
            Dim verpl As New Button With {.Content = "Verplaatsen…", .Margin = New Thickness(8, 0, 0, 0)}
            verpl.Classes.Add("Secondary")
            AddHandler verpl.Click, Async Sub(s, e) Await doeBijAfOpGekozen(Function(r) VoorraadDialogen.VerplaatsAsync(Me, _diensten, r))
            ToolTip.SetTip(bijAf, "Op de gekozen locatie hieronder (of de eerste).")
            ToolTip.SetTip(verpl, "Van de gekozen locatie hieronder (of de eerste).")
            ' Both buttons dock right. Because verpl is added first, it sits at the far right with
            ' bijAf to its left, and LastChildFill False keeps the last button from stretching.
            DockPanel.SetDock(verpl, Dock.Right) : DockPanel.SetDock(bijAf, Dock.Right)
            perLoc.Children.Add(verpl) : perLoc.Children.Add(bijAf)
        End If
        Grid.SetRow(perLoc, 1) : hoofdGrid.Children.Add(perLoc)
        detail.Margin = New Thickness(0, 4, 0, 12)
        Grid.SetRow(detail, 2) : hoofdGrid.Children.Add(detail)

        If f.Reservaties.Count > 0 Then
            Dim res As New StackPanel With {.Spacing = 2, .Margin = New Thickness(0, 0, 0, 12)}
            ' The heading shows the reserved quantity summed over all reservations.
            res.Children.Add(Kaart.CreateTextBlock(VtF($"Reservaties ({f.Reservaties.Sum(Function(r) r.Aantal):#,##0.##})"), "SectionTitle"))
            For Each r As Erp.Voorraad.Reservatie In f.Reservaties
                ' Optional parts are appended only when present; document type 7 is labelled
                ' werkbon and any other type document. For example, Aantal 4, Locatie "Hal", an
                ' empty Plaats, type 7 and Document "W12" give the Dutch template "4 op Hal ·
                ' werkbon W12", before any project, customer or end date.
                res.Children.Add(Kaart.CreateTextBlock(VtF($"{r.Aantal:#,##0.##} op {r.Locatie}{If(r.Plaats <> "", " " & r.Plaats, "")} · {If(r.DocumentType = 7, Vt("werkbon"), Vt("document"))} {r.Document}") &
                                         If(r.Project <> "", VtF($" · project {r.Project}"), "") &
                                         If(r.Klant <> "", $" · {r.Klant}", "") &
                                         If(r.Tot.HasValue, VtF($" · tot {r.Tot.Value:dd/MM/yyyy}"), "")))
            Next
            Grid.SetRow(res, 3) : hoofdGrid.Children.Add(res)
        End If

        ' The count is the length of the list actually returned; LaadAsync requests it with 500 as
        ' the third argument.
        Dim histTitel = Kaart.CreateTextBlock(VtF($"Historiek (laatste {hist.Count})"), "SectionTitle")
        Grid.SetRow(histTitel, 4) : hoofdGrid.Children.Add(histTitel)
        beweg.Margin = New Thickness(0, 4, 0, 0)
        Grid.SetRow(beweg, 5) : hoofdGrid.Children.Add(beweg)
        ' Replacing Content discards the previous layout, whether that was the loading placeholder
        ' or an earlier build.
        Content = hoofdGrid
    End Sub

    Private Async Function LaadAsync() As Task
        Dim f As Erp.Voorraad.VoorraadFiche
        Dim hist As List(Of Erp.Voorraad.VoorraadBeweging)
        Try
            f = Await _diensten.Voorraadbeheer.FicheAsync(_artId, _artType)
            ' A missing article ends with a message, and the Finally block still completes
            ' Geladen.
            If f Is Nothing Then
                Content = Kaart.CreateTextBlock("Dit artikel staat niet (meer) in de voorraad.", "Muted")
                Exit Function
            End If
            hist = Await _diensten.Voorraadbeheer.HistoriekAsync(_artId, _artType, 500)
            Bouw(f, hist)
        Catch ex As Exception
            Content = Kaart.CreateTextBlock(Vt("Laden mislukt: ") & ex.Message, "Muted")
        Finally
            ' TrySetResult is used because LaadAsync runs again after each dialog change, and
            ' later calls leave the already completed task as it is instead of throwing. The
            ' result is True even after a failure, so Geladen only signals that loading finished.
            _klaar.TrySetResult(True)
        End Try
    End Function

    Public Sub New(ByVal diensten As Diensten, ByVal artId As Integer, ByVal artType As Integer)
        _diensten = diensten : _artId = artId : _artType = artType
        ' Read once here, so every rebuild of the back button uses the same target.
        _terugNaar = diensten.NeemTerug()
        Content = Kaart.Laden("Voorraad laden…")
        ' Posting defers the load until after construction, so the placeholder shows first. The
        ' load runs on the UI thread, where Bouw creates controls.
        Dispatcher.UIThread.Post(Async Sub() Await LaadAsync())
    End Sub

End Class
