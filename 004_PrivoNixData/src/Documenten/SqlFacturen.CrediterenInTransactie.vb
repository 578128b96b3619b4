' Creates a credit note (invoice type 2) from an existing invoice (type 1), crediting all of its
' still-open lines or a chosen subset. Every statement runs on the caller's connection and
' transaction, so the caller decides whether to commit or roll back. The steps run in order. The
' invoice header is locked and the open lines are checked, and both failure results return before
' anything is written. A number is then taken, and the header columns are copied and reset. Linked
' texts and the structured reference are renewed. The selected lines are copied and the originals
' marked as credited, and finally the totals are recalculated and stored.
Imports System.Runtime.CompilerServices
Imports PrivoNix.Documenten
Imports PrivoNix.Contract
Imports PrivoNix.Lijsten
Imports Dapper

Namespace Documenten
    Partial Public Class SqlFacturen
        Implements IFacturen, IWeergavebron

        Private Async Function CrediterenInTransactieAsync(conn As Microsoft.Data.SqlClient.SqlConnection, tx As Microsoft.Data.SqlClient.SqlTransaction, factuur As String, gekozen As List(Of Integer)) As Task(Of DocumentResultaat)
            ' UPDLOCK holds the header row until the transaction ends, so two concurrent credits
            ' of the same invoice run one after the other. ISNULL turns a missing relation or
            ' company into 0.
            Dim kop = Await conn.QuerySingleOrDefaultAsync(Of (Relatie As Integer, Vestiging As Integer, Datum As Date))(
                "SELECT ISNULL(relation_id, 0), ISNULL(invoice_company, 0), CAST([date] AS date) FROM TALTENIX.invoice WITH (UPDLOCK) WHERE id = @factuur AND type = 1",
                New With {.factuur = factuur},
                tx)

            ' When no row matches, QuerySingleOrDefault yields the default tuple, whose Datum is
            ' the empty Date value.
            If kop.Datum = Nothing Then
                Return New DocumentResultaat With {.Fout = $"Factuur {factuur} bestaat niet."}
            End If

            ' Lines already carrying transfer_type 21 have been credited before and are left out.
            Dim openLijnen = (Await conn.QueryAsync(Of Integer)(
                "SELECT seq_nr FROM TALTENIX.invoice_line WHERE invoice_id = @factuur AND type = 1 AND ISNULL(transfer_type, 0) <> 21 ORDER BY seq_nr",
                New With {.factuur = factuur},
                tx)).ToList
            ' Nothing means all open lines. Chosen numbers that are not open are silently dropped:
            ' open {1,2,4} with chosen {2,3} leaves {2}.
            If gekozen IsNot Nothing Then
                openLijnen = openLijnen.Where(Function(x) gekozen.Contains(x)).ToList
            End If
            ' This also covers a selection that matches no open line.
            If openLijnen.Count = 0 Then
                Return New DocumentResultaat With {.Fout = "Alle lijnen van deze factuur zijn al gecrediteerd."}
            End If

            Dim gebruiker = _db.Gebruiker

            Dim nummer = Await VolgendNummerAsync(conn, tx, FactuurSoort.Creditnota, kop.Vestiging)

            Dim instellingen = Await conn.QuerySingleAsync(Of (BankrekeningOpFactuur As Boolean, StatusKopieren As Boolean, AfrondenOpTweeDecimalen As Boolean, AfrondenOpTweeDecimalenVanaf As Date?))(
                "SELECT TOP (1) CAST(ISNULL(fl_invoice_transferinvoiceid, 0) AS bit), CAST(ISNULL(fl_invoice_copystate, 0) AS bit),
                        CAST(ISNULL(fl_invoice_roundTo2Decimals, 0) AS bit), dt_invoice_roundTo2Decimals FROM TALTENIX.[system]",
                Nothing,
                tx)

            ' The excluded columns are the ones the INSERT sets explicitly or that later steps
            ' recompute.
            Dim velden = Await GedeeldeKolommenAsync(conn, tx, "invoice", "invoice", New String() {"id", "type", "OGM", "ts_crea", "user_crea", "ts_modif", "user_modif", "peppol_invoice_id", "peppol_status"})

            Await conn.ExecuteAsync(
                $"
INSERT INTO TALTENIX.invoice (id, type, ts_crea, user_crea, ts_modif, user_modif, {String.Join(", ", velden.Select(Function(v) $"[{v}]"))})
SELECT @nummer, 2, GETDATE(), @gebruiker, GETDATE(), @gebruiker, {String.Join(", ", velden.Select(Function(v) $"f.[{v}]"))}
FROM TALTENIX.invoice AS f WHERE f.id = @factuur AND f.type = 1",
                New With {.nummer = nummer, .factuur = factuur, .gebruiker = gebruiker},
                tx)

            Dim betalingstermijn = Await conn.ExecuteScalarAsync(Of Integer)(
                "SELECT ISNULL(payment_term, 0) FROM TALTENIX.relation WHERE id = @Relatie",
                New With {.relatie = kop.Relatie},
                tx)

            Dim vandaag = Date.Today
            ' With BankrekeningOpFactuur on, referentie stays Nothing. The SQL then appends the
            ' invoice id to the existing ref: ref 'X' and invoice '100' give 'X/100', and an empty
            ' ref gives '100'.
            Dim referentie = If(instellingen.BankrekeningOpFactuur, Nothing, $"Factuur {factuur} ({kop.Datum:d/MM/yyyy})")

            ' The due date uses the relation's payment term when it is positive, otherwise today
            ' plus 30 days. Status is kept only when StatusKopieren is set, and the payment and
            ' sending flags start over.
            Await conn.ExecuteAsync(
                "
UPDATE TALTENIX.invoice SET
    [date] = @vandaag, date_expiration = @verval,
    ref = CASE WHEN @referentie IS NULL THEN LEFT(CASE WHEN ISNULL(ref, N'') <> N'' THEN ref + N'/' + @factuur ELSE @factuur END, 255) ELSE LEFT(@referentie, 255) END,
    status = CASE WHEN @statusKopie = 1 THEN status ELSE 0 END,
    resource_1 = LEFT(@naam, 25), fl_active = 1, fl_paid = 0, total_paid = 0, fl_sent = 0, fl_printed = 0, fl_finished = 0,
    fl_booked_in_cubic = 0, fl_sent_to_peppol = 0, fl_transfered = 0, date_sent = NULL
WHERE id = @nummer AND type = 2",
                New With {.vandaag = vandaag, .verval = If(betalingstermijn > 0, FactuurRegels.Vervaldag(vandaag, betalingstermijn), vandaag.AddDays(30)), .referentie = referentie,
                    .factuur = factuur, .statusKopie = instellingen.StatusKopieren, .naam = GebruikerNaam, .nummer = nummer},
                tx)

            ' The copied header still points at the original's text rows. Each linked text is
            ' therefore saved again with id 0, and the returned id is linked to the credit note.
            For Each koppeling In New String() {"project_address", "memo"}
                Dim tekstId = Await conn.ExecuteScalarAsync(Of Integer?)(
                    $"SELECT {koppeling} FROM TALTENIX.invoice WHERE id = @nummer AND type = 2",
                    New With {.nummer = nummer},
                    tx)
                If tekstId.GetValueOrDefault() > 0 Then
                    Dim waarde = Await Teksten.LeesAsync(conn, tx, tekstId.Value)
                    Dim kopieId = Await Teksten.BewaarAsync(conn, tx, 0, waarde, gebruiker)
                    Await conn.ExecuteAsync(
                        $"UPDATE TALTENIX.invoice SET {koppeling} = @kopie WHERE id = @nummer AND type = 2",
                        New With {.kopie = kopieId, .nummer = nummer},
                        tx)
                End If
            Next

            ' OGM is left out of the column copy and is built here from the company, the new
            ' number and today.
            Await conn.ExecuteAsync(
                "UPDATE TALTENIX.invoice SET OGM = @ogm WHERE id = @nummer AND type = 2",
                New With {.ogm = FactuurRegels.Ogm(kop.Vestiging, nummer, vandaag), .nummer = nummer},
                tx)

            Dim lijnenvelden = Await GedeeldeKolommenAsync(conn, tx, "invoice_line", "invoice_line", New String() {"invoice_id", "type", "seq_nr", "transfer_type", "transfer_id", "ts_crea", "user_crea", "ts_modif", "user_modif"})

            Await conn.ExecuteAsync(
                $"
INSERT INTO TALTENIX.invoice_line (invoice_id, type, seq_nr, transfer_type, transfer_id, ts_crea, user_crea, ts_modif, user_modif, {String.Join(", ", lijnenvelden.Select(Function(v) $"[{v}]"))})
SELECT @nummer, 2, ROW_NUMBER() OVER (ORDER BY l.seq_nr), 0, N'', GETDATE(), @gebruiker, GETDATE(), @gebruiker, {String.Join(", ", lijnenvelden.Select(Function(v) $"l.[{v}]"))}
FROM TALTENIX.invoice_line AS l WHERE l.invoice_id = @factuur AND l.type = 1 AND l.seq_nr IN @lijnen;
UPDATE TALTENIX.invoice_line SET transfer_type = 21, transfer_id = @nummer, ts_modif = GETDATE(), user_modif = @gebruiker
WHERE invoice_id = @factuur AND type = 1 AND seq_nr IN @lijnen;",
                New With {.nummer = nummer, .factuur = factuur, .lijnen = openLijnen, .gebruiker = gebruiker},
                tx)

            ' The stored creation timestamp is read back so the rounding decision follows the
            ' server's date.
            Dim aangemaakt = Await conn.ExecuteScalarAsync(Of Date)(
                "SELECT ts_crea FROM TALTENIX.invoice WHERE id = @nummer AND type = 2",
                New With {.nummer = nummer},
                tx)
            ' Rounding applies when the setting is on and either there is no start date or the
            ' creation date falls on or after it.
            Dim afronden = instellingen.AfrondenOpTweeDecimalen AndAlso (Not instellingen.AfrondenOpTweeDecimalenVanaf.HasValue OrElse aangemaakt.Date >= instellingen.AfrondenOpTweeDecimalenVanaf.Value.Date)
            ' Item1 of the result is stored as the total excluding VAT and Item2 as the total
            ' including it.
            Dim totaal = Await TotalenAsync(conn, tx, nummer, FactuurSoort.Creditnota, afronden)
            Await conn.ExecuteAsync(
                "UPDATE TALTENIX.invoice SET total_price_vat_excl = @Excl, total_price = @Incl WHERE id = @nummer AND type = 2",
                New With {.Excl = totaal.Item1, .Incl = totaal.Item2, .nummer = nummer},
                tx)

            Return New DocumentResultaat With {.Nummer = nummer}
        End Function

    End Class

End Namespace
