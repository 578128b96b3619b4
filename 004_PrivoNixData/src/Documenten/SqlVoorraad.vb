Imports Dapper

Namespace Documenten

    ''' <summary>
    ''' Voorraadmutaties (TALTENIX.stock_location/stock_reservation) voor de verkoopdocumenten:
    ''' facturen en werkbonnen. Afboeken gebeurt van de bestedingslocatie die VoorstelSql kiest;
    ''' reserveren gebeurt enkel bij werkbonnen.
    ''' </summary>
    Partial Public Class SqlVoorraad
        Implements PrivoNix.Documenten.IVoorraad

        Private ReadOnly _db As TaltenixDatabase

        Public Sub New(db As TaltenixDatabase)
            _db = db
        End Sub

        Private Const BronFactuur As Integer = 4
        Private Const DocWerkbon As Integer = 6

        Private Const ReservatieDagen As Integer = 14

        Private Class FactuurLijn
            Public Property seq_nr As Integer
            Public Property art_id As Integer
            Public Property quantity As Double
            Public Property costprice As Double
        End Class

        Private Class Geboekt
            Public Property seq_nr As Integer
            Public Property art_id As Integer
            Public Property location_id As Integer
            Public Property position As String = ""
            Public Property quantity As Double
        End Class

        ''' <summary>
        ''' Waar de lijnen van een document staan: bij een werkbon TALTENIX.workdoc met de lijnen in
        ''' TALTENIX.workdoc_material (op workdoc_id), anders TALTENIX.delivery met de lijnen in
        ''' TALTENIX.delivery_line (op invoice_id).
        ''' </summary>
        Private Shared Function Bron(document As PrivoNix.Documenten.VoorraadDocument) As (kop As String, lijn As String, sleutel As String)
            ' Only these fixed names are put into the SQL text. sleutel is the column compared
            ' with @nummer.
            If document = PrivoNix.Documenten.VoorraadDocument.Werkbon Then
                Return ("workdoc", "workdoc_material", "workdoc_id")
            Else
                Return ("delivery", "delivery_line", "invoice_id")
            End If
        End Function

        ''' <summary>
        ''' Wat af te boeken is: artikellijnen (art_type 1) met een aantal die nog niet afgeboekt zijn.
        ''' De bestedingslocatie, in volgorde: de locatie op de lijn zelf (behalve bij een retour enkel als
        ''' het artikel daar een voorraadlijn heeft), bij een werkbon de bestelwagen van een technieker op de
        ''' werkbon als het artikel daar ligt, de voorkeurs- of standaardlocatie als het daar ligt, de plaats
        ''' waar er het meest van ligt, de voorkeurs- of standaardlocatie, en enkel bij een retour de
        ''' standaardlocatie van het bedrijf. Met slot worden de lijnen vergrendeld (UPDLOCK).
        ''' </summary>
        Private Shared Function VoorstelSql(document As PrivoNix.Documenten.VoorraadDocument, slot As Boolean, Optional retour As Boolean = False) As String
            ' The candidates are numbered 1 to 6 and TOP (1) ORDER BY o takes the lowest one
            ' present. For example, a line location with a stock line (1) wins over the van of a
            ' technician (2). Beschikbaar and Gereserveerd are summed for the chosen location and
            ' position only, with a NULL position matching an empty one.
            Dim bron = SqlVoorraad.Bron(document)
            Return $"
SELECT l.seq_nr AS Volgnr, COALESCE(NULLIF(l.call_id, N''), NULLIF(l.ref, N''), N'') AS Artikelcode, LEFT(ISNULL(CAST(l.descr AS nvarchar(max)), N''), 200) AS Omschrijving,
       ISNULL(l.quantity, 0) AS Aantal, ISNULL(p.LocatieId, 0) AS LocatieId, ISNULL(loc.location, N'') AS Locatie, ISNULL(p.Positie, N'') AS Positie,
       ISNULL((SELECT SUM(ISNULL(s.qty_on_stock, 0)) FROM TALTENIX.stock_location AS s
               WHERE s.art_id = l.art_id AND s.art_type = 1 AND s.location_id = p.LocatieId AND ISNULL(s.position, N'') = ISNULL(p.Positie, N'')), 0) AS Beschikbaar,
       ISNULL((SELECT SUM(ISNULL(r.qty_reserved, 0)) FROM TALTENIX.stock_reservation AS r
               WHERE r.art_id = l.art_id AND r.art_type = 1 AND r.location_id = p.LocatieId AND ISNULL(r.position, N'') = ISNULL(p.Positie, N'')), 0) AS Gereserveerd
