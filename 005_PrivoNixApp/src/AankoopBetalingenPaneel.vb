' Shows and edits the payment state of one purchase invoice by its id: the amount to pay, the
' amount paid, the open balance, the payment list, and controls to add or remove payments or set
' the paid checkbox by hand. The constructor shows a placeholder and queues LaadAsync on the UI
' thread. LaadAsync fetches a Betaalstand, sets Titel, calls BijTitel and hands the data to Bouw,
' which builds the whole content once. Each handler calls the invoice services; an error text goes
' to the shared message line, and otherwise the supplied naWijziging callback does the refresh,
' since the panel never reloads itself.
Imports Avalonia.Controls
Imports Avalonia.Interactivity
Imports Avalonia.Layout
Imports Avalonia.Media
Imports Avalonia.Threading
Imports PrivoNix.Aankoop
Imports PrivoNix.Aanmelding

''' <summary>
''' De 'Betalingen'-kaart van een aankoopfactuur: het betaaltotaal, wat betaald is, wat nog open is en de
''' lijst van betalingen, met invoer voor een betaling. Laadt zichzelf; na een wijziging laat het het
''' detailvenster vernieuwen.
''' </summary>
Public Class AankoopBetalingenPaneel
    Inherits UserControl

    ''' <summary>
    ''' All handlers use these three values after construction: the services, the invoice id passed
    ''' to every service call, and the callback awaited after each successful change.
    ''' </summary>
    Private ReadOnly _diensten As Diensten
    Private ReadOnly _id As Integer
    Private ReadOnly _naWijziging As Func(Of Task)
    ''' <summary>
    ''' One message line, created with the panel and written to by every handler; Bouw places it
    ''' below all other content.
    ''' </summary>
    Private ReadOnly _melding As TextBlock = Kaart.CreateTextBlock("", "Muted")

    ''' <summary>
    ''' LaadAsync overwrites this with a summary of the payment state, after which it calls
    ''' BijTitel.
    ''' </summary>
    Public Property Titel As String = "Betalingen"
    Public Property BijTitel As Action

    ''' <summary>Een label met de waarde eronder, met de uitleg als tooltip.</summary>
    Private Shared Function Vak(label As String, waarde As String, Optional uitleg As String = Nothing) As Control
        Dim stapel As New StackPanel With {.Spacing = 1}
        stapel.Children.Add(Kaart.CreateTextBlock(label, "FieldLabel"))
        stapel.Children.Add(Kaart.CreateTextBlock(waarde, "SectionTitle"))
        If uitleg IsNot Nothing Then ToolTip.SetTip(stapel, uitleg)
        Return stapel
    End Function

    Private Sub Bouw(b As Betaalstand)
        ' The permission is checked only when the content is built; without it the input row, both
        ' buttons and the checkbox are never created.
        Dim magBetalen = _diensten.Mag(79, Toegang.Bewerken)

        Dim solde As New StackPanel With {.Spacing = 10}
        Dim totalen As New WrapPanel With {.ItemSpacing = 28, .LineSpacing = 8}
        ' A Betaaltotaal under half a cent in absolute value counts as empty, and TeBetalenTotaal
        ' is shown instead: 0.003 shows TeBetalenTotaal, while 0.01 is shown as it is.
        Dim waarTeBetalen = If(Math.Abs(b.Betaaltotaal) < 0.005, b.TeBetalenTotaal, b.Betaaltotaal)
        totalen.Children.Add(Vak("Betaaltotaal", Fmt.Prijs(waarTeBetalen), _
            "Wat er te betalen is (order_price in TALTENIX): normaal het totaal incl. btw, min een betalingskorting."))
        totalen.Children.Add(Vak("Betaald", Fmt.Prijs(b.Betaald)))
        totalen.Children.Add(Vak("Open", Fmt.Prijs(b.Open), _
            "Saldo: betaaltotaal − betaald."))
        If b.Vervaldatum.HasValue Then totalen.Children.Add(Vak("Vervaldag", Fmt.Datum(b.Vervaldatum)))
        ' The last payment date appears only when a nonzero amount has been paid and a date is
        ' known.
        If b.Betaald <> 0 Then
            If b.Betaaldatum.HasValue Then
                totalen.Children.Add(Vak("Laatste betaling", Fmt.Datum(b.Betaaldatum), _
                    "Betalingsdatum in TALTENIX."))
            End If
        End If
        ' The amount for the next payment is shown only when it is nonzero.
        If b.TeBetalen <> 0 Then
            totalen.Children.Add(Vak("In de volgende betaling", Fmt.Prijs(b.TeBetalen), _
                "'Te betalen' in TALTENIX."))
        End If
        If b.StatusTekst <> "" Then totalen.Children.Add(Vak("Status", b.StatusTekst))
        solde.Children.Add(totalen)

        ' De lijst van betalingen
        Dim lijst As New DataGrid With {.AutoGenerateColumns = False, .IsReadOnly = True, _
            .SelectionMode = DataGridSelectionMode.Single, .MaxHeight = 220}
        ' Columns bind by name to the Datum, Bedrag, Opmerking, Bron and Door properties of each
        ' item in Betalingen.
        lijst.Columns.Add(Kolom.Tekst("Datum", "Datum", 110, 0, "{0:dd/MM/yyyy}"))
        ' The format has three sections: positive amounts with a euro sign, negative ones with a
        ' minus before it, and zero as "€ 0".
        lijst.Columns.Add(Kolom.Rechts("Bedrag", "Bedrag", "{0:€ #,##0.00;−€ #,##0.00;€ 0}", 120, False))
        lijst.Columns.Add(Kolom.Lang("Opmerking", "Opmerking", 160, Nothing, 2, False))
        lijst.Columns.Add(Kolom.Tekst("Bron", "Bron", 150, 0, Nothing))
        lijst.Columns.Add(Kolom.Tekst("Door", "Door", 110, 0, Nothing))
        lijst.ItemsSource = b.Betalingen
        ' The grid is shown only when there are payments; otherwise the text depends on whether
        ' the invoice is marked paid. The grid is created either way, because the delete handler
        ' reads its selection.
        If b.Betalingen.Count > 0 Then
            solde.Children.Add(lijst)
        Else
            solde.Children.Add(Kaart.CreateTextBlock(If(b.FactuurBetaald, "Staat op betaald zonder bedrag (bv. vanuit het betaalbestand of met het vinkje in TALTENIX).", "Nog geen betalingen."), "Muted"))
        End If

        If magBetalen Then
            ' Een betaling toevoegen: datum, bedrag, opmerking
            Dim datum As New CalendarDatePicker With {.SelectedDate = Date.Today, .Width = 150}
            ' The open amount is pre-filled only when positive, in the current culture's format;
            ' for example 1234.5 becomes "1,234.50" in an English culture. Otherwise the box
            ' starts empty.
            Dim bedrag As New TextBox With {.Text = If(b.Open > 0, b.Open.ToString("#,##0.00", System.Globalization.CultureInfo.CurrentCulture), ""), _
                .Width = 120, .HorizontalContentAlignment = HorizontalAlignment.Right}
            Dim opmerking As New TextBox With {.Watermark = "opmerking (bv. uittreksel 12)", .MaxLength = 100, .Width = 240}
            ' Uses the same half-cent threshold as the total above, so an open balance of 0.004
            ' leaves the button disabled.
            Dim toevoegen As New Button With {.Content = "Betaling toevoegen", .IsEnabled = b.Open > 0.005}
            toevoegen.Classes.Add("Primary")
            ToolTip.SetTip(toevoegen, "Een (gedeeltelijke) betaling. Is alles betaald, dan komt 'Factuur betaald' vanzelf aan, zoals in TALTENIX. Ook in het memo.")
            AddHandler toevoegen.Click, Async Sub(sender As Object, e As RoutedEventArgs)
                                            Dim getal As Double
                                            ' Rejects text that does not parse and any amount of
                                            ' zero or less, without calling the service.
                                            If Not OfferteRij.LeesGetal(bedrag.Text, getal) OrElse getal <= 0 Then
                                                _melding.Text = "Vul het betaalde bedrag in."
                                                Exit Sub
                                            End If
                                            ' The button stays disabled after success; it is
                                            ' enabled again only on an error, and the refresh is
                                            ' left to _naWijziging.
                                            toevoegen.IsEnabled = False
                                            ' Only the date part is sent, with today as the
                                            ' fallback when the picker is cleared; an empty
                                            ' comment is sent as an empty string.
                                            Dim fout = Await _diensten.Aankoopfacturen.BetalingToevoegenAsync(_id, If(datum.SelectedDate, Date.Today).Date, getal, If(opmerking.Text, ""))
                                            ' The services report failure as a non-empty text
                                            ' rather than an exception; an empty text means
                                            ' success.
                                            If fout <> "" Then
                                                _melding.Text = fout
                                                toevoegen.IsEnabled = True
                                                Exit Sub
                                            End If
                                            Await _naWijziging()
                                        End Sub
            Dim verwijderen As New Button With {.Content = "Betaling verwijderen…"}
            verwijderen.Classes.Add("Secondary")
            ToolTip.SetTip(verwijderen, "De gekozen betaling weer weg; het saldo en 'Factuur betaald' volgen.")
            AddHandler verwijderen.Click, Async Sub(sender As Object, e As RoutedEventArgs)
                                              Dim gekozen = TryCast(lijst.SelectedItem, AankoopBetaling)
                                              If gekozen Is Nothing Then
                                                  _melding.Text = "Kies eerst een betaling in de lijst."
                                                  Exit Sub
                                              End If
                                              ' The question mentions the payment's date only when
                                              ' it has one. Only a result of 1 continues; any
                                              ' other answer leaves the payment alone.
                                              If Await Dialoog.VraagAsync(Me, "Betaling verwijderen", If(gekozen.Datum.HasValue, VtF($"De betaling van {Fmt.Prijs(gekozen.Bedrag)} van {Fmt.Datum(gekozen.Datum)} verwijderen?"), VtF($"De betaling van {Fmt.Prijs(gekozen.Bedrag)} verwijderen?")), "Annuleren", "Verwijderen") <> 1 Then
                                                  Exit Sub
                                              End If
                                              Dim fout = Await _diensten.Aankoopfacturen.BetalingVerwijderenAsync(_id, gekozen.Id)
                                              If fout <> "" Then
                                                  _melding.Text = fout
                                                  Exit Sub
                                              End If
                                              Await _naWijziging()
                                          End Sub
            Dim invoer As New WrapPanel With {.ItemSpacing = 8, .LineSpacing = 6}
            invoer.Children.Add(Midden(Kaart.CreateTextBlock("Betaald op", "FieldLabel")))
            invoer.Children.Add(datum)
            invoer.Children.Add(Midden(Kaart.CreateTextBlock("bedrag", "FieldLabel")))
            invoer.Children.Add(bedrag)
            invoer.Children.Add(opmerking)
            invoer.Children.Add(toevoegen)
            ' The delete button is offered only when the list has payments to select.
            If b.Betalingen.Count > 0 Then invoer.Children.Add(verwijderen)
            solde.Children.Add(invoer)

            ' Het vinkje van TALTENIX: bv. betaald via de boekhouding zonder bedrag
            Dim gebetaald As New CheckBox With {.Content = "Factuur betaald", .IsChecked = b.FactuurBetaald}
            ToolTip.SetTip(gebetaald, "Het vinkje van TALTENIX (fl_paid), met de hand: bv. betaald via de boekhouding zonder bedrag.")
            ' The click handler sends the checkbox's new state. On failure it sets the box back to
            ' the state loaded with this content, so it never shows a value the service refused.
            AddHandler gebetaald.Click, Async Sub(sender As Object, e As RoutedEventArgs)
                                            Dim fout = Await _diensten.Aankoopfacturen.ZetFactuurBetaaldAsync(_id, gebetaald.IsChecked.GetValueOrDefault())
                                            If fout <> "" Then
                                                _melding.Text = fout
                                                gebetaald.IsChecked = b.FactuurBetaald
                                                Exit Sub
                                            End If
                                            Await _naWijziging()
                                        End Sub
            solde.Children.Add(gebetaald)
        End If

        _melding.TextWrapping = TextWrapping.Wrap
        solde.Children.Add(Kaart.Detach(_melding))
        Content = solde
    End Sub

    Private Shared Function Midden(c As Control) As Control
        c.VerticalAlignment = VerticalAlignment.Center
        Return c
    End Function

    ''' <summary>
    ''' A load exception or a missing invoice replaces the whole content with a short text; Titel
    ''' and BijTitel are then left untouched.
    ''' </summary>
    Private Async Function LaadAsync() As Task
        Dim b As Betaalstand
        Try
            b = Await _diensten.Aankoopfacturen.BetaalstandAsync(_id)
        Catch ex As Exception
            Content = Kaart.CreateTextBlock(Vt("De betalingen laden lukte niet: ") & ex.Message, "Muted")
            Return
        End Try
        If b Is Nothing Then
            Content = Kaart.CreateTextBlock("Deze aankoopfactuur bestaat niet (meer).", "Muted")
            Return
        End If

        ' A paid invoice reads "betaald op" plus the date when a date and a nonzero amount are
        ' known, and plain "betaald" otherwise. An unpaid one shows the paid and open amounts, or
        ' only the open amount when nothing has been paid.
        Titel = Vt("Betalingen") & "  ·  " & If(b.FactuurBetaald,
            If(b.Betaaldatum.HasValue AndAlso b.Betaald <> 0, VtF($"betaald op {Fmt.Datum(b.Betaaldatum)}"), Vt("betaald")),
            If(b.Betaald <> 0, VtF($"{Fmt.Prijs(b.Betaald)} betaald, {Fmt.Prijs(b.Open)} open"), VtF($"{Fmt.Prijs(b.Open)} open")))
        ' This runs after Titel is set, so a listener reads the new title; when no listener is
        ' attached, nothing happens.
        BijTitel?.Invoke()
        Bouw(b)
    End Function

    ''' <param name="naWijziging">Vernieuwt de rest van het detailvenster na een (ver)wijziging.</param>
    Public Sub New(diensten As Diensten, id As Integer, naWijziging As Func(Of Task))
        _diensten = diensten
        _id = id
        _naWijziging = naWijziging
        Content = Kaart.CreateTextBlock("Betalingen laden…", "Muted")
        ' Loading is posted to the UI dispatcher instead of being awaited here, so the constructor
        ' returns with the placeholder and a BijTitel assigned right after construction is in
        ' place before LaadAsync calls it.
        Dispatcher.UIThread.Post(Async Sub() Await LaadAsync())
    End Sub
End Class
