' Saves invoice changes to the TALTENIX tables inside a single SQL transaction. Removing a payment
' deletes its invoice_payment row, refreshes the paid state and books a reversing cashbook entry.
' Saving lines reconciles the stored invoice_line rows with the lines of a Factuur.
' BewaarLijnenAsync works on the connection and transaction its caller passes in, and reports
' failure by returning a non-empty message instead of throwing.
Imports Dapper
Imports Microsoft.Data.SqlClient

Imports PrivoNix.Contract
Imports PrivoNix.Data.Relaties
Imports PrivoNix.Documenten
Imports PrivoNix.Lijsten
Imports PrivoNix.Relaties


Namespace Documenten

Partial Public Class SqlFacturen
    Implements IFacturen, IWeergavebron

    Public Async Function BetalingVerwijderenAsync(nummer As String, soort As FactuurSoort, volgnr As Integer) As Task(Of DocumentResultaat) Implements IFacturen.BetalingVerwijderenAsync
        ' If anything throws before Commit, disposing the uncommitted transaction rolls back the
        ' delete and the cashbook write together.
        Using conn = Await _db.OpenAsync,
              tx = conn.BeginTransaction

            Dim s As Integer = soort

            Await conn.ExecuteAsync(
                "DELETE FROM TALTENIX.invoice_payment WHERE invoice_id = @nummer AND type = @s AND document = 0 AND seq_nr = @volgnr",
                New With {.nummer = nummer, .s = s, .volgnr = volgnr}, tx)
            ' This runs after the delete and inside the same transaction, so the removed payment
            ' is already gone when the paid state is recalculated.
            Await BetaaldBijwerkenAsync(conn, tx, nummer, s)

            ' Only the newest matching cashbook row (highest id) is used; document 0 and 28 both
            ' qualify, matching the two document values written below.
            Dim bestaande = Await conn.QueryFirstOrDefaultAsync(Of Kasboekrij)(
                "
SELECT TOP (1) id AS Id, ISNULL(relation_id, 0) AS RelatieId, ISNULL(name, N'') AS Naam, ISNULL(paymenttype, 0) AS Wijze, ISNULL(amount_in, 0) AS [In], ISNULL(amount_out, 0) AS Uit
FROM TALTENIX.cashbook WHERE invoice_id = @nummer AND type = @s AND seq_nr = @volgnr AND document IN (0, 28) ORDER BY id DESC",
                New With {.nummer = nummer, .s = s, .volgnr = volgnr}, tx)
            ' Without an earlier cashbook row nothing is booked. Otherwise a counter row negates
            ' its amounts, e.g. In 120 becomes -120, so the cashbook nets to zero for this payment
            ' while keeping both entries.
            If bestaande IsNot Nothing Then
                Await SqlKasboek.SchrijfAsync(conn, tx,
                    New Kasboekrij With {
                        .Datum = Date.Now, .Document = If(s = FactuurSoort.Creditnota, 28, 0), .Nummer = nummer, .Soort = s,
                        .Volgnr = volgnr, .RelatieId = bestaande.RelatieId, .Naam = bestaande.Naam, .Wijze = bestaande.Wijze,
                        .In = -bestaande.In, .Uit = -bestaande.Uit, .Opmerking = "Betaling verwijderd"
                    }, _db.Gebruiker)
            End If

            tx.Commit()
        End Using

        Return New DocumentResultaat With {
            .Nummer = nummer
        }
    End Function

    ''' <summary>
    ''' Returns an empty string on success, or a message for the user. Deletes already run in tx
    ''' before a message is returned are left to the caller's transaction.
    ''' </summary>
    Private Async Function BewaarLijnenAsync(
            conn As SqlConnection, tx As SqlTransaction, nummer As String, soort As Integer, f As Factuur, vatType As Integer, vatCode As Integer) As Task(Of String)

        ' Bestaande lijnen afstemmen
        Dim bestaand = (Await conn.QueryAsync(Of BestaandeLijn)(
            "SELECT seq_nr, ISNULL(transfer_type, 0) AS transfer_type FROM TALTENIX.invoice_line WHERE invoice_id = @nummer AND type = @soort",
            New With {.nummer = nummer, .soort = soort}, tx)).ToDictionary(Function(l) l.seq_nr)

        ' Lines with Volgnr 0 are new and never match a stored row, so they are excluded from the
        ' set of rows to keep.
        Dim wens = New HashSet(Of Integer)(f.Lijnen.
            Where(Function(l) l.Volgnr <> 0).
            Select(Function(l) l.Volgnr))

        ' Example: stored seq 1, 2 and 3 with wanted Volgnr 1, 3 and 0 deletes seq 2 only, unless
        ' seq 2 has a transfer_type.
        For Each l In bestaand.Values.Where(Function(b) Not wens.Contains(b.seq_nr))
            If l.transfer_type <> 0 Then Return $"Lijn {l.seq_nr} komt van een leveringsbon; verwijder ze in TALTENIX."
            Await conn.ExecuteAsync("DELETE FROM TALTENIX.invoice_line WHERE invoice_id = @nummer AND type = @soort AND seq_nr = @seq",
                                    New With {.nummer = nummer, .soort = soort, .seq = l.seq_nr}, tx)
        Next

        ' Every removed line that reaches this point had transfer_type 0. For debit bookings,
        ' removing any line also calls RegieVrijgevenAsync.
        If soort = FactuurSoort.Debetboeking AndAlso bestaand.Values.Any(Function(b) Not wens.Contains(b.seq_nr)) Then Await RegieVrijgevenAsync(conn, tx, nummer)

        Dim gedaan As New List(Of Integer)
        For Each l In f.Lijnen
            ' Line-level values fall back to invoice-level ones: a zero BtwCode or BtwType takes
            ' vatCode or vatType, and a zero Standaardprijs takes the unit price.
            Dim p = New DynamicParameters(New With {.nummer = nummer, .soort = soort, .art_id = l.ArtikelId, .art_type = If(l.ArtikelId <> 0, 1, 0),
                                                    .descr = If(l.Omschrijving, ""), .quantity = l.Aantal, .unit = RelatieHulp.Kort(l.Eenheid, 10), .unit_price = l.Eenheidsprijs,
                                                    .pt = l.Prijstype, .rg = l.Kortingsgroep, .red = l.Korting, .st = If(l.Standaardprijs <> 0, l.Standaardprijs, l.Eenheidsprijs),
                                                    .catalog_price = l.Catalogusprijs, .costprice = l.Kostprijs, .vat_code = If(l.BtwCode <> 0, l.BtwCode, vatCode), .vat_type = If(l.BtwType <> 0, l.BtwType, vatType), .gebruiker = _db.Gebruiker})
            ' The SQL below also uses @detail, @account, @fase, @recupel, @auvibel, @bebat, @lot
            ' and @serie, which the anonymous object lacks. They are added to p by this call.
            Lijndetail.Voeg(p, l)
            If l.Volgnr = 0 Then
                Dim seq = Await Nummering.MaxPlusEenAsync(conn, tx, "TALTENIX.invoice_line", "seq_nr", 1, "invoice_id = @nummer AND type = @soort", New With {.nummer = nummer, .soort = soort})
                p.Add("seq", seq)
                gedaan.Add(seq)
                ' The one-row derived table makes exactly one row insert even when art_id is 0 or
                ' unknown; the material columns are then NULL and fall back to their ISNULL
                ' defaults. With @detail = 1, the line's own values override the material's.
                Await conn.ExecuteAsync(
                        "
INSERT INTO TALTENIX.invoice_line (
    invoice_id, type, seq_nr, art_type, art_id, call_id, descr, quantity, unit, vat_code, vat_type, account,
    catalog_price, discount, discount2, unit_price, st_sales_price, costprice, lotnumber, serialnumber,
    project_stage, validation_type, reduction_group, price_type, reduction, invoice_materials, invoice_hours,
    recupel, recupel_excl, auvibel, bebat, transfer_type, transfer_id, ts_crea, user_crea, ts_modif, user_modif)
SELECT
    @nummer, @soort, @seq, @art_type, @art_id, ISNULL(m.call_id, N''), @descr, @quantity, @unit, @vat_code, @vat_type, CASE WHEN @detail = 1 AND @account <> N'' THEN @account ELSE LEFT(ISNULL(m.account_sales, N''), 50) END,
    @catalog_price, ISNULL(m.discount, 0), 0, @unit_price, @st, @costprice, @lot, @serie,
    CASE WHEN @detail = 1 AND @fase <> 0 THEN @fase ELSE ISNULL(m.project_stage, 0) END, 0, @rg, @pt, @red, 0, 0,
    ISNULL(m.recupel, N''), CASE WHEN @detail = 1 THEN @recupel ELSE ISNULL(m.recupel_excl, 0) END, CASE WHEN @detail = 1 THEN @auvibel ELSE ISNULL(m.auvibel, 0) END, CASE WHEN @detail = 1 THEN @bebat ELSE ISNULL(m.bebat, 0) END, 0, N'', GETDATE(), @gebruiker, GETDATE(), @gebruiker
FROM (SELECT 1 AS x) AS een LEFT JOIN TALTENIX.material AS m ON m.id = @art_id AND @art_id <> 0",
                        p, tx)
            Else
                Dim oud As BestaandeLijn = Nothing
                ' A Volgnr not among the stored rows is skipped and is not added to gedaan.
                If bestaand.TryGetValue(l.Volgnr, oud) Then
                    gedaan.Add(l.Volgnr)
                    ' A line from a delivery note stays in gedaan for ordering but is never
                    ' rewritten.
                    If oud.transfer_type <> 0 Then Continue For
                    p.Add("seq", l.Volgnr)
                    ' The article is never changed here. Detail fields are only overwritten when
                    ' @detail is 1 and otherwise keep their stored values.
                    Await conn.ExecuteAsync(
                            "
UPDATE TALTENIX.invoice_line SET descr = @descr, quantity = @quantity, unit = @unit, unit_price = @unit_price, st_sales_price = @st, price_type = @pt, reduction_group = @rg, reduction = @red, vat_code = @vat_code,
    vat_type = @vat_type, account = CASE WHEN @detail = 1 THEN @account ELSE account END, project_stage = CASE WHEN @detail = 1 THEN @fase ELSE project_stage END, recupel_excl = CASE WHEN @detail = 1 THEN @recupel ELSE recupel_excl END, auvibel = CASE WHEN @detail = 1 THEN @auvibel ELSE auvibel END, bebat = CASE WHEN @detail = 1 THEN @bebat ELSE bebat END, lotnumber = CASE WHEN @detail = 1 THEN @lot ELSE lotnumber END, serialnumber = CASE WHEN @detail = 1 THEN @serie ELSE serialnumber END,
    ts_modif = GETDATE(), user_modif = @gebruiker
WHERE invoice_id = @nummer AND type = @soort AND seq_nr = @seq", p, tx)
                End If
            End If
        Next

        ' gedaan holds the kept and new seq numbers in the order of f.Lijnen, e.g. 1, 3 and then
        ' the new number.
        Await Lijnvolgorde.ZetAsync(conn, tx, "TALTENIX.invoice_line", "invoice_id = @nummer AND type = @soort", New With {.nummer = nummer, .soort = soort}, gedaan, Nothing, Lijnvolgorde.Factuur)

        Return ""
    End Function

End Class

End Namespace
