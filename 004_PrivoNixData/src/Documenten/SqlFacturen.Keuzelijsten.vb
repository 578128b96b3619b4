' Loads the pick lists for invoice screens in one batched query and records a payment on an
' invoice inside a single transaction. Adding a payment checks the invoice exists, inserts the
' payment row, updates the invoice's paid figures, and then may write a matching cash book row.
' Nothing is saved unless every step reaches the commit.
Imports PrivoNix.Documenten
Imports PrivoNix.Lijsten
Imports PrivoNix.Relaties
Imports Dapper
Imports Microsoft.Data.SqlClient

Namespace Documenten
Partial Public Class SqlFacturen
    Implements IFacturen, IWeergavebron

    Public Async Function KeuzelijstenAsync() As Task(Of FactuurKeuzelijsten) Implements IFacturen.KeuzelijstenAsync
        ' The five result sets come back in this order, and the ReadAsync calls below must read
        ' them in the same order and with matching types.
        Dim sql As String = $"
SELECT value AS Waarde, descr_l1 AS Tekst FROM {_db.Sys}code WHERE code = 54 AND ISNULL(descr_l1, N'') <> N'' ORDER BY value;
SELECT id AS Code, ISNULL(percentage, 0) AS Percentage FROM {_db.Sys}vat_code ORDER BY id;
SELECT value AS Waarde, LTRIM(RTRIM(descr_l1)) AS Tekst FROM {_db.Sys}code WHERE code = 23 AND ISNULL(descr_l1, N'') <> N'' ORDER BY value;
SELECT value AS Waarde, LTRIM(RTRIM(descr_l1)) AS Tekst FROM {_db.Sys}code WHERE code = 61 ORDER BY value;
SELECT value AS Waarde, LTRIM(RTRIM(descr_l1)) AS Tekst FROM {_db.Sys}code WHERE code = 81 AND ISNULL(descr_l1, N'') <> N'' ORDER BY value;"
        Using db = Await _db.OpenAsync(Nothing)
            Using lezer = Await db.QueryMultipleAsync(sql)
                Dim l As New FactuurKeuzelijsten
                l.Statussen = (Await lezer.ReadAsync(Of Keuze)).ToList
                l.BtwCodes = (Await lezer.ReadAsync(Of BtwCode)).ToList
                l.Betalingstermijnen = (Await lezer.ReadAsync(Of Keuze)).ToList
                l.Facturatiebedrijven = (Await lezer.ReadAsync(Of Keuze)).ToList
                l.Betaalwijzen = (Await lezer.ReadAsync(Of Keuze)).ToList

                ' Facturatiebedrijf alleen tonen bij meerdere bedrijven
                If l.Facturatiebedrijven.Count <= 1 Then l.Facturatiebedrijven.Clear()

                Return l
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Voegt een betaalregel toe aan een factuur, boekt de betaling af en, behalve bij wijze 7, indien actief ook in het kasboek.
    ''' </summary>
    Public Async Function BetalingToevoegenAsync(nummer As String, soort As FactuurSoort, b As Betaling) As Task(Of DocumentResultaat) Implements IFacturen.BetalingToevoegenAsync
        ' A zero amount is rejected before any connection is opened. Negative amounts pass through
        ' and are booked as money going out.
        If b.Bedrag = 0 Then Return New DocumentResultaat With {.Nummer = nummer, .Fout = "Geef een bedrag."}

        Using db = Await _db.OpenAsync(Nothing)
            Using tx = db.BeginTransaction
                Dim s As Integer = CInt(soort)

                ' The existence check runs inside the transaction. The early return disposes the
                ' transaction without committing it, so nothing is written.
                If Await db.ExecuteScalarAsync(Of Integer)("SELECT COUNT(*) FROM TALTENIX.invoice WHERE id = @nummer AND type = @s", New With {.nummer = nummer, .s = s}, tx) = 0 Then
                    Return New DocumentResultaat With {.Nummer = nummer, .Fout = "Deze factuur bestaat niet (meer)."}
                End If

                ' The sequence number is scoped to this invoice, type and document 0, the same key
                ' the insert below uses.
                Dim volgnr As Integer = Await Nummering.MaxPlusEenAsync(db, tx, "TALTENIX.invoice_payment", "seq_nr", 1, "invoice_id = @nummer AND type = @s AND document = 0", New With {.nummer = nummer, .s = s})

                Await db.ExecuteAsync("
INSERT INTO TALTENIX.invoice_payment (invoice_id, type, document, seq_nr, amount, [date], remark, paymenttype, ts_crea, user_crea, ts_modif, user_modif)
VALUES (@nummer, @s, 0, @seq, @Bedrag, @datum, @Opmerking, @Wijze, GETDATE(), @gebruiker, GETDATE(), @gebruiker)",
                    New With {.nummer = nummer, .s = s, .seq = volgnr, .Bedrag = b.Bedrag, .datum = b.Datum.Date, .Opmerking = Relaties.RelatieHulp.Kort(If(b.Opmerking, ""), 50), .Wijze = b.Wijze, .gebruiker = _db.Gebruiker},
                    tx)

                ' This runs after the insert so the new payment row is already in the table when
                ' the paid figures are updated.
                Await BetaaldBijwerkenAsync(db, tx, nummer, s)

                If b.Wijze <> 7 AndAlso Await SqlKasboek.IsActiefAsync(db, tx, _db.Sys) Then
                    ' ISNULL supplies 0 and an empty name, so the tuple never receives nulls.
                    Dim relatie = Await db.QuerySingleAsync(Of (RelatieId As Integer, Naam As String))("SELECT ISNULL(relation_id, 0), ISNULL(name, N'') FROM TALTENIX.invoice WHERE id = @nummer AND type = @s", New With {.nummer = nummer, .s = s}, tx)
                    Dim kas As New Kasboekrij With {.Datum = Date.Now, .Document = If(s = 2, 28, 0), .Nummer = nummer, .Soort = s, .Volgnr = volgnr, .RelatieId = relatie.RelatieId, .Naam = relatie.Naam, .Wijze = b.Wijze, .Opmerking = If(b.Opmerking, "")}
                    ' Type 2 and negative amounts are booked only as outgoing. For example, an
                    ' amount of -20 gives Uit 20 and no In.
                    If s = 2 OrElse b.Bedrag < 0 Then
                        kas.Uit = Math.Abs(b.Bedrag)
                    Else
                        ' For payment method 1, an overpayment books the full amount received and
                        ' the change as outgoing. For example, Bedrag 45 and Ontvangen 50 give In
                        ' 50 and Uit 5. Otherwise In equals Bedrag and Uit is 0.
                        Dim ontvangst = If(b.Wijze = 1 AndAlso b.Ontvangen > b.Bedrag, b.Ontvangen, b.Bedrag)
                        kas.In = ontvangst
                        kas.Uit = ontvangst - b.Bedrag
                    End If
                    Await SqlKasboek.SchrijfAsync(db, tx, kas, _db.Gebruiker, Nothing)
                End If

                ' The invoice payment, the paid update and the cash book row are committed
                ' together.
                tx.Commit()
            End Using
        End Using

        Return New DocumentResultaat With {.Nummer = nummer}
    End Function

End Class
End Namespace
