' Copies an element's material and equipment parts into a maintenance contract's content, and
' reads and stores the indexation coefficient pair. ElementToevoegenAsync works inside one
' transaction: it reads the element header, the contract's VAT settings and the element's parts.
' It then reads the highest sequence and order numbers under lock and inserts one content row per
' part. The coefficient methods treat maintenance_indexes as a single row, read with TOP 1 and
' written by update-or-insert. SWaardenAsync builds a month-to-S lookup on a connection and
' transaction that the caller passes in.
Imports PrivoNix.Lijsten
Imports PrivoNix.Onderhoud
Imports Dapper
Imports Microsoft.Data.SqlClient

Namespace Onderhoud

    Partial Public Class SqlOnderhoud
        Implements IWeergavebron, IOnderhoud


        ''' <summary>
        ''' Returns the number of content rows inserted, or 0 when the element has no material (type
        ''' 1) or equipment (type 3) parts; an unknown element throws.
        ''' </summary>
        Public Async Function ElementToevoegenAsync(contractId As String, elementId As Integer) As Task(Of Integer) Implements IOnderhoud.ElementToevoegenAsync

            ' Return the number of records created. 

            Using conn = Await _db.OpenAsync(Nothing)

                ' If any step throws, Commit is never reached and disposing the transaction rolls
                ' back every insert made so far.
                Using tx = conn.BeginTransaction()

                    ' Get element data.
                    Dim element = Await conn.QuerySingleOrDefaultAsync(Of (String, String))(
                            "SELECT LTRIM(RTRIM(ISNULL(call_id, N''))), ISNULL(descr_l1, N'') " &
                            "FROM TALTENIX.element WHERE id = @elementId",
                            New With {.elementId = elementId}, tx
                        )

                    ' When no row matches, QuerySingleOrDefaultAsync gives a default tuple with
                    ' Nothing fields; a found element never has a Nothing code because the SELECT
                    ' wraps it in ISNULL.
                    If element.Item1 Is Nothing Then
                        Throw New InvalidOperationException("Dat element bestaat niet.")
                    End If

                    ' QuerySingleAsync throws when the contract id matches no row; a null VAT code
                    ' or type falls back to 5 and 2.
                    Dim contractData = Await conn.QuerySingleAsync(Of (Integer, Integer))(
                        "SELECT ISNULL(vat_code, 5), ISNULL(vat_type, 2) FROM TALTENIX.maintenance WHERE id = @contractId",
                        New With {.contractId = contractId}, tx
                    )

                    ' The type picks the join, so COALESCE takes its values from material for type
                    ' 1 and from equipment for type 3; the last column can only be filled for
                    ' material.
                    Dim data = Await conn.QueryAsync(Of (Integer, Integer, Double, String, String, Double, Double, String))(
                        "
SELECT et.type, et.child_id, ISNULL(et.quantity, 0), LTRIM(RTRIM(ISNULL(COALESCE(m.call_id, q.call_id), N''))), ISNULL(COALESCE(m.descr_l1, q.descr_l1), N''),
       ISNULL(COALESCE(m.costprice, q.costprice), 0), ISNULL(COALESCE(m.sales_price_1, q.sales_price_1), 0), ISNULL(m.incert_call_id, N'')
FROM TALTENIX.element_tree AS et
LEFT JOIN TALTENIX.material AS m ON et.type = 1 AND m.id = et.child_id
LEFT JOIN TALTENIX.equipment AS q ON et.type = 3 AND q.id = et.child_id
WHERE et.element_id = @elementId AND et.type IN (1, 3)",
                        New With {.elementId = elementId}, tx
                    )

                    Dim onderdelen = data.ToList()

                    ' Returning here skips Commit, so nothing is written.
                    If onderdelen.Count = 0 Then Return 0

                    ' UPDLOCK with HOLDLOCK keeps the contract's rows locked until the transaction
                    ' ends, so another transaction taking the same lock waits instead of reading
                    ' the same maximums.
                    Dim nums = Await conn.QuerySingleAsync(Of (Double, Double))(
                        "SELECT ISNULL(MAX(seqnr), 0), ISNULL(MAX(ordernr), 0) FROM TALTENIX.maintenance_content WITH (UPDLOCK, HOLDLOCK) WHERE contract_id = @contractId",
                        New With {.contractId = contractId}, tx
                    )

                    Dim seq As Double = nums.Item1, ordernr As Double = nums.Item2

                    ' Numbering continues after existing content: with maximums seqnr 4 and
                    ' ordernr 7, three parts get seqnr 5, 6, 7 and ordernr 8, 9, 10.
                    For Each item In onderdelen
                        seq += 1
                        ordernr += 1

                        ' Left truncates texts to 50 or 255 characters. Purchase and check dates
                        ' are today, the replace date is GeenDatum, and the frequencies, buffers
                        ' and flags start at 0.
                        Await conn.ExecuteAsync(
                            "
INSERT INTO TALTENIX.maintenance_content (contract_id, element_id, call_id_element, descr_element, child_id, type, call_id_child, descr_child, seqnr, ordernr,
    quantity, costprice, salesprice, vat_code, vat_type, date_purchase, date_check, replace_date, replace_frequency, replace_buffer, guarantee, identification,
    workdoc, fl_component, printoncustfiche, printonuniformaty, printonworkdoc1, printonworkdoc2, printonworkdoc3, printonworkdoc4, user_crea, ts_crea, user_modif, ts_modif)
VALUES (@contractId, @elementId, @ECode, @EOmschrijving, @Id, @Type, @Code, @Omschrijving, @s, @o, @Aantal, @Kost, @Verkoop, @BtwCode, @BtwType,
    @Vandaag, @Vandaag, @Geen, 0, 0, 0, @Erkenning, 0, 0, 0, 0, 0, 0, 0, 0, @Wie, @Nu, @Wie, @Nu)",
                            New With {
                                .contractId = contractId,
                                .elementId = elementId,
                                .ECode = Left(element.Item1, 50),
                                .EOmschrijving = Left(element.Item2, 255),
                                .Id = item.Item2,
                                .Type = item.Item1,
                                .Code = Left(item.Item4, 50),
                                .Omschrijving = Left(item.Item5, 255),
                                .s = seq,
                                .o = ordernr,
                                .Aantal = item.Item3,
                                .Kost = item.Item6,
                                .Verkoop = item.Item7,
                                .BtwCode = CShort(contractData.Item1),
                                .BtwType = CShort(contractData.Item2),
                                .Vandaag = Date.Today,
                                .Geen = GeenDatum,
                                .Erkenning = Left(item.Item8, 50),
                                .Wie = Wie,
                                .Nu = Date.Now
                            }, tx
                        )
                    Next

                    ' Reached only after every insert has succeeded.
                    tx.Commit()

                    Return onderdelen.Count

                End Using

            End Using

        End Function

        ''' <summary>
        ''' Returns (0, 0) for an empty table because QueryFirstOrDefaultAsync then gives the
        ''' default tuple; with several rows, TOP 1 without ORDER BY returns any one of them.
        ''' </summary>
        Public Async Function CoefficientenAsync() As Task(Of (Double, Double)) Implements IOnderhoud.CoefficientenAsync

            Using conn = Await _db.OpenAsync(Nothing)

                Return Await conn.QueryFirstOrDefaultAsync(Of (Double, Double))(
                    "SELECT TOP 1 ISNULL(a, 0), ISNULL(b, 0) FROM TALTENIX.maintenance_indexes"
                )

            End Using

        End Function

        ''' <summary>
        ''' Updates every existing row if the table has any, otherwise inserts one; the modification
        ''' stamp is set in both cases.
        ''' </summary>
        Public Async Function BewaarCoefficientenAsync(a As Double, b As Double) As Task Implements IOnderhoud.BewaarCoefficientenAsync

            Using conn = Await _db.OpenAsync(Nothing)

                Await conn.ExecuteAsync(
                    "
IF EXISTS (SELECT 1 FROM TALTENIX.maintenance_indexes)
    UPDATE TALTENIX.maintenance_indexes SET a = @a, b = @b, ts_modif = GETDATE(), user_modif = @wie
ELSE
    INSERT INTO TALTENIX.maintenance_indexes (a, b, ts_crea, user_crea, ts_modif, user_modif) VALUES (@a, @b, GETDATE(), @wie, GETDATE(), @wie)",
                    New With {.a = a, .b = b, .wie = Wie}
                )

            End Using

        End Function


        ''' <summary>
        ''' Uses the caller's connection and transaction, so it neither opens nor commits anything
        ''' itself.
        ''' </summary>
        Private Shared Async Function SWaardenAsync(conn As SqlConnection, tx As SqlTransaction) As Task(Of Dictionary(Of Date, Double))

            ' Rows whose S is null or zero are left out of the lookup.
            Dim data = Await conn.QueryAsync(Of (Integer, Integer, Double))(
                "SELECT [Year], [month], S FROM TALTENIX.revision_values WHERE ISNULL(S, 0) <> 0",
                Nothing, tx
            )

            ' Each key is the first day of its year and month. Two rows for the same month make
            ' ToDictionary throw, and an out-of-range month such as 13 makes New Date throw.
            Return data.ToDictionary(Function(x) New Date(x.Item1, x.Item2, 1), Function(x) x.Item3)

        End Function

    End Class

End Namespace
