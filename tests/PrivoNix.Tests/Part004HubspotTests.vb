Imports PrivoNix.Data.Relaties
Imports PrivoNix.Relaties

''' <summary>HubSpot: a ticket reply's rules, settled before anything is sent.</summary>
Public Class Part004HubspotTests

    <Fact>
    Public Async Function TicketantwoordZonderOntvangerInAanOfMetLegeTekstWordtNietVerstuurd() As Task
        ' Each call below fails a check, and the check's message is returned as the result.
        Dim hubspot As New HubspotKoppeling(Function() "token")
        Dim detail As New HubspotTicketDetail With {.DraadId = "1", .KanaalId = "1002", .KanaalAccountId = "7"}
        ' A single blank entry in To counts as no recipient, even though Cc holds an address.
        Assert.Equal("Kies minstens één ontvanger in 'Aan'.",
                     Await hubspot.AntwoordAsync(detail, "12", {" "}, {"cc@klant.test"}, "RE: lek", "Tekst"))
        Assert.Equal("Het antwoord is leeg.",
                     Await hubspot.AntwoordAsync(detail, "12", {"jan@klant.test"}, {}, "RE: lek", "  "))
        ' An empty detail, with no DraadId, KanaalId or KanaalAccountId, is refused even though
        ' the recipients and the text are valid.
        Assert.StartsWith("Dit ticket hangt niet aan een draad",
                          Await hubspot.AntwoordAsync(New HubspotTicketDetail(), "12", {"jan@klant.test"}, {}, "RE: lek", "Tekst"))
    End Function

End Class
