' Turns the still-open lines of a sales estimate into a new order confirmation, as a partial piece
' of SqlOrderbevestigingen. The estimate and its open lines are read first, outside any
' transaction. Each attempt then runs in its own connection and transaction: it locks the estimate
' row, rechecks the lines, optionally creates a dossier, builds and saves the confirmation, and
' marks the lines as transferred. A key conflict rolls everything back and starts a new attempt,
' up to five in total.
Imports PrivoNix.Documenten
Imports PrivoNix.Data.Dossiers
Imports PrivoNix.Data.Relaties
Imports Dapper
Imports Microsoft.Data.SqlClient

Namespace Documenten

Partial Public Class SqlOrderbevestigingen
    Implements IOrderbevestigingen, Global.PrivoNix.Lijsten.IWeergavebron

    ''' <summary>
    ''' Returns an OrderResultaat with Fout set for expected business failures; any other exception
    ''' is not caught and reaches the caller.
    ''' </summary>
    Public Async Function UitVerkoopofferteAsync(nummer As String, opties As DoorboekOpties) _
            As Task(Of OrderResultaat) Implements IOrderbevestigingen.UitVerkoopofferteAsync

        ' Open de offerte met UPDLOCK zodat gelijktijdig doorboeken uitgesloten is.

        If opties Is Nothing Then opties = New DoorboekOpties()

        Dim offertes As New SqlVerkoopoffertes(_db)

        ' This read happens before any lock, so the line states it returns can go stale; the count
        ' query inside the transaction guards against that.
        Dim offerte = Await offertes.HaalAsync(nummer)
        If offerte Is Nothing Then Return New OrderResultaat With {.Fout = "De verkoopofferte bestaat niet meer."}

        ' The offer and openLijnen are computed once and reused by every retry, so each attempt
        ' converts the same set of sequence numbers.
        Dim openLijnen = offerte.Lijnen.Where(Function(l) Not l.IsDoorgeboekt).ToList()
        If openLijnen.Count = 0 Then Return New OrderResultaat With {.Fout = "Alle lijnen van deze offerte zijn al omgezet."}

        ' Retry-loop: bij een sleutelconflict open ik een nieuwe verbinding en probeer ik opnieuw.
        For poging = 1 To 5
            Dim resultaat As OrderResultaat
            ' A fresh connection per attempt means a rolled-back transaction never carries over
            ' into the next try.
            Using verbinding As SqlConnection = Await _db.OpenAsync(Nothing)
                Using tx As SqlTransaction = verbinding.BeginTransaction()
                    Try
                        resultaat = New OrderResultaat
                        ' Dapper's QuerySingleAsync throws unless exactly one row comes back, so
                        ' an estimate deleted since HaalAsync surfaces as an exception, not a
                        ' Fout. Nulls become empty strings or address 0, so later comparisons with
                        ' "" work.
                        Dim projInfo = Await verbinding.QuerySingleAsync(Of (DossierId As String,
                                                                             ProjectId As String,
                                                                             ProjectNaam As String,
                                                                             ProjectAdres As Integer))(
                            "SELECT LTRIM(RTRIM(ISNULL(dossier_id, N''))), LTRIM(RTRIM(ISNULL(project_id, N''))), " &
                            "ISNULL(project_name, N''), ISNULL(project_address, 0) " &
                            "FROM TALTENIX.sales_estimate WITH (UPDLOCK) WHERE id = @nummer",
                            New With {.nummer = nummer}, tx)

                        ' Controleer of de offerte al (deels) omgezet is:
                        Dim reedsOmgezet = Await verbinding.ExecuteScalarAsync(Of Integer)(
                            "SELECT COUNT(*) FROM TALTENIX.sales_estimate_line " &
                            "WHERE invoice_id = @nummer AND seq_nr IN @s AND ISNULL(transfer_type, 0) <> 0",
                            New With {.nummer = nummer, .s = openLijnen.Select(Function(l) l.Volgnr).ToList()}, tx)
                        ' A nonzero count means another conversion marked some of these lines
                        ' after our initial read; the whole attempt is abandoned, not retried.
                        If reedsOmgezet > 0 Then
                            tx.Rollback()
                            Return New OrderResultaat With {.Fout = "Deze offerte werd intussen (deels) omgezet. Open ze opnieuw."}
                        End If

                        Dim dossierId = projInfo.DossierId

                        ' Indien dossier-ID leeg en dit gevraagd wordt, maak dan een dossier aan
                        ' op naam van de aanvrager (de klant van de offerte).
                        If dossierId = "" AndAlso opties.DossierMaken Then
                            ' The dossier is created inside the same transaction, so a later
                            ' rollback discards it too. With an empty project name and nummer
                            ' "123" the dossier is titled "Verkoopofferte 123".
                            dossierId = Await Erp.Data.Dossiers.SqlDossiers.MaakMetAanvragerAsync(verbinding, tx,
                                    If(projInfo.ProjectNaam <> "", projInfo.ProjectNaam,
                                       $"Verkoopofferte {nummer}"),
                                    offerte.RelatieId, offerte.Naam, offerte.ReferentieKlant,
                                    projInfo.ProjectAdres, Erp.Data.Relaties.RelatieHulp.Kort(_db.Gebruiker, 30))
                            ' Writing the new id back onto the estimate lets later conversions of
                            ' remaining lines find an existing dossier instead of creating
                            ' another.
                            Await verbinding.ExecuteAsync(
                                "UPDATE TALTENIX.sales_estimate SET dossier_id = @dossier WHERE id = @nummer",
                                New With {.dossier = dossierId, .nummer = nummer}, tx)
                            resultaat.Meldingen.Add($"dossier {dossierId} gemaakt met {offerte.Naam} als aanvrager")
                        End If

                        resultaat.DossierId = dossierId
                        resultaat.ProjectId = projInfo.ProjectId

                        ' The header starts from the customer's defaults; the fields below then
                        ' override them with the estimate's values.
                        Dim doelBevestiging = Await NieuwKopUitRelatieAsync(verbinding, tx, offerte.RelatieId)
                        If doelBevestiging Is Nothing Then
                            tx.Rollback()
                            Return New OrderResultaat With {.Fout = "De klant van de offerte bestaat niet meer."}
                        End If

                        doelBevestiging.LeveringsadresVolgnr = offerte.LeveringsadresVolgnr
                        doelBevestiging.Contactpersoon = offerte.Contactpersoon
                        ' An empty estimate email leaves the customer's default email in place
                        ' rather than blanking it.
                        If offerte.Email <> "" Then doelBevestiging.Email = offerte.Email
                        ' A reference given in the options takes precedence over the estimate's
                        ' own customer reference.
                        doelBevestiging.ReferentieKlant = If(opties.ReferentieKlant <> "", opties.ReferentieKlant, offerte.ReferentieKlant)
                        ' In the custom format, "/" is replaced by the current culture's date
                        ' separator.
                        doelBevestiging.Referentie = $"Offerte {nummer} ({offerte.Datum:dd/MM/yyyy})"
                        doelBevestiging.Opmerking1 = offerte.Opmerking1
                        doelBevestiging.Opmerking2 = offerte.Opmerking2
                        doelBevestiging.ProjectId = projInfo.ProjectId
                        doelBevestiging.ProjectNaam = projInfo.ProjectNaam
                        doelBevestiging.DossierId = dossierId

                        ' Tijdens dit doorboeken toegevoegde eigenschappen:
                        doelBevestiging.Leverdatum = opties.Leverdatum

                        ' Kopieer enkele overige specifieke velden van `offerte`:
                        doelBevestiging.KlantkortingPct = offerte.KlantkortingPct
                        doelBevestiging.Prijsbepaling = offerte.Prijsbepaling

                        ' Only open lines are copied, and their estimate sequence numbers are not
                        ' carried over; the link back is the transfer_id written below.
                        doelBevestiging.Lijnen = openLijnen.Select(Function(l) New DocumentLijn With {
                            .ArtikelId = l.ArtikelId, .ArtikelType = l.ArtikelType, .Artikelcode = l.Artikelcode,
                            .Omschrijving = l.Omschrijving, .Aantal = l.Aantal, .Eenheid = l.Eenheid,
                            .Eenheidsprijs = l.Eenheidsprijs, .Prijstype = l.Prijstype, .Kortingsgroep = l.Kortingsgroep,
                            .Korting = l.Korting, .Standaardprijs = l.Standaardprijs, .Catalogusprijs = l.Catalogusprijs,
                            .Kostprijs = l.Kostprijs, .BtwCode = l.BtwCode
                        }).ToList()

                        ' Saving runs in the same transaction; a reported Fout rolls back the
                        ' dossier and all other work of this attempt.
                        Dim nieuw = Await BewaarNieuwAsync(verbinding, tx, doelBevestiging, Nothing)
                        If nieuw.Fout <> "" Then
                            tx.Rollback()
                            Return New OrderResultaat With {.Fout = nieuw.Fout}
                        End If

                        ' Markeer de gebruikte lijnen als doorgeboekt naar de nieuwe orderbevestiging
                        Await verbinding.ExecuteAsync(
                            "UPDATE TALTENIX.sales_estimate_line SET transfer_type = 1, transfer_id = @nr, " &
                            "ts_modif = GETDATE(), user_modif = @g " &
                            "WHERE invoice_id = @nummer AND seq_nr IN @s",
                            New With {.nr = nieuw.Nummer, .nummer = nummer, .s = openLijnen.Select(Function(l) l.Volgnr).ToList(),
                                      .g = Erp.Data.Relaties.RelatieHulp.Kort(_db.Gebruiker, 30)}, tx)

                        ' The commit comes only after the lines are marked, so the new
                        ' confirmation and the transfer marks persist together or not at all.
                        tx.Commit()

                        resultaat.Nummer = nieuw.Nummer
                        ' This equals the number of open lines converted in this attempt.
                        resultaat.Lijnen = doelBevestiging.Lijnen.Count

                        Return resultaat

                    Catch ex As Exception When Nummering.IsSleutelconflict(ex) AndAlso poging < 5
                        ' Rolling back also undoes any dossier created in this attempt, and the
                        ' next pass retries with the same lines. On the fifth attempt the filter
                        ' is false, so the key conflict propagates. Disposing the uncommitted
                        ' transaction also rolls it back.
                        tx.Rollback()
                    End Try
                End Using
            End Using
        Next

        Return New OrderResultaat With {.Fout = "Geen vrij nummer gevonden; probeer opnieuw."}

    End Function

End Class

End Namespace
