' Saves a sales document, links it to a project and makes its PDF, all working from the view's
' shared fields _bon, _bron, _gewijzigd and _magBewaren. Project linking first calls BewaarAsync
' when the document is changed or has no number yet, and stops if that save fails, so later steps
' work on the stored version. The PDF path does the same, but only when saving is allowed. After a
' save or a project link, the document is fetched again through _bron.HaalAsync and VulAsync
' refills the view. Results and errors reach the user through Melding.
Imports PrivoNix.Afdrukken
Imports PrivoNix.Contract
Imports PrivoNix.Data
Imports PrivoNix.Documenten
Imports PrivoNix.Producten
Imports PrivoNix.Relaties
Imports Dapper
Imports Avalonia.Controls
Imports Avalonia.Input
Imports Avalonia.Platform.Storage

Partial Public Class VerkoopdocumentView
    Inherits UserControl

    Private Async Function ProjectAsync() As Task
        ' Without a customer the flow goes to ProjectEerstAsync; otherwise a loaded document and
        ' save permission are both needed.
        If ZonderKlant() Then
            Await ProjectEerstAsync()
        ElseIf _bon IsNot Nothing AndAlso _magBewaren Then
            Dim soort = _bron.ProjectSoort(_bon)
            ' An empty project kind from the source ends the action without saving or linking.
            If soort = "" Then Exit Function
            'Bewaar het document eerst zodat de nokken straks werken met de recent bewaarde versie
            If _gewijzigd OrElse _bon.Nummer = "" Then
                If Not Await BewaarAsync() Then Exit Function
            End If
            Try
                Dim projectNummer = Await ProjectKoppelen.KiesAsync(Me, _diensten, soort, _bon.Nummer, _bon.Naam, _bon.RelatieId)
                ' An empty number from the picker ends the action with no reload.
                If projectNummer = "" Then Exit Function
                ' Reloads and refills the view so it shows the document's data after linking.
                _bon = Await _bron.HaalAsync(_bon.Nummer)
                Await VulAsync()
                Melding(projectNummer)
            Catch ex As Exception
                Melding(Vt("Project koppelen lukte niet: ") & ex.Message)
            End Try
        End If
    End Function

    ''' <summary>
    ''' Bewaar het huidige document (inclusief de lijnen).
    ''' </summary>
    Private Async Function BewaarAsync() As Task(Of Boolean)
        If Not _magBewaren OrElse _bon Is Nothing Then
            Return False
        End If
        Dim btn = Me.FindControl(Of Button)("BtnBewaar")
        ' The button stays disabled while the save runs; Finally sets it back to _magBewaren.
        btn.IsEnabled = False
        Try
            ' Commits a pending grid edit so the value being typed is in _lijnen before the check
            ' and the save.
            Me.FindControl(Of DataGrid)("GridLijnen").CommitEdit()
            'Controleer of alle gevulde lijnen een btw-tarief hebben
            Dim zonderBtwLijnen = _lijnen.Where(Function(p) p.BtwCode = 0).
                    Select(Function(p) (lijn:=p, Bedrag:=p.Lijn.Aantal)).
                    Where(Function(z) z.Bedrag <> 0).
                    Select(Function(z) (z.lijn, Omschrijving:=If(z.lijn.Omschrijving, ""))).
                    Where(Function(z) z.Omschrijving <> "" AndAlso z.Omschrijving <> ",").ToList()
            ' Lines listed here have BtwCode 0, a non-zero Aantal and a description other than
            ' empty or ","; with 9 such lines, the first 6 descriptions show, followed by "… en
            ' nog 3".
            If zonderBtwLijnen.Count > 0 Then
                Dim lijst = String.Join(vbLf, zonderBtwLijnen.Take(6).Select(Function(z) z.Omschrijving)) &
                    If(zonderBtwLijnen.Count > 6, vbLf & VtF($"… en nog {zonderBtwLijnen.Count - 6}"), "")
                Select Case Await Dialoog.VraagAsync(Me, Vt("Btw nakijken"), lijst, {Vt("Terug"), Vt("Toch bewaren")})
                    ' Only the second button, index 1, lets the save go on; any other answer
                    ' cancels it.
                    Case 1
                    Case Else
                        Return False
                End Select
            End If
            'Bewaar
            Dim resultaat = Await _bron.BewaarAsync(Ingevuld())
            If resultaat.Fout <> "" Then
                Melding(resultaat.Fout)
                Return False
            End If
            ' nieuw is read before the reload replaces _bon, because the reloaded document already
            ' has its number.
            Dim nieuw = (_bon.Nummer = "")
            _nummer = resultaat.Nummer
            Await Versiegeschiedenis.VastleggenAsync(_diensten,
                    Versiegeschiedenis.VersieSoort(_bron.ProjectSoort(_bon)),
                    resultaat.Nummer, "ERP")
            ' The text returned after saving is appended to the message shown below.
            Dim projectnummer = Await _bron.NaBewarenAsync(resultaat.Nummer)
            _bon = Await _bron.HaalAsync(resultaat.Nummer)
            Await VulAsync()
            Melding(If(nieuw, VtF($"Bewaard als {_bron.NaamTaal} {resultaat.Nummer}. Ook te zien in TALTENIX."), Vt("Bewaard.")) & projectnummer)
            Await BtwNakijkenAsync(False, False)
            Return True
        Catch ex As Exception
            Melding(Vt("Bewaren lukte niet: ") & ex.Message)
            Return False
        Finally
            btn.IsEnabled = _magBewaren
        End Try
    End Function

    Private Async Function PdfAsync() As Task
        If _bon Is Nothing OrElse _bron.PdfSoort Is Nothing Then Exit Function
        If _gewijzigd OrElse _bon.Nummer = "" Then
            If _magBewaren Then
                Dim bewaard = Await BewaarAsync()
                If Not bewaard Then Exit Function
            End If
        End If
        ' If saving was not allowed and the document still has no number, no PDF is made.
        If _bon.Nummer = "" Then Exit Function
        Dim btn = Me.FindControl(Of Button)("BtnPdf")
        btn.IsEnabled = False
        btn.Content = "PDF maken…"
        Try
            Dim resultaat = Await _diensten.Afdrukken.PdfAsync(_bron.PdfSoort.Value, _bon.Nummer, Documentopties.Afdrukopties(_bron.PdfSoort.Value))
            If resultaat.Fout <> "" Then
                Melding(Vt("PDF maken lukte niet: ") & resultaat.Fout)
                Exit Function
            End If
            Melding(VtF($"PDF gemaakt ({resultaat.AantalPaginas} pagina's): {resultaat.PdfPad}"))
            Await _bron.NaPdfAsync(_bon.Nummer)
            ' Opens the file with the program the shell links to its type.
            Process.Start(New ProcessStartInfo(resultaat.PdfPad) With {.UseShellExecute = True})
        Catch ex As Exception
            Melding(Vt("PDF maken lukte niet: ") & ex.Message)
        Finally
            btn.Content = "PDF  (Ctrl+P)"
            ' Unlike BtnBewaar, this button is always re-enabled, whatever _magBewaren is.
            btn.IsEnabled = True
        End Try
    End Function

End Class
