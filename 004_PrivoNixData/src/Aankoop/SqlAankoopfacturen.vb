' Builds the SQL for listing and loading purchase invoices, and runs payment and approval changes
' on them. Basis yields a result with derived approval and payment columns, and FilterVelden,
' FilterSql and WaarSql refer to those columns under the alias f. Parameters supplies the @zoek,
' @like, @g and @ik values that those fragments use. KopSql and LijnenSql read one invoice header
' and its account lines by @id. Each change method first checks its input and returns a message at
' once when the input is invalid; otherwise it hands a helper object's method to
' InTransactieAsync. MaakMail writes the subject and HTML body of an approval reminder.
Imports System.Globalization
Imports System.IO.Compression
Imports System.Net
Imports System.Net.Mail
Imports System.Text
Imports System.Threading
Imports PrivoNix.Aankoop
Imports PrivoNix.Lijsten
Imports Dapper

Namespace Aankoop

    Partial Public Class SqlAankoopfacturen
        Implements IAankoopfacturen, IWeergavebron

        Private ReadOnly _db As TaltenixDatabase
        ''' <summary>
        ''' When left empty, Wie and MemoNaam fall back to the database user.
        ''' </summary>
        Public Property GebruikerNaam As String = ""
        ''' <summary>
        ''' De login om de aankoopfacturen op te tonen van de gebruiker.
        ''' </summary>
        Private ReadOnly Property Wie As String
            Get
                ' Wie becomes the @ik parameter for the own-invoices filter and the user passed to
                ' the UBL import.
                Return If(GebruikerNaam = "", _db.Gebruiker, GebruikerNaam)
            End Get
        End Property

        ''' <summary>
        ''' Soort comes from ISNULL(p.type, 1), so an invoice with no type shows as Factuur; only
        ''' type 2 counts as a credit note.
        ''' </summary>
        Friend Const SoortSql = "CASE WHEN f.Soort = 2 THEN N'Creditnota' ELSE N'Factuur' END"
        ''' <summary>
        ''' The order of the WHEN branches sets the precedence. A rejection by one approver shows
        ''' Afgekeurd even while another approver is still waiting, and invoices without approvers
        ''' get an empty label.
        ''' </summary>
        Friend Const GoedkeuringSql = "CASE " &
            "WHEN f.Afgekeurd = 1 THEN N'Afgekeurd' " &
            "WHEN f.Wachtend <> N'' THEN N'Te keuren' " &
            "WHEN f.Goedkeurders <> N'' THEN N'Goedgekeurd' " &
            "ELSE N'' END"
        ''' <summary>
        ''' The label stays empty when the bb subquery of Basis decides payments are not kept up. A
        ''' null Vervaldatum makes the date comparison unknown, so an unpaid invoice without a due
        ''' date shows Open.
        ''' </summary>
        Friend Const BetalingSql = "CASE " &
            "WHEN f.BetalingBijgehouden = 0 THEN N'' " &
            "WHEN f.Betaald = 1 THEN N'Betaald' " &
            "WHEN f.Vervaldatum < CAST(GETDATE() AS date) THEN N'Vervallen' " &
            "ELSE N'Open' END"

        ''' <summary>
        ''' The id argument is pasted in as SQL text (Basis passes "p.id"), so the count is
        ''' correlated to the outer row. It counts account lines that carry a project and have
        ''' transfer_type 0, but only while the invoice has no order lines; otherwise the NOT EXISTS
        ''' makes it 0.
        ''' </summary>
        Private Shared Function NogNaarProjectSql(id As String) As String
            Return $"(SELECT COUNT(*) FROM TALTENIX.purchase_account_line AS a WHERE a.purchase_id = {id} AND ISNULL(a.project_id, N'') <> N'' AND ISNULL(a.transfer_type, 0) = 0
          AND NOT EXISTS (SELECT 1 FROM TALTENIX.purchase_order_line AS x WHERE x.purchase_id = {id}))"
        End Function
        ''' <summary>
        ''' De gemeenschappelijke select.  Afgeleid:
        ''' 
        ''' <list type="bullet">
        ''' <item><see cref="Soort"/></item>
        ''' <item><see cref="Goedkeuring"/></item>
        ''' <item><see cref="Wachtend"/></item>
        ''' <item><see cref="Afgekeurd"/></item>
        ''' <item><see cref="Betaling"/></item>
        ''' <item><see cref="NogNaarProject"/></item>
        ''' </list>
        ''' </summary>
        Friend Function Basis(Optional metNogNaarProject As Boolean = True) As String
            ' Subquery g computes a set of values for each of the three approver slots. N is the
            ' trimmed name and G the approved flag. A is set when the slot is named, not approved,
            ' and its remark starts with 'Afgekeurd'. W is set when the slot is named and neither
            ' approved nor rejected. Wachtend joins the waiting names with '; ', which MaakMail
            ' later splits. bb is 1 when at least half of the invoices older than 120 days are
            ' paid: for 10 old invoices with 5 paid, 5*2 >= 10 gives 1, and 4 paid gives 0.
            ' Without metNogNaarProject, the NogNaarProject column is absent from the result.
            Return $"
