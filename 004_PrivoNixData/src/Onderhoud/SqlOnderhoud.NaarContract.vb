' Builds the material and equipment lines of a submitted order confirmation and adds a chosen
' selection of them to the contents of a maintenance contract. UitOrderAsync reads the order
' header and lines and returns a NaarContractBron whose Fout text reports problems instead of
' throwing. NaarContractAsync takes such lines, usually picked by the caller from that result, and
' writes them into one contract inside a single transaction. The two methods share only the
' NaarContractLijn shape, so fields filled by the first, such as ElementId, ChildId, Type and the
' VAT pair, drive duplicate detection and defaults in the second.
Imports PrivoNix.Data.Lijsten
Imports PrivoNix.Lijsten
Imports PrivoNix.Onderhoud
Imports Dapper
Imports Microsoft.Data.SqlClient

Namespace Onderhoud
  Partial Public Class SqlOnderhoud
    Implements IWeergavebron, IOnderhoud

    ''' <summary>Leest een ingediende orderbevestiging in als bron voor een onderhoudscontract</summary>
    ''' <remarks>Alleen de materiaal- en materieelregels tellen mee. Regels die zonder art_id ingevuld zijn, zijn werkbon-materieel.</remarks>
    Async Function UitOrderAsync(orderId As String) As Task(Of NaarContractBron) Implements IOnderhoud.UitOrderAsync
      ' Hoofdgegevens van de orderbevestiging
      Using db = Await _db.OpenAsync()
        ' The description uses ref_cust if it is not empty, then project_name, else an empty
        ' string.
        Const basisSql = "SELECT ISNULL(relation_id, 0), ISNULL(name, N''), LTRIM(RTRIM(ISNULL(project_id, N''))), COALESCE(NULLIF(ref_cust, N''), NULLIF(project_name, N''), N'') FROM TALTENIX.order_customer WHERE id = @orderId"
        Dim orderKop = Await db.QueryFirstOrDefaultAsync(Of (klantId As Integer, klant As String, projectId As String, omschrijving As String))(basisSql, New With {orderId})
        ' Every column of an existing row is wrapped in ISNULL, so a Nothing customer name can
        ' only mean that no row was found and the default tuple came back.
        If orderKop.klant Is Nothing Then Return New NaarContractBron With {.Fout = "De orderbevestiging bestaat niet meer."}
        Dim contractbron As New NaarContractBron With {.Soort = "order", .BronId = orderId, .RelatieId = orderKop.klantId, .Klant = orderKop.klant, .ProjectId = orderKop.projectId, .Omschrijving = orderKop.omschrijving}
        ' The header is still returned, filled in, with the error, so the caller can show which
        ' order it was.
        If orderKop.klantId = 0 Then
          contractbron.Fout = "De orderbevestiging heeft geen klant."
          Return contractbron
        End If

        ' Materiaal- en materieelregels zonder art_id mogen erop staan (bijvoorbeeld werkbon-materieel); die tellen niet mee
        Const lijnSql = "
SELECT l.seq_nr AS BronVolgnr, 0 AS ElementId, N'' AS ElementCode, N'' AS ElementOmschrijving, l.art_id AS ChildId, l.art_type AS Type,
       ISNULL(l.call_id, N'') AS Code, LEFT(ISNULL(CAST(l.descr AS nvarchar(max)), N''), 255) AS Omschrijving, ISNULL(l.quantity, 0) AS Aantal,
       ISNULL(l.costprice, 0) AS Kostprijs, ISNULL(l.unit_price, 0) AS Verkoopprijs, ISNULL(l.vat_code, 0) AS BtwCode, ISNULL(l.vat_type, 0) AS BtwType
