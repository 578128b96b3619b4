' Holds the calculation window's input controls and the small state objects used when calculation
' changes are applied to offer lines. CalculatieControls reads its controls and either writes
' values through Owner.CalcZet or passes the rows from Owner.CalcPosten to one of Owner's async
' apply methods. The nested closure and state classes carry values captured beforehand and expose
' per-line methods that change an OfferteLijn or its resources in place. ImportPanel gathers the
' state of the measurement-sheet import window. Fields must be set before any method runs, because
' none of them are checked for Nothing.
Imports Avalonia.Controls
Imports Avalonia.Interactivity
Imports PrivoNix.Contract
Imports PrivoNix.Data
Imports PrivoNix.Offertes

Partial Public Class OfferteView
    Inherits UserControl
    Implements IHerkenbaar, ILaadbaar

    ''' <summary>
    ''' Invoervelden van het calculatievenster en hun acties.
    ''' </summary>
    Partial Friend NotInheritable Class CalculatieControls
        Public ArbeidComboBox As ComboBox
        Public ArbeidTextBox As TextBox
        Public PriceLevelSelector As ComboBox
        Public ApplySalesPriceCheck As CheckBox
        Public CustomerPriceTypeCheck As CheckBox
        Public EmployeeCountBox As TextBox
        ''' <summary>
        ''' Item1 is the calculation key, Item3 holds the amount and Item4 the description, which is
        ''' stored under the key with "_descr" appended. Item2 is not read here.
        ''' </summary>
        Public ExtraCostRows As List(Of (String, String, TextBox, TextBox))
        Public CurrentOfferte As Offerte
        Public PriceBlockCheck As CheckBox
        Public FourthCheckBox As CheckBox
        Public FirstPriceBox As TextBox
        Public LaborFactorBox As TextBox
        Public EquipmentFactorBox As TextBox
        Public FourthPriceBox As TextBox
        Public FifthPriceBox As TextBox
        Public LaborQtyFactorBox As TextBox
        Public AdditionalHoursBox As TextBox
        Public FifthCheckBox As CheckBox
        Public FirstRadioButton As RadioButton
        Public SecondRadioButton As RadioButton
        Public ThirdRadioButton As RadioButton
        Public SecondComboBox As ComboBox
        ''' <summary>
        ''' ApplyFactors reads exactly the first three entries, so the list needs at least three
        ''' rows. Item1 is the value box and Item2 the description box.
        ''' </summary>
        Public ValueRows As List(Of (TextBox, TextBox))
        ''' <summary>
        ''' Only ApplyMiscCosts calls this, and it ignores the result.
        ''' </summary>
        Public EnabledFlag As ResultFunc(Of Boolean)
        Public Owner As OfferteView

        ''' <summary>
        ''' Bewaart de gewijzigde calculatiegegevens. Geeft True als er iets veranderd is.
        ''' </summary>
        Friend Function SaveChanges() As Boolean
            Dim gewijzigd = False
            ' With no labor entry selected, this falls back to the stored labor_id, so the
            ' comparison below sees no change.
            Dim arbeidId As Integer = If(ArbeidComboBox.SelectedIndex >= 0, Owner._keuzes.Arbeid(ArbeidComboBox.SelectedIndex).Item1, CInt(Owner.CalcGetal("labor_id")))
            If arbeidId <> CInt(Owner.CalcGetal("labor_id")) Then
                Owner.CalcZet("labor_id", arbeidId)
                gewijzigd = True
            End If
            ' The 1e-6 tolerance keeps float noise from counting as an edit. A stored 45 against a
            ' typed 45.0000004 is not rewritten.
            If Math.Abs(LeesVak(ArbeidTextBox) - Owner.CalcGetal("labor_c_price")) > 0.000001 Then
                Owner.CalcZet("labor_c_price", LeesVak(ArbeidTextBox))
                gewijzigd = True
            End If
            ' SelectedIndex is zero-based and price levels start at 1, so index 0 becomes level 1.
            ' With nothing selected, the index is -1 and the level is 0.
            Dim prijsniveau As Integer = PriceLevelSelector.SelectedIndex + 1
            ' The default price level only counts as a change while applying the sales price is
            ' checked. Moving the selector while it is unchecked changes nothing.
            If CurrentOfferte.VerkoopprijsToepassen <> ApplySalesPriceCheck.IsChecked.GetValueOrDefault() _
                OrElse (ApplySalesPriceCheck.IsChecked.GetValueOrDefault() AndAlso CurrentOfferte.StandaardVerkoopprijs <> prijsniveau) _
                OrElse CurrentOfferte.PrijstypeKlant <> CustomerPriceTypeCheck.IsChecked.GetValueOrDefault() _
                OrElse CurrentOfferte.PrijsBlokkeren <> PriceBlockCheck.IsChecked.GetValueOrDefault() _
                OrElse CurrentOfferte.FotosAfdrukken <> FourthCheckBox.IsChecked.GetValueOrDefault() Then
                CurrentOfferte.VerkoopprijsToepassen = ApplySalesPriceCheck.IsChecked.GetValueOrDefault()
                ' When the box is unchecked, StandaardVerkoopprijs keeps its previous level.
                If CurrentOfferte.VerkoopprijsToepassen Then
                    CurrentOfferte.StandaardVerkoopprijs = prijsniveau
                End If
                CurrentOfferte.PrijstypeKlant = CustomerPriceTypeCheck.IsChecked.GetValueOrDefault()
                CurrentOfferte.PrijsBlokkeren = PriceBlockCheck.IsChecked.GetValueOrDefault()
                CurrentOfferte.FotosAfdrukken = FourthCheckBox.IsChecked.GetValueOrDefault()
                gewijzigd = True
            End If
            ' Extra cost rows and the employee count below are written when they differ but never
            ' set gewijzigd. The return value therefore reflects only the labor fields and the
            ' offer flags.
            For Each rij In ExtraCostRows
                If Math.Abs(LeesVak(rij.Item3) - Owner.CalcGetal(rij.Item1)) > 0.000001 Then
                    Owner.CalcZet(rij.Item1, LeesVak(rij.Item3))
                End If
                ' Null text counts as empty, and the text is trimmed before comparing, so
                ' surrounding spaces alone do not trigger a write.
                If If(rij.Item4.Text, "").Trim() <> Owner.CalcTekst(rij.Item1 & "_descr") Then
                    Owner.CalcZet(rij.Item1 & "_descr", If(rij.Item4.Text, "").Trim())
                End If
            Next
            If Math.Abs(LeesVak(EmployeeCountBox) - Owner.CalcGetal("qty_employees")) > 0.000001 Then
                ' The comparison uses the unrounded box value, but CInt stores it rounded to the
                ' nearest integer (ties to even): 3.7 becomes 4 and 2.5 becomes 2.
                Owner.CalcZet("qty_employees", CInt(LeesVak(EmployeeCountBox)))
            End If
            Return gewijzigd
        End Function

        ''' <summary>
        ''' Bewaart de ingevulde factoren.
        ''' </summary>
        Friend Sub SaveFactors()
            ' All seven values are written every time, with no change check and no result, unlike
            ' SaveChanges.
            Owner.CalcZet("factor_material", LeesVak(FirstPriceBox))
            Owner.CalcZet("factor_labor", LeesVak(LaborFactorBox))
            Owner.CalcZet("factor_equipment", LeesVak(EquipmentFactorBox))
            Owner.CalcZet("factor_subcontract", LeesVak(FourthPriceBox))
            Owner.CalcZet("factor_unitprice", LeesVak(FifthPriceBox))
            Owner.CalcZet("factor_qty_labor", LeesVak(LaborQtyFactorBox))
            Owner.CalcZet("additional_hours", LeesVak(AdditionalHoursBox))
        End Sub

        ''' <summary>
        ''' Uurcode en loonkost op de posten toepassen.
        ''' </summary>
        Friend Async Sub ApplyLaborCost(sender As Object, e As RoutedEventArgs)
            ' Unlike SaveChanges, an unselected labor entry gives id 0 here rather than the stored
            ' labor_id.
            Dim arbeidId As Integer = If(ArbeidComboBox.SelectedIndex >= 0, Owner._keuzes.Arbeid(ArbeidComboBox.SelectedIndex).Item1, 0)
            Dim uurkost As Double = LeesVak(ArbeidTextBox)
            ' FifthCheckBox decides which rows CalcPosten returns. The first delegate changes the
            ' lines and the second changes the resources of a line.
            Await Owner.ToepassenMetVoorbeeldAsync("Loonkost toepassen", Owner.CalcPosten(FifthCheckBox.IsChecked.GetValueOrDefault()),
                Sub(l As OfferteLijn)
                    ' Element lines are not changed themselves. Their resources receive the values
                    ' through the second delegate.
                    If Not l.IsElement Then
                        l.ArbeidId = arbeidId
                        l.Uurkost = uurkost
                    End If
                End Sub,
                Sub(l As OfferteLijn, middelen As List(Of ElementMiddel))
                    For Each m In middelen
                        m.ArbeidId = arbeidId
                        m.Uurkost = uurkost
                    Next
                End Sub,
                VertaalFuncties.VtF($"Uurcode en loonkost {Fmt.Prijs(uurkost)} per uur."))
        End Sub

        ''' <summary>
        ''' Factoren, verkoopprijzen of uren toepassen, of de factoren op het totaal bijhouden.
        ''' </summary>
        Friend Async Sub ApplyFactors(sender As Object, e As RoutedEventArgs)
            ' The radio buttons are tested in order, and the first checked one wins. If none is
            ' checked, the factors are only recorded on the total.
            Dim posten As List(Of OfferteRij) = Owner.CalcPosten(FifthCheckBox.IsChecked.GetValueOrDefault())
            If FirstRadioButton.IsChecked.GetValueOrDefault() Then
                Await Owner.FactorenAsync(posten, LeesVak(FirstPriceBox), LeesVak(LaborFactorBox), LeesVak(EquipmentFactorBox), LeesVak(FourthPriceBox), LeesVak(FifthPriceBox))
            ElseIf SecondRadioButton.IsChecked.GetValueOrDefault() Then
                Await Owner.VerkoopprijzenToepassenAsync(posten, SecondComboBox.SelectedIndex)
            ElseIf ThirdRadioButton.IsChecked.GetValueOrDefault() Then
                Await Owner.UrenAsync(posten, LeesVak(LaborQtyFactorBox), LeesVak(AdditionalHoursBox))
            Else
                ' This branch changes no rows. It stores the three total factors, marks Owner as
                ' changed and shows a message, without saving.
                Owner.CalcZet("fl_factor_total_price", True)
                ' i runs 0 to 2 and maps to keys factor_total_1 to factor_total_3.
                For i = 0 To 2
                    Owner.CalcZet($"factor_total_{i + 1}", LeesVak(ValueRows(i).Item1))
                    Owner.CalcZet($"factor_total_{i + 1}_descr", If(ValueRows(i).Item2.Text, "").Trim())
                Next
                Owner._gewijzigd = True
                Owner._melding.Text = "Open begroting: de factoren op het totaal zijn bijgehouden (de posten veranderen niet, zoals in TALTENIX). Niet bewaard."
            End If
        End Sub

        ''' <summary>
        ''' Diverse kosten over de posten verdelen.
        ''' </summary>
        Friend Async Sub ApplyMiscCosts(sender As Object, e As RoutedEventArgs)
            EnabledFlag.Invoke()
            ' The amount spread is the sum of all extra cost boxes. For example, 100, 250 and 0
            ' give 350.
            Await Owner.DiverseKostenAsync(Owner.CalcPosten(FifthCheckBox.IsChecked.GetValueOrDefault()), ExtraCostRows.Sum(Function(k) LeesVak(k.Item3)))
        End Sub
    End Class

    ''' <summary>
    ''' Factoren en extra kost op een post toepassen.
    ''' </summary>
    Friend NotInheritable Class ExtraCostClosure
        ''' <summary>
        ''' This is a percentage on the unit price. At 0 the target-price step in ApplyExtraCost is
        ''' skipped.
        ''' </summary>
        Public ExtraCostPercent As Double
        Public MaterialFactorValue As Double
        Public LaborFactorValue As Double
        Public EquipmentFactorValue As Double
        Public SubcontractFactorValue As Double

        ''' <summary>
        ''' True exactly when ApplyExtraCost would change a non-element line: either the extra
        ''' percentage is set, or the price type is 0 and at least one cost is nonzero.
        ''' </summary>
        Friend Function HasCostToPrice(rw As OfferteRij) As Boolean
            Return Not rw.Lijn.IsElement AndAlso (ExtraCostPercent <> 0 OrElse rw.Lijn.Prijstype = 0 AndAlso (rw.Lijn.KostMateriaal <> 0 OrElse rw.Lijn.KostArbeid <> 0 OrElse rw.Lijn.KostMaterieel <> 0 OrElse rw.Lijn.KostOnderaanneming <> 0))
        End Function

        Friend Sub ApplyExtraCost(l As OfferteLijn)
            ' Factors are overwritten only on lines with price type 0 that carry some cost. Other
            ' lines keep their factors.
            If l.Prijstype = 0 Then
                If l.KostMateriaal <> 0 OrElse l.KostArbeid <> 0 OrElse l.KostMaterieel <> 0 OrElse l.KostOnderaanneming <> 0 Then
                    l.FactorMateriaal = MaterialFactorValue
                    l.FactorArbeid = LaborFactorValue
                    l.FactorMaterieel = EquipmentFactorValue
                    l.FactorOnderaanneming = SubcontractFactorValue
                End If
            End If
            If ExtraCostPercent <> 0 Then
                ' BerekenPost runs first so that Eenheidsprijs reflects the factors just set.
                Offerteberekening.BerekenPost(l)
                Dim doelprijs As Double = l.Eenheidsprijs * (1 + ExtraCostPercent / 100)
                ' Worked example: unit price 100 and percent 10 give a target of 110. Material 50
                ' at factor 20 gives 60, and labor 40 at factor 0 gives 40, for 100 in total.
                ' ExtraKost becomes 110 - 100 = 10, replacing rather than adding to the old value.
                Dim zonderExtra As Double = l.KostMateriaal * (1 + l.FactorMateriaal / 100) + l.KostArbeid * (1 + l.FactorArbeid / 100) + l.KostMaterieel * (1 + l.FactorMaterieel / 100) + l.KostOnderaanneming * (1 + l.FactorOnderaanneming / 100)
                l.ExtraKost = Offerteberekening.R(doelprijs - zonderExtra, 6)
            End If
        End Sub
    End Class

    ''' <summary>
    ''' Een verkoopprijstype op een post toepassen.
    ''' </summary>
    Friend NotInheritable Class PriceTypeClosure
        Public PriceType As Integer
        Public SalesPrices As Dictionary(Of String, ArtikelVerkoopprijs)
        Public FactorCalculator As CostResolver(Of Double, Double, Double)

        Friend Sub ApplyPriceType(l As OfferteLijn)
            ' Extra cost and all four factors are cleared first, so nothing from an earlier
            ' calculation carries over.
            l.ExtraKost = 0
            l.FactorMateriaal = 0
            l.FactorArbeid = 0
            l.FactorMaterieel = 0
            l.FactorOnderaanneming = 0
            l.Prijstype = If(PriceType = 0, 0, PriceType)
            If Not l.IsElement AndAlso PriceType <> 0 Then
                Dim prijs As ArtikelVerkoopprijs = Nothing
                ' Prices are looked up by "ArtType:ArtId". When no price exists, the line falls
                ' back to price type 0 with its factors left at zero.
                If Not SalesPrices.TryGetValue($"{l.ArtType}:{l.ArtId}", prijs) Then
                    l.Prijstype = 0
                    Return
                End If
                l.FactorMateriaal = FactorCalculator.Invoke(prijs.Materiaal, l.KostMateriaal)
                ' For labor, the hourly sales price is scaled by the line's norm before it is
                ' compared with the labor cost.
                l.FactorArbeid = FactorCalculator.Invoke(prijs.PerUur * l.Norm, l.KostArbeid)
                l.FactorMaterieel = FactorCalculator.Invoke(prijs.Materieel, l.KostMaterieel)
                l.FactorOnderaanneming = FactorCalculator.Invoke(prijs.Onderaanneming, l.KostOnderaanneming)
            End If
        End Sub
    End Class

    ''' <summary>
    ''' Uren (normen) van posten en hun middelen aanpassen.
    ''' </summary>
    Friend NotInheritable Class HoursState
        ''' <summary>
        ''' A nonzero FixedNormPercent takes precedence over spreading TotalNorm across TotalHours.
        ''' </summary>
        Public FixedNormPercent As Double
        Public TotalHours As Double
        Public TotalNorm As Double
        Public NormCalculator As ValueProvider(Of OfferteLijn, Double)

        ''' <summary>
        ''' A Nothing source leaves every field at its default. NormCalculator is shared with the
        ''' source, not copied.
        ''' </summary>
        Public Sub New(other As HoursState)
            If other IsNot Nothing Then
                FixedNormPercent = other.FixedNormPercent
                TotalHours = other.TotalHours
                TotalNorm = other.TotalNorm
                NormCalculator = other.NormCalculator
            End If
        End Sub

        Friend Function CalculateNorm(l As OfferteLijn) As Double
            Dim norm As Double
            If FixedNormPercent <> 0 Then
                norm = l.Norm * (1 + FixedNormPercent / 100)
            Else
                ' Aantal cancels out, so the norm grows by the factor 1 + TotalNorm / TotalHours.
                ' With norm 2, TotalHours 100 and TotalNorm 10, the result is 2 + 2 * 10 / 100 =
                ' 2.2. Lines with zero quantity or zero TotalHours keep their norm.
                norm = If(TotalHours <> 0 AndAlso l.Aantal <> 0, l.Norm + l.Aantal * l.Norm / TotalHours * TotalNorm / l.Aantal, l.Norm)
            End If
            Return norm
        End Function

        Friend Sub ApplyNorm(l As OfferteLijn)
            If Not l.IsElement Then
                ' This goes through NormCalculator, not CalculateNorm directly, so whatever
                ' delegate was assigned decides the new norm.
                l.Norm = NormCalculator.Invoke(l)
            End If
        End Sub

        Friend Sub ApplyNormToElements(l As OfferteLijn, middelen As List(Of ElementMiddel))
            ' The ratio is taken against the line's current norm. Since ApplyNorm skips element
            ' lines, an element line still carries its old norm here.
            Dim oudeNorm As Double = l.Norm
            Dim verhouding As Double
            ' A zero old norm leaves the resources untouched and avoids dividing by zero.
            If oudeNorm <> 0 Then
                verhouding = NormCalculator.Invoke(l) / oudeNorm
                For Each m In middelen.Where(Function(y) y.Norm.HasValue)
                    ' Only resources with a norm value are scaled. With an old norm of 4 and a new
                    ' one of 5, the ratio is 1.25 and a resource norm of 2 becomes 2.5.
                    m.Norm = m.Norm.Value * verhouding
                Next
            End If
        End Sub
    End Class

    ''' <summary>
    ''' Diverse kosten naar verhouding over een post verdelen.
    ''' </summary>
    Friend NotInheritable Class ExtraCostAllocClosure
        Public TotalCost As Double
        Public ExtraCostShare As Double

        Friend Sub AllocateExtraCost(l As OfferteLijn)
            If l.Aantal <> 0 Then
                ' The line's share is proportional to its total and is then spread per unit. With
                ' TotalCost 1000, Totaal 200, ExtraCostShare 350 and Aantal 4, the line gets 70,
                ' and 17.5 is added to the existing ExtraKost. Lines with zero quantity are
                ' skipped.
                l.ExtraKost = Offerteberekening.R(l.ExtraKost + l.Totaal / TotalCost * ExtraCostShare / l.Aantal, 6)
            End If
        End Sub
    End Class

    ''' <summary>
    ''' Gegevens van het venster om een meetstaat in te lezen.
    ''' </summary>
    Partial Friend NotInheritable Class ImportPanel
        Public TablePath As String
        Public Werkbladen As List(Of Tabelbestand.Werkblad)
        Public Sheet As Tabelbestand.Werkblad
        Public Rows As List(Of ImportRij)
        Public MeetstaatRecognizer As MeetstaatHerkenning
        Public Grid As DataGrid
        Public StatusText As TextBlock
        Public NummerVink As CheckBox
        Public OpmerkingColumnBox As CheckBox
        Public KolomPaneel As WrapPanel
        Public ColumnPickers As List(Of ComboBox)
        Public RefreshAction As NoArgAction
        Public HeaderText As TextBlock
        Public WerkbladKeuze As ComboBox
        Public NaWerkbladKeuze As NoArgAction
        Public PickerChanged As NoArgAction
        Public CachedKindCounter As StringMapper(Of String, Integer)

        ''' <summary>
        ''' Only references are copied, so both panels share the same controls, lists and delegates.
        ''' Rows and CachedKindCounter are not copied and stay Nothing.
        ''' </summary>
        Public Sub New(other As ImportPanel)
            If other IsNot Nothing Then
                TablePath = other.TablePath
                Werkbladen = other.Werkbladen
                Sheet = other.Sheet
                MeetstaatRecognizer = other.MeetstaatRecognizer
                Grid = other.Grid
                StatusText = other.StatusText
                NummerVink = other.NummerVink
                OpmerkingColumnBox = other.OpmerkingColumnBox
                KolomPaneel = other.KolomPaneel
                ColumnPickers = other.ColumnPickers
                RefreshAction = other.RefreshAction
                HeaderText = other.HeaderText
                WerkbladKeuze = other.WerkbladKeuze
                NaWerkbladKeuze = other.NaWerkbladKeuze
                PickerChanged = other.PickerChanged
            End If
        End Sub

        ''' <summary>
        ''' Reads the worksheets from TablePath and returns them without assigning Werkbladen or
        ''' Sheet.
        ''' </summary>
        Friend Function ReadTableRows() As List(Of Tabelbestand.Werkblad)
            Return Tabelbestand.Lees(TablePath)
        End Function
    End Class
End Class
