' Saves the purchase order being edited, checks that it can be printed, removes a line's posting
' and produces a PDF. BewaarAsync copies the form into _bon, stores it and reloads it.
' KlaarVoorAfdrukAsync saves first when needed, so PdfAsync always works from a stored order with
' a number. Each action reports its outcome through _melding, and failures return without
' throwing.
Imports System.Threading
Imports Avalonia.Controls
Imports Avalonia.Controls.Primitives
Imports Avalonia.Input
Imports PrivoNix.Aankoop
Imports PrivoNix.Afdrukken
Imports PrivoNix.Data.Documenten
Imports PrivoNix.Relaties

Partial Public Class BestelbonView
    Inherits UserControl

    Private Async Function BewaarAsync() As Task(Of Boolean)
        ' Commits any pending cell edit in the grid so that _rijen holds the last typed values
        ' before they are copied.
        _lijnen.CommitEdit()
        Dim b = _bon
        Dim projectWaarde = If(_project.Tekst, "").Trim()
        ' The project is looked up only when the typed value differs from the stored one. An empty
        ' value clears the project, because pr stays Nothing and ZetProject gets two empty
        ' strings.
        If projectWaarde <> b.ProjectId Then
            Dim pr = (Await _diensten.Bestelbonnen.ZoekProjectenAsync(projectWaarde, 5, CancellationToken.None)).
                        FirstOrDefault(Function(p) p.Id = projectWaarde)
            If projectWaarde <> "" AndAlso pr Is Nothing Then
                _melding.Text = VtF($"Project {projectWaarde} bestaat niet.")
                Return False
            End If
            ZetProject(If(pr?.Id, ""), If(pr?.Omschrijving, ""))
        End If
        b.Contactpersoon = If(_contact.Text, "")
        ' With no date picked, the order date falls back to today, while the delivery date may
        ' stay empty.
        b.Datum = If(_datum.SelectedDate, Today)
        b.Leverdatum = _leverdatum.SelectedDate
        b.StatusCode = If(TryCast(_status.SelectedItem, Keuze)?.Waarde, 0)
        b.Referentie = If(_ref.Text, "")
        b.Opmerking1 = If(_opm1.Text, "")
        b.Opmerking2 = If(_opm2.Text, "")
        b.Leveradres = If(_adres.Text, "")
        b.Goedgekeurd = _goedgekeurd IsNot Nothing AndAlso _goedgekeurd.IsChecked.GetValueOrDefault()
        b.Lijnen = _rijen.Select(Function(r) r.Lijn).ToList
        ' Only lines that can still change must have a quantity above zero. A locked line with
        ' Besteld 0 passes, but an editable one blocks the save.
        If (b.Lijnen.Any(Function(l) l.Besteld <= 0 AndAlso l.KanWijzigen)) Then
            _melding.Text = "Elke lijn heeft een aantal groter dan 0 nodig."
            Return False
        End If
        ' The save button stays disabled while the call runs so it cannot start a second save.
        ' Finally turns it back on whatever the outcome.
        _bewaar.IsEnabled = False
        Try
            Dim resultaat = Await _diensten.Bestelbonnen.BewaarAsync(b)
            ' A non-empty Item2 is the error text; otherwise Item1 holds the order number.
            If resultaat.Item2 <> "" Then
                _melding.Text = Vt("Niet bewaard: ") & Vt(resultaat.Item2)
                Return False
            End If
            Dim was = _nummer
            _nummer = resultaat.Item1
            Await LaadAsync()
            ' An empty previous number means this save created the order, so the new number is
            ' shown.
            _melding.Text = If(was = "", VtF($"Bestelbon {resultaat.Item1} aangemaakt."), Vt("Bewaard."))
            Return True
        Catch ex As Exception
            _melding.Text = Vt("Niet bewaard: ") & ex.Message
            Return False
        Finally
            If _bewaar IsNot Nothing Then _bewaar.IsEnabled = True
        End Try
    End Function

    Private Async Function KlaarVoorAfdrukAsync() As Task(Of Boolean)
        If _bon Is Nothing Then Return False
        ' A save happens only when there are changes or no number yet, and only if the save button
        ' is enabled. A failed save stops the print.
        If (_gewijzigd OrElse _nummer = "") AndAlso _bewaar IsNot Nothing AndAlso _bewaar.IsEnabled Then
            If Not Await BewaarAsync() Then Return False
        End If
        If _nummer = "" Then Return False
        ' Afgedrukt wordt wat bewaard is; controleer eerst of de bestelbon afgedrukt kan worden.
        Dim fout = Await _diensten.Bestelbonnen.AfdrukControleAsync(_nummer)
        If fout <> "" Then
            _melding.Text = Vt("Niet afgedrukt: ") & Vt(fout) & "."
            Return False
        End If
        Return True
    End Function

    Private Async Function DoorboekingVerwijderenAsync() As Task
        Dim rij = TryCast(_lijnen?.SelectedItem, BestelRij)
        ' SeqNr 0 marks a line that has not been stored yet, so there is nothing to remove.
        If rij Is Nothing OrElse rij.Lijn.SeqNr = 0 Then
            _melding.Text = "Kies eerst een bewaarde lijn waarvan de doorboeking weg moet."
            Return
        End If
        If rij.Lijn.Doorgeboekt = 0 Then
            _melding.Text = "Deze lijn is niet doorgeboekt."
            Return
        End If
        ' The removal acts on the stored line, so unsaved edits must be stored first.
        If _gewijzigd Then
            _melding.Text = "Bewaar eerst; daarna kan je de doorboeking verwijderen."
            Return
        End If
        Dim keuze = Await Dialoog.VraagAsync(Me, "Doorboeking verwijderen?",
            "Deze lijn opnieuw laten doorboeken? Besteld en geleverd komen op 0, zoals in TALTENIX." _
            & " Het document waar ze naartoe ging, verandert niet.",
            "Annuleren", "Verwijderen")
        ' Only a result of 1 proceeds; any other answer leaves the line untouched.
        If keuze <> 1 Then Return
        Try
            Dim r = Await _diensten.Documentacties.DoorboekingVerwijderenAsync(
                    SqlDocumentacties.Soort.Bestelbon, _nummer, 0, rij.Lijn.SeqNr, False, False)
            Await LaadAsync()
            ' A result of 0 means no posting was removed.
            _melding.Text = If(r = 0, "Er was geen doorboeking om te verwijderen.",
                "Doorboeking verwijderd: de lijn kan opnieuw doorgeboekt worden.")
        Catch ex As Exception
            _melding.Text = Vt("Doorboeking verwijderen lukte niet: ") & ex.Message
        End Try
    End Function

    Private Async Function PdfAsync() As Task
        If Not Await KlaarVoorAfdrukAsync() Then Return
        _pdf.IsEnabled = False
        _pdf.Content = "PDF maken…"
        Try
            Dim r = Await _diensten.Afdrukken.PdfAsync(DocumentSoort.Bestelbon, _nummer, Afdrukopties())
            If r.Fout <> "" Then
                _melding.Text = Vt("PDF maken lukte niet: ") & r.Fout
                Return
            End If
            _melding.Text = VtF($"PDF gemaakt ({r.AantalPaginas} pagina's).")
            ' UseShellExecute opens the generated PDF with the system's default viewer.
            Process.Start(New ProcessStartInfo(r.PdfPad) With {.UseShellExecute = True})
        Catch ex As Exception
            _melding.Text = Vt("PDF maken lukte niet: ") & ex.Message
        Finally
            ' Restores the button caption and state on every path, including errors.
            _pdf.Content = "PDF"
            _pdf.IsEnabled = True
        End Try
    End Function

End Class
