' Finds databases on the server that expose a bi.Info view and reads their deployment row into
' BiDatabase objects. ZoekBiDatabasesAsync lists candidate names over the _db connection, checks
' each for the view by three-part name, and only then opens a per-database connection through
' BiVerbinding to read the row. BiInfoAsync does the same check and read for one given name. A
' SqlException during the read skips that database, or yields Nothing in BiInfoAsync.
Imports PrivoNix.Dashboards
Imports Microsoft.Data.SqlClient
Imports Dapper

Namespace Dashboards
Partial Public Class SqlDashboards
    Implements IDashboards

    ' Vind alle echte BI-databases (view 'bi.Info'), met of zonder de eigen
    ' Taltenix-database 'TaltenixBI_'. Eigen is niveau 0, overige hoger.
    Private Async Function ZoekBiDatabasesAsync(bedrijf As String, volledig As Boolean) As Task(Of List(Of BiDatabase))
        Dim alles = New List(Of BiDatabase)

        Using conn = Await _db.OpenAsync()
            ' Skips system databases, offline or inaccessible ones, and the company's own and its
            ' SYSTEM database. The company's TaltenixBI_ database sorts first, then names
            ' containing BI.
            Dim namen = Await conn.QueryAsync(Of String)(
                "
SELECT name FROM sys.databases
WHERE database_id > 4 AND state = 0 AND HAS_DBACCESS(name) = 1 AND name <> @b AND name <> @b + N'SYSTEM'
ORDER BY CASE WHEN name = N'TaltenixBI_' + @b THEN 0 WHEN name LIKE N'%BI%' THEN 1 ELSE 2 END, name", New With {.b = bedrijf})

            For Each naam In namen.ToList()
                ' The check runs from the server connection, so the candidate database is not
                ' opened yet. Single quotes are doubled because the name sits inside an N''
                ' literal.
                Dim isBiDatabase = Await conn.ExecuteScalarAsync(Of Integer)($"SELECT CASE WHEN OBJECT_ID(N'{Haakjes(naam).Replace("'", "''")}.bi.Info', N'V') IS NULL THEN 0 ELSE 1 END")

                If isBiDatabase = 0 Then Continue For

                Try
                    Using biConn = BiVerbinding(naam)
                        Await biConn.OpenAsync()

                        ' Only the first row counts, and the casts fix the types Dapper maps. An
                        ' empty view gives Nothing, so nothing is added.
                        Dim info = Await biConn.QueryFirstOrDefaultAsync(Of BiDatabase)("SELECT TOP (1) CAST(TaltenixDatabase AS nvarchar(128)) AS TaltenixDatabase, CAST(Versie AS nvarchar(50)) AS Versie, CAST(Gedeployed AS datetime) AS Gedeployed FROM bi.Info")

                        If info IsNot Nothing Then
                            info.Naam = naam
                            alles.Add(info)

                            ' Unless volledig, the scan stops at the first database whose
                            ' TaltenixDatabase column matches bedrijf, ignoring case. For bedrijf
                            ' "ACME", a row holding "acme" ends the loop, and that database stays
                            ' in the result.
                            If volledig = False AndAlso String.Equals(info.TaltenixDatabase, bedrijf, StringComparison.OrdinalIgnoreCase) Then
                                Exit For
                            End If
                        End If
                    End Using
                Catch ex As SqlException
                    ' Database niet bereikbaar; overslaan
                End Try
            Next
        End Using

        Return alles
    End Function

    Private Async Function BiInfoAsync(naam As String) As Task(Of BiDatabase)
        Try
            Using conn = Await _db.OpenAsync()
                ' Existence and access are checked here because the name comes from the caller,
                ' not from sys.databases.
                Dim isBiDatabase = Await conn.ExecuteScalarAsync(Of Integer)($"SELECT CASE WHEN DB_ID(@n) IS NOT NULL AND HAS_DBACCESS(@n) = 1 AND OBJECT_ID(N'{Haakjes(naam).Replace("'", "''")}.bi.Info', N'V') IS NOT NULL THEN 1 ELSE 0 END", New With {.n = naam})

                If isBiDatabase = 0 Then Return Nothing
            End Using

            Using conn = BiVerbinding(naam)
                Await conn.OpenAsync()
                Dim info = Await conn.QueryFirstOrDefaultAsync(Of BiDatabase)("SELECT TOP (1) CAST(TaltenixDatabase AS nvarchar(128)) AS TaltenixDatabase, CAST(Versie AS nvarchar(50)) AS Versie, CAST(Gedeployed AS datetime) AS Gedeployed FROM bi.Info")

                If info IsNot Nothing Then info.Naam = naam

                Return info
            End Using
        Catch ex As SqlException
            Return Nothing
        End Try
    End Function

End Class
End Namespace
