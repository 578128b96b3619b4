Imports PrivoNix.Data

' The tests share the stand-in's one database: they run one after the other.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The database the tests run against: the SQL Server stand-in that `stubs/start` starts (port PRIVONIX_SQLPORT,
''' default 14333), reached through Microsoft.Data.SqlClient exactly as the program reaches SQL Server.
''' </summary>
Public Module StandIn
    Public ReadOnly Property ConnectionString As String
        Get
            Dim poort = If(Environment.GetEnvironmentVariable("PRIVONIX_SQLPORT"), "14333")
            Return $"Server=127.0.0.1,{poort};Database=DEMO;User ID=sa;Password=;TrustServerCertificate=True;Application Name=PRIVONIX"
        End Get
    End Property

    ''' <summary>A TaltenixDatabase on the stand-in's company database DEMO (system database DEMOSYSTEM).</summary>
    Public Function Database(Optional gebruiker As String = "test") As TaltenixDatabase
        Return New TaltenixDatabase(ConnectionString, gebruiker)
    End Function
End Module