FROM TALTENIX.{bron.lijn} AS l {If(slot, "WITH (UPDLOCK)", "")}
OUTER APPLY (
    -- Een locatie op de lijn zelf gaat voor; bij een werkbon dan de bestelwagen van een technieker op de werkbon
    -- (employee.location_id, zoals FWorkDoc die voorselecteert) als het artikel daar ligt; dan de voorkeurslocatie van
    -- het artikel als het daar ligt; dan de plaats waar er het meest van ligt; dan de voorkeurslocatie (ook leeg).
    -- Ligt het artikel nergens, dan geen locatie: niet afboeken (vroeger: de standaardlocatie van het bedrijf, wat daar een
    -- nieuwe negatieve lijn gaf terwijl het artikel elders lag). Enkel een retour (bijboeken) mag naar de standaardlocatie.
    SELECT TOP (1) x.LocatieId, x.Positie FROM (
        SELECT 1 AS o, l.location_id AS LocatieId, ISNULL(l.position, N'') AS Positie WHERE ISNULL(l.location_id, 0) <> 0{If(retour, "", "
            -- Enkel als het artikel daar echt een voorraadlijn heeft (gekopieerde bon, lijn uit TALTENIX/TaltenixMobile, plaats sindsdien
            -- verhuisd): anders gaf afboeken daar een nieuwe negatieve lijn terwijl het artikel elders lag (test collega).
            AND EXISTS (SELECT 1 FROM TALTENIX.stock_location AS s0 WHERE s0.art_id = l.art_id AND s0.art_type = 1
                        AND s0.location_id = l.location_id AND ISNULL(s0.position, N'') = ISNULL(l.position, N''))")}
        UNION ALL
        {If(document = PrivoNix.Documenten.VoorraadDocument.Werkbon, "SELECT 2, s.location_id, ISNULL(s.position, N'') FROM TALTENIX.workdoc_employee AS we
        INNER JOIN TALTENIX.employee AS e ON e.id = we.employee_id AND ISNULL(e.location_id, 0) <> 0
        INNER JOIN TALTENIX.stock_location AS s ON s.location_id = e.location_id AND s.art_id = l.art_id AND s.art_type = 1 AND ISNULL(s.qty_on_stock, 0) > 0
        WHERE we.workdoc_id = l.workdoc_id
        UNION ALL", "")}
        SELECT 3, s.location_id, ISNULL(s.position, N'') FROM TALTENIX.stock_location AS s
        WHERE s.art_id = l.art_id AND s.art_type = 1 AND (ISNULL(s.fl_default, 0) <> 0 OR ISNULL(s.fl_prefered, 0) <> 0) AND ISNULL(s.qty_on_stock, 0) > 0
        UNION ALL
        SELECT * FROM (SELECT TOP (1) 4 AS o, s.location_id, ISNULL(s.position, N'') AS p FROM TALTENIX.stock_location AS s
                       WHERE s.art_id = l.art_id AND s.art_type = 1 AND ISNULL(s.qty_on_stock, 0) > 0 ORDER BY s.qty_on_stock DESC) AS meest
        UNION ALL
        SELECT 5, s.location_id, ISNULL(s.position, N'') FROM TALTENIX.stock_location AS s
        WHERE s.art_id = l.art_id AND s.art_type = 1 AND (ISNULL(s.fl_default, 0) <> 0 OR ISNULL(s.fl_prefered, 0) <> 0)
        {If(retour, "UNION ALL
        SELECT 6, id, N'' FROM TALTENIX.location WHERE ISNULL(fl_default, 0) <> 0", "")}) AS x
    ORDER BY x.o) AS p
LEFT JOIN TALTENIX.location AS loc ON loc.id = p.LocatieId
WHERE l.{bron.sleutel} = @nummer AND ISNULL(l.stock, 0) = 0 AND ISNULL(l.art_type, 0) = 1 AND ISNULL(l.art_id, 0) <> 0 AND ISNULL(l.quantity, 0) <> 0
ORDER BY l.seq_nr"
        End Function

        ''' <summary>
        ''' Wat van een document nog niet geleverd is: artikellijnen (art_type 1 of 3) met een restant die
        ''' doorgeboekt zijn (transfer_type &lt;&gt; 0), of niet in nabestelling staan en geen stock = 2 hebben
        ''' (bij een werkbon ook niet gereserveerd of besteld). De locatie: waar het vandaan kwam, anders de
        ''' standaardlocatie van het artikel, anders die van het bedrijf. Met slot worden de lijnen vergrendeld.
        ''' </summary>
        Private Shared Function RestantSql(document As PrivoNix.Documenten.VoorraadDocument, slot As Boolean) As String
            Dim bron = SqlVoorraad.Bron(document)
            ' The extra fl_reserved and order conditions apply only to work orders, because the
            ' SQL names those columns only for workdoc_material.
            Dim werkbon = document = PrivoNix.Documenten.VoorraadDocument.Werkbon
            ' The WHERE requires quantity > 0 and quantity_delivered < quantity, so Restant is
            ' always positive: 10 ordered with 4 delivered gives 6. A line with transfer_type <> 0
            ' is listed even when it is on backorder or has stock = 2.
            Return $"
SELECT l.seq_nr AS Volgnr, COALESCE(NULLIF(l.call_id, N''), NULLIF(l.ref, N''), N'') AS Artikelcode, LEFT(ISNULL(CAST(l.descr AS nvarchar(max)), N''), 200) AS Omschrijving,
       ISNULL(l.quantity, 0) AS Aantal, ISNULL(l.quantity_delivered, 0) AS Doorgeboekt, ISNULL(l.quantity, 0) - ISNULL(l.quantity_delivered, 0) AS Restant,
       CAST(CASE WHEN ISNULL(l.transfer_type, 0) <> 0 THEN 1 ELSE 0 END AS bit) AS IsDoorgeboekt,
       CAST(CASE WHEN ISNULL(l.stock, 0) = 1 AND ISNULL(l.location_id, 0) <> 0 THEN 1 ELSE 0 END AS bit) AS VanVoorraad,
       ISNULL(p.LocatieId, 0) AS LocatieId, ISNULL(loc.location, N'') AS Locatie, ISNULL(p.Positie, N'') AS Positie
FROM TALTENIX.{bron.lijn} AS l {If(slot, "WITH (UPDLOCK)", "")}
OUTER APPLY (
    -- Waar het vandaan kwam (afgeboekt), anders de standaardlocatie van het artikel (GetDefaultArticleLocation), anders die van de voorraad.
    SELECT TOP (1) x.LocatieId, x.Positie FROM (
        SELECT 1 AS o, l.location_id AS LocatieId, ISNULL(l.position, N'') AS Positie WHERE ISNULL(l.stock, 0) = 1 AND ISNULL(l.location_id, 0) <> 0
        UNION ALL
        SELECT 2, s.location_id, ISNULL(s.position, N'') FROM TALTENIX.stock_location AS s
        WHERE s.art_id = l.art_id AND s.art_type = l.art_type AND ISNULL(s.fl_default, 0) <> 0
        UNION ALL
        SELECT 3, id, N'' FROM TALTENIX.location WHERE ISNULL(fl_default, 0) <> 0) AS x
    ORDER BY x.o) AS p
LEFT JOIN TALTENIX.location AS loc ON loc.id = p.LocatieId
WHERE l.{bron.sleutel} = @nummer AND ISNULL(l.art_id, 0) <> 0 AND ISNULL(l.art_type, 0) IN (1, 3)
  AND ISNULL(l.quantity, 0) > 0 AND ISNULL(l.quantity_delivered, 0) < ISNULL(l.quantity, 0)
  AND (ISNULL(l.transfer_type, 0) <> 0
       OR (ISNULL(l.backorder, 0) = 0 AND ISNULL(l.stock, 0) <> 2{If(werkbon, " AND ISNULL(l.fl_reserved, 0) = 0 AND ISNULL(l.[order], 0) = 0", "")}))
ORDER BY l.seq_nr"
        End Function

        ''' <summary>
        ''' Returns the number of reserved lines and an error text. When the text is not empty,
        ''' nothing has been committed.
        ''' </summary>
        Public Async Function ReserverenAsync(werkbon As String) As Task(Of (Integer, String)) Implements PrivoNix.Documenten.IVoorraad.ReserverenAsync
            Using connection = Await _db.OpenAsync()
                Using transaction = connection.BeginTransaction()
                    ' UPDLOCK holds the work order row until commit or rollback, so two
                    ' reservations for the same work order run one after the other. A missing row
                    ' gives Nothing. An existing row with no relation_id gives 0, which is not
                    ' Nothing.
                    Dim relatieId = Await connection.ExecuteScalarAsync(Of Integer?)("SELECT ISNULL(relation_id, 0) FROM TALTENIX.workdoc WITH (UPDLOCK) WHERE id = @werkbon",
                        New With {.werkbon = werkbon}, transaction)
                    ' There is no explicit rollback here. Disposing the uncommitted transaction at
                    ' the end of the Using block rolls it back and releases the lock.
                    If relatieId Is Nothing Then Return (0, "de werkbon bestaat niet")

                    ' slot:=True locks the selected lines until commit, so a parallel call cannot
                    ' pick the same lines. retour is left False: a location on the line counts
                    ' only if the article has a stock line there, and there is no fallback to the
                    ' company default. A line whose article has no stock line anywhere comes back
                    ' with LocatieId 0.
                    Dim lijnen = (Await connection.QueryAsync(Of PrivoNix.Documenten.VoorraadLijn)(
                        VoorstelSql(PrivoNix.Documenten.VoorraadDocument.Werkbon, slot:=True), New With {.nummer = werkbon}, transaction)).ToList()
                    ' No rows means no article line with a quantity has stock = 0 any more.
                    If lijnen.Count = 0 Then Return (0, "er is geen materiaal meer te reserveren")
                    ' Lines without a location are skipped, not reserved. With three lines of
                    ' which one has LocatieId 0, two are reserved and 2 is returned.
                    lijnen = lijnen.Where(Function(l) l.LocatieId <> 0).ToList()
                    If lijnen.Count = 0 Then
                        transaction.Rollback()
                        Return (0, "geen van die artikels ligt in voorraad")
                    End If

                    ' All lines are reserved in the same transaction. If one call throws, Commit
                    ' is never reached and every earlier line is undone as well.
                    For Each lijn In lijnen
                        Await ReserveerLijnAsync(connection, transaction, werkbon, relatieId.Value, lijn)
                    Next

                    transaction.Commit()
                    ' The count is the number of lines actually reserved, and the empty message
                    ' means success.
                    Return (lijnen.Count, "")
                End Using
            End Using
        End Function

    End Class

End Namespace
