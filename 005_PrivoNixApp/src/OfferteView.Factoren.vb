' Builds and shows the Calculatie dialog of an offer view, and applies per-type factors to a list
' of posts. CalculatieAsync reads stored values through CalcGetal and CalcTekst into controls
' arranged on three cards. It then hands every control to a CalculatieControls object, whose
' ApplyLaborCost, ApplyFactors and ApplyMiscCosts methods the buttons call while the dialog is
' open. After Overnemen it calls that object's SaveChanges and SaveFactors. FactorenAsync filters
' posts through an ExtraCostClosure and passes the filtered list with its apply method to
' ToepassenMetVoorbeeldAsync. The _gewijzigd flag, _melding and the header text are shared with
' the rest of the view.
Imports Avalonia.Controls
Imports Avalonia.Layout
Imports Avalonia.Media
Imports PrivoNix.Offertes
Imports STUNT
Imports STUNT.Codering

Partial Public Class OfferteView

    ' De calculatie-parameters in een dialoog, zoals het tabblad Calculatie van een offerte in TALTENIX.
    Private Async Function CalculatieAsync(bewerk As Boolean) As Task
        ' When GeenKost is True the whole method does nothing: no dialog is shown and no message
        ' or header is updated.
        If Not GeenKost Then
            Dim CurrentOfferte = _offerte
            ' Pre-checked only when two or more grid rows are selected; a single selected row
            ' leaves the methods aimed at all posts.
            Dim SelectedPostsOnlyCheck As New CheckBox With {.Content = "Enkel op de gekozen posten (anders alle posten)", .IsChecked = _grid.SelectedItems.Count > 1}

            Dim bepaling As New StackPanel With {.Spacing = 12}
            bepaling.Children.Add(Kaart.CreateTextBlock("Zoals het tabblad Calculatie van een offerte in TALTENIX.", "Muted"))

            Dim ArbeidComboBox As New ComboBox With {.ItemsSource = _keuzes.Arbeid.Select(Function(a) a.Item2).ToList(), .MinWidth = 260}
            ' FindIndex returns -1 when no labor entry has the stored labor_id, which leaves the
            ' combo box with no selection.
            ArbeidComboBox.SelectedIndex = _keuzes.Arbeid.FindIndex(Function(a) a.Item1 = CalcGetal("labor_id"))
            Dim ArbeidTextBox = GetalVak(CalcGetal("labor_c_price"), 110)
            AddHandler ArbeidComboBox.SelectionChanged, Sub()
                                                            ' A cleared selection gives Nothing, so the cost box
                                                            ' keeps its text; Item1 is the id matched above,
                                                            ' Item2 the shown name and Item3 the price text.
                                                            Dim rij = If(ArbeidComboBox.SelectedIndex >= 0, _keuzes.Arbeid(ArbeidComboBox.SelectedIndex).ToTuple(), Nothing)
                                                            ' Only a numeric price overwrites the box; for
                                                            ' example 42.5 is shown as 42.5 with the current
                                                            ' culture's decimal separator, and trailing zeros
                                                            ' beyond four decimals are dropped.
                                                            If rij IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(rij.Item3) AndAlso IsNumeric(rij.Item3) Then ArbeidTextBox.Text = CDbl(rij.Item3).ToString("0.####", Globalization.CultureInfo.CurrentCulture)
                                                        End Sub
            Dim nuToepassen As New Button With {.Content = "Nu toepassen op de posten"}
            nuToepassen.Classes.Add("Secondary")
            ToolTip.SetTip(nuToepassen, "Deze uurcode en loonkost op de posten zetten (bij een element op zijn middelen).")

            Dim ApplySalesPriceCheck As New CheckBox With {.Content = "Verkoopprijs toepassen", .IsChecked = CurrentOfferte.VerkoopprijsToepassen}
            ' The stored level 1 to 3 maps to index 0 to 2; a level of 0 or below picks index 0
            ' and 5 picks index 2.
            Dim PriceLevelSelector As New ComboBox With {.ItemsSource = {"Verkoopprijs 1", "Verkoopprijs 2", "Verkoopprijs 3"}, .SelectedIndex = Math.Max(0, Math.Min(2, CurrentOfferte.StandaardVerkoopprijs - 1)), .IsEnabled = CurrentOfferte.VerkoopprijsToepassen}
            Dim CustomerPriceTypeCheck As New CheckBox With {.Content = "Prijsbepaling van de klant", .IsChecked = CurrentOfferte.PrijstypeKlant}
            Dim PriceBlockCheck As New CheckBox With {.Content = "Prijs blokkeren (nieuwe elementen)", .IsChecked = CurrentOfferte.PrijsBlokkeren}
            Dim PrintPicturesCheck As New CheckBox With {.Content = "Afbeeldingen afdrukken", .IsChecked = CurrentOfferte.FotosAfdrukken}
            ' Keeps the level choice usable only while the sales-price check is on.
            AddHandler ApplySalesPriceCheck.IsCheckedChanged, Sub() PriceLevelSelector.IsEnabled = ApplySalesPriceCheck.IsChecked
            ' The label turns semibold while checked, as a visual cue only.
            AddHandler CustomerPriceTypeCheck.IsCheckedChanged, Sub() CustomerPriceTypeCheck.FontWeight = If(CustomerPriceTypeCheck.IsChecked, FontWeight.SemiBold, FontWeight.Regular)

            Dim delen As New StackPanel With {.Spacing = 6}
            delen.Children.Add(CalcRij("Uurcode", ArbeidComboBox))
            delen.Children.Add(CalcRij("Loonkost per uur", ArbeidTextBox, nuToepassen))
            delen.Children.Add(CalcRij("Verkoopprijs", ApplySalesPriceCheck, PriceLevelSelector))
            delen.Children.Add(CalcRij("", CustomerPriceTypeCheck))
            delen.Children.Add(CalcRij("", PriceBlockCheck))
            delen.Children.Add(CalcRij("", PrintPicturesCheck))
            bepaling.Children.Add(Projectoverzicht.Kaartje("Als standaard voor nieuwe posten", "Bewaard met de offerte; geldt meteen voor de posten die je daarna toevoegt.", delen))

            ' The four radio buttons share the group "methode", so exactly one method is chosen;
            ' this one starts checked.
            Dim FactorsPerTypeRadio As New RadioButton With {.Content = "Factoren per soort", .GroupName = "methode", .IsChecked = True}
            Dim MaterialFactorBox = GetalVak(CalcGetal("factor_material"), 80)
            Dim LaborFactorBox = GetalVak(CalcGetal("factor_labor"), 80)
            Dim EquipmentFactorBox = GetalVak(CalcGetal("factor_equipment"), 80)
            Dim SubcontractFactorBox = GetalVak(CalcGetal("factor_subcontract"), 80)
            Dim UnitPriceFactorBox = GetalVak(CalcGetal("factor_unitprice"), 80)
            Dim LibraryPricesRadio As New RadioButton With {.Content = "Verkoopprijzen uit de bibliotheek", .GroupName = "methode"}
            ' Index 0 means cost price with no factors, and 1 to 3 are the sales prices; the
            ' stored sales_price is clamped into 0..3, so 7 gives 3.
            Dim LibraryPriceSelector As New ComboBox With {.ItemsSource = {"Kostprijs (geen factoren)", "Verkoopprijs 1", "Verkoopprijs 2", "Verkoopprijs 3"}, .SelectedIndex = Math.Max(0, Math.Min(3, CInt(CalcGetal("sales_price"))))}
            Dim LaborQtyRadio As New RadioButton With {.Content = "Hoeveelheid uren", .GroupName = "methode"}
            Dim LaborQtyFactorBox = GetalVak(CalcGetal("factor_qty_labor"), 80)
            Dim AdditionalHoursBox = GetalVak(CalcGetal("additional_hours"), 80)
            Dim open As New RadioButton With {.Content = "Open begroting (factoren op het totaal)", .GroupName = "methode"}
            ' This builds three rows, read from keys factor_total_1 to factor_total_3 and their
            ' descriptions, the names "Methode toepassen" writes.
            Dim TotalFactorRows = Enumerable.Range(1, 3).Select(Function(i) (Factor:=GetalVak(CalcGetal($"factor_total_{i}"), 80), Omschrijving:=New TextBox With {.Text = CalcTekst($"factor_total_{i}_descr")})).ToList()
            Dim toepassen As New Button With {.Content = "Methode toepassen…"}
            toepassen.Classes.Add("Primary")
            Dim delenFactor As New StackPanel With {.Spacing = 6}
            delenFactor.Children.Add(FactorsPerTypeRadio)
            delenFactor.Children.Add(CalcRij("   materiaal / arbeid (%)", MaterialFactorBox, LaborFactorBox))
            delenFactor.Children.Add(CalcRij("   materieel / onderaanneming (%)", EquipmentFactorBox, SubcontractFactorBox))
            delenFactor.Children.Add(CalcRij("   factor op de eenheidsprijs (%)", UnitPriceFactorBox))
            delenFactor.Children.Add(LibraryPricesRadio)
            delenFactor.Children.Add(CalcRij("   prijs", LibraryPriceSelector))
            delenFactor.Children.Add(LaborQtyRadio)
            delenFactor.Children.Add(CalcRij("   uren + % of extra uren", LaborQtyFactorBox, AdditionalHoursBox))
            delenFactor.Children.Add(open)
            For Each v In TotalFactorRows
                delenFactor.Children.Add(CalcRij("   factor (%) en omschrijving", v.Factor, v.Omschrijving))
            Next
            delenFactor.Children.Add(SelectedPostsOnlyCheck)
            delenFactor.Children.Add(toepassen)
            bepaling.Children.Add(Projectoverzicht.Kaartje("Calculatiemethoden", "Op alle posten of op de gekozen posten, zoals in TALTENIX.", delenFactor))

            Dim kostsoorten As (String, String)() = {("company", "Algemene bedrijfskosten"), ("transport", "Transport"), ("calculation", "Calculatie"), ("design", "Ontwerp"), ("insurance", "Verzekering"), ("management", "Werfleiding"), ("building_site1", "Werfkosten 1"), ("building_site2", "Werfkosten 2"), ("building_site3", "Werfkosten 3"), ("building_site4", "Werfkosten 4"), ("any1", "Diversen 1"), ("any2", "Diversen 2"), ("any3", "Diversen 3")}
            ' Each tuple holds the key, the label, an amount box with the stored amount and a text
            ' box with the stored description (key & "_descr"), the names SaveChanges writes.
            Dim ExtraCostRows = kostsoorten.Select(Function(c) (c.Item1, c.Item2, GetalVak(CalcGetal(c.Item1), 80), New TextBox With {.Text = CalcTekst(c.Item1 & "_descr")})).ToList()
            Dim kostbox As New StackPanel With {.Spacing = 4}
            For Each k In ExtraCostRows
                kostbox.Children.Add(CalcRij(k.Item2, k.Item3, k.Item4))
            Next
            ' The distance box always starts at 0, so the transport button needs a distance typed
            ' in each time the dialog opens.
            Dim TransportTextBox = GetalVak(0, 80)
            ' The stored employee count is raised to at least 1, so a stored 0 shows as 1.
            Dim EmployeeCountBox = GetalVak(Math.Max(1, CalcGetal("qty_employees")), 80)
            Dim transport As New Button With {.Content = "Transport berekenen"}
            transport.Classes.Add("Secondary")
            ToolTip.SetTip(transport, "Zoals TALTENIX: km × transportkost per km × bestelwagens × mensen × (uren / 8 / mensen) × 2 (heen en terug).")
            AddHandler transport.Click, Sub()
                                            ' Both boxes are read at click time, so edits made
                                            ' after the dialog opened are used.
                                            Dim km = LeesVak(TransportTextBox), aantal = LeesVak(EmployeeCountBox)
                                            If km > 0 AndAlso aantal > 0 Then
                                                ' Example: 40 km, 2 people and a Transportkost of 0.5
                                                ' give 2 × 1 / 8 × 40 × 2 × 0.5 = 10. The result
                                                ' never falls below 1.25, even for a very short
                                                ' trip.
                                                Dim bedrag = Math.Max(1.25, 2 * 1 / 8 * km * aantal * _keuzes.Transportkost)
                                                ' The Transport row is found by its label, and only
                                                ' the text of its amount box changes here.
                                                Dim idx = ExtraCostRows.FindIndex(Function(k) k.Item2 = "Transport")
                                                If idx >= 0 Then ExtraCostRows(idx).Item3.Text = bedrag.ToString("0.####", Globalization.CultureInfo.CurrentCulture)
                                            Else
                                                ' A zero or negative distance or head count writes
                                                ' this hint to the view's message line instead of
                                                ' changing any amount.
                                                _melding.Text = "Vul de kilometerafstand tot de werf en het aantal mensen in."
                                            End If
                                        End Sub
            kostbox.Children.Add(CalcRij("Transport: km tot de werf / mensen", TransportTextBox, EmployeeCountBox, transport))

            Dim verdelen As New Button With {.Content = "Verdelen over de posten…"}
            verdelen.Classes.Add("Primary")
            kostbox.Children.Add(verdelen)
            bepaling.Children.Add(Projectoverzicht.Kaartje("Diverse kosten", "Het totaal wordt verdeeld over de posten volgens hun totaal, als extra kost (zoals in TALTENIX).", kostbox))

            Dim diverseKosten As New Button With {.Content = "‘Diversen’ op 0 zetten…"}
            diverseKosten.Classes.Add("Secondary")
            ToolTip.SetTip(diverseKosten, "De extra kost van alle posten met een kostprijs op 0 zetten (posten zonder kostprijs houden hun prijs).")
            bepaling.Children.Add(diverseKosten)

            ' Without bewerk these twelve controls are disabled; with bewerk each keeps its own
            ' state, so a level selector already disabled by an unchecked sales-price box stays
            ' disabled. The factor boxes, radio buttons, description boxes and the distance box
            ' are not in the list.
            For Each bedieningselement As Control In New Control() {ArbeidComboBox, ArbeidTextBox, nuToepassen, ApplySalesPriceCheck, PriceLevelSelector, CustomerPriceTypeCheck, PriceBlockCheck, PrintPicturesCheck, toepassen, verdelen, diverseKosten, transport}
                bedieningselement.IsEnabled = bedieningselement.IsEnabled AndAlso bewerk
            Next

            ' Reads the factors-per-type radio each time it is invoked rather than once, and
            ' treats an indeterminate state as False.
            Dim EnabledFlag As ResultFunc(Of Boolean) = Function() FactorsPerTypeRadio.IsChecked.GetValueOrDefault()
            ' The object holds the controls themselves, not their values, so its handlers and save
            ' methods read whatever is in the boxes when they run. FourthCheckBox is the
            ' print-pictures check and FifthCheckBox the selected-posts check.
            Dim calc As New CalculatieControls With {.Owner = Me, .CurrentOfferte = CurrentOfferte, .ArbeidComboBox = ArbeidComboBox, .ArbeidTextBox = ArbeidTextBox,
                .PriceLevelSelector = PriceLevelSelector, .ApplySalesPriceCheck = ApplySalesPriceCheck, .CustomerPriceTypeCheck = CustomerPriceTypeCheck,
                .PriceBlockCheck = PriceBlockCheck, .FourthCheckBox = PrintPicturesCheck, .EmployeeCountBox = EmployeeCountBox, .ExtraCostRows = ExtraCostRows,
                .FirstPriceBox = MaterialFactorBox, .LaborFactorBox = LaborFactorBox, .EquipmentFactorBox = EquipmentFactorBox, .FourthPriceBox = SubcontractFactorBox,
                .FifthPriceBox = UnitPriceFactorBox, .LaborQtyFactorBox = LaborQtyFactorBox, .AdditionalHoursBox = AdditionalHoursBox, .FifthCheckBox = SelectedPostsOnlyCheck,
                .FirstRadioButton = FactorsPerTypeRadio, .SecondRadioButton = LibraryPricesRadio, .SecondComboBox = LibraryPriceSelector, .ThirdRadioButton = LaborQtyRadio,
                .ValueRows = TotalFactorRows, .EnabledFlag = EnabledFlag}
            AddHandler nuToepassen.Click, AddressOf calc.ApplyLaborCost
            AddHandler toepassen.Click, AddressOf calc.ApplyFactors
            AddHandler verdelen.Click, AddressOf calc.ApplyMiscCosts
            ' Extra kost op 0 voor de posten met een kostprijs, met een voorbeeld vooraf.
            AddHandler diverseKosten.Click, AddressOf ResetExtraCostClicked

            ' The result is compared with 1 below; with bewerk that is the second button,
            ' Overnemen, while the read-only variant has only Sluiten.
            Dim keuze = Await Dialoog.ToonAsync(Vanaf, "Calculatie", New ScrollViewer With {.Content = bepaling, .MaxHeight = 680}, 820,
                                                If(bewerk, {"Annuleren", "Overnemen"}, {"Sluiten"}))

            ' Cancel, close or read-only mode still refreshes the header before leaving, and skips
            ' all saving.
            If keuze <> 1 OrElse Not bewerk Then
                KopTekstBijwerken()
                Exit Function
            End If

            ' De keuzes overnemen als standaard voor nieuwe posten.
            Dim standaardOvernemen As NoArgAction = Sub()
                                                        CurrentOfferte.VerkoopprijsToepassen = ApplySalesPriceCheck.IsChecked.GetValueOrDefault()
                                                        CurrentOfferte.StandaardVerkoopprijs = PriceLevelSelector.SelectedIndex + 1
                                                        CurrentOfferte.PrijstypeKlant = CustomerPriceTypeCheck.IsChecked.GetValueOrDefault()
                                                        CurrentOfferte.PrijsBlokkeren = PriceBlockCheck.IsChecked.GetValueOrDefault()
                                                        CurrentOfferte.FotosAfdrukken = PrintPicturesCheck.IsChecked.GetValueOrDefault()
                                                    End Sub
            ' The dialog's values are written back only on Overnemen, settings first and then the
            ' factor values.
            calc.SaveChanges()
            calc.SaveFactors()

            ' Whether the factors-per-type method is chosen decides below whether the offer is
            ' saved right away.
            Dim nuOpGekozen = EnabledFlag.Invoke()
            ' Set before the header refresh so the header shows the offer as changed.
            _gewijzigd = True
            KopTekstBijwerken()
            If nuOpGekozen Then
                Await BewaarAsync()
                ' The confirmation appears only when _gewijzigd is False after BewaarAsync
                ' returns, so a save that leaves it set shows no message here.
                If Not _gewijzigd Then _melding.Text = "Calculatie bewaard: nieuwe posten volgen nu deze standaard."
            Else
                ' Without saving, the changes stay in memory and _gewijzigd stays True.
                _melding.Text = "Calculatie overgenomen. Niet bewaard."
            End If
        End If
    End Function

    ' De factoren per soort toepassen op de posten, met een voorbeeld vooraf.
    Private Async Function FactorenAsync(posten As List(Of OfferteRij), fm As Double, fa As Double, fe As Double, fs As Double, fep As Double) As Task
        ' Elements are dropped. A non-zero fep keeps every other row; with fep at 0, only posts
        ' with price type 0 and a cost are kept.
        Dim zetFactoren As New ExtraCostClosure With {.MaterialFactorValue = fm, .LaborFactorValue = fa, .EquipmentFactorValue = fe, .SubcontractFactorValue = fs, .ExtraCostPercent = fep}
        ' The filtered list is fixed before the preview, so the preview and the apply step work on
        ' the same posts.
        Dim teWijzigen = posten.Where(AddressOf zetFactoren.HasCostToPrice).ToList()
        ' Percentages are shown with at most two decimals, for example 10 as 10 and 7.5 as 7.5.
        ' The unit-price part is added to the text only when fep is not 0.
        Await ToepassenMetVoorbeeldAsync("Factoren per soort", teWijzigen, AddressOf zetFactoren.ApplyExtraCost, Nothing,
                           VertaalFuncties.VtF($"Materiaal {fm:0.##} %, arbeid {fa:0.##} %, materieel {fe:0.##} %, onderaanneming {fs:0.##} %") &
                           If(fep <> 0, VertaalFuncties.VtF($", eenheidsprijs +{fep:0.##} %"), "") & VertaalFuncties.Vt(". Posten met een verkoopprijs en elementen houden hun factoren."))
    End Function
End Class
