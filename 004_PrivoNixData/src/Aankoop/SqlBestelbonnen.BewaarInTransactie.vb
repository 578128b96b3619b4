' Saves one purchase order (bestelbon) inside a connection and transaction the caller supplies. It
' first reads system settings and checks the required remark, the project and approval rights. An
' empty number then builds a new order header from the supplier's current data, with a freshly
' allocated number. A filled number updates the existing header after lock and concurrency checks.
' Lines and budget are handled next, and finally the stored total and transfer flag are
' recomputed. Failures come back as the second tuple element instead of being thrown, so the
' caller must check it.
Imports System.Data.Common
Imports Dapper
Imports PrivoNix.Aankoop
Imports PrivoNix.Documenten
Imports PrivoNix.Data.Relaties

Namespace Aankoop

  Partial Public Class SqlBestelbonnen
    Implements IBestelbonnen, IPrijsaanvragen, PrivoNix.Lijsten.IWeergavebron

#Region "Bewaar"

    ''' <summary>
    ''' Returns the order number and an error text that is empty on success; on early failures
    ''' before allocation the number is still the incoming value, which is empty for a new bon.
    ''' </summary>
    Private Async Function BewaarInTransactieAsync(conn As Microsoft.Data.SqlClient.SqlConnection, tx As Microsoft.Data.SqlClient.SqlTransaction, b As Bestelbon) As Threading.Tasks.Task(Of (String, String))

      Dim nr As String = b.Nummer

      ' Reads both settings in one round trip; a missing system row yields False and an empty
      ' licence name, and the licence name is only used in the final total update.
      Dim instellingen As (Boolean, String) = Await conn.QueryFirstAsync(Of (Boolean, String))(
        $"SELECT CAST(ISNULL((SELECT TOP (1) fl_order_remarkrequired FROM TALTENIX.[system]), 0) AS bit), ISNULL((SELECT TOP (1) license_name FROM {_db.Sys}[system]), N'')", Nothing, tx)

      ' A remark that is Nothing or only whitespace counts as empty.
      If instellingen.Item1 AndAlso If(b.Opmerking1, "").Trim() = "" Then
        Return (nr, "Opmerking 1 is verplicht (instelling in TALTENIX).")
      End If
      Dim project As String = If(b.ProjectId, "").Trim()
      Dim projectNaam As String = ""
      If project <> "" Then
        ' ISNULL only covers a null description; when no project row matches, ExecuteScalarAsync
        ' returns Nothing, which is what the next line tests.
        projectNaam = Await conn.ExecuteScalarAsync(Of String)("SELECT ISNULL(descr, N'') FROM TALTENIX.project WHERE id = @projectId", New With {.projectId = project}, tx)
        If projectNaam Is Nothing Then Return (nr, $"Project {project} bestaat niet.")
      End If

      ' A missing date becomes today and the time part is dropped; a missing delivery date stays
      ' Nothing and is stored as NULL.
      Dim datum = If(b.Datum, Date.Today).Date
      Dim leverDatum = b.Leverdatum?.Date
      ' These parameters are shared by both the INSERT and the UPDATE; each branch adds its own
      ' extra values below.
      Dim p As New DynamicParameters(New With {
        .datum = datum,
        .leverdatum = leverDatum,
        .ref = RelatieHulp.Kort(b.Referentie, 255),
        .remark1 = RelatieHulp.Kort(b.Opmerking1, 100),
        .remark2 = RelatieHulp.Kort(b.Opmerking2, 100),
        .status = b.StatusCode,
        .project = project,
        .projectNaam = RelatieHulp.Kort(projectNaam, 100),
        .contact = RelatieHulp.Kort(b.Contactpersoon, 35),
        .approved = b.Goedgekeurd,
        .wie = Me.Login
      })
      Dim r As BestelRechten = Await Me.RechtenAsync(conn, tx)
      Dim budgetPrijs As Double = 0.0

      ' For new bons approval is refused outright without the right; for existing bons the check
      ' further down fires only when the approval flag actually changes.
      If b.Goedgekeurd AndAlso Not r.MagGoedkeuren AndAlso nr = "" Then Return (nr, "Je mag in TALTENIX geen bestelbonnen goedkeuren.")

      ' An empty number means the bon has not been stored yet.
      If nr = "" Then

        ' leverancier: bestaat ze (nog)? Zo ja, haar adres en betaalgegevens
        Dim leverancier As LeverancierRij = Await conn.QueryFirstOrDefaultAsync(Of LeverancierRij)(
          $"
SELECT ISNULL(r.name, N'') AS Naam, ISNULL(r.title, N'') AS Titel, ISNULL(r.street, N'') AS Straat, ISNULL(r.zipcode, N'') AS Postcode,
       ISNULL(r.zipcode_extension, N'') AS PostcodeExtra, ISNULL(r.city, N'') AS Gemeente, ISNULL(r.country, 0) AS Land, ISNULL(lc.descr_l1, N'') AS Landcode,
       ISNULL(r.currency, 0) AS Munt, ISNULL(r.vat, N'') AS Btw, ISNULL(r.vat_type, 0) AS BtwType, ISNULL(r.vat_code_supplier, 0) AS BtwCode,
       ISNULL(r.tel1, N'') AS Tel, ISNULL(r.fax, N'') AS Fax, ISNULL(r.payment_term_supplier, 0) AS Termijn, ISNULL(LTRIM(RTRIM(t.descr_l1)), N'') AS TermijnTekst,
       ISNULL(r.account_supplier_6, N'') AS Rekening, ISNULL(r.cash_discount, 0) AS Korting, ISNULL(r.language, 0) AS Taal, ISNULL(r.ref_supp, N'') AS Ref
FROM TALTENIX.relation AS r
LEFT JOIN {_db.Sys}code AS t ON t.code = 23 AND t.value = r.payment_term_supplier
LEFT JOIN {_db.Sys}code AS lc ON lc.code = 9 AND lc.value = ISNULL(NULLIF(r.country, 0), 1)
WHERE r.id = @LeverancierId", New With {.leverancierId = b.LeverancierId}, tx)
        If leverancier Is Nothing Then Return (nr, "Deze leverancier bestaat niet meer.")

        ' System default VAT code, with 0 or NULL mapped to 1; with no system row the Integer
        ' scalar comes back as 0. It is used only when the supplier has no own code.
        Dim vatCode = Await conn.ExecuteScalarAsync(Of Integer)(
          $"SELECT TOP (1) ISNULL(NULLIF(vat_code, 0), 1) FROM {_db.Sys}[system]", Nothing, tx)

        Dim postcode As String = leverancier.Postcode.Trim
        ' A postcode of at least two characters starting with a non-digit gets its extra part
        ' appended, so "AB12" with extra "3CD" gives "AB12 3CD". Anything else is prefixed with
        ' the country code text, which is looked up with country 0 treated as 1.
        If postcode.Length >= 2 AndAlso (Not Char.IsDigit(postcode(0))) Then
          If leverancier.PostcodeExtra.Trim() <> "" Then postcode = $"{postcode} {leverancier.PostcodeExtra.Trim()}"
        Else
          postcode = leverancier.Landcode.Trim() & postcode
        End If

        Dim bonDatum As Date = If(b.Datum, Date.Today).Date
        ' A term of 0 defaults to 4 for the due date. Term 18 means 120 days after the bon date,
        ' moved to the last day of that month. Every other term goes through
        ' FactuurRegels.Vervaldag.
        Dim termijn As Integer = If(leverancier.Termijn > 0, leverancier.Termijn, 4)
        Dim vervaldag As Date = If(termijn = 18, LaatsteDagVanMaand(bonDatum.AddDays(120)),
              FactuurRegels.Vervaldag(bonDatum, termijn))

        ' The text uses the raw term, so a supplier with term 0 gets an empty text even though its
        ' due date used the default of 4.
        Dim betaaltermijn As String = If(leverancier.Termijn = 1, "Tegen remboursement", If(leverancier.Termijn > 0, leverancier.TermijnTekst, ""))

        ' UPDLOCK with HOLDLOCK keeps the MAX(id) range locked until the transaction ends, so two
        ' concurrent saves cannot derive the same next number.
        nr = Documenten.DocumentNummer.Volgende(Await conn.ExecuteScalarAsync(Of String)("SELECT MAX(id) FROM TALTENIX.[order] WITH (UPDLOCK, HOLDLOCK)", Nothing, tx), Date.MinValue)

        ' A zero currency or VAT type falls back to 1. The delivery address is saved with id 0,
        ' and the value returned is stored in project_address.
        p.AddDynamicParams(New With {
          .nummer = nr,
          .verval = vervaldag,
          .relatie = b.LeverancierId,
          .relref = RelatieHulp.Kort(leverancier.Ref, 50),
          .name = RelatieHulp.Kort(leverancier.Naam, 100),
          .title = RelatieHulp.Kort(leverancier.Titel, 20),
          .street = RelatieHulp.Kort(leverancier.Straat, 255),
          .zipcode = RelatieHulp.Kort(postcode, 15),
          .city = RelatieHulp.Kort(leverancier.Gemeente, 35),
          .country = leverancier.Land,
          .currency = If(leverancier.Munt <> 0, leverancier.Munt, 1),
          .vat = RelatieHulp.Kort(leverancier.Btw, 50),
          .tel = RelatieHulp.Kort(leverancier.Tel, 50),
          .fax = RelatieHulp.Kort(leverancier.Fax, 50),
          .vat_type = If(leverancier.BtwType <> 0, leverancier.BtwType, 1),
          .vat_code = If(leverancier.BtwCode <> 0, leverancier.BtwCode, vatCode),
          .language = leverancier.Taal,
          .payment_term = RelatieHulp.Kort(betaaltermijn, 50),
          .account = RelatieHulp.Kort(leverancier.Rekening, 50),
          .payment_discount = leverancier.Korting,
          .resource_1 = RelatieHulp.Kort(If(GebruikerNaam <> "", GebruikerNaam, Me.Wie), 25),
          .adres = Await Teksten.BewaarAsync(conn, tx, 0, Adres(b.Leveradres), Me.Login)
        })

        ' Apart from the bound parameters every column gets a fixed starting value. Creation and
        ' modification stamps both come from the server clock.
        Await conn.ExecuteAsync(
          "
INSERT INTO TALTENIX.[order] (
    id, activity_id, [date], date_expiration, delivery_date, name, title, title_contact, contact_name, country, zipcode, city, street, vat, tel, fax,
    payment_term, account, project_address, project_address_seq_nr, project_id, project_name, customer_id, workdoc_id, currency, vat_code, vat_type,
    dossier_id, fl_paid, fl_sent, fl_finished, fl_locked, fl_active, customer_discount, payment_discount, delay, fl_show_payment_discount, language,
    fl_transfered, advance, book_remark, memo, ref, ref_cust, relation_id, relation_ref, remark1, remark2, fl_statistics, resource_1, resource_2,
    param1, param2, param3, addition_cp, addition_sp, addition_group, status, order_contact, order_type, fl_backorder, project_manager, yard_manager,
    origin, surplus_to_stock, free_total_vat_excl, price_type, attachment1_loc, attachment2_loc, attachment3_loc, attachment4_loc, attachment5_loc,
    delivery_type, fl_partial_delivery, fl_checked_with_order, fl_checked_with_delivery, fl_approved, addition_factor_material, addition_factor_labor,
    addition_factor_equipment, addition_factor_subcontract, maintenance_id, reduction_group, total_paid, total_price,
    ts_crea, user_crea, ts_modif, user_modif)
VALUES (
    @nummer, 0, @datum, @verval, @leverdatum, @name, @title, N'', @contact, @country, @zipcode, @city, @street, @vat, @tel, @fax,
    @payment_term, @account, @adres, 0, @project, @projectNaam, 0, N'', @currency, @vat_code, @vat_type,
    N'', 0, 0, 0, 0, 1, 0, @payment_discount, 0, 0, @language,
    0, 0, N'', 0, @ref, N'', @relatie, @relref, @remark1, @remark2, 1, @resource_1, N'',
    N'', N'', N'', 1, 0, 0, @status, N'', N'', 0, 0, 0,
    N'', 0, 0, 1, N'', N'', N'', N'', N'',
    0, 0, 0, 0, @approved, 0, 0,
    0, 0, N'', 0, 0, 0,
    GETDATE(), @wie, GETDATE(), @wie)", p, tx)

      Else

        ' UPDLOCK holds the row until the transaction ends, so the checks below and the UPDATE
        ' cannot interleave with another save. Item4 is a constant 1 that only reads 0 when no row
        ' is found and the default tuple comes back. Item6 is the line total as it stood before
        ' this save.
        Dim bestaand = Await conn.QueryFirstOrDefaultAsync(Of (Date?, Boolean, Integer, Integer, Boolean, Double))(
          "SELECT ts_modif, CAST(ISNULL(fl_locked, 0) AS bit), ISNULL(project_address, 0), 1, CAST(ISNULL(fl_approved, 0) AS bit),
                            ISNULL((SELECT SUM(ISNULL(l.quantity, 0) * ISNULL(l.costprice, 0)) FROM TALTENIX.order_line AS l WHERE l.invoice_id = [order].id), 0) FROM TALTENIX.[order] WITH (UPDLOCK) WHERE id = @nummer", New With {Key .nummer = nr}, tx)
        If bestaand.Item4 = 0 Then Return (nr, "Deze bestelbon bestaat niet meer.")
        If bestaand.Item2 Then Return (nr, "Deze bestelbon is in TALTENIX geblokkeerd.")
        ' Optimistic concurrency check: the stored ts_modif must equal the value the client
        ' loaded, and two Nothing values count as equal.
        If Not Nullable.Equals(bestaand.Item1, b.GewijzigdOp) Then Return (nr, "Iemand anders wijzigde deze bestelbon intussen. Open hem opnieuw.")
        If b.Goedgekeurd <> bestaand.Item5 AndAlso Not r.MagGoedkeuren Then Return (nr, "Je mag in TALTENIX geen bestelbonnen goedkeuren.")
        ' The old total goes to the budget check; for new bons it stays 0.
        budgetPrijs = bestaand.Item6
        ' Passes the existing project_address id so the address text is saved against it instead
        ' of id 0.
        p.AddDynamicParams(New With {
          .nummer = nr,
          .adres = Await Teksten.BewaarAsync(conn, tx, bestaand.Item3, Adres(b.Leveradres), Me.Login)
        })

        ' Supplier fields are not refreshed on update; only the editable header fields and the
        ' modification stamp change.
        Await conn.ExecuteAsync(
        "
UPDATE TALTENIX.[order] SET [date] = @datum, delivery_date = @leverdatum, ref = @ref, remark1 = @remark1, remark2 = @remark2, status = @status,
       project_id = @project, project_name = @projectNaam, project_address = @adres, contact_name = @contact, fl_approved = @approved, ts_modif = GETDATE(), user_modif = @wie
WHERE id = @nummer", p, tx)

      End If

      ' Lines are saved after the header so the header row exists for them to refer to.
      Dim fout = Await Me.BewaarLijnenAsync(conn, tx, nr, b, project)
      If fout <> "" Then Return (nr, fout)
      Dim budgetFout = Await Me.BudgetAsync(conn, tx, nr, project, budgetPrijs, r)
      If budgetFout <> "" Then Return (nr, budgetFout)

      ' Recomputes the total from all lines. The transfer flag is 0 when no line is transferred,
      ' or when only some lines are, or when any backorder exists. It is 1 when every line is
      ' transferred and there are no backorders; for example 3 of 3 transferred gives 1, and 2 of
      ' 3 gives 0. Under the GVL_TECHNICS licence that last case keeps the current value instead
      ' of setting 1.
      Await conn.ExecuteAsync(
      "
UPDATE o SET total_price = t.Totaal,
       fl_transfered = CASE WHEN t.Doorgeboekt = 0 THEN 0
                            WHEN t.Doorgeboekt = t.Lijnen AND t.Backorders = 0 THEN CASE WHEN @gvl = 1 THEN o.fl_transfered ELSE 1 END
                            ELSE 0 END
FROM TALTENIX.[order] AS o
CROSS APPLY (SELECT COUNT(*) AS Lijnen, ISNULL(SUM(ISNULL(l.quantity, 0) * ISNULL(l.costprice, 0)), 0) AS Totaal,
                    ISNULL(SUM(CASE WHEN ISNULL(l.transfer_type, 0) <> 0 THEN 1 ELSE 0 END), 0) AS Doorgeboekt,
                    ISNULL(SUM(CASE WHEN ISNULL(l.backorder, 0) <> 0 THEN 1 ELSE 0 END), 0) AS Backorders
             FROM TALTENIX.order_line AS l WHERE l.invoice_id = o.id) AS t
WHERE o.id = @nummer", New With {.nummer = nr, .gvl = If(String.Equals(instellingen.Item2, "GVL_TECHNICS", StringComparison.OrdinalIgnoreCase), 1, 0)}, tx)

      ' Empty error text tells the caller the save succeeded.
      Return (nr, "")
    End Function

#End Region

  End Class

End Namespace
