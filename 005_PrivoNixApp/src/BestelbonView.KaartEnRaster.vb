' Builds the three parts of the purchase-order screen: a header card with the order's fields, a
' bar for adding and removing lines, and a grid of order lines bound to _rijen. KopKaart creates
' the header editors from a Bestelbon and stores them in view fields, so other view code can read
' them. Their Text, SelectedItem and SelectedDate changes, and clicks on the approval box, call
' Gewijzigd. The add bar passes chosen articles and free text to an AddLineBarState. The grid lets
' the receive column be edited outside edit mode when _mag is set.
Imports System.Collections.ObjectModel
Imports Avalonia
Imports Avalonia.Input
Imports Avalonia.Layout
Imports Avalonia.Media
Imports Avalonia.Data
Imports Avalonia.Controls
Imports Avalonia.Controls.Primitives
Imports Avalonia.Controls.Templates
Imports PrivoNix.Aankoop
Imports PrivoNix.Relaties

Partial Public Class BestelbonView : Inherits UserControl


    ''' <summary>
    ''' Every header editor starts from b and is enabled only when bewerk is true. Fields are
    ''' assigned before being handed to _stappen.Velden, so that call needs this order.
    ''' </summary>
    Private Function KopKaart(b As Bestelbon, bewerk As Boolean) As Control

        _contact = New TextBox() With {.Text = b.Contactpersoon, .IsEnabled = bewerk}
        _datum = New CalendarDatePicker With {.SelectedDate = b.Datum, .HorizontalAlignment = HorizontalAlignment.Stretch, .IsEnabled = bewerk}
        _leverdatum = New CalendarDatePicker With {.SelectedDate = b.Leverdatum, .HorizontalAlignment = HorizontalAlignment.Stretch, .IsEnabled = bewerk}
        ' A "(geen)" entry with Waarde 0 goes first. The selection is the first entry whose Waarde
        ' equals b.StatusCode, otherwise entry 0. For example, StatusCode 7 missing from
        ' _statussen selects "(geen)".
        Dim statuslijst = New List(Of Keuze) From {New Keuze() With {.Waarde = 0, .Tekst = Vt("(geen)")}}
        statuslijst.AddRange(_statussen)

        _status = New ComboBox With {.ItemsSource = statuslijst, .HorizontalAlignment = HorizontalAlignment.Stretch, .IsEnabled = bewerk, .SelectedItem = If(statuslijst.FirstOrDefault(Function(k) k.Waarde = b.StatusCode), statuslijst(0))}

        _ref = New TextBox() With {.Text = b.Referentie, .IsEnabled = bewerk}
        _opm1 = New TextBox() With {.Text = b.Opmerking1, .IsEnabled = bewerk}
        _opm2 = New TextBox() With {.Text = b.Opmerking2, .IsEnabled = bewerk}
        _adres = New TextBox() With {.Text = b.Leveradres, .AcceptsReturn = True, .TextWrapping = TextWrapping.Wrap, .MinHeight = 96, .IsEnabled = bewerk, .VerticalAlignment = VerticalAlignment.Stretch, .Watermark = "Naam, straat, postcode gemeente…"}

        ' The box starts with the project id as text. An empty id shows the watermark, which means
        ' the order is for stock.
        _project = New ZoekVak() With {.Watermark = "Geen: voorraad", .Tekst = b.ProjectId, .IsEnabled = bewerk}

        _project.Snel = Async Function(t, annuleer)
                            Return Await ZoekProjectenAsync(t, annuleer)
                        End Function

        ' A search result shows as "Id  Omschrijving", then the client, then a state. A blocked
        ' project always shows "geblokkeerd", even when it is also inactive. An active, unblocked
        ' project shows no state text.
        _project.Weergave = Function(o)
                                Dim p = DirectCast(o, BestelProject)

                                Return Regel(p.Id & "  " & p.Omschrijving, p.Klant, If(p.Geblokkeerd, Vt("geblokkeerd"), If(p.Actief, "", Vt("niet actief"))), "")
                            End Function

        AddHandler _project.Gekozen, Async Sub(o)
                                         Dim p = DirectCast(o, BestelProject)

                                         Await ProjectGekozenAsync(p)
                                     End Sub

        ' The click reads _bon.ProjectId when it happens, not b, so it follows project changes
        ' made after the card was built. With no project the click does nothing.
        _projectNaam = New Button With {.HorizontalAlignment = HorizontalAlignment.Left, .Margin = New Thickness(0, 6, 0, 0)}
        _projectNaam.Classes.Add("FilterLabel")
        AddHandler _projectNaam.Click, Sub(s, e)
                                           If _bon.ProjectId <> "" Then
                                               _diensten.GaMetTerug(Function() New ProjectFicheView(_diensten, _bon.ProjectId, Nothing), Me)
                                           End If
                                       End Sub
        ' This call must come after _projectNaam exists, because it fills the button.
        ToonProjectNaam()

        Dim voorraadknop = New Button With {.Content = "×", .Padding = New Thickness(10, 4), .IsVisible = bewerk, .VerticalAlignment = VerticalAlignment.Stretch}

        voorraadknop.Classes.Add("Secondary")
        ToolTip.SetTip(voorraadknop, "Geen project: voor de voorraad")

        ' The × button is shown only in edit mode. It clears both project values, which returns
        ' the order to stock.
        AddHandler voorraadknop.Click, Sub(s, e)
                                           ZetProject("", "")
                                       End Sub

        Dim projVak = New Grid With {.ColumnDefinitions = New ColumnDefinitions("*,Auto")}

        projVak.Children.Add(_project)
        voorraadknop.Margin = New Thickness(4, 0, 0, 0)
        Grid.SetColumn(voorraadknop, 1)
        projVak.Children.Add(voorraadknop)

        ' The check on property names stops layout, focus and other property changes from marking
        ' the order as changed. The approval box and the project box are not in this list.
        For Each c In New Control() {_contact, _datum, _leverdatum, _status, _ref, _opm1, _opm2, _adres}
            AddHandler c.PropertyChanged, Sub(o, e)
                                              If e.Property.Name = "Text" OrElse e.Property.Name = "SelectedItem" OrElse e.Property.Name = "SelectedDate" Then Gewijzigd()
                                          End Sub
        Next

        ' Columns 0, 2, 4 and 6 hold fields, with 12-pixel gaps between them. After a 16-pixel
        ' gap, column 8 (1.3*) holds the delivery address. Rows 0–1 and 3–4 are label/editor
        ' pairs, row 2 is a 10-pixel spacer, and row 5 holds the project name and the approval
        ' box.
        Dim velden = New Grid With {.ColumnDefinitions = New ColumnDefinitions("*,12,*,12,*,12,*,16,1.3*"), .RowDefinitions = New RowDefinitions("Auto,Auto,10,Auto,Auto,Auto")}
        ' Places the label in row r and the editor in row r+1 of the same column. Callers
        ' therefore pass only rows 0 and 3.
        Dim veld =
            Sub(naam As String, c As Control, k As Integer, r As Integer)
                c.Margin = New Thickness(0, 2, 0, 0)
                Dim label = Kaart.CreateTextBlock(naam, "FieldLabel")

                Grid.SetColumn(label, k)
                Grid.SetRow(label, r)
                velden.Children.Add(label)
                Grid.SetColumn(c, k)
                Grid.SetRow(c, r + 1)
                velden.Children.Add(c)
            End Sub

        veld("Contactpersoon", _contact, 0, 0)
        veld("Besteld op", _datum, 2, 0)
        veld("Leverdatum", _leverdatum, 4, 0)
        veld("Status", _status, 6, 0)
        veld("Project", projVak, 0, 3)
        ' The project-name button sits under the project box and spans columns 0–2.
        Grid.SetRow(_projectNaam, 5)
        Grid.SetColumnSpan(_projectNaam, 3)
        velden.Children.Add(_projectNaam)
        veld("Referentie", _ref, 2, 3)
        veld("Opmerking 1", _opm1, 4, 3)
        veld("Opmerking 2", _opm2, 6, 3)

        ' The box is shown when the order is already approved, when the user may approve, or when
        ' an approval threshold exists. It can be changed only in edit mode by a user who may
        ' approve.
        _goedgekeurd = New CheckBox With {.Content = "Goedgekeurd", .IsChecked = b.Goedgekeurd, .IsEnabled = bewerk AndAlso _rechten.MagGoedkeuren, .IsVisible = b.Goedgekeurd OrElse _rechten.MagGoedkeuren OrElse _rechten.GoedkeuringVanaf.HasValue}
        ToolTip.SetTip(_goedgekeurd, If(_rechten.GoedkeuringVanaf.HasValue, VtF($"Vanaf {Fmt.Euro(_rechten.GoedkeuringVanaf.Value)} kan je een bestelbon pas afdrukken als hij goedgekeurd is."), "Goedkeuring van de bestelbon (TALTENIX)."))


        ' This uses Click rather than PropertyChanged, so setting IsChecked in code does not mark
        ' the order as changed.
        AddHandler _goedgekeurd.Click, Sub(s, e) Gewijzigd()
        Grid.SetColumn(_goedgekeurd, 6)
        Grid.SetRow(_goedgekeurd, 5)
        velden.Children.Add(_goedgekeurd)
        ' The address label stays in row 0. The textbox spans rows 1–5, so it fills the height
        ' beside both field rows.
        Dim leveradresLabel = Kaart.CreateTextBlock("Leveradres", "FieldLabel")

        Grid.SetColumn(leveradresLabel, 8)
        velden.Children.Add(leveradresLabel)
        _adres.Margin = New Thickness(0, 2, 0, 0)
        Grid.SetColumn(_adres, 8)
        Grid.SetRow(_adres, 1)
        Grid.SetRowSpan(_adres, 5)
        velden.Children.Add(_adres)

        _stappen.Velden(_contact, _datum, _leverdatum, _status, _ref, _opm1, _opm2, _adres, _goedgekeurd)

        Dim kaartRand = New Border With {.Child = velden}
        kaartRand.Classes.Add("Card")
        Return kaartRand
    End Function

    ''' <summary>
    ''' The searches, the result layout and the line creation are joined here. The delete button and
    ''' the step arrows sit to the right.
    ''' </summary>
    Private Function Toevoegbalk() As Control
        Dim toevoegen = New ZoekVak() With {.Watermark = "Artikel toevoegen: code of omschrijving (leeg = wat je het meest bij deze leverancier bestelt)  ·  Enter zonder keuze = tekstlijn"}

        ' The quick search starts from the bon's supplier's codes; the slow search below also
        ' looks in the descriptions of all articles.
        toevoegen.Snel = Async Function(t, annuleer)

                             Return Await ZoekArtikelSnelAsync(t, annuleer)
                         End Function


        toevoegen.Traag = Async Function(t, annuleer)

                              Return Await ZoekArtikelTraagAsync(t, annuleer)
                          End Function

        ' Empty parts are dropped before joining with " · ". With GeenPrijzen, the price slot
        ' shows only the unit and the source slot is empty. Otherwise a unit "m" gives the price
        ' followed by " / m", and an empty unit gives just the price.
        toevoegen.Weergave = Function(o)
                                 Dim artikel = DirectCast(o, BestelArtikel)
                                 Dim delen = New String() {artikel.Code, If(artikel.RefLeverancier <> "", Vt("lev. ") & artikel.RefLeverancier, ""), If(artikel.KeerBesteld > 0, VtF($"{artikel.KeerBesteld}× besteld het laatste jaar"), "")}

                                 Return Regel(artikel.Omschrijving, String.Join("  ·  ", delen.Where(Function(x) x <> "")), If(GeenPrijzen, artikel.Eenheid, Fmt.Prijs(artikel.Aankoopprijs) & If(artikel.Eenheid <> "", " / " & artikel.Eenheid, "")), If(GeenPrijzen, "", artikel.Prijsbron))
                             End Function

        ' The chosen article becomes an article line. Enter with nothing chosen becomes a
        ' free-text line, as the watermark says.
        Dim regels As New AddLineBarState With {.SearchBox = toevoegen, .Owner = Me}
        AddHandler toevoegen.Gekozen, AddressOf regels.AddArtikelLine
        AddHandler toevoegen.EnterZonderKeuze, AddressOf regels.AddOmschrijvingLine

        ' The button is always shown, while the Delete key in the grid works only in edit mode.
        ' Both call VerwijderLijn.
        Dim lijnWeg = New Button With {.Content = "Lijn verwijderen", .Margin = New Thickness(8, 0, 0, 0), .VerticalAlignment = VerticalAlignment.Stretch}

        lijnWeg.Classes.Add("Secondary")
        ToolTip.SetTip(lijnWeg, "Verwijdert de gekozen lijn (Delete). Enkel lijnen waarvan nog niets ontvangen is.")
        AddHandler lijnWeg.Click, Sub(s, e) VerwijderLijn()
        Dim stappenpijlen = _stappen.Knoppen()

        stappenpijlen.Margin = New Thickness(8, 0, 0, 0)
        Dim balk = New Grid With {.ColumnDefinitions = New ColumnDefinitions("*,Auto,Auto")}

        balk.Children.Add(toevoegen)
        Grid.SetColumn(lijnWeg, 1)
        balk.Children.Add(lijnWeg)
        Grid.SetColumn(stappenpijlen, 2)
        balk.Children.Add(stappenpijlen)

        Return balk
    End Function

    ''' <summary>
    ''' The grid is read-only only when neither bewerk nor _mag is true. Column sorting is off, so
    ''' the rows keep their order in _rijen.
    ''' </summary>
    Private Function MaakLijnen(bewerk As Boolean) As DataGrid
        Dim res = New DataGrid With {.AutoGenerateColumns = False, .SelectionMode = DataGridSelectionMode.Single, .IsReadOnly = Not bewerk AndAlso Not _mag, .ItemsSource = _rijen, .CanUserSortColumns = False}

        res.Columns.Add(New DataGridTextColumn() With {.Header = "Code", .Binding = New Binding("Code"), .Width = New DataGridLength(100), .IsReadOnly = True})
        res.Columns.Add(Kolom.Bewerkbaar("Omschrijving", "Omschrijving", 0, False,
                                           170))
        res.Columns.Add(Kolom.Bewerkbaar("Aantal", "AantalMetEenheid", 100, True, 0))
        res.Columns.Add(Kolom.Bewerkbaar("Korting", "Korting", 100, True, 0))

        ' Without prices, neither the Prijs nor the Totaal column exists. The total format has
        ' positive, negative and zero sections. For example, −3 shows as "−€ 3.00" with a true
        ' minus sign, and 0 shows as "€ 0". Separators follow the culture.
        If Not GeenPrijzen Then

            res.Columns.Add(Kolom.Bewerkbaar("Prijs", "Prijs", 90, True, 0))

            res.Columns.Add(Kolom.Rechts("Totaal", "Totaal", "{0:€ #,##0.00;−€ #,##0.00;€ 0}", 98, False))

        End If

        ' The column is always added, and the ShowWeight option only sets its starting visibility.
        _gewichtKolom = New DataGridTextColumn() With {.Header = "Gewicht", .Binding = New Binding("Gewicht"), .Width = New DataGridLength(90), .IsReadOnly = True, .IsVisible = Documentopties.Lees(BestelOpties, "ShowWeight")}

        res.Columns.Add(_gewichtKolom)
        res.Columns.Add(VoorraadKolom())
        res.Columns.Add(Kolom.Bewerkbaar("Project", "Project", 100, False, 0))
        res.Columns.Add(Kolom.Tekst("Binnen", "Ontvangen", 120, 0, Nothing))
        ' This stays Nothing unless the user has _mag and the order has a number.
        Dim nuOntvangen As DataGridBoundColumn = Nothing

        If _mag AndAlso _bon.Nummer <> "" Then
            nuOntvangen = Kolom.Bewerkbaar("Nu binnen", "NuOntvangen", 110, True, 0)

            res.Columns.Add(nuOntvangen)
        End If

        ' Rows whose data is not a BestelRij get a Nothing tooltip.
        AddHandler res.LoadingRow, Sub(s, e)
                                       Dim rij = TryCast(e.Row.DataContext, BestelRij)

                                       ToolTip.SetTip(e.Row, rij?.Uitleg)
                                   End Sub

        ' Outside edit mode with _mag, every edit except one in nuOntvangen is cancelled. When
        ' nuOntvangen is Nothing, every edit is cancelled. In edit mode nothing is cancelled here.
        AddHandler res.BeginningEdit, Sub(s, e)

                                          If Not bewerk AndAlso _mag AndAlso e.Column IsNot nuOntvangen Then
                                              e.Cancel = True
                                          End If

                                      End Sub

        AddHandler res.KeyDown, Sub(s, e)

                                    If e.Key = Key.Delete AndAlso bewerk Then VerwijderLijn()
                                End Sub

        Return res
    End Function

    ''' <summary>
    ''' Each cell is a checkbox bound two-way to Voorraad and enabled by KanWijzigen. The False
    ''' argument turns off control recycling for the template.
    ''' </summary>
    Private Function VoorraadKolom() As DataGridTemplateColumn
        Dim res = New DataGridTemplateColumn() With {.Header = "Voorraad", .Width = New DataGridLength(72)}

        res.CellTemplate = New FuncDataTemplate(Of Object)(Function(r, ns)
                                                               Dim vak = New CheckBox With {.HorizontalAlignment = HorizontalAlignment.Center, .VerticalAlignment = VerticalAlignment.Center}
                                                               ToolTip.SetTip(vak, "Voor de voorraad in plaats van voor een project")
                                                               vak.Bind(ToggleButton.IsCheckedProperty, New Binding("Voorraad") With {.Mode = BindingMode.TwoWay})
                                                               vak.Bind(InputElement.IsEnabledProperty, New Binding("KanWijzigen"))
                                                               Return vak
                                                           End Function, False)

        Return res
    End Function

End Class
