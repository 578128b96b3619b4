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

    ''' <summary>Shows <paramref name="scherm"/> in a window with the "DialoogLaag" layer that the program's dialogs
    ''' open in, as the main window has, and returns that layer.</summary>
    Public Function ToonMetDialoogLaag(scherm As Avalonia.Controls.Control) As Avalonia.Controls.Grid
        Dim laag As New Avalonia.Controls.Grid With {.IsVisible = False}
        Dim venster As New Avalonia.Controls.Window
        Dim namen As New Avalonia.Controls.NameScope
        Avalonia.Controls.NameScope.SetNameScope(venster, namen)
        namen.Register("DialoogLaag", laag)
        Dim basis As New Avalonia.Controls.Grid
        basis.Children.Add(scherm) : basis.Children.Add(laag)
        venster.Content = basis
        venster.Show()
        Return laag
    End Function
End Module
