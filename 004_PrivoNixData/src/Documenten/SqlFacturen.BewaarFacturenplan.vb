' Saves a project's invoicing plan in one transaction. It checks the plan, updates the project's
' contract price, advance and sub-invoice flags, then matches the project's sub-invoice rows to
' the plan's lines. Rows flagged as transferred are never deleted or changed. Other rows missing
' from the plan are deleted, matching rows are updated, and the remaining lines are inserted. It
' returns an empty string on success, or a message saying why nothing was saved.
Imports PrivoNix.Contract
Imports PrivoNix.Documenten
Imports PrivoNix.Lijsten
Imports Dapper
Imports Microsoft.Data.SqlClient

Namespace Documenten

    Partial Public Class SqlFacturen
        Implements IFacturen, IWeergavebron
        Public Async Function BewaarFacturenplanAsync(plan As Facturenplan) As Task(Of String) Implements IFacturen.BewaarFacturenplanAsync
            If plan Is Nothing Then
                Return "Geen plan."
            End If

            ' Only lines not yet invoiced need a description, because it becomes the sub-invoice
            ' name.
            If plan.Lijnen.Any(Function(l) Not l.Gefactureerd AndAlso String.IsNullOrWhiteSpace(l.Omschrijving)) Then
                Return "Elke lijn van het plan heeft een omschrijving nodig: die komt op de factuur."
            End If
            ' The transaction keeps the UPDLOCK row locks taken below until commit. Leaving the
            ' Using block without Commit rolls back every change.
            Using verb As SqlConnection = Await _db.OpenAsync,
              t = verb.BeginTransaction()
                ' lees het project
                Dim projectRij As (bestaat As Integer, heeftVoorschot As Boolean) = Await verb.QuerySingleOrDefaultAsync(Of (Integer, Boolean))("SELECT 1, CAST(ISNULL(fl_advance_transfered, 0) AS bit) FROM TALTENIX.project WITH (UPDLOCK) WHERE id = @ProjectId",
                  New With {.ProjectId = plan.ProjectId}, t)
                ' When no row matches, QuerySingleOrDefault returns the default tuple (0, False),
                ' so bestaat = 0 means the project id is unknown.
                If projectRij.bestaat = 0 Then
                    Return $"Project {plan.ProjectId} bestaat niet."
                End If

                ' The plan's advance is written only while fl_advance_transfered is unset. Once it
                ' is transferred, the stored advance is kept.
                Await verb.ExecuteAsync("
UPDATE TALTENIX.project SET contract_price = @BedragBestelling, fl_advance = @MetVoorschot, fl_subinvoice = @Deelfacturen,
       advance = CASE WHEN ISNULL(fl_advance_transfered, 0) <> 0 THEN advance ELSE @Voorschot END, ts_modif = GETDATE(), user_modif = @wie
WHERE id = @ProjectId",
                  New With {.BedragBestelling = plan.BedragBestelling, .MetVoorschot = plan.MetVoorschot, .Deelfacturen = plan.Deelfacturen,
                            .Voorschot = plan.Voorschot, .ProjectId = plan.ProjectId, .wie = _db.Gebruiker}, t)

                ' verwijder overbodige subfacturen
                Dim bestaand = Await verb.QueryAsync(Of (SeqNr As Integer, Aangemaakt As Boolean)) _
                    ("SELECT seq_nr, CAST(ISNULL(fl_transfered, 0) AS bit) FROM TALTENIX.project_subinvoices WITH (UPDLOCK) WHERE project_id = @ProjectId",
                     New With {.ProjectId = plan.ProjectId}, t)
                ' ToDictionary throws on a duplicate seq_nr, so each project's seq_nr values must
                ' be distinct.
                Dim bestaandeSubfacturen As Dictionary(Of Integer, Boolean) = bestaand.ToDictionary(Function(x) x.SeqNr, Function(x) x.Aangemaakt)


                ' Lines with Volgnr 0 or below are new and match no existing row.
                Dim aanwezigeLijnen = plan.Lijnen.Where(Function(l) l.Volgnr > 0).Select(Function(l) l.Volgnr).ToHashSet
                ' Laat factuur-lijnen intact. Fl_transfered is 1 wanneer de factuur is gemaakt/getransfered. 
                For Each weg In bestaandeSubfacturen.Where(Function(x) Not aanwezigeLijnen.Contains(x.Key) AndAlso x.Value = False).Select(Function(x) x.Key).ToList
                    ' Repeating the fl_transfered condition here means the database itself also
                    ' refuses to delete a transferred row.
                    Await verb.ExecuteAsync("DELETE FROM TALTENIX.project_subinvoices WHERE project_id = @ProjectId AND seq_nr = @weg AND ISNULL(fl_transfered, 0) = 0",
                       New With {.ProjectId = plan.ProjectId, .weg = weg}, t)
                Next

                ' unieke id per lijn is seq_nr
                For Each lijn In plan.Lijnen
                    Dim param = New With {.ProjectId = plan.ProjectId, .Volgnr = lijn.Volgnr, .naam = Left2(lijn.Omschrijving.Trim, 50), .datum = lijn.Datum, .Percentage = lijn.Percentage, .Bedrag = lijn.Bedrag, .wie = _db.Gebruiker}
                    ' A positive Volgnr that no existing row carries is inserted as a new row and
                    ' gets a fresh number, not its own.
                    If lijn.Volgnr > 0 AndAlso bestaandeSubfacturen.ContainsKey(lijn.Volgnr) Then
                        ' The plan's values for a transferred row are silently ignored.
                        If bestaandeSubfacturen(lijn.Volgnr) Then Continue For ' mag niet worden gewijzigd
                        Await verb.ExecuteAsync("
UPDATE TALTENIX.project_subinvoices SET name = @naam, date_invoice = @datum, percentage = @Percentage, amount = @Bedrag, ts_modif = GETDATE(), user_modif = @wie
WHERE project_id = @ProjectId AND seq_nr = @Volgnr AND ISNULL(fl_transfered, 0) = 0",
                           param, t)
                    Else
                        ' The new seq_nr is the project's highest plus one: existing 1, 2 and 5
                        ' give 6, and no rows give 1. Each insert sees the rows inserted before it
                        ' in this transaction.
                        Await verb.ExecuteAsync("
INSERT INTO TALTENIX.project_subinvoices (project_id, seq_nr, name, date_invoice, amount, percentage, fl_transfered, transfer_id, transfer_type, ts_crea, user_crea, ts_modif, user_modif)
SELECT @ProjectId, ISNULL(MAX(seq_nr), 0) + 1, @naam, @datum, @Bedrag, @Percentage, 0, N'', 0, GETDATE(), @wie, GETDATE(), @wie
FROM TALTENIX.project_subinvoices WITH (UPDLOCK) WHERE project_id = @ProjectId", param, t)
                    End If
                Next

                ' Reached only if every statement succeeded; an exception earlier leaves the
                ' transaction uncommitted.
                t.Commit()
            End Using

            ' The caller treats an empty string as success.
            Return ""
        End Function
    End Class
End Namespace
