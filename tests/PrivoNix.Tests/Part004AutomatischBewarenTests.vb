Imports System.IO
Imports Dapper
Imports PrivoNix.Data.Documenten
Imports PrivoNix.Documenten

''' <summary>
''' Automatisch bewaren: the rule saved in the company settings under a sent document's key is the one the
''' sending code looks up, so a sent invoice is filed; without a dossier or project it goes to its customer's folder.
''' </summary>
Public Class Part004AutomatischBewarenTests

    <Fact>
    Public Async Function EenVerstuurdeFactuurKomtInDeMapVanDeRegel() As Task
        Dim db = StandIn.Database()
        Dim mappen As New SqlDocumentmappen(db)
        ' The temporary folder becomes relation_path for this run, so the filed invoice must land
        ' under it.
        Dim map = Directory.CreateTempSubdirectory("bewaren").FullName
        ' The id falls in 23000000–23999999, and the invoice number is "0T23" followed by that id.
        Dim id = 23000000 + Random.Shared.Next(1000000), nummer = $"0T23{id}"
        Dim oud As String
        Using c = Await db.OpenAsync()
            ' The old relation_path is kept so the Finally block can put it back.
            oud = Await c.ExecuteScalarAsync(Of String)($"SELECT relation_path FROM {db.Sys}[system]")
            Await c.ExecuteAsync($"UPDATE {db.Sys}[system] SET relation_path = @map", New With {map})
            Await c.ExecuteAsync("INSERT INTO TALTENIX.relation (id, name) VALUES (@id, N'Klant 23')", New With {id})
            ' The invoice has a relation but no dossier or project, so the rule has to fall back
            ' to the customer's folder.
            Await c.ExecuteAsync("INSERT INTO TALTENIX.invoice (id, type, relation_id, name, [date], language) VALUES (@nummer, 1, @id, N'Klant 23', GETDATE(), 1)",
                                 New With {nummer, id})
        End Using
        Dim regels = Await mappen.BewaarregelsAsync()
        Try
            Dim facturen = Assert.Single(regels, Function(r) r.Sleutel = "VerstuurdeFacturen")
            facturen.Plaats = Bewaarplaats.DossierVanDocument
            facturen.Submap = "Facturen"
            Await mappen.BewaarBewaarregelsAsync(regels)

            ' Item1 is the saved file's path and Item2 the explanation; the three bytes are the
            ' file's content.
            Dim uitkomst = Await mappen.AutomatischBewarenMetUitlegAsync("VerstuurdeFacturen", Bewaarbron.VerstuurdeFactuur, nummer, "factuur.pdf", {1, 2, 3})
            Assert.True(File.Exists(uitkomst.Item1), uitkomst.Item2)
            Assert.StartsWith(map, uitkomst.Item1)
            ' The rule's Submap "Facturen" is the folder directly holding the file.
            Assert.Equal("Facturen", Path.GetFileName(Path.GetDirectoryName(uitkomst.Item1)))
            Assert.Contains("bij de klant", uitkomst.Item2)
        Finally
            ' Every rule is reset to NietBewaren with no subfolder, not to the values it had
            ' before the test.
            For Each r In regels : r.Plaats = Bewaarplaats.NietBewaren : r.Submap = "" : Next
            ' Visual Basic allows no Await inside Finally, so the cleanup blocks on each task.
            mappen.BewaarBewaarregelsAsync(regels).GetAwaiter().GetResult()
            Using c = db.OpenAsync().GetAwaiter().GetResult()
                c.Execute($"UPDATE {db.Sys}[system] SET relation_path = @oud", New With {oud})
                c.Execute("DELETE FROM TALTENIX.invoice WHERE id = @nummer AND type = 1", New With {nummer})
                c.Execute("DELETE FROM TALTENIX.relation WHERE id = @id", New With {id})
            End Using
            Directory.Delete(map, True)
        End Try
    End Function

End Class
