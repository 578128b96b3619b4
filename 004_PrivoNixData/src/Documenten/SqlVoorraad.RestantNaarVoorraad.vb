' Returns the not-yet-delivered remainder of each line of a delivery note or take-back document to
' stock in one transaction. Bron picks the header table, the line table and the line column that
' points to the header. The header is read and locked first and checked, then the remainder lines
' are loaded and validated. Each line is then booked through BoekAsync and its quantities
' adjusted. The document totals are recalculated before commit, and any early return or exception
' leaves the transaction uncommitted.
Imports PrivoNix.Documenten
Imports Microsoft.Data.SqlClient
Imports Dapper

Namespace Documenten
Partial Public Class SqlVoorraad
    Implements PrivoNix.Documenten.IVoorraad

    ''' <summary>
    ''' Boekt voor elke lijn van het document het nog niet geleverde restant terug in de voorraad
    ''' en past daarna de hoeveelheden van de lijnen en de totalen van het document aan.
    ''' </summary>
    ''' <param name="nummer">Document waarop de lijnen zich bevinden</param>
    ''' <returns>
    ''' Aantal geboekte lijnen, of 0 met een foutboodschap als er niets geboekt kon worden
    ''' </returns>
    Public Async Function RestantNaarVoorraadAsync(document As VoorraadDocument, nummer As String) As Task(Of (Integer, String)) Implements IVoorraad.RestantNaarVoorraadAsync
        Dim bronTabellen = Bron(document)
        ' True only for Terugneming; it selects the column names in the header query and which
        ' total recalculation runs at the end.
        Dim retour = document = VoorraadDocument.Terugneming

        Dim gebruiker As String

        Using connection = Await _db.OpenAsync()
            Using Transaction = connection.BeginTransaction()

                ' The constant 1 marks a found row, because QuerySingleOrDefault yields a default
                ' tuple with existing = 0 when no header exists. UPDLOCK keeps the header row
                ' locked until commit, so two callers cannot book the same remainder twice.
                Dim kop = Await connection.QuerySingleOrDefaultAsync(Of (relationId As Integer, existing As Integer, hasReturnment As Boolean, isKilled As Boolean, recdate As Date?))(
                    $"SELECT ISNULL(relation_id, 0), 1,
                                 {If(retour, "CAST(0 AS bit)", "CAST(ISNULL(fl_returnmentDoc, 0) AS bit)")},
                                 CAST(ISNULL({If(retour, "fl_canceled", "fl_cancelled")}, 0) AS bit), CAST([date] AS date)
                          FROM TALTENIX.{bronTabellen.Item1} WITH (UPDLOCK) WHERE id = @nummer",
                    New With {Key .nummer = nummer},
                    transaction:=Transaction)
                If kop.existing = 0 Then Return (0, "het document bestaat niet")

                ' Take-back documents never report this, since their query returns a constant 0
                ' for this column.
                If kop.hasReturnment Then Return (0, $"op een terugnamebon komen de goederen al terug in de voorraad")
                If kop.isKilled Then Return (0, $"de {If(retour, "werkbon", "leveringsbon")} is geannuleerd")

                Dim lijnen = Await connection.QueryAsync(Of RestantLijn)(RestantSql(document, True), New With {Key .nummer = nummer}, transaction:=Transaction)
                Dim restanten = lijnen.ToList

                '' Controle van de lijnen
                If restanten.Count = 0 Then Return (0, "er is geen restant: elke lijn is volledig doorgeboekt, of wacht nog op een levering of reservatie")
                ' One line without a location stops the whole document before anything is booked,
                ' so no partial booking happens.
                Dim zonderLocatie = restanten.FirstOrDefault(Function(l) l.LocatieId = 0)
                If zonderLocatie IsNot Nothing Then Return (0, $"lijn {zonderLocatie.Volgnr} ({zonderLocatie.Artikelcode}) heeft geen voorraadlocatie: geef het artikel een standaardlocatie, of duid een standaardlocatie van de voorraad aan")

                '' boek de levering
                gebruiker = _db.Gebruiker
                For Each lijn In restanten


                    ' QuerySingle throws if the line row is missing or duplicated, and the
                    ' exception leaves the transaction uncommitted.
                    Dim art = Await connection.QuerySingleAsync(Of (artId As Integer, artType As Integer, costPrice As Double))(
                                $"SELECT art_id, art_type, ISNULL(costprice, 0) FROM TALTENIX.{bronTabellen.Item2} WHERE {bronTabellen.Item3} = @nummer AND seq_nr = @Volgnr",
                                New With {Key .nummer = nummer, Key .Volgnr = lijn.Volgnr},
                                transaction:=Transaction)
                    Await BoekAsync(connection, Transaction,
                        art.artId, art.artType, lijn.LocatieId, lijn.Positie,
                        CInt(document), nummer, kop.relationId, art.costPrice, lijn.Restant, gebruiker,
                        0, False, Nothing, Nothing, "", "")

                    ' Both branches make quantity and quantity_delivered equal. With quantity 10,
                    ' delivered 6 and a remainder of 4, a posted line becomes delivered 10, while
                    ' any other line is reduced to quantity 6.
                    If lijn.IsDoorgeboekt Then
                        Await connection.ExecuteAsync($"
UPDATE TALTENIX.{bronTabellen.Item2} SET quantity_delivered = ISNULL(quantity, 0), backorder = 0, ts_modif = GETDATE(), user_modif = @gebruiker
WHERE {bronTabellen.Item3} = @nummer AND seq_nr = @Volgnr",
                            New With {Key .nummer = nummer, Key .Volgnr = lijn.Volgnr, Key .gebruiker = gebruiker},
                            transaction:=Transaction)
                    Else
                        Await connection.ExecuteAsync($"
UPDATE TALTENIX.{bronTabellen.Item2} SET quantity = ISNULL(quantity_delivered, 0), ts_modif = GETDATE(), user_modif = @gebruiker
WHERE {bronTabellen.Item3} = @nummer AND seq_nr = @Volgnr",
                            New With {Key .nummer = nummer, Key .Volgnr = lijn.Volgnr, Key .gebruiker = gebruiker},
                            transaction:=Transaction)
                    End If
                Next


                If retour Then
                    ' The total is material quantity times unit price plus surcharges, less the
                    ' customer discount percentage, plus labour totals, rounded to 2 decimals. For
                    ' example, 2 × (10 + 0.5) = 21, less 10% gives 18.9, and adding 50 labour
                    ' gives 68.9.
                    Await connection.ExecuteAsync("
UPDATE w SET total_price = ROUND(
    ISNULL((SELECT SUM(ISNULL(m.quantity, 0) * (ISNULL(m.unit_price, 0) + ISNULL(m.recupel_excl, 0) + ISNULL(m.auvibel, 0) + ISNULL(m.bebat, 0)))
            FROM TALTENIX.workdoc_material AS m WHERE m.workdoc_id = w.id), 0) * (1 - ISNULL(w.customer_discount, 0) / 100)
  + ISNULL((SELECT SUM(ISNULL(l.totalsalesprice, 0) + ISNULL(l.fixtransport, 0) + CASE WHEN ISNULL(l.fl_kminvoice, 0) <> 0 THEN ISNULL(l.km_totalsalesprice, 0) ELSE 0 END)
            FROM TALTENIX.workdoc_labor AS l WHERE l.workdoc_id = w.id), 0), 2),
    ts_modif = GETDATE(), user_modif = @gebruiker
FROM TALTENIX.workdoc AS w WHERE w.id = @nummer",
                        New With {Key .nummer = nummer, Key .gebruiker = gebruiker},
                        transaction:=Transaction)
                Else
                    Dim system = Await connection.QuerySingleOrDefaultAsync(Of (doRound As Boolean?, dateMini As Date?))(
                            "SELECT TOP (1) CAST(fl_delivery_roundTo2Decimals AS bit), dt_delivery_roundTo2Decimals FROM TALTENIX.[system]",
                            transaction:=Transaction)
                    ' Rounding applies only when the system flag is set and there is either no
                    ' start date or the document date is on or after it; a missing document date
                    ' counts as today.
                    Dim roundTo2Decimals = (system.doRound.GetValueOrDefault AndAlso (Not system.dateMini.HasValue OrElse (kop.recdate.GetValueOrDefault(Date.Today) >= system.dateMini.Value.Date)))
                    Await SqlLeveringsbonnen.TotalenAsync(connection, Transaction, nummer, roundTo2Decimals)

                    Await connection.ExecuteAsync(
                        "UPDATE TALTENIX.delivery SET ts_modif = GETDATE(), user_modif = @gebruiker WHERE id = @nummer",
                        New With {Key .nummer = nummer, Key .gebruiker = gebruiker},
                        transaction:=Transaction)
                End If

                ' Commit comes only after every line and the totals are written. Any earlier
                ' return or exception disposes the transaction without committing it.
                Transaction.Commit()


                ' The count is the number of remainder lines booked, and the empty string means no
                ' error.
                Return (restanten.Count, "")
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Reads the proposed lines without a transaction or locks, so the result can differ from what
    ''' a later RestantNaarVoorraadAsync books.
    ''' </summary>
    Public Async Function VoorstelAsync(document As VoorraadDocument, nummer As String) As Task(Of List(Of VoorraadLijn)) Implements IVoorraad.VoorstelAsync
        Using connection = Await _db.OpenAsync()
            Dim result = Await connection.QueryAsync(Of VoorraadLijn)(
                        VoorstelSql(document, False, False), New With {Key .nummer = nummer})

            Return result.ToList
        End Using
    End Function
End Class
End Namespace
