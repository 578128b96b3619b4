' Maintains document detail lines, memos and flags in the database through Dapper. Each method
' opens its own connection from the injected database object, runs one or more SQL statements and
' closes the connection again. Only the memo method wraps its statements in a transaction. Most
' statements name the TALTENIX schema directly, while the code-table query uses the database
' object's schema prefix.
Imports PrivoNix.Contract
Imports Microsoft.Data.SqlClient
Imports Dapper

Namespace Documenten
Public Class SqlDocumentacties

    Private ReadOnly _db As TaltenixDatabase

    Public Sub New(db As TaltenixDatabase)
        _db = db
    End Sub

    ''' <summary>
    ''' Selects the detail table that gets unlinked; Bestelbon is the only member without its own
    ''' case, so it reaches the Case Else branch on order_line.
    ''' </summary>
    Public Enum Soort
        Factuur
        Werkbon
        Bestelbon
        Leveringsbon
        Verkoopofferte
        Orderbevestiging
    End Enum

    ''' Verwijdert de koppeling naar een (eerder) geboekt document bij alle relevante detaillijnen.
    Async Function DoorboekingVerwijderenAsync(soort As Soort, nummer As String, type As Integer, seqNr As Integer, isUren As Boolean, Optional deelleveringen As Boolean = False) As Task(Of Integer)
        ' Every branch blanks transfer_id and resets transfer_type only on rows that still carry a
        ' transfer_id. The returned count is therefore the number of lines actually unlinked, and
        ' a repeated call returns 0.
        Dim sql As String
        Select Case soort
            ' Only the invoice statement also filters on @type; the other statements ignore that
            ' value.
            Case Soort.Factuur
                sql = "UPDATE TALTENIX.invoice_line SET transfer_id = N'', transfer_type = 0 WHERE invoice_id = @nummer AND type = @type AND seq_nr = @seqNr AND ISNULL(transfer_id, N'') <> N''"
            Case Soort.Werkbon
                ' isUren chooses labour lines over material lines; only the material statement
                ' also resets quantity_delivered.
                sql = If(isUren,
                 "UPDATE TALTENIX.workdoc_labor SET transfer_id = N'', transfer_type = 0 WHERE workdoc_id = @nummer AND seq_nr = @seqNr AND ISNULL(transfer_id, N'') <> N''",
                    "UPDATE TALTENIX.workdoc_material SET transfer_id = N'', transfer_type = 0, quantity_delivered = 0 WHERE workdoc_id = @nummer AND seq_nr = @seqNr AND ISNULL(transfer_id, N'') <> N''")
            Case Soort.Leveringsbon
                sql = "UPDATE TALTENIX.delivery_line SET transfer_id = N'', transfer_type = 0, quantity_delivered = 0 WHERE invoice_id = @nummer AND seq_nr = @seqNr AND ISNULL(transfer_id, N'') <> N''"
            Case Soort.Verkoopofferte
                sql = "UPDATE TALTENIX.sales_estimate_line SET transfer_id = N'', transfer_type = 0, quantity_delivered = 0 WHERE invoice_id = @nummer AND seq_nr = @seqNr AND ISNULL(transfer_id, N'') <> N''"
            Case Soort.Orderbevestiging
                ' With partial deliveries the delivered quantities are cleared as well, and
                ' backorder is set back to the full ordered quantity.
                sql = If(deelleveringen,
                         "UPDATE TALTENIX.order_line_customer SET transfer_id = N'', transfer_type = 0, qty_delivered = 0, qty_last_delivery = 0, backorder = quantity WHERE invoice_id = @nummer AND seq_nr = @seqNr AND ISNULL(transfer_id, N'') <> N''",
                         "UPDATE TALTENIX.order_line_customer SET transfer_id = N'', transfer_type = 0 WHERE invoice_id = @nummer AND seq_nr = @seqNr AND ISNULL(transfer_id, N'') <> N''"
                        )
            Case Else
                ' Besides unlinking, this statement also zeroes ordered and quantity_delivered on
                ' the order line.
                sql = "UPDATE TALTENIX.order_line SET transfer_id = N'', transfer_type = 0, ordered = 0, quantity_delivered = 0 WHERE invoice_id = @nummer AND seq_nr = @seqNr AND ISNULL(transfer_id, N'') <> N''"
        End Select
        Using dbx = Await _db.OpenAsync
            Return Await dbx.ExecuteAsync(sql, New With {
                                           .nummer = nummer,
                                           .type = type,
                                           .seqNr = seqNr
                                           })
        End Using
    End Function

    ''' Retourneert de waarden/omschrijvingen uit de codetabel voor de opgegeven code.
    Async Function MededelingenAsync(code As Integer) As Task(Of List(Of (Integer, String)))
        Using dbx = Await _db.OpenAsync
            ' Blank or null descriptions are skipped, the remaining ones are trimmed, and the rows
            ' are ordered by value.
            Return (Await dbx.QueryAsync(Of (Integer, String))(
                $"SELECT value, LTRIM(RTRIM(ISNULL(descr_l1, N''))) FROM {_db.SchemaPrefix}code WHERE code = @code AND ISNULL(descr_l1, N'') <> N'' ORDER BY value", New With {.code = code}
            )).Select(Function(x) (x.Item1, x.Item2)).ToList()
        End Using
    End Function

    ''' Voegt een memoregel toe aan een leveringsbon.
    Async Function LeveringsbonMemoAsync(nummer As String, regel As String) As Task
        Using dbx = Await _db.OpenAsync
            ' Reading the current memo, saving the extended text and relinking it all share one
            ' transaction, so nothing is kept unless Commit is reached.
            Using t = dbx.BeginTransaction
                ' A null memo is read as 0, which means the delivery has no text yet.
                Dim tekstid = Await dbx.ExecuteScalarAsync(Of Integer)("SELECT ISNULL(memo, 0) FROM TALTENIX.delivery WHERE id = @nummer", New With {.nummer = nummer}, t)
                Dim huidige As String = If(tekstid = 0, "", Await Teksten.LeesAsync(dbx, t, tekstid))
                Dim gebruiker As String = If(_db.Gebruiker, "")
                ' The user name passed to the save is capped at 30 characters.
                If gebruiker.Length > 30 Then gebruiker = gebruiker.Substring(0, 30)
                ' New lines are appended with CRLF. For example, the existing text "A" with regel
                ' "B" becomes "A" & vbCrLf & "B"; with no existing text it is just "B".
                Dim nieuw As Integer = Await Teksten.BewaarAsync(dbx, t, tekstid, If(huidige = "", regel, huidige & vbCrLf & regel), gebruiker)
                ' The delivery is relinked only when the save returned a different text id, as for
                ' example when the memo id was 0.
                If nieuw <> tekstid Then
                    Await dbx.ExecuteAsync("UPDATE TALTENIX.delivery SET memo = @nieuw WHERE id = @nummer", New With {.nieuw = nieuw, .nummer = nummer}, t)
                End If
                t.Commit()
            End Using
        End Using
    End Function

    ''' Retourneert de laatste gebruikte werkbon-opmerking voor een projectnummer en/of relatie
    Async Function VorigeWerkbonOpmerkingAsync(projectId As String, relatieId As Integer) As Task(Of String)
        Using dbx = Await _db.OpenAsync
            ' Takes the workdoc with the highest id for the project, where a null project counts
            ' as empty. A relatieId of 0 matches any relation. Returns "" when no workdoc or no
            ' remark is found.
            Dim resultaat As String = Await dbx.ExecuteScalarAsync(Of String)("
SELECT TOP (1) CAST(t.txt AS nvarchar(max))
FROM TALTENIX.workdoc AS w LEFT JOIN TALTENIX.txt AS t ON t.txt_id = w.remark
WHERE w.id = (SELECT MAX(id) FROM TALTENIX.workdoc WHERE ISNULL(project_id, N'') = @projectId AND (@relatieId = 0 OR relation_id = @relatieId))", New With {.projectId = If(projectId, ""), .relatieId = relatieId})
            Return If(resultaat, "")
        End Using
    End Function


    ''' Bepaalt de vlaggen van de werkbon en retourneert een toe te voegen opmerkingsregel.
    Async Function WerkbonVlaggenAsync(nummer As String, inBestelling As Boolean, voorUitvoering As Boolean) As Task(Of String)
        ' When neither flag is requested, the method returns without touching the database.
        If Not inBestelling AndAlso Not voorUitvoering Then Return ""
        Using dbx = Await _db.OpenAsync
            ' Item1 is the number of material lines, Item2 the lines with reserved minus picked
            ' not zero, Item3 the lines with ordered minus delivered not zero, and Item4 to Item6
            ' are the active, in-order and to-be-executed flags. QuerySingleAsync throws if the
            ' workdoc does not exist.
            Dim rec = Await dbx.QuerySingleAsync(Of (Integer, Integer, Integer, Boolean, Boolean, Boolean))("
SELECT (SELECT COUNT(*) FROM TALTENIX.workdoc_material WHERE workdoc_id = @nummer),
       (SELECT COUNT(*) FROM TALTENIX.workdoc_material WHERE workdoc_id = @nummer AND ISNULL(quantity_to_reserve, 0) - ISNULL(quantity_picked, 0) <> 0),
       (SELECT COUNT(*) FROM TALTENIX.workdoc_material WHERE workdoc_id = @nummer AND ISNULL(quantity_to_order, 0) - ISNULL(quantity_delivered, 0) <> 0),
       CAST(ISNULL(fl_active, 0) AS bit), CAST(ISNULL(fl_inorder, 0) AS bit), CAST(ISNULL(fl_tobeexecuted, 0) AS bit)
FROM TALTENIX.workdoc WHERE id = @nummer", New With {.nummer = nummer})
            Dim wijzigenBestelling As Boolean = rec.Item5
            Dim wijzigenUitvoering As Boolean = rec.Item6
            ' If material is still outstanding, in-order takes the active flag. For example, with
            ' active = 1, in-order = 0 and one unpicked line, it becomes True and the in-order
            ' message is returned.
            If inBestelling Then If rec.Item2 <> 0 OrElse rec.Item3 <> 0 Then wijzigenBestelling = rec.Item4
            ' This check runs after the previous one and overrides it: when there is at least one
            ' line and nothing is outstanding, in-order is cleared and to-be-executed follows the
            ' active flag.
            If voorUitvoering AndAlso rec.Item2 = 0 AndAlso rec.Item3 = 0 AndAlso rec.Item1 > 0 Then
                wijzigenBestelling = False
                wijzigenUitvoering = rec.Item4
            End If
            ' If neither flag changes, no update is written.
            If wijzigenBestelling = rec.Item5 AndAlso wijzigenUitvoering = rec.Item6 Then Return ""

            Await dbx.ExecuteAsync("UPDATE TALTENIX.workdoc SET fl_inorder = @inB, fl_tobeexecuted = @voorU WHERE id = @nummer", New With {.inB = wijzigenBestelling, .voorU = wijzigenUitvoering, .nummer = nummer})
            ' The result starts with a space so it can be appended to a remark. A newly set
            ' to-be-executed flag takes precedence over a newly set in-order flag.
            Return If(wijzigenUitvoering AndAlso Not rec.Item6, " Op ‘voor uitvoering’ gezet (al het materiaal is er).",
                   If(wijzigenBestelling AndAlso Not rec.Item5, " Op ‘in bestelling’ gezet (er is nog materiaal te picken of te leveren).", ""))
        End Using
    End Function

    ''' Markeert een factuur als afgedrukt.
    Async Function FactuurAfgedruktAsync(nummer As String, type As Integer) As Task
        Using dbx = Await _db.OpenAsync
            ' Only unprinted invoices are updated, so a repeated call changes nothing.
            Await dbx.ExecuteAsync("UPDATE TALTENIX.invoice SET fl_printed = 1 WHERE id = @nummer AND type = @type AND ISNULL(fl_printed, 0) = 0", New With {.nummer = nummer, .type = type})
        End Using
    End Function

End Class
End Namespace
