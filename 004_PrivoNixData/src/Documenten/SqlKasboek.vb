' Keeps a cash book in a SQL Server table through Dapper, where each row carries a running balance
' derived from the row before it. Every write opens a connection and a transaction, reads the last
' row with UPDLOCK and HOLDLOCK, and then inserts through SchrijfAsync. SchrijfAsync takes the
' next id and balance from that locked row, so concurrent writers queue until commit. Only the row
' with the highest id may be deleted, which keeps the balance chain intact. Public methods return
' a Dutch message on refusal and an empty string on success.
Imports PrivoNix.Documenten
Imports PrivoNix.Relaties
Imports Dapper
Imports Microsoft.Data.SqlClient

Namespace Documenten

    Public Class SqlKasboek
        Implements IKasboek

        Private ReadOnly _db As TaltenixDatabase

        ''' <summary>
        ''' Payment type for which SchrijfAsync adds In and subtracts Uit; every other type only
        ''' subtracts Uit.
        ''' </summary>
        Public Const Specien = 1
        Public Const Overschrijving = 7

        Public Sub New(db As TaltenixDatabase)
            _db = db
        End Sub

        ''' <summary>
        ''' Checks the input before any database access, so a missing row, an empty amount or a
        ''' negative amount never opens a connection.
        ''' </summary>
        Public Async Function VrijeIngaveAsync(rij As Kasboekrij) As Task(Of String) Implements IKasboek.VrijeIngaveAsync
            Dim q = "SELECT MAX([date]) FROM TALTENIX.cashbook WITH (UPDLOCK, HOLDLOCK)"
            If rij Is Nothing OrElse (rij.In = 0 AndAlso rij.Uit = 0) Then Return "Geef een bedrag in of uit."
            If rij.In < 0 OrElse rij.Uit < 0 Then Return "Bedragen zijn positief: een uitgave is een bedrag uit."

            Using conn = Await _db.OpenAsync()
                Using tx = conn.BeginTransaction()
                    ' Holds the lock until commit or dispose, so no other writer can add a row
                    ' while this date check and the insert run. An empty table yields Nothing, and
                    ' then any date is accepted.
                    Dim maxdat = Await conn.ExecuteScalarAsync(Of Date?)(q, , tx)
                    ' Compares against the date part only. If the last row is 12/03 at 15:00, a
                    ' row dated 12/03 passes and one dated 11/03 is refused. Returning here
                    ' disposes the transaction without commit, which rolls it back.
                    If maxdat IsNot Nothing AndAlso rij.Datum < maxdat.Value.Date Then
                        Return $"De datum mag niet vóór de laatste rij van het kasboek liggen ({maxdat.Value:dd/MM/yyyy})."
                    End If

                    ' A free entry is tied to no document. The empty Nummer is stored as NULL
                    ' through NULLIF in SchrijfAsync.
                    rij.Document = Nothing
                    rij.Nummer = ""

                    Await SchrijfAsync(conn, tx, rij, _db.Gebruiker)

                    tx.Commit()
                End Using
            End Using
            Return ""
        End Function

        Public Async Function MagKassaldoAsync() As Task(Of Boolean) Implements IKasboek.MagKassaldoAsync
            Using conn = Await _db.OpenAsync()
                Return Await MagKassaldoAsync(conn)
            End Using
        End Function

        ''' <summary>
        ''' Counts rows for the current login that have a nonzero administrator or
        ''' allow_cashbooksaldo flag; a NULL flag counts as 0.
        ''' </summary>
        Private Async Function MagKassaldoAsync(conn As SqlConnection) As Task(Of Boolean)
            Dim sql = $"
