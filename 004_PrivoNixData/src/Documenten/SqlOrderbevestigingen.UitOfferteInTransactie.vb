' Turns a quote into a new order confirmation inside a caller-supplied connection and transaction,
' so every write here shares that transaction. The quote is read first and rejected if missing,
' without a client, or locked by someone else. Its items are then filtered, with separate rules
' when _wv is set. A dossier and a project are optionally created, and the header and lines are
' built and saved through BewaarNieuwAsync. Afterwards the chosen items are marked with
' transfer_type 1, or 11 under _wv. Type 1 overwrites any earlier mark, while 11 only fills items
' whose transfer_type is null or 0.
Imports PrivoNix.Data.Dossiers
Imports PrivoNix.Data.Offertes
Imports PrivoNix.Data.Relaties
Imports PrivoNix.Documenten
Imports PrivoNix.Lijsten
Imports Dapper
Imports Microsoft.Data.SqlClient

Namespace Documenten
Partial Public Class SqlOrderbevestigingen : Implements IOrderbevestigingen, IWeergavebron

#Region "Via offerte"

    ''' <summary>
    ''' Maakt een orderbevestiging van een offerte
    ''' </summary>
    ''' <param name="offerteId">offertenummer</param>
    ''' <param name="opties">te verwerken aanvullende gegevens</param>
    ''' <returns>document- of foutresultaat</returns>
    Private Async Function UitOfferteInTransactieAsync(
        conn As SqlConnection, tx As SqlTransaction, offerteId As String,
        opties As DoorboekOpties) As Task(Of OrderResultaat)

        Dim result As New OrderResultaat

        Dim teVerwerken As List(Of OfferteItem)

        ' Item1 of the returned tuple is the quote header, or Nothing when the quote is gone;
        ' Item2 is the full list of its items.
        Dim lezing = Await LeesOfferteAsync(conn, tx, offerteId)
        Dim kop = lezing.Item1
        If kop Is Nothing Then
            result.Fout = "De offerte bestaat niet meer."
            Return result
        End If
        ' A RelatieId of 0 means no client is linked, so no confirmation header can be built from
        ' a relation.
        If kop.RelatieId = 0 Then
            result.Fout = "De offerte heeft geen klant (relatie): kies eerst een klant in de offerte."
            Return result
        End If
        ' The quote may only be used when it is not locked or is locked by the current user, under
        ' the name the quote's lock is written with (SqlOffertes.Wie), either bare or followed by "@".
        If kop.Bezet <> "" AndAlso Not kop.Bezet.StartsWith(If(GebruikerNaam <> "", GebruikerNaam, _db.Gebruiker) & "@", StringComparison.OrdinalIgnoreCase) AndAlso
            Not kop.Bezet.Equals(If(GebruikerNaam <> "", GebruikerNaam, _db.Gebruiker), StringComparison.OrdinalIgnoreCase) Then
            result.Fout = $"De offerte is in gebruik door {kop.Bezet}."
            Return result
        End If

        ' -----------------------------------------------------------------------------------
        ' Filter het aanbod van posten op te verwerken posten

        If Not _wv Then
            ' Without _wv the choice of items is left to GaatMee.
            teVerwerken = lezing.Item2.Where(AddressOf GaatMee).ToList
        Else
            ' Under _wv, approved non-variant posts are taken even if already transferred;
            ' duplicates are caught by the existing-preparation check that follows.
            teVerwerken = lezing.Item2.Where(Function(i) IsPost(i) AndAlso i.Goedgekeurd AndAlso
                                                       Not i.IsVariant).ToList
        End If

        ' -------------------------------------------------------------------------
        ' Signaleer bestaande orderbevestiging  voor wv
        If _wv Then
            ' A non-empty return is the number of a preparation already made from this quote,
            ' which blocks a second one.
            Dim bestaande = Await BestaandeWerkvoorbereidingAsync(conn, tx, offerteId, lezing.Item2)
            If bestaande <> "" Then
                result.Fout = $"Uit deze offerte is al werkvoorbereiding {bestaande} gemaakt."
                Return result
            End If
        End If

        ' Afbreken als er helemaal niets meegenomen moet worden
        If teVerwerken.Count = 0 Then

            ' With no items to process, the first already-transferred post picks the message.
            ' Without _wv it names that post's DoorgeboektNaar; under _wv the generic "no approved
            ' posts" text is always used.
            Dim lijn = lezing.Item2.FirstOrDefault(Function(i) IsPost(i) AndAlso i.Doorgeboekt = 1)
            result.Fout = If(lijn IsNot Nothing AndAlso Not _wv,
            $"Deze offerte is al doorgeboekt naar orderbevestiging {lijn.DoorgeboektNaar}.",
            "Er zijn geen goedgekeurde posten om door te boeken.")
            Return result

        End If

        ' ----------------------------------------------------------------------------------
        ' Bouw kopgegevens uit offerte
        Dim gebruikerKort = RelatieHulp.Kort(If(GebruikerNaam <> "", GebruikerNaam, _db.Gebruiker), 30)
        Dim dossier = kop.DossierId


        ' A dossier is created only when the quote has none and the options ask for it. The quote
        ' is then linked to it with dossier_seqnr 1 in the same transaction.
        If dossier = "" AndAlso opties.DossierMaken Then

            dossier = Await Dossiers.SqlDossiers.MaakMetAanvragerAsync(
                conn, tx, kop.Omschrijving, kop.RelatieId, kop.Naam,
                If(opties.ReferentieKlant <> "", opties.ReferentieKlant,
                   kop.ReferentieKlant), kop.Werfadres, gebruikerKort)

            Await conn.ExecuteAsync(
                    "UPDATE TALTENIX.estimate SET dossier_id = @dossier, dossier_seqnr = 1 WHERE id = @offerteId",
                    New With {.dossier = dossier, .offerteId = offerteId}, tx)

            result.Meldingen.Add($"dossier {dossier} gemaakt met {kop.Naam} als aanvrager")
        End If

        ' Copied even when empty, so the caller always sees the dossier in effect.
        result.DossierId = dossier

        Dim project = kop.ProjectId
        ' SqlOffertes gets the same GebruikerNaam and works on the same connection and
        ' transaction, so the project creation is undone with everything else on rollback.
        If project = "" AndAlso opties.ProjectMaken Then
            Dim sql = New SqlOffertes(_db) With {.GebruikerNaam = GebruikerNaam}
            project = Await sql.NaarProjectInTransactieAsync(conn, tx, offerteId)
            result.Meldingen.Add($"project {project} gemaakt")
        End If

        result.ProjectId = project


        ' -----------------------------------------------------------------------------
        ' Maak orderbevestiging (nieuw kopdata)

        Dim bevestiging As Orderbevestiging = Await NieuwKopUitRelatieAsync(conn, tx, kop.RelatieId)
        ' The quote's relation may have been removed since the quote was made.
        If bevestiging Is Nothing Then
            result.Fout = "De klant van de offerte bestaat niet meer."
            Return result
        End If

        ' Vul Tabel VoorboekBon
        bevestiging.LeveringsadresVolgnr = kop.WerfadresVolgnr
        bevestiging.Contactpersoon = kop.Contact
        ' A blank contact email keeps the email that NieuwKopUitRelatieAsync took from the
        ' relation.
        If kop.ContactEmail <> "" Then
            bevestiging.Email = kop.ContactEmail
        End If
        bevestiging.ReferentieKlant = If(opties.ReferentieKlant <> "", opties.ReferentieKlant, kop.ReferentieKlant)
        ' For example, quote 123 described as "Keuken" gives "Offerte 123 - Keuken".
        bevestiging.Referentie = $"Offerte {kop.Id} - {kop.Omschrijving}"
        bevestiging.ProjectId = project
        bevestiging.ProjectNaam = kop.Omschrijving
        bevestiging.DossierId = dossier
        bevestiging.Leverdatum = opties.Leverdatum
        bevestiging.KlantkortingPct = kop.Klantkorting

        ' Filled by LijnenUitOfferte and passed to BewaarNieuwAsync; in the material-list branch
        ' it stays empty.
        Dim posities As New Dictionary(Of DocumentLijn, String)

        ' Vul Tabel VoorboekBonLijn
        ' (offertelijn bij gevarieerde lijn, items bij geaggregeerde lijn)
        If _wv AndAlso opties.Materiaallijst Then

            ' The material list gets all quote items plus only the sequence numbers of the
            ' selected ones.
            bevestiging.Lijnen =
                Await MateriaallijstAsync(
                    conn, tx, kop, lezing.Item2,
                    teVerwerken.Select(Function(i) i.SeqNr).ToHashSet)

        Else

            Dim products As List(Of OfferteItem)
            If Not _wv Then
                ' The full item list is passed here, not the filtered teVerwerken.
                products = lezing.Item2
            Else
                ' Under _wv, approved non-variant posts already marked Doorgeboekt = 1 are
                ' replaced by Kopie(i, 0); all other items pass through unchanged.
                products = lezing.Item2.Select(
                    Function(i) If(IsPost(i) AndAlso i.Doorgeboekt = 1 AndAlso
                                     i.Goedgekeurd AndAlso Not i.IsVariant, Kopie(i, 0), i)).ToList
            End If

            bevestiging.Lijnen = LijnenUitOfferte(kop, products, opties.PerTitel, posities, opties.ArtikelnrDoorboeken)

        End If

        Dim resultBewaar = Await BewaarNieuwAsync(conn, tx, bevestiging, posities)

        ' On a save error nothing is marked, approved or linked afterwards.
        If resultBewaar.Fout <> "" Then
            result.Fout = resultBewaar.Fout
            Return result
        End If

        result.Nummer = resultBewaar.Nummer
        ' Lijnen reports the number of lines built, not the number of quote items processed.
        result.Lijnen = bevestiging.Lijnen.Count

        ' -------------------
        ' Markeer doorgeboekt
        Await conn.ExecuteAsync("UPDATE TALTENIX.estimate_item SET transfer_type = @tt, transfer_id = @nr " &
                               "WHERE estimate_id = @offerteId AND seq_nr IN @seqs AND (@tt = 1 OR ISNULL(transfer_type, 0) = 0)",
                               New With {.tt = If(_wv, 11, 1), .nr = result.Nummer,
                                         .offerteId = offerteId, .seqs = teVerwerken.Select(Function(i) i.SeqNr).ToList},
                               tx)

        ' --------------------------
        ' Keur offerte goed indien?
        ' Niet goedkeuren bij wv (dit lijkt het beste)
        If opties.Goedkeuren AndAlso Not _wv Then
            ' Approval applies only without _wv. An existing date_approved is kept; only an empty
            ' one gets today's date.
            Await conn.ExecuteAsync("UPDATE TALTENIX.estimate SET fl_approved = 1, date_approved = ISNULL(date_approved, CAST(GETDATE() AS date)), " &
                                "ts_modif = GETDATE(), user_modif = @g" &
                                " WHERE id = @offerteId",
                                New With {.offerteId = offerteId,
                                          .g = gebruikerKort}, tx)
        End If

        ' -------------------------------------------------------
        ' Zet eventuele wv-dossier op dossier van eventueel project
        If project <> "" AndAlso dossier <> "" Then
            ' The project gets the dossier only when it has none yet, so an existing link is never
            ' overwritten.
            Await conn.ExecuteAsync("UPDATE TALTENIX.project SET dossier = @dossier WHERE id = @project AND ISNULL(dossier, N'') = N''",
                               New With {.dossier = dossier, .project = project}, tx)
        End If

        ' The result carries the new number, line count, dossier, project and messages about what
        ' was created.
        Return result

    End Function

#End Region


End Class

End Namespace