SELECT p.id AS Id, ISNULL(p.type, 1) AS Soort, ISNULL(p.acc_journal, N'') AS Journaal, ISNULL(p.invoice_id, N'') AS Factuurnummer,
       ISNULL(p.supplier_id, 0) AS LeverancierId, ISNULL(COALESCE(r.name, p.supplier_name), N'') AS Leverancier,
       CAST(p.invoice_date AS date) AS Datum, CASE WHEN p.date_expiration > '19000101' THEN CAST(p.date_expiration AS date) END AS Vervaldatum,
       ISNULL(p.total_price_excl, 0) AS Excl, ISNULL(p.total_price_incl, 0) AS Incl, CAST(CASE WHEN ISNULL(p.fl_paid, 0) <> 0 OR p.status = 2 THEN 1 ELSE 0 END AS bit) AS Betaald,
       ISNULL(c67.descr_l1, N'') AS Status, CAST(ISNULL(p.fl_approve_payment, 0) AS bit) AS GoedgekeurdBetaling, ISNULL(p.project_id, N'') AS ProjectId,
       {If(metNogNaarProject, NogNaarProjectSql("p.id") & " AS NogNaarProject,", "")} bb.BetalingBijgehouden,
       CAST(ISNULL(p.fl_approve_accountancy, 0) AS bit) AS GoedgekeurdBoekhouding,
       ISNULL(CONCAT_WS(N' · ', CASE WHEN g.N1 <> N'' THEN CASE WHEN g.G1 = 1 THEN N'✓ ' WHEN g.A1 = 1 THEN N'✗ ' ELSE N'… ' END + g.N1 END,
                                CASE WHEN g.N2 <> N'' THEN CASE WHEN g.G2 = 1 THEN N'✓ ' WHEN g.A2 = 1 THEN N'✗ ' ELSE N'… ' END + g.N2 END,
                                CASE WHEN g.N3 <> N'' THEN CASE WHEN g.G3 = 1 THEN N'✓ ' WHEN g.A3 = 1 THEN N'✗ ' ELSE N'… ' END + g.N3 END), N'') AS Goedkeurders,
       ISNULL(CONCAT_WS(N'; ', CASE WHEN g.W1 = 1 THEN g.N1 END, CASE WHEN g.W2 = 1 THEN g.N2 END, CASE WHEN g.W3 = 1 THEN g.N3 END), N'') AS Wachtend,
       CAST(CASE WHEN g.A1 = 1 OR g.A2 = 1 OR g.A3 = 1 THEN 1 ELSE 0 END AS bit) AS Afgekeurd,
       g.N1, g.N2, g.N3, g.W1, g.W2, g.W3, ISNULL(p.resource_1, N'') AS R1, ISNULL(p.resource_2, N'') AS R2, CAST(ISNULL(p.fl_active, 1) AS bit) AS Actief
