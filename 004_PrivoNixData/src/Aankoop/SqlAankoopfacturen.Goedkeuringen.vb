' Nested helper classes of SqlAankoopfacturen that each make one change to a purchase invoice row,
' using a connection and transaction the caller supplies: the paid flag, the approver name in a
' numbered slot, the approval and remark in a slot, and the payment and accountancy approval flags
' for several invoices. Each updater first reads the current state. It returns a Dutch message
' when the change is refused or impossible, and an empty string on success or when nothing needs
' to change. It then runs the UPDATE and writes a memo or log entry in the same transaction.
' Smaller helpers build column expressions, look up settings values and filter approver names by
' position. None of these methods commits or rolls back, so the caller decides whether the writes
' persist.
Imports PrivoNix.Aankoop
Imports PrivoNix.Lijsten
Imports Dapper
Imports Microsoft.Data.SqlClient

Namespace Aankoop
    Partial Public Class SqlAankoopfacturen
        Implements IAankoopfacturen, IWeergavebron

        Partial Friend Class PaidStatusUpdater

            ''' <summary>
            ''' An empty string comes back both when the stored paid flag already equals IsPaid and
            ''' after a successful write. Only a non-empty result signals a problem, and a vanished
            ''' invoice gives the "no longer exists" message.
            ''' </summary>
            Friend Async Function UpdatePaidStatusAsync(conn As SqlConnection, tx As SqlTransaction) As Task(Of String)
                Dim betaalstand As Aankoopbetalingen.Stand = Await Aankoopbetalingen.LeesAsync(conn, tx, InvoiceId)
                If betaalstand Is Nothing Then
                    Return "Deze aankoopfactuur bestaat niet meer."
                End If
                ' Returning early on an equal value avoids touching ts_modif and user_modif, and
                ' avoids writing a memo for a change that did not happen.
                If betaalstand.FactuurBetaald = IsPaid Then
                    Return ""
                End If

                Await conn.ExecuteAsync("UPDATE TALTENIX.purchase SET fl_paid = @betaald, ts_modif = GETDATE(), user_modif = @login WHERE id = @id",
                                        New With {.betaald = IsPaid,
                                                  .login = Owner.Login,
                                                  .id = InvoiceId},
                                        transaction:=tx)

                ' The memo is written after the UPDATE in the same transaction, so both persist
                ' together once the caller commits. For example, IsPaid True records "Factuur
                ' betaald: Aan".
                Await Aankoopbetalingen.MemoAsync(conn,
                                                  tx,
                                                  InvoiceId,
                                                  String.Format("Factuur betaald: {0}", If(IsPaid, "Aan", "Uit")),
                                                  Owner.Login,
                                                  Owner.MemoNaam)
                Return ""
            End Function

        End Class

        ''' <summary>
        ''' BuildColumnExpression maps a column key to an expression on alias ol. With
        ''' UseAbsoluteQuantities set, the four quantity columns, matched case-insensitively, are
        ''' wrapped in ABS. For example, "Quantity" becomes "ABS(ol.[Quantity])", while "price"
        ''' stays "ol.[price]".
        ''' </summary>
        Private Class ColumnListBuilder
            Public UseAbsoluteQuantities As Boolean
            Public Formatter As Func(Of String, String)

            Friend Function BuildColumnExpression(k As String) As String
                Dim expressie As String
                If UseAbsoluteQuantities AndAlso
                   {"quantity", "quantity_current_delivery", "quantity_delivered", "quantity_last_delivery"}.Contains(k, StringComparer.OrdinalIgnoreCase) Then
                    expressie = String.Format("ABS(ol.[{0}])", k)
                Else
                    expressie = String.Format("ol.[{0}]", k)
                End If
                Return expressie
            End Function

            ''' <summary>
            ''' The leading ", " lets repeated calls be appended after an existing first column to
            ''' form one comma-separated list. Formatter must be assigned before this is called.
            ''' </summary>
            Friend Function BuildColumnList(k As String) As String
                Return ", " & Formatter(k)
            End Function

        End Class

        Private Class SettingsBag
            Public Values As Dictionary(Of String, String)

            ''' <summary>
            ''' A missing key yields Nothing instead of an exception. Values must be assigned before
            ''' the first lookup.
            ''' </summary>
            Friend Function FindValue(k As String) As String
                Dim waarde As String = Nothing
                If Not Values.TryGetValue(k, waarde) Then
                    Return Nothing
                End If
                Return waarde
            End Function

        End Class

        Private Class ApproverNameUpdater
            Public PurchaseId As Integer
            Public ApproverIndex As Integer
            Public ApproverName As String
            Public Owner As SqlAankoopfacturen

            ''' <summary>
            ''' Approver slots are numbered from 1, and ApproverIndex - 1 indexes the Goed and Namen
            ''' arrays read from the row. The checks run in order: missing invoice, locked slot,
            ''' unchanged name, then duplicate name.
            ''' </summary>
            Friend Async Function UpdateApproverNameAsync(conn As SqlConnection, tx As SqlTransaction) As Task(Of String)
                Dim filter As New ApproverIndexFilter()
                Dim huidig As Plaatsen = Await LeesPlaatsenAsync(conn, tx, PurchaseId)
                If huidig Is Nothing Then
                    Return "Deze aankoopfactuur bestaat niet meer."
                End If

                filter.Index = ApproverIndex - 1
                ' A slot whose approval is already ticked cannot be renamed until that approval is
                ' cleared.
                If huidig.Goed()(filter.Index) Then
                    Return String.Format("{0} keurde al goed: die plaats kan je niet meer wijzigen (zet eerst het vinkje uit).", huidig.Namen()(filter.Index))
                End If
                ' The comparison ignores case, so changing "abc" to "ABC" counts as no change and
                ' writes nothing.
                If String.Equals(huidig.Namen()(filter.Index), ApproverName, StringComparison.OrdinalIgnoreCase) Then
                    Return ""
                End If
                ' The current slot is excluded through IsNotIndex, so the check stops one person
                ' from holding two slots without flagging the slot being edited. An empty name
                ' skips this check, so clearing a slot is never blocked here.
                If ApproverName <> "" AndAlso
                   huidig.Namen().Where(New Func(Of String, Integer, Boolean)(AddressOf filter.IsNotIndex)).Contains(ApproverName, StringComparer.OrdinalIgnoreCase) Then
                    Return String.Format("{0} staat al als goedkeurder op deze factuur.", ApproverName)
                End If

                ' ApproverIndex is formatted into the column names, so 2 targets approve_name2 and
                ' approve_remark2. The slot's remark is reset to an empty string whenever its name
                ' changes.
                Await conn.ExecuteAsync(String.Format("UPDATE TALTENIX.purchase SET approve_name{0} = @naam, approve_remark{1} = N'' WHERE id = @id", ApproverIndex, ApproverIndex),
                                        New With {.naam = ApproverName,
                                                  .id = PurchaseId},
                                        transaction:=tx)

                ' A cleared slot is logged with the name read before the update, for example
                ' "Goedkeurder 2 gewist (previous name)". A new name is logged as "Goedkeuring 2
                ' door name".
                Await Owner.LogAsync(conn,
                                     tx,
                                     PurchaseId,
                                     huidig.Opmerking,
                                     If(ApproverName = "",
                                        String.Format("Goedkeurder {0} gewist ({1})", ApproverIndex, huidig.Namen()(filter.Index)),
                                        String.Format("Goedkeuring {0} door {1}", ApproverIndex, ApproverName)))
                Return ""
            End Function

        End Class

        Private Class ApproverIndexFilter
            Public Index As Integer

            ''' <summary>
            ''' Used with the Where overload that passes each element's position. The name x is
            ''' ignored, and only the position is compared with Index.
            ''' </summary>
            Friend Function IsNotIndex(x As String, j As Integer) As Boolean
                Return Not (j = Index)
            End Function

        End Class

        Private Class ApprovalScope
            Public PurchaseId As Integer
            Public ApproverIndex As Integer
            Public Approved As Boolean
            Public Remark As String
            Public Rejected As Boolean
            Public Owner As SqlAankoopfacturen

            ''' <summary>
            ''' Refuses to record an approval on an empty slot. Otherwise it writes the slot's
            ''' approve and approve_remark columns together, then logs once.
            ''' </summary>
            Friend Async Function UpdateApprovalAsync(conn As SqlConnection, tx As SqlTransaction) As Task(Of String)
                Dim huidig As Plaatsen = Await LeesPlaatsenAsync(conn, tx, PurchaseId)
                If huidig Is Nothing Then
                    Return "Deze aankoopfactuur bestaat niet meer."
                End If

                Dim goedkeurder As String = huidig.Namen()(ApproverIndex - 1)
                If goedkeurder = "" Then
                    Return String.Format("Er staat geen goedkeurder op plaats {0}.", ApproverIndex)
                End If

                Await conn.ExecuteAsync(String.Format("UPDATE TALTENIX.purchase SET approve{0} = @goed, approve_remark{1} = @opmerking WHERE id = @id", ApproverIndex, ApproverIndex),
                                        New With {.goed = Approved,
                                                  .opmerking = Remark,
                                                  .id = PurchaseId},
                                        transaction:=tx)

                ' When the acting user Owner.Wie differs from the slot's name, ignoring case, the
                ' log adds " (namens name)" to show the approval was made on someone else's
                ' behalf.
                Dim namens As String = If(String.Equals(goedkeurder, Owner.Wie, StringComparison.OrdinalIgnoreCase),
                                          "",
                                          String.Format(" (namens {0})", goedkeurder))

                ' Approved takes precedence over Rejected. For a rejection, the reason is Remark
                ' after its first nine characters, the length of "Afgekeurd", with leading colons
                ' and spaces trimmed. So "Afgekeurd: prijs fout" in slot 1 logs "Afgekeurd 1:
                ' prijs fout".
                Await Owner.LogAsync(conn,
                                     tx,
                                     PurchaseId,
                                     huidig.Opmerking,
                                     If(Approved,
                                        String.Format("Goedgekeurd {0}: Aan{1}", ApproverIndex, namens),
                                        If(Rejected,
                                           String.Format("Afgekeurd {0}{1}: {2}", ApproverIndex, namens, Remark.Substring("Afgekeurd".Length).TrimStart(":"c, " "c)),
                                           String.Format("Goedgekeurd {0}: Uit{1}", ApproverIndex, namens))))
                Return ""
            End Function

        End Class

        Private Class ApprovalFlagSync
            Public Ids As IEnumerable(Of Integer)
            Public ApprovePayment As Boolean?
            Public ApproveAccountancy As Boolean?
            Public ChangeCount As Integer
            Public Owner As SqlAankoopfacturen

            ''' <summary>
            ''' Copies Ids, both flags and ChangeCount from other. Owner is not copied, and a
            ''' Nothing argument leaves every field at its default.
            ''' </summary>
            Public Sub New(other As ApprovalFlagSync)
                If other IsNot Nothing Then
                    Ids = other.Ids
                    ApprovePayment = other.ApprovePayment
                    ApproveAccountancy = other.ApproveAccountancy
                    ChangeCount = other.ChangeCount
                End If
            End Sub

            Friend Async Function SyncApprovalFlagsAsync(conn As SqlConnection, tx As SqlTransaction) As Task(Of String)
                ' Distinct processes an id listed twice only once, so ChangeCount rises at most
                ' once per invoice in each call.
                For Each id As Integer In Ids.Distinct()
                    ' UPDLOCK holds the row against concurrent updates until the transaction ends,
                    ' which keeps the compare-then-update below consistent. NULL flags read as
                    ' false, and remark reads as 0 when NULL; that value is passed to LogAsync.
                    Dim flags As (Boolean, Boolean, Integer) =
                        Await conn.QueryFirstOrDefaultAsync(Of (Boolean, Boolean, Integer))(
                            "SELECT CAST(ISNULL(fl_approve_payment, 0) AS bit), CAST(ISNULL(fl_approve_accountancy, 0) AS bit), ISNULL(remark, 0) FROM TALTENIX.purchase WITH (UPDLOCK) WHERE id = @id",
                            New With {.id = id},
                            transaction:=tx)

                    Dim messages As New List(Of String)()
                    ' A flag left as Nothing means "leave unchanged". Only a value that differs
                    ' from the stored flag produces a message.
                    If ApprovePayment.HasValue AndAlso flags.Item1 <> ApprovePayment.Value Then
                        messages.Add(String.Format("Goedgekeurd voor betaling: {0}", If(ApprovePayment.Value, "Aan", "Uit")))
                    End If
                    If ApproveAccountancy.HasValue AndAlso flags.Item2 <> ApproveAccountancy.Value Then
                        messages.Add(String.Format("Goedgekeurd voor boekhouding: {0}", If(ApproveAccountancy.Value, "Aan", "Uit")))
                    End If
                    ' An invoice with no differing flag gets neither an UPDATE nor a log entry.
                    If messages.Count = 0 Then
                        Continue For
                    End If

                    ' ISNULL(@param, column) keeps the stored value when the parameter is Nothing,
                    ' which matches the HasValue checks above.
                    Await conn.ExecuteAsync(vbLf & "UPDATE TALTENIX.purchase SET fl_approve_payment = ISNULL(@betaling, fl_approve_payment), fl_approve_accountancy = ISNULL(@boekhouding, fl_approve_accountancy) WHERE id = @id",
                                            New With {.betaling = ApprovePayment,
                                                      .boekhouding = ApproveAccountancy,
                                                      .id = id},
                                            transaction:=tx)

                    Await Owner.LogAsync(conn, tx, id, flags.Item3, String.Join(", ", messages))
                    ' ChangeCount is not reset here, so it accumulates across calls, and the copy
                    ' constructor carries it over.
                    ChangeCount += 1
                Next
                Return ""
            End Function

        End Class

        Partial Private Class InvoiceCache
            ''' <summary>
            ''' Short invoice records keyed by integer id.
            ''' </summary>
            Public Invoices As Dictionary(Of Integer, AankoopfactuurKort)

            ''' <summary>
            ''' Builds an AankoopfactuurKort from a tuple of jr and id.
            ''' </summary>
            Public Projector As Func(Of (jr As String, id As Integer), AankoopfactuurKort)

            ''' <summary>
            ''' Assigns the same dictionary reference rather than copying its entries, so both
            ''' instances see later changes. Projector is not copied.
            ''' </summary>
            Public Sub New(other As InvoiceCache)
                If other IsNot Nothing Then
                    Invoices = other.Invoices
                End If
            End Sub

        End Class

    End Class
End Namespace
