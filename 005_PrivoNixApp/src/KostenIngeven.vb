' Builds a dialog for entering loose cost lines on one project, collects them in an in-memory list
' and posts them all at once. ToonAsync first loads the project's cost defaults and stops with a
' message if the project is missing or locked. It then wires an article search box, the input
' fields and a read-only grid bound to the shared lines collection. The event lambdas share the
' chosen article, its code, the manual-sale-price flag and that collection. The dialog reopens
' until the user cancels or the service accepts the lines, and the result is the number of posted
' lines plus a message.
Imports System.Collections.ObjectModel
Imports System.Globalization
Imports System.Threading

Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Input
Imports Avalonia.Layout
Imports Avalonia.Media
Imports PrivoNix.Data
Imports PrivoNix.Documenten
Imports PrivoNix.Projecten
Imports PrivoNix.Uren

Public Module KostenIngeven

    ''' <summary>
    ''' Culture used for every number written into a field or search result, so decimals appear with
    ''' a comma, e.g. 12.5 becomes "12,50".
    ''' </summary>
    Private ReadOnly Nl As CultureInfo = CultureInfo.GetCultureInfo("nl-BE")
    ''' <summary>
    ''' Type codes paired with their labels. The combo shows the labels in this order, so a
    ''' SelectedIndex is mapped back through this array to get the code: index 0 gives code 1 and
    ''' index 3 gives code 0. Only code 1 keeps the article id and code on a line.
    ''' </summary>
    Private ReadOnly Soorten As (Integer, String)() = {
        (1, "Materiaal"), (3, "Materieel"),
        (4, "Onderaanneming"), (0, "Diversen")}

    ''' <summary>
    ''' Stacks a caption above a control with 4 pixels between them, the building block for every
    ''' input cell in the grids below.
    ''' </summary>
    Private Function Veld(label As String, c As Control) As Control
        Dim p As New StackPanel With {.Spacing = 4}
        p.Children.Add(Kaart.CreateTextBlock(label, "FieldLabel"))
        p.Children.Add(c)
        Return p
    End Function

    ''' <summary>
    ''' A null text is passed on as "" so the parser never sees Nothing. The parsed value comes back
    ''' through d, and the return value tells whether parsing succeeded.
    ''' </summary>
    Private Function Getal(t As String, ByRef d As Double) As Boolean
        Return LijnRij.LeesGetal(If(t, ""), d)
    End Function

    ''' <summary> Kosten op een project ingeven. Houdt ingetikte lijnen onder elkaar bij en boekt ze daarna
    ''' in één keer door naar het project. </summary>
    Public Async Function ToonAsync(vanaf As Control, diensten As Diensten, projectId As String) As Task(Of (Integer, String))
        ' Nothing here means the project id is unknown. Both early exits return a count of 0
        ' together with a translated message, before any UI is built.
        Dim p As ProjectKostStandaard = Await diensten.Projecten.KostStandaardAsync(projectId)
        If p Is Nothing Then
            Return (0, VertaalFuncties.VtF($"Project {projectId} bestaat niet."))
        End If
        If p.Vergrendeld Then
            Return (0, VertaalFuncties.VtF($"Project {projectId} is vergrendeld: er kan niets meer op geboekt worden."))
        End If

        ' De lijnen, tot ze doorgeboekt worden
        Dim lijnen As New ObservableCollection(Of ProjectKostInvoer)
        ' Last article picked from the catalogue. It is cleared by Enter without a pick and after
        ' each added line, so a later free line never inherits it.
        Dim artikel As Artikel = Nothing

        Dim artikelVak As New ZoekVak With {
            .Watermark = "Artikel uit de catalogus (code of omschrijving), of leeg laten voor een vrije lijn"}
        Dim soortVak As New ComboBox With {
            .ItemsSource = Soorten.Select(Function(x) x.Item2).ToList,
            .SelectedIndex = 0, .HorizontalAlignment = HorizontalAlignment.Stretch}
        Dim omschrijvingVak As New TextBox With {.Watermark = "Omschrijving"}
        ' Defaults to 1. It is reset to 1 after each added line.
        Dim aantalVak As New TextBox With {.Text = "1", .HorizontalContentAlignment = HorizontalAlignment.Right}
        Dim eenheidVak As New TextBox With {.Watermark = "st"}
        Dim kostVak As New TextBox With {.Watermark = "0,00", .HorizontalContentAlignment = HorizontalAlignment.Right}
        ' The hint only describes behaviour. The actual following of the surcharge is done by the
        ' kostVak handler below.
        Dim verkoopVak As New TextBox With {
            .Watermark = If(p.Toeslag, "volgt de toeslag", "0,00"),
            .HorizontalContentAlignment = HorizontalAlignment.Right}
        Dim wanneerVak As New CalendarDatePicker With {
            .SelectedDate = Date.Today, .SelectedDateFormat = CalendarDatePickerFormat.Short,
            .HorizontalAlignment = HorizontalAlignment.Stretch}
        Dim bonVak As New TextBox With {.Watermark = "bon of factuur leverancier"}
        ' Starts from the project's default. Like the date, receipt number, type and validation,
        ' it is not reset after a line is added, so those values carry over to the next line.
        Dim rekenaan As New CheckBox With {.Content = "Doorrekenen aan de klant", .IsChecked = p.Doorrekenen}
        ' Index 0 is shown as "(geen)" and the other entries as their text. The project's value is
        ' clamped into range: a value of 7 with four entries selects index 3, and a negative value
        ' selects 0. The selected index is stored unchanged as the line's Validatie.
        Dim validatieVak As New ComboBox With {
            .ItemsSource = UrenRegels.Validaties.Select(Function(v, i) If(i = 0, "(geen)", v)).ToList,
            .SelectedIndex = Math.Max(0, Math.Min(UrenRegels.Validaties.Length - 1, p.Validatie)),
            .HorizontalAlignment = HorizontalAlignment.Stretch}

        Dim melding As TextBlock = Kaart.CreateTextBlock("", "Muted")
        melding.TextWrapping = TextWrapping.Wrap

        Dim artikelCode As String = ""

        ' Both lookups receive the typed text, the project's RelatieId, a limit of 30 results and
        ' the cancellation token that the search box supplies.
        artikelVak.Snel = Async Function(t As String, annuleer As CancellationToken) As Task(Of IList)
                              Return Await diensten.Artikelen.ZoekSnelAsync(t, p.RelatieId, 30, annuleer, Nothing, 0)
                          End Function
        artikelVak.Traag = Async Function(t As String, annuleer As CancellationToken) As Task(Of IList)
                               Return Await diensten.Artikelen.ZoekInOmschrijvingAsync(t, p.RelatieId, 30, annuleer, Nothing, 0)
                           End Function
        ' Each hit shows code, description and cost price with thousands grouping, e.g. 1234.5
        ' shows as "1.234,50".
        artikelVak.Weergave = Function(o As Object) As Control
                                  Dim a As Artikel = CType(o, Artikel)
                                  Return Kaart.CreateTextBlock(VertaalFuncties.VtF($"{a.Artikelcode}  {a.Omschrijving}  ·  kost {a.Kostprijs.ToString("#,##0.00", Nl)}"), "Body")
                              End Function

        AddHandler artikelVak.Gekozen, Sub(o As Object)
                                           artikel = CType(o, Artikel)
                                           artikelCode = artikel.Artikelcode
                                           artikelVak.Tekst = artikel.Artikelcode & " " & artikel.Omschrijving
                                           soortVak.SelectedIndex = 0
                                           omschrijvingVak.Text = artikel.Omschrijving
                                           eenheidVak.Text = artikel.Eenheid
                                           kostVak.Text = artikel.Kostprijs.ToString("0.00##", Nl)
                                           Dim aanbod As Double = p.VoorstelVerkoop(1, artikel.Kostprijs)
                                           verkoopVak.Text = If(aanbod > 0, aanbod, artikel.Prijs).ToString("0.00##", Nl)
                                           ' Selecting the text lets typing replace the default
                                           ' quantity straight away.
                                           aantalVak.Focus()
                                           aantalVak.SelectAll()
                                       End Sub
        ' Enter without a pick turns the line into a free line. The typed text becomes the
        ' description only when that field is still empty, so an existing description is never
        ' overwritten.
        AddHandler artikelVak.EnterZonderKeuze, Sub(t As String)
                                                    artikel = Nothing
                                                    artikelCode = ""
                                                    If omschrijvingVak.Text = "" Then
                                                        omschrijvingVak.Text = t
                                                    End If
                                                    omschrijvingVak.Focus()
                                                End Sub

        ' Zolang de gebruiker de verkoopprijs niet zelf intikt, volgt ze de kostprijs
        Dim verkoopZelf As Boolean = False
        ' Text set by code while this box lacks focus leaves the flag false. Only edits made while
        ' the box has focus count as a manual sale price.
        AddHandler verkoopVak.TextChanged, Sub(s, e)
                                               If verkoopVak.IsFocused Then
                                                   verkoopZelf = True
                                               End If
                                           End Sub
        ' As long as no manual sale price exists, every cost change asks for a proposal using the
        ' current type's code. A proposal of 0 or less leaves the field untouched. Changing only
        ' the type does not recompute the price, because nothing listens to soortVak.
        AddHandler kostVak.TextChanged, Sub(s, e)
                                            Dim k As Double
                                            If Not verkoopZelf AndAlso Getal(kostVak.Text, k) Then
                                                Dim v As Double = p.VoorstelVerkoop(Soorten(Math.Max(0, soortVak.SelectedIndex)).Item1, k)
                                                If v > 0 Then
                                                    verkoopVak.Text = v.ToString("0.00##", Nl)
                                                End If
                                            End If
                                        End Sub

        ' De lijst
        Dim lijst As New DataGrid With {.AutoGenerateColumns = False, .IsReadOnly = True, .Height = 200, .ItemsSource = lijnen, .CanUserSortColumns = False}
        ' Columns bind to properties of ProjectKostInvoer, such as SoortTekst, TotaalKost and
        ' TotaalVerkoop. The grid follows the ObservableCollection by itself.
        lijst.Columns.Add(ProjectTaal.KolomInTaal(Kolom.Tekst("Soort", "SoortTekst", 110, 0, Nothing), Nothing))
        lijst.Columns.Add(Kolom.Lang("Omschrijving", "Omschrijving", 200, Nothing, 3, False))
        lijst.Columns.Add(Kolom.Rechts("Aantal", "Aantal", "{0:#,##0.###}", 80, False))
        ' The three-part format covers positive, negative and zero amounts: -5 shows as "−€ 5,00"
        ' and 0 as "€ 0".
        lijst.Columns.Add(Kolom.Rechts("Kost", "TotaalKost", "{0:€ #,##0.00;−€ #,##0.00;€ 0}", 100, False))
        lijst.Columns.Add(Kolom.Rechts("Verkoop", "TotaalVerkoop", "{0:€ #,##0.00;−€ #,##0.00;€ 0}", 100, False))
        lijst.Columns.Add(Kolom.Tekst("Datum", "Datum", 95, 0, "{0:dd/MM/yyyy}"))
        lijst.Columns.Add(Kolom.Tekst("Bon", "Bonnummer", 110, 0, Nothing))
        Dim leeg As TextBlock = Kaart.CreateTextBlock("Nog geen lijnen.", "Muted")
        ' Rebuilds the summary below the grid. It shows the count, the total cost, the total sale,
        ' and the sale total of only the lines marked for passing on. With sale totals of 100 and
        ' 50 where only the first is marked, "door te rekenen" shows 100. It must be called after
        ' every add or remove.
        Dim ververs As New NoArgAction(Sub()
                                           leeg.Text = If(lijnen.Count <> 0,
                                               VertaalFuncties.VtF($"{lijnen.Count} lijn(en) · kost {Fmt.Euro(lijnen.Sum(Function(x) x.TotaalKost))} · verkoop {Fmt.Euro(lijnen.Sum(Function(x) x.TotaalVerkoop))} · ") &
                                               VertaalFuncties.VtF($"door te rekenen {Fmt.Euro(lijnen.Where(Function(x) x.Doorrekenen).Sum(Function(x) x.TotaalVerkoop))}"),
                                               "Nog geen lijnen.")
                                       End Sub)
        ' The grid is read-only, so Delete on the selected row is the only way to take a line back
        ' out of the list.
        AddHandler lijst.KeyDown, Sub(s, e)
                                      If e.Key = Key.Delete AndAlso lijst.SelectedItem IsNot Nothing Then
                                          lijnen.Remove(CType(lijst.SelectedItem, ProjectKostInvoer))
                                          ververs.Invoke()
                                      End If
                                  End Sub

        Dim toevoeg As New Button With {.Content = "Lijn toevoegen", .VerticalAlignment = VerticalAlignment.Bottom}
        toevoeg.Classes.Add("Secondary")
        ' Checks run in this order: description, quantity, cost, sale price. The first failure
        ' writes a message and returns with every field left as typed. On success a new line is
        ' appended and the per-line fields are cleared.
        Dim toevoegAan As New NoArgAction(Sub()
                                              If String.IsNullOrWhiteSpace(omschrijvingVak.Text) Then
                                                  melding.Text = "Vul een omschrijving in (of kies een artikel)."
                                                  Return
                                              End If
                                              Dim aantal As Double
                                              ' Only 0 or an unparsable text is refused. A
                                              ' negative quantity such as -2 is accepted.
                                              If Not Getal(aantalVak.Text, aantal) OrElse aantal = 0 Then
                                                  melding.Text = "Vul een aantal in."
                                                  Return
                                              End If
                                              Dim kost As Double
                                              ' An empty cost or sale field counts as 0 rather
                                              ' than as an error.
                                              If Not Getal(If(kostVak.Text = "", "0", kostVak.Text), kost) Then
                                                  melding.Text = "De kostprijs is geen getal."
                                                  Return
                                              End If
                                              Dim verkoop As Double
                                              If Not Getal(If(verkoopVak.Text = "", "0", verkoopVak.Text), verkoop) Then
                                                  melding.Text = "De verkoopprijs is geen getal."
                                                  Return
                                              End If
                                              ' Math.Max guards against SelectedIndex -1 when
                                              ' nothing is selected.
                                              Dim soort As Integer = Soorten(Math.Max(0, soortVak.SelectedIndex)).Item1
                                              ' ArtId is only kept when an article is chosen and
                                              ' the type code is 1, and Code only for type code 1.
                                              ' With any other type the line becomes a free line
                                              ' even if an article was picked. Without a chosen
                                              ' date, today is used.
                                              lijnen.Add(New ProjectKostInvoer With {
                                                  .ArtId = If(artikel IsNot Nothing AndAlso soort = 1, artikel.Id, 0),
                                                  .ArtType = soort,
                                                  .Code = If(soort = 1, artikelCode, ""),
                                                  .Omschrijving = omschrijvingVak.Text.Trim(),
                                                  .Aantal = aantal,
                                                  .Eenheid = If(eenheidVak.Text, "").Trim(),
                                                  .Kostprijs = kost,
                                                  .Verkoopprijs = verkoop,
                                                  .Datum = If(wanneerVak.SelectedDate, Date.Today),
                                                  .Bonnummer = If(bonVak.Text, "").Trim(),
                                                  .Doorrekenen = rekenaan.IsChecked.GetValueOrDefault(),
                                                  .Validatie = Math.Max(0, validatieVak.SelectedIndex)})
                                              artikel = Nothing
                                              artikelCode = ""
                                              ' Clearing the flag lets the next cost entry propose
                                              ' a sale price again.
                                              verkoopZelf = False
                                              artikelVak.Leeg()
                                              omschrijvingVak.Text = ""
                                              aantalVak.Text = "1"
                                              eenheidVak.Text = ""
                                              kostVak.Text = ""
                                              verkoopVak.Text = ""
                                              melding.Text = ""
                                              ververs.Invoke()
                                              artikelVak.Focus2()
                                          End Sub)
        AddHandler toevoeg.Click, Sub(s, e) toevoegAan.Invoke()
        ' Enter op de verkoopprijs voegt de lijn toe
        AddHandler verkoopVak.KeyDown, Sub(s, e)
                                           ' Marking the key as handled stops Enter from being
                                           ' processed further once the line is added.
                                           If e.Key = Key.Enter Then
                                               e.Handled = True
                                               toevoegAan.Invoke()
                                           End If
                                       End Sub

        ' Each row's grid uses 12-pixel gutter columns, so the fields sit in the even columns 0,
        ' 2, 4 and so on.
        Dim rij1 As New Grid With {.ColumnDefinitions = New ColumnDefinitions("*,12,170")}
        rij1.Children.Add(Veld("Artikel", artikelVak))
        Dim naastSoort As Control = Veld("Soort", soortVak)
        Grid.SetColumn(naastSoort, 2)
        rij1.Children.Add(naastSoort)
        Dim rij2 As New Grid With {.ColumnDefinitions = New ColumnDefinitions("*,12,90,12,80,12,110,12,110")}
        rij2.Children.Add(Veld("Omschrijving", omschrijvingVak))
        For Each veldKolom In {(Veld("Aantal", aantalVak), 2), (Veld("Eenheid", eenheidVak), 4),
                               (Veld("Kost / eenh.", kostVak), 6), (Veld("Verkoop / eenh.", verkoopVak), 8)}
            Grid.SetColumn(veldKolom.Item1, veldKolom.Item2)
            rij2.Children.Add(veldKolom.Item1)
        Next
        Dim rij3 As New Grid With {.ColumnDefinitions = New ColumnDefinitions("150,12,*,12,170,12,Auto,12,Auto")}
        rij3.Children.Add(Veld("Datum", wanneerVak))
        For Each veldKolom In {(Veld("Bonnummer", bonVak), 2), (Veld("Validatie", validatieVak), 4)}
            Grid.SetColumn(veldKolom.Item1, veldKolom.Item2)
            rij3.Children.Add(veldKolom.Item1)
        Next
        rekenaan.VerticalAlignment = VerticalAlignment.Bottom
        rekenaan.Margin = New Thickness(0, 0, 0, 8)
        Grid.SetColumn(rekenaan, 6)
        rij3.Children.Add(rekenaan)
        Grid.SetColumn(toevoeg, 8)
        rij3.Children.Add(toevoeg)

        Dim rijen As New StackPanel With {.Spacing = 10}
        Dim uitleg As TextBlock = Kaart.CreateTextBlock(VertaalFuncties.Vt("Kosten die niet via een bestelbon, aankoopfactuur, werkbon of de voorraad op het project komen. " &
                                   "Vul een lijn in en klik op Lijn toevoegen (of Enter in de verkoopprijs); verzamel zo alle " &
                                   "lijnen en boek ze daarna in één keer door. Delete haalt de gekozen lijn uit de lijst.") &
                                   If(p.Toeslag, VertaalFuncties.Vt(" De verkoopprijs volgt de toeslag op kostprijs van het project."), ""), "Muted")
        uitleg.TextWrapping = TextWrapping.Wrap
        rijen.Children.Add(uitleg)
        rijen.Children.Add(rij1)
        rijen.Children.Add(rij2)
        rijen.Children.Add(rij3)
        rijen.Children.Add(melding)
        rijen.Children.Add(lijst)
        rijen.Children.Add(leeg)

        ' The same panel is shown again on every round, so the lines and the typed fields survive
        ' a failed posting. Any choice other than 1 returns (0, "") and nothing is posted.
        Do
            Dim fout As String
            Dim keuze As Integer = Await Dialoog.ToonAsync(vanaf, VertaalFuncties.VtF($"Kosten ingeven op project {projectId}"), rijen, 1000,
                                                           "Annuleren", "Doorboeken naar het project")
            If keuze <> 1 Then
                Return (0, "")
            End If
            ' A line that is filled in but not yet added is added before posting. toevoegAan
            ' clears the description only on success, so a description that is still there means
            ' validation failed, and the dialog reopens with its message.
            If Not String.IsNullOrWhiteSpace(omschrijvingVak.Text) Then
                toevoegAan.Invoke()
                If Not String.IsNullOrWhiteSpace(omschrijvingVak.Text) Then
                    Continue Do
                End If
            End If
            If lijnen.Count = 0 Then
                melding.Text = "Voeg eerst minstens één lijn toe."
                Continue Do
            End If
            ' A copy of the collection is passed. An empty string back means success and returns
            ' the line count, and any other text is translated and shown before the loop reopens
            ' the dialog.
            fout = Await diensten.Projecten.KostenIngevenAsync(projectId, lijnen.ToList())
            If fout = "" Then
                Return (lijnen.Count, "")
            End If
            melding.Text = VertaalFuncties.Vt(fout)
        Loop
    End Function

End Module
