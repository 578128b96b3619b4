' Records mail in HubSpot through the CRM v3 API. It finds or creates a contact by e-mail address,
' creates a ticket in a given pipeline and stage, and logs a mail as an email object linked to
' that ticket. Each method serializes an anonymous object with System.Text.Json, sends it through
' VraagAsync and reads back the new object's id. The ids returned by ContactAsync and
' NieuwTicketAsync feed the associations of the later calls, so a contact is resolved before the
' ticket and the ticket before the mail. A private helper resolves a company id by relation number
' first and by VAT number after that.
Imports PrivoNix.Data.Factuur
Imports PrivoNix.Relaties
Imports System.Globalization
Imports System.Net.Http
Imports System.Net.Http.Json
Imports System.Text
Imports System.Text.Json
Imports System.Text.Json.Nodes
Imports System.Text.Json.Serialization
Imports Dapper
Imports PrivoNix.Info

Imports CrmModule = PrivoNix.Relaties.Crm

Namespace Relaties

Partial Public Class HubspotKoppeling
    Implements IHubspot

    Public Async Function ContactAsync(adres As HubspotAdres, bedrijfId As String) As Task(Of String) Implements IHubspot.ContactAsync
        ' Without an address there is nothing to search on, so an empty id is returned.
        If adres Is Nothing OrElse String.IsNullOrWhiteSpace(adres.Email) Then
            Return ""
        End If
        ' The search body asks for an exact (EQ) match on the trimmed address, returns only the
        ' email property and is limited to one result.
        Dim zoekFilters = System.Text.Json.JsonSerializer.Serialize(New With {
            .filterGroups = {New With {.filters = {New With {.propertyName = "email", .[operator] = "EQ", .value = adres.Email.Trim}}}},
            .properties = {"email"},
            .limit = 1
            })
        Using zoek = Await VraagAsync(HttpMethod.Post, "crm/v3/objects/contacts/search", zoekFilters)
            ' The first hit is returned at once, and an empty results array falls through to
            ' creating the contact.
            For Each contact In zoek.RootElement.GetProperty("results").EnumerateArray
                Return contact.GetProperty("id").GetString
            Next
        End Using
        Dim naam = System.Text.RegularExpressions.Regex.Replace(If(adres.Naam, ""), "\s*[|(<].*$", "").Trim()
        ' A name that is itself an address is no usable first or last name.
        If naam.Contains("@"c) Then naam = ""
        ' Splits into at most two parts, so "Jan de Vries" gives firstname "Jan" and lastname "de
        ' Vries"; an empty name gives no parts and neither property is set.
        Dim delen = naam.Split(" "c, 2, StringSplitOptions.RemoveEmptyEntries)
        Dim contactProperties As New Dictionary(Of String, String) From {{"email", adres.Email.Trim}}
        If delen.Length > 0 Then contactProperties("firstname") = delen(0)
        If delen.Length > 1 Then contactProperties("lastname") = delen(1)
        ' In VB, Nothing = "" is True, so a null bedrijfId also creates the contact without a
        ' company association.
        Dim contactPayload = If(bedrijfId = "",
            JsonSerializer.Serialize(New With {.properties = contactProperties}),
            JsonSerializer.Serialize(New With {.properties = contactProperties, .associations = {Koppeling(bedrijfId, 1)}}))
        Using resp = Await VraagAsync(HttpMethod.Post, "crm/v3/objects/contacts", contactPayload)
            With resp.RootElement
                Return .GetProperty("id").GetString
            End With
        End Using
    End Function

    Public Async Function NieuwTicketAsync(onderwerp As String, pijplijnId As String, faseId As String, eigenaarId As String, contactId As String, bedrijfId As String) As Task(Of String) Implements IHubspot.NieuwTicketAsync
        Dim ticketProperties As New Dictionary(Of String, String) From {{"subject", onderwerp}, {"hs_pipeline", pijplijnId}, {"hs_pipeline_stage", faseId}}
        ' A blank owner is left out, not sent as an empty value.
        If Not String.IsNullOrWhiteSpace(eigenaarId) Then
            ticketProperties("hubspot_owner_id") = eigenaarId
        End If
        Dim ticketAssociaties As New List(Of Object)()
        ' Both checks are also false for Nothing, so missing ids simply add no association.
        If contactId <> "" Then
            ticketAssociaties.Add(Koppeling(contactId, 16))
        End If
        If bedrijfId <> "" Then
            ticketAssociaties.Add(Koppeling(bedrijfId, 26))
        End If
        Dim ticketPayload = JsonSerializer.Serialize(New With {.properties = ticketProperties, .associations = ticketAssociaties})
        Using resp = Await VraagAsync(HttpMethod.Post, "crm/v3/objects/tickets", ticketPayload)
            With resp.RootElement
                Return .GetProperty("id").GetString
            End With
        End Using
    End Function

    Public Async Function MailLoggenAsync(ticketId As String, contactId As String, bedrijfId As String, mail As HubspotBericht) As Task Implements IHubspot.MailLoggenAsync
        ' Applies the same name cleanup as ContactAsync, but always yields firstName and lastName
        ' strings, which are empty when missing.
        Dim naarAdres = Function(a As HubspotAdres)
                            Dim naam = System.Text.RegularExpressions.Regex.Replace(If(a.Naam, ""), "\s*[|(<].*$", "").Trim()
                            Dim delen = If(naam.Contains("@"c), {""}, naam.Split(" "c, 2, StringSplitOptions.RemoveEmptyEntries))
                            Return New With {.email = a.Email,
                                             .firstName = If(delen.Length > 0, delen(0), ""),
                                             .lastName = If(delen.Length > 1, delen(1), "")}
                        End Function
        ' From, to and cc are serialized into one JSON string that is stored in hs_email_headers.
        Dim hubspotTos = JsonSerializer.Serialize(New With {
            .from = naarAdres(mail.Van),
            .[to] = mail.Aan.Select(naarAdres).ToArray,
            .cc = mail.Cc.Select(naarAdres).ToArray
            })
        ' A DateTime of unspecified kind is taken as local time, so 14:30 at +02:00 is stored as
        ' "…T12:30:00.000Z". Only Soort "Inkomend" maps to INCOMING_EMAIL. The full text is
        ' preferred over Tekst whenever it is non-empty.
        Dim emailProperties As New Dictionary(Of String, String) From {
            {"hs_timestamp", New DateTimeOffset(mail.Tijd).ToUniversalTime.ToString("yyyy-MM-ddTHH:mm:ss.fffZ", CultureInfo.InvariantCulture)},
            {"hs_email_direction", If(mail.Soort = "Inkomend", "INCOMING_EMAIL", "EMAIL")},
            {"hs_email_status", "SENT"},
            {"hs_email_subject", mail.Onderwerp},
            {"hs_email_text", If(mail.Volledig <> "", mail.Volledig, mail.Tekst)},
            {"hs_email_html", MailTekst.NaarMailHtml(If(mail.Volledig <> "", mail.Volledig, mail.Tekst))},
            {"hs_email_headers", hubspotTos}
            }
        ' The ticket link is always present, while the contact and company links are optional.
        Dim emailAssociaties As New List(Of Object) From {Koppeling(ticketId, 224)}
        If contactId <> "" Then emailAssociaties.Add(Koppeling(contactId, 198))
        If bedrijfId <> "" Then emailAssociaties.Add(Koppeling(bedrijfId, 186))
        Dim emailPayload = JsonSerializer.Serialize(New With {.properties = emailProperties, .associations = emailAssociaties})
        Using resp = Await VraagAsync(HttpMethod.Post, "crm/v3/objects/emails", emailPayload)
        End Using
    End Function

    ''' <summary>
    ''' Searches cafcaid first, then the VAT number as given, then without its country prefix. Bron
    ''' names the property that matched. In every path the last flag equals schoon &lt;&gt; "".
    ''' </summary>
    Private Async Function ZoekKlantBedrijfAsync(relatieId As Integer, schoon As String) As Task(Of (BedrijfId As String, BedrijfLink As String, Bron As String, BtwNummerNietGevonden As Boolean))
        Dim relatieRes = Await ZoekBedrijfAsync("cafcaid", relatieId.ToString(CultureInfo.InvariantCulture))
        If relatieRes.BedrijfId <> "" Then
            Return (relatieRes.BedrijfId, relatieRes.BedrijfLink, "relatienummer (cafcaid)", schoon <> "")
        End If
        If schoon = "" Then
            Return ("", "", "", False)
        End If
        Dim btwRes = Await ZoekBedrijfAsync("btw_nummer", schoon)
        ' Strips one leading country code, so "BE0123456789" becomes "0123456789". The retry runs
        ' only when a prefix was actually removed and the first VAT search found nothing.
        Dim schoonZonderLandcode = System.Text.RegularExpressions.Regex.Replace(schoon, "^(BE|NL|FR|DE|LU)", "")
        If btwRes.BedrijfId = "" AndAlso schoonZonderLandcode <> schoon Then
            btwRes = Await ZoekBedrijfAsync("btw_nummer", schoonZonderLandcode)
        End If
        If btwRes.BedrijfId <> "" Then
            Return (btwRes.BedrijfId, btwRes.BedrijfLink, "btw-nummer", True)
        End If
        Return ("", "", "", schoon <> "")
    End Function

End Class

End Namespace
