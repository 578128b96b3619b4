' Nested helper classes for purchase-invoice payments, each holding its inputs as public fields
' set by the caller. Most expose an async method that runs on a caller-supplied SqlConnection and
' SqlTransaction and returns an empty string on success, or a Dutch message for the user
' otherwise. Adding and deleting a payment both read the invoice state first, then change it
' through Aankoopbetalingen.PasToeAsync and write a memo, so the read, change and memo share one
' transaction. Marking invoices paid loops over their IDs and counts those for which
' Aankoopbetalingen.VolledigBetaaldAsync returns True. The reminder scope only compares approver
' names.
Imports System.Text.Json
Imports PrivoNix.Aankoop
Imports PrivoNix.Data.Aankoop
Imports PrivoNix.Lijsten
Imports Dapper
Imports Microsoft.Data.SqlClient

Namespace Aankoop

    Partial Public Class SqlAankoopfacturen
        Implements IAankoopfacturen, Global.PrivoNix.Lijsten.IWeergavebron

        Partial Friend NotInheritable Class AddPaymentScope

            Public Repository As SqlAankoopfacturen
            Public InvoiceId As Integer
            Public [Date] As Date
            Public Amount As Double
            Public Reference As String

            ''' <summary>
            ''' Checks the amount against the open balance, then applies it, adds a detail row
            ''' tagged "ERP" and writes a memo, in that order. A rejection returns its message after
            ''' only reading the invoice state.
            ''' </summary>
            Friend Async Function PayInvoiceAsync(conn As SqlConnection, tx As SqlTransaction) As Task(Of String)
                Dim stand = Await Aankoopbetalingen.LeesAsync(conn, tx, Me.InvoiceId)
                If stand Is Nothing Then Return "Deze aankoopfactuur bestaat niet meer."

                ' The open balance is rounded, so Totaal 100 and Betaald 60 give 40.
                Dim openstaand = Rond(stand.Totaal - stand.Betaald)
                If openstaand < 0.005 Then Return If(stand.FactuurBetaald, "Deze factuur staat al op betaald.", "Er staat niets meer open op deze factuur.")

                ' This allows half a cent of tolerance: with 40 open, 40.004 passes and 40.01 is
                ' rejected.
                If Me.Amount > openstaand + 0.005 Then
                    Return $"Dat is meer dan wat nog open staat ({Aankoopbetalingen.Euro(openstaand)})."
                End If

                Await Aankoopbetalingen.PasToeAsync(conn, tx, stand, Me.Amount, Me.Date, Me.Reference, Me.Repository.Login)
                Await Aankoopbetalingen.RijAsync(conn, tx, Me.InvoiceId, Me.Date, Me.Amount, Me.Reference, "ERP", Me.Repository.Login)
                ' The memo is built after PasToeAsync, so FactuurBetaald and Saldo are read from
                ' stand as they are after that call.
                Await Aankoopbetalingen.MemoAsync(conn, tx, Me.InvoiceId, $"Betaling: {Aankoopbetalingen.Euro(Me.Amount)} op {Me.Date:dd/MM/yyyy}" & If(Me.Reference <> "", $" ({Me.Reference})", "") & If(stand.FactuurBetaald, ", factuur betaald", $", nog open {Aankoopbetalingen.Euro(stand.Saldo)}"), Me.Repository.Login, Me.Repository.MemoNaam)
                Return ""
            End Function

        End Class

        Friend NotInheritable Class DeletePaymentContext

            Public InvoiceId As Integer
            Public PaymentId As Integer
            Public Owner As SqlAankoopfacturen

            ''' <summary>
            ''' Either removes one detail row (PaymentId &gt; 0) or reverses the part of the paid
            ''' amount that has no detail row. In both cases it then books the negated amount and
            ''' writes a memo.
            ''' </summary>
            Friend Async Function DeletePaymentAsync(conn As SqlConnection, tx As SqlTransaction) As Task(Of String)
                Dim stand = Await Aankoopbetalingen.LeesAsync(conn, tx, Me.InvoiceId)
                If stand Is Nothing Then Return "Deze aankoopfactuur bestaat niet meer."

                ' Without the detail table, every named payment counts as missing and the whole
                ' paid amount counts as having no detail.
                Dim heeftTabel = Await Aankoopbetalingen.TabelBestaatAsync(conn, tx)

                Dim bedrag As Double
                Dim beschrijving As String
                If Me.PaymentId > 0 Then
                    ' Benoemde keuze: verwijder een specifieke betaling.
                    ' Gegevens van de te verwijderen betaling lezen voor bedrag in beschrijving.
                    If Not heeftTabel Then Return "Deze betaling bestaat niet (meer)."
                    ' UPDLOCK holds the row for the rest of the transaction, so it cannot change
                    ' between this read and the DELETE.
                    Dim betaling = Await conn.QueryFirstOrDefaultAsync(Of (Decimal, Date))("SELECT bedrag, CAST(datum AS datetime) FROM TALTENIX.erp_aankoop_betaling WITH (UPDLOCK) WHERE id = @betalingId AND aankoop_id = @id", New With {.betalingId = Me.PaymentId, .id = Me.InvoiceId}, tx)
                    ' When no row matches, the tuple keeps its default values, so an unset date
                    ' signals a missing payment.
                    If betaling.Item2 = Nothing Then Return "Deze betaling bestaat niet (meer)."
                    bedrag = CDbl(betaling.Item1)
                    beschrijving = $"{Aankoopbetalingen.Euro(bedrag)} van {betaling.Item2:dd/MM/yyyy}"
                    Await conn.ExecuteAsync("DELETE FROM TALTENIX.erp_aankoop_betaling WHERE id = @betalingId", New With {.betalingId = Me.PaymentId}, tx)
                Else
                    ' Onbenoemde keuze: het betaalde bedrag zonder detailrij terugdraaien.
                    Dim zonderDetail As Decimal = If(heeftTabel, Await conn.ExecuteScalarAsync(Of Decimal)("SELECT ISNULL(SUM(bedrag), 0) FROM TALTENIX.erp_aankoop_betaling WHERE aankoop_id = @id", New With {.id = Me.InvoiceId}, tx), 0D)
                    ' For example, Betaald 150 with detail rows summing to 100 gives 50 to
                    ' reverse. The absolute-value check lets a negative difference through as
                    ' well.
                    bedrag = Rond(stand.Betaald - CDbl(zonderDetail))
                    If Math.Abs(bedrag) < 0.005 Then Return "Er is geen betaling zonder detail op deze factuur."
                    beschrijving = $"{Aankoopbetalingen.Euro(bedrag)} (betaald in TALTENIX zonder detail)"
                End If

                ' Tegenboeking van het bedrag, op de datum van de laatst overblijvende betaling.
                Dim laatsteDatum As Date? = If(heeftTabel, Await conn.ExecuteScalarAsync(Of Date?)("SELECT MAX(CAST(datum AS datetime)) FROM TALTENIX.erp_aankoop_betaling WHERE aankoop_id = @id", New With {.id = Me.InvoiceId}, tx), Nothing)
                ' Passes the negated amount, the counterpart of the positive amount
                ' PayInvoiceAsync hands to the same method.
                Await Aankoopbetalingen.PasToeAsync(conn, tx, stand, -bedrag, laatsteDatum, "", Me.Owner.Login)

                Await Aankoopbetalingen.MemoAsync(conn, tx, Me.InvoiceId, $"Betaling verwijderd: {beschrijving}" & If(stand.FactuurBetaald, "", $", nog open {Aankoopbetalingen.Euro(stand.Saldo)}"), Me.Owner.Login, Me.Owner.MemoNaam)
                Return ""
            End Function

        End Class

        Friend NotInheritable Class FactuurBetaaldClosure

            Public InvoiceIds As IEnumerable(Of Integer)
            Public PaidOn As Date
            Public PaidCount As Integer
            Public Owner As SqlAankoopfacturen

            ''' <summary>
            ''' Copies InvoiceIds, PaidOn and PaidCount from another instance, and leaves every
            ''' field at its default when given Nothing. Owner is not copied, so it must be assigned
            ''' before MarkPaidAsync reads its Login and MemoNaam.
            ''' </summary>
            Public Sub New(other As FactuurBetaaldClosure)
                If other IsNot Nothing Then
                    InvoiceIds = other.InvoiceIds
                    PaidOn = other.PaidOn
                    PaidCount = other.PaidCount
                End If
            End Sub

            Friend Async Function MarkPaidAsync(conn As SqlConnection, tx As SqlTransaction) As Task(Of String)
                ' Distinct keeps a repeated ID from being processed and counted twice.
                For Each id In Me.InvoiceIds.Distinct()
                    ' PaidOn.Date drops the time part. PaidCount is only ever increased here, so
                    ' it accumulates over repeated calls.
                    If Await Aankoopbetalingen.VolledigBetaaldAsync(conn, tx, id, Me.PaidOn.Date, "Factuur betaald", Me.Owner.Login, Me.Owner.MemoNaam) Then Me.PaidCount += 1
                Next
                Return ""
            End Function

        End Class

        Friend NotInheritable Class ReminderMailScope

            Public Reminder As Herinnering

            Public Sub New(other As ReminderMailScope)
                If other IsNot Nothing Then Reminder = other.Reminder
            End Sub

            ''' <summary>Een andere wachtende goedkeurder dan de ontvanger van de herinnering.</summary>
            Friend Function IsOtherName(naam As String) As Boolean
                ' Both names are trimmed and compared ordinally ignoring case, so " abc " and
                ' "ABC" count as the same name. Neither naam nor Reminder.Naam may be Nothing.
                Return Not String.Equals(naam.Trim(), Reminder.Naam.Trim(), StringComparison.OrdinalIgnoreCase)
            End Function

        End Class

        Partial Friend NotInheritable Class PaidStatusUpdater

            ''' <summary>
            ''' Holds the invoice, a paid flag and the owning repository as plain fields; no logic
            ''' is declared with them.
            ''' </summary>
            Public InvoiceId As Integer
            Public IsPaid As Boolean
            Public Owner As SqlAankoopfacturen

        End Class

    End Class

End Namespace
