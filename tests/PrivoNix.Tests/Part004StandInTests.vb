Imports Dapper
Imports PrivoNix.Chat
Imports PrivoNix.Data
Imports PrivoNix.Data.Aanmelding
Imports PrivoNix.Data.Beheer
Imports PrivoNix.Data.Chat
Imports PrivoNix.Data.Documenten
Imports PrivoNix.Favorieten

''' <summary>The real 004 classes against the SQL Server stand-in: sign-in, numbering and one class per kind of T-SQL construct.</summary>
Public Class Part004StandInTests

    ''' <summary>
    ''' A six-digit number from 100000 to 899999, used to keep keys and ids apart between runs.
    ''' </summary>
    Private Shared Function Uniek() As Integer
        Return 100000 + Random.Shared.Next(800000)
    End Function

    <Fact>
    Public Async Function AanmeldenMetSeedGebruiker() As Task
        ' The login lookup ignores case, since ADMIN finds the account, and Login comes back in
        ' its stored form.
        Dim goed = Await New SqlAanmelding(StandIn.Database()).AanmeldenAsync("ADMIN", "admin")
        Assert.Equal("", goed.Fout)
        Assert.Equal("admin", goed.Gebruiker.Login)
        Assert.True(goed.Gebruiker.IsAdministrator)

        ' The password check is case-sensitive, and a failed sign-in returns no user.
        Dim fout = Await New SqlAanmelding(StandIn.Database()).AanmeldenAsync("admin", "Admin")
        Assert.Equal("Het wachtwoord klopt niet.", fout.Fout)
        Assert.Null(fout.Gebruiker)
        ' An unknown login gets its own message, different from the one for a wrong password.
        Assert.Equal("Deze loginnaam is niet gekend in TALTENIX.", (Await New SqlAanmelding(StandIn.Database()).AanmeldenAsync("niemand", "admin")).Fout)
    End Function

    <Fact>
    Public Async Function TellerGeeftNummersNaElkaarEnEenRollbackNeemtTerug() As Task
        ' The key is new for each run, so its counter starts at 100.
        Dim sleutel = "proef.teller." & Uniek()
        Using conn = Await StandIn.Database().OpenAsync()
            Using tx = conn.BeginTransaction()
                ' Numbers drawn within one transaction follow each other.
                Assert.Equal(100, Await Nummering.VolgendeTellerAsync(conn, tx, sleutel, "test"))
                Assert.Equal(101, Await Nummering.VolgendeTellerAsync(conn, tx, sleutel, "test"))
                tx.Commit()
            End Using
            Using tx = conn.BeginTransaction()
                ' This number is rolled back, so the next transaction gets 102 again.
                Assert.Equal(102, Await Nummering.VolgendeTellerAsync(conn, tx, sleutel, "test"))
                tx.Rollback()
            End Using
            Using tx = conn.BeginTransaction()
                Assert.Equal(102, Await Nummering.VolgendeTellerAsync(conn, tx, sleutel, "test"))
                tx.Commit()
            End Using
        End Using
    End Function

    <Fact>
    Public Async Function RecentHoudtEenRijPerSleutelEnHoogstens40() As Task
        ' MERGE, the create-if-missing idiom of the erp_ tables and DELETE ... NOT IN (SELECT TOP ...)
        Dim favorieten As New SqlFavorieten(StandIn.Database("proef" & Uniek()))
        ' The same key twice leaves one row, which carries the later title.
        Await favorieten.NoteerRecentAsync(New Favoriet With {.Sleutel = "klant:1", .Titel = "Eerst"})
        Await favorieten.NoteerRecentAsync(New Favoriet With {.Sleutel = "klant:1", .Titel = "Daarna"})
        Dim recent = Await favorieten.RecentAsync(10)
        Assert.Equal("Daarna", Assert.Single(recent).Titel)

        ' Keys 2 to 45 bring the total to 45 keys, and only 40 of them remain.
        For i = 2 To 45
            Await favorieten.NoteerRecentAsync(New Favoriet With {.Sleutel = "klant:" & i, .Titel = "Klant " & i})
        Next
        Assert.Equal(40, (Await favorieten.RecentAsync(100)).Count)
    End Function

    <Fact>
    Public Async Function PriveGesprekKomtTerugBijEenNieuwBericht() As Task
        ' chat tables made in the system database (EXEC [db].sys.sp_executesql), OUTPUT INSERTED, UPDATE alias FROM
        Dim chat As New SqlChat(StandIn.Database())
        Dim a = Uniek(), b = a + 1
        ' A private conversation between the same two users is the same one whichever user asks.
        Dim gesprek = Await chat.PriveAsync(a, b)
        Assert.Equal(gesprek, Await chat.PriveAsync(b, a))

        ' After b leaves, the conversation no longer appears among b's conversations.
        Await chat.VerlatenAsync(gesprek, b)
        Assert.DoesNotContain(Await chat.GesprekkenAsync(b), Function(g) g.Id = gesprek)

        ' A new message from a brings the conversation back for b with one unread message. The
        ' text is stored trimmed.
        Dim bericht = Await chat.VerstuurAsync(gesprek, a, " Hallo ", Nothing)
        Assert.Equal("Hallo", bericht.Tekst)
        Dim terug = Assert.Single(Await chat.GesprekkenAsync(b), Function(g) g.Id = gesprek)
        Assert.Equal(1, terug.Ongelezen)
        Assert.Equal(bericht.Id, Assert.Single(Await chat.BerichtenAsync(gesprek, b)).Id)
    End Function

    <Fact>
    Public Async Function EenBijlageTweeKeerVerstuurdStaatEenKeerOpgeslagen() As Task
        ' IF ... BEGIN ... SCOPE_IDENTITY() END and CROSS APPLY
        Dim chat As New SqlChat(StandIn.Database())
        ' IedereenAsync returns the same conversation on each call.
        Dim iedereen = Await chat.IedereenAsync(1)
        Assert.Equal(iedereen, Await chat.IedereenAsync(1))

        ' The first bytes come from Uniek, so the content is new for each run and earlier runs
        ' cannot supply the stored attachment.
        Dim gif = New ChatBijlage With {.Naam = "lach.gif", .Soort = "image/gif", .Data = BitConverter.GetBytes(Uniek()).Concat({71, 73, 70}.Select(Function(x) CByte(x))).ToArray()}
        Dim eerste = Await chat.VerstuurAsync(iedereen, 1, "", gif)
        Dim tweede = Await chat.VerstuurAsync(iedereen, 1, "nog eens", gif)
        ' Identical bytes sent twice share one stored attachment id.
        Assert.Equal(eerste.BijlageId, tweede.BijlageId)
        Assert.Equal("lach.gif", (Await chat.BijlageAsync(eerste.BijlageId.Value)).Naam)
        ' An attachment of type image/gif is listed in the GIF library.
        Assert.Contains(Await chat.GifBibliotheekAsync(), Function(x) x.Item1 = eerste.BijlageId.Value)
    End Function

    <Fact>
    Public Async Function ProeftotalenRekenenDeBtwPerTarief() As Task
        ' the host's procedure TALTENIX.spCollectTotalsPerVatcode, called by name (RPC) after a sys.parameters probe
        Dim db = StandIn.Database("proef")
        ' The invoice id starts with 0PT followed by the run's number, and both the delete and the
        ' proof totals use this id.
        Dim n = Uniek(), factuur = "0PT" & n
        Using conn = Await db.OpenAsync()
            ' Two lines: 2 × 50 at BTW code 5 with a 0.5 removal fee, and 1 × 50 at code 2, on an
            ' invoice with 10 % customer discount.
            Await conn.ExecuteAsync($"
INSERT INTO TALTENIX.invoice (id, [type], [date], country, customer_discount, total_price_vat_excl, total_price, ts_crea) VALUES (@factuur, 1, '2024-03-05', 1, 10, 0, 0, GETDATE());
INSERT INTO TALTENIX.invoice_line (invoice_id, [type], seq_nr, quantity, unit_price, vat_code, recupel_excl) VALUES (@factuur, 1, 1, 2, 50, 5, 0.5), (@factuur, 1, 2, 1, 50, 2, 0);",
                New With {factuur})
        End Using
        ' The type passed, 1, matches the invoice's [type].
        Dim t = Await New SqlFacturen(db).ProefTotalenAsync(factuur, 1)
        ' 150 − 10 % = 135 + 1 verwijderingsbijdrage; btw 21 % op 91 = 19,11 en 6 % op 45 = 2,70
        Assert.Equal(136.0, t.deeltotaal, 2)
        ' 136 plus 19.11 plus 2.70 gives 157.81.
        Assert.Equal(157.81, t.totaal, 2)
        ' The hand-made number goes again, so the program's numbering (MAX(id)) never continues from it on a fresh stand-in.
        Using conn = Await db.OpenAsync()
            ' Both deletes are limited to this id and type 1.
            Await conn.ExecuteAsync("DELETE FROM TALTENIX.invoice_line WHERE invoice_id = @factuur AND type = 1; DELETE FROM TALTENIX.invoice WHERE id = @factuur AND type = 1", New With {factuur})
        End Using
    End Function

End Class
