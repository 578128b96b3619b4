Imports Dapper
Imports Microsoft.Data.SqlClient
Imports PrivoNix.Data.Beheer

''' <summary>The test environment (Testomgeving.MaakAsync): a copy of the company and system database under the test name,
''' whose company list keeps only its own company, renamed and marked.</summary>
Public Class Part004TestomgevingTests

    <Fact>
    Public Async Function DeKopieKentEnkelZichzelf() As Task
        Dim merk = "Bedrijf " & Random.Shared.Next(1000000)
        Using conn As New SqlConnection(StandIn.ConnectionString)
            Await conn.ExecuteAsync("INSERT INTO [DEMOSYSTEM].TALTENIX.company ([database], descr) VALUES (N'DEMO', @merk), (N'ANDER', @merk)", New With {merk})
            Try
                Assert.Equal("", Await Testomgeving.MaakAsync(StandIn.ConnectionString, "DEMO", Nothing))
                Dim kopie = Await conn.QueryAsync(Of (String, String))("SELECT [database], descr FROM [DEMOTESTSYSTEM].TALTENIX.company WHERE descr LIKE @merk + N'%'", New With {merk})
                Assert.Equal(("DEMOTEST", merk & " [TEST]"), Assert.Single(kopie))
                ' the real system database keeps both
                Assert.Equal(2, Await conn.ExecuteScalarAsync(Of Integer)("SELECT COUNT(*) FROM [DEMOSYSTEM].TALTENIX.company WHERE descr = @merk", New With {merk}))
            Finally
                conn.Execute("DELETE FROM [DEMOSYSTEM].TALTENIX.company WHERE descr = @merk", New With {merk})
            End Try
        End Using
    End Function

End Class
