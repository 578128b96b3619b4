Imports System.Globalization

Namespace Projecten
Public Module Projectanalyse

    ''' <summary>
    ''' De kostsoorten met hun code.
    ''' </summary>
    Public ReadOnly Kostsoortnamen As New Dictionary(Of Integer, String) From {
        {0, "Diversen"},
        {1, "Materiaal"},
        {2, "Arbeid"},
        {3, "Materieel"},
        {4, "Onderaanneming"},
        {5, "Element"},
        {9, "Transport"}}

    ''' <summary>
    ''' Belgian Dutch formatting: period for thousands, comma for decimals.
    ''' </summary>
    Private ReadOnly Nl As CultureInfo = CultureInfo.GetCultureInfo("nl-BE")

    Public Function KostsoortNaam(id As Integer) As String
        Dim s As String = Nothing
        ' Codes 6 to 8 are not defined and give "Onbekend".
        If Not Kostsoortnamen.TryGetValue(id, s) Then Return "Onbekend"
        Return s
    End Function

    ''' <summary>
    ''' Vult de analysevelden van één project aan op basis van de koppel-score (de mate waarin de
    ''' kostgegevens op tijd ingevoerd worden) en de instellingen.
    ''' </summary>
    Public Sub Bereken(p As ProjectKort, inst As ProjectInstellingen, koppelscore As Double, Optional vandaag As Date? = Nothing)
        Dim nu As Date = If(vandaag, Date.Today)
        ' Kostprognose has to run first: it fills VerwachteEindkost, and Facturatie reads that to
        ' measure cost progress.
        Kostprognose(p)
        ' De nog te prestaren uren (de opgave van de projectleider, anders de voorziene uren min de
        ' gepresteerde) tegen de werkelijke arbeidskost per uur en de bedrijfskost per uur.
        Dim arbeidskostPerUur As Double = If(p.UrenGepresteerd > 0, p.KostArbeid / p.UrenGepresteerd, 0)
        Dim nogTeUren As Double = If(p.UrenLeider <> 0, p.UrenLeider, Math.Max(0, p.UrenVoorzien - p.UrenGepresteerd))
        ' This is an estimate separate from VerwachteEindkost. Example: cost 10000, 50 hours left
        ' at 40 labour and 10 overhead, 2000 on order and 500 reserved gives 15000.
        p.TaltenixEindkost = p.Kost + nogTeUren * arbeidskostPerUur + nogTeUren * p.BedrijfskostPerUur + p.OpenBestellingen + p.Reservatie
        Gezondheid(p, inst)
        Facturatie(p, inst, koppelscore, nu)
    End Sub

    ''' <summary>
    ''' Bepaalt de nog te verwachten kosten en vult de verwachte eindkost in.
    ''' </summary>
    Private Sub Kostprognose(p As ProjectKort)
        ' Nog te prestaren arbeidsuren: de opgave van de projectleider, anders het budget min de
        ' werkelijke uren (nooit negatief), tegen het werkelijke of anders het begrote uurtarief.
        Dim arbeid As Kostsoortcijfers = p.Kostsoorten.FirstOrDefault(Function(k) k.KostsoortId = 2)
        Dim nogTeArbeid As Double = 0
        Dim arbeidTarief As Double
        If arbeid IsNot Nothing Then
            ' The project leader's figure wins whenever it is nonzero. Otherwise the hours left in
            ' the budget are used, never below zero.
            arbeid.ResterendeUren = If(p.UrenLeider <> 0, p.UrenLeider,
                If(arbeid.BudgetUren > arbeid.WerkelijkeUren, arbeid.BudgetUren - arbeid.WerkelijkeUren, 0))
            ' Uses the actual hourly rate, then the budgeted rate, and 0 when there are neither
            ' actual nor budgeted hours.
            arbeidTarief = If(arbeid.WerkelijkeUren <> 0, arbeid.Werkelijk / arbeid.WerkelijkeUren, If(arbeid.BudgetUren <> 0, arbeid.Budget / arbeid.BudgetUren, 0))
            nogTeArbeid = arbeid.ResterendeUren.Value * arbeidTarief
        End If

        ' Resterend budget per kostsoort: budget min werkelijk min besteld.
        Dim perc = Function(k As Kostsoortcijfers) k.Budget - k.Werkelijk - k.Besteld

        ' Het resterende budget buiten de nog te maken arbeid wordt verdeeld over de andere
        ' kostsoorten met een positief restbudget, naar verhouding van dat restbudget.
        Dim niet_arbeid_overschot As Double = p.Kostsoorten.Sum(perc) - nogTeArbeid
        Dim niet_arbeid_positief As Double = p.Kostsoorten.Where(Function(k) k.KostsoortId <> 2 AndAlso perc(k) > 0).Sum(perc)
        ' A closed project gets zero for every cost type, labour included, though ResterendeUren
        ' was already written above.
        For Each k In p.Kostsoorten
            If Not p.Actief Then
                ' Op een afgesloten project wordt niets meer gemaakt.
                k.NogTeMaken = 0
            ElseIf k.KostsoortId = 2 Then
                k.NogTeMaken = nogTeArbeid
            ElseIf niet_arbeid_overschot > 0 AndAlso niet_arbeid_positief > 0 AndAlso perc(k) > 0 Then
                k.NogTeMaken = niet_arbeid_overschot * perc(k) / niet_arbeid_positief
            Else
                k.NogTeMaken = 0
            End If
        Next

        p.VerwachteEindkost = p.Kostsoorten.Sum(Function(k) k.Verwacht)
    End Sub

    ''' <summary>
    ''' Plaatst het project in een van de toestanden van de gezondheidskaart.
    ''' </summary>
    Private Sub Gezondheid(p As ProjectKort, inst As ProjectInstellingen)
        Dim marge As Double = p.VerwachteMarge
        Dim margePct As Double? = p.MargePct
        Dim pctUren As Double? = p.PctUren
        Dim pctLeider As Double = If(p.PctLeider, 0)

        ' The checks run in order and the first match decides, so a loss hides a missed margin
        ' target.
        If p.Intern Then
            p.Gezondheid = "Intern"
            p.Reden = "Interne kostenplaats (de klant is het eigen bedrijf): hier wordt geen omzet verwacht."
            Return
        End If
        ' Amounts are compared after rounding to cents, so tiny residues count as zero.
        If Math.Round(p.Verkoop, 2) = 0 Then
            p.Gezondheid = "Geen offerte"
            p.Reden = "Nog geen goedgekeurde offerte gekoppeld: er is geen verwachte omzet om tegen te vergelijken."
            Return
        End If
        If Math.Round(marge, 2) < 0 Then
            p.Gezondheid = "Verlieslatend"
            p.Reden = $"De verwachte eindkost ligt {(-marge).ToString("N0", Nl)} euro boven de verwachte omzet."
            Return
        End If
        ' With no margin percentage the target check is skipped.
        If margePct.HasValue AndAlso margePct.Value < inst.MargeDoel Then
            p.Gezondheid = "Onder doel"
            p.Reden = $"Verwachte marge {margePct.Value.ToString("N1", Nl)} % ligt onder het doel van {inst.MargeDoel.ToString("N0", Nl)} %."
            Return
        End If
        ' Het verbruik van de begrote uren wordt vergeleken met de voortgang die de projectleider opgeeft.
        If pctLeider > 0 AndAlso pctUren.HasValue AndAlso pctUren.Value > pctLeider + inst.UrenVoorsprong Then
            p.Gezondheid = "Uren lopen voor"
            p.Reden = $"{pctUren.Value.ToString("N0", Nl)} % van de begrote uren is op, maar het werk is pas {pctLeider.ToString("N0", Nl)} % af."
            Return
        End If
        p.Gezondheid = "Gezond"
        ' With no margin percentage this shows 0,0 %.
        p.Reden = $"Verwachte marge {margePct.GetValueOrDefault.ToString("N1", Nl)} %."
    End Sub

    ''' <summary>
    ''' Toetst of er voldoende gefactureerd wordt, gemeten aan de voortgang: de opgave van de
    ''' projectleider, anders het deel van de verwachte eindkost dat al geboekt is.
    ''' </summary>
    Private Sub Facturatie(p As ProjectKort, inst As ProjectInstellingen,
                           koppelscore As Double, nu As Date)
        ' These are cleared first so that projects that return early keep no earlier values.
        p.Facturatie = ""
        p.Voortgang = 0
        p.VoortgangBron = ""
        p.Achterstand = 0
        If Not p.Actief OrElse p.Intern OrElse Math.Round(p.Verkoop, 2) <= 0 Then Return

        ' Kostvoortgang: geboekte kost tegenover de verwachte eindkost.
        Dim pctKost As Double = If(p.VerwachteEindkost > 0, 100 * p.Kost / p.VerwachteEindkost, 0)

        If p.PctLeider.GetValueOrDefault > 0 Then
            p.Voortgang = Math.Min(100, p.PctLeider.Value)
            p.VoortgangBron = "Projectleider"
        Else
            p.Voortgang = Math.Min(100, pctKost)
            p.VoortgangBron = "Kosten"
        End If

        ' Achterstand in geld: de omzet die bij de voortgang hoort min wat al gefactureerd is.
        Dim gefactureerd As Double = p.Verkoop - p.NogTeFactureren
        ' Negative means invoicing is ahead. Example: 60 % progress on 100000 with 55000 still to
        ' invoice gives 60000 - 45000 = 15000.
        p.Achterstand = (p.Voortgang / 100) * p.Verkoop - gefactureerd
        ' The later of the last invoice and last statement, or whichever one exists, or none.
        Dim laatsteOfDatum As Date? = If(p.LaatsteFactuur.HasValue AndAlso (Not p.LaatsteStaat.HasValue OrElse p.LaatsteFactuur.Value > p.LaatsteStaat.Value),
                                         p.LaatsteFactuur, p.LaatsteStaat)

        ' Een open staat van meer dan twee weken oud die nog niet gefactureerd is.
        If p.OudsteOpenStaat.HasValue AndAlso p.OudsteOpenStaat.Value < nu.AddDays(-14) AndAlso
            p.BedragStatenOpen > 0 AndAlso p.GefactureerdNaStaat < 0.95 * p.BedragStatenOpen Then
            p.Facturatie = "Staat niet gefactureerd"
            Return
        End If

        ' Bij een lage koppelscore zegt het ontbreken van facturen en staten niets.
        If koppelscore < 0.5 AndAlso Not p.LaatsteFactuur.HasValue AndAlso p.Staten = 0 Then
            p.Facturatie = "In orde"
            Return
        End If

        ' Geen activiteit meer sinds drie maanden (maar binnen twee jaar), het werk is zo goed als
        ' af en er blijft nog een bedrag te factureren.
        If p.LaatsteActiviteit.HasValue AndAlso p.LaatsteActiviteit.Value < nu.AddDays(-90) _
            AndAlso p.LaatsteActiviteit.Value >= nu.AddMonths(-24) AndAlso p.Voortgang >= 90 AndAlso p.NogTeFactureren >= 1000 Then
            p.Facturatie = "Eindfactuur ontbreekt"
            Return
        End If

        ' De achterstand overschrijdt zowel het drempelbedrag als het drempelpercentage.
        If p.Achterstand >= inst.FacturatieAchterstandBedrag AndAlso p.Achterstand >= inst.FacturatieAchterstandPct / 100 * p.Verkoop Then
            p.Facturatie = "Facturatie loopt achter"
            Return
        End If
        ' Recente activiteit, maar al meer dan zestig dagen geen factuur of staat.
        If p.LaatsteActiviteit.HasValue AndAlso p.LaatsteActiviteit.Value >= nu.AddDays(-45) AndAlso p.NogTeFactureren > 1000 AndAlso
            If(laatsteOfDatum, New Date(1900, 1, 1)) < nu.AddDays(-60) Then
            p.Facturatie = "Geen recente factuur"
            Return
        End If

        p.Facturatie = "In orde"
    End Sub


    ''' <summary>
    ''' Schat de koppel-score als het deel van de externe projecten met omzet en kost waarop al
    ''' een staat of factuur geboekt is.
    ''' </summary>
    Public Function Koppeling(alle As IEnumerable(Of ProjectKort)) As Double
        Dim metOmzetEnKost As List(Of ProjectKort) = alle.Where(Function(p) Not p.Intern AndAlso p.Verkoop > 0 AndAlso p.Kost > 0).ToList
        ' With no qualifying projects the score is 1, so the low-score exemption never applies.
        If metOmzetEnKost.Count = 0 Then Return 1
        ' Any nonzero invoiced amount counts, including a negative one. Example: 3 of 4 linked
        ' gives 0,75.
        Return metOmzetEnKost.Average(Function(p) If(p.Staten > 0 OrElse p.Gefactureerd <> 0, 1.0, 0.0))
    End Function

End Module
End Namespace
