Imports Dapper
Imports Microsoft.Data.SqlClient

Public NotInheritable Class Nummering

    ''' <summary>
    ''' SQL Server error 2627 is a violation of a primary key or unique constraint, and 2601 is
    ''' a duplicate key in a unique index. Both mean the number was already taken, so both
    ''' trigger a retry.
    ''' </summary>
    Private Const SleutelBestaatAl = 2627
    Private Const UniekeIndexBestaatAl = 2601

    ''' <summary>
    ''' Instances are not allowed, because all members are Shared.
    ''' </summary>
    Private Sub New()
    End Sub


    ''' <summary>
    ''' Bepaal een nieuw(e) nummer door de MAX te nemen van een kolom en 1 op te tellen. Als de 
    ''' tabel nog geen records bevat, is het resultaat de waarde van <paramref name="start"/>.
    ''' <para>
    ''' De <paramref name="voegToe"/> functie wordt vervolgens met deze gegeneerde waarde 
    ''' uitgevoerd.
    ''' </para>
    ''' <para>
    ''' Om te voorkomen dat dezelfde nummers worden gegenereerd wanneer deze in een multi-gebruiker
    ''' omgeving worden uitgevoerd wordt de SQL opdracht om het nummer te genereren met een lock op
    ''' de tabel uitgevoerd. Ook wordt hierdoor een niet-unieke waarde voor de status nu 
    ''' geblokkeerd. Als bij het uitvoeren van het toevoegen een ' unique contraint' fout optreed
    ''' dan wordt de voegToeMetMaxPlusEenAsync opdracht volledig opnieuw uitgevoerd -- met een 
    ''' beperkt aantal pogingen. bij elke nieuwe poging wordt een tijdelijke lock op de tabel 
    ''' genomen en wordt een nieuw nummer gegenereerd.
    ''' </para>
    ''' </summary>
    ''' <param name="db">De database connectie waaronder de transacite moet worden uitgevoerd</param>
    ''' <param name="tabel">De tabel die bijgewerkt gaat worden</param>
    ''' <param name="kolom">De kolom die het nummer moet bevatten</param>
    ''' <param name="start">Het startnummer ingeval de tabel nog leeg is</param>
    ''' <param name="voegToe">De functie die wordt uitgeroepen met de nieuwe verkregen 
    ''' waarde -- dit is meteen ook het resultaat van voegToeMetMaxPlusEenAsync</param>
    ''' <returns>De nieuw gegenereerde positieve waarde</returns>
    Public Shared Function VoegToeMetMaxPlusEenAsync(db As TaltenixDatabase, tabel As String,
                kolom As String, start As Integer,
                voegToe As Func(Of SqlConnection, SqlTransaction, Integer, Task)) As Task(Of Integer)
        Return VoegToeMetMaxPlusEenAsync(db, tabel, kolom, start, "", Nothing, voegToe)
    End Function


    ''' <summary>
    ''' This matches the same two error numbers as the catch filter in
    ''' VoegToeMetMaxPlusEenAsync, so keep both in step. Callers of MaxPlusEenAsync can use it
    ''' to run their own retry.
    ''' </summary>
    Public Shared Function IsSleutelconflict(ex As Exception) As Boolean
        Dim sqlException = TryCast(ex, SqlException)
        Return sqlException IsNot Nothing AndAlso (sqlException.Number = SleutelBestaatAl OrElse sqlException.Number = UniekeIndexBestaatAl)
    End Function


    ''' <summary>
    ''' Geef een volgend teller nummer uit TALTENIX.parameter, op een transactie-veilige manier.
    ''' </summary>
    ''' <param name="conn">De actieve SQL verbinding</param>
    ''' <param name="tx">De actieve transactie</param>
    ''' <param name="sleutel">De [key] in TALTENIX.parameter, bijvoorbeeld 'order.vkrd'</param>
    ''' <param name="gebruiker">Wordt opgenomen als user_crea bij nieuwe rijen</param>
    ''' <returns>Een nieuw uniek nummer (≥ 100)</returns>
    ''' <remarks>
    ''' De UPDATE met UPDLOCK/HOLDLOCK serialiseert gelijktijdige aanroepers: de transactie neemt
    ''' een exclusieve sleutel-lock tot de COMMIT/ROLLBACK (geen gaten in de telling).
    ''' </remarks>
    Public Shared Async Function VolgendeTellerAsync(conn As SqlConnection, tx As SqlTransaction,
                sleutel As String, gebruiker As String) As Task(Of Integer)
        ' This returns the stored value and then increments it. For example, value_lng 250
        ' gives 250 and stores 251. A missing key gives 100 and stores 101, so the next call
        ' gets 101. The change belongs to the caller's transaction, so a rollback takes the
        ' number back.
        Return Await conn.ExecuteScalarAsync(Of Integer)("
DECLARE @n int;
UPDATE TALTENIX.parameter WITH (UPDLOCK, HOLDLOCK)
SET @n = ISNULL(value_lng, 0), value_lng = ISNULL(value_lng, 0) + 1, ts_modif = GETDATE(), user_modif = @gebruiker
WHERE [key] = @sleutel;
IF @@ROWCOUNT = 0
BEGIN
    -- Zoals TALTENIX: een nieuwe teller begint op 100.
    SET @n = 100;
    INSERT INTO TALTENIX.parameter ([key], value_lng, value_char, ts_crea, user_crea)
    VALUES (@sleutel, 101, N'', GETDATE(), @gebruiker);
END
SELECT @n;", New With {.sleutel = sleutel, .gebruiker = gebruiker}, tx)
    End Function


    ''' <summary>
    ''' Bepaal een nieuw(e) nummer door de MAX te nemen van een kolom en 1 op te tellen. Als de 
    ''' tabel nog geen records bevat, is het resultaat de waarde van <paramref name="start"/>.
    ''' <para>
    ''' De <paramref name="voegToe"/> functie wordt vervolgens met deze gegeneerde waarde 
    ''' uitgevoerd.
    ''' </para>
    ''' <para>
    ''' Om te voorkomen dat dezelfde nummers worden gegenereerd wanneer deze in een multi-gebruiker
    ''' omgeving worden uitgevoerd wordt de SQL opdracht om het nummer te genereren met een lock op
    ''' de tabel uitgevoerd. Ook wordt hierdoor een niet-unieke waarde voor de status nu 
    ''' geblokkeerd. Als bij het uitvoeren van het toevoegen een ' unique contraint' fout optreed
    ''' dan wordt de voegToeMetMaxPlusEenAsync opdracht volledig opnieuw uitgevoerd -- met een 
    ''' beperkt aantal pogingen. bij elke nieuwe poging wordt een tijdelijke lock op de tabel 
    ''' genomen en wordt een nieuw nummer gegenereerd.
    ''' </para>
    ''' </summary>
    ''' <param name="db">De database connectie waaronder de transacite moet worden uitgevoerd</param>
    ''' <param name="tabel">De tabel die bijgewerkt gaat worden</param>
    ''' <param name="kolom">De kolom die het nummer moet bevatten</param>
    ''' <param name="start">Het startnummer ingeval de tabel nog leeg is</param>
    ''' <param name="filter">Optionele filter om subsets of prefix-ed nummers mogelijk te maken</param>
    ''' <param name="voegToe">De functie die wordt uitgeroepen met de nieuwe verkregen 
    ''' waarde -- dit is meteen ook het resultaat van voegToeMetMaxPlusEenAsync</param>
    ''' <returns>De nieuw gegenereerde positieve waarde</returns>
    Public Shared Async Function VoegToeMetMaxPlusEenAsync(db As TaltenixDatabase, tabel As String,
                kolom As String, start As Integer, filter As String, filterParameters As Object,
                voegToe As Func(Of SqlConnection, SqlTransaction, Integer, Task)) As Task(Of Integer)

        ' Zet de parameters om naar een DynamicParameters object
        Dim parameters As New DynamicParameters(filterParameters)
        parameters.Add("start", start)

        ' tabel, kolom and filter go into the SQL text as they are. Only @start and the
        ' filter's own parameters are bound. The name start is reserved, because the Add above
        ' sets it after the filter values.
        Dim sql As String =
                $"SELECT ISNULL(MAX({kolom}) + 1, @start) FROM {tabel} WITH (UPDLOCK, HOLDLOCK)" +
                If(String.IsNullOrEmpty(filter), "", " WHERE " & filter)

        ' Each attempt uses a new connection and transaction, so it reads a fresh MAX. There
        ' are at most five attempts.
        For i = 1 To 5
            Using conn = Await db.OpenAsync()
                Using tx = conn.BeginTransaction()
                    Dim nummer As Integer
                    Try
                        ' UPDLOCK with HOLDLOCK keeps the range locked until Commit or
                        ' Rollback. Other callers wait here and do not read the same MAX. For
                        ' this reason voegToe must do its work on the conn and tx it is given.
                        nummer = Await conn.ExecuteScalarAsync(Of Integer)(sql, parameters, tx)

                        Await voegToe.Invoke(conn, tx, nummer)
                        tx.Commit()
                        Return nummer
                    Catch ex As SqlException When ex.Number = SleutelBestaatAl OrElse ex.Number = UniekeIndexBestaatAl
                        ' The rollback releases the locks before the next attempt.
                        tx.Rollback()
                    End Try
                End Using
            End Using

            Debug.Print($"Conflict gedetecteerd bij toevoegen van element {i}")
        Next

        ' This is reached only after five key conflicts in a row.
        Throw New InvalidOperationException($"Geen vrij nummer gevonden in {tabel} na 5 pogingen.")
    End Function

    ''' <summary>
    ''' De MAX van een een kolom van een tabel + 1. Als de 
    ''' tabel nog geen records bevat, is het resultaat de waarde van <paramref name="start"/>.
    ''' </summary>
    ''' <param name="conn">De connectie waaronder de transactie moet worden uitgevoerd</param>
    ''' <param name="tx">De transacite waaronder de bewerking moet worden uitgevoerd</param>
    ''' <param name="tabel">De tabel waarvan de grootste waarde moet worden opgehaald</param>
    ''' <param name="kolom">De kolom die het nummer moet bevatten</param>
    ''' <param name="start">Het startnummer ingeval de tabel nog leeg is</param>
    ''' <param name="filter">Optionele filter om subsets of prefix-ed nummers mogelijk te maken</param>
    ''' <returns>De nieuw gegenereerde positieve waarde</returns>
    Public Shared Async Function MaxPlusEenAsync(conn As SqlConnection, tx as SqlTransaction, tabel As String, kolom As String, start As Integer, Optional filter As String = "", Optional filterParameters as Object = Nothing) As Task(Of Integer)

        ' Zet de parameters om naar een DynamicParameters object
        Dim parameters As New DynamicParameters(filterParameters)
        parameters.Add("start", start)

        ' There is no retry here. The lock and the insert belong to the caller's transaction,
        ' and so does handling a key conflict.
        Return Await conn.ExecuteScalarAsync(Of Integer)(
            $"SELECT ISNULL(MAX({kolom}) + 1, @start) FROM {tabel} WITH (UPDLOCK, HOLDLOCK)" + If(String.IsNullOrEmpty(filter), "", " WHERE " & filter), parameters, tx)
    End Function


End Class
