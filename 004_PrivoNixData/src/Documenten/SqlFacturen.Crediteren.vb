' Credits an invoice, optionally limited to given line sequence numbers, inside one database
' transaction that commits only when the result carries no error. Key conflicts while numbering
' trigger a retry on a fresh connection, up to five attempts. A helper logs a transfer-line
' history row, using an id taken from the counter within the same transaction.
Imports PrivoNix.Boekhouding

Imports PrivoNix.Boekhouding.Artikelbeheer
Imports PrivoNix.Data.Artikelbeheer
Imports PrivoNix.Data.Boekhouding

Imports PrivoNix.Contract
Imports PrivoNix.Documenten
Imports PrivoNix.Lijsten
Imports Dapper

Namespace Documenten

    Partial Public Class SqlFacturen
        Implements IFacturen, IWeergavebron


#Region "Control"

        Private Async Function GeschiedenisAsync(
            conn As Microsoft.Data.SqlClient.SqlConnection, tx As Microsoft.Data.SqlClient.SqlTransaction,
            vanSoort As Integer, wb As String, identiteit As Integer,
            naar As Integer, nummer As String, naarIdentiteit As Integer) As Task

            ' The id comes from the shared counter inside the caller's transaction, so it is
            ' rolled back together with the insert.
            Dim id = Await Nummering.VolgendeTellerAsync(conn, tx, "transfer_line_history", _db.Gebruiker)

            Await conn.ExecuteAsync("
INSERT INTO TALTENIX.transfer_line_history (id, transfer_from_type, transfer_from_id, transfer_from_identity, transfer_to_type, transfer_to_id, transfer_to_identity,
    ts_crea, user_crea, ts_modif, user_modif)
VALUES (@id, @vanSoort, @wb, @identiteit, @naar, @nummer, @naarIdentiteit, GETDATE(), @gebruiker, GETDATE(), @gebruiker)",
            New With {id, vanSoort, wb, identiteit, naar, nummer, naarIdentiteit, .gebruiker = _db.Gebruiker},
            tx)

        End Function

#End Region

#Region "Creditering"

        Public Async Function CrediterenAsync(factuur As String, volgnummers As IEnumerable(Of Integer)) As Task(Of DocumentResultaat) Implements IFacturen.CrediterenAsync

            ' Materialised once so every retry uses the same list; a null argument stays Nothing.
            Dim volgnummersLijst As List(Of Integer) = volgnummers?.ToList()

            For poging As Integer = 1 To 5
                Using conn = Await _db.OpenAsync()
                    Using tx = conn.BeginTransaction()
                        Try
                            Dim resultaat = Await CrediterenInTransactieAsync(conn, tx, factuur, volgnummersLijst)

                            ' In VB a Nothing error compares equal to "", so it counts as success;
                            ' any error text undoes all writes of this attempt.
                            If resultaat.Fout <> "" Then
                                tx.Rollback()
                            Else
                                tx.Commit()
                            End If

                            Return resultaat

                        Catch ex As Exception When Nummering.IsSleutelconflict(ex) AndAlso poging < 5
                            ' Only key conflicts on attempts one to four land here; on the fifth,
                            ' the exception reaches the caller.
                            tx.Rollback()
                        End Try
                    End Using
                End Using
            Next

            Return New DocumentResultaat() With {.Fout = "Geen vrij nummer gevonden; probeer opnieuw."}

        End Function

#End Region

    End Class

End Namespace
