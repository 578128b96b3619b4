' Reads quotes from SQL Server and finds or creates measurement-type codes, using Dapper over
' connections opened by _db. MeettypeAsync looks up the text in code group 20 inside a
' serializable transaction, and inserts a new value when it finds no match. HaalAsync reads the
' quote header first and stops there if no row exists. It then uses the same open connection to
' add lines, resources, begin and end texts, price settings and the first calculation row.
Imports System.Data.Common
Imports PrivoNix.Offertes
Imports Dapper
Imports Microsoft.Data.SqlClient

Namespace Offertes

  Partial Public Class SqlOffertes : Implements PrivoNix.Offertes.IOffertes, PrivoNix.Lijsten.IWeergavebron

#Region "Klantoffertes"

    Public Async Function MeettypeAsync(tekst As String) As Task(Of Integer) Implements PrivoNix.Offertes.IOffertes.MeettypeAsync
      ' Null becomes empty, and empty or whitespace-only text returns 0 without opening a
      ' connection.
      Dim t As String = If(tekst, "").Trim
      If t = "" Then Return 0
      ' Truncating before both the lookup and the insert keeps them on the same value, so a
      ' 60-character text is stored and matched as its first 50 characters.
      If t.Length > 50 Then t = t.Substring(0, 50)
      Using conn As SqlConnection = Await _db.OpenAsync
        ' Serializable isolation with UPDLOCK and HOLDLOCK keeps the searched range locked until
        ' commit, so two concurrent calls for the same new text cannot both insert it.
        Using trans As SqlTransaction = conn.BeginTransaction(IsolationLevel.Serializable)
          ' The text may match any of the four description columns, and the lowest value wins when
          ' several rows match.
          Dim id As Integer? = Await conn.ExecuteScalarAsync(Of Integer?)(
            $"
SELECT TOP (1) value FROM {_db.Sys}code WITH (UPDLOCK, HOLDLOCK)
WHERE code = 20 AND (descr_l1 = @t OR descr_l2 = @t OR descr_l3 = @t OR descr_l4 = @t) ORDER BY value", New With {.t = t}, trans)
          ' The new value is the highest value in group 20 plus one, or 1 when the group is empty
          ' (a maximum of 7 gives 8). The text fills all four description columns, and the creator
          ' name goes through Kort with 15.
          If Not id.HasValue Then
            id = Await conn.ExecuteScalarAsync(Of Integer)(
              $"
DECLARE @nieuw smallint = ISNULL((SELECT MAX(value) FROM {_db.Sys}code WITH (UPDLOCK, HOLDLOCK) WHERE code = 20), 0) + 1;
INSERT INTO {_db.Sys}code (code, value, descr_l1, descr_l2, descr_l3, descr_l4, ts_crea, user_crea) VALUES (20, @nieuw, @t, @t, @t, @t, GETDATE(), @wie);
SELECT @nieuw;", New With {.t = t, .wie = Kort(If(_db.Gebruiker, ""), 15)}, trans)
          End If
          ' Both paths commit, and disposing the transaction without this commit would roll back
          ' the insert.
          trans.Commit()
          Return id.Value
        End Using
      End Using
    End Function

#End Region

#Region "Offertes"

    Public Async Function HaalAsync(id As String) As Task(Of Offerte) Implements PrivoNix.Offertes.IOffertes.HaalAsync
      Using conn As SqlConnection = Await _db.OpenAsync
        ' Missing columns get defaults, and a language of 0 or null becomes 1. The follow-up date
        ' appears only when its flag is set. Prijzen is text built from the price flags, so with
        ' the sales-price flag on, standard price 2 and a locked price, it reads "verkoopprijs 2,
        ' prijs van elementen vergrendeld".
        Dim res As Offerte =
          Await conn.QueryFirstOrDefaultAsync(Of Offerte)(
            "
SELECT e.id AS Id, ISNULL(e.relation_id, 0) AS KlantId, ISNULL(COALESCE(r.name, e.name), N'') AS Klant, ISNULL(r.ref, N'') AS KlantNummer,
       LTRIM(CONCAT(ISNULL(e.street, N''), N' ', ISNULL(e.zipcode, N''), N' ', ISNULL(e.city, N''))) AS Adres,
       ISNULL(e.descr, N'') AS Omschrijving, ISNULL(e.ref_cust, N'') AS ReferentieKlant, ISNULL(e.ref, N'') AS OnzeReferentie,
       ISNULL(e.project_id, N'') AS ProjectId, CAST(e.[date] AS date) AS Datum, CAST(e.date_expiration AS date) AS GeldigTot,
       CASE WHEN ISNULL(e.fl_followup, 0) <> 0 THEN CAST(e.date_followup AS date) END AS Opvolgen,
       ISNULL(e.status, 0) AS StatusCode, CAST(ISNULL(e.fl_approved, 0) AS bit) AS Goedgekeurd, CAST(ISNULL(e.fl_sent, 0) AS bit) AS Verstuurd,
       CAST(ISNULL(e.fl_locked, 0) AS bit) AS Vergrendeld, ISNULL(e.customer_discount, 0) AS Klantkorting, ISNULL(NULLIF(e.language, 0), 1) AS Taal,
       ISNULL(e.user_crea, N'') AS AangemaaktDoor, ISNULL(e.user_modif, N'') AS GewijzigdDoor, e.ts_modif AS GewijzigdOp,
       ISNULL(e.user_open, N'') AS InGebruikDoor, ISNULL(e.total_price, 0) AS TotaalBewaard, ISNULL(e.total_costprice, 0) AS KostBewaard,
       CASE WHEN ISNULL(e.fl_apply_pricetype_relation, 0) <> 0 THEN N'prijstype van de klant'
            WHEN ISNULL(e.fl_apply_salesprice, 0) <> 0 THEN N'verkoopprijs ' + CAST(ISNULL(e.standard_salesprice, 1) AS nvarchar(5))
            ELSE N'kostprijs × factoren' END +
       CASE WHEN ISNULL(e.fl_lock_price, 0) <> 0 THEN N', prijs van elementen vergrendeld' ELSE N'' END AS Prijzen
FROM TALTENIX.estimate AS e LEFT JOIN TALTENIX.relation AS r ON r.id = e.relation_id WHERE e.id = @id", New With {.id = id})
        ' An unknown id returns Nothing before any of the later queries run.
        If res Is Nothing Then Return Nothing
        ' lijnen, aanvullers en tekst
        res.Lijnen = (Await SqlOfferteLijnen.LijnenAsync(conn, id)).Cast(Of OfferteLijn).ToList
        ' Lines and resources come from SqlOfferteLijnen on the connection that is already open.
        res.Middelen = (Await SqlOfferteLijnen.MiddelenAsync(conn, id)).Cast(Of ElementMiddel).ToList
        ' This second read of the same estimate row uses QuerySingleAsync, which needs exactly one
        ' row, and the header query has just found that row.
        Dim instellingen As (beginTekst As Integer, eindTekst As Integer, wordBegin As String, wordEind As String,
                       verkoopPrijs As Boolean, stdZonderTypeRelatie As Integer,
                       typeRelatie As Boolean, prijsBlokkeren As Boolean, FotosAfdrukken As Boolean) =
        Await conn.QuerySingleAsync(Of (Integer, Integer, String, String, Boolean, Integer, Boolean, Boolean, Boolean))(
          "
SELECT ISNULL(textstart, 0), ISNULL(textend, 0), ISNULL(word_text_start, N''), ISNULL(word_text_end, N''), CAST(ISNULL(fl_apply_salesprice, 0) AS bit),
       ISNULL(standard_salesprice, 0), CAST(ISNULL(fl_apply_pricetype_relation, 0) AS bit), CAST(ISNULL(fl_lock_price, 0) AS bit), CAST(ISNULL(fl_print_pics, 0) AS bit)
FROM TALTENIX.estimate WHERE id = @id", New With {.id = id})
        ' A text id of 0 means no text, and only non-zero ids are read through Teksten.LeesAsync.
        res.BeginTekst = If(instellingen.beginTekst = 0, "", Await Teksten.LeesAsync(conn, instellingen.beginTekst))
        res.EindTekst = If(instellingen.eindTekst = 0, "", Await Teksten.LeesAsync(conn, instellingen.eindTekst))
        ' The texts as read are also copied into the Bewaard properties.
        res.BeginTekstBewaard = res.BeginTekst
        res.EindTekstBewaard = res.EindTekst
        res.WordBegin = instellingen.wordBegin
        res.WordEind = instellingen.wordEind
        res.VerkoopprijsToepassen = instellingen.verkoopPrijs
        res.StandaardVerkoopprijs = instellingen.stdZonderTypeRelatie
        res.PrijstypeKlant = instellingen.typeRelatie
        res.PrijsBlokkeren = instellingen.prijsBlokkeren
        res.FotosAfdrukken = instellingen.FotosAfdrukken
        ' Only the first calculation row is read. Each of its columns is stored under its column
        ' name, with DBNull stored as Nothing.
        Using dr As DbDataReader = Await conn.ExecuteReaderAsync("SELECT TOP (1) * FROM TALTENIX.estimate_calculation WHERE estimate_id = @id", New With {.id = id})
          If dr.Read Then
            For k As Integer = 0 To dr.FieldCount - 1
              DirectCast(res.Calculatie, Dictionary(Of String, Object))(dr.GetName(k)) = If(dr.IsDBNull(k), Nothing, dr.GetValue(k))
            Next
          End If
        End Using
        Return res
      End Using
    End Function

#End Region

  End Class

End Namespace
