' Fetches the relations of the bookkeeping package linked to a company and matches each one to a
' row of the local relation table. Lookup dictionaries are built once per call. Each package
' relation is then tried against them in a fixed priority: VAT number, code, zero-stripped numeric
' code, name, then street plus postcode. The first hit fills GevondenOp, RelatieId and RelatieNaam
' on the package relation itself, and the same list is returned.
Imports PrivoNix.Boekhouding
Imports Dapper
Imports Microsoft.Data.SqlClient

Namespace Boekhouding
Partial Public Class SqlBoekhouding
   Implements IBoekhouding


#Region "Relaties"

   Public Async Function RelatiesAsync(bedrijf As Integer, Optional annuleer As Threading.CancellationToken = Nothing) As Task(Of List(Of PakketRelatie)) Implements IBoekhouding.RelatiesAsync
      ' Item1 of the resolved package supplies the relations; they are loaded before the database
      ' connection is opened.
      Dim pakket = Await StekkerAsync(bedrijf)
      Dim relaties = Await pakket.Item1.RelatiesAsync(annuleer)

      Using db = Await _db.OpenAsync()
         'btw (alleen 8+ cijfers)
         Dim eigenRelaties = (Await db.QueryAsync(Of (Integer, String, String, String, String, String))(
            "SELECT id, LTRIM(RTRIM(ISNULL(name, N'')))," &
            " LTRIM(RTRIM(ISNULL(ref, N''))), ISNULL(vat, N''), ISNULL(street, N'')," &
            " ISNULL(zipcode, N'')
                     FROM TALTENIX.relation")).ToList()
         ' For a duplicate key each dictionary keeps the first row returned, and without ORDER BY
         ' that row is not fixed.
         Dim perBtw = eigenRelaties.Where(Function(c) Cijfers(c.Item4).Length >= 8).
                               GroupBy(Function(c) Cijfers(c.Item4)).
                               ToDictionary(Function(g) g.Key, Function(g) g.First())
         'naam
         Dim perNaam = eigenRelaties.Where(Function(c) Plat(c.Item2) <> "").
                                  GroupBy(Function(c) Plat(c.Item2)).
                                  ToDictionary(Function(g) g.Key, Function(g) g.First())
         'adres
         Dim perAdres = eigenRelaties.Where(Function(c) Plat(c.Item5) <> "" AndAlso c.Item6.Trim() <> "").
                                 GroupBy(Function(c) $"{Plat(c.Item5)}|{c.Item6.Trim()}").
                                 ToDictionary(Function(g) g.Key, Function(g) g.First())
         'code
         Dim perNr = eigenRelaties.Where(Function(c) c.Item3 <> "").
                               GroupBy(Function(c) c.Item3, StringComparer.OrdinalIgnoreCase).
                               ToDictionary(Function(g) g.Key, Function(g) g.First(), StringComparer.OrdinalIgnoreCase)
         'numerieke code zonder voorloopnullen (alleen als die uniek is)
         Dim perNummer = eigenRelaties.Where(Function(c) Cijfers(c.Item3).TrimStart("0"c) <> "").
                                   GroupBy(Function(c) Cijfers(c.Item3).TrimStart("0"c)).
                                   Where(Function(g) g.Count() = 1).
                                   ToDictionary(Function(g) g.Key, Function(g) g.First())

         For Each rel In relaties
            ' treffer is only read after one of the lookups below has set GevondenOp.
            Dim treffer As (Integer, String, String, String, String, String) = Nothing
            If Cijfers(rel.Btw).Length >= 8 AndAlso perBtw.TryGetValue(Cijfers(rel.Btw), treffer) Then
               rel.GevondenOp = "btw"
            ElseIf rel.Code <> "" AndAlso perNr.TryGetValue(rel.Code, treffer) Then
               rel.GevondenOp = "nummer"
            ElseIf rel.Code <> "" AndAlso rel.Code.All(AddressOf Char.IsDigit) AndAlso
                     perNummer.TryGetValue(rel.Code.TrimStart("0"c), treffer) Then
               rel.GevondenOp = "nummer"
            ElseIf perNaam.TryGetValue(Plat(rel.Naam), treffer) Then
               rel.GevondenOp = "naam"
            ElseIf perAdres.TryGetValue($"{Plat(rel.Straat)}|{rel.Postcode.Trim()}", treffer) Then
               rel.GevondenOp = "adres"
            End If
            ' Relations with no hit keep their RelatieId and RelatieNaam unchanged.
            If rel.GevondenOp <> "" Then
               rel.RelatieId = treffer.Item1
               rel.RelatieNaam = treffer.Item2
            End If
         Next
      End Using
      Return relaties
   End Function

#End Region

End Class
End Namespace
