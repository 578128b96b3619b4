' Saves one delivery note inside a connection and transaction that the caller supplies. It first
' reads the customer, the system defaults and the payment-term text, then builds one shared
' parameter set. A new note is inserted under a chosen or next number, while an existing header is
' updated with an optimistic check on its last-modified timestamp. After the header it saves
' pricing and lines, returns stock for cancelled notes, optionally rounds line prices and
' recomputes totals. Validation failures come back as a DocumentResultaat with Fout set.
Option Explicit On
Option Strict On

Imports Dapper
Imports Microsoft.Data.SqlClient
Imports PrivoNix.Data.Relaties
Imports PrivoNix.Documenten

Namespace Documenten
Partial Public Class SqlLeveringsbonnen
    Implements ILeveringsbonnen, Global.PrivoNix.Lijsten.IWeergavebron

    Private Async Function BewaarInTransactieAsync(conn As SqlConnection, tx As SqlTransaction, bon As Leveringsbon) As Task(Of DocumentResultaat)
        Dim gebruiker As String = _db.Gebruiker
        ' An empty Nummer marks a note that was never saved, and this flag chooses between the
        ' INSERT and UPDATE branches below.
        Dim isNieuw As Boolean = bon.Nummer = ""
        Dim rel = Await LeesRelatieAsync(conn, tx, bon.RelatieId)
        ' A missing customer stops the save before anything is written.
        If rel Is Nothing Then Return New DocumentResultaat With {.Nummer = bon.Nummer, .Fout = "Deze klant bestaat niet meer."}

        ' NULLIF(x, 0) followed by ISNULL(..., 1) turns both NULL and 0 into 1, so neither system
        ' fallback is ever zero.
        Dim sysBron = Await conn.QuerySingleAsync(Of (Integer, Integer))(
            $"SELECT ISNULL(NULLIF(vat_code, 0), 1), ISNULL(NULLIF(currency, 0), 1) FROM {_db.Sys}[system]", transaction:=tx)
        ' Zero on the customer means unset. For example, customer vat_type 0 gives 1, and customer
        ' vat_code 0 with system vat_code 7 gives 7.
        Dim vatType = If(rel.vat_type <> 0, rel.vat_type, 1)
        Dim vatCode = If(rel.vat_code <> 0, rel.vat_code, sysBron.Item1)

        ' If the system row is missing, the default tuple has both values Nothing, which later
        ' switches rounding off.
        Dim sys = Await conn.QuerySingleOrDefaultAsync(Of (afronding As Boolean?, sinds As Date?))(
            "SELECT TOP (1) CAST(fl_delivery_roundTo2Decimals AS bit), dt_delivery_roundTo2Decimals FROM TALTENIX.[system]", transaction:=tx)
        Dim betalingstermijn = Await conn.ExecuteScalarAsync(Of String)(
            $"SELECT descr_l1 FROM {_db.Sys}code WHERE code = 23 AND value = @t", New With {.t = rel.payment_term}, tx)
        ' An unknown payment term is stored as empty text instead of NULL.
        If betalingstermijn Is Nothing Then betalingstermijn = ""
        Dim adrestekst = Await AdrestekstAsync(conn, tx, bon, rel)

        Dim nummer As String = bon.Nummer
        Dim param As New DynamicParameters
        param.Add("actief", bon.IsActief)
        ' zetActief is 1 only when the user actually toggled the active checkbox, so the UPDATE
        ' otherwise keeps the stored fl_active.
        param.Add("zetActief", If(bon.GewijzigdeVinkjes IsNot Nothing AndAlso bon.GewijzigdeVinkjes.Contains("actief"), 1, 0))
        ' Customer name, address, VAT and currency are only written by the INSERT. The UPDATE
        ' below does not touch them, so edits made later to the customer do not reach a saved
        ' note.
        param.AddDynamicParams(New With {
            .datum = bon.Datum.Date,
            .relatie = bon.RelatieId,
            .relref = rel.ref,
            .name = Kort(rel.name, 100),
            .title = Kort(rel.title, 20),
            .street = Kort(rel.street, 255),
            .zipcode = rel.zipcode,
            .city = Kort(rel.city, 35),
            .country = rel.country,
            .currency = rel.currency,
            .vat = rel.vat,
            .tel = rel.tel1,
            .fax = rel.fax,
            .vat_type = vatType,
            .vat_code = vatCode,
            .language = Documenttaal.Kies(bon.Taal, rel.language),
            .taal = bon.Taal,
            .payment_term = betalingstermijn,
            .payment_discount = rel.cash_discount,
            .resource_1 = Kort(GebruikerNaam, 25),
            .resource_2 = Kort(rel.resource_2, 25),
            .price_type = rel.price_type,
            .seqnr = bon.LeveringsadresVolgnr,
            .contact = Kort(bon.Contactpersoon, 35),
            .email = Kort(If(bon.Email, "").Trim, 200),
            .ref_cust = Kort(bon.ReferentieKlant, 50),
            .remark1 = Kort(bon.Opmerking1, 100),
            .remark2 = Kort(bon.Opmerking2, 100),
            .status = bon.Status,
            .fl_finished = bon.IsAfgewerkt,
            .fl_cancelled = bon.IsGeannuleerd,
            .gebruiker = gebruiker,
            .vorige = bon.GewijzigdOp
        })
        param.Add("terugname", bon.IsTerugname)
        ' Return costs are clamped to 0..100 and forced to 0 for normal notes. For example, 150
        ' becomes 100, and -5 becomes 0.
        param.Add("kosten", If(bon.IsTerugname, Math.Max(0, Math.Min(100, bon.TerugnameKosten)), 0))
        param.Add("carrier", bon.TransporteurId)

        If Not isNieuw Then
            ' Counts lines that have booked stock (stock 1 or 2) or carry a nonzero transfer_type.
            Dim bestaand = Await conn.QueryFirstOrDefaultAsync(Of (Boolean, Integer))("SELECT CAST(ISNULL(d.fl_returnmentDoc, 0) AS bit),
                            (SELECT COUNT(*) FROM TALTENIX.delivery_line AS l WHERE l.invoice_id = d.id AND (ISNULL(l.stock, 0) IN (1, 2) OR ISNULL(l.transfer_type, 0) <> 0))
                     FROM TALTENIX.delivery AS d WHERE d.id = @nummer", New With {.nummer = bon.Nummer}, tx)
            ' Switching between a return note and a normal note is refused only when such lines
            ' exist. A missing row yields (False, 0), which passes here, and the UPDATE then
            ' reports the missing note.
            If bestaand.Item1 <> bon.IsTerugname AndAlso bestaand.Item2 > 0 Then
                Return New DocumentResultaat With {.Nummer = bon.Nummer, .Fout = $"Er is al voorraad geboekt of gefactureerd op deze bon: hij kan niet meer {If(bon.IsTerugname, "een terugnamebon worden", "van terugnamebon naar gewone bon")}. Maak een nieuwe bon."}
            End If
        End If

        If isNieuw Then
            If bon.GekozenNummer <> "" Then
                Dim n = Await Documentnummers.ControleerAsync(_db, conn, tx, Nummerreeks.Leveringsbon, bon.GekozenNummer, 0)
                ' A rejected chosen number returns an empty Nummer, because nothing was created.
                If n.Fout <> "" Then Return New DocumentResultaat With {.Nummer = "", .Fout = n.Fout}
                nummer = n.Nummer
            Else
                ' UPDLOCK with HOLDLOCK keeps the MAX(id) range locked until the transaction ends,
                ' so two concurrent saves cannot read the same maximum and produce the same next
                ' number.
                nummer = DocumentNummer.Volgende(Await conn.ExecuteScalarAsync(Of String)("SELECT MAX(id) FROM TALTENIX.delivery WITH (UPDLOCK, HOLDLOCK)", transaction:=tx), Date.MinValue)
            End If
            param.Add("nummer", nummer)
            ' The address text is saved first, and its returned id is stored in project_address.
            param.Add("adres", Await Teksten.BewaarAsync(conn, tx, 0, adrestekst, gebruiker))

            ' The expiration date is 30 days after the note date. Columns that the form does not
            ' collect get fixed defaults, for example fl_active 1 and fl_statistics 1.
            Await conn.ExecuteAsync("
INSERT INTO TALTENIX.delivery (
    id, [date], date_expiration, relation_id, relation_ref, name, title, street, zipcode, city, country, currency, vat, tel, fax,
    vat_type, vat_code, language, payment_term, payment_discount, customer_discount, delay, returning_costs, fl_returnmentDoc,
    fl_show_payment_discount, project_id, project_name, project_address, project_address_seq_nr, dossier_id, ref, ref_cust,
    contact_name, contact_email, contact_mobile, title_contact, remark1, remark2, status,
    fl_statistics, fl_sent, fl_paid, total_paid, fl_approved, fl_finished, fl_transfered, fl_active, fl_cancelled, fl_backorder,
    resource_1, resource_2, param1, param2, param3, advance, book_remark,
    addition_cp, addition_sp, addition_group, addition_factor_material, addition_factor_labor, addition_factor_equipment,
    addition_factor_subcontract, price_type, reduction_group, memo, total_price, total_price_vat_excl, carrier_id,
    ts_crea, user_crea, ts_modif, user_modif)
VALUES (
    @nummer, @datum, DATEADD(day, 30, @datum), @relatie, @relref, @name, @title, @street, @zipcode, @city, @country, @currency, @vat, @tel, @fax,
    @vat_type, @vat_code, @language, @payment_term, @payment_discount, 0, 0, @kosten, @terugname,
    0, N'', N'', @adres, @seqnr, N'', N'', @ref_cust,
    @contact, @email, N'', N'', @remark1, @remark2, @status,
    1, 0, 0, 0, 0, @fl_finished, 0, 1, @fl_cancelled, 0,
    @resource_1, @resource_2, N'', N'', N'', 0, N'',
    0, 0, 0, 0, 0, 0,
    0, @price_type, 0, 0, 0, 0, @carrier,
    GETDATE(), @gebruiker, GETDATE(), @gebruiker)", param, tx)
        Else
            ' The stored address id is passed to Teksten.BewaarAsync, and a NULL becomes 0, the
            ' same value used for a new note.
            Dim adresId = Await conn.ExecuteScalarAsync(Of Integer?)("SELECT project_address FROM TALTENIX.delivery WHERE id = @nummer", New With {.nummer = nummer}, transaction:=tx)
            param.Add("nummer", nummer)
            param.Add("adres", Await Teksten.BewaarAsync(conn, tx, adresId.GetValueOrDefault, adrestekst, gebruiker))
            ' The WHERE clause matches only if ts_modif still equals the value the note was loaded
            ' with. NULLs are compared explicitly because NULL = NULL is not true in SQL. A
            ' transferred note never matches. Language changes only when @taal lies between 1 and
            ' 4.
            Dim nAangepast = Await conn.ExecuteAsync("
UPDATE TALTENIX.delivery SET
    [date] = @datum, ref_cust = @ref_cust, contact_name = @contact, contact_email = @email, remark1 = @remark1, remark2 = @remark2, status = @status,
    project_address = @adres, project_address_seq_nr = @seqnr, fl_finished = @fl_finished, fl_cancelled = @fl_cancelled,
    fl_returnmentDoc = @terugname, returning_costs = @kosten, carrier_id = @carrier, fl_active = CASE WHEN @zetActief = 1 THEN @actief ELSE fl_active END,
    language = CASE WHEN @taal BETWEEN 1 AND 4 THEN @taal ELSE language END,
    ts_modif = GETDATE(), user_modif = @gebruiker
WHERE id = @nummer AND ISNULL(fl_transfered, 0) = 0
  AND (ts_modif = @vorige OR (ts_modif IS NULL AND @vorige IS NULL))", param, tx)
            ' Zero rows means the note is missing, was changed by someone else, or was
            ' transferred. Re-reading the row tells these cases apart, and a missing row gives wie
            ' = Nothing, which produces the message that the note no longer exists.
            If nAangepast <> 1 Then
                Dim gewijzigd = Await conn.QueryFirstOrDefaultAsync(Of (wie As String, wanneer As Date?))("SELECT ISNULL(user_modif, N''), ts_modif FROM TALTENIX.delivery WHERE id = @nummer", New With {.nummer = nummer}, transaction:=tx)
                Return New DocumentResultaat With {.Nummer = nummer, .Fout = If(gewijzigd.wie Is Nothing, "Deze leveringsbon bestaat niet meer.", $"Deze leveringsbon werd intussen gewijzigd door {gewijzigd.wie} om {gewijzigd.wanneer:dd/MM/yyyy HH:mm}, of gefactureerd. Open hem opnieuw.")}
            End If
        End If
        ' Pricing is saved after the header exists, so the id = @nummer filter finds the row.
        Await Prijsbepalingen.BewaarAsync(conn, tx, "delivery", "id = @nummer", New With {.nummer = nummer}, bon.Prijsbepaling)

        Dim fout = Await BewaarLijnenAsync(conn, tx, nummer, bon, vatType, vatCode)
        ' A line error returns bon.Nummer, which is empty for a new note even though its header
        ' has already been inserted.
        If fout <> "" Then Return New DocumentResultaat With {.Nummer = bon.Nummer, .Fout = fout}

        If bon.IsGeannuleerd Then
            ' For a cancelled note, each line that still holds stock is put back into stock and
            ' its stock field is then set to 0. This stops a second save from returning the same
            ' stock again.
            For Each seqNr As Integer In Await conn.QueryAsync(Of Integer)("SELECT seq_nr FROM TALTENIX.delivery_line WHERE invoice_id = @nummer AND ISNULL(stock, 0) IN (1, 2)", New With {.nummer = nummer}, transaction:=tx)
                Await SqlVoorraad.TerugInVoorraadAsync(conn, tx, "delivery_line", "invoice_id", "delivery", nummer, seqNr, VoorraadDocument.Leveringsbon, gebruiker)
                Await conn.ExecuteAsync("UPDATE TALTENIX.delivery_line SET stock = 0 WHERE invoice_id = @nummer AND seq_nr = @seq", New With {.nummer = nummer, .seq = seqNr}, transaction:=tx)
            Next
        End If

        ' Rounding applies only when the system flag is on and the note date is on or after the
        ' start date. A missing start date becomes Date.MinValue, so every note date qualifies.
        Dim afronden = sys.afronding.GetValueOrDefault AndAlso bon.Datum >= sys.sinds.GetValueOrDefault.Date

        If afronden Then
            Await conn.ExecuteAsync("UPDATE TALTENIX.delivery_line SET unit_price = ROUND(unit_price, 2), st_sales_price = ROUND(st_sales_price, 2) WHERE invoice_id = @nummer", New With {.nummer = nummer}, tx)
        End If

        ' Totals are computed last, after lines, cancellation and rounding, so they reflect the
        ' final prices.
        Await TotalenAsync(conn, tx, nummer, afronden)

        Return New DocumentResultaat With {.Nummer = nummer}
    End Function

End Class
End Namespace
