Imports System.Net
Imports System.Net.Http
Imports PrivoNix.Boekhouding
Imports PrivoNix.Data.Boekhouding
Imports Dapper

''' <summary>Part 004: the Octopus connector's posting rule and its reading of purchases.</summary>
Public Class Part004OctopusTests

    <Fact>
    Public Sub CreditnotaGaatNegatiefNaarHaarDagboekEnHetAfrondingsverschilOpDeLaatsteLijn()
        ' Soort 2 makes this a credit note. Totaal 121.01 against lines of 60 and 40 at code 5
        ' leaves one cent to absorb.
        Dim f As New OctopusFactuur With {.Id = "C2026-0001", .Soort = 2, .Datum = New Date(2026, 12, 10), .Totaal = 121.01D,
            .Lijnen = New List(Of OctopusLijn) From {New OctopusLijn With {.BtwCode = 5, .BtwType = 1, .Bedrag = 60},
                                                     New OctopusLijn With {.BtwCode = 5, .BtwType = 1, .Bedrag = 40}}}
        ' The key ACC_VK_21 sends the 21 % sales lines to ledger account 700000.
        Dim inst As New OctopusInstellingen With {.Dagboek = "V1", .DagboekCn = "V2"}
        inst.Rekeningen("ACC_VK_21") = 700000

        ' With BtwCode 5 the lines come out with code "21" and account 700000, as the asserts
        ' check.
        Dim b = OctopusRegels.MaakBoeking(f, inst, 2026, 12, 5, 1, 5001, {"00", "21"}, Nothing)

        Assert.Equal("V2", b.Dagboek)
        ' A credit note goes to DagboekCn, not Dagboek, and its total is negated.
        Assert.Equal(-121.01D, b.Bedrag)
        Assert.Equal("21", b.Lijnen(0).BtwCode)
        Assert.Equal(700000, b.Lijnen(0).Rekening)
        ' 60 + 12,60 + 40 + 8,40 = 121,00: the cent goes to the last line's base.
        Assert.Equal(40.01D, b.Lijnen(1).Basis)
        ' Afronding carries the same cent that was added to the last line's base.
        Assert.Equal(0.01D, b.Afronding)
    End Sub

    ''' <summary>Answers the Octopus calls AankopenAsync makes; the modified bookings only for the purchase journal type.</summary>
    Private Class Octopus : Inherits HttpMessageHandler
        ''' <summary>
        ''' A public field, so a test can replace the relations list. The default has relation key 7
        ''' with externalRelationId 5002, marked as supplier.
        ''' </summary>
        Public Relaties As String = "[{""relationIdentificationServiceData"": {""relationKey"": {""id"": 7}, ""externalRelationId"": 5002}, ""name"": ""Claes"", ""vatNr"": ""BE0987654321"", ""supplier"": true}]"
        ''' <summary>
        ''' Routes on the end of the request path and answers every call with 200 and a fixed JSON
        ''' body, so no network is used.
        ''' </summary>
        Protected Overrides Function SendAsync(r As HttpRequestMessage, ct As Threading.CancellationToken) As Task(Of HttpResponseMessage)
            Dim pad = r.RequestUri.AbsolutePath
            Dim json As String
            If pad.EndsWith("/authentication") Then
                json = "{""token"": ""t""}"
            ElseIf pad.EndsWith("/dossiers") OrElse pad.EndsWith("/connect") Then
                json = "{""dossierToken"": ""d""}"
            ElseIf pad.EndsWith("/relations") Then
                json = Relaties
            ElseIf pad.EndsWith("/bookyears") Then
                json = "[{""bookyearKey"": {""id"": 2026}, ""periods"": [{""bookyearPeriod"": 1, ""startDate"": ""2026-01-01T00:00:00"", ""endDate"": ""2026-12-31T00:00:00""}]}]"
            ElseIf pad.EndsWith("/bookingfiles") Then
                ' The one modified file has the key 2026, journal type 1, journal 1, document 3,
                ' which matches the first booking and gives it its PDF.
                json = "{""modifiedFiles"": [{""documentKey"": {""bookyearKey"": {""id"": 2026}, ""journalType"": 1, ""journalSequenceNr"": 1, ""documentSequenceNr"": 3}, ""fileName"": ""CL-1.pdf""}]}"
            ElseIf pad.EndsWith("/bookings/modified") AndAlso r.RequestUri.Query.Contains("journalTypeId=1&") Then
                ' Booking 3 has a negative amount and a reference, so it is a credit note. Booking
                ' 4 has an empty reference.
                json = "{""modifiedBookings"": [{""bookyearKey"": {""id"": 2026}, ""journalType"": 1, ""journalNr"": 1, ""documentSequenceNr"": 3, ""documentDate"": ""2026-12-03T00:00:00"", ""relationKey"": {""id"": 7}, ""reference"": ""CL-1"", ""documentAmount"": -60.5},
                                                {""bookyearKey"": {""id"": 2026}, ""journalType"": 1, ""journalNr"": 1, ""documentSequenceNr"": 4, ""documentDate"": ""2026-12-04T00:00:00"", ""relationKey"": {""id"": 7}, ""reference"": """", ""documentAmount"": 121}]}"
            Else
                ' Every other call, including the booking query for other journal types, gets an
                ' empty list.
                json = "{""modifiedBookings"": []}"
            End If
            Return Task.FromResult(New HttpResponseMessage(HttpStatusCode.OK) With {.Content = New StringContent(json)})
        End Function
    End Class

    <Fact>
    Public Async Function AankopenKomenUitHetAankoopdagboekMetHunLeverancierEnBestand() As Task
        Dim k As New BoekhoudKoppeling With {.Pakket = Boekhoudpakket.Octopus}
        ' A fresh user name for each run.
        k.Waarden("octopus.gebruiker") = "test-" & Guid.NewGuid().ToString("N")
        k.Waarden("octopus.dossier") = "10001"
        k.Waarden("octopus.url") = "http://octopus.test/"
        Dim ctx As New StekkerContext With {.Koppeling = k, .Http = New HttpClient(New Octopus()),
            .Geheimen = New Dictionary(Of String, String) From {{"octopus.wachtwoord", "geheim"}}}

        Dim lijst = Await New OctopusStekker(ctx).AankopenAsync(New Date(2026, 9, 15), Threading.CancellationToken.None)

        Assert.Equal(2, lijst.Count)
        Dim cn = lijst(0)
        ' ExternId joins book year, journal type, journal number and document number with slashes.
        Assert.Equal("2026/1/1/3", cn.ExternId)
        Assert.Equal("Claes", cn.Leverancier)
        ' The supplier id is the relation's externalRelationId 5002, found through the booking's
        ' relationKey 7.
        Assert.Equal(5002, cn.LeverancierId)
        Assert.Equal("CL-1", cn.Factuurnummer)
        Assert.True(cn.IsCreditnota)
        ' Incl is the absolute value of -60.5, and the sign becomes IsCreditnota.
        Assert.Equal(60.5, cn.Incl)
        Assert.True(cn.HeeftPdf)
        ' Without a reference the number is the journal's and the document's.
        Assert.Equal("1/4", lijst(1).Factuurnummer)
        Assert.False(lijst(1).HeeftPdf)
    End Function

    <Fact>
    Public Async Function RelatieKomtBijDeTaltenixRelatieVanHaarExternId() As Task
        Dim db = StandIn.Database()
        ' Every setting under this prefix is saved into voor first, so that the Finally can put
        ' back what BewaarKoppelingAsync overwrites.
        Dim prefix = "PrivoNix\Boekhouding\1\%"
        Using c = Await db.OpenAsync()
            Dim voor = (Await c.QueryAsync(Of (Sleutel As String, Waarde As String))("SELECT setting_key, setting_value FROM TALTENIX.settings WHERE setting_key LIKE @prefix", New With {prefix})).ToList()
            ' The next free relation id. The test uses both id and id + 1.
            Dim id = Await c.ExecuteScalarAsync(Of Integer)("SELECT ISNULL(MAX(id), 0) + 1 FROM TALTENIX.relation")
            ' Octopus' own id of the relation (id + 700000) is the number of another customer, K<id + 700000>.
            Await c.ExecuteAsync("INSERT INTO TALTENIX.relation (id, name, ref) VALUES (@id, N'Peeters Bouw', @a), (@b, N'Wouters', @bref)",
                                 New With {id, .a = $"P-{id}", .b = id + 1, .bref = $"K{id + 700000}"})
            Try
                ' Octopus reports relation key id + 700000 and externalRelationId id. Matching
                ' through the key would land on the other customer, whose ref is K<id + 700000>,
                ' so only a match on the external id gives the asserts below.
                Dim octopus As New Octopus With {.Relaties = $"[{{""relationIdentificationServiceData"": {{""relationKey"": {{""id"": {id + 700000}}}, ""externalRelationId"": {id}}}, ""name"": ""Peeters Bouw"", ""client"": true}}]"}
                ' MaakStekker still builds the connector through Stekkers.Maak, but first swaps in
                ' an HttpClient over this test's handler.
                Dim boekhouding As New SqlBoekhouding(db) With {.MaakStekker = Function(ctx)
                                                                                    ctx.Http = New HttpClient(octopus)
                                                                                    Return Stekkers.Maak(ctx)
                                                                                End Function}
                Dim k As New BoekhoudKoppeling With {.Bedrijf = 1, .Pakket = Boekhoudpakket.Octopus}
                k.Waarden("octopus.gebruiker") = "test-" & Guid.NewGuid().ToString("N")
                k.Waarden("octopus.dossier") = "10001"
                k.Waarden("octopus.url") = "http://octopus.test/"
                ' The password is passed in the secrets dictionary, separate from Waarden.
                Await boekhouding.BewaarKoppelingAsync(k, New Dictionary(Of String, String) From {{"octopus.wachtwoord", "geheim"}})

                Dim rel = (Await boekhouding.RelatiesAsync(1)).Single()

                ' The Code is the TALTENIX ref P-<id> of the relation found through
                ' externalRelationId.
                Assert.Equal($"P-{id}", rel.Code)
                Assert.Equal(id, rel.RelatieId)
                Assert.Equal("Peeters Bouw", rel.RelatieNaam)
            Finally
                ' Runs even when an assert fails. It deletes both relations, removes every setting
                ' under the prefix, and writes the snapshot back.
                c.Execute("DELETE FROM TALTENIX.relation WHERE id IN (@id, @b)", New With {id, .b = id + 1})
                c.Execute("DELETE FROM TALTENIX.settings WHERE setting_key LIKE @prefix", New With {prefix})
                For Each v In voor
                    c.Execute("INSERT INTO TALTENIX.settings (setting_key, setting_value) VALUES (@s, @w)", New With {.s = v.Sleutel, .w = v.Waarde})
                Next
            End Try
        End Using
    End Function

End Class
