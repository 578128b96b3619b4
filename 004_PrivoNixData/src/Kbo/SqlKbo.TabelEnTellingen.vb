' Loads KBO CSV data into SQL Server and answers two read queries over it. LaadTabelAsync creates
' a fresh table named after the Tabel with an _n suffix, streams the CSV rows of one zip entry
' into it through SqlBulkCopy in batches, and only then builds its indexes. NaceCodesAsync and
' TellingenAsync both start from DatabaseNaamAsync and return an empty result when it yields an
' empty name. TellingenAsync reads stored counts from kbo_telling when the filter allows it and
' that table exists; otherwise it counts live over kbo_prospect and kbo_ond_act.
Imports System.Globalization
Imports System.IO
Imports System.IO.Compression
Imports System.Text
Imports System.Threading
Imports PrivoNix.Kbo
Imports Dapper
Imports Microsoft.Data.SqlClient

Namespace Kbo

Partial Public Class SqlKbo
    Implements IKbo

    ' Bulk-inlaad één tabel: DDL → BulkCopy → index.
    Private Shared Async Function LaadTabelAsync(conn As SqlConnection,
                                                 entry As ZipArchiveEntry,
                                                 t As Tabel,
                                                 meld As Action(Of String),
                                                 annuleer As CancellationToken) As Task
        Dim doel = $"{t.Naam}_n"

        ' Every column is created nullable. Page compression is added only when the Tabel sets
        ' Compressie.
        Await conn.ExecuteAsync(
            $"CREATE TABLE dbo.{doel} ({String.Join(", ", t.Kolommen.Select(Function(c) $"{c.Naam} {c.SqlType} NULL"))}){If(t.Compressie, " WITH (DATA_COMPRESSION = PAGE)", "")};")

        Dim buffer = New DataTable()
        For Each kol In t.Kolommen
            buffer.Columns.Add(kol.Naam, kol.ClrType)
        Next
        Dim rijen As Long = 0
        Const flush As Integer = 100000

        ' TableLock takes a bulk-update lock on the target. A timeout of 0 means no limit, and a
        ' BatchSize of 0 sends each WriteToServerAsync call as a single batch.
        Using bcp As New SqlBulkCopy(conn, SqlBulkCopyOptions.TableLock, Nothing)
            bcp.DestinationTableName = $"dbo.{doel}"
            bcp.BulkCopyTimeout = 0
            bcp.BatchSize = 0

            ' Columns are mapped by ordinal, so the order of t.Kolommen must match both the
            ' DataTable and the created table.
            For i = 0 To t.Kolommen.Length - 1
                bcp.ColumnMappings.Add(i, i)
            Next

            Using stream = entry.Open()
                Using lezer = New StreamReader(stream, Encoding.UTF8, True, 65536)
                    Dim csv = New KboCsv(lezer)
                    ' The first record is read and dropped as the header. If there is none, the
                    ' method returns before the progress report and index creation, leaving the
                    ' empty table in place.
                    If Not csv.Lees() Then Return ' lege tabel

                    ' One array is reused for every row, because Rows.Add copies its values into a
                    ' new DataRow.
                    Dim waarden(t.Kolommen.Length - 1) As Object
                    Do While csv.Lees()
                        For i = 0 To t.Kolommen.Length - 1
                            waarden(i) = t.Kolommen(i).Waarde(csv.Velden)
                        Next
                        buffer.Rows.Add(waarden)
                        rijen += 1

                        ' Every 100000 rows the buffer is sent and cleared, which keeps memory
                        ' bounded. Cancellation is checked explicitly only at these points.
                        If buffer.Rows.Count >= flush Then
                            annuleer.ThrowIfCancellationRequested()
                            Await bcp.WriteToServerAsync(buffer, annuleer)
                            buffer.Clear()

                            ' Flushes happen at multiples of 100000, so a progress line appears
                            ' once per million rows, for example at 1000000 and 2000000.
                            If rijen Mod 1000000 = 0 Then
                                meld($"{entry.Name}: {rijen:N0} rijen…")
                            End If
                        End If
                    Loop
                End Using
            End Using

            ' Sends the remainder below the flush size, for example the last 50000 of 250000 rows.
            If buffer.Rows.Count > 0 Then
                Await bcp.WriteToServerAsync(buffer, annuleer)
            End If
        End Using

        meld($"{entry.Name}: {rijen:N0} rijen, index maken…")

        ' Indexen is a format string whose {0} receives the _n table name. An empty string skips
        ' index creation.
        If t.Indexen <> "" Then
            Await conn.ExecuteAsync(String.Format(t.Indexen, doel), commandTimeout:=0)
        End If
    End Function

    Public Async Function NaceCodesAsync(versie As Integer, taal As Integer) As Task(Of List(Of KboNace)) Implements IKbo.NaceCodesAsync
        Dim db = Await DatabaseNaamAsync()

        If db = "" Then Return New List(Of KboNace)

        Using conn = Await _db.OpenAsync()
            ' Language 1 selects French, and any other value falls back to Dutch.
            Dim taalCode = If(taal = 1, "FR", "NL")

            Dim naces = Await conn.QueryAsync(Of KboNace)(
                $"
SELECT c.code AS Code, ISNULL(c.omschrijving, N'') AS Omschrijving
FROM {DatabasePrefix(db)}kbo_code AS c
WHERE c.categorie = @cat AND c.taal = @t AND LEN(c.code) BETWEEN 2 AND 7
ORDER BY c.code",
                New With {.cat = $"Nace{versie.ToString(CultureInfo.InvariantCulture)}", .t = taalCode})

            Return naces.ToList()
        End Using
    End Function

    Public Async Function TellingenAsync(f As KboFilter) As Task(Of Dictionary(Of String, Integer)) Implements IKbo.TellingenAsync
        Dim db = Await DatabaseNaamAsync()

        Dim counts As New Dictionary(Of String, Integer)

        If Not db = "" Then
            Dim p = New DynamicParameters()
            p.Add("versie", CShort(f.Versie))
            p.Add("hoofd", If(f.EnkelHoofd, 1, 0))

            Dim waar = Voorwaarden(f, p, False)
            ' The stored counts are keyed only by versie, hoofd and rp. They are therefore used
            ' only when no date range, region, province, search text or new-only filter is set.
            Dim uitTelling = f.Van Is Nothing AndAlso f.Tot Is Nothing AndAlso
                               String.IsNullOrWhiteSpace(f.Regio) AndAlso
                               String.IsNullOrWhiteSpace(f.Provincie) AndAlso
                               String.IsNullOrWhiteSpace(f.Zoek) AndAlso
                               Not f.EnkelNieuw

            p.Add("rp", If(f.EnkelRechtspersonen, 1, 0))

            Using conn = Await _db.OpenAsync()
                Dim sql As String

                ' Checks that kbo_telling exists before reading it; if it is missing, the live
                ' count below is used.
                If uitTelling AndAlso (Await conn.ExecuteScalarAsync(Of Integer)($"SELECT CASE WHEN OBJECT_ID(N'{DatabasePrefix(db)}kbo_telling') IS NULL THEN 0 ELSE 1 END")) = 1 Then
                    sql = $"SELECT code, n FROM {DatabasePrefix(db)}kbo_telling WHERE versie = @versie AND hoofd = @hoofd AND rp = @rp;"
                Else
                    ' Each company counts once per prefix. Its NACE code is expanded into its
                    ' first 2, 3, 4 and 5 characters and deduplicated. For example, codes 62010
                    ' and 62020 add one to 62, 620 and 6201, and one each to 62010 and 62020.
                    sql = If(f.EnkelNieuw, RelatiesSql, "") & $"
SELECT p.id INTO #p FROM {DatabasePrefix(db)}kbo_prospect AS p WHERE {waar};
SELECT x.code, COUNT(*) AS n
FROM (SELECT DISTINCT a.onderneming, c.code
      FROM #p AS p
      INNER JOIN {DatabasePrefix(db)}kbo_ond_act AS a WITH (INDEX(ix_ond)) ON a.onderneming = p.id AND a.versie = @versie AND (@hoofd = 0 OR a.hoofd = 1)
      CROSS APPLY (VALUES (LEFT(a.nace, 2)), (LEFT(a.nace, 3)), (LEFT(a.nace, 4)), (LEFT(a.nace, 5))) AS c(code)) AS x
GROUP BY x.code;"
                End If

                For Each rij In Await conn.QueryAsync(Of (String, Integer))(sql, p, commandTimeout:=300)
                    ' Rows with a null code are skipped, and a repeated code overwrites the
                    ' earlier count.
                    If rij.Item1 IsNot Nothing Then
                        counts(rij.Item1) = rij.Item2
                    End If
                Next
            End Using
        End If

        Return counts
    End Function

End Class

End Namespace
