Imports Dapper
Imports PrivoNix.Data.Documenten

''' <summary>SqlWerkbonnen against the SQL Server stand-in.</summary>
Public Class Part004WerkbonnenTests

    ''' <summary>After follow-up "Z" comes "ZA", and after "ZA" comes "ZB": the proposal is never a number that exists.</summary>
    <Fact>
    Public Async Function VervolgnummerNaZAIsZB() As Task
        Dim db = StandIn.Database()
        Dim basis = (7000000 + Random.Shared.Next(1000000)).ToString
        Using conn = Await db.OpenAsync()
            Await conn.ExecuteAsync("INSERT INTO TALTENIX.workdoc (id) VALUES (@a), (@b), (@c)", New With {.a = basis, .b = basis & "Z", .c = basis & "ZA"})
        End Using
        Dim voorstel = Await New SqlWerkbonnen(db).KopieVoorstelAsync(basis)
        Assert.Equal(basis & "ZB", voorstel.Vervolgnummer)
    End Function

End Class
