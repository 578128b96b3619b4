' SQL Server stand-in (not SQL Server): the types shared by the TDS listener (Tds*.vb) and the
' T-SQL executor (Tsql*.vb) that rewrites each statement for PostgreSQL and runs it there.

''' <summary>One parameter of an RPC sp_executesql call, as the client sent it.</summary>
Public Class TdsParameter
    Public Property Naam As String          ' without the leading @
    Public Property Waarde As Object        ' DBNull.Value, String, Integer, Long, Short, Byte, Boolean, Double, Single, Decimal, DateTime, DateTimeOffset, TimeSpan, Byte(), Guid
    Public Property SqlType As String       ' the declared T-SQL type, e.g. "nvarchar(4000)", "int", "decimal(18,2)"
End Class

''' <summary>One column of a result set; ClrType picks the TDS type (Boolean -> BIT, Integer -> INT, Long -> BIGINT ...).</summary>
Public Class TdsKolom
    Public Property Naam As String
    Public Property ClrType As Type
    Public Property Precisie As Byte         ' decimal only
    Public Property Schaal As Byte           ' decimal only
End Class

''' <summary>What one statement of a batch gave: a result set (Kolommen not Nothing) and/or a row count.</summary>
Public Class TdsResultaat
    Public Property Kolommen As List(Of TdsKolom)
    Public Property Rijen As New List(Of Object())
    Public Property Aantal As Integer?       ' rows affected (DONE_COUNT), Nothing when none
End Class

''' <summary>An error to send back as an ERROR token.</summary>
Public Class TdsFout
    Inherits Exception
    Public ReadOnly Property Nummer As Integer
    Public ReadOnly Property Ernst As Byte
    Public Sub New(nummer As Integer, bericht As String, Optional ernst As Byte = 16)
        MyBase.New(bericht)
        Me.Nummer = nummer
        Me.Ernst = ernst
    End Sub
End Class

''' <summary>A client session: one PostgreSQL connection, its current database and open transaction.</summary>
Public Class TdsSessie
    Public Property Verbinding As Npgsql.NpgsqlConnection
    Public Property Database As String       ' current catalog (LOGIN7 / USE / EXEC [db].sys.sp_executesql)
    Public Property Transactie As Npgsql.NpgsqlTransaction
    Public Property Gebruiker As String
End Class

''' <summary>Runs one T-SQL batch or sp_executesql call for a session (implemented in Tsql*.vb).</summary>
Public Interface ITsqlUitvoerder
    Function VoerUit(sessie As TdsSessie, sql As String, parameters As IList(Of TdsParameter), Optional ct As Threading.CancellationToken = Nothing) As List(Of TdsResultaat)
    ''' <summary>RPC by procedure name (ERP.STOCKMUTEREN, TALTENIX.spProjectTotals ...), parameters by name.</summary>
    Function VoerProcedureUit(sessie As TdsSessie, naam As String, parameters As IList(Of TdsParameter), Optional ct As Threading.CancellationToken = Nothing) As List(Of TdsResultaat)
    ''' <summary>A bulk load's rows (columns by name) into the table of the session's last INSERT BULK; gives the row count.</summary>
    Function VoerBulkUit(sessie As TdsSessie, kolommen As IList(Of String), rijen As List(Of Object()), Optional ct As Threading.CancellationToken = Nothing) As Integer
End Interface
