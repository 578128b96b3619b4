' Saves a work order inside a connection and transaction supplied by the caller, either inserting
' a new TALTENIX.workdoc row or updating an existing one. Customer data is read once and copied
' into the row, and free texts are stored through Teksten so that only their ids land in the row.
' After the header, the code saves employees, the pricing, materials and hours, and then
' recalculates totals. Problems come back as a DocumentResultaat with Fout set rather than as
' exceptions. The function never commits or rolls back tx, so writes made before an error result
' are still pending in that transaction.
#If NETFRAMEWORK Then
Imports System.Web.HttpUtility
#Else
Imports System.Text.Encodings.Web
#End If
Imports PrivoNix.Contract
Imports PrivoNix.Data.Documenten.SqlLeveringsbonnen
Imports PrivoNix.Documenten
Imports Microsoft.Data.SqlClient
Imports Dapper

Namespace Documenten

    Partial Public Class SqlWerkbonnen
        Implements IWerkbonnen


        ''' <summary>
        ''' Order matters: the header row must exist and the number and identity must be known
        ''' before any child records are written.
        ''' </summary>
        Private Async Function BewaarInTransactieAsync(conn As SqlConnection, tx As SqlTransaction, w As Werkbon) As Task(Of DocumentResultaat)
            Dim gebruiker = _db.Gebruiker

            ' In VB, a Nothing string compares equal to "", so a missing number also counts as a
            ' new work order.
            Dim nieuw = w.Nummer = ""
            Dim klant = Await SqlLeveringsbonnen.LeesRelatieAsync(conn, tx, w.RelatieId)
            ' Returns before anything is written, keeping the number the caller passed in.
            If klant Is Nothing Then Return New DocumentResultaat With {.Nummer = w.Nummer, .Fout = "Deze klant bestaat niet meer."}

            ' NULLIF followed by ISNULL maps both 0 and NULL to 1. For example, a stored vat_code
            ' of 0 becomes 1. QuerySingleAsync throws unless the system table yields exactly one
            ' row.
            Dim systeem = Await conn.QuerySingleAsync(Of (Integer, Integer))($"SELECT ISNULL(NULLIF(vat_code, 0), 1), ISNULL(NULLIF(currency, 0), 1) FROM {_db.Sys}[system]", transaction:=tx)
            ' A zero VAT type on the customer falls back to 1. A zero VAT code falls back to the
            ' system default from the query above.
            Dim vatType = If(klant.vat_type <> 0, klant.vat_type, 1)
            Dim vatCode = If(klant.vat_code <> 0, klant.vat_code, systeem.Item1)
            ' Looks up the description of the customer's payment term in code group 23. When no
            ' row matches, ExecuteScalar gives Nothing and the stored term becomes "".
            Dim invoiceTerm = If(Await conn.ExecuteScalarAsync(Of String)($"SELECT descr_l1 FROM {_db.Sys}code WHERE code = 23 AND value = @t", New With {.t = klant.payment_term}, transaction:=tx), "")
            Dim adres = Await SqlLeveringsbonnen.AdrestekstAsync(conn, tx, w, klant)

            Dim p As New DynamicParameters
            p.Add("actief", w.IsActief)
            ' A missing list makes the nullable condition Nothing, which VB's If treats as False,
            ' so the value is 0. The UPDATE only changes fl_active when this is 1, while the
            ' INSERT always sets it to 1.
            p.Add("zetActief", If(w.GewijzigdeVinkjes?.Contains("actief"), 1, 0))
            p.AddDynamicParams(New With {
                    .datum = w.Datum.Date,
                    .relatie = w.RelatieId,
                    .relref = klant.ref,
                    .name = Relaties.RelatieHulp.Kort(klant.name, 100),
                    .title = Relaties.RelatieHulp.Kort(klant.title, 20),
                    .street = Relaties.RelatieHulp.Kort(klant.street, 255),
                    .zipcode = klant.zipcode,
                    .city = Relaties.RelatieHulp.Kort(klant.city, 35),
                    .country = klant.country,
                    .currency = klant.currency,
                    .vat = klant.vat,
                    .tel = klant.tel1,
                    .fax = klant.fax,
                    .vat_type = vatType,
                    .vat_code = vatCode,
                    .language = Documenttaal.Kies(w.Taal, klant.language),
                    .taal = w.Taal,
                    .payment_term = invoiceTerm,
                    .payment_discount = klant.cash_discount,
                    .resource_1 = Relaties.RelatieHulp.Kort(GebruikerNaam, 25),
                    .resource_2 = Relaties.RelatieHulp.Kort(klant.resource_2, 25),
                    .price_type = klant.price_type,
                    .seqnr = w.LeveringsadresVolgnr,
                    .contact = Relaties.RelatieHulp.Kort(w.Contactpersoon, 35),
                    .email = Relaties.RelatieHulp.Kort(If(w.Email, "").Trim, 200),
                    .ref_cust = Relaties.RelatieHulp.Kort(w.ReferentieKlant, 255),
                    .status = w.Status,
                    .fl_finished = w.IsAfgewerkt,
                    .fl_canceled = w.IsGeannuleerd,
                    .afstand = w.Afstand,
                    .forfait = w.Forfait,
                    .kminvoice = w.KmFactureren,
                    .ref = Relaties.RelatieHulp.Kort(If(w.OnzeReferentie, "").Trim, 255),
                    .naarCloud = w.NaarCloud,
                    .inAanvraag = w.InAanvraag,
                    .gepland = w.Gepland,
                    .vervolgbon = w.Vervolgbon,
                    .p1 = Relaties.RelatieHulp.Kort(If(w.ExtraVeld1, "").Trim, 255),
                    .p2 = Relaties.RelatieHulp.Kort(If(w.ExtraVeld2, "").Trim, 255),
                    .p3 = Relaties.RelatieHulp.Kort(If(w.ExtraVeld3, "").Trim, 255),
                    .docin = w.BonBinnen,
                    .inorder = w.InBestelling,
                    .tobeexecuted = w.VoorUitvoering,
                    .paid = w.Betaald,
                    .prepaid = w.Voorafbetaald,
                    .gebruiker = gebruiker,
                    .vorige = w.GewijzigdOp
                })
            ' The appointment times are given an explicit DateTime type because their columns are
            ' compared and stored as datetimes.
            p.Add("van", AlsUur(w.AfspraakVan), dbType:=DbType.DateTime)
            p.Add("tot", AlsUur(w.AfspraakTot), dbType:=DbType.DateTime)
            Dim nr = w.Nummer
            Dim identiteit As Integer

            If nieuw Then
                If w.GekozenNummer <> "" Then
                    ' A number the user chose is checked against the work-order series first. A
                    ' rejected number returns an empty Nummer and the checker's error.
                    Dim n = Await Documentnummers.ControleerAsync(_db, conn, tx, Nummerreeks.Werkbonnen, w.GekozenNummer, 0)
                    If n.Fout <> "" Then Return New DocumentResultaat With {.Nummer = "", .Fout = n.Fout}
                    nr = n.Nummer
                Else
                    nr = Await NieuwNummerAsync(conn, tx)
                End If

                ' The identity is separate from the document number, and both are passed on to the
                ' employee, material and hours saves below.
                identiteit = Await VolgendeIdentiteitAsync(conn, tx, "workdoc", "TALTENIX.workdoc")
                p.Add("nummer", nr)
                p.Add("identiteit", identiteit)
                p.Add("factureren", w.StandaardFactureren)

                ' An id of 0 asks Teksten to create new text records. The ids it returns are
                ' stored in the row's text columns.
                p.Add("adres", Await Teksten.BewaarAsync(conn, tx, 0, adres, gebruiker))
                p.Add("werk", Await Teksten.BewaarAsync(conn, tx, 0, w.Opmerking1, gebruiker))
                p.Add("opmerking", Await Teksten.BewaarAsync(conn, tx, 0, w.Opmerking2, gebruiker))
                p.Add("intern", Await Teksten.BewaarAsync(conn, tx, 0, w.InterneOpmerking, gebruiker))

                ' The document date also fills date_end, date_expiration and date_followup.
                ' @factureren drives both invoice_materials and invoice_hours and sets
                ' validationtype to 3 when it is 1, otherwise 0. Totals start at 0 and are filled
                ' in by TotaalAsync at the end.
                Await conn.ExecuteAsync("
INSERT INTO TALTENIX.workdoc (
    id, id_identity, [date], date_end, date_expiration, date_followup, relation_id, relation_ref, name, title, street, zipcode, city, country,
    currency, vat, tel, fax, vat_type, vat_code, language, payment_term, payment_discount, customer_discount, delay, fl_show_payment_discount,
    project_id, project_name, project_address, project_address_seq_nr, dossier_id, maintenance_id, estimate_id, ref, ref_cust,
    contact_name, contact_email, contact_mobile, title_contact, remark, internal_remark, workdescr, status,
    appointment_time, appointment_time_to, distance, fix_transport, total_price, total_paid, advance,
    fl_active, fl_statistics, fl_finished, fl_canceled, fl_invoice, fl_transfered, fl_locked, fl_paid, fl_sent, fl_printed,
    fl_planned, fl_demand, fl_docin, fl_continuation, fl_inorder, fl_needinvoiced, fl_tobeexecuted, fl_prepaid, fl_nosync, fl_stockbooked, fl_backorder,
    invoice, invoice_materials, invoice_hours, kminvoice, validationtype,
    resource_1, resource_2, param1, param2, param3, book_remark,
    addition_cp, addition_sp, addition_group, addition_factor_material, addition_factor_labor, addition_factor_equipment, addition_factor_subcontract,
    price_type, reduction_group, ts_crea, user_crea, ts_modif, user_modif, ts_saved)
VALUES (
    @nummer, @identiteit, @datum, @datum, @datum, @datum, @relatie, @relref, @name, @title, @street, @zipcode, @city, @country,
    @currency, @vat, @tel, @fax, @vat_type, @vat_code, @language, @payment_term, @payment_discount, 0, 0, 0,
    N'', N'', @adres, @seqnr, N'', N'', N'', @ref, @ref_cust,
    @contact, @email, N'', N'', @opmerking, @intern, @werk, @status,
    @van, @tot, @afstand, @forfait, 0, 0, 0,
    1, 1, @fl_finished, @fl_canceled, 0, 0, 0, @paid, @naarCloud, 0,
    @gepland, @inAanvraag, @docin, @vervolgbon, @inorder, 0, @tobeexecuted, @prepaid, 0, 0, 0,
    0, @factureren, @factureren, @kminvoice, CASE WHEN @factureren = 1 THEN 3 ELSE 0 END,
    @resource_1, @resource_2, @p1, @p2, @p3, N'',
    0, 0, 0, 0, 0, 0, 0,
    @price_type, 0, GETDATE(), @gebruiker, GETDATE(), @gebruiker, GETDATE())", p, transaction:=tx)
            Else
                ' If the row is missing, QuerySingleOrDefault yields an all-zero tuple, so the
                ' texts are saved as new records and the UPDATE below matches nothing.
                Dim ids = Await conn.QuerySingleOrDefaultAsync(Of (Integer, Integer, Integer, Integer, Integer))("SELECT ISNULL(id_identity, 0), ISNULL(project_address, 0), ISNULL(workdescr, 0), ISNULL(remark, 0), ISNULL(internal_remark, 0) FROM TALTENIX.workdoc WHERE id = @nummer", New With {
                        .nummer = nr
                    }, transaction:=tx)
                identiteit = ids.Item1
                p.Add("nummer", nr)
                p.Add("adres", Await Teksten.BewaarAsync(conn, tx, ids.Item2, adres, gebruiker))
                p.Add("werk", Await Teksten.BewaarAsync(conn, tx, ids.Item3, w.Opmerking1, gebruiker))
                p.Add("opmerking", Await Teksten.BewaarAsync(conn, tx, ids.Item4, w.Opmerking2, gebruiker))
                p.Add("intern", Await Teksten.BewaarAsync(conn, tx, ids.Item5, w.InterneOpmerking, gebruiker))
                ' Optimistic concurrency: the update applies only when ts_modif still equals the
                ' value the client loaded (two NULLs count as equal) and the row is neither
                ' invoiced nor locked. Language is only overwritten for values 1 to 4.
                Dim toegekend = Await conn.ExecuteAsync("
UPDATE TALTENIX.workdoc SET
    [date] = @datum, ref_cust = @ref_cust, ref = @ref, contact_name = @contact, contact_email = @email, status = @status,
    project_address = @adres, project_address_seq_nr = @seqnr, workdescr = @werk, remark = @opmerking, internal_remark = @intern,
    appointment_time = @van, appointment_time_to = @tot, fl_finished = @fl_finished, fl_canceled = @fl_canceled,
    fl_demand = @inAanvraag, fl_planned = @gepland, fl_sent = @naarCloud, fl_continuation = @vervolgbon,
    fl_docin = @docin, fl_inorder = @inorder, fl_tobeexecuted = @tobeexecuted, fl_paid = @paid, fl_prepaid = @prepaid,
    param1 = @p1, param2 = @p2, param3 = @p3, fl_active = CASE WHEN @zetActief = 1 THEN @actief ELSE fl_active END,
    distance = @afstand, fix_transport = @forfait, kminvoice = @kminvoice,
    language = CASE WHEN @taal BETWEEN 1 AND 4 THEN @taal ELSE language END,
    ts_modif = GETDATE(), user_modif = @gebruiker, ts_saved = GETDATE()
WHERE id = @nummer AND ISNULL(fl_invoice, 0) = 0 AND ISNULL(fl_locked, 0) = 0
  AND (ts_modif = @vorige OR (ts_modif IS NULL AND @vorige IS NULL))", p, transaction:=tx)
                ' Zero affected rows can mean the row is gone, changed by someone else, invoiced
                ' or locked. The text records saved just above stay written in the transaction.
                If toegekend <> 1 Then
                    ' For a missing row QueryFirstOrDefault returns a default tuple whose Item1 is
                    ' Nothing. For an existing row ISNULL guarantees a string, and that difference
                    ' selects the message.
                    Dim controle = Await conn.QueryFirstOrDefaultAsync(Of (String, Date?))("SELECT ISNULL(user_modif, N''), ts_modif FROM TALTENIX.workdoc WHERE id = @nummer", New With {.nummer = nr}, transaction:=tx)
                    Return New DocumentResultaat With {.Nummer = nr, .Fout = If(controle.Item1 Is Nothing, "Deze werkbon bestaat niet meer.", $"Deze werkbon werd intussen gewijzigd door {controle.Item1} om {controle.Item2:dd/MM/yyyy HH:mm}, gefactureerd of geblokkeerd. Open hem opnieuw.")}
                End If
            End If

            ' Child records are keyed by both the number and the identity resolved above.
            Await BewaarWerknemersAsync(conn, tx, nr, identiteit, w.Werknemers)
            Await Prijsbepalingen.BewaarAsync(conn, tx, "workdoc", "id = @nummer", New With {.nummer = nr}, w.Prijsbepaling)
            ' Hours are only saved when materials returned no error.
            Dim fout = Await BewaarMateriaalAsync(conn, tx, nr, identiteit, w, vatType, vatCode)
            If fout = "" Then fout = Await BewaarUrenAsync(conn, tx, nr, identiteit, w, vatType, vatCode)
            ' Returns w.Nummer rather than nr, so a new work order reports an empty number even
            ' though its header row has already been inserted in the transaction.
            If fout <> "" Then Return New DocumentResultaat With {.Nummer = w.Nummer, .Fout = fout}
            ' Totals are recalculated last so that they reflect every material and hour line just
            ' stored.
            Await TotaalAsync(conn, tx, nr)

            Return New DocumentResultaat With {.Nummer = nr}
        End Function
    End Class

End Namespace
