' Reads stock data from SQL Server through Dapper: an article's movement history, its cost price,
' and the storage positions known for a location. The public queries each open their own
' connection from _db, while the cost-price lookup runs on a connection and transaction supplied
' by its caller. A private helper runs a unit of work inside one transaction and turns its outcome
' into a message string.
Imports System.Linq
Imports System.Threading.Tasks

Imports Dapper

Imports Microsoft.Data.SqlClient

Imports PrivoNix.Voorraad

Namespace Voorraad

Partial Public Class SqlVoorraadbeheer
  Implements IBeginvoorraad, IBibliotheekMatch, IVoorraadActies, IVoorraadbeheer

#Region "IVoorraadbeheer"

#Region "SELECT"

  ''' <summary>
  ''' Returns at most max movements, newest first, with ties on date broken by descending id. NULL
  ''' columns come back as 0 or empty text, and the user falls back to user_crea when user is empty
  ''' or NULL.
  ''' </summary>
  Public Async Function HistoriekAsync(artId As Integer, artType As Integer, max As Integer) As Task(Of List(Of VoorraadBeweging)) Implements IVoorraadbeheer.HistoriekAsync
    Using conn = Await _db.OpenAsync
      Return (Await conn.QueryAsync(Of VoorraadBeweging)(
        "
SELECT TOP (@max) h.id AS Id, h.[date] AS Datum, ISNULL(h.source, 0) AS Bron, ISNULL(h.document_id, N'') AS Document, h.document_date AS DocumentDatum,
       ISNULL(h.location_id, 0) AS LocatieId, ISNULL(l.location, N'') AS Locatie, ISNULL(h.[position], N'') AS Plaats, ISNULL(h.quantity, 0) AS Aantal,
       ISNULL(h.current_quantity, 0) AS Daarna, ISNULL(h.costprice, 0) AS Aankoopprijs, ISNULL(r.name, N'') AS Relatie,
       ISNULL(h.project_id_source, N'') AS ProjectVan, ISNULL(h.project_id_target, N'') AS ProjectNaar, ISNULL(NULLIF(h.[user], N''), ISNULL(h.user_crea, N'')) AS Gebruiker
FROM TALTENIX.stock_history AS h
LEFT JOIN TALTENIX.location AS l ON l.id = h.location_id
LEFT JOIN TALTENIX.relation AS r ON r.id = h.relation_id
WHERE h.art_id = @artId AND h.art_type = @artType
ORDER BY h.[date] DESC, h.id DESC",
        New With {.artId = artId, .artType = artType, .max = max})).ToList
    End Using
  End Function
  ''' <summary>
  ''' The work returns "" for success, which commits; any other text rolls back and is handed to the
  ''' caller as the error. SqlException and InvalidOperationException also roll back and return
  ''' their message, while other exceptions propagate.
  ''' </summary>
  Private Async Function InTransactieAsync(werk As Func(Of SqlConnection, SqlTransaction, Task(Of String))) As Task(Of String)
    Using conn = Await _db.OpenAsync
      Using tx = conn.BeginTransaction
        Try
          Dim msg = Await werk(conn, tx)
          If msg = "" Then tx.Commit() Else tx.Rollback()
          Return msg
        Catch ex As SqlException
          tx.Rollback()
          Return ex.Message
        Catch ex As InvalidOperationException
          tx.Rollback()
          Return ex.Message
        End Try
      End Using
    End Using
  End Function

#End Region

#End Region

#Region "IBeginvoorraad"

#Region "SELECT"

  ''' <summary>
  ''' The stock price wins; without a stock row or price, artType 1, 3 or 5 selects material,
  ''' equipment or element, and anything else gives 0.
  ''' </summary>
  Private Shared Async Function KostprijsAsync(conn As SqlConnection,
                                               tx As SqlTransaction,
                                               artId As Integer,
                                               artType As Integer) As Task(Of Double)
    ' Current costprice of an article.
    Return Await conn.ExecuteScalarAsync(Of Double)(
      "
SELECT COALESCE((SELECT costprice FROM TALTENIX.stock WHERE art_id = @artId AND art_type = @artType),
                CASE @artType WHEN 1 THEN (SELECT costprice FROM TALTENIX.material WHERE id = @artId)
                              WHEN 3 THEN (SELECT costprice FROM TALTENIX.equipment WHERE id = @artId)
                              WHEN 5 THEN (SELECT costprice_material FROM TALTENIX.element WHERE id = @artId) END, 0)",
      New With {.artId = artId, .artType = artType},
      tx)
  End Function

#End Region

#End Region

#Region "IBibliotheekMatch"

#Region "SELECT"

  ''' <summary>
  ''' UNION removes duplicate positions; descriptions are trimmed but stock positions are not, and
  ''' empty values are dropped before sorting.
  ''' </summary>
  Public Async Function PlaatsenAsync(locatieId As Integer) As Task(Of List(Of String)) Implements IVoorraadbeheer.PlaatsenAsync
    Using conn = Await _db.OpenAsync
      Return (Await conn.QueryAsync(Of String)(
        "
SELECT p FROM (
    SELECT LTRIM(RTRIM(ISNULL(descr, N''))) AS p FROM TALTENIX.location_position WHERE location_id = @locatieId
    UNION SELECT ISNULL([position], N'') FROM TALTENIX.stock_location WHERE location_id = @locatieId) AS x
WHERE p <> N'' ORDER BY p",
        New With {.locatieId = locatieId})).ToList
    End Using
  End Function

#End Region

#End Region

End Class

End Namespace