FROM TALTENIX.order_line_customer AS l
WHERE l.invoice_id = @orderId AND l.art_type IN (1, 3) AND ISNULL(l.art_id, 0) <> 0
UNION ALL
SELECT l.seq_nr, l.art_id, ISNULL(l.call_id, N''), LEFT(ISNULL(CAST(l.descr AS nvarchar(max)), N''), 255), et.child_id, et.type,
       LTRIM(RTRIM(ISNULL(COALESCE(m.call_id, q.call_id), N''))), LEFT(ISNULL(COALESCE(m.descr_l1, q.descr_l1), N''), 255), ISNULL(et.quantity, 0) * ISNULL(l.quantity, 0),
       ISNULL(COALESCE(m.costprice, q.costprice), 0), ISNULL(COALESCE(m.sales_price_1, q.sales_price_1), 0), ISNULL(l.vat_code, 0), ISNULL(l.vat_type, 0)
FROM TALTENIX.order_line_customer AS l
JOIN TALTENIX.element_tree AS et ON et.element_id = l.art_id AND et.type IN (1, 3)
LEFT JOIN TALTENIX.material AS m ON et.type = 1 AND m.id = et.child_id
LEFT JOIN TALTENIX.equipment AS q ON et.type = 3 AND q.id = et.child_id
WHERE l.invoice_id = @orderId AND l.art_type = 5 AND ISNULL(l.art_id, 0) <> 0
ORDER BY 1"
        ' The first half takes direct material (1) and equipment (3) lines with ElementId 0. The
        ' second half expands element lines (5) through element_tree into their children and
        ' multiplies quantities: an element line of 2 with a child quantity of 3 gives Aantal 6.
        ' ORDER BY 1 keeps the children under their order line's sequence number.
        contractbron.Lijnen.AddRange(Await db.QueryAsync(Of NaarContractLijn)(lijnSql, New With {orderId}))
        ' Zero-quantity lines are dropped before Samen, and its result replaces the list.
        contractbron.Lijnen = Samen(contractbron.Lijnen.Where(Function(l) l.Aantal <> 0))
        ' Fout is set only when nothing is left, with the header data still present.
        If contractbron.Lijnen.Count = 0 Then contractbron.Fout = "Er staat geen materiaal of materieel op deze orderbevestiging."
        Return contractbron
      End Using
    End Function

    ''' <summary>Voegt de gekozen lijnen toe aan de inhoud van een onderhoudscontract</summary>
    ''' <remarks>Werkt in één transactie; lijnen waarvan de element/child-combinatie al op het contract staat, worden overgeslagen.</remarks>
    Async Function NaarContractAsync(contractId As String, bron As NaarContractBron, lijnen As IEnumerable(Of NaarContractLijn)) As Task(Of (toegevoegd As Integer, overgeslagen As Integer)) Implements IOnderhoud.NaarContractAsync
      ' Materialised once so the loop does not re-enumerate the caller's sequence.
      Dim regels = lijnen.ToList
      Using db = Await _db.OpenAsync()
        Using tx = db.BeginTransaction()
          ' UPDLOCK on the contract row makes concurrent additions to the same contract wait. The
          ' constant 1 tells an existing row apart from the all-zero default tuple.
          Const btwSql = "SELECT ISNULL(vat_code, 0), ISNULL(vat_type, 0), 1 FROM TALTENIX.maintenance WITH (UPDLOCK) WHERE id = @contractId"
          Dim btw = Await db.QuerySingleOrDefaultAsync(Of (code As Integer, type As Integer, exists As Integer))(btwSql, New With {.contractId = contractId}, tx)
          If btw.exists = 0 Then Throw New InvalidOperationException($"Contract {contractId} bestaat niet meer.")

          ' Bijhouden welke element/child-combinaties er al staan, om dubbele toevoeging te voorkomen
          Const inhoudSql = "SELECT ISNULL(element_id, 0), ISNULL(child_id, 0), ISNULL(type, 0) FROM TALTENIX.maintenance_content WHERE contract_id = @contractId"
          ' Tuple equality lets Add below reject both lines already on the contract and repeats
          ' within the selected lines themselves.
          Dim aanwezig = (Await db.QueryAsync(Of (elementId As Integer, childId As Integer, type As Integer))(inhoudSql, New With {.contractId = contractId}, tx)).ToHashSet
          ' UPDLOCK and HOLDLOCK keep the maxima stable until commit, so new numbers cannot
          ' collide with another transaction's.
          Const seqSql = "SELECT ISNULL(MAX(seqnr), 0), ISNULL(MAX(ordernr), 0) FROM TALTENIX.maintenance_content WITH (UPDLOCK, HOLDLOCK) WHERE contract_id = @contractId"
          Dim volgnrs = Await db.QuerySingleAsync(Of (volgnr As Double, ordernr As Double))(seqSql, New With {.contractId = contractId}, tx)
          Dim seqnr = volgnrs.volgnr
          Dim ordernr = volgnrs.ordernr

          Dim toegevoegd = 0, overgeslagen = 0
          For Each lijn In regels
            If Not aanwezig.Add((lijn.ElementId, lijn.ChildId, lijn.Type)) Then
              overgeslagen += 1
              Continue For
            End If

            ' Counters advance only for inserted lines; with a current maximum of 4 the first new
            ' line gets 5.
            seqnr += 1 : ordernr += 1
            Dim btwC = If(lijn.BtwCode <> 0 AndAlso lijn.BtwType <> 0, lijn.BtwCode, If(btw.code <> 0 AndAlso btw.type <> 0, btw.code, 5))
            Dim btwT = If(lijn.BtwCode <> 0 AndAlso lijn.BtwType <> 0, lijn.BtwType, If(btw.code <> 0 AndAlso btw.type <> 0, btw.type, 2))

            Const invulSql = "
