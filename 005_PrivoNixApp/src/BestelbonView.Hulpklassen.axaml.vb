' Nested helper classes of BestelbonView hold the controls and owner they work on in public
' fields, which must be set before their handlers are wired up. They lay out label/field pairs,
' add order lines from the search box, decide which grid cells may be edited, and receive
' delivered quantities into the project or stock. They also filter rows by project and sync the
' print-option checkboxes. Several of them read and write the owner's private state directly: the
' line grid, the row list, the changed flag and the message text.
Imports System.Runtime.CompilerServices
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Controls.Primitives
Imports Avalonia.Input
Imports Avalonia.Interactivity
Imports PrivoNix
Imports PrivoNix.Afdrukken
Imports PrivoNix.Aankoop
Imports PrivoNix.App.Kaart
Imports PrivoNix.Verkoop

Partial Public Class BestelbonView
    Inherits UserControl
    Implements ILaadbaar, IHerkenbaar

    Partial Friend Class FieldRowBuilder
        Public FieldGrid As Grid

        ''' <summary>
        ''' Each entry uses two grid rows in the same column: the label goes in row rij and the
        ''' control in rij + 1, so the caller must reserve both rows. The control keeps its left and
        ''' right margins but gets a top margin of 2 and a bottom margin of 0.
        ''' </summary>
        Friend Sub AddFormRow(label As String, c As Control, kol As Integer, rij As Integer)
            Dim lbl = CreateTextBlock(label, "FieldLabel")
            Grid.SetColumn(lbl, kol)
            Grid.SetRow(lbl, rij)
            FieldGrid.Children.Add(lbl)
            c.Margin = New Thickness(c.Margin.Left, 2, c.Margin.Right, 0)
            Grid.SetColumn(c, kol)
            Grid.SetRow(c, rij + 1)
            FieldGrid.Children.Add(c)
        End Sub
    End Class

    Friend Class AddLineBarState
        Public SearchBox As ZoekVak
        Public Owner As BestelbonView

        ''' <summary>
        ''' The argument must be a BestelArtikel, because CType throws on anything else. The
        ''' supplier description is copied into Opmerking, and the search box is cleared only after
        ''' the line has been added.
        ''' </summary>
        Friend Sub AddArtikelLine(o As Object)
            Dim a As BestelArtikel = CType(o, BestelArtikel)
            Owner.VoegToe(New BestelLijn() With {.ArtId = a.Id, .ArtType = a.ArtType, .Code = a.Code, .Omschrijving = a.Omschrijving,
                        .Eenheid = a.Eenheid, .Catalogusprijs = a.Catalogusprijs, .Korting = a.Korting,
                            .Aankoopprijs = a.Aankoopprijs, .RefLeverancier = a.RefLeverancier, .Opmerking = a.OmschrijvingLeverancier, .GewichtPerEenheid = a.GewichtPerEenheid})
            SearchBox.Leeg()
        End Sub

        Friend Sub AddOmschrijvingLine(t As String)
            ' Blank or whitespace-only text adds nothing and leaves the search box as it is.
            If t.Trim() <> "" Then
                Owner.VoegToe(New BestelLijn() With {.Omschrijving = t.Trim()})
                SearchBox.Leeg()
            End If
        End Sub
    End Class

    Friend Class GridKeyHandler
        Public ReceiveColumn As DataGridColumn
        Public CanEdit As Boolean
        Public Owner As BestelbonView

        ''' <summary>
        ''' Rows whose DataContext is not a BestelRij keep the grid's default behaviour. The receive
        ''' column depends only on KanOntvangen, even when CanEdit is False; every other column
        ''' needs both CanEdit and KanWijzigen.
        ''' </summary>
        Friend Sub OnBeginningEdit(s As Object, e As DataGridBeginningEditEventArgs)
            Dim rij As BestelRij = TryCast(e.Row.DataContext, BestelRij)
            If rij IsNot Nothing Then
                If Me.ReceiveColumn IsNot Nothing AndAlso e.Column Is Me.ReceiveColumn Then
                    e.Cancel = Not rij.KanOntvangen
                Else
                    e.Cancel = Not Me.CanEdit OrElse Not rij.KanWijzigen
                End If
            End If
        End Sub

        Friend Sub OnKeyDown(s As Object, e As KeyEventArgs)
            ' Setting Handled stops the grid from also processing Delete; without CanEdit the key
            ' passes through untouched.
            If e.Key = Key.Delete AndAlso Me.CanEdit Then
                e.Handled = True
                Me.Owner.VerwijderLijn()
            End If
        End Sub
    End Class

    Friend Class ReceiptButtons
        Public ToProjectButton As Button
        Public ToStockButton As Button
        Public ReceiveHandler As TargetFunc(Of OntvangstNaar, Task)
        Public Owner As BestelbonView

        Friend Async Function ReceiveAsync(naar As OntvangstNaar) As Task
            ' Committing the open cell edit first makes sure a quantity that is still being typed
            ' is counted as received.
            Owner._lijnen.CommitEdit()
            If Owner._gewijzigd Then
                Owner._melding.Text = "Bewaar eerst je wijzigingen, ontvang daarna."
                Exit Function
            End If

            ' Only rows with a positive 'Nu binnen' quantity are sent; zero or negative quantities
            ' are ignored.
            Dim lijnen = Owner._rijen.Where(Function(r) r.NuAantal > 0).ToList()
            If lijnen.Count = 0 Then
                Owner._melding.Text = "Vul bij 'Nu binnen' in wat er binnenkwam."
                Exit Function
            End If

            Dim naarTekst As String = If(naar = OntvangstNaar.Project, VertaalFuncties.Vt("het project"),
                                     VertaalFuncties.Vt("de voorraad"))
            Dim vraag As String = VertaalFuncties.VtF($"{lijnen.Count} lijnen ontvangen naar {naarTekst}")
            ' The total is NuAantal × Aankoopprijs summed over the sent lines, for example 3 ×
            ' 12.50 + 2 × 5 = 47.50; it is left out when the owner hides prices.
            Dim prijs As String = If(Not Owner.GeenPrijzen, VertaalFuncties.VtF($", samen {Fmt.Euro(lijnen.Sum(Function(r) r.NuAantal * r.Lijn.Aankoopprijs))}."), ".")
            ' The backorder note appears if any line receives less than its outstanding quantity,
            ' Besteld − Geleverd. The 0.000001 tolerance absorbs floating-point error: with 10
            ' ordered and 4 delivered, receiving 6 shows no note, while receiving 5 does.
            Dim resterend = If(lijnen.Any(Function(r) r.NuAantal < r.Lijn.Besteld - r.Lijn.Geleverd - 0.000001),
                        VertaalFuncties.Vt(" Wat er minder binnenkwam, wordt backorder."), "")
            ' The receipt goes ahead only when the dialog returns 1, the second choice
            ' "Ontvangen"; any other result stops here.
            If Await Dialoog.VraagAsync(Owner, "Ontvangen", vraag & prijs & resterend,
                                        "Annuleren", "Ontvangen") <> 1 Then Exit Function
            ' Disabling both buttons blocks a second receipt while this one runs, and the Finally
            ' block re-enables them even if the call throws.
            ToProjectButton.IsEnabled = False
            ToStockButton.IsEnabled = False

            Try
                Dim resultaat = Await Owner._diensten.Bestelbonnen.OntvangAsync(
                    Owner._nummer, lijnen.Select(Function(x) New Ontvangst() With {.SeqNr = x.Lijn.SeqNr,
                                                                                    .Aantal = x.NuAantal}), naar)

                ' A non-empty Item2 is a message explaining why nothing was received; only on
                ' success is the form reloaded and the count from Item1 reported.
                If resultaat.Item2 <> "" Then
                    Owner._melding.Text = VertaalFuncties.Vt("Niet ontvangen: ") & VertaalFuncties.Vt(resultaat.Item2) & "."
                Else
                    Await Owner.LaadAsync()
                    Owner._melding.Text = VertaalFuncties.VtF($"{resultaat.Item1} lijnen ontvangen naar {naarTekst}.")
                End If
            Finally
                ToProjectButton.IsEnabled = True
                ToStockButton.IsEnabled = True
            End Try
        End Function

        ''' <summary>
        ''' Both click handlers go through ReceiveHandler, so it must be assigned or the click
        ''' throws.
        ''' </summary>
        Friend Async Sub OnReceiveProjectClick(s As Object, e As RoutedEventArgs)
            Await Me.ReceiveHandler.Invoke(OntvangstNaar.Project)
        End Sub

        Friend Async Sub OnReceiveStockClick(s As Object, e As RoutedEventArgs)
            Await Me.ReceiveHandler.Invoke(OntvangstNaar.Voorraad)
        End Sub
    End Class

    Friend Class DeliveryButton
        Public KlantButton As Button
        Public ReceiveView As ReceiptButtons

        Friend Async Sub OnKlantClick(s As Object, e As RoutedEventArgs)
            Await ReceiveView.Owner.NaarKlantAsync(Me.KlantButton)
        End Sub
    End Class

    Friend Class ProjectChangeFilter
        Public ProjectId As String
        Public Filter As Func(Of BestelRij, Boolean)

        ''' <summary>
        ''' Copies only ProjectId; Filter is not carried over.
        ''' </summary>
        Public Sub New(other As ProjectChangeFilter)
            If other IsNot Nothing Then
                Me.ProjectId = other.ProjectId
            End If
        End Sub

        ''' <summary>
        ''' A row matches only if it is still editable and its ProjectId matches exactly, including
        ''' case; ProjectLookup, by contrast, ignores case.
        ''' </summary>
        Friend Function MatchesProject(x As BestelRij) As Boolean
            Return x.KanWijzigen AndAlso x.Lijn.ProjectId = Me.ProjectId
        End Function
    End Class

    Friend Class ProjectLookup
        Public ProjectId As String

        Friend Function MatchesId(p As BestelProject) As Boolean
            Return String.Equals(p.Id, Me.ProjectId, StringComparison.OrdinalIgnoreCase)
        End Function
    End Class

    Friend Class OptionsPanel
        Public PricesHiddenBox As CheckBox
        Public SupplierCodeBox As CheckBox
        Public StatusText As TextBlock
        Public Owner As BestelbonView

        ''' <summary>
        ''' The checkboxes are refreshed from the saved print options. The prices box is locked when
        ''' the user's rights already hide prices.
        ''' </summary>
        Friend Sub RefreshOptions(s As Object, e As RoutedEventArgs)
            Dim opties = Owner.Afdrukopties()
            PricesHiddenBox.IsChecked = opties.PrijzenVerbergen
            PricesHiddenBox.IsEnabled = Not Owner._rechten.PrijzenVerborgen
            SupplierCodeBox.IsChecked = opties.CodeLeverancier
            StatusText.Text = If(Owner._rechten.PrijzenVerborgen,
                          "Jij ziet geen aankoopprijzen op documenten (gebruiker in TALTENIX): de prijzen blijven altijd verborgen.",
                          "Deze keuzes gelden voor jou op deze pc, ook in TALTENIX.")
        End Sub

        Friend Sub OnPricesHiddenChanged(s As Object, e As RoutedEventArgs)
            ' An unchecked or indeterminate box is saved as False.
            Bewaar("HidePriceOnPrintOut", PricesHiddenBox.IsChecked.GetValueOrDefault(), StatusText)
        End Sub

        Friend Sub OnSupplierRefChanged(s As Object, e As RoutedEventArgs)
            Bewaar("UseSupplierRef", SupplierCodeBox.IsChecked.GetValueOrDefault(), StatusText)
        End Sub
    End Class
End Class
