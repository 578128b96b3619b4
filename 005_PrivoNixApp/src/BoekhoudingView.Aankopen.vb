' Handles the purchase-invoice part of this view: it fetches purchase invoices from the linked
' package into _aankopen, imports the ticked rows, and shows the stored content of a sales log
' message in a read-only dialog. Each method reads Koppeling first and stops, or shows a message,
' when it is Nothing. Fetching and importing both end in TelAankopen, so the counts follow every
' change to the rows. Import results are written back onto the rows loaded earlier, matched by
' ExternId.
Imports System.Threading
Imports Avalonia.Controls
Imports Avalonia.Threading
Imports PrivoNix.Boekhouding

Partial Public Class BoekhoudingView
    Inherits UserControl

    ''' <summary>Toont de inhoud van het laatste logboekbericht van de gekozen factuur.</summary>
    Private Async Function ToonLaatsteInhoudAsync() As Task
        Dim gekozen = TryCast(_vGrid.SelectedItem, KiesRij(Of VerkoopRij))
        Dim bk = Me.Koppeling
        If gekozen Is Nothing OrElse bk Is Nothing Then
            _vMelding.Text = "Kies eerst een factuur in de lijst."
            Return
        End If
        ' The key is built as Soort and Id joined by a colon, so an item with Soort "X" and Id 12
        ' only matches a Verkoop entry whose Sleutel is "X:12". The first match in the returned
        ' order wins.
        Dim regel = (Await _diensten.Boekhouding.LogboekAsync(bk.Bedrijf, 2000)).FirstOrDefault(Function(x) x.Soort = "Verkoop" AndAlso x.Sleutel = $"{gekozen.Item.Soort}:{gekozen.Item.Id}")
        If regel Is Nothing Then
            _vMelding.Text = "Voor deze factuur is er nog niets klaargemaakt of verstuurd."
            Return
        End If
        Await ToonInhoudAsync(regel)
    End Function

    ''' <summary>Toont de inhoud van een logboekbericht in een leesvenster.</summary>
    Private Async Function ToonInhoudAsync(log As BoekhoudLogRegel) As Task
        Dim tekst = Await _diensten.Boekhouding.LogInhoudAsync(log.Id)
        ' NoWrap keeps the message's own line layout instead of reflowing it to the 900-wide
        ' dialog.
        Dim vak As New TextBox With {.Text = tekst, .IsReadOnly = True, .AcceptsReturn = True, .TextWrapping = Avalonia.Media.TextWrapping.NoWrap}
        vak.FontFamily = New Avalonia.Media.FontFamily("Consolas, Courier New")
        vak.Height = 520
        Await Dialoog.ToonAsync(Me, $"{log.Soort} {log.Sleutel} · {log.Status} · {log.Tijd:dd/MM/yyyy HH:mm}", vak, 900, "Sluiten")
    End Function

    Private Async Function LaadAankopenAsync() As Task
        Dim bk = Me.Koppeling
        If bk IsNot Nothing Then
            Dim annulering = NieuweAnnulering()
            _aMelding.Text = VertaalFuncties.Vt("Aankopen ophalen bij ") & Pakket?.Naam & VertaalFuncties.Vt("…")
            Try
                ' When no start date is chosen, the fetch starts three months before today.
                Dim lijst As List(Of PakketAankoop) = Await _diensten.Boekhouding.AankopenAsync(bk.Bedrijf, If(_purchaseFrom.SelectedDate, DateTime.Today.AddMonths(-3)), annulering)
                ' A cancelled fetch that still returns a list leaves the current rows untouched.
                If annulering.IsCancellationRequested Then Exit Try
                _aankopen.Clear()
                ' Booleans sort False first, so rows with an empty Journaal come before booked
                ' ones, newest first within each group.
                For Each a In lijst.OrderBy(Function(x) x.Journaal <> "").ThenByDescending(Function(x) x.Datum)
                    ' Only unbooked rows start ticked. Their note is "new supplier" when
                    ' LeverancierId is 0, otherwise the order number if there is one.
                    _aankopen.Add(New KiesRij(Of PakketAankoop)(a) With {.Kiezen = a.Journaal = "",
                                                                         .Melding = If(a.Journaal = "" AndAlso a.LeverancierId = 0, VertaalFuncties.Vt("Nieuwe leverancier"), If(a.Bestelbon <> "", VertaalFuncties.Vt("Bestelbon ") & a.Bestelbon, ""))})
                Next
                TelAankopen()
            Catch ex0 As OperationCanceledException
                ' ophalen afgebroken
            Catch ex As Exception
                _aMelding.Text = VertaalFuncties.Vt("Ophalen lukte niet: ") & ex.Message
            End Try
        End If
    End Function

    Private Async Function BinnenhalenAsync() As Task
        Dim bk = Koppeling
        ' Only rows that are both Bladerbaar and ticked are sent.
        Dim rijen = _aankopen.Where(Function(x) x.Bladerbaar AndAlso x.Kiezen).ToList()
        If bk IsNot Nothing AndAlso rijen.Count > 0 Then
            _purchaseImportButton.IsEnabled = False
            ' Progress reports are posted to the context captured here, so SetAccountMessage runs
            ' on the UI side.
            Dim voortgang As New Progress(Of String)(AddressOf SetAccountMessage)
            Try
                Dim resultaten = Await _diensten.Boekhouding.BinnenhalenAsync(bk.Bedrijf, rijen.Select(Function(x) x.Item).ToList(), voortgang, CancellationToken.None)
                For Each res In resultaten
                    ' Results whose Sleutel matches no sent row are skipped.
                    Dim rij = rijen.FirstOrDefault(Function(x) x.Item.ExternId = res.Sleutel)
                    If rij IsNot Nothing Then
                        rij.Melding = If(res.Ok, VertaalFuncties.Vt("In TALTENIX") & If(res.ExternId <> "", " (" & res.ExternId & ")", "") & If(res.Melding <> "", " · " & res.Melding, ""), res.Melding)
                        ' A successful row keeps the returned ExternId as its Journaal and is
                        ' unticked, so a second import leaves it out.
                        If res.Ok Then
                            rij.Item.Journaal = res.ExternId
                            rij.Kiezen = False
                        End If
                        rij.Ververs()
                    End If
                Next
                _aVerder.IsVisible = resultaten.Any(Function(x) Not x.Ok)
                Dim gelukt As Integer = resultaten.Where(Function(x) x.Ok).Count()
                ' Example: 3 results with 2 successes give the plural message plus " 1 niet: " and
                ' at most five failure messages.
                _aMelding.Text = If(gelukt = 1, VertaalFuncties.Vt("1 aankoopfactuur in TALTENIX gezet; ze staan nu in Aankoopfacturen voor de goedkeuring."), VertaalFuncties.VtF($"{gelukt} aankoopfacturen in TALTENIX gezet; ze staan nu in Aankoopfacturen voor de goedkeuring.")) & If(resultaten.Count <= gelukt, "", VertaalFuncties.VtF($" {resultaten.Count - gelukt} niet: {String.Join(" · ", resultaten.Where(Function(x) Not x.Ok).Take(5).Select(Function(x) x.Melding))}"))
            Catch ex As Exception
                _aMelding.Text = VertaalFuncties.Vt("Binnenhalen lukte niet: ") & ex.Message
            Finally
                ' Runs in Finally so the counts refresh even when the import throws.
                TelAankopen()
            End Try
        End If
    End Function

End Class
