' Handles two actions of an order form: delivering the order straight to the customer, and
' choosing a project. Delivery first commits pending grid edits and refuses if there are unsaved
' changes. It then loads a preview from the order service, asks for confirmation, and builds and
' saves a delivery note. Finally it marks the order lines delivered and opens the new note.
' Choosing a project can ask to confirm a blocked project and offers the project's delivery
' address.
Imports Avalonia.Controls
Imports Avalonia.Input
Imports Avalonia.Threading
Imports PrivoNix.Aankoop
Imports PrivoNix.Documenten

Partial Public Class BestelbonView
  Inherits UserControl
  Implements ILaadbaar, IHerkenbaar

  ''' <summary> Levert de bestelling rechtstreeks aan de klant. </summary>
  Private Async Function NaarKlantAsync(knop As Button) As Task
    ' Commits any cell edit still open in the lines grid before the unsaved-changes check.
    _lijnen.CommitEdit()
    If _gewijzigd Then
      _melding.Text = "Bewaar eerst je wijzigingen."
      Return
    End If
    Dim voorstel = Await _diensten.Bestelbonnen.NaarKlantVoorbeeldAsync(_nummer)
    If voorstel.Fout <> "" Then
      Await Dialoog.VraagAsync(Me, "Rechtstreeks geleverd aan klant", voorstel.Fout, "OK")
      Return
    End If
    ' Total at sale price: lines of 3 × 10 and 1 × 5 give 35.
    Dim bedrag = voorstel.Lijnen.Sum(Function(l) l.Aantal * l.Verkoopprijs)
    Dim keuze = Await Dialoog.VraagAsync(Me, "Rechtstreeks geleverd aan klant?",
                                         VtF($"Een leveringsbon voor {voorstel.Klant}{If(voorstel.ProjectId <> "", VtF($" (project {voorstel.ProjectId})"), "")} met {voorstel.Lijnen.Count} lijn{VerkoopTaal.PluralSuffix(voorstel.Lijnen.Count, "en")}, samen {Fmt.Euro(bedrag)} (verkoopprijs). ") &
                                         Vt("De bestellijnen staan daarna op geleverd. De leveringsbon gaat open; daarna factureer je hem zoals altijd."),
                                         "Annuleren", "Leveringsbon maken")
    ' Any answer other than 1 stops before anything is created.
    If keuze <> 1 Then Return
    ' Disabling the button blocks a second run during the awaits; Finally re-enables it on every
    ' path, including the early returns.
    knop.IsEnabled = False
    Try
      Dim leveringsbon = Await _diensten.Leveringsbonnen.NieuwAsync(voorstel.KlantId)
      If leveringsbon Is Nothing Then
        _melding.Text = "De klant bestaat niet meer."
        Return
      End If
      If voorstel.ReferentieKlant <> "" Then leveringsbon.ReferentieKlant = voorstel.ReferentieKlant
      ' The first line has no article and carries the reference with the order number.
      leveringsbon.Lijnen.Add(New DocumentLijn With {.Omschrijving = $"{voorstel.Referentie} : {_nummer}"})
      For Each l As BestelbonKlantLijn In voorstel.Lijnen
        leveringsbon.Lijnen.Add(New DocumentLijn With {.ArtikelId = l.ArtId, .ArtikelType = l.ArtType, .Artikelcode = l.Code,
                                                .Omschrijving = l.Omschrijving, .Aantal = l.Aantal, .Eenheid = l.Eenheid,
                                                .Eenheidsprijs = l.Verkoopprijs, .Kostprijs = l.Kostprijs, .BtwCode = l.BtwCode})
      Next
      ' The order lines are only marked delivered after this save succeeds, so a failed save
      ' leaves the order untouched.
      Dim resultaat = Await _diensten.Leveringsbonnen.BewaarAsync(leveringsbon)
      If resultaat.Fout <> "" Then
        _melding.Text = Vt("Geen leveringsbon gemaakt: ") & Vt(resultaat.Fout)
        Return
      End If
      ' Sends each preview line's sequence number and quantity, not the grid's lines.
      Await _diensten.Bestelbonnen.GeleverdAanKlantAsync(_nummer, resultaat.Nummer,
                                                         voorstel.Lijnen.Select(Function(l) (l.SeqNr, l.Aantal)))
      _diensten.Ga(VerkoopdocumentView.Leveringsbon(_diensten, resultaat.Nummer))
    Catch ex As Exception
      _melding.Text = Vt("Leveringsbon maken lukte niet: ") & ex.Message
    Finally
      knop.IsEnabled = True
    End Try
  End Function

  Private Async Function ProjectGekozenAsync(p As BestelProject) As Task
    ' Because of AndAlso, only blocked projects trigger the question; refusing puts back the
    ' order's current project id.
    If p.Geblokkeerd AndAlso Await Dialoog.VraagAsync(Me, "Project geblokkeerd",
          VtF($"Op project {p.Id} zijn geen boekingen mogelijk. Toch doorgaan?"), "Nee", "Ja") <> 1 Then
      _project.Tekst = _bon.ProjectId
      Return
    End If
    ZetProject(p.Id, p.Omschrijving)
    Dim afleveradres = Await _diensten.Bestelbonnen.LeveradresAsync(p.Id)
    ' Nothing to offer when the project has no address or it equals the current one after
    ' trimming.
    If afleveradres = "" OrElse afleveradres = If(_adres.Text, "").Trim() Then Return
    Dim bestaand As String = If(_adres.Text, "")
    ' An empty current address is filled without asking.
    Dim invullen = If(bestaand.Trim() = "",
      True, Await Dialoog.VraagAsync(Me, "Leveradres",
        VtF($"Leveren op het adres van project {p.Id}?") & vbCrLf & vbCrLf & afleveradres, "Nee", "Ja") = 1)
    If invullen Then _adres.Text = afleveradres
  End Function

End Class
