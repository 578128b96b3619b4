' Reports the state of the KBO database named in the ERP settings: whether it exists, the
' Onderbroken flag, extract number and dates from its meta table, and row counts. StandAsync runs
' its checks in order on one connection and returns the partly filled KboStand as soon as one
' fails. SQL errors become a message in Fout instead of being thrown.
Imports System.Globalization
Imports System.Net.Http

Imports PrivoNix.Kbo
Imports Dapper
Imports Microsoft.Data.SqlClient
Imports UglyToad.PdfPig
Imports UglyToad.PdfPig.DocumentLayoutAnalysis.TextExtractor
Imports UglyToad.PdfPig.Fonts.Standard14Fonts

Namespace Kbo

  Partial Public Class SqlKbo
    Implements IKbo

    Partial Private NotInheritable Class ProspectRow ' Basis voor dapper

      Public Property RelatieNaam As String
      Public Property Klant As Int32?
      Public Property Lev As Int32?
      Public Property Status As String
      Public Property Wie As String
      Public Property OpvolgenOp As Date?
      Public Property LaatsteContact As Date?
      Public Property LaatsteUitkomst As String
      Public Property LaatsteNotitie As String

    End Class

    ''' <summary>
    ''' The setting is read and trimmed only on the first call; later calls return the cached value,
    ''' even an empty string.
    ''' </summary>
    Private Async Function DatabaseNaamAsync() As Task(Of String)

      If _database Is Nothing Then
        _database = (Await _instellingen.ErpWaardeAsync(DatabaseSleutel)).Trim
      End If
      Return _database

    End Function

    Public Async Function StandAsync() As Task(Of KboStand) Implements IKbo.StandAsync ' mag aangeroepen zonder openstaande transactie

      Dim db = Await DatabaseNaamAsync()
      Dim t As New KboStand With {.Database = db}

      ' The name is spliced into the SQL text below, so it is checked first; otherwise only
      ' Database is filled.
      If db = "" OrElse Not GeldigeNaam(db) Then Return t
      Try
        Using cnn = Await _db.OpenAsync()

          ' bestaan
          t.Bestaat = Await cnn.ExecuteScalarAsync(Of Int32?)("SELECT DB_ID(@n)", New With {.n = db}) IsNot Nothing
          If Not t.Bestaat Then Return t

          ' bestaan - onderbroken
          t.Onderbroken = Await cnn.ExecuteScalarAsync(Of Int32)(OnderbrokenSql(DatabasePrefix(db))) = 1

          ' geladen
          If Await cnn.ExecuteScalarAsync(Of Int32)($"SELECT CASE WHEN OBJECT_ID(N'{DatabasePrefix(db)}kbo_prospect') IS NULL OR OBJECT_ID(N'{DatabasePrefix(db)}kbo_meta') IS NULL THEN 0 ELSE 1 END") = 0 Then Return t

          ' These are TryParse targets, so a value that does not parse leaves the KboStand field
          ' unset.
          Dim extract As Int32 = Nothing
          Dim geladenOp As Date = Nothing
          ' kbo_meta holds text key/value pairs, and keys not matched below are ignored.
          For Each rij In Await cnn.QueryAsync(Of (String, String))($"SELECT variabele, waarde FROM {DatabasePrefix(db)}kbo_meta")
            Select Case rij.Item1
              Case "ExtractNumber"
                If Int32.TryParse(rij.Item2, extract) Then t.Extract = extract
              Case "SnapshotDate"
                t.Gegevensdatum = KboCsv.Datum(rij.Item2)
              Case NameOf(KboStand.GeladenOp)
                If Date.TryParse(rij.Item2, CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, geladenOp) Then t.GeladenOp = geladenOp
            End Select
          Next

          ' aantallen
          t.Ondernemingen = CInt(If(Await cnn.ExecuteScalarAsync(Of Int64?)($"SELECT SUM(p.rows) FROM [{db}].sys.partitions AS p WHERE p.object_id = OBJECT_ID(N'{DatabasePrefix(db)}kbo_prospect') AND p.index_id IN (0, 1)"), 0))
          ' The row count comes from sys.partitions instead of COUNT(*). Index_id 0 or 1 counts
          ' the heap or clustered index once, and a missing table gives NULL, which becomes 0.
          t.Activiteiten = CInt(If(Await cnn.ExecuteScalarAsync(Of Int64?)($"SELECT SUM(p.rows) FROM [{db}].sys.partitions AS p WHERE p.object_id = OBJECT_ID(N'{DatabasePrefix(db)}kbo_activiteit') AND p.index_id IN (0, 1)"), 0))
          ' This depends only on the prospect count.
          t.Geladen = t.Ondernemingen > 0

        End Using
      Catch ex As SqlException
        t.Fout = $"De database {db} is niet leesbaar: {ex.Message}"
      End Try
      Return t

    End Function

  End Class

End Namespace
