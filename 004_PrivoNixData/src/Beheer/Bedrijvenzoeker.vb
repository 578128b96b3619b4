' Reads the company databases registered in a system database's TALTENIX.company table and probes
' each one over a single open connection. BedrijvenAsync fetches the rows with non-archived
' companies first, then checks per row that the database exists and is accessible, then that it
' holds TALTENIX.relation, and only then looks up the test database and data size. A failed probe
' marks a row as not existing or leaves its test and size fields at their defaults, so the list is
' still returned in full.
Imports PrivoNix.Data.Database
Imports PrivoNix.Contract
Imports Microsoft.Data.SqlClient
Imports Dapper

Namespace Beheer

  Public Class GevondenBedrijf
    Public Property Server As String = ""
    Public Property SysteemDatabase As String = ""
    Public Property Database As String = ""
    Public Property Naam As String = ""
    Public Property Gearchiveerd As Boolean
    Public Property Bestaat As Boolean
    Public Property Bron As String = ""
    Public Property ServerNaam As String = ""
    Public Property GrootteMb As Long
    Public Property TestBestaat As Boolean
  End Class

  ' De bedrijvenzoeker: in de taltenix.company-lijst van de systeemdatabase lezen we alle
  ' bedrijvendatabases. company = het bedrijf; descr = de omschrijving;
  ' database = de bedrijvendatabase waar de data voor het bedrijf staat.
  Public NotInheritable Class Bedrijvenzoeker

    Private Sub New()
    End Sub

    Public Shared Async Function BedrijvenAsync(ByVal connectionString As String, ByVal systeemDatabase As String) As Task(Of List(Of GevondenBedrijf))
      ' InitialCatalog replaces any database named in the caller's string, so the company query
      ' always runs against the given system database.
      Dim csb As New SqlConnectionStringBuilder(connectionString) With {.InitialCatalog = systeemDatabase, .ConnectTimeout = 15}
      Using conn = New SqlConnection(csb.ConnectionString)
        Await conn.OpenAsync()
        Dim rows = Await conn.QueryAsync(Of (String, String, Integer?))(
                   "SELECT LTRIM(RTRIM(ISNULL([database], N''))), LTRIM(RTRIM(ISNULL(descr, ISNULL(company, N'')))), CAST(ISNULL(archive, 0) AS int)" & vbLf &
                   "                     FROM TALTENIX.company WHERE LTRIM(RTRIM(ISNULL([database], N''))) <> N'' ORDER BY ISNULL(archive, 0), descr")
        Dim raw = rows.ToList()
        'De feitelijke servernaam; zonder resultaat de DataSource van de verbinding
        Dim dbServer = If(Await conn.ExecuteScalarAsync(Of String)("SELECT CAST(@@SERVERNAME AS nvarchar(256))"), csb.DataSource)
        Dim bedrijven As New List(Of GevondenBedrijf)
        For Each r In raw
          Dim bg As New GevondenBedrijf() With {.Server = csb.DataSource, .SysteemDatabase = systeemDatabase,
                    .Database = r.Item1, .ServerNaam = dbServer}
          ' An empty description falls back to the database name; the SQL has already turned a
          ' null descr into company, then into an empty string.
          bg.Naam = If(r.Item2 = "", r.Item1, r.Item2)
          ' A null archive counts as not archived because the query maps it to 0.
          bg.Gearchiveerd = (r.Item3.GetValueOrDefault() <> 0)
          Try
            'Bestaat: de database is toegankelijk en bevat de relation-tabel
            bg.Bestaat = (Await conn.ExecuteScalarAsync(Of Integer)(
              "SELECT CASE WHEN DB_ID(@db) IS NOT NULL AND HAS_DBACCESS(@db) = 1 THEN 1 ELSE 0 END", New With {.Db = r.Item1}) = 1)
            If bg.Bestaat Then
              ' Doubling ] lets the name sit inside [..] in the size query, where an identifier
              ' cannot be a parameter; for example, a]b becomes [a]]b].
              Dim safe = r.Item1.Replace("]", "]]")
              bg.Bestaat = (Await conn.ExecuteScalarAsync(Of Integer)(
                "SELECT CASE WHEN OBJECT_ID(QUOTENAME(@db) + N'.TALTENIX.relation') IS NULL THEN 0 ELSE 1 END", New With {.Db = r.Item1}) = 1)
              If bg.Bestaat Then
                ' This inner Try means a failed test or size lookup still leaves Bestaat True.
                Try
                  bg.TestBestaat = (Await conn.ExecuteScalarAsync(Of Integer)(
                    "SELECT CASE WHEN DB_ID(@t) IS NULL THEN 0 ELSE 1 END", New With {.t = Testomgeving.TestNaam(r.Item1)}) = 1)
                  ' size counts 8 KB pages, so 1280 pages gives 1280 * 8 / 1024 = 10 MB, with
                  ' integer division truncating.
                  bg.GrootteMb = Await conn.ExecuteScalarAsync(Of Long)(
                    String.Format("SELECT ISNULL(SUM(CAST(size AS bigint)), 0) * 8 / 1024 FROM [{0}].sys.database_files WHERE type = 0", safe))
                Catch ex As Exception
                  ' geen test- of grootte-informatie beschikbaar
                End Try
              End If
            End If
          Catch ex As Exception
            ' Any error during the probes marks the company as not existing, but it is still added
            ' to the list.
            bg.Bestaat = False
          End Try
          bedrijven.Add(bg)
        Next
        Return bedrijven
      End Using
    End Function

  End Class

End Namespace
