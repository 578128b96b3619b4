' Stores an uploaded photo against a work order and returns an empty string on success, otherwise
' a message for the user. After validation, one transaction checks for a duplicate filename and
' inserts the row under the same locks.
Imports System.IO
Imports System.Threading
Imports PrivoNix.Documenten
Imports Dapper
Imports Microsoft.Data.SqlClient

Namespace Documenten
    Partial Public Class SqlWerkbonnen
        Implements IWerkbonnen

        Public Async Function FotoToevoegenAsync(werkbon As String, bestandsnaam As String, inhoud As Byte()) As Task(Of String) Implements IWerkbonnen.FotoToevoegenAsync
            If String.IsNullOrWhiteSpace(werkbon) Then
                Return "Bewaar de werkbon eerst."
            End If
            If inhoud Is Nothing OrElse inhoud.Length = 0 Then
                Return "Het bestand is leeg."
            End If

            ' A null name becomes empty, and any directory part is dropped, so "map\a.jpg" is
            ' stored as "a.jpg".
            Dim Naam = Afgekapt(Path.GetFileName(If(bestandsnaam, "").Trim()), 500)
            If Naam = "" Then
                Return "Geen bestandsnaam."
            End If

            Using cn As SqlConnection = Await _db.OpenAsync(CancellationToken.None)
                Using tx As SqlTransaction = cn.BeginTransaction()
                    ' These locks are held until commit, so a parallel call for the same work
                    ' order waits instead of inserting the same name twice.
                    Dim bestaat = Await cn.ExecuteScalarAsync(Of Integer)(
                        "SELECT COUNT(*) FROM TALTENIX.workdoc_pictures WITH (UPDLOCK, HOLDLOCK) WHERE workdoc_id = @werkbon AND filename = @naam",
                        New With {.werkbon = werkbon, .naam = Naam}, tx)

                    If bestaat > 0 Then
                        tx.Rollback()
                        Return $"{Naam}: die bestandsnaam bestaat al bij deze werkbon."
                    End If

                    ' Sequence numbers continue per work order: with 1, 2 and 3 present, the new
                    ' row gets 4, and the first photo gets 1.
                    Await cn.ExecuteAsync(
                        vbLf & "INSERT INTO TALTENIX.workdoc_pictures (workdoc_id, seq_nr, filename, picture)" & vbLf &
                        "SELECT @werkbon, ISNULL((SELECT MAX(seq_nr) FROM TALTENIX.workdoc_pictures WITH (UPDLOCK, HOLDLOCK) WHERE workdoc_id = @werkbon), 0) + 1, @naam, @inhoud",
                        New With {.werkbon = werkbon, .naam = Naam, .inhoud = inhoud}, tx)

                    tx.Commit()
                End Using
            End Using
            ' An empty string signals success.
            Return ""
        End Function
    End Class
End Namespace
