' Builds and shows a modal dialog for editing every property of one document line: description,
' quantity, unit, price, discount, cost price, levies, VAT type and rate, revenue account, project
' phase and lot/serial numbers. ToonAsync skips hours lines, then loops over EenLijnAsync for the
' current index, stepping back or forward when it returns a direction of -1 or 1 and stopping on
' 0. EenLijnAsync builds fresh controls on each call, wires a live price summary and VAT warnings,
' and reshows the dialog until the input validates or is dismissed. It writes only changed fields
' back, partly through the LijnRij, and reports a change by comparing JSON snapshots of the line.
' The caller fills the public properties before calling ToonAsync.
Imports System.Globalization
Imports System.Text.Json
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Controls.Primitives
Imports Avalonia.Input
Imports Avalonia.Interactivity
Imports Avalonia.Layout
Imports Avalonia.Media
Imports PrivoNix.Documenten
Imports PrivoNix.Relaties

''' <summary>De lijnvenster: <em>alle</em> kenmerken van één factuur- of
''' bestellijn, overzichtelijk ondergebracht in één dialoog.</summary>
Public Class Lijnvenster

    ''' <summary>
    ''' Supplies the article lookup used to show article values, and the KostprijzenVerborgen flag
    ''' that hides the cost price field and the margin.
    ''' </summary>
    Public Property Diensten As Diensten
    ''' <summary>
    ''' All rows of the document; ToonAsync drops the hours lines from these before navigating.
    ''' </summary>
    Public Property Rijen As IList(Of LijnRij)
    Public Property BtwTypen As New List(Of Keuze)
    Public Property BtwCodes As New List(Of BtwCode)
    ''' <summary>
    ''' Effective VAT type for any line whose own BtwType is 0; a line type that differs from it
    ''' raises a warning.
    ''' </summary>
    Public Property DocBtwType As Integer = 1
    ''' <summary>
    ''' Editing is possible only when this is True and the line is not doorgeboekt; otherwise every
    ''' field is disabled and there is no OK button.
    ''' </summary>
    Public Property MagWijzigen As Boolean
    Public Property MetLotSerie As Boolean
    ''' <summary>
    ''' Applied as the description's MaxLength only when greater than 0.
    ''' </summary>
    Public Property MaxOmschrijving As Integer
    Public Property Keuzes As New LijnKeuzes
    ''' <summary>
    ''' Called with the row about to be shown, before each dialog opens; it may be Nothing.
    ''' </summary>
    Public Property Aanduiden As Action(Of LijnRij)

    ''' <summary>
    ''' Item in the phase combo box; ToString returns Naam so the combo shows the name, while Code
    ''' is what gets stored on the line.
    ''' </summary>
    Private Class FaseKeuze
        Public Property Code As Integer
        Public Property Naam As String = ""

        Public Overrides Function ToString() As String
            Return Naam
        End Function
    End Class

#Region "Onderdelen"

    ''' <summary>
    ''' Serialises the whole line so that a before/after comparison catches a change made by any
    ''' setter, including the ones that go through LijnRij.
    ''' </summary>
    Private Shared Function Momentopname(l As DocumentLijn) As String
        Return JsonSerializer.Serialize(l)
    End Function

    ''' <summary>
    ''' Puts the label above the control; with an empty label an 18-high spacer takes its place, so
    ''' the control lines up with neighbouring controls that do have a label.
    ''' </summary>
    Private Shared Function Blok(label As String, c As Control) As StackPanel
        Dim paneel = New StackPanel With {.Spacing = 6}
        If label <> "" Then
            paneel.Children.Add(Kaart.CreateTextBlock(label, "FieldLabel"))
        Else
            paneel.Children.Add(New Border With {.Height = 18}) ' lijnt velden uit die naast een label staan
        End If
        paneel.Children.Add(c)
        Return paneel
    End Function

    Private Shared Function Kop(tekst As String) As TextBlock
        Dim k = Kaart.CreateTextBlock(tekst, "FieldLabel")
        k.FontWeight = FontWeight.SemiBold
        k.Margin = New Thickness(0, 6, 0, 0)
        Return k
    End Function

    ''' <summary>
    ''' Controls go into the even columns 0, 2, 4 and so on, so the column string must alternate
    ''' content and gap columns: "*,12,90,12,*,12,90" places four controls in columns 0, 2, 4 and 6.
    ''' </summary>
    Private Shared Function Rij(kolommen As String, ParamArray blokken() As Control) As Grid
        Dim g = New Grid With {.ColumnDefinitions = New ColumnDefinitions(kolommen)}
        For i = 0 To blokken.Length - 1
            Grid.SetColumn(blokken(i), i * 2)
            g.Children.Add(blokken(i))
        Next
        Return g
    End Function

#End Region

#Region "Opening"

    ''' <summary>Opent de lijnvenster bij een lijn (de aangeduide rij); de
    ''' knoppen Vorige en Volgende verspringen naar de vorige of volgende lijn van
    ''' het document. True indien ergens een wijziging werd bevestigd.</summary>
    Public Async Function ToonAsync(vanaf As Control, start As LijnRij) As Task(Of Boolean)
        ' Hours lines are left out, so Vorige/Volgende skip them and "lijn x van y" counts only
        ' the rest; a start row that is not in this list returns False without showing anything.
        Dim lijnen = Rijen.Where(Function(x) Not x.Lijn.IsUren).ToList()
        Dim nr = lijnen.IndexOf(start)
        If nr < 0 Then Return False
        Dim gewijzigd = False
        ' The flag accumulates over every line visited, so a change saved on an earlier line is
        ' still reported after a later cancel; any direction other than -1 or 1 ends the loop, and
        ' the bounds checks keep nr in range.
        Do
            Aanduiden?.Invoke(lijnen(nr))
            Dim actie = Await EenLijnAsync(vanaf, lijnen(nr), nr, lijnen.Count)
            If actie.Gewijzigd Then gewijzigd = True
            Select Case actie.Richting
                Case -1 : If nr > 0 Then nr -= 1
                Case 1 : If nr < lijnen.Count - 1 Then nr += 1
                Case Else : Exit Do
            End Select
        Loop
        Return gewijzigd
    End Function

    ''' <summary>
    ''' Shows one line and returns whether it changed, plus the requested step: -1 for Vorige, 1 for
    ''' Volgende, 0 otherwise.
    ''' </summary>
    Private Async Function EenLijnAsync(vanaf As Control, r As LijnRij, nr As Integer,
                                        totaal As Integer) As Task(Of (Gewijzigd As Boolean, Richting As Integer))
        Dim l = r.Lijn
        Dim mag = MagWijzigen AndAlso Not l.IsDoorgeboekt
        Dim tekstlijn = r.IsTekstlijn
        Dim cultuur = CultureInfo.CurrentCulture
        Dim Num = Function(d As Double, f As String) d.ToString(f, cultuur)

        ' gegevens uit het artikel
        Dim artikelFiche As Artikel = Nothing
        ' Article data is fetched only for article lines that are not text lines; any failure is
        ' swallowed, so the dialog still opens, just without the article reference row or the copy
        ' button.
        If l.ArtikelId <> 0 AndAlso Not tekstlijn Then
            Try : artikelFiche = Await Diensten.Artikelen.LijndetailAsync(l.ArtikelId) : Catch : End Try
        End If

        ' de betroffen cellen (of uit het artikel overgenomen waarden)
        Dim Vak = Function(tekst As String, rechts As Boolean) As TextBox
                      ' Tag keeps the initial text; the gewijzigd check later compares Text to
                      ' Tag, so a field the user never touched is not written back, even when its
                      ' formatted text would parse differently from the stored value.
                      Dim v = New TextBox With {.Text = tekst, .Tag = tekst, .IsEnabled = mag}
                      v.HorizontalContentAlignment = If(rechts, HorizontalAlignment.Right, HorizontalAlignment.Left)
                      Return v
                  End Function
        ' Working copies of the levies, account and phase. When the line has no own detail
        ' (MetDetail False) and the article was found, the article values are shown. These copies
        ' are the baseline compared when saving and the values written back.
        Dim recupel As Double = l.Recupel, auvibel As Double = l.Auvibel, bebat As Double = l.Bebat,
            rek As String = l.Rekening, fase As Integer = l.Fase
        If Not l.MetDetail AndAlso artikelFiche IsNot Nothing Then
            recupel = artikelFiche.Recupel : auvibel = artikelFiche.Auvibel : bebat = artikelFiche.Bebat
            rek = artikelFiche.Rekening : fase = artikelFiche.Fase
        End If
        Dim tbOmschrijving = New TextBox With {.Text = l.Omschrijving, .AcceptsReturn = True, .TextWrapping = TextWrapping.Wrap,
                                               .MinHeight = 90, .MaxHeight = 220, .IsEnabled = mag,
                                               .Watermark = VertaalFuncties.Vt("Enter = nieuwe regel")}
        If MaxOmschrijving > 0 Then tbOmschrijving.MaxLength = MaxOmschrijving
        ' Quantity shows at most three decimals; text lines get an empty field.
        Dim tbAantal = Vak(If(tekstlijn, "", Num(l.Aantal, "0.###")), True)
        ' het aantal van voorraad- en reservatie-artikelen wordt in de tabel of in
        ' TALTENIX gewijzigd (dan boek je de voorraad mee)
        tbAantal.IsEnabled = mag AndAlso Not l.IsAfgeboekt AndAlso Not l.IsGereserveerd
        If l.IsAfgeboekt OrElse l.IsGereserveerd Then
            ToolTip.SetTip(tbAantal, VertaalFuncties.Vt("Van de voorraad of gereserveerd: het aantal wijzig je in de tabel (dan wordt de voorraad mee geboekt) of in TALTENIX."))
        End If
        Dim tbEenheid = Vak(l.Eenheid, False) : tbEenheid.MaxLength = 10
        ' The price field shows the row's gross price before discount, taken from the LijnRij
        ' rather than from the DocumentLijn.
        Dim tbPrijs = Vak(If(tekstlijn, "", Num(r.Brutoprijs, "0.00##")), True)
        ' A zero discount is shown empty; VanVak reads empty as 0, so the value comes back
        ' unchanged.
        Dim tbKorting = Vak(If(l.Korting = 0, "", Num(l.Korting, "0.##")), True)
        Dim tbKostprijs = Vak(Num(l.Kostprijs, "0.00##"), True)
        Dim tbRecupel = Vak(Num(recupel, "0.00##"), True), tbAuvibel = Vak(Num(auvibel, "0.00##"), True),
            tbBebat = Vak(Num(bebat, "0.00##"), True)
        Dim tbLotnummer = Vak(l.Lotnummer, False) : tbLotnummer.MaxLength = 50
        Dim tbSerienummer = Vak(l.Serienummer, False) : tbSerienummer.MaxLength = 50

        ' de keuzen
        Dim cbBtw = New ComboBox With {.ItemsSource = BtwTypen, .HorizontalAlignment = HorizontalAlignment.Stretch, .IsEnabled = mag}
        ' A line VAT type of 0 means the line inherits the document type.
        Dim btwType = If(l.BtwType <> 0, l.BtwType, DocBtwType)
        cbBtw.SelectedItem = BtwTypen.FirstOrDefault(Function(k) k.Waarde = btwType)
        Dim cbBtwCode = New ComboBox With {.ItemsSource = BtwCodes, .HorizontalAlignment = HorizontalAlignment.Stretch, .IsEnabled = mag}
        cbBtwCode.SelectedItem = BtwCodes.FirstOrDefault(Function(c) c.Code = l.BtwCode)
        ' Entry 0 is the placeholder for the default; saving maps it back to an empty account. The
        ' line's current account is appended when it is missing from the choices, so it stays
        ' selectable.
        Dim rekeningen As New List(Of String) From {VertaalFuncties.Vt("(standaard: artikel of instellingen)")}
        rekeningen.AddRange(Keuzes.Rekeningen)
        If rek <> "" AndAlso Not rekeningen.Contains(rek) Then rekeningen.Add(rek)
        Dim cbRekening = New ComboBox With {.ItemsSource = rekeningen, .HorizontalAlignment = HorizontalAlignment.Stretch, .IsEnabled = mag}
        cbRekening.SelectedItem = If(rek = "", rekeningen(0), rek)
        Dim fasen As New List(Of FaseKeuze) From {New FaseKeuze With {.Code = 0, .Naam = VertaalFuncties.Vt("(geen)")}}
        fasen.AddRange(Keuzes.Fasen.Select(Function(f) New FaseKeuze With {.Code = f.Item1, .Naam = If(Vertaling.IsFrans, f.Item3, f.Item2)}))
        If fase <> 0 AndAlso Not fasen.Any(Function(f) f.Code = fase) Then ' een verdwenen fase, zichtbaar houden
            fasen.Add(New FaseKeuze With {.Code = fase, .Naam = VertaalFuncties.VtF($"fase {fase}")})
        End If
        Dim cbFase = New ComboBox With {.ItemsSource = fasen, .HorizontalAlignment = HorizontalAlignment.Stretch, .IsEnabled = mag}
        cbFase.SelectedItem = fasen.FirstOrDefault(Function(f) f.Code = fase)

        ' berekende en afgeleide informatie
        Dim tbBerekening = Kaart.CreateTextBlock("", "Muted")
        tbBerekening.TextWrapping = TextWrapping.Wrap
        Dim tbBtwWaarschuwing = Kaart.CreateTextBlock("", "Muted")
        tbBtwWaarschuwing.TextWrapping = TextWrapping.Wrap
        tbBtwWaarschuwing.Foreground = Thema.Borstel("#B54708")
        Dim tbFout = Kaart.CreateTextBlock("", "Muted")
        tbFout.TextWrapping = TextWrapping.Wrap
        tbFout.Foreground = Thema.Borstel("#B42318")
        ' Empty text gives 0; otherwise "%" and "€" are stripped before parsing, so "12,5 %" is
        ' parsed as "12,5". Text that cannot be parsed gives NaN, which callers treat as invalid
        ' input.
        Dim VanVak = Function(tb As TextBox) As Double
                         If String.IsNullOrWhiteSpace(tb.Text) Then Return 0
                         Dim g As Double
                         Return If(LijnRij.LeesGetal(tb.Text.Replace("%", "").Replace("€", "").Trim(), g), g, Double.NaN)
                     End Function

        ' Rebuilds the live summary on every field change; text lines get none. With netto 90 and
        ' kostprijs 60, the margin reads (90−60)/90×100 = 33.3 %.
        Dim Berekening = Sub()
                             If tekstlijn Then Exit Sub
                             Dim aantal = VanVak(tbAantal), bruto = VanVak(tbPrijs),
                                 korting = VanVak(tbKorting), kostprijs = VanVak(tbKostprijs),
                                 bijdragen = VanVak(tbRecupel) + VanVak(tbAuvibel) + VanVak(tbBebat)
                             ' An invalid cost price does not block the summary; it only drops the
                             ' margin part.
                             If Double.IsNaN(aantal) OrElse Double.IsNaN(bruto) OrElse Double.IsNaN(korting) OrElse
                                     Double.IsNaN(bijdragen) Then
                                 tbBerekening.Text = VertaalFuncties.Vt("Kijk de getallen na.")
                                 Exit Sub
                             End If
                             Dim netto = LijnRij.Netto(bruto, korting)
                             Dim delen As New List(Of String)
                             delen.Add(VertaalFuncties.VtF($"Netto {netto.ToString("#,##0.00##", cultuur)} × {aantal.ToString("0.###", cultuur)} = € {(netto * aantal).ToString("#,##0.00", cultuur)}"))
                             If bijdragen <> 0 Then delen.Add(VertaalFuncties.VtF($"taksen € {(bijdragen * aantal).ToString("#,##0.00", cultuur)}"))
                             If Not Diensten.KostprijzenVerborgen AndAlso Not Double.IsNaN(kostprijs) AndAlso netto <> 0 AndAlso kostprijs <> 0 Then _
                                 delen.Add(VertaalFuncties.VtF($"marge {((netto - kostprijs) / netto * 100).ToString("0.#", cultuur)} %"))
                             tbBerekening.Text = String.Join("  ·  ", delen)
                         End Sub
        ' Gathers the document-type mismatch and the type/rate combination error into one warning,
        ' and hides the warning when there is nothing to say.
        Dim RefreshBtwInfo = Sub()
                                 Dim keuzeType = TryCast(cbBtw.SelectedItem, Keuze),
                                     code = TryCast(cbBtwCode.SelectedItem, BtwCode)
                                 Dim klachten As New List(Of String)
                                 If keuzeType IsNot Nothing AndAlso keuzeType.Waarde <> DocBtwType Then _
                                     klachten.Add(VertaalFuncties.VtF($"Ander btw-type dan het document (de klant is ‘{If(BtwTypen.FirstOrDefault(Function(k) k.Waarde = DocBtwType)?.Tekst, "?")}’)."))
                                 If keuzeType IsNot Nothing AndAlso code IsNot Nothing Then
                                     Dim fout = RelatieRegels.BtwCombinatieFout(keuzeType.Waarde, keuzeType.Tekst, code.Percentage)
                                     If fout <> "" Then klachten.Add(VertaalFuncties.Vt(fout))
                                 End If
                                 tbBtwWaarschuwing.Text = String.Join(" ", klachten)
                                 tbBtwWaarschuwing.IsVisible = klachten.Count > 0
                             End Sub
        For Each veld As TextBox In {tbAantal, tbPrijs, tbKorting, tbKostprijs, tbRecupel, tbAuvibel, tbBebat}
            AddHandler veld.TextChanged, Sub(s, e) Berekening()
        Next
        ' A VAT type with a fixed percentage switches the rate to the first code whose percentage
        ' matches within 0.001, and keeps the current rate when none matches; that selection
        ' change also triggers RefreshBtwInfo through the rate handler.
        AddHandler cbBtw.SelectionChanged, Sub(s, e)
                                               Dim keuzeType = TryCast(cbBtw.SelectedItem, Keuze), code = TryCast(cbBtwCode.SelectedItem, BtwCode)
                                               If keuzeType IsNot Nothing Then
                                                   Dim vast = PrivoNix.Relaties.RelatieRegels.VastPercentage(keuzeType.Waarde)
                                                   If vast IsNot Nothing AndAlso (code Is Nothing OrElse Math.Abs(code.Percentage - CDbl(vast)) > 0.001) Then
                                                       Dim nieuw = BtwCodes.FirstOrDefault(Function(x) Math.Abs(x.Percentage - CDbl(vast)) < 0.001)
                                                       If nieuw IsNot Nothing Then cbBtwCode.SelectedItem = nieuw
                                                   End If
                                               End If
                                               RefreshBtwInfo()
                                           End Sub
        AddHandler cbBtwCode.SelectionChanged, Sub(s, e) RefreshBtwInfo()
        ' Fills the summary and the warnings once before the first showing, since the handlers
        ' only react to later changes.
        Berekening() : RefreshBtwInfo()

        ' samenstellen
        Dim paneel = New StackPanel With {.Spacing = 12}
        Dim hoofd = New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 10}
        hoofd.Children.Add(Kaart.CreateTextBlock(If(tekstlijn, VertaalFuncties.Vt("Tekstlijn"),
                                If(l.Artikelcode <> "", l.Artikelcode, VertaalFuncties.Vt("Vrije lijn"))), "FieldLabel"))
        hoofd.Children.Add(Kaart.CreateTextBlock(VertaalFuncties.VtF($"lijn {nr + 1} van {totaal}"), "Muted"))
        paneel.Children.Add(hoofd)
        ' The read-only notice tells a locked document apart from a line forwarded elsewhere, and
        ' names the target number when it is known.
        If Not mag Then
            Dim uitleg = Kaart.CreateTextBlock(If(Not l.IsDoorgeboekt, VertaalFuncties.Vt("Dit document kan je niet (meer) wijzigen: enkel bekijken."),
                              If(l.NaarNummer <> "", VertaalFuncties.VtF($"Deze lijn is doorgeboekt naar {l.NaarNummer}: enkel bekijken."),
                                 VertaalFuncties.Vt("Deze lijn is doorgeboekt: enkel bekijken."))), "Muted")
            uitleg.Foreground = Thema.Borstel("#B54708")
            paneel.Children.Add(uitleg)
        End If
        paneel.Children.Add(Blok("Omschrijving", tbOmschrijving))
        If Not tekstlijn Then
            ' Text lines skip this whole block and show only the description, account, phase and
            ' error text.
            paneel.Children.Add(Rij("*,12,90,12,*,12,90", Blok("Aantal", tbAantal), Blok("Eenheid", tbEenheid),
                                               Blok("Prijs (vóór korting)", tbPrijs), Blok("Korting %", tbKorting)))
            ' With cost prices hidden, the cost field is never shown; its text stays equal to its
            ' Tag, so the stored cost price is left alone.
            If Not Diensten.KostprijzenVerborgen Then
                paneel.Children.Add(Rij("*,12,2*", Blok("Kostprijs", tbKostprijs), Blok("", tbBerekening)))
            Else
                paneel.Children.Add(tbBerekening)
            End If
            paneel.Children.Add(Kop("Taksen (per eenheid, excl. btw)"))
            paneel.Children.Add(Rij("*,12,*,12,*",
                Blok("Recupel", tbRecupel), Blok("Auvibel", tbAuvibel), Blok("Bebat", tbBebat)))
            paneel.Children.Add(Kop("Btw"))
            paneel.Children.Add(Rij("2*,12,*", Blok("Btw-type", cbBtw), Blok("Tarief", cbBtwCode)))
            paneel.Children.Add(tbBtwWaarschuwing)
        End If
        paneel.Children.Add(Kop("Boekhouding en project"))
        paneel.Children.Add(Rij("*,12,*", Blok("Verkooprekening", cbRekening), Blok("Projectfase", cbFase)))
        ' The reference row with the article's own account, phase and total levies appears only
        ' when the article was loaded.
        If artikelFiche IsNot Nothing Then
            Dim rijRef = New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 10}
            Dim faseNaam = fasen.FirstOrDefault(Function(f) f.Code = artikelFiche.Fase)?.Naam
            rijRef.Children.Add(Kaart.CreateTextBlock(VertaalFuncties.VtF($"Artikel: rekening {If(artikelFiche.Rekening = "", "—", artikelFiche.Rekening)}, fase {If(artikelFiche.Fase = 0 OrElse faseNaam Is Nothing, "—", faseNaam)}, taksen {(artikelFiche.Recupel + artikelFiche.Auvibel + artikelFiche.Bebat).ToString("0.00##", cultuur)}"), "Muted"))
            If mag Then
                Dim overnemen = New Button With {.Content = "Uit het artikel overnemen", .Padding = New Thickness(8, 2)}
                overnemen.Classes.Add("Secondary")
                ToolTip.SetTip(overnemen, VertaalFuncties.Vt("Taksen, verkooprekening en projectfase opnieuw zoals op de artikelfiche."))
                ' Copies the article's levies into the fields, which refreshes the summary through
                ' TextChanged. It selects the article's account, or the placeholder when that
                ' account is empty, and the article's phase, or "(geen)" when the phase is
                ' unknown. Nothing reaches the line until a save.
                AddHandler overnemen.Click, Sub(s, e)
                                                tbRecupel.Text = Num(artikelFiche.Recupel, "0.00##") : tbAuvibel.Text = Num(artikelFiche.Auvibel, "0.00##")
                                                tbBebat.Text = Num(artikelFiche.Bebat, "0.00##")
                                                If artikelFiche.Rekening <> "" AndAlso Not rekeningen.Contains(artikelFiche.Rekening) Then rekeningen.Add(artikelFiche.Rekening)
                                                cbRekening.SelectedItem = If(artikelFiche.Rekening = "", rekeningen(0), artikelFiche.Rekening)
                                                cbFase.SelectedItem = If(fasen.FirstOrDefault(Function(f) f.Code = artikelFiche.Fase), fasen(0))
                                            End Sub
                rijRef.Children.Add(overnemen)
            End If
            paneel.Children.Add(rijRef)
        End If
        If MetLotSerie AndAlso Not tekstlijn Then paneel.Children.Add(Rij("*,12,*", Blok("Lotnummer", tbLotnummer), Blok("Serienummer", tbSerienummer)))
        paneel.Children.Add(tbFout)

        ' de knoppen
        Dim namen As New List(Of String)
        ' The dialog returns a button index into this list, and the chosen text is then compared
        ' by value, so these strings must match the comparisons below.
        If nr > 0 Then namen.Add("◀ Vorige")
        If nr < totaal - 1 Then namen.Add("Volgende ▶")
        namen.Add(If(mag, "Annuleren", "Sluiten"))
        If mag Then namen.Add("OK")

        ' The dialog is shown again after a validation failure, with the message in tbFout and the
        ' entered values kept.
        Do
            ' de kaart wordt elke ronde opnieuw geopend met haar lengte ingepast
            Dim hoogte = TopLevel.GetTopLevel(vanaf)?.Bounds.Height
            ' The panel is detached from the previous round's ScrollViewer before it goes into a
            ' new one, since a control can have only one parent.
            If TypeOf paneel.Parent Is ScrollViewer Then _
                DirectCast(paneel.Parent, ScrollViewer).SetValue(ContentControl.ContentProperty, Nothing)
            ' Height follows the window minus 190, with a minimum of 320: a 700-high window gives
            ' 510, a 450-high one gives 320, and no top level gives 900 − 190 = 710.
            Dim kader = New ScrollViewer With {.Content = paneel, .Width = 680, .HorizontalScrollBarVisibility = ScrollBarVisibility.Disabled,
                                               .MaxHeight = Math.Max(320, If(hoogte, 900) - 190), .Padding = New Thickness(0, 0, 14, 0)}
            Dim knop = Await Dialoog.ToonAsync(vanaf, VertaalFuncties.Vt("Lijn"), kader, 740, namen.ToArray())
            ' A negative index means the dialog closed without a button; it is handled like
            ' Annuleren.
            Dim actie = If(knop < 0, "", namen(knop))
            Dim pijltje = If(actie = "◀ Vorige", -1, If(actie = "Volgende ▶", 1, 0))
            ' Read-only or dismissed returns no change but still passes on the direction; in edit
            ' mode Vorige and Volgende go on through validation and saving just like OK.
            If Not mag OrElse actie = "" OrElse actie = "Annuleren" OrElse actie = "Sluiten" Then
                Return (False, pijltje)
            End If

            ' de ingevulde velden gelegd naast de lijn in het document
            Dim klacht = ""
            Dim fAantal = VanVak(tbAantal), fPrijs = VanVak(tbPrijs), fKorting = VanVak(tbKorting),
                fKostprijs = VanVak(tbKostprijs), fRecupel = VanVak(tbRecupel), fAuvibel = VanVak(tbAuvibel),
                fBebat = VanVak(tbBebat)
            ' Only non-text lines are checked; the first failing check sets the message, and the
            ' discount may range from −100 to 100 inclusive.
            If Not tekstlijn Then
                If Double.IsNaN(fAantal) Then klacht = VertaalFuncties.Vt("Geef een geldig aantal (bv. 0,2).")
                If klacht = "" AndAlso Double.IsNaN(fPrijs) Then klacht = VertaalFuncties.Vt("Geef een geldige prijs.")
                If klacht = "" Then
                    If Double.IsNaN(fKorting) OrElse fKorting < -100 OrElse fKorting > 100 Then
                        klacht = VertaalFuncties.Vt("De korting is een percentage tussen −100 en 100.")
                    End If
                End If
                If klacht = "" AndAlso Double.IsNaN(fKostprijs) Then klacht = VertaalFuncties.Vt("Geef een geldige kostprijs.")
                If klacht = "" Then
                    If Double.IsNaN(fRecupel) OrElse Double.IsNaN(fAuvibel) OrElse Double.IsNaN(fBebat) Then
                        klacht = VertaalFuncties.Vt("Geef geldige bedragen voor de taksen (of laat ze leeg).")
                    End If
                End If
            End If
            If klacht <> "" Then
                tbFout.Text = klacht
                Continue Do
            End If

            ' Snapshot taken before any write, so the final comparison covers every change below.
            Dim voor = Momentopname(l)
            Dim gewijzigd = Function(tb As TextBox) Not String.Equals(If(tb.Text, ""), If(CStr(tb.Tag), ""), StringComparison.Ordinal)
            ' The description is compared with the line value itself rather than with Tag.
            If Not String.Equals(If(tbOmschrijving.Text, ""), l.Omschrijving, StringComparison.Ordinal) Then r.Omschrijving = If(tbOmschrijving.Text, "")
            Dim refTaksen = False
            If Not tekstlijn Then
                ' Quantity is written only when the field was editable, which excludes stock and
                ' reserved lines, and goes through ZetAantal on the row.
                If tbAantal.IsEnabled AndAlso gewijzigd(tbAantal) Then r.ZetAantal(fAantal)
                If gewijzigd(tbEenheid) Then l.Eenheid = If(tbEenheid.Text, "").Trim()
                ' The price is stored on the row as text in the current culture.
                If gewijzigd(tbPrijs) Then r.Prijs = fPrijs.ToString(cultuur)
                If gewijzigd(tbKorting) Then r.ZetKorting(fKorting)
                If gewijzigd(tbKostprijs) Then l.Kostprijs = fKostprijs
                ' A change in any one levy field replaces all three working copies with the parsed
                ' values, so an empty field becomes 0.
                If gewijzigd(tbRecupel) OrElse gewijzigd(tbAuvibel) OrElse gewijzigd(tbBebat) Then
                    recupel = fRecupel : auvibel = fAuvibel : bebat = fBebat : refTaksen = True
                End If
                Dim typeKeuze = TryCast(cbBtw.SelectedItem, Keuze)
                ' The type is written only when it differs from the effective type, so a line that
                ' inherits the document type keeps 0 if the user leaves it alone.
                If typeKeuze IsNot Nothing AndAlso typeKeuze.Waarde <> If(l.BtwType <> 0, l.BtwType, DocBtwType) Then r.BtwType = typeKeuze.Waarde
                Dim codeKeuze = TryCast(cbBtwCode.SelectedItem, BtwCode)
                If codeKeuze IsNot Nothing AndAlso codeKeuze.Code <> l.BtwCode Then r.BtwCode = codeKeuze.Code
                ' A lot or serial change also sets refTaksen, so the levies, account and phase are
                ' written and fixed at the same time.
                If MetLotSerie AndAlso (gewijzigd(tbLotnummer) OrElse gewijzigd(tbSerienummer)) Then
                    l.Lotnummer = If(tbLotnummer.Text, "").Trim()
                    l.Serienummer = If(tbSerienummer.Text, "").Trim()
                    refTaksen = True
                End If
            End If
            ' The placeholder or no selection gives an empty account, and no phase gives 0; both
            ' are compared with the working copies.
            Dim rekKeuze = TryCast(cbRekening.SelectedItem, String),
                nieuweRek = If(rekKeuze Is Nothing OrElse rekKeuze = rekeningen(0), "", rekKeuze),
                faseCode = If(TryCast(cbFase.SelectedItem, FaseKeuze)?.Code, 0)
            If nieuweRek <> rek OrElse faseCode <> fase Then refTaksen = True
            ' All levy, account and phase values are written together, Bijdragen becomes their sum
            ' (0.10 + 0 + 0.05 = 0.15), and MetDetail is set, so values that were shown from the
            ' article become the line's own.
            If refTaksen Then
                l.Recupel = recupel : l.Auvibel = auvibel : l.Bebat = bebat : l.Bijdragen = recupel + auvibel + bebat
                l.Rekening = nieuweRek : l.Fase = faseCode : l.MetDetail = True
            End If
            ' A change is reported, and the row refreshed, only when the serialised line actually
            ' differs; a save that wrote identical values reports none.
            Dim gewijzigdGeheel = Momentopname(l) <> voor
            If gewijzigdGeheel Then r.Ververs()
            Return (gewijzigdGeheel, pijltje)
        Loop
    End Function

#End Region

End Class
