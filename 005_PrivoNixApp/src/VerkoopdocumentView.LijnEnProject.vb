Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Controls.Primitives
Imports Avalonia.Media
Imports Avalonia.Threading
Imports PrivoNix.Documenten
Imports PrivoNix.Relaties

Partial Public Class VerkoopdocumentView
  Inherits UserControl
  Implements IHerkenbaar

  ''' <summary>Btw-type van een klant of lijn (relation.vat_type); 0 is niet ingevuld.</summary>
  Private Enum BtwType
    Nvt = 0
    Hoog_Normaal = 1
  End Enum

  Private Async Function OpenLijnAsync(r As LijnRij) As Task

    If r Is Nothing OrElse _bon Is Nothing OrElse _bron Is Nothing Then Return
    Dim grid = FindControl(Of DataGrid)("GridLijnen")
    ' Commit a pending cell edit first, so the line is opened with the values just typed in the
    ' grid.
    grid.CommitEdit()

    ' Urenlijnen bewerkt de bron in een eigen dialoog; alle andere lijnen gaan via het lijnvenster.
    If r.Lijn.IsUren Then
      If MagLijn(Aanmelding.Toegang.Bewerken) Then
        If Await _bron.BewerkLijnAsync(Me, _bon, r.Lijn) Then r.Ververs()
      End If
      Return
    End If

    Dim keuzes = _lijnKeuzes
    If keuzes Is Nothing Then
      Try
        keuzes = Await _diensten.Artikelen.LijnKeuzesAsync()
        _lijnKeuzes = keuzes
      Catch ex As Exception
        ' On failure an empty LijnKeuzes is used for this line only, so loading is retried next time.
        Melding(Vt("Keuzes laden lukte niet: ") & ex.Message)
        keuzes = New LijnKeuzes
      End Try
    End If

    ' lot- en serienummers enkel bij een factuur, creditnota of leveringsbon
    Dim metLotSerie = _bron.Naam = "factuur" OrElse _bron.Naam = "creditnota" OrElse _bron.Naam = "leveringsbon"

    ' A document with BTW type Nvt opens its lines with Hoog_Normaal as the default BTW type.
    Await (New Lijnvenster With {
      .Diensten = _diensten, .Rijen = _lijnen.ToList, .BtwTypen = _btwTypen, .BtwCodes = _bron.BtwCodes,
      .DocBtwType = If(_bon.BtwType = BtwType.Nvt, BtwType.Hoog_Normaal, _bon.BtwType),
      .MagWijzigen = MagLijn(Aanmelding.Toegang.Bewerken), .MetLotSerie = metLotSerie,
      .MaxOmschrijving = If(metLotSerie, 0, 255), .Keuzes = keuzes,
      .Aanduiden = Sub(lr) grid.ScrollIntoView(lr, Nothing)
    }).ToonAsync(Me, r)

    ' focus terug naar het rooster na het sluiten
    grid.Focus()

  End Function

  Private Async Function VerwijderAsync(r As LijnRij) As Task

    If Not r.KanVerwijderen OrElse Not MagLijn(Aanmelding.Toegang.Verwijderen) Then Return
    ' Answer 1 is "Verwijderen". Cancelling or closing the dialog returns anything else and keeps
    ' the line.
    If Await Dialoog.VraagAsync(Me, "Lijn verwijderen?", r.Omschrijving +
                                   (If(r.Lijn.IsAfgeboekt, vbCrLf & vbCrLf &
                                      Vt("Deze lijn kwam van de voorraad: bij bewaren gaat het aantal terug naar de voorraad."),
                           If(r.Lijn.IsGereserveerd, vbCrLf & vbCrLf &
                              Vt("Deze lijn is gereserveerd: bij bewaren vervalt de reservatie (en wat al gepickt was, gaat terug naar de voorraad)."), ""))),
                                {"Annuleren", "Verwijderen"}) = 1 Then
      ' The line only leaves the in-memory list; stock and reservation effects happen when the
      ' document is saved.
      _lijnen.Remove(r)
      Herbereken()
      Gewijzigd()
    End If

  End Function

  ''' <summary>
  ''' Zet de projectknop in de kop: op een bon zonder klant "+ Project kiezen…", anders het gekoppelde
  ''' project of "+ Project koppelen…", met uitleg wanneer het document vergrendeld is.
  ''' </summary>
  Private Async Function ToonProjectknopAsync() As Task
    Dim btn = FindControl(Of Button)("BtnProject")
    If ZonderKlant() Then
      btn.Content = "+ Project kiezen…"
      ToolTip.SetTip(btn, "Begin vanuit een project: de klant wordt de klant van het project, en het " &
                          "document neemt de gegevens van het project over (werfadres, btw, betalingstermijn, prijzen…).")
      ' Shown only when this document kind supports projects.
      btn.IsVisible = _magBewaren AndAlso _bron.ProjectSoort(_bon) <> ""
      btn.IsEnabled = _magBewaren
      Return
    End If

    ToolTip.SetTip(btn, "Een project koppelen of wijzigen; je kiest welke gegevens van het project " &
                        "(klant, werfadres, btw, betalingstermijn, prijzen…) je overneemt.")
    Dim soort As String = If(_bon Is Nothing, "", _bron.ProjectSoort(_bon))
    ' Hidden when the kind has no projects, or on an unsaved document that cannot be saved anyway.
    If soort = "" OrElse (Not _magBewaren AndAlso _bon.Nummer = "") Then
      btn.IsVisible = False
      Return
    End If

    Dim tekst As String = "+ Project koppelen…"
    Dim gekoppeld As Boolean = False
    ' Looking up the linked project needs a document number, so an unsaved document keeps "+
    ' Project koppelen…".
    If _bon.Nummer <> "" Then
      Try
        Dim voorbeeld = Await _diensten.Projectkoppeling.VoorbeeldAsync(soort, _bon.Nummer, "")
        If voorbeeld.HuidigProject <> "" Then
          Dim naam = If(voorbeeld.HuidigProjectNaam <> "", $" · {voorbeeld.HuidigProjectNaam}", "")
          Dim pijl = If(_magBewaren, "  ✎", "")
          tekst = VtF($"Project {voorbeeld.HuidigProject}") & naam & pijl
          gekoppeld = True
        End If
      Catch ex As Exception
        tekst = Vt("Project: ophalen lukte niet")
        Melding(Vt("Gekoppeld project ophalen lukte niet: ") & ex.Message)
      End Try
    End If
    ' Vergrendeld may be Nothing; it is treated as not locked.
    Dim vergrendeld = If(_bon.Vergrendeld, "")

    If Not _magBewaren AndAlso vergrendeld <> "" Then
      If Not gekoppeld Then tekst = VtF($"Geen project · {Vt(vergrendeld)}")
      ' The reason is the text before the first colon; "geboekt: periode afgesloten" gives
      ' "geboekt".
      Dim reden = vergrendeld.Split(":"c)(0).Trim
      ToolTip.SetTip(btn, If(gekoppeld,
        VtF($"Dit document is {Vt(reden)}: het project wijzigen kan niet meer."),
        VtF($"Er is geen project gekoppeld, en dit document is {Vt(reden)}: een project koppelen kan niet meer.")))
    End If

    btn.Content = tekst
    btn.MaxWidth = 460
    ' A locked, read-only document still shows the button, so its tooltip explains why linking is
    ' blocked.
    btn.IsVisible = _magBewaren OrElse gekoppeld OrElse vergrendeld <> ""
    btn.IsEnabled = _magBewaren
  End Function

  ''' <summary>
  ''' Op een bon zonder klant: kiest een project, neemt er de klant van over, bewaart het document,
  ''' koppelt het project en laadt het document opnieuw.
  ''' </summary>
  Private Async Function ProjectEerstAsync() As Task
    If Not _magBewaren Then Return
    Dim soort = _bron.ProjectSoort(_bon)
    If soort = "" Then Return
    Try
      Dim gekozen = Await ProjectKoppelen.KiesVoorNieuwAsync(Me, _diensten)
      If gekozen Is Nothing Then Return
      If gekozen.KlantId = 0 Then
        Melding(VtF($"Project {gekozen.Id} heeft geen klant: kies eerst de klant, dan het project."))
        Return
      End If
      Await KlantGekozenAsync(New RelatieKort With {.Id = gekozen.KlantId})
      ' Choosing the client can leave the document without a relation; stop then.
      If _bon Is Nothing OrElse _bon.RelatieId = 0 Then Return
      If Not Await BewaarAsync() Then Return   ' een nummer heeft een document pas wanneer het bewaard wordt
      Dim koppelMelding = Await ProjectKoppelen.KoppelStandaardAsync(Me, _diensten, soort, _bon.Nummer, gekozen.Id)
      ' Reload the document, since linking changed the stored version.
      _bon = Await _bron.HaalAsync(_bon.Nummer)
      Await VulAsync()
      Melding(koppelMelding)
    Catch ex As Exception
      Melding(Vt("Project kiezen lukte niet: ") & ex.Message)
    End Try
  End Function
End Class
