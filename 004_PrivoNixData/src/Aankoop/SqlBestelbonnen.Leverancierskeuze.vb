' Supplier choice for purchase orders and a list view of orders, as part of the SqlBestelbonnen
' class. Each method opens its own connection through _db.OpenAsync and closes it when done. The
' two supplier queries only count relations flagged as supplier and not archived. BestelBijAsync
' moves an order to another supplier inside one transaction and reports the outcome as a string,
' empty on success. WeergaveAsync hands the order query pieces to the shared SqlWeergave loader.
Imports PrivoNix.Aankoop
Imports PrivoNix.Lijsten
Imports PrivoNix.Relaties
Imports Dapper
Imports Microsoft.Data.SqlClient

Namespace Aankoop

    Partial Public Class SqlBestelbonnen
        Implements IBestelbonnen, IPrijsaanvragen, IWeergavebron

        Public Async Function LeveranciersVanGroepAsync(groepId As Integer) As Task(Of List(Of Integer)) Implements IPrijsaanvragen.LeveranciersVanGroepAsync

            Using db As SqlConnection = Await _db.OpenAsync
                ' Ids come back sorted by supplier name; a group without active suppliers yields
                ' an empty list.
                Return (Await db.QueryAsync(Of Integer)("
SELECT r.id FROM TALTENIX.relation AS r JOIN TALTENIX.relation_group AS g ON g.relation_id = r.id
WHERE g.group_id = @groepId AND ISNULL(r.tp_supplier, 0) <> 0 AND ISNULL(r.archive, 0) = 0 ORDER BY r.name", New With {.groepId = groepId})).ToList
            End Using

        End Function

        Public Async Function GroepenAsync() As Task(Of List(Of Keuze)) Implements IPrijsaanvragen.GroepenAsync

            Using db As SqlConnection = Await _db.OpenAsync
                ' The inner joins drop groups with no active supplier, and COUNT(*) fills the
                ' label, so a group "Hout" with three suppliers reads "Hout (3)".
                Return (Await db.QueryAsync(Of Keuze)("
SELECT gr.id AS Waarde, ISNULL(gr.descr_l1, N'') + N' (' + CAST(COUNT(*) AS nvarchar(10)) + N')' AS Tekst
FROM TALTENIX.relation_groups AS gr JOIN TALTENIX.relation_group AS g ON g.group_id = gr.id JOIN TALTENIX.relation AS r ON r.id = g.relation_id
WHERE ISNULL(r.tp_supplier, 0) <> 0 AND ISNULL(r.archive, 0) = 0
GROUP BY gr.id, gr.descr_l1 ORDER BY gr.descr_l1")).ToList
            End Using

        End Function

        ''' <summary>
        ''' Zet deze bestelbon over naar een andere leverancier (en contactpersoon), zolang er nog niets op ontvangen is.
        ''' </summary>
        Public Async Function BestelBijAsync(bestelbon As String, leverancierId As Integer, contactVolgnr As Integer) As Task(Of String) Implements IBestelbonnen.BestelBijAsync

            ' If the function returns before Commit, disposing the uncommitted transaction rolls
            ' it back, so an early return leaves the order unchanged.
            Using db As SqlConnection = Await _db.OpenAsync, tx = db.BeginTransaction

                ' UPDLOCK keeps the order row locked until the transaction ends, so no receipt can
                ' be booked between this check and the update. An unknown order id gives the
                ' default tuple (False, 0) and passes the check.
                Dim heeftOntvangst = Await db.QuerySingleOrDefaultAsync(Of (Boolean, Integer))("
SELECT CAST(ISNULL(fl_sent, 0) AS bit), (SELECT COUNT(*) FROM TALTENIX.order_line WHERE invoice_id = o.id AND ISNULL(transfer_type, 0) <> 0)
FROM TALTENIX.[order] AS o WITH (UPDLOCK) WHERE o.id = @bestelbon", New With {.bestelbon = bestelbon}, tx)
                If heeftOntvangst.Item2 > 0 Then Return "Er is al iets ontvangen op deze bestelbon; maak een nieuwe bestelbon voor deze leverancier."

                ' Text columns are cut to fixed widths. A zero or NULL supplier VAT code or
                ' language keeps the order's own value. The contact is joined only for a nonzero
                ' sequence number, so 0 clears the contact name. Contact email falls back to the
                ' supplier email, then to empty.
                Dim n = Await db.ExecuteAsync("
UPDATE o SET relation_id = r.id, relation_ref = LEFT(ISNULL(r.ref_supp, N''), 50), name = LEFT(ISNULL(r.name, N''), 100), title = LEFT(ISNULL(r.title, N''), 20),
    street = LEFT(ISNULL(r.street, N''), 255), zipcode = LEFT(ISNULL(r.zipcode, N''), 15), city = LEFT(ISNULL(r.city, N''), 35), country = r.country,
    currency = r.currency, vat_type = r.vat_type, vat_code = ISNULL(NULLIF(r.vat_code_supplier, 0), o.vat_code), tel = LEFT(r.tel1, 20), fax = LEFT(r.fax, 20), vat = LEFT(r.vat, 20),
    language = ISNULL(NULLIF(r.language, 0), o.language),
    contact_name = LEFT(ISNULL(c.name, N''), 35), contact_email = LEFT(COALESCE(NULLIF(c.email, N''), NULLIF(r.email, N''), N''), 50),
    fl_sent = 0, ts_modif = GETDATE(), user_modif = @wie
FROM TALTENIX.[order] AS o JOIN TALTENIX.relation AS r ON r.id = @leverancierId
LEFT JOIN TALTENIX.relation_contact AS c ON c.relation_id = r.id AND c.seq_nr = @contactVolgnr AND @contactVolgnr <> 0
WHERE o.id = @bestelbon", New With {.bestelbon = bestelbon, .leverancierId = leverancierId, .contactVolgnr = contactVolgnr, .wie = Login}, tx)
                ' Zero rows means the order id or the supplier id matched nothing, since the
                ' supplier join is inner.
                If n = 0 Then Return "Deze bestelbon of leverancier bestaat niet meer."

                tx.Commit()

            End Using

            Return ""

        End Function

#Region "Weergave"

        Public Async Function WeergaveAsync(kolommen As IList(Of String), vanaf As DateTime?, maximum As Integer, Optional annuleer As Threading.CancellationToken = Nothing) As Task(Of WeergaveData) Implements IWeergavebron.WeergaveAsync

            Using db As SqlConnection = Await _db.OpenAsync(annuleer)
                ' The customer join applies only when customer_id is above 0. Rows are keyed on
                ' o.id and dated by o.[date], newest first, with o.id breaking ties on the same
                ' date.
                Return Await Data.Lijsten.SqlWeergave.LaadAsync(db, WeergaveCatalogus, kolommen, "o.id", $"FROM TALTENIX.[order] AS o LEFT JOIN TALTENIX.relation AS k ON k.id = o.customer_id AND o.customer_id > 0 LEFT JOIN {_db.Sys}code AS c22 ON c22.code = 22 AND c22.value = o.status",
                                                          "", "o.[date]", "o.[date] DESC, o.id DESC", vanaf, maximum, annuleer)
            End Using

        End Function

#End Region


    End Class

End Namespace
