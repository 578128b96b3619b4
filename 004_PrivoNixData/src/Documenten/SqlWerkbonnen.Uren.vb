' Saves the labour lines of one work document inside the caller's connection and transaction, then
' can recompute that document's total price. BewaarUrenAsync reads the stored rows of
' workdoc_labor once and compares them with the document's labour lines. It deletes rows that are
' gone, inserts lines without a sequence number and updates the others, then hands the kept
' sequence numbers to Lijnvolgorde.ZetAsync for ordering. TotaalAsync reads workdoc_labor and
' workdoc_material as they stand in the same transaction, so it reflects labour changes only when
' it runs after them.
Option Strict On
Imports Dapper
Imports PrivoNix.Documenten
Imports PrivoNix.Data.Relaties
Imports Microsoft.Data.SqlClient

Namespace Documenten

Partial Public Class SqlWerkbonnen
    Implements IWerkbonnen


    ''' <summary>
    ''' Bewaart de uren-lijnen van een werkbon.
    ''' 
    ''' Bestaande uren-lijnen die niet meer op de werkbon staan, worden verwijderd, tenzij
    ''' ze al doorgeboekt zijn: dan komt een foutmelding terug. Nieuwe lijnen worden
    ''' toegevoegd, bestaande en nog niet doorgeboekte lijnen worden bijgewerkt, en daarna
    ''' wordt de volgorde van de behouden lijnen gezet. Een lege tekst betekent succes.
    ''' </summary>
    Private Async Function BewaarUrenAsync(conn As SqlConnection, tx As SqlTransaction,
                                           nummer As String, identiteit As Integer, w As Werkbon,
                                           vatType As Integer, vatCode As Integer) As Task(Of String)

        ' Alleen de uren-lijnen.
        Dim urenLijnen = w.Lijnen.Where(Function(l) l.IsUren).ToList()

        ' A NULL transfer_type reads as 0 (not yet transferred), and stock is a constant 0 so the
        ' rows fit BestaandeLijn.
        Dim bestaandeRijen = Await conn.QueryAsync(Of BestaandeLijn)(
            "SELECT seq_nr, ISNULL(transfer_type, 0) AS transfer_type, 0 AS stock FROM TALTENIX.workdoc_labor WHERE workdoc_id = @nummer",
            New With {nummer}, tx)
        ' Keyed by seq_nr; two stored rows with the same seq_nr for one document would make
        ' ToDictionary throw.
        Dim bestaande = bestaandeRijen.ToDictionary(Function(l) l.seq_nr)
        ' Sequence number 0 marks a new line, so new lines are kept out of the set that protects
        ' stored rows from deletion.
        Dim volgnrs = New HashSet(Of Integer)(urenLijnen.
            Where(Function(l) l.Volgnr <> 0).Select(Function(l) l.Volgnr))

        ' Bestaande lijnen die niet meer op de werkbon staan, verwijderen.
        For Each lijn In bestaande.Values.
                Where(Function(l) Not volgnrs.Contains(l.seq_nr))
            If lijn.transfer_type <> 0 Then
                ' Any deletes already run earlier in this loop stay in the transaction; the
                ' returned message is the only signal to the caller.
                Return $"Urenlijn {lijn.seq_nr} is al doorgeboekt en kan niet verwijderd worden."
            End If
            Await conn.ExecuteAsync(
                "DELETE FROM TALTENIX.workdoc_labor WHERE workdoc_id = @nummer AND seq_nr = @seq",
                New With {nummer, .seq = lijn.seq_nr}, tx)
        Next

        ' Collects the sequence numbers that stay on the document, in document order, for the
        ' final ordering call.
        Dim behouden As New List(Of Integer)

        For Each lijn In urenLijnen
            ' The total is rounded half away from zero, e.g. 2.5 hours at 41.25 is 103.125, stored
            ' as 103.13; a BTW code of 0 falls back to the vatCode argument.
            Dim parameters As New DynamicParameters(New With {
                nummer,
                .werkbon = identiteit,
                .werknemer = lijn.WerknemerId,
                .arbeid = lijn.ArtikelId,
                .soort = lijn.Uursoort,
                .datum = If(lijn.Datum, w.Datum).Date,
                .uren = lijn.Aantal,
                .prijs = lijn.Eenheidsprijs,
                .totaal = Math.Round(lijn.Aantal * lijn.Eenheidsprijs, 2, MidpointRounding.AwayFromZero),
                .descr = RelatieHulp.Kort(If(lijn.Omschrijving, ""), 255),
                .vatcode = If(lijn.BtwCode <> 0, lijn.BtwCode, vatCode),
                .vattype = vatType,
                .gebruiker = _db.Gebruiker})
            ' Times are stored as DateTime values on the fixed day 1899-12-30 with hours and
            ' minutes only. For example, 08:30:45 becomes 1899-12-30 08:30 and a missing time
            ' becomes the bare day.
            For Each tijd In {("van1", lijn.Van1), ("tot1", lijn.Tot1), ("van2", lijn.Van2), ("tot2", lijn.Tot2)}
                parameters.Add(tijd.Item1,
                    If(Not tijd.Item2.HasValue,
                       New DateTime(1899, 12, 30),
                       New DateTime(1899, 12, 30).Add(New TimeSpan(tijd.Item2.Value.Hours, tijd.Item2.Value.Minutes, 0))),
                    DbType.DateTime)
            Next
            ' A transport type of 0 is stored as 4, and the km total is only computed when
            ' kilometres are invoiced, e.g. 12 km at 0.35 gives 4.2, otherwise 0.
            parameters.AddDynamicParams(New With {
                .lang = If(lijn.Toelichting, ""),
                .langFactuur = lijn.ToelichtingOpFactuur,
                .contract = lijn.ContractId,
                .vervoer = If(lijn.Vervoer = 0, 4, lijn.Vervoer),
                .km = lijn.Km,
                .kmprijs = lijn.KmPrijs,
                .forfait = lijn.Forfait,
                .kmfact = lijn.KmFactureren,
                .kmtotaal = If(lijn.KmFactureren, Math.Round(lijn.Km * lijn.KmPrijs, 2, MidpointRounding.AwayFromZero), 0.0)})

            If lijn.Volgnr = 0 Then
                ' Toevoeging
                parameters.Add("seq", Await Nummering.MaxPlusEenAsync(conn, tx, "TALTENIX.workdoc_labor", "seq_nr", 1, "workdoc_id = @nummer", New With {nummer}))
                ' New lines join the kept list under the sequence number just taken, so the
                ' ordering call includes them.
                behouden.Add(parameters.Get(Of Integer)("seq"))
                parameters.Add("identiteit", Await VolgendeIdentiteitAsync(conn, tx, "workdoc_labor", "TALTENIX.workdoc_labor"))

                ' Selecting from a one-row table LEFT JOINed to labor inserts the row even when
                ' the labour id is unknown; account then becomes an empty string and project_stage
                ' becomes 0. Distance and totalkm both get @km, and a contract of 0 is stored as
                ' NULL.
                Await conn.ExecuteAsync("
INSERT INTO TALTENIX.workdoc_labor (
    workdoc_id, id_workdoc, id_identity, seq_nr, [date], employee_id, hours, h_from_1, h_to_1, h_from_2, h_to_2,
    labor_id, labor_type, transport_type, labor_descr, labor_descr_long, fl_printlonglabordescr, salesprice, totalsalesprice,
    fixtransport, distance, totalkm, km_salesprice, km_totalsalesprice, fl_invoice, fl_kminvoice, validation_type,
    vatcode, vattype, account, project_stage, contract_id, estimate_id, estimate_seq_nr, transfer_type, transfer_id,
    ts_crea, user_crea, ts_modif, user_modif)
SELECT
    @nummer, @werkbon, @identiteit, @seq, @datum, @werknemer, @uren, @van1, @tot1, @van2, @tot2,
    @arbeid, @soort, @vervoer, @descr, @lang, @langFactuur, @prijs, @totaal,
    @forfait, @km, @km, @kmprijs, @kmtotaal, 1, @kmfact, 0,
    @vatcode, @vattype, LEFT(ISNULL(a.account_sales, N''), 50), ISNULL(a.project_stage, 0), NULLIF(@contract, 0), N'', 0, 0, N'',
    GETDATE(), @gebruiker, GETDATE(), @gebruiker
FROM (SELECT 1 AS x) AS een LEFT JOIN TALTENIX.labor AS a ON a.id = @arbeid",
    parameters, tx)

            Else
                Dim bestaand As BestaandeLijn = Nothing
                ' A sequence number not among the stored rows is skipped: it is neither inserted
                ' nor kept, so it drops out of the ordering.
                If Not bestaande.TryGetValue(lijn.Volgnr, bestaand) Then
                    Continue For
                End If
                ' Added before the transfer check so that transferred lines keep their place in
                ' the order even though they are not updated.
                behouden.Add(lijn.Volgnr)
                If bestaand.transfer_type <> 0 Then
                    ' Reeds doorgeboekte uren blijven ongewijzigd.
                    Continue For
                End If

                parameters.Add("seq", lijn.Volgnr)

                ' The update leaves labor_id, labor_type, vattype, account and the creation fields
                ' as they were.
                Await conn.ExecuteAsync("
UPDATE TALTENIX.workdoc_labor SET
    [date] = @datum, employee_id = @werknemer, hours = @uren, salesprice = @prijs, totalsalesprice = @totaal,
    h_from_1 = @van1, h_to_1 = @tot1, h_from_2 = @van2, h_to_2 = @tot2, contract_id = NULLIF(@contract, 0),
    transport_type = @vervoer, distance = @km, totalkm = @km, km_salesprice = @kmprijs, km_totalsalesprice = @kmtotaal, fixtransport = @forfait, fl_kminvoice = @kmfact,
    -- Een lege omschrijving toont de arbeid; ongewijzigd blijft ze leeg, zoals TALTENIX ze liet.
    labor_descr = CASE WHEN ISNULL(labor_descr, N'') = N'' AND @descr = ISNULL((SELECT descr_l1 FROM TALTENIX.labor WHERE id = labor_id), N'Uren') THEN labor_descr ELSE @descr END,
    labor_descr_long = @lang, fl_printlonglabordescr = @langFactuur,
    vatcode = @vatcode, ts_modif = GETDATE(), user_modif = @gebruiker
WHERE workdoc_id = @nummer AND seq_nr = @seq",
                parameters, tx)
            End If
        Next

        ' De volgorde van de behouden uren-lijnen zetten.
        Await Lijnvolgorde.ZetAsync(conn, tx, "TALTENIX.workdoc_labor",
            "workdoc_id = @nummer", New With {nummer}, behouden, Nothing, Nothing)
        Return ""
    End Function


    ''' <summary>
    ''' Zet total_price op de som van de materiaallijnen (na klantenkorting) plus de
    ''' uren, het forfaitair vervoer en de gefactureerde kilometers.
    ''' </summary>
    Private Shared Async Function TotaalAsync(conn As SqlConnection, tx As SqlTransaction,
                                              nummer As String) As Task
        ' Only the material sum gets the customer discount, NULLs count as 0, and kilometres count
        ' only when fl_kminvoice is set. For example, material 2 × (10 + 0.5) = 21 less 10% is
        ' 18.9; adding labour 103.13, fixed transport 5 and invoiced km 4.2 gives 131.23.
        Await conn.ExecuteAsync("
UPDATE w SET total_price = ROUND(
    ISNULL((SELECT SUM(ISNULL(m.quantity, 0) * (ISNULL(m.unit_price, 0) + ISNULL(m.recupel_excl, 0) + ISNULL(m.auvibel, 0) + ISNULL(m.bebat, 0)))
            FROM TALTENIX.workdoc_material AS m WHERE m.workdoc_id = w.id), 0) * (1 - ISNULL(w.customer_discount, 0) / 100)
  + ISNULL((SELECT SUM(ISNULL(l.totalsalesprice, 0) + ISNULL(l.fixtransport, 0) + CASE WHEN ISNULL(l.fl_kminvoice, 0) <> 0 THEN ISNULL(l.km_totalsalesprice, 0) ELSE 0 END)
            FROM TALTENIX.workdoc_labor AS l WHERE l.workdoc_id = w.id), 0), 2)
FROM TALTENIX.workdoc AS w WHERE w.id = @nummer", New With {nummer}, tx)
    End Function


End Class

End Namespace
