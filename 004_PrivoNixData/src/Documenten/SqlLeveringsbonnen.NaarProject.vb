' Moves the open lines of a delivery note to a project as follow-up cost rows, all in one
' transaction. The delivery row is locked first, and a header step checks the note and supplies
' the project. Each selected line then gets a numbered cost row and is marked as delivered and
' transferred. The result carries the number of lines moved, or the header step's error with
' nothing committed.
Imports PrivoNix.Documenten
Imports PrivoNix.Lijsten
Imports Dapper
Imports Microsoft.Data.SqlClient


Namespace Documenten
Partial Public Class SqlLeveringsbonnen
    Implements ILeveringsbonnen, IWeergavebron


    Public Async Function NaarProjectAsync(nummer As String) As Task(Of WerkbonNaarProject) Implements ILeveringsbonnen.NaarProjectAsync

        ' An empty GebruikerNaam falls back to the connection's user, and the name is cut to 15
        ' characters for the counter and the creator and modifier stamps.
        Dim gebruiker As String = If(GebruikerNaam = "", _db.Gebruiker, GebruikerNaam)
        Dim werknemer As String = Left(gebruiker, 15)

        Using cn = Await _db.OpenAsync, tr = cn.BeginTransaction

            ' UPDLOCK holds the delivery row until commit or rollback, so two transfers of the
            ' same note run one after the other.
            Dim rgId As String = Await cn.ExecuteScalarAsync(Of String)("SELECT id FROM TALTENIX.delivery WITH (UPDLOCK) WHERE id = @nummer", New With {nummer}, tr)

            Dim oProject As WerkbonNaarProject = Await BonNaarProjectKopAsync(cn, tr, nummer)

            ' Returning here disposes the transaction without committing, so nothing is written.
            If oProject.Fout <> "" Then Return oProject

            Dim volgnummers As List(Of Integer) = (Await cn.QueryAsync(Of Integer)($"SELECT l.seq_nr FROM TALTENIX.delivery_line AS l WHERE {BonNaarProject} ORDER BY l.seq_nr", New With {nummer}, tr)).ToList

            For Each seq As Integer In volgnummers

                ' Each line draws its own id from the followup_cost counter inside the same
                ' transaction.
                Dim nr As Integer = Await Nummering.VolgendeTellerAsync(cn, tr, "followup_cost", werknemer)

                ' The cost quantity is what is still open: with quantity 10, delivered 3 and
                ' backorder 2 it is 5, or -5 on a return note. The update then sets delivered to
                ' 8, so the line has nothing open left.
                Await cn.ExecuteAsync("
INSERT INTO TALTENIX.followup_cost (id, project_id, art_id, art_type, call_id, descr, quantity, costprice, total_costprice, salesprice, total_salesprice, unit,
    vat_code, vat_type, [date], document_date, document_id, document_seq_nr, invoice, project_date, project_stage, source, supplier_id, name, relation_id,
    recupel, recupel_excl, auvibel, bebat, validation_type, estimate_id, estimate_seq_nr, price_type, ts_crea, user_crea, ts_modif, user_modif)
SELECT @id, @project, ISNULL(l.art_id, 0),
       CASE WHEN ISNULL(l.art_type, 0) = 0 THEN ISNULL((SELECT MAX(art_type) FROM TALTENIX.followup_cost_standardvalues WHERE project_id = @project), 0) ELSE l.art_type END,
       l.call_id, LEFT(CAST(l.descr AS nvarchar(max)), 255), x.q, ISNULL(l.costprice, 0), ISNULL(l.costprice, 0) * x.q, ISNULL(l.unit_price, 0), ISNULL(l.unit_price, 0) * x.q, l.unit,
       l.vat_code, l.vat_type, GETDATE(), CAST(d.[date] AS date), l.invoice_id, l.seq_nr, CAST(ISNULL(l.invoice_materials, 0) AS bit), CAST(d.[date] AS date),
       ISNULL(l.project_stage, 0), 3, 0, d.name, d.relation_id, l.recupel, ISNULL(l.recupel_excl, 0), ISNULL(l.auvibel, 0), ISNULL(l.bebat, 0),
       ISNULL(l.validation_type, 0), CASE WHEN ISNULL(l.validation_type, 0) IN (1, 2) THEN l.estimate_id END, CASE WHEN ISNULL(l.validation_type, 0) IN (1, 2) THEN l.estimate_seq_nr END,
       ISNULL(l.price_type, 0), GETDATE(), @wie, GETDATE(), @wie
FROM TALTENIX.delivery_line AS l JOIN TALTENIX.delivery AS d ON d.id = l.invoice_id
CROSS APPLY (SELECT (ISNULL(l.quantity, 0) - ISNULL(l.quantity_delivered, 0) - ISNULL(l.backorder, 0)) * CASE WHEN ISNULL(d.fl_returnmentDoc, 0) <> 0 THEN -1 ELSE 1 END AS q) AS x
WHERE l.invoice_id = @nummer AND l.seq_nr = @seq;
UPDATE TALTENIX.delivery_line SET quantity_delivered = ISNULL(quantity, 0) - ISNULL(backorder, 0), transfer_type = 5, transfer_id = @project, ts_modif = GETDATE(), user_modif = @wie
WHERE invoice_id = @nummer AND seq_nr = @seq;",
                      New With {.id = nr, .project = oProject.ProjectId, nummer, seq, .wie = werknemer}, tr)
            Next

            ' This counts lines, not quantities.
            oProject.Materiaal = volgnummers.Count

            tr.Commit()

            Return oProject

        End Using

    End Function

End Class

End Namespace
