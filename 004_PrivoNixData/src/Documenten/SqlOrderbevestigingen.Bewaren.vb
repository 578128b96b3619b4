' Saves an order confirmation, or a value proposal when _wv is set, together with its lines,
' entirely inside the caller's connection and transaction. It reads the customer, derives VAT and
' payment-term values, and fills one parameter set that both the insert and update paths use. A
' new document gets a checked or freshly generated number and is inserted. An existing one is
' updated only if nobody changed it since it was loaded. Price determination, the lines (unless
' cancelled) and the totals follow in that order. Any Fout in the result leaves the earlier writes
' in the transaction for the caller to handle.
Imports Microsoft.Data.SqlClient
Imports PrivoNix.Documenten
Imports PrivoNix.Lijsten
Imports PrivoNix.Data.Relaties
Imports Dapper

Namespace Documenten

Partial Public Class SqlOrderbevestigingen

    Implements IOrderbevestigingen, IWeergavebron

#Region "Bewaren"
    ''' <summary>
    ''' Bewaart de orderbevestiging en haar lijnen. Geeft het resultaat met het nummer van het bewaarde document terug.
    ''' </summary>
    ''' <param name="o">Het op te slaan document.</param>
    Private Async Function BewaarInTransactieAsync(conn As SqlConnection,
                                                   tx As SqlTransaction,
                                                   o As Orderbevestiging) As Task(Of DocumentResultaat)

        Dim r = Await SqlLeveringsbonnen.LeesRelatieAsync(conn, tx, o.RelatieId)
        ' Nothing has been written yet when the customer is missing, so returning here leaves the
        ' transaction untouched.
        If r Is Nothing Then Return New DocumentResultaat With {.Nummer = o.Nummer, .Fout = "Deze klant bestaat niet meer."}
        ' NULLIF plus ISNULL turn both 0 and NULL into 1, so sysvals never holds 0.
        Dim sysvals = Await conn.QuerySingleAsync(Of (btw As Integer, m As Integer))(
            $"SELECT ISNULL(NULLIF(vat_code, 0), 1), ISNULL(NULLIF(currency, 0), 1) FROM {_db.Sys}[system]", transaction:=tx)

        Dim btwType As Integer = If(r.vat_type <> 0, r.vat_type, 1)
        ' Customer value wins, system value is the fallback: customer vat_code 0 with system
        ' vat_code 6 gives 6, and with both 0 it gives 1.
        Dim btwCode As Integer = If(r.vat_code <> 0, r.vat_code, sysvals.btw)

        ' Looks up the payment-term description in code table 23; an unknown term yields Nothing,
        ' which the next line turns into an empty string.
        Dim descr = Await conn.ExecuteScalarAsync(Of String)($"SELECT descr_l1 FROM {_db.Sys}code WHERE code = 23 AND value = @t", New With {.t = r.payment_term}, transaction:=tx)

        descr = If(descr, "")

        Dim adres = Await SqlLeveringsbonnen.AdrestekstAsync(conn, tx, o, r)
        Dim d = New DynamicParameters()
        d.Add("actief", o.IsActief)
        ' zetActief is 1 only when "actief" is among the changed checkboxes, so the update's CASE
        ' overwrites fl_active only on an explicit user change.
        d.Add("zetActief", If(o.GewijzigdeVinkjes?.Contains("actief"), 1, 0))
        d.AddDynamicParams(New With {.datum = o.Datum.Date, .lever = o.Leverdatum, .geldig = o.Datum.Date.AddDays(GeldigDagen), .relatie = o.RelatieId,
                                         .relref = r.ref.Kort(50), .name = r.name.Kort(100), .title = r.title.Kort(20), .street = r.street.Kort(255), .zipcode = r.zipcode.Kort(15), .city = r.city.Kort(35), .country = r.country, .currency = r.currency,
                                         .vat = r.vat.Kort(20), .tel = r.tel1.Kort(20), .fax = r.fax.Kort(20), .vat_type = btwType, .vat_code = btwCode,
                                         .language = Documenttaal.Kies(o.Taal, r.language), .taal = o.Taal, .payment_term = descr.Kort(30), .payment_discount = r.cash_discount,
                                         .resource_1 = If(Me.GebruikerNaam <> "", Me.GebruikerNaam, _db.Gebruiker).Kort(25), .resource_2 = r.resource_2.Kort(25), .price_type = r.price_type,
                                         .seqnr = o.LeveringsadresVolgnr, .contact = o.Contactpersoon.Kort(35), .email = o.Email.Kort(50), .ref_cust = o.ReferentieKlant.Kort(255), .ref = o.Referentie.Kort(255), .remark1 = o.Opmerking1.Kort(100), .remark2 = o.Opmerking2.Kort(100), .state = o.Status,
                                         .project = o.ProjectId.Kort(15), .projectnaam = o.ProjectNaam.Kort(100), .dossier = o.DossierId.Kort(50), .korting = o.KlantkortingPct,
                                         .fl_finished = o.IsAfgewerkt, .fl_cancelled = o.IsGeannuleerd, .gebruiker = Me.Wie, .vorige = o.GewijzigdOp})

        Dim nummer As String = o.Nummer
        ' An empty number means the document was never stored, so this branch inserts.
        If nummer = "" Then
            If o.GekozenNummer <> "" Then
                '--- In dialoog gekozen nummer. Controleer
                Dim controle = Await Documentnummers.ControleerAsync(_db, conn, tx, If(_wv, Nummerreeks.WaardeVoorstel, Nummerreeks.Orderbevestiging), o.GekozenNummer, 0)
                If controle.Fout <> "" Then Return New DocumentResultaat With {.Nummer = "", .Fout = controle.Fout}
                nummer = controle.Nummer
            Else
                '--- Nieuw nummer
                nummer = Await NieuwNummerAsync(conn, tx)
            End If
            d.Add("nummer", nummer)
            ' Address id 0 is passed because a new header has no address text yet.
            d.Add("adres", Await Teksten.BewaarAsync(conn, tx, 0, adres, Wie))
            d.Add("isOrder", Not _wv)
            d.Add("isWv", _wv)

            Await InsertKopAsync(conn, tx, d)

        Else
            ' Reuses the existing address text id; a missing row gives null, and GetValueOrDefault
            ' turns it into 0.
            Dim adres_id As Integer? = Await conn.ExecuteScalarAsync(Of Integer?)("SELECT project_address FROM TALTENIX.order_customer WHERE id = @nummer", New With {.nummer = nummer}, transaction:=tx)
            d.Add("nummer", nummer)
            d.Add("adres", Await Teksten.BewaarAsync(conn, tx, adres_id.GetValueOrDefault, adres, Wie))
            ' Optimistic check: the row matches only if ts_modif still equals o.GewijzigdOp,
            ' including both being NULL. Cancelling forces fl_active to 0, and un-cancelling
            ' without a checkbox change sets it back to 1. Language only changes for @taal 1 to 4.
            Dim bijgewerkt = Await conn.ExecuteAsync("
UPDATE TALTENIX.order_customer SET
    [date] = @datum, delivery_date = @lever, ref_cust = @ref_cust, ref = @ref, contact_name = @contact, contact_email = @email,
    remark1 = @remark1, remark2 = @remark2, state = @state, project_address = @adres, project_address_seq_nr = @seqnr, project_id = @project, project_name = @projectnaam,
    dossier_id = @dossier, fl_finished = @fl_finished, fl_cancelled = @fl_cancelled, fl_active = CASE WHEN @fl_cancelled = 1 THEN 0 WHEN @zetActief = 1 THEN @actief WHEN ISNULL(fl_cancelled, 0) = 1 THEN 1 ELSE ISNULL(fl_active, 1) END,
    language = CASE WHEN @taal BETWEEN 1 AND 4 THEN @taal ELSE language END,
    ts_modif = GETDATE(), user_modif = @gebruiker
WHERE id = @nummer AND (ts_modif = @vorige OR (ts_modif IS NULL AND @vorige IS NULL))", d, transaction:=tx)

            If bijgewerkt <> 1 Then
                Dim controle = Await conn.QueryFirstOrDefaultAsync(Of (gebruiker As String, gewijzigd As DateTime?))(
                "SELECT ISNULL(user_modif, N''), ts_modif FROM TALTENIX.order_customer WHERE id = @nummer", New With {.nummer = nummer}, transaction:=tx)
                ' Because of the ISNULL in the query, gebruiker is Nothing only when no row came
                ' back, which means the document was deleted rather than changed.
                Return New DocumentResultaat With {.Nummer = nummer, .Fout = If(controle.gebruiker Is Nothing, "Deze orderbevestiging bestaat niet meer.", $"Deze orderbevestiging werd intussen gewijzigd door {controle.gebruiker} om {controle.gewijzigd:dd/MM/yyyy HH:mm}. Open ze opnieuw.")}
            End If

        End If

        ' Runs for both inserted and updated headers, keyed by the final number.
        Await Prijsbepalingen.BewaarAsync(conn, tx, "order_customer", "id = @nummer", New With {.nummer = nummer}, o.Prijsbepaling)

        '--- Artikelen (details)
        If Not o.IsGeannuleerd Then
            ' Cancelled documents keep their stored lines unchanged.
            Dim errorText = Await BewaarLijnenAsync(conn, tx, nummer, o.Lijnen, btwType, btwCode, o.Leverdatum, Nothing)
            If errorText <> "" Then Return New DocumentResultaat With {.Nummer = o.Nummer, .Fout = errorText}
        End If         '--- o.IsGeannuleerd

        ' Totals are recalculated only after the lines are saved, so they reflect the new lines.
        Await TotaalAsync(conn, tx, nummer)

        Return New DocumentResultaat With {.Nummer = nummer}

    End Function

#End Region


End Class

End Namespace
