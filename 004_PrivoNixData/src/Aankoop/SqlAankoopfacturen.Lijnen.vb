' Synchronises a purchase invoice's account lines in the database with the lines being edited, and
' deletes a whole purchase. SchrijfLijnenAsync first deletes stored lines the edit no longer
' holds, then updates or replaces the lines that came from the database, then inserts the typed-in
' lines after filling in project and VAT-cell defaults. VoegLijnToeAsync does every insert and
' picks the sequence number. All statements share the caller's connection and transaction. A
' non-empty returned string is a user message that stops the work; an empty string means success.
Imports PrivoNix.Aankoop
Imports PrivoNix.Lijsten
Imports Dapper
Imports Microsoft.Data.SqlClient

Namespace Aankoop

    Partial Public Class SqlAankoopfacturen
        Implements IAankoopfacturen, IWeergavebron

        ''' <summary>
        ''' Syncronisation of the account-lines from the given edit-lines:
        ''' - if a line no longer exists, it is removed
        ''' - if all fields of this existing line are the same, leave as is
        ''' - otherwise the fields can be changed as needed
        ''' - new lines are added to the list
        ''' </summary>
        ''' <param name="nieuw"> if true the existing account lines should be empty
        '''                      (otherwise care should be taken to prevent identical
        '''                       account-lines (key: id + rekening + seqNr))
        ''' </param>
        Private Async Function SchrijfLijnenAsync(conn As SqlConnection, tx As SqlTransaction, id As Integer,
                                                  soort As Integer, btwType As Integer,
                                                  lijnen As List(Of IngaveLijn),
                                                  nieuw As Boolean) As Task(Of String)
            ' Builds the match key from the trimmed, upper-cased account plus the
            ' invariant-culture sequence number, so " ab12 " with seq 2 becomes "AB12|2". A
            ' Nothing account gives "|2".
            Dim lijnSleutel = Function(rekening As String, seq As Integer) String.Concat(If(rekening, "").Trim().ToUpperInvariant(), "|",
                                                                                         seq.ToString(Globalization.CultureInfo.InvariantCulture))

            ' The locking hint is formatted into LijnenSql, so the stored rows stay locked for
            ' update until the transaction ends. For a new invoice nothing is read. Any input line
            ' not marked as new then has no stored row, and the second loop reports it as gone.
            Dim bestaandeRijen As List(Of LijnRijDb) = If(Not nieuw,
                    (Await conn.QueryAsync(Of LijnRijDb)(
                        String.Format(LijnenSql, "WITH (UPDLOCK)"), New With {.id = id},
                        tx)).ToList(),
                    New List(Of LijnRijDb)())

            ' Elke bestaande lijnen moet er ofwel nog instaan (want "oud" word door de UI vermeld), ofwel is hij verwijderd.
            ' Sleutel 'rekening|seqnr' over rekening + volgnummer is voldoende om een lijn (niet) weg te laten in de invoerlijst
            Dim oudeLijnen = lijnen.Where(Function(l) Not l.IsNieuw).ToList()
            ' Keys use OudeRekening, the account the line had when it was loaded, so a line whose
            ' account was edited still matches its stored row.
            Dim behoudenSleutels = New HashSet(Of String)(oudeLijnen.Select(Function(l) lijnSleutel.Invoke(l.OudeRekening, l.SeqNr)))

            ' Stored rows whose key is not among the kept keys were removed in the edit and are
            ' deleted here.
            For Each l In bestaandeRijen
                If behoudenSleutels.Contains(lijnSleutel.Invoke(l.Rekening, l.SeqNr)) Then Continue For
                ' A row that is posted (non-zero) or distributed over projects stops the whole
                ' save with a message instead of being deleted.
                If l.Doorgeboekt <> 0 OrElse l.Verdeeld Then _
                    Return $"Lijn {l.Rekening.Trim()} is doorgeboekt of verdeeld over projecten: die kan niet weg (doe dat in TALTENIX)."
                Await conn.ExecuteAsync("DELETE FROM TALTENIX.purchase_account_line WHERE purchase_id = @id AND account = @Rekening AND seq_nr = @SeqNr",
                             New With {.id = id, .Rekening = l.Rekening, .SeqNr = l.SeqNr},
                             tx)
            Next

            For Each lijn In oudeLijnen
                ' The stored row is found by the old account and sequence number. A missing row
                ' means the database changed since the invoice was loaded.
                Dim bestaande As LijnRijDb = bestaandeRijen.FirstOrDefault(Function(l) lijnSleutel.Invoke(l.Rekening, l.SeqNr) = lijnSleutel.Invoke(lijn.OudeRekening, lijn.SeqNr))
                If bestaande Is Nothing Then _
                    Return $"Lijn {lijn.OudeRekening.Trim()} bestaat niet meer: iemand anders wijzigde de factuur. Open ze opnieuw."
                Dim bestaandeLijn As IngaveLijn = bestaande.Naar(soort)
                ' For a fixed line, a save passes only when account, amount and VAT (differences
                ' under 0.005 after Rond), VAT code and project all match the stored values.
                ' Continue For then skips the UPDATE, so other edited fields of a fixed line are
                ' not written.
                If bestaandeLijn.Vast Then
                    If String.Equals(lijn.Rekening.Trim(), bestaandeLijn.Rekening.Trim(), StringComparison.OrdinalIgnoreCase) AndAlso
                       Math.Abs(Rond(lijn.Bedrag) - bestaandeLijn.Bedrag) < 0.005 AndAlso
                       Math.Abs(Rond(lijn.Btw) - bestaandeLijn.Btw) < 0.005 AndAlso
                       lijn.BtwCode = bestaandeLijn.BtwCode AndAlso
                       String.Equals(If(lijn.ProjectId, "").Trim(), bestaandeLijn.ProjectId, StringComparison.OrdinalIgnoreCase) Then
                        Continue For
                    End If
                    Return $"Lijn {bestaandeLijn.Rekening.Trim()} is doorgeboekt of verdeeld over projecten: rekening, bedrag, btw en project liggen vast (wijzigen in TALTENIX)."
                End If

                ' If the account is unchanged, the row is updated in place, keyed by its stored
                ' account and sequence number.
                If String.Equals(lijn.Rekening.Trim(), bestaande.Rekening.Trim(), StringComparison.OrdinalIgnoreCase) Then
                    Await conn.ExecuteAsync(
                        "
UPDATE TALTENIX.purchase_account_line SET descr = @omschrijving, debet = @debet, credit = @credit, vat_code = @btwCode, vat_amount = @btw, VATCell = @btwvak,
       ventcode = @ventilatie, remark = @opmerking, project_id = @project, project_stage = @fase, art_type = @kostsoort, ts_modif = GETDATE(), user_modif = @login
WHERE purchase_id = @id AND account = @oud AND seq_nr = @seq",
                        LijnParameters(lijn, soort, id, bestaande.Rekening, bestaande.SeqNr),
                        tx)
                Else
                    ' The account is part of the row key and sequence numbers run per account. A
                    ' changed account is therefore handled by deleting the old row and inserting
                    ' the line again, which gives it the next sequence number under the new
                    ' account.
                    Await conn.ExecuteAsync("DELETE FROM TALTENIX.purchase_account_line WHERE purchase_id = @id AND account = @Rekening AND seq_nr = @SeqNr",
                                            New With {.id = id, .Rekening = bestaande.Rekening, .SeqNr = bestaande.SeqNr},
                                            tx)
                    Await VoegLijnToeAsync(conn, tx, id, soort, lijn)
                End If
            Next

            ' Typed-in lines are adjusted on the result of Kopie, not on the input line itself.
            For Each lijn In lijnen.Where(Function(x) x.IsNieuw)
                ' Ingetikte (nieuwe) rijen zonder fase/kostsoort: standaard van het project
                Dim l = lijn.Kopie()
                ' Project defaults are applied only when a project is set and both phase and cost
                ' type are zero. Item2 gives the phase and Item3 the cost type.
                If If(l.ProjectId, "").Trim() <> "" AndAlso l.Fase = 0 AndAlso l.Kostsoort = 0 Then
                    With Await ProjectStandaardAsync(conn, tx, l.ProjectId)
                        l.Fase = .Item2
                        l.Kostsoort = .Item3
                    End With
                End If
                ' Rij nog zonder btwvak? dan via purchase_account (rekening, btw-type, soort) zoeken.
                If If(l.Btwvak, "").Trim() = "" Then
                    ' Up to two rows are read so that an ambiguous match can be recognised. Only
                    ' an exact single match for account, VAT type and invoice type is used; zero
                    ' or two matches leave the VAT cell empty.
                    Dim vond = (Await conn.QueryAsync(Of (String, Integer, String))("SELECT TOP (2) ISNULL(vatcell, N''), ISNULL(ventcode, 0), ISNULL(remark, N'') FROM TALTENIX.purchase_account WHERE account = @r AND vat_type = @btwType AND invoice_type = @soort",
                                                                                    New With {.r = l.Rekening.Trim(), .btwType = btwType, .soort = soort},
                                                                                    tx)).ToList()
                    If vond.Count = 1 Then
                        l.Btwvak = vond(0).Item1.Trim()
                        ' The looked-up ventilation code replaces the line's code only when it is
                        ' non-zero, and the looked-up remark is used only when the line has no
                        ' remark.
                        If vond(0).Item2 <> 0 Then l.Ventilatiecode = vond(0).Item2
                        If If(l.Opmerking, "").Trim() = "" Then l.Opmerking = vond(0).Item3.Trim()
                    End If
                End If
                Await VoegLijnToeAsync(conn, tx, id, soort, l)
            Next

            Return ""      ' altijd in een transactie, pas na succes doorgeven.
        End Function

        Private Async Function VoegLijnToeAsync(conn As SqlConnection, tx As SqlTransaction,
                                                id As Integer, soort As Integer,
                                                l As IngaveLijn) As Task
            ' The same shortened account is used both for the sequence lookup and for the insert,
            ' so numbering matches the stored key.
            Dim r = Kort(l.Rekening, 50)
            ' The next number is the highest existing sequence for this purchase and account plus
            ' one: existing 1 and 3 give 4, and none gives 1. UPDLOCK with HOLDLOCK keeps that
            ' range locked until the transaction ends, so concurrent inserts for the same account
            ' wait instead of picking the same number.
            Dim seq = Await conn.ExecuteScalarAsync(Of Integer)(
                "SELECT ISNULL(MAX(seq_nr), 0) + 1 FROM TALTENIX.purchase_account_line WITH (UPDLOCK, HOLDLOCK) WHERE purchase_id = @id AND account = @rekening",
                New With {.id = id, .rekening = r}, tx)
            Await conn.ExecuteAsync(
                "
INSERT INTO TALTENIX.purchase_account_line (purchase_id, account, seq_nr, descr, debet, credit, vat_code, vat_amount, VATCell, ventcode, remark,
    project_id, project_stage, art_type, ts_modif, user_modif)
VALUES (@id, @rekening, @seq, @omschrijving, @debet, @credit, @btwCode, @btw, @btwvak, @ventilatie, @opmerking,
    @project, @fase, @kostsoort, GETDATE(), @login)",
                LijnParameters(l, soort, id, r, seq), tx)
        End Function

        Public Async Function VerwijderAankoopAsync(id As Integer) As Task(Of String) Implements IAankoopfacturen.VerwijderAankoopAsync
            Return Await InTransactieAsync(
                Async Function(conn, tx)
                    ' COUNT(posted) counts only move rows whose posted value is non-null. Any such
                    ' row blocks the delete.
                    If Await conn.ExecuteScalarAsync(Of Integer)("SELECT COUNT(posted) FROM TALTENIX.purchase_acc_move WHERE purchase_id = @id", New With {.id = id}, tx) <> 0 Then _
                        Return "Deze aankoop is geboekt, verwijderen is niet mogelijk"
                    ' Dependent tables are cleared first: move lines, then moves, VAT lines and
                    ' account lines. The purchase row itself is removed last.
                    Await conn.ExecuteAsync("DELETE FROM TALTENIX.purchase_acc_move_line WHERE purchase_id = @id", New With {.id = id}, tx)
                    Await conn.ExecuteAsync("DELETE FROM TALTENIX.purchase_acc_move WHERE purchase_id = @id", New With {.id = id}, tx)
                    Await conn.ExecuteAsync("DELETE FROM TALTENIX.purchase_vat_line WHERE purchase_id = @id", New With {.id = id}, tx)
                    Await conn.ExecuteAsync("DELETE FROM TALTENIX.purchase_account_line WHERE purchase_id = @id", New With {.id = id}, tx)
                    Await conn.ExecuteAsync("DELETE FROM TALTENIX.purchase WHERE id = @id", New With {.id = id}, tx)
                    Return ""
                End Function)
        End Function

    End Class

End Namespace
