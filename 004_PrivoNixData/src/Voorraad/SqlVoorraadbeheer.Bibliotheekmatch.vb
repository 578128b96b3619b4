Imports Dapper
Imports Microsoft.Data.SqlClient
Imports PrivoNix.Base
Imports PrivoNix.Basis
Imports PrivoNix.Voorraad

Namespace Voorraad
Partial Public Class SqlVoorraadbeheer
  Implements IBeginvoorraad
  Implements IBibliotheekMatch
  Implements IVoorraadActies
  Implements IVoorraadbeheer
#Region "Verwijder"
#End Region ' Verwijder
#Region "IBibliotheekMatch"
  ''' <summary>
  ''' Reads the column names of a TALTENIX table within the caller's transaction into a
  ''' case-insensitive set, so later checks against the names match regardless of casing.
  ''' </summary>
  Private Shared Async Function KolommenAsync(
    conn As SqlConnection, tx As SqlTransaction, tabel As String
  ) As Task(Of HashSet(Of String))
    Dim kols = (Await conn.QueryAsync(Of String)(
      "SELECT name FROM sys.columns WHERE object_id = OBJECT_ID(@t)",
      New With {.t = "TALTENIX." & tabel}, tx))
    Return New HashSet(Of String)(kols, StringComparer.OrdinalIgnoreCase)
  End Function

  ''' <summary>
  ''' All counts and updates for every library table run in one transaction. If an exception occurs
  ''' before the commit, the transaction is disposed without committing and nothing is kept.
  ''' </summary>
  Public Async Function MatchenMetBibliotheekAsync(artikels As IEnumerable(Of (artId As Integer, artType As Integer)),
    velden As Matchvelden
    ) As Task(Of Matchresultaat) Implements IBibliotheekMatch.MatchenMetBibliotheekAsync
    Dim resultaat = New Matchresultaat()
    ' When no fields are selected, it returns with only the error message and opens no connection.
    If velden Is Nothing OrElse Not velden.Iets Then
      resultaat.Fout = "Vink aan wat je wil overnemen."
      Return resultaat
    End If
    Dim artikelLijst = If(artikels Is Nothing, Nothing, artikels.ToList())
    Dim wie As String = Left(If(_db.Gebruiker, ""), 15)
    Using conn = Await _db.OpenAsync()
      Using tx = conn.BeginTransaction()
        For Each tbl In Bibliotheken
          Dim artIdStukken = Filter(artikelLijst, tbl.art_type)
          ' An empty batch list skips this table. A Nothing list instead gives one pass with deel
          ' Nothing, so the condition drops the IN clause and covers every article of that type.
          If artIdStukken IsNot Nothing AndAlso artIdStukken.Count = 0 Then Continue For
          ' Welke kolommen hebben we?
          Dim kolommen = Await KolommenAsync(conn, tx, tbl.tabel)
          Dim veldenset = Zet(velden, tbl.art_type, kolommen)
          For Each deel In If(artIdStukken, New List(Of List(Of Integer)) From {Nothing})
            Dim conditie As String = $"s.art_type = {tbl.art_type}" & If(deel Is Nothing, "", " AND s.art_id IN @deel")
            Dim params = New With {
              .deel = deel,
              .wie = wie
            }
            ' Blocked stock rows are counted here, and the update below excludes them through the
            ' opposite flag test.
            resultaat.Geblokkeerd += Await conn.ExecuteScalarAsync(Of Integer)(
              $"SELECT COUNT(*) FROM TALTENIX.stock AS s JOIN TALTENIX.{tbl.tabel} AS m ON m.id = s.art_id WHERE {conditie} AND ISNULL(s.fl_costprice_blocked, 0) <> 0",
              params, tx)
            If veldenset <> "" Then
              resultaat.Bijgewerkt += Await conn.ExecuteAsync(
                $"
UPDATE s SET {veldenset}, s.ts_modif = GETDATE(), s.user_modif = @wie
FROM TALTENIX.stock AS s JOIN TALTENIX.{tbl.tabel} AS m ON m.id = s.art_id
WHERE {conditie} AND ISNULL(s.fl_costprice_blocked, 0) = 0", params, tx, 300)
            End If
            ' For art_type 1 only, the reference is copied from the mat_supplier row of the stock
            ' row's own supplier.
            If tbl.art_type = 1 AndAlso velden.RefLeverancier Then
              ' Voorkeur lever ref: uit bibliotheek
              Dim aantalRef = Await conn.ExecuteAsync(
                $"
UPDATE s SET s.supp_ref = ms.supp_ref
FROM TALTENIX.stock AS s JOIN TALTENIX.mat_supplier AS ms ON ms.mat_id = s.art_id AND ms.supplier_id = s.supplier_id
WHERE {conditie} AND ms.supp_ref IS NOT NULL", params, tx, 300)
              ' The reference count is added only when no main update ran. Otherwise Bijgewerkt
              ' keeps the main update's count alone.
              If veldenset = "" Then
                resultaat.Bijgewerkt += aantalRef
              End If
            End If
            ' Rows changed by this flag update are not counted in the result.
            If tbl.art_type = 1 AndAlso velden.InVoorraadAanvinken Then
              Await conn.ExecuteAsync(
                $"
UPDATE m SET m.fl_stock = 1 FROM TALTENIX.material AS m JOIN TALTENIX.stock AS s ON s.art_id = m.id
WHERE {conditie} AND ISNULL(m.fl_stock, 0) = 0", params, tx, 300)
            End If
          Next
        Next
        ' The commit runs once, after every table and batch has been processed.
        tx.Commit()
      End Using
    End Using
    Return resultaat
  End Function
#End Region ' IBibliotheekMatch

End Class

End Namespace
