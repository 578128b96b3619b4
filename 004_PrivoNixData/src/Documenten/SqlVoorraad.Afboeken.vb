' Books stock movements for a document's lines inside one transaction and reports how many lines
' were booked, or a reason why none were. The header row is read under an update lock, and the
' lines come from VoorstelSql. Each line with a location is posted through BoekAsync and then
' marked as booked on its own row. For a work document, the header is flagged once no unbooked
' material lines remain. Everything shares one connection and transaction, so any exception before
' Commit leaves nothing booked.
Imports PrivoNix.Documenten
Imports Dapper
Imports Microsoft.Data.SqlClient
Imports System.Linq

Namespace Documenten
    Partial Public Class SqlVoorraad
        Implements IVoorraad

        Public Async Function AfboekenAsync(document As VoorraadDocument, nummer As String) As Task(Of (Integer, String)) Implements IVoorraad.AfboekenAsync
            ' Bron supplies the header table, the line table and the column linking lines to the
            ' header; these are spliced into the SQL text below as names.
            Dim bronInfo As (table As String, lineTable As String, column As String) = Bron(document)

            Using conn = Await _db.OpenAsync()

                Using transactie As SqlTransaction = conn.BeginTransaction
                    ' UPDLOCK holds the header row until commit, so concurrent calls for the same
                    ' document cannot both book it. The constant 1 distinguishes a missing row:
                    ' the default tuple has bestaat = 0. The return flag is read only for
                    ' picklists.
                    Dim document_info As (relation_id As Integer, bestaat As Integer, met_retour As Boolean) = Await conn.QuerySingleOrDefaultAsync(Of (Integer, Integer, Boolean))($"SELECT ISNULL(relation_id, 0), 1, {If(document = VoorraadDocument.PickLijst, "CAST(ISNULL(fl_returnmentdoc, 0) AS bit)", "CAST(0 AS bit)")}
                          FROM TALTENIX.{bronInfo.table} WITH (UPDLOCK) WHERE id = @nummer", New With {.nummer = nummer}, transactie)

                    If document_info.bestaat = 0 Then
                        ' Leaving the Using block without Commit disposes the transaction, which
                        ' rolls it back.
                        Return (0, "het document bestaat niet")
                    End If

                    Dim lijnen As New List(Of VoorraadLijn)((Await conn.QueryAsync(Of VoorraadLijn)(VoorstelSql(document, True, document_info.met_retour), New With {.nummer = nummer}, transactie)))
                    If lijnen.Count = 0 Then
                        Return (0, "er is geen materiaal meer af te boeken")
                    End If

                    ' Lines without a location are dropped; if none remain, the call returns 0
                    ' with an empty message instead of a reason.
                    lijnen = lijnen.Where(Function(l) l.LocatieId <> 0).ToList
                    If lijnen.Count = 0 Then transactie.Rollback() : Return (0, "")

                    For Each lijn In lijnen
                        ' QuerySingleAsync throws if the line row is missing, aborting the whole
                        ' booking.
                        Dim artikel As (artikel_id As Integer, inkoopprijs As Double) = Await conn.QuerySingleAsync(Of (Integer, Double))($"SELECT art_id, ISNULL(costprice, 0) FROM TALTENIX.{bronInfo.lineTable} WHERE {bronInfo.column} = @nummer AND seq_nr = @Volgnr", New With {.nummer = nummer, .Volgnr = lijn.Volgnr}, transactie)

                        ' A return document adds stock (Aantal 3 posts +3); otherwise stock is
                        ' removed (-3).
                        Await BoekAsync(conn,
                                        transactie,
                                        artikel.artikel_id,
                                        ArtikelSoort.iMat,
                                        lijn.LocatieId,
                                        lijn.Positie,
                                        document,
                                        nummer,
                                        document_info.relation_id,
                                        artikel.inkoopprijs,
                                        If(document_info.met_retour, lijn.Aantal, -lijn.Aantal),
                                        Me._db.Gebruiker, 0,
                                        False,
                                        Nothing,
                                        Nothing,
                                        "",
                                        "")

                        ' Setting stock = 1 marks the line as booked, and position is cut to 20
                        ' characters.
                        Await conn.ExecuteAsync($"
UPDATE TALTENIX.{bronInfo.lineTable} SET stock = 1, location_id = @LocatieId, position = LEFT(@Positie, 20), ts_modif = GETDATE(), user_modif = @gebruiker
WHERE {bronInfo.column} = @nummer AND seq_nr = @Volgnr", New With {
                                .LocatieId = lijn.LocatieId,
                                .Positie = lijn.Positie,
                                .nummer = nummer,
                                .Volgnr = lijn.Volgnr,
                                .gebruiker = Me._db.Gebruiker
                                }, transactie)

                    Next

                    ' The flag is set only if no material line with art_type 1 and a nonzero
                    ' article still has stock 0, so a partial booking leaves it unset.
                    If document = VoorraadDocument.Werkbon Then
                        Await conn.ExecuteAsync("
UPDATE TALTENIX.workdoc SET fl_stockbooked = 1
WHERE id = @nummer AND NOT EXISTS (SELECT 1 FROM TALTENIX.workdoc_material WHERE workdoc_id = @nummer AND ISNULL(art_type, 0) = 1 AND ISNULL(art_id, 0) <> 0 AND ISNULL(stock, 0) = 0)", New With {.nummer = nummer}, transactie)

                    End If

                    transactie.Commit()

                    Return (lijnen.Count, "")

                End Using
            End Using

        End Function

    End Class
End Namespace
