Imports Microsoft.Data.SqlClient

Public Class TaltenixDatabase
    Public ReadOnly Property ConnectionString As String
    Public ReadOnly Property SysteemDatabase As String
    Public Property Gebruiker As String
    Public Property KostprijzenVerborgen As Boolean
    Public Property AankoopprijzenVerborgen As Boolean

    Public Sub New(connectionString As String, gebruiker As String, Optional systeemDatabase As String = "")
        _ConnectionString = connectionString
        Me.Gebruiker = gebruiker
        If String.IsNullOrWhiteSpace(systeemDatabase) Then systeemDatabase = New SqlConnectionStringBuilder(connectionString).InitialCatalog & "SYSTEM"
        _SysteemDatabase = systeemDatabase
        _pools = MaakPools(connectionString)
    End Sub

#Region "Verbinding"
    ' Een verbinding is niet thread-safe. We wijzen een ander pool-lid toe wanneer dat nog niet in
    ' gebruik is. Indien alles bezet is, slaan we toe op wie het minst bezet is.
    Private Const AantalPools As Integer = 16
    Private ReadOnly _pools As Pool()

    Private NotInheritable Class Pool
        Public ReadOnly ConnectionString As String
        Public InGebruik, Piek As Integer
        Public Sub New(cs As String)
            ConnectionString = cs
        End Sub
    End Class

    Private Shared Function MaakPools(connectionString As String) As Pool()
        Dim lijst As New List(Of Pool) From {New Pool(connectionString)}
        ' Extra pool-leden.
        Try
            Dim wachttijd = New SqlConnectionStringBuilder(connectionString).ConnectTimeout
            For index = 1 To AantalPools - 1
                ' Only ConnectTimeout differs, and SqlClient pools by connection string, so each
                ' member gets its own pool. A timeout of 15 gives members with 15 to 30.
                lijst.Add(New Pool(New SqlConnectionStringBuilder(connectionString) With {
                                                     .ConnectTimeout = wachttijd + index
                                                     }.ConnectionString))
            Next
        Catch

        End Try

        ' If building the variants fails, the members added so far are kept, always including the
        ' original string.
        Return lijst.ToArray()
    End Function

    Private Function NeemPool() As Pool
        Dim resultaat As Pool
        SyncLock _pools
            ' Members whose InGebruik is below their Piek come first, because they probably still
            ' hold idle opened connections. Ties go to the least used. Example: (InGebruik 2, Piek
            ' 3) is chosen before (0, 0).
            resultaat = _pools.OrderBy(Function(x) If(x.InGebruik >= x.Piek, 1, 0)).ThenBy(Function(x) x.InGebruik).First()
            resultaat.InGebruik += 1
            resultaat.Piek = Math.Max(resultaat.Piek, resultaat.InGebruik)
        End SyncLock
        Return resultaat
    End Function

    Private Sub GeefTerug(p As Pool)
        SyncLock _pools
            ' Clamped at zero so an extra return never drives the count negative.
            p.InGebruik = Math.Max(0, p.InGebruik - 1)
        End SyncLock
    End Sub

    Public Async Function OpwarmenAsync() As Task
        ' Starts as many opens as there are members. Failures are ignored so one member that
        ' cannot connect does not fail the warm-up.
        Await Task.WhenAll(Enumerable.Range(0, _pools.Length).Select(Async Function(i)
                                                                         Try
                                                                             Using verbinding = Await OpenAsync()
                                                                             End Using
                                                                         Catch
                                                                         End Try
                                                                     End Function).ToList())
    End Function

    Public Async Function OpenAsync(Optional annuleer As Threading.CancellationToken = Nothing) As Task(Of SqlConnection)
        'Wijs een pool-lid toe.
        Dim pool = NeemPool()
        Dim verbinding = New SqlConnection(pool.ConnectionString)
        ' Maak de pool vrij wanneer de verbinding gesloten is.
        Dim vrijgemaakt As Integer 'Gedeeld tussen meerdere draden:
        '  0 indien nog terug te geven, 1 indien al teruggegeven
        AddHandler verbinding.StateChange, Sub(s As Object, e As StateChangeEventArgs)
                                               ' The exchange makes sure only the first of this
                                               ' handler and the failed-open path returns the slot.
                                               If e.CurrentState = ConnectionState.Closed AndAlso
                                                   Threading.Interlocked.Exchange(vrijgemaakt, 1) = 0 Then GeefTerug(pool)
                                           End Sub

        'Open de verbinding.
        '(Er kan een uitzondering optreden.)
        Try
            Await verbinding.OpenAsync(annuleer)
        Catch
            If Threading.Interlocked.Exchange(vrijgemaakt, 1) = 0 Then GeefTerug(pool)
            verbinding.Dispose() 'sowieso veilig
            Throw
        End Try

        ' The caller owns the connection. Closing or disposing it frees the slot.
        Return verbinding
    End Function

#End Region


    Public ReadOnly Property SchemaPrefix As String
        Get
            ' Doubling ] keeps the name inside the brackets. For example, a]b gives
            ' [a]]b].TALTENIX.
            Return "[" & SysteemDatabase.Replace("]", "]]") & "].TALTENIX."
        End Get
    End Property

    ''' <summary>Kort voor SchemaPrefix: tabellen van de systeemdatabase.</summary>
    Public ReadOnly Property Sys As String
        Get
            Return SchemaPrefix
        End Get
    End Property

    ''' <summary>
    ''' Voert werk uit binnen één transactie op een eigen verbinding. Het werk wordt bevestigd als
    ''' het zonder uitzondering afloopt; anders wordt het teruggedraaid.
    ''' </summary>
    Public Async Function TransactieAsync(Of T)(werk As Func(Of SqlConnection, SqlTransaction, Task(Of T))) As Task(Of T)
        Using verbinding = Await OpenAsync()
            Using tx = verbinding.BeginTransaction()
                Dim resultaat = Await werk(verbinding, tx)
                tx.Commit()
                Return resultaat
            End Using
        End Using
    End Function

End Class
