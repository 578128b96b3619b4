' Posts a work order onward to a project, a delivery note or an invoice, and returns a status
' message plus an optional view to open. It first builds the dialog title and a warning, and looks
' up existing targets only where the user has rights. It then shows the WerkbonFacturatie dialog
' and narrows its line sets to any preselected lines. Finally it calls the service for the chosen
' route.
Imports Avalonia.Controls
Imports Avalonia.Media
Imports PrivoNix
Imports PrivoNix.App.VerkoopTaal
Imports PrivoNix.Documenten

Partial Public Class WerkbonBron
    Inherits DocumentBron

    Private Async Function DoorboekenAsync(vanaf As Control, doc As Verkoopdocument,
            keuze As IReadOnlyList(Of DocumentLijn)) As Task(Of (String, Control))
        ' DirectCast throws if the document is not a Werkbon.
        Dim bon As Werkbon = DirectCast(doc, Werkbon)
        ' A Nothing selection means the whole work order; otherwise the title counts the chosen
        ' lines.
        Dim titel = If(keuze Is Nothing,
                VtF($"Werkbon {bon.Nummer} doorboeken"),
                VtF($"Werkbon {bon.Nummer}: {keuze.Count} gekozen lijn{PluralSuffix(keuze.Count, "en")} doorboeken"))
        Dim vooraf = If(bon.IsAfgewerkt, "", Vt("Let op: deze werkbon staat nog niet op afgewerkt."))
        ' Each lookup runs only when its permission check passes; otherwise the dialog gets
        ' Nothing, and the project preview is skipped when specific lines were chosen.
        Dim bestaande = If(Diensten.Mag(34, Aanmelding.Toegang.Schrijven),
            Await Diensten.Facturen.OpenDoelenVoorAsync(2, 9, bon.Nummer), Nothing)
        Dim projectVoorbeeld = If(keuze Is Nothing AndAlso Diensten.Mag(38, Aanmelding.Toegang.Schrijven),
            Await Diensten.Werkbonnen.NaarProjectVoorbeeldAsync(bon.Nummer), Nothing)
        Dim bestaandeFactuur = If(Diensten.Mag(14, Aanmelding.Toegang.Schrijven),
            Await Facturatie.OpenFacturenAsync(Diensten, 9, bon.Nummer), Nothing)
        Dim keuzes = Await WerkbonFacturatie.VraagAsync(vanaf, titel, vooraf, True, bestaande, projectVoorbeeld, bestaandeFactuur)
        ' A Nothing result means the dialog was cancelled, so the caller gets an empty message and
        ' no view.
        If keuzes Is Nothing Then Return ("", Nothing)
        ' Preselected lines replace the dialog's line sets, split by IsUren into material and hour
        ' line numbers.
        If keuze IsNot Nothing Then
            keuzes.Materiaallijnen = keuze.Where(Function(l) Not l.IsUren).Select(Function(l) l.Volgnr).ToHashSet
            keuzes.Urenlijnen = keuze.Where(Function(l) l.IsUren).Select(Function(l) l.Volgnr).ToHashSet
        End If

        ' The route is read from WerkbonFacturatie's properties, not from keuzes.
        If WerkbonFacturatie.NaarProject Then
            Dim uit = Await Diensten.Werkbonnen.NaarProjectAsync(bon.Nummer,
                WerkbonFacturatie.ProjectMateriaal, WerkbonFacturatie.ProjectUren)
            If uit.Fout <> "" Then
                Return (VtF($"Niet doorgeboekt: {uit.Fout}"), Nothing)
            End If
            ' Zero material and zero hour lines means everything was already posted.
            If uit.Materiaal + uit.Uren = 0 Then
                Return ("Er was niets (meer) door te boeken naar het project.", Nothing)
            End If
            ' Empty parts are dropped before joining, so 2 material and 0 hour lines gives only
            ' the material phrase, without " en ".
            Dim tekst = String.Join(Vt(" en "), {
                If(uit.Materiaal > 0, VtF($"{uit.Materiaal} materiaallijn{PluralSuffix(uit.Materiaal, "en")}"), ""),
                If(uit.Uren > 0, VtF($"{uit.Uren} urenlijn{PluralSuffix(uit.Uren, "en")}"), "")
                }.Where(Function(x) x <> ""))
            Return (VtF($"{tekst} doorgeboekt naar project {uit.ProjectId}."),
                    VerkoopdocumentView.Werkbon(Diensten, bon.Nummer))
        ElseIf WerkbonFacturatie.NaarLeveringsbon Then
            ' Creating a delivery note needs update rights, a stricter check than the earlier
            ' lookup.
            If Not Diensten.Mag(34, Aanmelding.Toegang.Bijwerken) Then
                Return ("Je hebt in TALTENIX geen recht om leveringsbonnen te maken.", Nothing)
            End If
            Dim leveringsbon = Await Diensten.Facturen.WerkbonNaarLeveringsbonAsync(bon.Nummer, keuzes,
                            WerkbonFacturatie.BestaandeBon)
            If leveringsbon.Fout <> "" Then
                Return (VtF($"Niet doorgeboekt: {leveringsbon.Fout}."), Nothing)
            End If
            ' A non-empty BestaandeBon means the lines were added to an existing delivery note.
            Return (If(WerkbonFacturatie.BestaandeBon <> "", VtF($"Bijgeboekt op leveringsbon {leveringsbon.Nummer}."),
                           VtF($"Doorgeboekt naar leveringsbon {leveringsbon.Nummer}.")),
                    VerkoopdocumentView.Leveringsbon(Diensten, leveringsbon.Nummer))
        Else
            If Not Diensten.Mag(14, Aanmelding.Toegang.Bijwerken) Then
                Return ("Je hebt in TALTENIX geen recht om facturen te maken.", Nothing)
            End If
            Dim doeldoc = WerkbonFacturatie.BestaandeFactuur
            Dim bedrijf = 0
            ' A company is chosen only for a new invoice; a negative pick cancels, and bedrijf
            ' stays 0 when adding to an existing invoice.
            If doeldoc = "" Then
                bedrijf = Await Facturatie.KiesBedrijfAsync(vanaf, Diensten)
                If bedrijf < 0 Then Return ("", Nothing)
            End If
            Dim resultaat = Await Diensten.Facturen.WerkbonnenDoorboekenAsync({bon.Nummer}, bedrijf, keuzes, doeldoc)
            ' No invoice means the work order was skipped, so the first skip reason is shown.
            If resultaat.Facturen.Count = 0 Then
                Return (VtF($"Niet gefactureerd: {resultaat.Overgeslagen.FirstOrDefault.Item2}."), Nothing)
            Else
                ' Only one work order is passed, so only the first invoice is opened.
                Dim f = resultaat.Facturen(0)
                Return (VtF($"{Vt(If(doeldoc <> "", "Bijgeboekt", "Gefactureerd"))} op factuur {f.Item1}."),
                        VerkoopdocumentView.Factuur(Diensten, f.Item1, f.Item2))
            End If
        End If
    End Function

End Class
