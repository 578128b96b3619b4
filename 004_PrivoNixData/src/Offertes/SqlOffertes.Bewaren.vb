' Saves an edited quotation back to the TALTENIX tables inside one SQL transaction and reports the
' outcome as a string: empty on success, otherwise a message for the user. BewaarAsync first locks
' and checks the quotation header. It then turns the provisional non-positive composition IDs of
' new elements into real IDs, recalculates all lines from stored and edited resources, and
' rewrites every estimate_item row through a temporary #oud copy. After that it stores the
' resources of changed elements, prunes orphaned element-tree rows, updates the header totals and
' appends the status memo. All steps share the connection and transaction opened at the start, so
' nothing is kept unless Commit is reached.
Imports PrivoNix.Offertes
Imports PrivoNix.Teksten
Imports Dapper
Imports Microsoft.Data.SqlClient

Namespace Offertes

    Partial Public Class SqlOffertes
        Implements IOffertes, Global.PrivoNix.Lijsten.IWeergavebron

        ''' <summary> Bewaar de offerte met de gewijzigde middelen. Geeft lege string als OK, anders een foutboodschap. </summary>
        Public Async Function BewaarAsync(o As Offerte) As Task(Of String) Implements IOffertes.BewaarAsync
            ' Every command below passes trn, because SqlClient requires commands on a connection
            ' with an open transaction to be enlisted in it.
            Using conn As SqlConnection = Await _db.OpenAsync
                ' An early Return before Commit leaves this transaction uncommitted; disposing it
                ' at End Using rolls it back, which also releases the UPDLOCK taken below.
                Using trn As SqlTransaction = conn.BeginTransaction
                    Try
                        'Controleer voldoende locks: eens de lock genomen, kan niemand anders deze rij nog muteren
                        Dim meta = Await conn.QueryFirstOrDefaultAsync(Of (Gebruiker As String, TijdStip As Date?, Vergrendeld As Boolean)) _
                            ("SELECT ISNULL(user_open, N''), ts_modif, CAST(ISNULL(fl_locked, 0) AS bit) FROM TALTENIX.estimate WITH (UPDLOCK) WHERE id = @Id",
                             New With {.Id = o.Id}, trn)
                        ' QueryFirstOrDefault yields a default tuple when no row exists, so
                        ' Gebruiker is Nothing only for a missing quotation; an existing row
                        ' always gives at least an empty string through ISNULL.
                        If meta.Gebruiker Is Nothing Then Return "De offerte bestaat niet meer"
                        ' An empty user_open means nobody has the quotation open; otherwise the
                        ' opener must match Wie, ignoring case.
                        If meta.Gebruiker <> "" AndAlso Not meta.Gebruiker.Equals(Wie, StringComparison.OrdinalIgnoreCase) Then Return $"De offerte is in gebruik door {meta.Gebruiker}"
                        ' Optimistic check: the ts_modif loaded with the quotation must equal the
                        ' stored one, with two Nothing values counting as equal. Because the
                        ' header update below sets ts_modif to GETDATE(), a later save of this
                        ' same object fails here unless o.GewijzigdOp is refreshed first.
                        If Not Nullable.Equals(meta.TijdStip, o.GewijzigdOp) Then Return "De offerte werd intussen gewijzigd (in TALTENIX of door iemand anders). Open ze opnieuw."
                        If meta.Vergrendeld Then Return "De offerte is vergrendeld in TALTENIX"

                        '--- 1) Bouw ‘delta’-informatie op ---
                        Dim gewijzigdeCompositieIds As HashSet(Of Integer) = o.GewijzigdeElementen
                        ' A missing set is treated as "no elements changed", so only stored
                        ' resources feed the calculation.
                        If gewijzigdeCompositieIds Is Nothing Then gewijzigdeCompositieIds = New HashSet(Of Integer)

                        'We analyseren eerst de compositielijst, om de nieuwe compositieIds te kennen (moeten geldige ID’s zijn; dat lukt niet met de opgegeven negatieve nummers)
                        Dim nieuweComposId = Await conn.ExecuteScalarAsync(Of Integer) _
                            ("SELECT ISNULL(MAX(composition_id), 0) FROM TALTENIX.estimate_item WHERE estimate_id = @Id", New With {.Id = o.Id}, trn)
                        ' New IDs start above both the highest ID on the lines and the highest
                        ' stored one, so they cannot collide. Example: stored max 7, line max 5,
                        ' two new elements with -1 and -2 become 8 and 9.
                        Dim compoIdVanafIndex = Math.Max(Math.Max(0, o.Lijnen.Select(Function(l) l.CompositionId).DefaultIfEmpty(0).Max), nieuweComposId) + 1
                        Dim oudNieuw As New Dictionary(Of Integer, Integer)
                        ' Elements with ID 0 are renumbered too; if several lines share the same
                        ' non-positive ID, each gets its own new ID but oudNieuw keeps only the
                        ' last one for that old value.
                        For Each l As OfferteLijn In o.Lijnen.Where(Function(x) x.IsElement AndAlso x.CompositionId <= 0)
                            oudNieuw(l.CompositionId) = compoIdVanafIndex
                            l.CompositionId = compoIdVanafIndex
                            compoIdVanafIndex += 1
                        Next
                        'Middelen herschrijven met bijbehorend ID
                        For Each m As ElementMiddel In o.Middelen.Where(Function(x) x.CompositionId < 0)
                            Dim nieuwMetId As Integer
                            ' Resources whose negative ID has no mapping keep it and are removed a
                            ' few lines below.
                            If oudNieuw.TryGetValue(m.CompositionId, nieuwMetId) Then m.CompositionId = nieuwMetId
                        Next

                        'Actualiseer lijst van gewijzigde elementen met de nieuwe ID’s, behoud enkel geldige (positieve) ID’s
                        gewijzigdeCompositieIds = gewijzigdeCompositieIds.Select(Function(c)
                                                                 ' A provisional ID is translated through oudNieuw;
                                                                 ' IDs that stay zero or negative are filtered out
                                                                 ' next.
                                                                 Dim nieuw As Integer
                                                                 If oudNieuw.TryGetValue(c, nieuw) Then Return nieuw
                                                                 Return c
                                                             End Function).Where(Function(c) c > 0).ToHashSet
                        ' The set written back holds only positive IDs, matching the IDs now on
                        ' the lines.
                        o.GewijzigdeElementen = gewijzigdeCompositieIds
                        'Verwijder middelen die nog geen geldig compositie-ID kregen
                        o.Middelen.RemoveAll(Function(m) m.CompositionId < 0)

                        'Bestaande middelen uit de db voor niet-gewijzigde elementen, aangevuld met de middelen van de gewijzigde elementen
                        Dim bestaandeMiddelen = Await conn.QueryAsync(Of SqlOfferteLijnen.MiddelMetOfferte) _
                            ("SELECT " & "
    t.estimate_id AS OfferteId, ISNULL(t.composition_id, 0) AS CompositionId, ISNULL(t.level_nr, 1) AS Niveau, t.seq_nr AS SeqNr,
    ISNULL(t.parent_seqnr, 0) AS ParentSeqNr, ISNULL(t.art_type, 0) AS ArtType, ISNULL(t.art_id, 0) AS ArtId,
    ISNULL(t.call_id, N'') AS Code, ISNULL(t.descr, N'') AS Omschrijving, t.quantity AS Aantal, ISNULL(t.unit, N'') AS Eenheid,
    t.costprice_material AS KostMateriaal, t.costprice_equipment AS KostMaterieel, t.costprice_subcontract AS KostOnderaanneming,
    t.norm AS Norm, ISNULL(t.labor_c_price, 0) AS Uurkost, CAST(ISNULL(t.fl_fixed_quantity, 0) AS bit) AS Vast,
    ISNULL(t.fct_material1, 0) AS FctMateriaal1, ISNULL(t.fct_material2, 0) AS FctMateriaal2, ISNULL(t.fct_material3, 0) AS FctMateriaal3,
    ISNULL(t.fct_equipment1, 0) AS FctMaterieel1, ISNULL(t.fct_equipment2, 0) AS FctMaterieel2, ISNULL(t.fct_equipment3, 0) AS FctMaterieel3,
    ISNULL(t.fct_subcontract1, 0) AS FctOnderaanneming1, ISNULL(t.fct_subcontract2, 0) AS FctOnderaanneming2, ISNULL(t.fct_subcontract3, 0) AS FctOnderaanneming3" &
                             " FROM TALTENIX.estimate_element_tree AS t WHERE t.estimate_id = @Id AND t.level_nr IN (1, 2)", New With {.Id = o.Id}, trn)
                        ' Untouched elements take their resources from the database and changed
                        ' ones from memory, so an edited element's stored resources are fully
                        ' replaced by the edited list, even when that list is empty.
                        Dim huidigeEnNieuweMiddelen As IEnumerable(Of ElementMiddel) = (
                            From b As ElementMiddel In bestaandeMiddelen Where Not gewijzigdeCompositieIds.Contains(b.CompositionId)
                            ).Concat(
                            From w In o.Middelen Where gewijzigdeCompositieIds.Contains(w.CompositionId))
                        ' A lookup returns an empty sequence for an absent key, so the save loop
                        ' below can index it with any changed ID.
                        Dim middelenPerCompo = huidigeEnNieuweMiddelen.ToLookup(Function(m) m.CompositionId)

                        'Bereken alle velden volgens het formularier
                        Offerteberekening.BerekenAlles(o.Lijnen, middelenPerCompo)
                        ' Totals are taken after BerekenAlles, so they reflect the recalculated
                        ' lines.
                        Dim totalen = Offerteberekening.Totalen(o.Lijnen)

                        'Bepaal kolommen van de tabel, in dezelfde volgorde als in de DB-tabel
                        Dim kolommen As List(Of String) = (Await conn.QueryAsync(Of String) _
                            ("SELECT name FROM sys.columns WHERE object_id = OBJECT_ID('TALTENIX.estimate_item') ORDER BY column_id", Nothing, trn)).ToList
                        ' Columns in kolomnaam get a parameter for both existing and new lines;
                        ' this map is consulted first, so its entry wins over a same-named key in
                        ' the other two maps.
                        Dim kolomnaam As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
                            {"estimate_id", "@Id"}, {"seq_nr", "@Nieuw"}, {"title", "@Titel"}, {"estimate_position", "@Positie"}, {"descr", "@Omschrijving"}, {"unit", "@Eenheid"}, {"quantity", "@Aantal"},
                            {"norm", "@Norm"}, {"labor_c_price", "@Uurkost"}, {"costprice_material", "@KostMateriaal"}, {"costprice_equipment", "@KostMaterieel"}, {"costprice_subcontract", "@KostOnderaanneming"},
                            {"factor_material", "@FactorMateriaal"}, {"factor_labor", "@FactorArbeid"}, {"factor_equipment", "@FactorMaterieel"}, {"factor_subcontract", "@FactorOnderaanneming"}, {"extra_cost", "@ExtraKost"},
                            {"unit_price", "@Eenheidsprijs"}, {"total_price", "@Totaal"}, {"total_costprice", "@TotaalKost"}, {"total_costprice_material", "@TotaalKostMateriaal"}, {"total_costprice_labor", "@TotaalKostArbeid"},
                            {"total_costprice_equipment", "@TotaalKostMaterieel"}, {"total_costprice_subcontract", "@TotaalKostOnderaanneming"}, {"total_hours", "@TotaalUren"}, {"salesprice_material", "@VerkoopMateriaal"},
                            {"salesprice_labor", "@VerkoopArbeid"}, {"salesprice_equipment", "@VerkoopMaterieel"}, {"salesprice_subcontract", "@VerkoopOnderaanneming"}, {"fl_approved", "@Goedgekeurd"},
                            {"fl_variant", "@IsVariant"}, {"composition_id", "@CompositionId"}, {"art_type", "@ArtType"}, {"art_id", "@ArtId"}, {"call_id", "@CodeKort"}, {"group_id", "@GroepId"},
                            {"project_stage", "@Projectfase"}, {"measuring_type", "@Meettype"}, {"fl_locked", "@Vergrendeld"}, {"salesprice_type", "@Prijstype"}, {"fl_page_break_after", "@PaginaEinde"}, {"remark", "@Opmerking"}}
                        ' Extra values used only when re-inserting an existing line; for
                        ' picture_id a null parameter keeps the old picture.
                        Dim lijnenDb As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
                            {"catalog_id", "@CatalogusId"}, {"labor_id", "@ArbeidId"}, {"supplier_id", "@LeverancierId"}, {"supplier", "@Leverancier"},
                            {"vendor", "@Merk"}, {"ref", "@RefKort"}, {"URL", "@Url"}, {"picture_id", "ISNULL(@AfbeeldingId, o.[picture_id])"}}

                        'Kolomlijsten voor het herschrijven van de lijnen
                        Dim kolommenKomma As String = String.Join(", ", kolommen.Select(Function(k) $"[{k}]"))
                        ' A column named in neither map is copied from the old row, aliased o in
                        ' the INSERT ... SELECT below, so columns this code does not handle keep
                        ' their stored values.
                        Dim kolomwaardeKomma As String = String.Join(", ", kolommen.Select(Function(k)
                                                                                                Dim waarde As String = Nothing
                                                                                                If kolomnaam.TryGetValue(k, waarde) OrElse lijnenDb.TryGetValue(k, waarde) Then Return waarde
                                                                                                Return $"o.[{k}]"
                                                                                            End Function))

                        '2) Kolomwaarden voor nieuwe lijnen, die geen oude rij hebben
                        Dim lijnParameters =
                            New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
                                {"fl_print", "1"}, {"fl_locked", "@Vergrendeld"}, {"fl_fixed_quantity", "@VasteHoeveelheid"}, {"fl_page_break_after", "0"}, {"fl_print_picture", "0"},
                                {"art_type", "@ArtType"}, {"art_id", "@ArtId"}, {"catalog_id", "@CatalogusId"}, {"group_id", "@GroepId"}, {"labor_id", "@ArbeidId"},
                                {"measuring_type", "@Meettype"}, {"picture_id", "ISNULL(@AfbeeldingId, 0)"}, {"project_stage", "@Projectfase"}, {"salesprice_type", "@Prijstype"},
                                {"calculation_id", "0"}, {"supplier_id", "@LeverancierId"}, {"transfer_type", "0"}, {"variant_seq_nr", "0"},
                                {"vat_code", "(SELECT ISNULL(vat_code, 1) FROM TALTENIX.estimate WHERE id = @Id)"}, {"call_id", "@CodeKort"}, {"ref", "@RefKort"}, {"supplier", "@Leverancier"},
                                {"transfer_id", "N''"}, {"URL", "@Url"}, {"vendor", "@Merk"}, {"ts_crea", "GETDATE()"}, {"user_crea", "@wieKort"}}
                        ' For new lines, columns in neither kolomnaam nor lijnParameters are
                        ' inserted as NULL.
                        Dim nieuweLijnKolomwaardeKomma As String = String.Join(", ", kolommen.Select(Function(k)
                                                                                                          Dim waarde As String = Nothing
                                                                                                          If kolomnaam.TryGetValue(k, waarde) OrElse lijnParameters.TryGetValue(k, waarde) Then Return waarde
                                                                                                          Return "NULL"
                                                                                                      End Function))

                        '3) Herschrijf alle lijnen: kopieer de oude naar #oud, verwijder ze en voeg alle lijnen opnieuw in
                        Await conn.ExecuteAsync("IF OBJECT_ID('tempdb..#oud') IS NOT NULL DROP TABLE #oud; SELECT * INTO #oud FROM TALTENIX.estimate_item WHERE 1 = 0;", Nothing, trn)
                        ' Old rows are copied before the delete so the insert for existing lines
                        ' can still read their stored columns; both statements run in the
                        ' transaction, so a failure restores them.
                        Await conn.ExecuteAsync(
                            "INSERT INTO #oud SELECT * FROM TALTENIX.estimate_item WHERE estimate_id = @Id; DELETE FROM TALTENIX.estimate_item WHERE estimate_id = @Id;",
                            New With {.Id = o.Id}, trn)
                        ' A line's position in o.Lijnen, counted from 0, becomes its new seq_nr;
                        ' its old number travels as @Oud to find the stored row.
                        Dim seq = 0

                        For Each lijn As OfferteLijn In o.Lijnen
                            ' DynamicParameters(lijn) exposes the line's properties as parameters;
                            ' the Add calls below provide the remaining names used in the column
                            ' maps.
                            Dim parameters As New DynamicParameters(lijn)
                            parameters.Add("Id", o.Id)
                            parameters.Add("Nieuw", seq)
                            parameters.Add("Oud", lijn.SeqNr)
                            parameters.Add("CodeKort", Kort(lijn.Code, 100))
                            parameters.Add("RefKort", Kort(lijn.Referentie, 50))
                            ' The user name falls back to _db.Gebruiker when GebruikerNaam is
                            ' empty; CodeKort, RefKort and wieKort feed call_id, ref and
                            ' user_crea.
                            parameters.Add("wieKort", Kort(If(GebruikerNaam <> "", GebruikerNaam, _db.Gebruiker), 30))

                            'Verkooptarieven
                            parameters.Add("VerkoopMateriaal", Offerteberekening.R(lijn.KostMateriaal * (1 + lijn.FactorMateriaal / 100), 4))
                            ' Each sales price is cost times (1 + factor / 100), rounded to 4
                            ' decimals by R; for example cost 10 with factor 25 gives 12.5.
                            parameters.Add("VerkoopArbeid", Offerteberekening.R(lijn.KostArbeid * (1 + lijn.FactorArbeid / 100), 4))
                            parameters.Add("VerkoopMaterieel", Offerteberekening.R(lijn.KostMaterieel * (1 + lijn.FactorMaterieel / 100), 4))
                            parameters.Add("VerkoopOnderaanneming", Offerteberekening.R(lijn.KostOnderaanneming * (1 + lijn.FactorOnderaanneming / 100), 4))

                            ' A negative SeqNr marks a line with no stored row, so its values come
                            ' from parameters and constants alone.
                            If lijn.SeqNr < 0 Then
                                Await conn.ExecuteAsync($"INSERT INTO TALTENIX.estimate_item ({kolommenKomma}) SELECT {nieuweLijnKolomwaardeKomma}", parameters, trn)
                            Else
                                ' If no #oud row has seq_nr = @Oud, the SELECT returns nothing and
                                ' the line is not inserted.
                                Await conn.ExecuteAsync($"INSERT INTO TALTENIX.estimate_item ({kolommenKomma}) SELECT {kolomwaardeKomma} FROM #oud AS o WHERE o.seq_nr = @Oud", parameters, trn)
                            End If
                            ' seq rises for every line, including one that produced no row.
                            seq += 1
                        Next

                        'Bewaar de middelen van de gewijzigde elementen, verwijder daarna de middelen waarvan het element verdwenen is uit estimate_item
                        For Each composId As Integer In gewijzigdeCompositieIds
                            ' Each changed composition's resources are saved from the combined
                            ' lookup; an ID without resources gets an empty list.
                            Await BewaarMiddelenAsync(conn, trn, o.Id, composId, middelenPerCompo(composId).ToList)
                        Next
                        ' With the lines rewritten, element-tree rows whose composition no longer
                        ' appears on any line are deleted, #oud is dropped and the header gets the
                        ' recalculated totals; language is only overwritten for values 1 to 4, and
                        ' the follow-up flag follows from whether a follow-up date is given.
                        Await conn.ExecuteAsync("
DELETE t FROM TALTENIX.estimate_element_tree AS t
WHERE t.estimate_id = @Id AND NOT EXISTS (SELECT 1 FROM TALTENIX.estimate_item AS i WHERE i.estimate_id = t.estimate_id AND i.composition_id = t.composition_id);
DROP TABLE #oud;
UPDATE TALTENIX.estimate SET descr = @Omschrijving, ref_cust = @ReferentieKlant, status = @StatusCode, date_expiration = @GeldigTot,
       fl_followup = CASE WHEN @Opvolgen IS NULL THEN 0 ELSE 1 END, date_followup = @Opvolgen, fl_approved = @Goedgekeurd,
       language = CASE WHEN @Taal BETWEEN 1 AND 4 THEN @Taal ELSE language END,
       total_price = @totaal, total_costprice = @kost, ts_modif = GETDATE(), user_modif = @gebruiker
WHERE id = @Id;", New With {.Id = o.Id, .Omschrijving = o.Omschrijving, .ReferentieKlant = o.ReferentieKlant, .StatusCode = o.StatusCode, .GeldigTot = o.GeldigTot, .Opvolgen = o.Opvolgen,
             .Goedgekeurd = o.Goedgekeurd, .Taal = o.Taal, .totaal = Offerteberekening.R(totalen.Verkoop, 4), .kost = Offerteberekening.R(totalen.Kost, 4),
             .gebruiker = If(GebruikerNaam <> "", GebruikerNaam, _db.Gebruiker)}, trn)

                        '4) Bewaar automatische tekst
                        Await BewaarTekstEnCalculatieAsync(conn, trn, o)

                        'Memo bewaren
                        If o.StatusMemo <> "" Then
                            ' ISNULL turns a missing memo link into 0, which means no previous
                            ' text is read.
                            Dim memoIdDb As Integer = Await conn.ExecuteScalarAsync(Of Integer)("SELECT ISNULL(memo, 0) FROM TALTENIX.estimate WHERE id = @Id", New With {.Id = o.Id}, trn)
                            Dim vorige As String = If(memoIdDb = 0, "", Await Teksten.LeesAsync(conn, trn, memoIdDb))
                            Dim gebruiker As String = Kort(If(GebruikerNaam <> "", GebruikerNaam, _db.Gebruiker), 30)
                            ' The new text goes below the previous one on a new line, e.g. "A"
                            ' then "B" gives "A", CRLF, "B"; the returned id is linked to the
                            ' quotation only when it differs from the stored one.
                            Dim nieuwId = Await Teksten.BewaarAsync(conn, trn, memoIdDb, If(vorige = "", o.StatusMemo, vorige & vbCrLf & o.StatusMemo), gebruiker)
                            If nieuwId <> memoIdDb Then Await conn.ExecuteAsync("UPDATE TALTENIX.estimate SET memo = @nieuwId WHERE id = @Id", New With {.nieuwId = nieuwId, .Id = o.Id}, trn)
                        End If

                        ' Commit is the only path that makes the rewrite permanent.
                        trn.Commit()
                        Return ""
                    Catch ex As SqlException
                        ' Only SqlException is caught here; any other exception propagates, and
                        ' the transaction is rolled back when it is disposed.
                        trn.Rollback()
                        Return ex.Message
                    End Try
                End Using
            End Using
        End Function


    End Class

End Namespace
