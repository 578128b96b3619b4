Imports System.IO.Compression
Imports System.Text.RegularExpressions
Imports System.Data.Common
Imports Dapper
Imports Microsoft.Data.SqlClient
Imports PrivoNix.Kbo

Namespace Kbo

  Partial Public Class SqlKbo
    Implements IKbo

    ' --- Afwerken van een onderbroken lading ---

    ' Een lading die halverwege werd afgebroken kan niet worden hervat. Ze afwerken
    ' bouwt de vaste tabellen en ontbrekende indexen opnieuw op en rondt de lading af.
    Public Async Function AfwerkenAsync(voortgang As IProgress(Of String),
                                         annuleer As Threading.CancellationToken) As Task(Of KboStand) Implements IKbo.AfwerkenAsync
      Dim databank = Await DatabaseNaamAsync()
      If databank = "" OrElse Not GeldigeNaam(databank) Then Throw New InvalidOperationException("Vul eerst de naam van de KBO-database in en bewaar.")

      Dim meld As Action(Of String) = Sub(t) voortgang?.Report(t)
      Dim tijd = Stopwatch.StartNew()

      Using verbinding = Me.Verbinding(databank)
        Await verbinding.OpenAsync(annuleer)

        Dim onderbroken = Await Dapper.SqlMapper.ExecuteScalarAsync(Of Integer)(verbinding, OnderbrokenSql("dbo."))
        ' Only an exact result of 1 counts as an interrupted load; any other value stops here
        ' before tables are touched.
        If onderbroken <> 1 Then Throw New InvalidOperationException("Er is geen onderbroken lading om af te werken: laad het volledige bestand opnieuw.")

        ' De vaste tabellen weer aanmaken, en voor elke tabel met indexen
        ' de indexen die nog ontbreken.
        Await MaakVasteTabellenAsync(verbinding)
        For Each t In Tabellen.Where(Function(x) x.Indexen <> "")
          ' {0} in the index text becomes the table name with "_n"; splitting on semicolons drops
          ' them, so each statement gets one back when run.
          For Each indexSql In String.Format(t.Indexen, t.Naam & "_n").Split(";"c).Select(Function(x) x.Trim()).Where(Function(x) x <> "")
            Dim naam = Regex.Match(indexSql, "INDEX\s+(\w+)\s+ON", RegexOptions.IgnoreCase).Groups(1).Value
            ' Indexes that already exist are skipped, so a repeated finish does not fail on them.
            If Await Dapper.SqlMapper.ExecuteScalarAsync(Of Integer)(verbinding, "SELECT COUNT(*) FROM sys.indexes WHERE object_id = OBJECT_ID(@t) AND name = @i",
                                                             New With {.t = "dbo." & t.Naam & "_n", .i = naam}) = 0 Then
              meld($"{t.Naam}: index maken…")
              ' A timeout of 0 means no limit, since index builds on large tables can run long.
              Await Dapper.SqlMapper.ExecuteAsync(verbinding, indexSql & ";", commandTimeout:=0)
            End If
          Next
        Next

        ' Een lading die halverwege brak is niet meer geladen: haar status
        ' dus weghalen.
        Await Dapper.SqlMapper.ExecuteAsync(verbinding, "DELETE FROM dbo.kbo_meta_n WHERE variabele IN (N'GeladenOp', N'Bestand');")
        Await AfwerkenInternAsync(verbinding, "(afgewerkt na onderbreking)", meld)
      End Using

      Dim stand = Await StandAsync()
      ' 90 seconds shows as "1.5 minuten".
      meld($"Klaar in {tijd.Elapsed.TotalMinutes:0.0} minuten: {stand.Ondernemingen:N0} ondernemingen, {stand.Activiteiten:N0} activiteiten.")
      Return stand
    End Function

  End Class

End Namespace