SELECT COUNT(*) FROM {_db.SchemaPrefix}[user] WHERE [login] = @g AND (ISNULL(administrator, 0) <> 0 OR ISNULL(allow_cashbooksaldo, 0) <> 0)"
            Dim n = Await conn.ExecuteScalarAsync(Of Integer)(sql, New With {.g = _db.Gebruiker})
            Return n > 0
        End Function

        Public Async Function KassaldoAsync(nieuwSaldo As Double, opmerking As String) As Task(Of String) Implements IKasboek.KassaldoAsync
            Using conn = Await _db.OpenAsync()
                If Not Await MagKassaldoAsync(conn) Then
                    Return "Het kassaldo wijzigen mag enkel een administrator of wie in TALTENIX ""Kassaldo wijzigen"" mag."
                End If
                Using tx = conn.BeginTransaction()
                    ' In and Uit stay at their defaults. The balance is forced through saldoVast
                    ' instead of being computed from the previous row.
                    Dim rij As New Kasboekrij With {
                        .Datum = Date.Now,
                        .Wijze = Specien,
                        .Opmerking = If(String.IsNullOrWhiteSpace(opmerking), $"Kassaldo: {_db.Gebruiker}", opmerking)
                    }
                    Await SchrijfAsync(conn, tx, rij, _db.Gebruiker, nieuwSaldo)
                    tx.Commit()
                End Using
            End Using
            Return ""
        End Function

        Public Async Function VerwijderLaatsteAsync(id As Integer) As Task(Of String) Implements IKasboek.VerwijderLaatsteAsync
            Using conn = Await _db.OpenAsync()
                Using tx = conn.BeginTransaction()
                    ' An empty table gives 0, so only id 0 passes, and the delete then removes
                    ' nothing.
                    Dim laatste = Await conn.ExecuteScalarAsync(Of Integer)("SELECT ISNULL(MAX(id), 0) FROM TALTENIX.cashbook WITH (UPDLOCK, HOLDLOCK)", , tx)
                    If laatste <> id Then Return "Enkel de laatste rij van het kasboek kan weg (anders klopt het saldo van de volgende niet meer). Zet het recht met een nieuwe rij."
                    Await conn.ExecuteAsync("DELETE FROM TALTENIX.cashbook WHERE id = @id", New With {.id = id}, tx)
                    tx.Commit()
                End Using
            End Using
            Return ""
        End Function

        Public Async Function ArchiverenAsync(tot As Date) As Task(Of Integer) Implements IKasboek.ArchiverenAsync
            ' DATEADD makes the whole day of tot inclusive. With tot 31/12 at 14:00, .Date gives
            ' 31/12 and every row before 01/01 00:00 qualifies. Rows already archived are left
            ' alone, and the count of changed rows is returned.
            Dim sql = "UPDATE TALTENIX.cashbook SET fl_archive = 1, ts_modif = GETDATE(), user_modif = @wie WHERE [date] < DATEADD(day, 1, @tot) AND ISNULL(fl_archive, 0) = 0"
            Using conn = Await _db.OpenAsync()
                Return Await conn.ExecuteAsync(sql, New With {.tot = tot.Date, .wie = _db.Gebruiker})
            End Using
        End Function

        Public Async Function ActiefAsync() As Task(Of Boolean) Implements IKasboek.ActiefAsync
            Using conn = Await _db.OpenAsync()
                Return Await IsActiefAsync(conn, Nothing, _db.SchemaPrefix)
            End Using
        End Function

        ''' <summary>
        ''' The cash book counts as active when menu entry 98 is not hidden. The tx parameter lets a
        ''' caller run this inside its own transaction.
        ''' </summary>
        Friend Shared Async Function IsActiefAsync(conn As SqlConnection, tx As SqlTransaction, sys As String) As Task(Of Boolean)
            Dim sql = $"SELECT COUNT(*) FROM {sys}menu WHERE id = 98 AND ISNULL(hide, 0) = 0"
            Dim aant = Await conn.ExecuteScalarAsync(Of Integer)(sql, , tx)
            Return aant > 0
        End Function

        Public Async Function LijstAsync(van As Date?, tot As Date?, metArchief As Boolean) As Task(Of List(Of Kasboekrij)) Implements IKasboek.LijstAsync
            ' Returns the 5000 newest rows by id. A NULL van or tot drops that bound, and the
            ' payment name comes from code 81 through a left join, so rows without a match still
            ' appear.
            Dim sql = $"
SELECT TOP (5000) k.id AS Id, k.[date] AS Datum, k.document AS Document, ISNULL(k.invoice_id, N'') AS Nummer, ISNULL(k.type, 0) AS Soort, ISNULL(k.seq_nr, 0) AS Volgnr,
       ISNULL(k.relation_id, 0) AS RelatieId, ISNULL(k.name, N'') AS Naam, ISNULL(k.paymenttype, 0) AS Wijze, ISNULL(LTRIM(RTRIM(c.descr_l1)), N'') AS WijzeNaam,
       ISNULL(k.amount_in, 0) AS [In], ISNULL(k.amount_out, 0) AS Uit, ISNULL(k.saldo, 0) AS Saldo, ISNULL(k.remark, N'') AS Opmerking,
       CAST(ISNULL(k.fl_archive, 0) AS bit) AS Gearchiveerd
