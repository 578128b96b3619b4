' Creates two kinds of project invoices: one for the project's advance and one for a single line
' of its partial-payment plan. Each public method opens its own connection and transaction and
' locks the source row with UPDLOCK. It validates the row, then builds the invoice through
' ProjectfactuurAsync, ProjectfactuurLijnenAsync and ProjectfactuurAfsluitenAsync, in that order.
' It then marks the source row as invoiced with the new number before committing.
Imports PrivoNix.Documenten
Imports PrivoNix.Lijsten
Imports Dapper
Imports Microsoft.Data.SqlClient

Namespace Documenten
Partial Public Class SqlFacturen
    Implements IFacturen, IWeergavebron

    ''' <summary>Factuur het voorschot van het project.</summary>
    Public Async Function VoorschotFacturerenAsync(projectId As String) As Task(Of DocumentResultaat) Implements IFacturen.VoorschotFacturerenAsync

        ' Every early Return leaves the Using block without Commit, so disposing the transaction
        ' rolls back everything done so far, including the lock.
        Using cn As SqlConnection = Await _db.OpenAsync(), trn As SqlTransaction = cn.BeginTransaction

            ' lock op het project: twee gebruikers kunnen niet dubbel facturen
            Dim voorschot = Await cn.QuerySingleOrDefaultAsync(Of (Double, String))(
                "SELECT ISNULL(advance, 0), CASE WHEN ISNULL(fl_advance_transfered, 0) <> 0 THEN LTRIM(ISNULL(advance_transfer_id, N'')) ELSE N'' END
                         FROM TALTENIX.project WITH (UPDLOCK) WHERE id = @projectId",
                New With {projectId}, trn)

            ' gefactureerd?
            If voorschot.Item2 <> "" AndAlso Await cn.ExecuteScalarAsync(Of Integer)(
                    "SELECT COUNT(*) FROM TALTENIX.invoice WHERE id = @Factuur AND type = 1",
                     New With {.factuur = voorschot.Item2}, trn) > 0 Then Return New DocumentResultaat() With {
                    .Fout = $"Het voorschot is al gefactureerd op factuur {voorschot.Item2}."
                }

            ' This runs after the already-invoiced check. For an unknown project the default tuple
            ' gives 0 and a Nothing number, and VB compares Nothing equal to "", so the code ends
            ' here.
            If voorschot.Item1 <= 0 Then Return New DocumentResultaat() With {
                .Fout = "Vul eerst het bedrag van het voorschot in en bewaar."
            }

            ' Item2 carries an error message; a non-empty value aborts before any invoice line is
            ' written.
            Dim factuur = Await ProjectfactuurAsync(cn, trn, projectId)
            If factuur.Item2 <> "" Then Return New DocumentResultaat() With {.Fout = factuur.Item2}

            Dim pf = factuur.Item1

            ' The invoice holds a project reference line plus one line with the advance rounded by
            ' Rond2. Its text is chosen by the invoice language from four variants.
            Await ProjectfactuurLijnenAsync(cn, trn, pf, projectId, New List(Of Factuurregel) From {
                Projectregel(projectId, pf.Kop.ProjectNaam),
                Sogregel(Tekst(pf.Taal, "Voorschot", "Acompte", "Advance", "Vorschuss"), Rond2(voorschot.Item1))})
            Await ProjectfactuurAfsluitenAsync(cn, trn, pf)
            ' Stores the invoice number on the project and resets fl_advance_deducted to 0. A
            ' later partial invoice can then subtract the advance again.
            Await cn.ExecuteAsync(
                "
UPDATE TALTENIX.project SET fl_advance = 1, fl_advance_transfered = 1, advance_transfer_id = @Nummer, fl_advance_deducted = 0, ts_modif = GETDATE(), user_modif = @wie
WHERE id = @projectId",
                New With {pf.Nummer, projectId, .wie = _db.Gebruiker}, trn)

            ' Commit happens only after the invoice and the project update both succeeded.
            trn.Commit()
            Return New DocumentResultaat() With {.Nummer = pf.Nummer}

        End Using
    End Function

    ''' <summary>Maak een factuur voor deelbetalingen.</summary>
    Public Async Function DeelfactuurAsync(projectId As String, volgnr As Integer) As Task(Of DocumentResultaat) Implements IFacturen.DeelfactuurAsync

        Using cn As SqlConnection = Await _db.OpenAsync(), trn As SqlTransaction = cn.BeginTransaction

            ' UPDLOCK on the plan line keeps two users from invoicing the same line at once.
            Dim lijn = Await cn.QuerySingleOrDefaultAsync(Of Planlijn)(
                "
SELECT seq_nr AS Volgnr, ISNULL(name, N'') AS Omschrijving, ISNULL(amount, 0) AS Bedrag, CAST(ISNULL(fl_transfered, 0) AS bit) AS Gefactureerd,
       LTRIM(ISNULL(transfer_id, N'')) AS Factuur
FROM TALTENIX.project_subinvoices WITH (UPDLOCK) WHERE project_id = @projectId AND seq_nr = @volgnr",
                New With {projectId, volgnr}, trn)

            If lijn Is Nothing Then Return New DocumentResultaat() With {.Fout = "Deze lijn van het plan bestaat niet (meer)."}
            If lijn.Gefactureerd Then Return New DocumentResultaat() With {.Fout = $"Deze lijn is al gefactureerd{If(lijn.Factuur <> "", $" op factuur {lijn.Factuur}", "")}."}
            ' Both positive and negative amounts pass; only exactly zero is rejected.
            If lijn.Bedrag = 0 Then Return New DocumentResultaat() With {.Fout = $"Deze lijn heeft nog geen bedrag."}

            Dim factuur = Await ProjectfactuurAsync(cn, trn, projectId)
            If factuur.Item2 <> "" Then Return New DocumentResultaat() With {.Fout = factuur.Item2}

            Dim pf = factuur.Item1

            Dim regels As New List(Of Factuurregel) From {
                Projectregel(projectId, pf.Kop.ProjectNaam)}

            ' A blank or whitespace-only description falls back to the localized "partial invoice"
            ' text.
            regels.Add(Sogregel(If(lijn.Omschrijving.Trim() = "", Tekst(pf.Taal, "Deelfactuur", "Facture partielle", "Partial invoice", "Teilrechnung"), lijn.Omschrijving.Trim), Rond2(lijn.Bedrag)))

            Dim voorschotAfgetrokken As Boolean = False  ' voorschot afgetrokken?
            If pf.Kop.VoorschotAftrekken AndAlso pf.Kop.Voorschot <> 0 Then
                Dim bedrag = Await cn.ExecuteScalarAsync(Of Double)("SELECT ISNULL(contract_price, 0) FROM TALTENIX.project WHERE id = @projectId", New With {projectId}, trn)
                Dim betaald = Await cn.ExecuteScalarAsync(Of Double)(
                    "SELECT ISNULL(SUM(ISNULL(amount, 0)), 0) FROM TALTENIX.project_subinvoices WHERE project_id = @projectId AND ISNULL(fl_transfered, 0) <> 0 AND seq_nr <> @volgnr",
                    New With {projectId, volgnr}, trn)
                If bedrag - betaald - lijn.Bedrag < pf.Kop.Voorschot Then
                    regels.Add(Sogregel(
                        Tekst(pf.Taal, "Voorschot reeds betaald", "Accompte déjà payé.", "Advance already paid", "Fortschritt bereits bezahlt"),
                        -Rond2(pf.Kop.Voorschot)))
                    voorschotAfgetrokken = True
                End If
            End If

            Await ProjectfactuurLijnenAsync(cn, trn, pf, projectId, regels)
            Await ProjectfactuurAfsluitenAsync(cn, trn, pf)

            ' The project flag is set only when the deduction line was actually added.
            If voorschotAfgetrokken Then
                Await cn.ExecuteAsync(
                    "UPDATE TALTENIX.project SET fl_advance_deducted = 1 WHERE id = @projectId",
                New With {projectId}, trn)
            End If

            ' Marks the plan line as invoiced with the new number, so a second call fails on the
            ' Gefactureerd check.
            Await cn.ExecuteAsync(
                "
UPDATE TALTENIX.project_subinvoices SET fl_transfered = 1, transfer_id = @Nummer, transfer_type = 3, ts_modif = GETDATE(), user_modif = @wie
WHERE project_id = @projectId AND seq_nr = @volgnr",
                New With {pf.Nummer, projectId, volgnr, .wie = _db.Gebruiker}, trn)

            trn.Commit()
            Return New DocumentResultaat() With {.Nummer = pf.Nummer}

        End Using
    End Function

End Class
End Namespace
