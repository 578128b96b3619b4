' Helper functions for relation records: trimming and capping strings, and handling a country
' prefix on postcodes. The country code is read from the code table with code 9 through the
' caller's connection and transaction. PostcodeMetLandAsync prepends that code and caps the result
' at 15 characters, while PostcodeZonderLand strips such a prefix again.
Imports Dapper
Imports Microsoft.Data.SqlClient
Imports System.Threading.Tasks

Namespace Relaties
Friend Module RelatieHulp
    ''' <summary>
    ''' Null becomes empty, and the value is trimmed before it is cut.
    ''' </summary>
    Public Function Kort(ByVal s As String, ByVal lengte As Integer) As String
        s = If(s, "").Trim()
        If s.Length <= lengte Then Return s
        Return s.Substring(0, lengte)
    End Function

    Public Function PostcodeZonderLand(ByVal postcode As String, ByVal landcode As String) As String
        postcode = If(postcode, "")
        landcode = If(landcode, "").Trim()
        If landcode <> "" AndAlso
           postcode.StartsWith(landcode, StringComparison.OrdinalIgnoreCase) Then
            ' The prefix is compared without regard to case, so "nl1234AB" with "NL" gives
            ' "1234AB".
            Return postcode.Substring(landcode.Length)
        End If
        Return postcode
    End Function

    Public Async Function LandcodeAsync(ByVal db As TaltenixDatabase,
                                       ByVal conn As SqlConnection,
                                       ByVal tx As SqlTransaction,
                                       ByVal land As Integer) As Task(Of String)
        ' Missing rows or null values give "". The schema prefix is placed in the SQL text, while
        ' land is passed as a parameter.
        Return If(Await conn.ExecuteScalarAsync(Of String)($"SELECT LTRIM(RTRIM(descr_l1)) FROM {db.SchemaPrefix}code WHERE code = 9 AND value = @land", New With {Key land}, tx), "")
    End Function

    Public Async Function PostcodeMetLandAsync(ByVal db As TaltenixDatabase,
                                               ByVal conn As SqlConnection,
                                               ByVal tx As SqlTransaction,
                                               ByVal land As Integer,
                                               ByVal postcode As String) As Task(Of String)
        ' An empty postcode returns "" without a query. Kort trims and caps the combined value at
        ' 15 characters.
        If String.IsNullOrEmpty(postcode) Then Return ""
        Dim voorvoegsel As String = Await LandcodeAsync(db, conn, tx, land)
        Return Kort(voorvoegsel & postcode, 15)
    End Function
End Module
End Namespace
