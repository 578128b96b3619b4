Imports PrivoNix.Boekhouding
Imports System.Threading
Imports Dapper

Namespace Boekhouding
Partial Public Class SqlBoekhouding
    Implements IBoekhouding

    ''' <summary>
    ''' Vult voor de aankopen de TALTENIX leverancier aan op basis van het btw nummer, en neemt
    ''' de journaal code over van aankopen die al in TALTENIX staan.
    ''' </summary>
    Private Async Function VulTaltenixKantAsync(lijst As List(Of PakketAankoop)) As Task
      ' An empty list returns before a connection is opened.
      If lijst.Count = 0 Then Exit Function
      Using con = Await _db.OpenAsync
        ' Suppliers are keyed by Cijfers of the VAT number, with keys shorter than 8 dropped. When
        ' several share a key, ORDER BY id with First keeps the lowest id.
        Dim leveranciers = (Await con.QueryAsync(Of (Integer, String))(
          "SELECT id, ISNULL(vat, N'') " &
          "FROM TALTENIX.relation " &
          "WHERE ISNULL(vat, N'') <> N'' AND (ISNULL(tp_supplier, 0) <> 0 OR ISNULL(ref_supp, N'') <> N'') " &
          "ORDER BY id")).
        Where(Function(x) Cijfers(x.Item2).Length >= 8).
        GroupBy(Function(x) Cijfers(x.Item2)).
        ToDictionary(Function(g) g.Key, Function(g) g.First.Item1)

        Dim facturen = lijst.Where(Function(a) a.Factuurnummer <> "").Select(Function(a) a.Factuurnummer).Distinct.ToList
        Const grootte As Integer = 1000 ' Om sql server en dapper limiet van 2100 parameters te respecteren
        Dim eigenAankopen As New List(Of (factuur As String, leverancierId As Integer, journaal As String, btw As String))
        For Each blok In facturen.Chunk(grootte)
          eigenAankopen.AddRange(
          Await con.QueryAsync(Of (factuur As String, leverancierId As Integer, journaal As String, btw As String))(
          "SELECT LTRIM(RTRIM(invoice_id)), ISNULL(supplier_id, 0), ISNULL(acc_journal, N''), ISNULL(supplier_vat, N'') " &
          "FROM TALTENIX.purchase " &
          "WHERE LTRIM(RTRIM(invoice_id)) IN @blok",
          New With {.blok = blok}))
        Next

        ' Kan in TALTENIX voorkomen dat er zonder leverancier gefactureerd is
        For Each pakketAankoop In lijst
          Dim leverancierId As Integer
          ' A supplier id that is already set is never overwritten.
          If pakketAankoop.LeverancierId = 0 AndAlso leveranciers.TryGetValue(Cijfers(pakketAankoop.LeverancierBtw), leverancierId) Then
            pakketAankoop.LeverancierId = leverancierId
          End If

          Dim eigen = eigenAankopen.FirstOrDefault(Function(h) h.factuur = pakketAankoop.Factuurnummer)
          ' A value tuple comes back when nothing matches, so a Nothing factuur means the invoice is
          ' not in TALTENIX. An empty journal becomes "?" so the purchase still counts as already
          ' recorded and is skipped.
          If eigen.factuur IsNot Nothing AndAlso pakketAankoop.Journaal = "" Then
            pakketAankoop.Journaal = If(eigen.journaal = "", "?", eigen.journaal)
          End If
        Next
      End Using
    End Function

    ''' <summary>
    ''' Aankopen worden via API geladen. De PDF wordt via de stekker van het pakket opgehaald.
    ''' </summary>
    Public Async Function AankoopPdfAsync(bedrijf As Integer, externId As String, Optional annuleer As CancellationToken = Nothing) As Task(Of Byte()) Implements IBoekhouding.AankoopPdfAsync
      Dim stekker = Await StekkerAsync(bedrijf)
      Return Await stekker.Item1.AankoopPdfAsync(externId, annuleer)
    End Function

    Public Async Function BinnenhalenAsync(bedrijf As Integer, aankopen As IList(Of PakketAankoop), voortgang As IProgress(Of String), Optional annuleer As CancellationToken = Nothing) As Task(Of List(Of BoekhoudResultaat)) Implements IBoekhouding.BinnenhalenAsync
      Dim stekker = Await StekkerAsync(bedrijf)
      Dim lijst = aankopen.ToList
      ' This must run before the split below, because it sets the Journaal that decides what is
      ' skipped.
      Await VulTaltenixKantAsync(lijst)

      Dim resultaten As New List(Of BoekhoudResultaat)
      For Each aankoop As PakketAankoop In lijst.Where(Function(x) x.Journaal <> "")
        resultaten.Add(New BoekhoudResultaat With {.Sleutel = aankoop.ExternId, .Ok = False, .Melding = String.Format("Staat al in TALTENIX ({0})", aankoop.Journaal)})
      Next

      Dim nieuw = lijst.Where(Function(x) x.Journaal = "").ToList
      If nieuw.Count > 0 Then
        resultaten.AddRange(Await stekker.Item1.BinnenhalenAsync(nieuw, voortgang, annuleer))
      End If

      ' Skipped and imported results are both logged.
      For Each resultaat In resultaten
        Await LogAsync(stekker.Item2, "Aankoop", resultaat.Sleutel, resultaat)
      Next
      Return resultaten
    End Function

  End Class

End Namespace
