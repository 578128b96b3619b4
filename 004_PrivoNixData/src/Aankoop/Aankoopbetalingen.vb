' Records payments on purchase invoices. LeesAsync reads an invoice's payment figures from
' TALTENIX.purchase into a Stand. PasToeAsync recomputes the paid amount and balance from that
' Stand, writes them back and updates the same object. RijAsync logs each payment as a row in
' erp_aankoop_betaling, and MemoAsync appends a dated remark. VolledigBetaaldAsync runs these
' steps in that order. Every method uses the caller's connection and transaction, so the caller
' opens and commits it and all writes succeed or roll back together.
Imports Dapper
Imports Microsoft.Data.SqlClient
Imports PrivoNix.Aankoop

Namespace Aankoop

Friend NotInheritable Class Aankoopbetalingen
    ' ── Referentiedata ──────────────────────────────────────────────────────────────────────
    Friend Const StatusOntvangen As Integer = 1
    Friend Const StatusBetaald As Integer = 2

    ' ── Schema ──────────────────────────────────────────────────────────────────────────────
    ' Eén tabel die ALLE aankoopbetalingen per factuur bijhoudt: downpayment, tussentijdse
    ' afbetalingen en een eventueel resterend saldo op voldoening.
    ' aankoop_id verwijst naar TALTENIX.purchase.id (= aankoopId).
    ' ────────────────────────────────────────────────────────────────────────────────────────
    Friend Const MaakTabel As String =
        vbLf & "IF OBJECT_ID(N'TALTENIX.erp_aankoop_betaling', N'U') IS NULL" &
        vbLf & "BEGIN" &
        vbLf & "    CREATE TABLE TALTENIX.erp_aankoop_betaling (" &
        vbLf & "        id int IDENTITY(1, 1) NOT NULL CONSTRAINT PK_erp_aankoop_betaling PRIMARY KEY," &
        vbLf & "        aankoop_id int NOT NULL, datum date NOT NULL, bedrag decimal(18, 2) NOT NULL," &
        vbLf & "        opmerking nvarchar(100) NULL, bron nvarchar(50) NULL, gemaakt datetime NOT NULL, door nvarchar(15) NULL);" &
        vbLf & "    CREATE INDEX IX_erp_aankoop_betaling_aankoop ON TALTENIX.erp_aankoop_betaling (aankoop_id);" &
        vbLf & "END"

    ''' <summary>
    ''' Only shared members exist, so the type is never instantiated.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>Betaalstand van een aankoopfactuur: het totaal (aankoopstaat), het reeds
    ''' betaalde, wat nog te betalen resteert en het huidig openstaande bedrag.</summary>
    Friend Class Stand
        ''' <summary>
        ''' Dapper fills these properties by matching the column aliases in LeesAsync, so renaming a
        ''' property requires renaming its alias too.
        ''' </summary>
        Public Property Id As Integer
        ' ── Staat ops Aankoop ───────────────────────────────────────────────────────────────
        Public Property Soort As Integer
        Public Property Betaaltotaal As Double
        Public Property Betaald As Double
        Public Property Saldo As Double
        Public Property TeBetalen As Double
        Public Property Status As Integer
        Public Property FactuurBetaald As Boolean
        Public Property Mvh As Double
        Public Property NietOnderworpen As Double
        Public Property NietRecup As Double
        Public Property Btw As Double
        Public Property Incl As Double
        ''' <summary>
        ''' Holds the purchase.remark value, which is an id for Teksten and not the remark text
        ''' itself.
        ''' </summary>
        Public Property Opmerking As Integer

        ''' <summary>
        ''' Amounts under half a cent count as zero. The stored order_price wins when set, then the
        ''' total computed from its parts, then Incl passed through RondFormat. For example,
        ''' Betaaltotaal 0.004 with all parts zero falls back to Incl.
        ''' </summary>
        Public ReadOnly Property Totaal As Double
            Get
                If Math.Abs(Me.Betaaltotaal) >= 0.005 Then Return Me.Betaaltotaal
                Dim t As Double = AankoopIngaveRegels.Betaaltotaal(Me.Mvh, Me.NietOnderworpen, Me.NietRecup, Me.Btw)
                Return If(Math.Abs(t) >= 0.005, t, AankoopIngaveRegels.RondFormat(Me.Incl))
            End Get
        End Property
    End Class

    ' ── Data ──────────────────────────────────────────────────────────────────────────────
    Friend Shared Function LeesAsync(conn As SqlConnection, tx As SqlTransaction, id As Integer) As Task(Of Stand)
        ' UPDLOCK keeps the row locked until the transaction ends, so two payments on one invoice
        ' run one after the other. ISNULL maps NULL columns to defaults (type 1, otherwise 0). A
        ' missing id yields Nothing.
        Return conn.QueryFirstOrDefaultAsync(Of Stand)(
            vbLf & "SELECT id AS Id, ISNULL(type, 1) AS Soort, ISNULL(order_price, 0) AS Betaaltotaal, ISNULL(order_price_paid, 0) AS Betaald," &
            vbLf & "       ISNULL(order_price_saldo, 0) AS Saldo, ISNULL(order_to_pay, 0) AS TeBetalen, ISNULL(status, 0) AS Status," &
            vbLf & "       CAST(ISNULL(fl_paid, 0) AS bit) AS FactuurBetaald, ISNULL(mvh, 0) AS Mvh, ISNULL(not_submitted, 0) AS NietOnderworpen," &
            vbLf & "       ISNULL(non_recup, 0) AS NietRecup, ISNULL(vat_amount, 0) AS Btw, ISNULL(total_price_incl, 0) AS Incl, ISNULL(remark, 0) AS Opmerking" &
            vbLf & "FROM TALTENIX.purchase WITH (UPDLOCK) WHERE id = @id",
            New With {.id = id}, transaction:=tx)
    End Function

    Friend Shared Function Euro(v As Double) As String
        ' The nl-BE culture uses a period for thousands and a comma for decimals, so 1234.5
        ' becomes "€ 1.234,50".
        Return "€ " & v.ToString("#,##0.00", Globalization.CultureInfo.GetCultureInfo("nl-BE"))
    End Function

    Friend Shared Function Kort(s As String, n As Integer) As String
        ' A null input becomes empty, and trimming happens before cutting, so Kort("  abcdef ", 3)
        ' gives "abc". Callers use it to fit column widths of 15, 50 and 100.
        Dim t As String = If(s, "").Trim()
        Return If(t.Length <= n, t, t.Substring(0, n))
    End Function

    ''' <summary>Plakt een boekhoudkundige opmerking (datum + naam + tekst) bij de
    ''' aankoopfactuur (remark-tekst + remark-id ops TALTENIX.purchase).</summary>
    Friend Shared Async Function MemoAsync(conn As SqlConnection, tx As SqlTransaction,
                                            id As Integer, tekst As String, login As String, naam As String) As Task
        ' Starts as the current remark id, which is 0 when the invoice has none; it is replaced
        ' after saving.
        Dim nieuwId As Integer = Await conn.ExecuteScalarAsync(Of Integer)(
            "SELECT ISNULL(remark, 0) FROM TALTENIX.purchase WHERE id = @id",
            New With {.id = id}, transaction:=tx)
        Dim oud As String = Await Teksten.LeesAsync(conn, tx, nieuwId)
        ' Each entry reads "date ; name ; text" and falls back to the login when naam is empty.
        Dim nieuw As String = $"{Date.Now:dd/MM/yyyy} ; {If(naam <> "", naam, login)} ; {tekst}"
        ' Appends on a new line and starts fresh only when the existing text is blank.
        Dim tot As String = If(oud.Trim() = "", nieuw, oud.TrimEnd() & vbCrLf & nieuw)
        ' BewaarAsync returns the id that is stored, and that id is written back so the purchase
        ' points to the saved text.
        nieuwId = Await Teksten.BewaarAsync(conn, tx, nieuwId, tot, Kort(login, 15))
        Await conn.ExecuteAsync(
            "UPDATE TALTENIX.purchase SET remark = @nieuwId, ts_modif = GETDATE(), user_modif = @login WHERE id = @id",
            New With {.nieuwId = nieuwId, .login = Kort(login, 15), .id = id}, transaction:=tx)
    End Function

    ' ── Betalingslijst TALTENIX.erp_aankoop_betaling ─────────────────────────────────────────
    ''' <summary>Of de tabel TALTENIX.erp_aankoop_betaling bestaat.</summary>
    Friend Shared Async Function TabelBestaatAsync(conn As SqlConnection, tx As SqlTransaction) As Task(Of Boolean)
        ' Returns True only when the table exists; this check runs in the same transaction.
        Return Await conn.ExecuteScalarAsync(Of Integer)(
            "SELECT CASE WHEN OBJECT_ID(N'TALTENIX.erp_aankoop_betaling', N'U') IS NULL THEN 0 ELSE 1 END",
            transaction:=tx) = 1
    End Function

    ''' <summary>Past een betaling toe op de stand: herrekent het betaalde en het saldo, zet
    ''' de betaald-vlag en de status en spiegelt alles naar het Aankoop-veld en het
    ''' <c>Stand</c>-object.</summary>
    Friend Shared Async Function PasToeAsync(conn As SqlConnection,
                                            tx As SqlTransaction,
                                            s As Stand,
                                            bedrag As Double,
                                            datum As Date?,
                                            opmerking As String,
                                            login As String) As Task
        ' Totaal is stored back as order_price, so a computed fallback total becomes the saved
        ' value.
        Dim totaal As Double = s.Totaal
        ' For example, Totaal 100, Betaald 40 and bedrag 60 give betaald 100 and saldo 0, which
        ' marks the invoice paid. A refund of -30 from 100 gives betaald 70 and saldo 30, which
        ' clears the flag and turns status 2 into 1.
        Dim betaald As Double = AankoopIngaveRegels.RondFormat(s.Betaald + bedrag)
        Dim saldo As Double = AankoopIngaveRegels.RondFormat(totaal - betaald)
        Dim factuurBetaald As Boolean = s.FactuurBetaald
        Dim status As Integer = s.Status
        ' Requiring a nonzero paid amount keeps an invoice with a zero total and nothing paid
        ' unmarked. A partial positive payment matches neither branch, so the flag and status stay
        ' as they were.
        If Math.Abs(saldo) < 0.005 AndAlso Math.Abs(betaald) >= 0.005 Then
            factuurBetaald = True
        ElseIf bedrag < 0 AndAlso Math.Abs(saldo) >= 0.005 Then
            factuurBetaald = False
            If status = StatusBetaald Then status = StatusOntvangen
        End If
        ' order_to_pay is cleared only for a positive amount. A null date keeps the old date and
        ' an empty remark keeps the old payment remark. transcript_amount receives the cumulative
        ' paid amount, not this payment.
        Await conn.ExecuteAsync(
            vbLf & "UPDATE TALTENIX.purchase SET order_price = @totaal, order_price_paid = @betaald, order_price_saldo = @saldo," &
            vbLf & "       order_to_pay = CASE WHEN @bedrag > 0 THEN 0 ELSE order_to_pay END," &
            vbLf & "       date_transcript = ISNULL(@datum, date_transcript), transcript_amount = @betaald," &
            vbLf & "       payment_remark = CASE WHEN @opmerking <> N'' THEN @opmerking ELSE payment_remark END," &
            vbLf & "       fl_paid = @vlag, status = @status, ts_modif = GETDATE(), user_modif = @login" &
            vbLf & "WHERE id = @id",
            New With {.totaal = totaal, .betaald = betaald, .saldo = saldo, .bedrag = bedrag,
                      .datum = datum?.Date, .opmerking = Kort(opmerking, 100),
                      .vlag = factuurBetaald, .status = status, .login = Kort(login, 15), .id = s.Id},
            transaction:=tx)
        ' Mirrors the written values into the caller's Stand, so later steps see the new figures
        ' without reading the row again.
        s.Betaaltotaal = totaal
        s.Betaald = betaald
        s.Saldo = saldo
        s.FactuurBetaald = factuurBetaald
        s.Status = status
    End Function

    ''' <summary>Voegt een rij toe aan de lijst van aankoopbetalingen (<c>TALTENIX.erp_aankoop_betaling</c>)
    ''' en maakt de tabel aan als die nog niet bestaat.</summary>
    Friend Shared Async Function RijAsync(conn As SqlConnection, tx As SqlTransaction,
                                           aankoopId As Integer, datum As Date, bedrag As Double,
                                           opmerking As String, bron As String, login As String) As Task(Of Integer)
        ' Creates the table inside the caller's transaction when it is missing, so a rollback also
        ' undoes the creation.
        Await conn.ExecuteAsync(MaakTabel, transaction:=tx)
        ' SCOPE_IDENTITY returns the id generated by this INSERT. The amount is converted to
        ' Decimal to match the decimal(18, 2) column.
        Return Await conn.ExecuteScalarAsync(Of Integer)(
            vbLf & "INSERT INTO TALTENIX.erp_aankoop_betaling (aankoop_id, datum, bedrag, opmerking, bron, gemaakt, door)" &
            vbLf & "VALUES (@aankoopId, @datum, @bedrag, @opmerking, @bron, GETDATE(), @login);" &
            vbLf & "SELECT CAST(SCOPE_IDENTITY() AS int);",
            New With {.aankoopId = aankoopId, .datum = datum.Date,
                      .bedrag = CDec(AankoopIngaveRegels.RondFormat(bedrag)),
                      .opmerking = Kort(opmerking, 100), .bron = Kort(bron, 50), .login = Kort(login, 15)},
            transaction:=tx)
    End Function

    ''' <summary>Markeert de aankoopfactuur als (volledig) betaald (fl_paid = 1).
    ''' Het saldo verdwijnt na betaling.
    ''' Als er saldo was, wordt het nog als een gewone betaling op voldoening geregistreerd.</summary>
    Friend Shared Async Function VolledigBetaaldAsync(conn As SqlConnection, tx As SqlTransaction,
                                                      id As Integer, datum As Date, bron As String,
                                                      login As String, naam As String) As Task(Of Boolean)
        ' Returns False without writing anything when the invoice is missing or already flagged
        ' paid.
        Dim s As Stand = Await LeesAsync(conn, tx, id)
        If s Is Nothing OrElse s.FactuurBetaald Then Return False
        ' The remaining balance is booked as one payment. For example, Totaal 250 and Betaald 100
        ' give saldo 150, so PasToeAsync sets betaald to 250 and saldo to 0.
        Dim saldo As Double = AankoopIngaveRegels.RondFormat(s.Totaal - s.Betaald)
        Await PasToeAsync(conn, tx, s, saldo, datum, "", login)
        ' Forces the paid flag even where PasToeAsync left it False, such as a zero total with
        ' nothing paid, and clears order_to_pay even when saldo is negative.
        Await conn.ExecuteAsync(
            "UPDATE TALTENIX.purchase SET fl_paid = 1, order_to_pay = 0 WHERE id = @id",
            New With {.id = id}, transaction:=tx)
        s.FactuurBetaald = True
        ' Eén betaling op voldoening voor het resterende saldo, zodat de lijst klopt.
        If Math.Abs(saldo) >= 0.005 Then
            Await RijAsync(conn, tx, id, datum, saldo, "", bron, login)
        End If
        Await MemoAsync(conn, tx, id, $"{bron}: {Euro(saldo)} op {datum:dd/MM/yyyy}", login, naam)
        Return True
    End Function

End Class

End Namespace