FROM TALTENIX.purchase AS p
CROSS APPLY (SELECT n.N1, n.N2, n.N3, n.G1, n.G2, n.G3, a.A1, a.A2, a.A3,
                    CASE WHEN n.N1 <> N'' AND n.G1 = 0 AND a.A1 = 0 THEN 1 ELSE 0 END AS W1,
                    CASE WHEN n.N2 <> N'' AND n.G2 = 0 AND a.A2 = 0 THEN 1 ELSE 0 END AS W2,
                    CASE WHEN n.N3 <> N'' AND n.G3 = 0 AND a.A3 = 0 THEN 1 ELSE 0 END AS W3
             FROM (SELECT LTRIM(RTRIM(ISNULL(p.approve_name1, N''))) AS N1, LTRIM(RTRIM(ISNULL(p.approve_name2, N''))) AS N2, LTRIM(RTRIM(ISNULL(p.approve_name3, N''))) AS N3,
                          CAST(ISNULL(p.approve1, 0) AS int) AS G1, CAST(ISNULL(p.approve2, 0) AS int) AS G2, CAST(ISNULL(p.approve3, 0) AS int) AS G3) AS n
             CROSS APPLY (SELECT CASE WHEN n.N1 <> N'' AND n.G1 = 0 AND LTRIM(ISNULL(p.approve_remark1, N'')) LIKE N'Afgekeurd%' THEN 1 ELSE 0 END AS A1,
                                 CASE WHEN n.N2 <> N'' AND n.G2 = 0 AND LTRIM(ISNULL(p.approve_remark2, N'')) LIKE N'Afgekeurd%' THEN 1 ELSE 0 END AS A2,
                                 CASE WHEN n.N3 <> N'' AND n.G3 = 0 AND LTRIM(ISNULL(p.approve_remark3, N'')) LIKE N'Afgekeurd%' THEN 1 ELSE 0 END AS A3) AS a) AS g
