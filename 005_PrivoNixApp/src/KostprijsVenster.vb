' Shows a dialog that recomputes the weighted average cost price of stock items from the purchase
' orders in a chosen date range, previews the changes, and writes them only after a second
' confirmation. The user picks the scope (the checked items or all items), the period, and whether
' blocked prices may be overwritten; "Berekenen" asks d.Voorraadbeheer for the changes and shows a
' summary and a grid. A cached result and a version counter keep the preview tied to the current
' options: any option change drops the cache, so "Toepassen" recalculates when needed. The
' function returns True when at least one cost price was changed.
Imports Avalonia.Controls
Imports Avalonia.Controls.Primitives
Imports Avalonia.Input
Imports Avalonia.Media
Imports Avalonia.Layout
Imports PrivoNix.Voorraad

''' <summary>
''' Herbereken de gemiddelde kostprijzen: per artikel de gewogen
''' gemiddelde kostprijs van de bestelbonnen uit een gekozen periode.
''' </summary>
Public Module KostprijsVenster
    ''' <summary>Opent het venster en zet (na bevestiging) de nieuwe kostprijzen.</summary>
    ''' <param name="gekozen">De (limiet, code) van de momenteel aangevinkte artikels; leeg = "alle artikels".</param>
    Public Async Function ToonAsync(vanaf As Control, d As Diensten,
                                    gekozen As List(Of (Limiet As Integer, Code As Integer))) As Task(Of Boolean)
        ' The count is used only in the label of the "all items" option.
        Dim aantal = Await d.Voorraadbeheer.AantalVoorraadartikelsAsync()

        ' With an empty selection this option is unchecked and disabled, so the "all items" option
        ' is preselected; the shared GroupName makes the two options exclusive.
        Dim bereikGekozen As New RadioButton() With {.GroupName = "bereikKost",
                                               .Content = VtF($"De gekozen artikels ({gekozen.Count})"),
                                               .IsChecked = gekozen.Count > 0,
                                               .IsEnabled = gekozen.Count > 0}
        Dim bereikAlle As New RadioButton() With {.GroupName = "bereikKost",
                                                  .Content = VtF($"Alle artikels in voorraad ({aantal:#,##0})"),
                                                  .IsChecked = gekozen.Count = 0}

        ' The default period runs from January 1 of the current year through today.
        Dim FromDatePicker As New CalendarDatePicker() With {.SelectedDate = New DateTime(Date.Today.Year, 1, 1),
                                                     .Width = 140}
        Dim totDatum As New CalendarDatePicker() With {.SelectedDate = Date.Today, .Width = 140}
        Dim OverwriteBlockedCheckBox As New CheckBox() With {.Content = "Ook geblokkeerde kostprijzen overschrijven",
                                                 .IsChecked = False}

        Dim rij As New StackPanel() With {.Orientation = Orientation.Horizontal, .Spacing = 8}
        Dim lblTot = Kaart.CreateTextBlock("tot en met", "Muted")
        lblTot.VerticalAlignment = VerticalAlignment.Center
        rij.Children.Add(FromDatePicker)
        rij.Children.Add(lblTot)
        rij.Children.Add(totDatum)

        ' Resultaat-blok onderaan: waarschuwing + voorbeeld-preview + lijst
        Dim waarschuwingHoofd As New TextBlock() With {.TextWrapping = TextWrapping.Wrap,
                                                       .FontWeight = FontWeight.SemiBold}
        ' The grid stays hidden until a calculation returns at least one change; its columns bind
        ' to the string properties of PriceRow.
        Dim voorbeeld As New DataGrid() With {.AutoGenerateColumns = False, .IsReadOnly = True,
                                              .Height = 280, .IsVisible = False}
        voorbeeld.Columns.Add(Kolom.Tekst("Artikel", NameOf(PriceRow.Code), 120, 0, Nothing))
        voorbeeld.Columns.Add(Kolom.Lang("Omschrijving", NameOf(PriceRow.Omschrijving), 220, Nothing, 3, True))
        voorbeeld.Columns.Add(Kolom.Tekst("Kostprijs nu", NameOf(PriceRow.Oud), 100, 0, Nothing))
        voorbeeld.Columns.Add(Kolom.Tekst("Wordt", NameOf(PriceRow.Nieuw), 100, 0, Nothing))
        voorbeeld.Columns.Add(Kolom.Tekst("In voorraad", NameOf(PriceRow.InVoorraad), 90, 0, Nothing))
        voorbeeld.Columns.Add(Kolom.Tekst("Waarde", NameOf(PriceRow.Verschil), 110, 0, Nothing))

        ' lastBerekening is the list that "Toepassen" will write; Nothing means there is no result
        ' for the current options.
        Dim lastBerekening As List(Of PrivoNix.Voorraad.Prijswijziging) = Nothing
        Dim berekeningVersie As Integer = 0
        Dim CalculateButton As New Button() With {.Content = "Berekenen"}
        CalculateButton.Classes.Add("Secondary")

        ' Clearing the cache and raising the version means a calculation still running when an
        ' option changes will not store its stale result.
        Dim vergeetBerekening =
            Sub()
                lastBerekening = Nothing
                berekeningVersie += 1
            End Sub

        ' Only bereikGekozen needs a handler: both options share a group, so switching either one
        ' changes bereikGekozen.IsChecked.
        AddHandler bereikGekozen.IsCheckedChanged, Sub(s, e) vergeetBerekening()
        AddHandler OverwriteBlockedCheckBox.IsCheckedChanged, Sub(s, e) vergeetBerekening()
        AddHandler FromDatePicker.SelectedDateChanged, Sub(s, e) vergeetBerekening()
        AddHandler totDatum.SelectedDateChanged, Sub(s, e) vergeetBerekening()

        ' The button is disabled during the call so runs cannot overlap, and the version is
        ' captured before the await.
        Dim vernieuwen =
            Async Function()
                CalculateButton.IsEnabled = False
                waarschuwingHoofd.Text = "Bezig…"
                Dim versie = berekeningVersie
                Try
                    ' Nothing is passed as the item list when "all items" is chosen; an empty date
                    ' picker falls back to today.
                    Dim berekening = Await d.Voorraadbeheer.GewogenKostprijzenAsync(
                            If(bereikGekozen.IsChecked, gekozen, Nothing),
                            If(FromDatePicker.SelectedDate, Date.Today), If(totDatum.SelectedDate, Date.Today),
                            OverwriteBlockedCheckBox.IsChecked.GetValueOrDefault())
                    ' Only the cache is guarded; the grid and text still show this result.
                    ' Example: the end date changes during the call, so versie is 0 and
                    ' berekeningVersie is 1, lastBerekening stays Nothing, and "Toepassen" will
                    ' recalculate.
                    If versie = berekeningVersie Then lastBerekening = berekening
                    ' Take keeps the list's existing order; no sorting is done here, although the
                    ' text later calls these rows the 500 largest differences.
                    voorbeeld.ItemsSource = berekening.Take(500).Select(
                        Function(p) New PriceRow() With {.Change = p}).ToList()
                    voorbeeld.IsVisible = berekening.Count > 0
                    ' The sign of the total picks the wording and the absolute value is printed.
                    ' For example, a total of −125.40 gives "omlaag met" followed by 125.40
                    ' formatted as a price.
                    Dim waardeVerschil = berekening.Sum(Function(p) p.WaardeVerschil)
                    waarschuwingHoofd.Text = If(berekening.Count = 0,
                        Vt("Geen enkele kostprijs verandert (in deze periode werd niets van deze artikels besteld, of de prijs blijft gelijk)."),
                        If(waardeVerschil >= 0,
                            VtF($"{berekening.Count:#,##0} kostprijzen veranderen; de voorraadwaarde gaat omhoog met {Fmt.Prijs(Math.Abs(waardeVerschil))}."),
                            VtF($"{berekening.Count:#,##0} kostprijzen veranderen; de voorraadwaarde gaat omlaag met {Fmt.Prijs(Math.Abs(waardeVerschil))}.")) &
                                If(berekening.Count > 500, Vt(" De lijst toont de 500 grootste verschillen."), ""))
                Catch ex As Exception
                    ' Clearing the cache on failure stops "Toepassen" from writing an older
                    ' result; the error text stays in waarschuwingHoofd.
                    lastBerekening = Nothing
                    waarschuwingHoofd.Text = Vt("Lukte niet: ") & ex.Message
                Finally
                    CalculateButton.IsEnabled = True
                End Try
            End Function

        AddHandler CalculateButton.Click, Async Sub(s, e) Await vernieuwen()

        Dim uitleg = Kaart.CreateTextBlock(
            "Nieuwe kostprijs = (voorraad × huidige kostprijs + aantal × prijs op de bestelbonnen van de periode) ÷ (voorraad + besteld aantal). " &
            "Artikels die in de periode niet besteld werden, blijven zoals ze zijn. Geblokkeerde kostprijzen worden overgeslagen, tenzij je het aanvinkt.",
            "Muted")
        uitleg.TextWrapping = TextWrapping.Wrap

        Dim paneel As New StackPanel() With {.Spacing = 8}
        paneel.Children.Add(uitleg)
        paneel.Children.Add(Kaart.CreateTextBlock("Welke artikels", "FieldLabel"))
        paneel.Children.Add(bereikGekozen)
        paneel.Children.Add(bereikAlle)
        paneel.Children.Add(Kaart.CreateTextBlock("Bestelbonnen van", "FieldLabel"))
        paneel.Children.Add(rij)
        paneel.Children.Add(OverwriteBlockedCheckBox)
        paneel.Children.Add(CalculateButton)
        paneel.Children.Add(waarschuwingHoofd)
        paneel.Children.Add(voorbeeld)

        ' Answer index 1 is "Toepassen"; any other answer, including closing the dialog, ends with
        ' False.
        Dim antw = Await Dialoog.ToonAsync(vanaf, "Kostprijzen volgens gemiddeld gewogen inkoop",
            New ScrollViewer() With {.Content = paneel, .MaxHeight = 680},
            920, {"Annuleren", "Toepassen"})
        If antw <> 1 Then Return False

        ' If nothing was calculated, or the options changed since the last calculation, the
        ' calculation runs now with the current options. If it fails, the error text from
        ' waarschuwingHoofd is shown.
        If lastBerekening Is Nothing Then Await vernieuwen()
        If lastBerekening Is Nothing OrElse lastBerekening.Count = 0 Then
            Await Dialoog.VraagAsync(vanaf, "Kostprijzen",
                If(lastBerekening Is Nothing, waarschuwingHoofd.Text, "Er is geen kostprijs te wijzigen."), {"OK"})
            Return False
        End If

        ' The total is taken over the full cached list, not only the up to 500 rows shown in the
        ' grid.
        Dim totaalVerschil = lastBerekening.Sum(Function(p) p.WaardeVerschil)
        Dim bevestiging = Await Dialoog.VraagAsync(vanaf, "Kostprijzen toepassen?",
            If(totaalVerschil >= 0,
               VtF($"{lastBerekening.Count:#,##0} kostprijzen aanpassen? De voorraadwaarde gaat omhoog met {Fmt.Prijs(Math.Abs(totaalVerschil))}. Dit kan niet ongedaan gemaakt worden."),
               VtF($"{lastBerekening.Count:#,##0} kostprijzen aanpassen? De voorraadwaarde gaat omlaag met {Fmt.Prijs(Math.Abs(totaalVerschil))}. Dit kan niet ongedaan gemaakt worden.")),
            {"Annuleren", "Toepassen"})
        If bevestiging <> 1 Then Return False

        ' The message is captured in the Catch and shown afterwards, because Visual Basic does not
        ' allow Await inside a Catch block.
        Dim mislukt = ""
        Dim aangepast As Integer
        Try
            aangepast = Await d.Voorraadbeheer.KostprijzenToepassenAsync(lastBerekening)
        Catch ex As Exception
            mislukt = ex.Message
        End Try

        If mislukt <> "" Then
            Await Dialoog.VraagAsync(vanaf, "Kostprijzen", Vt("Lukte niet: ") & mislukt, {"OK"})
            Return False
        End If
        Await Dialoog.VraagAsync(vanaf, "Kostprijzen", VtF($"{aangepast:#,##0} kostprijs/kostprijzen aangepast."), {"OK"})
        ' Only a positive count from the service gives True to the caller.
        Return aangepast > 0
    End Function

    ''' <summary>
    ''' Wraps one Prijswijziging for the read-only grid, and every getter formats its value on read.
    ''' </summary>
    Private Class PriceRow
        Public Property Change As PrivoNix.Voorraad.Prijswijziging
        Public ReadOnly Property Code As String
            Get
                Return Change.Code
            End Get
        End Property
        Public ReadOnly Property Omschrijving As String
            Get
                Return Change.Omschrijving
            End Get
        End Property
        Public ReadOnly Property Oud As String
            Get
                Return Fmt.Prijs(Change.Oud)
            End Get
        End Property
        Public ReadOnly Property Nieuw As String
            Get
                Return Fmt.Prijs(Change.Nieuw)
            End Get
        End Property
        Public ReadOnly Property InVoorraad As String
            Get
                ' Shows up to two decimals with group separators, so 1234.5 becomes "1,234.5" in a
                ' culture that uses comma grouping.
                Return Change.InVoorraad.ToString("#,##0.##")
            End Get
        End Property
        Public ReadOnly Property Verschil As String
            Get
                ' A zero or positive difference gets an explicit "+" before the formatted price.
                Return (If(Change.WaardeVerschil >= 0, "+", "")) & Fmt.Prijs(Change.WaardeVerschil)
            End Get
        End Property
    End Class
End Module
