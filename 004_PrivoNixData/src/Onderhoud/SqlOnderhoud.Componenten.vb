' Lists due maintenance visits and saves or deletes the components of a maintenance contract in
' the TALTENIX tables, each call opening its own connection through _db. A due visit is a service
' row with no work document, dated on or before a cutoff, on an active contract. Saving a
' component either inserts it with sequence and order numbers above the contract's current maxima,
' or updates the row found by its sequence number plus the element, child and type it had when
' loaded. After a committed save those old keys take the new values, and update and delete both
' rely on them to locate the row.
Imports PrivoNix.Onderhoud
Imports PrivoNix.Lijsten
Imports Dapper

Namespace Onderhoud
Partial Public Class SqlOnderhoud
    ''' <summary>
    ''' Only the date part of totEnMet is used, so every visit on the cutoff day is included. At
    ''' most 2000 rows come back, ordered by date then contract, and the query may run for 60
    ''' seconds. Missing text, customer or route lookups come back as empty strings.
    ''' </summary>
    Public Async Function OpenBeurtenAsync(totEnMet As DateTime) As Task(Of List(Of OnderhoudBeurt)) Implements IOnderhoud.OpenBeurtenAsync
        Using cn = Await _db.OpenAsync()
            Dim result = Await cn.QueryAsync(Of OnderhoudBeurt)($"
SELECT TOP (2000) s.[date] AS Datum, s.contract_id AS ContractId, ISNULL(m.rel_name, N'') AS Klant, ISNULL(m.rel_city, N'') AS Gemeente,
       ISNULL(CAST(t.txt AS nvarchar(300)), N'') AS Omschrijving, ISNULL(rc.descr_l1, N'') AS Route
FROM TALTENIX.maintenance_services AS s
JOIN TALTENIX.maintenance AS m ON m.id = s.contract_id
LEFT JOIN TALTENIX.txt AS t ON t.txt_id = m.workdescr AND ISNULL(m.workdescr, 0) <> 0
LEFT JOIN {_db.Sys}code AS rc ON rc.code = 78 AND rc.value = m.route AND ISNULL(m.route, 0) <> 0
WHERE ISNULL(s.workdoc_id, N'') = N'' AND s.[date] <= @totEnMet AND ISNULL(m.fl_active, 0) = 1
ORDER BY s.[date], s.contract_id", New With {.totEnMet = totEnMet.Date}, Nothing, 60)
            Return result.ToList
        End Using
    End Function

    Public Async Function ComponentBewaarAsync(contractId As String, c As OnderhoudComponent) As Task Implements IOnderhoud.ComponentBewaarAsync
        ' A blank or whitespace-only description is rejected before any connection is opened.
        If String.IsNullOrWhiteSpace(c.Omschrijving) Then Throw New InvalidOperationException("Geef het middel een omschrijving.")

        Using cn = Await _db.OpenAsync()
            Using tx = cn.BeginTransaction()
                Dim p As New DynamicParameters
                ' Text values are cut to 50 or 255 characters with Left. Dates go through DbDatum.
                ' The same user and timestamp serve both insert and update.
                p.AddDynamicParams(New With {
                    .contractId = contractId,
                    .ElementId = c.ElementId, .ElementCode = Left(c.ElementCode, 50),
                    .ElementOmschrijving = Left(c.ElementOmschrijving, 255),
                    .ChildId = c.ChildId, .Type = c.Type, .Code = Left(c.Code, 50),
                    .Omschrijving = Left(c.Omschrijving.Trim, 255),
                    .Aantal = c.Aantal, .Kostprijs = c.Kostprijs, .Verkoopprijs = c.Verkoopprijs,
                    .BtwCode = CShort(c.BtwCode), .BtwType = CShort(c.BtwType),
                    .Aankoop = DbDatum(c.Aankoopdatum), .Nazicht = DbDatum(c.Nazicht),
                    .Vervangen = DbDatum(c.VervangenOp), .Frequentie = c.Frequentie,
                    .Buffer = c.Buffer, .Garantie = c.Garantie,
                    .Serienummer = Left(c.Serienummer, 50),
                    .Erkenning = Left(c.Erkenningsnummer, 50),
                    .Opmerking = Left(c.Opmerking.Trim, 255),
                    .Werkbon = c.Werkbon, .Wisselstuk = c.Wisselstuk,
                    .Wie = Wie, .Nu = Date.Now})
                If c.Nieuw Then
                    ' Volgnr vaststellen: groter dan de momenteel grootste
                    Dim v = Await cn.QuerySingleAsync(Of (Double, Double))("SELECT ISNULL(MAX(seqnr), 0), ISNULL(MAX(ordernr), 0) FROM TALTENIX.maintenance_content WITH (UPDLOCK, HOLDLOCK) WHERE contract_id = @contractId", New With {.contractId = contractId}, tx)
                    c.Volgnr = v.Item1 + 1
                    c.Volgorde = v.Item2 + 1
                    p.Add("Volgnr", c.Volgnr)
                    p.Add("Volgorde", c.Volgorde)
                    ' The six print flags start at 0. Creation and modification user and time get
                    ' the same values.
                    Await cn.ExecuteAsync($"
INSERT INTO TALTENIX.maintenance_content (contract_id, element_id, call_id_element, descr_element, child_id, type, call_id_child, descr_child, seqnr, ordernr,
    quantity, costprice, salesprice, vat_code, vat_type, date_purchase, date_check, replace_date, replace_frequency, replace_buffer, guarantee,
    serial_number, identification, remark, workdoc, fl_component, printoncustfiche, printonuniformaty, printonworkdoc1, printonworkdoc2, printonworkdoc3, printonworkdoc4,
    user_crea, ts_crea, user_modif, ts_modif)
VALUES (@contractId, @ElementId, @ElementCode, @ElementOmschrijving, @ChildId, @Type, @Code, @Omschrijving, @Volgnr, @Volgorde,
    @Aantal, @Kostprijs, @Verkoopprijs, @BtwCode, @BtwType, @Aankoop, @Nazicht, @Vervangen, @Frequentie, @Buffer, @Garantie,
    @Serienummer, @Erkenning, @Opmerking, @Werkbon, @Wisselstuk, 0, 0, 0, 0, 0, 0, @Wie, @Nu, @Wie, @Nu)", p, tx)
                Else
                    p.Add("Volgnr", c.Volgnr)
                    p.Add("OudElement", c.OudElementId)
                    p.Add("OudChild", c.OudChildId)
                    p.Add("OudType", c.OudType)
                    ' The WHERE clause uses the old element, child and type, so the row is still
                    ' found when the user has changed those fields.
                    Dim result = Await cn.ExecuteAsync($"
UPDATE TALTENIX.maintenance_content SET element_id = @ElementId, call_id_element = @ElementCode, descr_element = @ElementOmschrijving,
    child_id = @ChildId, type = @Type, call_id_child = @Code, descr_child = @Omschrijving, quantity = @Aantal, costprice = @Kostprijs, salesprice = @Verkoopprijs,
    vat_code = @BtwCode, vat_type = @BtwType, date_purchase = @Aankoop, date_check = @Nazicht, replace_date = @Vervangen, replace_frequency = @Frequentie,
    replace_buffer = @Buffer, guarantee = @Garantie, serial_number = @Serienummer, identification = @Erkenning, remark = @Opmerking,
    workdoc = @Werkbon, fl_component = @Wisselstuk, user_modif = @Wie, ts_modif = @Nu
WHERE contract_id = @contractId AND seqnr = @Volgnr AND element_id = @OudElement AND child_id = @OudChild AND type = @OudType", p, tx)
                    ' Zero affected rows means the row was changed or removed elsewhere. Throwing
                    ' here leaves the transaction uncommitted, so it is rolled back when disposed.
                    If result <> 1 Then Throw New InvalidOperationException("Deze component bestaat niet meer (gewijzigd in TALTENIX?). Open het contract opnieuw.")
                End If
                tx.Commit()

                ' The keys are updated only after commit, so a failed save keeps the old keys for
                ' a retry.
                c.OudElementId = c.ElementId
                c.OudChildId = c.ChildId
                c.OudType = c.Type
            End Using
        End Using
    End Function

    Public Async Function ComponentVerwijderAsync(contractId As String, c As OnderhoudComponent) As Task Implements IOnderhoud.ComponentVerwijderAsync
        ' A component that was never saved has no row, so there is nothing to delete.
        If c.Nieuw Then Return
        Using cn = Await _db.OpenAsync()
            ' The delete uses no transaction, and a row that is already gone is not reported.
            Await cn.ExecuteAsync("DELETE FROM TALTENIX.maintenance_content WHERE contract_id = @contractId AND seqnr = @Volgnr AND element_id = @OudElementId AND child_id = @OudChildId AND type = @OudType", New With {.contractId = contractId, .Volgnr = c.Volgnr, .OudElementId = c.OudElementId, .OudChildId = c.OudChildId, .OudType = c.OudType})
        End Using
    End Function
End Class
End Namespace