FROM TALTENIX.cashbook AS k LEFT JOIN {_db.SchemaPrefix}code AS c ON c.code = 81 AND c.value = k.paymenttype
WHERE (@van IS NULL OR k.[date] >= @van) AND (@tot IS NULL OR k.[date] < DATEADD(day, 1, @tot)) AND (@metArchief = 1 OR ISNULL(k.fl_archive, 0) = 0)
ORDER BY k.id DESC"
            Using conn = Await _db.OpenAsync()
                Dim lijst = Await conn.QueryAsync(Of Kasboekrij)(sql, New With {van, tot, metArchief})
                Return lijst.ToList()
            End Using
        End Function

        Public Async Function SaldoAsync() As Task(Of Double) Implements IKasboek.SaldoAsync
            Using conn = Await _db.OpenAsync()
                ' Takes the balance of the highest id; an empty table yields 0.
                Return Await conn.ExecuteScalarAsync(Of Double)("SELECT TOP (1) ISNULL(saldo, 0) FROM TALTENIX.cashbook ORDER BY id DESC")
            End Using
        End Function

        Public Async Function BetaalwijzenAsync() As Task(Of List(Of Keuze)) Implements IKasboek.BetaalwijzenAsync
            Dim sql = $"SELECT value AS Waarde, LTRIM(RTRIM(ISNULL(descr_l1, N''))) AS Tekst FROM {_db.SchemaPrefix}code WHERE code = 81 ORDER BY value"
            Using conn = Await _db.OpenAsync()
                Dim lijst = Await conn.QueryAsync(Of Keuze)(sql)
                Return lijst.ToList
            End Using
        End Function

        ''' <summary>
        ''' The caller must supply an open transaction on conn so that the lock taken here lasts
        ''' until it commits.
        ''' </summary>
        Friend Shared Async Function SchrijfAsync(conn As SqlConnection, tx As SqlTransaction, rij As Kasboekrij, gebruiker As String, Optional saldoVast As Double? = Nothing) As Task(Of Integer)

            Dim laatste = Await conn.QuerySingleOrDefaultAsync(Of (id As Integer, saldo As Double))(
                "SELECT TOP (1) id, ISNULL(saldo, 0) FROM TALTENIX.cashbook WITH (UPDLOCK, HOLDLOCK) ORDER BY id DESC", , tx)
            ' On an empty table QuerySingleOrDefault gives the default tuple, so the first id is 1
            ' and the starting balance is 0.
            Dim id = laatste.id + 1

            ' With a last balance of 100, In 20 and Uit 5, a Specien row gives 115 and any other
            ' type gives 95, since In is ignored. A given saldoVast replaces both.
            Dim nieuwSaldo = If(saldoVast, If(rij.Wijze = SqlKasboek.Specien, laatste.saldo + rij.In - rij.Uit, laatste.saldo - rij.Uit))

            ' Naam and Opmerking are cut to 50 characters, a RelatieId of 0 becomes NULL, and
            ' fl_archive always starts at 0.
            Dim sql = "
INSERT INTO TALTENIX.cashbook (id, [date], document, invoice_id, type, seq_nr, relation_id, name, paymenttype, amount_in, amount_out, saldo, remark, fl_archive,
    ts_crea, user_crea, ts_modif, user_modif)
VALUES (@id, @Datum, @Document, NULLIF(@Nummer, N''), @Soort, @Volgnr, NULLIF(@RelatieId, 0), LEFT(@Naam, 50), @Wijze, @In, @Uit, @saldo, LEFT(@Opmerking, 50), 0,
    GETDATE(), @gebruiker, GETDATE(), @gebruiker)"
            Await conn.ExecuteAsync(sql, New With {.id = id, rij.Datum, rij.Document, rij.Nummer, rij.Soort, rij.Volgnr, rij.RelatieId, rij.Naam, rij.Wijze, rij.In, rij.Uit, .saldo = nieuwSaldo, rij.Opmerking, gebruiker}, tx)

            Return id
        End Function

    End Class

End Namespace
