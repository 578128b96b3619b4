Option Strict On
Option Explicit On
Imports Avalonia.Controls
Imports Avalonia.Input.Platform
Imports PrivoNix.Offertes

Partial Public Class VerkoopdocumentView
    Inherits UserControl
    Implements IHerkenbaar

    ''' <summary>
    ''' Na een taalwissel: vraagt of de omschrijving en de eenheid van de bestaande
    ''' artikellijnen in de nieuwe documenttaal gezet moeten worden, en zet ze dan
    ''' uit het artikel. Lijnen zonder omschrijving in die taal houden hun omschrijving.
    ''' </summary>
    Private Async Function LijnenVertalenAsync(vanTaal As Integer, taal As Integer,
            aanleiding As String) As Task
        Dim taalnaam = VertaalFuncties.Vt(Documenten.Documenttaal.Naam(taal), "taal")
        ' Alleen artikellijnen die geen uren zijn en niet doorgeboekt.
        Dim artikellijnen = _lijnen.
            Where(Function(x)
                      Return Not x.Lijn.IsUren AndAlso
                             Not x.Lijn.IsDoorgeboekt AndAlso
                             x.Lijn.ArtikelId > 0 AndAlso
                             x.Lijn.ArtikelType >= 1 AndAlso
                             x.Lijn.ArtikelType <= 5
                  End Function).ToList
        ' With no eligible lines or no edit right, no question is asked and only the notice is
        ' shown.
        If artikellijnen.Count = 0 OrElse Not MagLijn(Aanmelding.Toegang.Bewerken) Then
            Melding(VertaalFuncties.VtF($"{aanleiding} Nieuwe artikels krijgen hun omschrijving en eenheid in het {taalnaam}."))
            Return
        End If
        ' Vraag of ook de omschrijving en eenheid van de artikels in de nieuwe
        ' documenttaal moeten. Nee: de lijnen blijven zoals ze zijn.
        Dim vertalen = Await Dialoog.VraagAsync(Me, "Omschrijvingen vertalen?",
            VertaalFuncties.VtF($"{aanleiding} Ook de omschrijving en de eenheid van de {artikellijnen.Count} artikellijn{VerkoopTaal.PluralSuffix(artikellijnen.Count, "en")} in het {taalnaam} zetten, uit het artikel? ") &
            VertaalFuncties.Vt("Een artikel zonder omschrijving in die taal, " &
                    "tekstlijnen, uren en gefactureerde lijnen blijven zoals ze zijn."),
            "Laten staan", "Vertalen")
        ' Any answer other than 1, including closing the dialog, leaves the lines untouched.
        If vertalen <> 1 Then
            Melding(VertaalFuncties.VtF($"{aanleiding} De lijnen bleven zoals ze waren; nieuwe artikels krijgen hun omschrijving en eenheid in het {taalnaam}."))
            Return
        End If
        Dim eenheden As List(Of Documenten.Eenheidvertaling)
        Dim omschrijvingen As Dictionary(Of String, String)
        ' Both lookups finish before any line changes, so if either one fails every line stays as
        ' it was.
        Try
            omschrijvingen = Await _diensten.Offertes.OmschrijvingenAsync(
                artikellijnen.Select(
                    Function(x) (x.Lijn.ArtikelType, x.Lijn.ArtikelId)).Distinct.ToList,
                taal)
            eenheden = Await _diensten.Artikelen.EenhedenAsync()
        Catch ex As Exception
            Melding(VertaalFuncties.Vt("Omschrijvingen ophalen lukte niet: ") & ex.Message)
            Return
        End Try
        Dim aantal, nietGevonden As Integer
        For Each rij In artikellijnen
            ' A line is counted once, whether its unit, its description or both changed.
            Dim gezet As Boolean = False
            Dim vertaaldeEenheid = Documenten.Documenttaal.VertaalEenheid(
                rij.Lijn.Eenheid, vanTaal, taal, eenheden)
            If vertaaldeEenheid <> rij.Lijn.Eenheid Then
                rij.Lijn.Eenheid = vertaaldeEenheid
                rij.Ververs()
                gezet = True
            End If
            Dim omschrijving As String = Nothing
            ' A missing or blank description counts under nietGevonden. The unit may already have
            ' been changed above, so one line can count in both aantal and nietGevonden.
            If Not omschrijvingen.
                TryGetValue(Offerteacties.ArtikelSleutel(rij.Lijn.ArtikelType, rij.Lijn.ArtikelId),
                    omschrijving) OrElse String.IsNullOrWhiteSpace(omschrijving) Then
                ' Geen omschrijving in deze taal: de omschrijving blijft zoals ze is.
                nietGevonden += 1
            ElseIf omschrijving <> rij.Lijn.Omschrijving Then
                rij.Omschrijving = omschrijving
                gezet = True
            End If
            If gezet Then aantal += 1
        Next
        ' The document is only marked as changed when at least one line changed. The message is
        ' shown even when the count is zero.
        If aantal > 0 Then Gewijzigd()
        Melding(VertaalFuncties.VtF($"{aanleiding} {aantal} lijn{VerkoopTaal.PluralSuffix(aantal, "en")} in het {taalnaam} gezet") &
                If(nietGevonden > 0,
                   VertaalFuncties.VtF($"; {nietGevonden} zonder omschrijving in het {taalnaam} hielden hun omschrijving"), "") &
                VertaalFuncties.Vt(". Ctrl+Z maakt het ongedaan. Nog niet bewaard."))
    End Function

    ''' <summary>
    ''' De gekozen lijnen naar het klembord: rij voor rij zoals ze in het document
    ''' staan. Ze gaan niet uit het document weg; plak ze met Ctrl+V in dit of een
    ''' ander document.
    ''' </summary>
    Private Async Function KopieerGekozenAsync() As Task
        Dim rijen = GekozenRijen()
        If rijen.Count = 0 OrElse _bon Is Nothing Then Return
        ' De gridcel staat na een Ctrl+C soms nog in bewerking; zet de laatste
        ' invoer in de lijn voor het kopiëren, zodat het geplakte bedrag
        ' dat bedrag is, niet het oude.
        Me.FindControl(Of DataGrid)("GridLijnen").CommitEdit()
        Dim lijnen = rijen.Select(Function(r) r.Lijn).ToList
        ' A document without a number is labelled as new.
        Lijnklembord.Zet(lijnen, If(_bon.Nummer = "",
                                       VertaalFuncties.Vt("nieuwe " & _bron.Naam),
                                       $"{_bron.NaamTaal} {_bon.Nummer}"))
        ' Lijnklembord.Zet has already run, so a missing or failing system clipboard does not undo
        ' it, and the message still follows.
        Try
            Dim venster As TopLevel = TopLevel.GetTopLevel(Me)
            Dim klembord As IClipboard = venster?.Clipboard
            If klembord IsNot Nothing Then
                Await klembord.SetTextAsync(Lijnklembord.AlsTekst(lijnen))
            End If
        Catch
            ' Zonder klembord enkel de melding.
        End Try
        Melding(VertaalFuncties.VtF($"{lijnen.Count} lijn{VerkoopTaal.PluralSuffix(lijnen.Count, "en")} gekopieerd. Plak ze met Ctrl+V in dit of een ander document (ook in een ander venster)."))
    End Function

    Private Async Function VerwijderGekozenAsync() As Task
        If _bon Is Nothing OrElse Not MagLijn(Aanmelding.Toegang.Verwijderen) Then Return
        Dim rijen = GekozenRijen()
        ' A single line goes through VerwijderAsync, which does its own checks; this dialog and
        ' the KanVerwijderen filter apply only to two or more lines.
        If rijen.Count = 1 Then
            Await VerwijderAsync(rijen(0))
            Return
        End If
        ' Alleen lijnen die verwijderd mogen worden; doorgeboekte lijnen blijven staan.
        Dim verwijderbaar = rijen.Where(Function(r) r.KanVerwijderen).ToList
        ' If none of the chosen lines may be deleted, this returns without asking or showing a
        ' message.
        If verwijderbaar.Count = 0 Then Return
        Dim vraag = VertaalFuncties.VtF($"{verwijderbaar.Count} lijnen verwijderen?")
        If verwijderbaar.Count < rijen.Count Then
            vraag &= VertaalFuncties.VtF($" ({rijen.Count - verwijderbaar.Count} gekozen lijn{VerkoopTaal.PluralSuffix(rijen.Count - verwijderbaar.Count, "en")} kan niet: doorgeboekt.)")
        End If
        If verwijderbaar.Any(Function(r) r.Lijn.IsAfgeboekt) Then
            vraag &= vbCrLf & vbCrLf &
                VertaalFuncties.Vt("Lijnen van de voorraad: bij bewaren gaat het " &
                                   "aantal terug naar de voorraad.")
        End If
        If verwijderbaar.Any(Function(r) r.Lijn.IsGereserveerd) Then
            vraag &= vbCrLf & vbCrLf &
                VertaalFuncties.Vt("Gereserveerde lijnen: bij bewaren vervalt de " &
                                   "reservatie (en wat al gepickt was, gaat terug " &
                                   "naar de voorraad).")
        End If
        Dim keuze = Await Dialoog.VraagAsync(Me, "Lijnen verwijderen?",
            vraag, "Annuleren", "Verwijderen")
        If keuze <> 1 Then Return
        ' Na het verwijderen komt de selectie op de plaats van de eerste verwijderde lijn.
        Dim grid = Me.FindControl(Of DataGrid)("GridLijnen")
        ' Read the index before removing anything, because it is where the selection lands
        ' afterwards. With 5 lines and verwijderbaar(0) at index 3, removing indexes 3 and 4 leaves 3
        ' lines, so index 2 is selected.
        Dim eerstePlaats = _lijnen.IndexOf(verwijderbaar(0))
        ' Clear the insertion point before removing, so it never refers to a line that is no
        ' longer in the list.
        If verwijderbaar.Contains(_invoegVoor) Then
            ZetInvoegpunt(Nothing)
        End If
        For Each rij In verwijderbaar
            _lijnen.Remove(rij)
        Next
        Herbereken()
        Gewijzigd()
        If _lijnen.Count > 0 Then
            grid.SelectedIndex = Math.Max(0, Math.Min(eerstePlaats, _lijnen.Count - 1))
        End If
    End Function

End Class