LEFT JOIN TALTENIX.relation AS r ON r.id = p.supplier_id
LEFT JOIN {_db.SchemaPrefix}code AS c67 ON c67.code = 67 AND c67.value = p.status
CROSS JOIN (SELECT CAST(CASE WHEN COUNT(*) > 0 AND SUM(CASE WHEN ISNULL(fl_paid, 0) <> 0 OR status = 2 THEN 1 ELSE 0 END) * 2 >= COUNT(*) THEN 1 ELSE 0 END AS bit) AS BetalingBijgehouden
            FROM TALTENIX.purchase WHERE invoice_date < DATEADD(day, -120, GETDATE())) AS bb"
        End Function
        ''' <summary>
        ''' The {0} placeholder sits between the purchase alias and the join, so it must be filled
        ''' in before the text runs. Blank header fields fall back to the supplier relation: an
        ''' empty supplier_ref uses r.ref_supp, and a country of 0 uses r.country. A missing booking
        ''' date falls back to the invoice date and then to today. A due date not after 1900-01-01
        ''' falls back to the invoice date.
        ''' </summary>
        Private Const KopSql = "
SELECT p.id AS Id, ISNULL(p.type, 1) AS Soort, ISNULL(p.supplier_id, 0) AS LeverancierId, ISNULL(COALESCE(r.name, p.supplier_name), N'') AS Leverancier,
       ISNULL(COALESCE(NULLIF(LTRIM(RTRIM(p.supplier_ref)), N''), r.ref_supp), N'') AS LeverancierNummer, ISNULL(p.supplier_vat, N'') AS LeverancierBtw,
       ISNULL(COALESCE(NULLIF(p.supplier_country, 0), r.country), 0) AS LeverancierLand, ISNULL(p.invoice_id, N'') AS Factuurnummer,
       CAST(ISNULL(p.invoice_date, GETDATE()) AS date) AS Datum, CAST(ISNULL(p.invoice_book_date, ISNULL(p.invoice_date, GETDATE())) AS date) AS Boekdatum,
       CAST(CASE WHEN p.date_expiration > '19000101' THEN p.date_expiration ELSE ISNULL(p.invoice_date, GETDATE()) END AS date) AS Vervaldatum,
       LTRIM(RTRIM(ISNULL(p.acc_ledger, N''))) AS Dagboek, ISNULL(p.acc_journal, N'') AS Journaal, ISNULL(p.ref, N'') AS Referentie, ISNULL(p.ogm, N'') AS Ogm,
       ISNULL(p.vat_type, 0) AS BtwType, ISNULL(p.vat_code, 0) AS BtwCode, ISNULL(p.project_id, N'') AS ProjectId, ISNULL(p.project_name, N'') AS ProjectNaam,
       ISNULL(p.remark1, N'') AS Opmerking1, ISNULL(p.remark2, N'') AS Opmerking2, ISNULL(p.resource_1, N'') AS Medewerker1, ISNULL(p.resource_2, N'') AS Medewerker2,
       ISNULL(p.status, 0) AS Status, ISNULL(p.total_price_excl, 0) AS Excl, ISNULL(p.total_price_incl, 0) AS Incl, ISNULL(p.payment_discount, 0) AS Betalingskorting,
       ISNULL(p.not_submitted, 0) AS NietOnderworpen, ISNULL(p.non_recup, 0) AS NietRecup, ISNULL(p.order_price_paid, 0) AS Betaald,
       ISNULL(r.account_supplier_6, N'') AS StandaardRekening, ISNULL(r.ventcode, 0) AS StandaardVentilatie, ISNULL(r.payment_term_supplier, 0) AS Termijn,
       CAST(ISNULL(r.tp_subcontract, 0) AS bit) AS Onderaannemer, CAST(ISNULL(p.fl_manual_booking, 0) AS bit) AS ManueelBoeken,
       CAST(CASE WHEN EXISTS (SELECT 1 FROM TALTENIX.purchase_order_line AS l WHERE l.purchase_id = p.id) THEN 1 ELSE 0 END AS bit) AS HeeftArtikels,
       CAST(ISNULL(p.fl_approve_accountancy, 0) AS bit) AS GoedBoekhouding, CAST(ISNULL(p.fl_transfered_accountancy, 0) AS bit) AS NaarBoekhouding,
       ISNULL(p.remark, 0) AS MemoId, ISNULL(p.order_price, 0) AS OrderPrice, ISNULL(p.mvh, 0) AS OudMvh, ISNULL(p.vat_amount, 0) AS OudBtw,
       CAST(ISNULL(p.fl_paid, 0) AS bit) AS FactuurBetaald
FROM TALTENIX.purchase AS p {0} LEFT JOIN TALTENIX.relation AS r ON r.id = p.supplier_id WHERE p.id = @id"
        ''' <summary>
        ''' As in KopSql, {0} follows the table name and must be filled in first. The lines come out
        ''' sorted by account and then by seq_nr.
        ''' </summary>
        Private Const LijnenSql = "
SELECT ISNULL(account, N'') AS Rekening, seq_nr AS SeqNr, ISNULL(CAST(descr AS nvarchar(400)), N'') AS Omschrijving, ISNULL(debet, 0) AS Debet,
       ISNULL(credit, 0) AS Credit, ISNULL(vat_code, 0) AS BtwCode, ISNULL(vat_amount, 0) AS BtwBedrag, ISNULL(project_id, N'') AS ProjectId,
       ISNULL(project_stage, 0) AS Fase, ISNULL(art_type, 0) AS Kostsoort, ISNULL(VATCell, N'') AS Btwvak, ISNULL(ventcode, 0) AS Ventilatiecode,
       ISNULL(remark, N'') AS Opmerking, CAST(ISNULL(transfer_type, 0) AS int) AS Doorgeboekt, CAST(ISNULL(fl_division, 0) AS bit) AS Verdeeld
FROM TALTENIX.purchase_account_line {0} WHERE purchase_id = @id ORDER BY account, seq_nr"
        Private Const Sleutel = "PrivoNix\Goedkeuring\"
        Public Property EnkelEigen As Boolean
        Public Sub New(db As TaltenixDatabase)
            _db = db
        End Sub
        ''' <summary>
        ''' Keys are matched case-insensitively, and {p} stands for an IN list; Goedkeurder uses it
        ''' three times. The Soort, Goedkeuring and Betaling entries repeat the CASE expressions of
        ''' the constants above, so a label changed in one place must be changed in both.
        ''' </summary>
        Private Shared ReadOnly FilterVelden As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
            {"Soort", "CASE WHEN f.Soort = 2 THEN N'Creditnota' ELSE N'Factuur' END IN {p}"},
            {"Goedkeuring", "CASE WHEN f.Afgekeurd = 1 THEN N'Afgekeurd' WHEN f.Wachtend <> N'' THEN N'Te keuren' WHEN f.Goedkeurders <> N'' THEN N'Goedgekeurd' ELSE N'' END IN {p}"},
            {"Betaling", "CASE WHEN f.BetalingBijgehouden = 0 THEN N'' WHEN f.Betaald = 1 THEN N'Betaald' WHEN f.Vervaldatum < CAST(GETDATE() AS date) THEN N'Vervallen' ELSE N'Open' END IN {p}"},
            {"Status", "f.Status IN {p}"},
            {"Goedkeurder", "(f.N1 IN {p} OR f.N2 IN {p} OR f.N3 IN {p})"},
            {"Leverancier", "f.Leverancier IN {p}"},
            {"Project", "f.ProjectId IN {p}"}
        }
        Private Function WaarSql(filter As AankoopfactuurFilter, metGoedkeurder As Boolean) As String
            Return $"{FilterSql(filter, metGoedkeurder)}
  AND (@zoek = N'' OR f.Journaal LIKE @like OR f.Factuurnummer LIKE @like OR f.Leverancier LIKE @like OR f.ProjectId LIKE @like OR f.Status LIKE @like)
  {If(EnkelEigen, "AND (f.R1 = @ik OR f.R2 = @ik OR f.N1 = @ik OR f.N2 = @ik OR f.N3 = @ik)", "")}"
        End Function
        Private Function Parameters(zoek As String, goedkeurder As String) As DynamicParameters
            ' A null or padded search becomes trimmed text. For example, " acme " gives @zoek
            ' "acme" and @like "%acme%".
            Dim z = (If(zoek, "")).Trim()
            Return New DynamicParameters(New With {.zoek = z, .[like] = $"%{z}%", .g = (If(goedkeurder, "")).Trim(), .ik = Wie})
        End Function
        Private Shared ReadOnly NietKopieren As String() = {"purchase_id", "seq_nr", "invoice_id", "quantity_to_book", "order_seq_nr", "type", "difference", "orderprice", "position"}
        ''' <summary>
        ''' nogTeKeuren means unpaid and not yet approved for payment. TeGoedkeuren and
        ''' ZonderGoedkeurders return early, so the general approver suffix at the end is never
        ''' added to them.
        ''' </summary>
        Private Shared Function FilterSql(f As AankoopfactuurFilter, metGoedkeurder As Boolean) As String
            Dim nogTeKeuren = "f.Betaald = 0 AND f.GoedgekeurdBetaling = 0"
            Dim waar As String
            Select Case f
                Case AankoopfactuurFilter.Openstaand
                    waar = "f.Betaald = 0"
                Case AankoopfactuurFilter.Vervallen
                    waar = "f.Betaald = 0 AND f.Vervaldatum < CAST(GETDATE() AS date)"
                Case AankoopfactuurFilter.NogNaarProject
                    waar = "f.NogNaarProject > 0"
                Case AankoopfactuurFilter.TeGoedkeuren
                    ' With an approver, only slots where that person is still waiting count. If @g
                    ' is named in slot 2 with W2 = 1, the invoice matches; if that person already
                    ' approved slot 1 (W1 = 0), it does not.
                    Return $"{nogTeKeuren} AND " & If(metGoedkeurder, "((f.W1 = 1 AND f.N1 = @g) OR (f.W2 = 1 AND f.N2 = @g) OR (f.W3 = 1 AND f.N3 = @g))", "f.Wachtend <> N''")
                Case AankoopfactuurFilter.Afgekeurd
                    waar = "f.Afgekeurd = 1"
                Case AankoopfactuurFilter.ZonderGoedkeurders
                    ' metGoedkeurder is ignored here, because no approver name could match an
                    ' invoice with three empty slots.
                    Return $"{nogTeKeuren} AND f.N1 = N'' AND f.N2 = N'' AND f.N3 = N''"
                Case AankoopfactuurFilter.Goedgekeurd
                    waar = $"{nogTeKeuren} AND f.Goedkeurders <> N'' AND f.Wachtend = N'' AND f.Afgekeurd = 0"
                Case Else
                    ' An always-true condition keeps the AND chain that WaarSql and the suffix
                    ' append valid.
                    waar = "1 = 1"
            End Select
            ' The suffix matches @g in any slot, whatever that slot's approval state.
            Return waar & If(metGoedkeurder, " AND (f.N1 = @g OR f.N2 = @g OR f.N3 = @g)", "")
        End Function
        Public Function UblLijstAsync(map As String, Optional annuleer As CancellationToken = Nothing) As Task(Of List(Of UblAankoop)) Implements IAankoopfacturen.UblLijstAsync
            ' Each call creates a new import object bound to the current Wie.
            Return New UblAankoopImport(_db, Wie).LijstAsync(map, annuleer)
        End Function
        Public Function UblImporterenAsync(pad As String, opties As UblImportOpties) As Task(Of UblImportResultaat) Implements IAankoopfacturen.UblImporterenAsync
            Return New UblAankoopImport(_db, Wie).ImporteerAsync(pad, opties)
        End Function
        Private ReadOnly Property Login As String
            Get
                ' The trimmed database user is used first, then Wie. The result is cut to 15
                ' characters before it is written as the line login.
                Dim l = (If(_db.Gebruiker, "")).Trim()
                If l = "" Then l = Wie
                Return Aankoopbetalingen.Kort(l, 15)
            End Get
        End Property
        Private ReadOnly Property MemoNaam As String
            Get
                Return If(GebruikerNaam = "", Login, GebruikerNaam)
            End Get
        End Property
        Private Shared Function Rond(x As Double) As Double
            Return AankoopIngaveRegels.RondFormat(x)
        End Function
        Private Shared Function Kort(s As String, n As Integer) As String
            Return Aankoopbetalingen.Kort(s, n)
        End Function

        Private Function LijnParameters(l As IngaveLijn, soort As Integer, id As Integer, oud As String, seq As Integer) As Object
            ' An ordinary invoice puts a positive amount in debet and a negative one as a positive
            ' credit; a credit note (soort 2) does the reverse. For example, a credit note line of
            ' 100 with VAT 21 gives credit 100 and btw -21, because t is -1.
            Dim b = Rond(l.Bedrag), d = 0.0R, c = 0.0R
            If soort = 2 Then
                If b >= 0 Then c = b Else d = -b
            Else
                If b >= 0 Then d = b Else c = -b
            End If
            Dim t = If(soort = 2, -1.0R, 1.0R)
            ' Text fields are cut to 50 characters and the project to 15. BtwCode, Fase and
            ' Kostsoort keep their property names as parameter names.
            Return New With {.id = id, .oud = oud, .seq = seq, .rekening = Kort(l.Rekening, 50), .omschrijving = Kort(l.Omschrijving, 50), .debet = d, .credit = c, l.BtwCode, .btw = Rond(t * l.Btw), .btwvak = Kort(l.Btwvak, 50), .ventilatie = l.Ventilatiecode, .opmerking = Kort(l.Opmerking, 50), .project = Kort(l.ProjectId, 15), l.Fase, l.Kostsoort, .login = Login}
        End Function

        Public Function BetalingToevoegenAsync(id As Integer, datum As Date, bedrag As Double, opmerking As String) As Task(Of String) Implements IAankoopfacturen.BetalingToevoegenAsync
            Dim betaling As New AddPaymentScope With {.Repository = Me, .InvoiceId = id, .[Date] = datum, .Amount = bedrag, .Reference = opmerking}
            ' The amount is rounded before the check, so the check sees the rounded value. The
            ' reference is cut to 100 characters.
            betaling.Amount = Rond(betaling.Amount)
            betaling.Reference = Kort(betaling.Reference, 100)
            ' An amount of zero or less returns a message without calling InTransactieAsync.
            If betaling.Amount <= 0 Then Return Task.FromResult("Vul een bedrag groter dan 0 in.")
            Return InTransactieAsync(AddressOf betaling.PayInvoiceAsync)
        End Function

        Public Function BetalingVerwijderenAsync(id As Integer, betalingId As Integer) As Task(Of String) Implements IAankoopfacturen.BetalingVerwijderenAsync
            ' No input check happens here; the ids go straight to the helper.
            Dim verwijdering As New DeletePaymentContext With {.Owner = Me, .InvoiceId = id, .PaymentId = betalingId}
            Return InTransactieAsync(AddressOf verwijdering.DeletePaymentAsync)
        End Function

        Public Function ZetFactuurBetaaldAsync(id As Integer, betaald As Boolean) As Task(Of String) Implements IAankoopfacturen.ZetFactuurBetaaldAsync
            Dim zetter As New PaidStatusUpdater With {.Owner = Me, .InvoiceId = id, .IsPaid = betaald}
            Return InTransactieAsync(AddressOf zetter.UpdatePaidStatusAsync)
        End Function

        Private Shared Function IsEmail(a As String) As Boolean
            Try : Dim m = New MailAddress(a) : Return m.Address = a AndAlso a.Contains("."c)
            Catch : Return False : End Try
        End Function

        Private Shared Function LeesPlaatsenAsync(conn As Microsoft.Data.SqlClient.SqlConnection, tx As Microsoft.Data.SqlClient.SqlTransaction, id As Integer) As Task(Of Plaatsen)
            ' UPDLOCK keeps an update lock on the row for the rest of tx, so two approvals on the
            ' same invoice cannot both read the same state and then overwrite each other.
            Const LeesSql = "
SELECT ISNULL(approve_name1, N'') AS Naam1, ISNULL(approve_name2, N'') AS Naam2, ISNULL(approve_name3, N'') AS Naam3,
       CAST(ISNULL(approve1, 0) AS bit) AS Goed1, CAST(ISNULL(approve2, 0) AS bit) AS Goed2, CAST(ISNULL(approve3, 0) AS bit) AS Goed3,
       ISNULL(approve_remark1, N'') AS Opm1, ISNULL(approve_remark2, N'') AS Opm2, ISNULL(approve_remark3, N'') AS Opm3, ISNULL(remark, 0) AS Opmerking
FROM TALTENIX.purchase WITH (UPDLOCK) WHERE id = @id"
            ' When no row has the id, QueryFirstOrDefaultAsync returns Nothing, so callers must
            ' handle a missing invoice.
            Return conn.QueryFirstOrDefaultAsync(Of Plaatsen)(LeesSql, New With {.id = id}, tx)
        End Function

        Public Function ZetGoedkeurderAsync(id As Integer, plaats As Integer, naam As String) As Task(Of String) Implements IAankoopfacturen.ZetGoedkeurderAsync
            Dim zetter As New ApproverNameUpdater With {.Owner = Me, .PurchaseId = id, .ApproverIndex = plaats, .ApproverName = naam}
            ' The slot is checked before the name so that an invalid slot is reported first. The
            ' name is trimmed, and must then fit the 50-character limit.
            If zetter.ApproverIndex < 1 OrElse zetter.ApproverIndex > 3 Then Return Task.FromResult("Plaats 1, 2 of 3.")
            zetter.ApproverName = (If(zetter.ApproverName, "")).Trim()
            If zetter.ApproverName.Length > 50 Then Return Task.FromResult("De naam is te lang (maximum 50 tekens).")
            Return InTransactieAsync(AddressOf zetter.UpdateApproverNameAsync)
        End Function

        Public Function KeurAsync(id As Integer, plaats As Integer, goed As Boolean, opmerking As String) As Task(Of String) Implements IAankoopfacturen.KeurAsync
            Dim keuring As New ApprovalScope With {.Owner = Me, .PurchaseId = id, .ApproverIndex = plaats, .Approved = goed, .Remark = opmerking}
            If keuring.ApproverIndex < 1 OrElse keuring.ApproverIndex > 3 Then Return Task.FromResult("Plaats 1, 2 of 3.")
            keuring.Remark = (If(keuring.Remark, "")).Trim()
            ' A refusal counts as a rejection only when it comes with a remark. Without one, the
            ' slot has no approval and no 'Afgekeurd' remark, so Basis still shows it as waiting.
            keuring.Rejected = Not keuring.Approved AndAlso keuring.Remark <> ""
            ' The prefix is needed because Basis detects a rejection only through LIKE
            ' 'Afgekeurd%'. For example, "prijs fout" becomes "Afgekeurd: prijs fout".
            If keuring.Rejected AndAlso Not GoedkeurRegels.IsAfkeuring(keuring.Remark) Then keuring.Remark = "Afgekeurd: " & keuring.Remark
            ' The cut happens after the prefix is added, so the prefix always survives.
            If keuring.Remark.Length > 100 Then keuring.Remark = keuring.Remark.Substring(0, 100)
            Return InTransactieAsync(AddressOf keuring.UpdateApprovalAsync)
        End Function

        Private Shared Sub MaakMail(h As Herinnering)
            Dim mail As New ReminderMailScope(Nothing) With {.Reminder = h}
            ' Credit notes count negatively. An invoice of 100 and a credit note of 30 give a
            ' total of 70, which the nl-BE format shows as "€ 70,00"; 1234.5 would show as "€
            ' 1.234,50".
            Dim totaal = mail.Reminder.Facturen.Sum(Function(f) If(f.IsCreditnota, -f.Incl, f.Incl))
            mail.Reminder.Onderwerp = $"Aankoopfacturen goed te keuren: {mail.Reminder.Facturen.Count}"
            ' Every value taken from the data is HTML-encoded, and null becomes empty text.
            Dim enc = Function(t As String) WebUtility.HtmlEncode(If(t, ""))
            Dim nl = CultureInfo.GetCultureInfo("nl-BE")
            Dim sb As New StringBuilder()
            sb.Append($"<p>Dag {enc(mail.Reminder.Naam)},</p>")
            sb.Append($"<p>Deze {If(mail.Reminder.Facturen.Count = 1, "aankoopfactuur wacht", $"{mail.Reminder.Facturen.Count} aankoopfacturen wachten")} op jouw goedkeuring " & $"(samen {totaal.ToString("€ #,##0.00", nl)} incl. btw):</p>")
            sb.Append("<table style=""border-collapse:collapse;font-family:Calibri,Arial,sans-serif;font-size:10pt"">")
            sb.Append("<tr style=""background:#EEF2F6"">")
            For Each kop In {"Journaal", "Datum", "Leverancier", "Factuurnr.", "Project", "Incl. btw", "Ook goed te keuren door"}
                sb.Append($"<th style=""text-align:left;padding:4px 8px;border-bottom:1px solid #CBD2DA"">{kop}</th>")
            Next
            sb.Append("</tr>")
            For Each factuur In mail.Reminder.Facturen
                ' Wachtend is split on the same '; ' separator that Basis uses to join it. Only
                ' names that mail.IsOtherName accepts are listed.
                Dim ook = String.Join(", ", factuur.Wachtend.Split({"; "}, StringSplitOptions.RemoveEmptyEntries).Where(AddressOf mail.IsOtherName))
                Dim td = "<td style=""padding:3px 8px;border-bottom:1px solid #E5E9EE"">"
                sb.Append("<tr>")
                ' No format provider is passed, so the '/' in the date takes the current culture's
                ' date separator.
                sb.Append($"{td}{enc(factuur.Journaal)}</td>{td}{If(factuur.Datum.HasValue, factuur.Datum.Value.ToString("dd/MM/yyyy"), "")}</td>{td}{enc(factuur.Leverancier)}</td>{td}{enc(factuur.Factuurnummer)}</td>")
                ' The amount is right-aligned and negated for credit notes, and has no currency
                ' symbol, unlike the total.
                sb.Append($"{td}{enc(factuur.ProjectId)}</td><td style=""padding:3px 8px;border-bottom:1px solid #E5E9EE;text-align:right"">{If(factuur.IsCreditnota, -factuur.Incl, factuur.Incl).ToString("#,##0.00", nl)}</td>{td}{enc(ook)}</td>")
                sb.Append("</tr>")
            Next
            sb.Append("</table>")
            sb.Append("<p>Keur ze goed of af in TALTENIX ERP, bij Aankoopfacturen → filter ""Te goedkeuren"" met jouw naam.</p>")
            ' The method returns nothing. It fills Onderwerp and Html on the Herinnering object it
            ' receives.
            mail.Reminder.Html = sb.ToString()
        End Sub

    End Class

End Namespace
