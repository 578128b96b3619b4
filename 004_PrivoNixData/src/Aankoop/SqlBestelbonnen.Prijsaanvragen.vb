' Manages the suppliers asked for a price on an order form, kept as rows in order_suppliers keyed
' by order form and supplier id. Adding links several suppliers in one transaction, saving updates
' one link's contact, status, dates and remark, deleting removes a link, and the contact list
' feeds the choice of contact. Each method opens its own connection from _db, and writes stamp
' Login as the user. Contact number 0 means the supplier's main address in both the contact list
' and the save.
Imports Microsoft.Data.SqlClient
Imports Dapper
Imports PrivoNix.Aankoop
Imports PrivoNix.Lijsten

Namespace Aankoop
Partial Public Class SqlBestelbonnen : Implements IBestelbonnen, IPrijsaanvragen, IWeergavebron

    ''' <summary>
    ''' Returns the number of rows actually inserted: for [5, 5, 7] with 7 already linked, Distinct
    ''' yields 5 and 7, the NOT EXISTS skips 7, and the result is 1.
    ''' </summary>
    Public Async Function PrijsaanvraagToevoegenAsync(bestelbon As String, leveranciers As IEnumerable(Of Integer)) As Task(Of Integer) Implements IPrijsaanvragen.PrijsaanvraagToevoegenAsync
        Dim nieuw As Integer = 0
        Using conn = Await _db.OpenAsync
            Using transactie = conn.BeginTransaction
                For Each levId As Integer In leveranciers.Distinct
                    ' The default contact is the lowest seq_nr with a non-empty name; without one
                    ' the name is empty and seq_nr 0. An id not found in relation inserts nothing
                    ' and adds 0.
                    nieuw += Await conn.ExecuteAsync("
INSERT INTO TALTENIX.order_suppliers (invoice_id, supplier_id, name, status, supplier_contact, supplier_contact_seq_nr, remark, ts_crea, user_crea, ts_modif, user_modif)
SELECT @bestelbon, r.id, LEFT(ISNULL(r.name, N''), 100), 0, LEFT(ISNULL(c.name, N''), 100), ISNULL(c.seq_nr, 0), N'', GETDATE(), @wie, GETDATE(), @wie
FROM TALTENIX.relation AS r
OUTER APPLY (SELECT TOP (1) seq_nr, name FROM TALTENIX.relation_contact WHERE relation_id = r.id AND ISNULL(name, N'') <> N'' ORDER BY seq_nr) AS c
WHERE r.id = @id AND NOT EXISTS (SELECT 1 FROM TALTENIX.order_suppliers WHERE invoice_id = @bestelbon AND supplier_id = @id)",
New With {.bestelbon = bestelbon, .id = levId, .wie = Login},
transactie)
                Next
                ' Commit runs only after every insert, so if one throws, disposing the uncommitted
                ' transaction rolls back the earlier ones too.
                transactie.Commit()
            End Using
        End Using
        Return nieuw
    End Function

    Public Async Function PrijsaanvraagBewarenAsync(bestelbon As String, p As Prijsaanvraag) As Task Implements IPrijsaanvragen.PrijsaanvraagBewarenAsync
        Using conn = Await _db.OpenAsync
            ' Number 0 stores an empty contact name; an unknown number also ends up as an empty
            ' string.
            Dim contact As String = If(p.ContactVolgnr = 0, "", If(Await conn.ExecuteScalarAsync(Of String)(
                "SELECT name FROM TALTENIX.relation_contact WHERE relation_id = @l AND seq_nr = @s",
                New With {.l = p.LeverancierId, .s = p.ContactVolgnr}), ""))
            ' Only the date part of the sent and received values is kept, and Nothing stays NULL;
            ' the remark is cut to 255 characters.
            Await conn.ExecuteAsync("
UPDATE TALTENIX.order_suppliers SET supplier_contact = LEFT(@contact, 100), supplier_contact_seq_nr = @ContactVolgnr, status = @Status,
    date_sent = @Verstuurd, date_received = @Ontvangen, remark = LEFT(@Opmerking, 255), ts_modif = GETDATE(), user_modif = @wie
WHERE invoice_id = @bestelbon AND supplier_id = @LeverancierId",
New With {.contact = contact, .ContactVolgnr = p.ContactVolgnr, .Status = p.Status,
.Verstuurd = p.Verstuurd?.Date, .Ontvangen = p.Ontvangen?.Date, .Opmerking = p.Opmerking,
.wie = Login, .bestelbon = bestelbon, .LeverancierId = p.LeverancierId})
        End Using
    End Function

    Public Async Function PrijsaanvraagVerwijderenAsync(bestelbon As String, leverancierId As Integer) As Task Implements IPrijsaanvragen.PrijsaanvraagVerwijderenAsync
        Using conn = Await _db.OpenAsync
            Await conn.ExecuteAsync("DELETE FROM TALTENIX.order_suppliers WHERE invoice_id = @bestelbon AND supplier_id = @leverancierId",
New With {.bestelbon = bestelbon, .leverancierId = leverancierId})
        End Using
    End Function

    Public Async Function ContactenAsync(leverancierId As Integer) As Task(Of List(Of LeverancierContact)) Implements IPrijsaanvragen.ContactenAsync
        Using conn = Await _db.OpenAsync
            Dim resultaat As List(Of LeverancierContact) = (
                Await conn.QueryAsync(Of LeverancierContact)("
SELECT seq_nr AS Volgnr, ISNULL(name, N'') AS Naam, ISNULL(email, N'') AS Email FROM TALTENIX.relation_contact
WHERE relation_id = @leverancierId AND ISNULL(name, N'') <> N'' ORDER BY seq_nr",
New With {.leverancierId = leverancierId})).ToList
            Dim hoofdEmail As String = Await conn.ExecuteScalarAsync(Of String)(
                "SELECT email FROM TALTENIX.relation WHERE id = @leverancierId", New With {.leverancierId = leverancierId})
            If hoofdEmail Is Nothing Then hoofdEmail = ""
            ' Puts the main address first as number 0 with no name, so saving that choice stores
            ' an empty contact.
            resultaat.Insert(0, New LeverancierContact() With {.Volgnr = 0, .Naam = "", .Email = hoofdEmail})
            Return resultaat
        End Using
    End Function

End Class
End Namespace