INSERT INTO TALTENIX.maintenance_content (contract_id, element_id, call_id_element, descr_element, child_id, type, call_id_child, descr_child, seqnr, ordernr,
    quantity, costprice, salesprice, vat_code, vat_type, date_purchase, date_check, replace_date, replace_frequency, replace_buffer, guarantee,
    supplier_id, vendor, identification, workdoc, fl_component, printoncustfiche, printonuniformaty, printonworkdoc1, printonworkdoc2, printonworkdoc3, printonworkdoc4,
    user_crea, ts_crea, user_modif, ts_modif)
SELECT @contractId, @ElementId, @ECode, @EOms, @ChildId, @Type, @Code, @Oms, @s, @o, @Aantal, @Kostprijs, @Verkoopprijs, @BtwC, @BtwT,
    @Vandaag, @Vandaag, @Geen, 0, 0, 0,
    CASE WHEN @Type = 1 THEN ISNULL(m.supplier_id, 0) ELSE 0 END, CASE WHEN @Type = 1 THEN ISNULL(m.vendor_id, 0) ELSE 0 END,
    CASE WHEN @Type = 1 THEN LEFT(ISNULL(m.incert_call_id, N''), 50) ELSE N'' END,
    0, 0, 0, 0, 0, 0, 0, 0, @Wie, @Nu, @Wie, @Nu
FROM (SELECT 1 AS x) AS een LEFT JOIN TALTENIX.material AS m ON m.id = @ChildId"
            ' Lines without an element are stored with code "0" and description "leeg". Text is
            ' cut to 50 and 255 characters. Supplier, vendor and identification come from the
            ' material table only for type 1.
            Await db.ExecuteAsync(invulSql, New With {contractId, lijn.ElementId, .ECode = If(lijn.ElementId = 0, "0", Left(lijn.ElementCode, 50)), .EOms = If(lijn.ElementId = 0, "leeg", Left(lijn.ElementOmschrijving, 255)),
              .ChildId = lijn.ChildId, .Type = lijn.Type, .Code = Left(lijn.Code, 50), .Oms = Left(lijn.Omschrijving, 255), .s = seqnr, .o = ordernr, .Aantal = lijn.Aantal, .Kostprijs = lijn.Kostprijs, .Verkoopprijs = lijn.Verkoopprijs,
              .BtwC = CShort(btwC), .BtwT = CShort(btwT), .Vandaag = Date.Today, .Geen = GeenDatum, Wie, .Nu = Date.Now}, tx)
            toegevoegd += 1
          Next

          ' Any exception before this point leaves the transaction uncommitted, so disposing it
          ' rolls back every insert.
          tx.Commit()
          Return (toegevoegd, overgeslagen)
        End Using
      End Using
    End Function

  End Class

End Namespace
