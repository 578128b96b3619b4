' Reads order-confirmation history, a stored confirmation file, and supplier link settings from
' SQL Server through Dapper. Each method opens its own connection from _db and calls BestaatAsync
' on it first. When that returns False, the method stops with an empty list or Nothing instead of
' querying. Column aliases in the SQL must match the property names Dapper fills.
Imports PrivoNix.Aankoop
Imports Dapper
Imports Microsoft.Data.SqlClient

Namespace Aankoop
Partial Public Class SqlOrderkoppeling
    Implements IOrderkoppeling

    Public Async Function HistoriekAsync(nummer As String, Optional maximum As Integer = 200) As Task(Of List(Of BevestigingHistoriek)) Implements IOrderkoppeling.HistoriekAsync
        Using conn As SqlConnection = Await _db.OpenAsync
            If Not Await BestaatAsync(conn) Then Return New List(Of BevestigingHistoriek)
            ' Passing If(nummer, "") turns Nothing into an empty string, so @nummer = N'' is true
            ' and every order matches. With nummer Nothing and the default maximum, this returns
            ' the 200 newest confirmations across all orders. MetBestand only reports whether a
            ' file exists, so the bytes are not loaded here.
            Dim resultaat = Await conn.QueryAsync(Of BevestigingHistoriek)("
SELECT TOP (@maximum) b.id AS Id, b.order_id AS Bestelbon, ISNULL(r.name, N'') AS Leverancier, b.ontvangen AS Ontvangen, b.soort AS Soort,
       ISNULL(b.bestandsnaam, N'') AS Bestandsnaam, ISNULL(b.nummer_leverancier, N'') AS NummerLeverancier, CAST(b.antwoord AS int) AS Antwoord,
       b.leverdatum AS Leverdatum, ISNULL(b.samenvatting, N'') AS Samenvatting, ISNULL(b.user_crea, N'') AS Door,
       CAST(CASE WHEN b.bestand IS NULL THEN 0 ELSE 1 END AS bit) AS MetBestand
FROM TALTENIX.erp_bestel_bevestiging AS b LEFT JOIN TALTENIX.relation AS r ON r.id = b.leverancier_id
WHERE @nummer = N'' OR b.order_id = @nummer ORDER BY b.ontvangen DESC", New With {.nummer = If(nummer, ""), .maximum = maximum})
            Return resultaat.ToList
        End Using
    End Function

    Public Async Function BestandAsync(id As Integer) As Task(Of (String, Byte())) Implements IOrderkoppeling.BestandAsync
        Using conn As SqlConnection = Await _db.OpenAsync
            If Not Await BestaatAsync(conn) Then Return (Nothing, Nothing)
            ' The two columns map to the tuple by position. A missing row yields the default tuple
            ' (Nothing, Nothing), which is the same result as the early return. A null file name
            ' becomes 'bevestiging'.
            Return Await conn.QueryFirstOrDefaultAsync(Of (String, Byte()))("SELECT ISNULL(bestandsnaam, N'bevestiging'), bestand FROM TALTENIX.erp_bestel_bevestiging WHERE id = @id", New With {.id = id})
        End Using
    End Function

    Public Async Function KoppelingenAsync() As Task(Of List(Of Leverancierskoppeling)) Implements IOrderkoppeling.KoppelingenAsync
        Using conn As SqlConnection = Await _db.OpenAsync
            If Not Await BestaatAsync(conn) Then Return New List(Of Leverancierskoppeling)
            ' The LEFT JOIN keeps links whose relation row is gone and labels them '(verwijderd)'.
            ' Those rows sort first because their r.name is NULL. GewijzigdOp and GewijzigdDoor
            ' fall back to the creation values when a link was never modified.
            Dim resultaat = Await conn.QueryAsync(Of Leverancierskoppeling)("
SELECT k.leverancier_id AS LeverancierId, ISNULL(r.name, N'(verwijderd)') AS Leverancier, CAST(k.kanaal AS int) AS Kanaal, ISNULL(k.email, N'') AS Email,
       ISNULL(k.klantnummer, N'') AS Klantnummer, ISNULL(k.peppol_id, N'') AS PeppolId, ISNULL(k.bevestigingsadres, N'') AS Bevestigingsadres,
       k.status_na_bevestiging AS StatusNaBevestiging, ISNULL(k.opmerking, N'') AS Opmerking, ISNULL(k.ts_modif, k.ts_crea) AS GewijzigdOp,
       ISNULL(ISNULL(k.user_modif, k.user_crea), N'') AS GewijzigdDoor
FROM TALTENIX.erp_leverancier_koppeling AS k LEFT JOIN TALTENIX.relation AS r ON r.id = k.leverancier_id ORDER BY r.name")
            Return resultaat.ToList
        End Using
    End Function

    Public Async Function KoppelingAsync(leverancierId As Integer) As Task(Of Leverancierskoppeling) Implements IOrderkoppeling.KoppelingAsync
        Using conn As SqlConnection = Await _db.OpenAsync
            If Not Await BestaatAsync(conn) Then Return Nothing
            ' This select list duplicates KoppelingenAsync, so changes to one must be made in
            ' both. It returns Nothing when the supplier has no link row.
            Return Await conn.QueryFirstOrDefaultAsync(Of Leverancierskoppeling)("
SELECT k.leverancier_id AS LeverancierId, ISNULL(r.name, N'(verwijderd)') AS Leverancier, CAST(k.kanaal AS int) AS Kanaal, ISNULL(k.email, N'') AS Email,
       ISNULL(k.klantnummer, N'') AS Klantnummer, ISNULL(k.peppol_id, N'') AS PeppolId, ISNULL(k.bevestigingsadres, N'') AS Bevestigingsadres,
       k.status_na_bevestiging AS StatusNaBevestiging, ISNULL(k.opmerking, N'') AS Opmerking, ISNULL(k.ts_modif, k.ts_crea) AS GewijzigdOp,
       ISNULL(ISNULL(k.user_modif, k.user_crea), N'') AS GewijzigdDoor
FROM TALTENIX.erp_leverancier_koppeling AS k LEFT JOIN TALTENIX.relation AS r ON r.id = k.leverancier_id WHERE k.leverancier_id = @leverancierId", New With {.leverancierId = leverancierId})
        End Using
    End Function

End Class
End Namespace
