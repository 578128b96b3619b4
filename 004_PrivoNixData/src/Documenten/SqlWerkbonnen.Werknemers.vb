' Keeps a work document's employee links in line with a wanted list, inside the caller's
' connection and transaction. BewaarWerknemersAsync removes unwanted links, then inserts each
' missing one with a per-document sequence number and an identity from VolgendeIdentiteitAsync.
' That identity comes from a named counter but is raised above the table's current maximum when
' the counter lags behind.
Imports Dapper
Imports PrivoNix.Documenten
Imports PrivoNix.Documenten.Werkbonnen
Imports Microsoft.Data.SqlClient

Namespace Documenten

    Partial Public Class SqlWerkbonnen : Implements IWerkbonnen

        Private Async Function VolgendeIdentiteitAsync(conn As SqlConnection, tx As SqlTransaction, sleutel As String, tabel As String) As Task(Of Integer)
            Dim veld = Await Nummering.VolgendeTellerAsync(conn, tx, sleutel, _db.Gebruiker)
            ' UPDLOCK with HOLDLOCK keeps this maximum locked until tx ends, so concurrent
            ' transactions cannot read the same value.
            Dim maxDb = Await conn.ExecuteScalarAsync(Of Integer?)($"SELECT MAX(id_identity) FROM {tabel} WITH (UPDLOCK, HOLDLOCK)",
                                                                   transaction:=tx)
            ' Example: counter yields 5 and the table max is 8, so veld becomes 9 and the
            ' parameter is set to 10. An empty table gives Nothing and the counter value stands.
            If maxDb.HasValue AndAlso veld <= maxDb.Value Then
                veld = maxDb.Value + 1
                Await conn.ExecuteAsync("UPDATE TALTENIX.parameter SET value_lng = @volgende WHERE [key] = @sleutel",
                                        New With {.volgende = veld + 1, .sleutel = sleutel},
                                        tx)
            End If
            Return veld
        End Function

        Private Async Function BewaarWerknemersAsync(conn As SqlConnection, tx As SqlTransaction, nummer As String, identiteit As Integer, werknemers As List(Of Integer)) As Task
            ' Zero ids are dropped and duplicates removed before comparing with the stored links.
            Dim gewensteWerknemers = werknemers.Where(Function(x) x <> 0).Distinct().ToList()
            Dim huidigeWerknemers = (Await conn.QueryAsync(Of Integer)("SELECT employee_id FROM TALTENIX.workdoc_employee WHERE workdoc_id = @nummer",
                                                                        New With {.nummer = nummer}, tx)).ToList()
            If huidigeWerknemers.Except(gewensteWerknemers).Any() Then
                ' When nothing is wanted, the list {-1} is passed so the NOT IN list is never
                ' empty and every link of the document is deleted.
                Await conn.ExecuteAsync("DELETE FROM TALTENIX.workdoc_employee WHERE workdoc_id = @nummer AND employee_id NOT IN @gewenst",
                                        New With {.nummer = nummer, .gewenst = If(gewensteWerknemers.Count = 0, New List(Of Integer) From {-1}, gewensteWerknemers)},
                                        tx)
            End If

            For Each werknemer In gewensteWerknemers.Except(huidigeWerknemers)
                ' Queried inside the loop so each inserted row sees the previous insert and gets
                ' the next seq_nr.
                Dim seq = Await Nummering.MaxPlusEenAsync(conn, tx, "TALTENIX.workdoc_employee", "seq_nr", 1, "workdoc_id = @nummer", New With {.nummer = nummer})
                Dim wid = Await VolgendeIdentiteitAsync(conn, tx, "workdoc_employee", "TALTENIX.workdoc_employee")
                Await conn.ExecuteAsync("
INSERT INTO TALTENIX.workdoc_employee (employee_id, workdoc_id, id_identity, id_workdoc, seq_nr, ts_crea, user_crea, ts_modif, user_modif)
VALUES (@id, @nummer, @identiteit, @werkbon, @seq, GETDATE(), @gebruiker, GETDATE(), @gebruiker)",
                                        New With {.id = werknemer, .nummer = nummer, .identiteit = wid, .werkbon = identiteit, .seq = seq, .gebruiker = _db.Gebruiker},
                                        tx)
            Next
        End Function

    End Class

End Namespace
