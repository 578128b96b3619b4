Imports System.Net
Imports System.Net.Http
Imports System.Text.Json
Imports System.Text.RegularExpressions
Imports PrivoNix.Relaties

Namespace Relaties

Partial Public Class HubspotKoppeling
  Implements IHubspot

  ''' <summary>Eigen fout met een melding voor de gebruiker.</summary>
  Private Class HubspotFout : Inherits Exception
    Public Sub New(boodschap As String)
      MyBase.New(boodschap)
    End Sub
  End Class

  ''' <summary>
  ''' Haalt de deals op van het HubSpot-bedrijf dat bij de relatie hoort. Open deals komen eerst (vroegste
  ''' sluitdatum eerst), daarna de gesloten deals (laatste sluitdatum eerst).
  ''' </summary>
  Public Async Function DealsAsync(relatieId As Integer, btw As String) As Task(Of HubspotDeals) _
      Implements IHubspot.DealsAsync
    Dim resultaat As New HubspotDeals
    ' Without a token no request is made.
    If String.IsNullOrWhiteSpace(_token.Invoke) Then
      resultaat.Melding = "Er is nog geen HubSpot-token ingevuld (Instellingen)."
      Return resultaat
    End If
    Try
      Dim bedrijf = Await KlantBedrijfAsync(relatieId, btw)
      ' An empty id means not found. Item4 shows whether the VAT number was also searched.
      If bedrijf.Item1 = "" Then
        resultaat.Melding = "Deze klant staat niet in HubSpot (gezocht op relatienummer" & If(bedrijf.Item4, " en btw-nummer", "") & ")."
        Return resultaat
      End If
      resultaat.BedrijfId = bedrijf.Item1
      resultaat.BedrijfNaam = bedrijf.Item2
      resultaat.GevondenOp = bedrijf.Item3
      Dim portaal = Await PortalAsync
      If portaal <> "" Then resultaat.BedrijfUrl = $"https://app.hubspot.com/contacts/{portaal}/record/0-2/{bedrijf.Item1}"

      Dim dealIds As New List(Of String)
      Dim volgende As String = Nothing
      Do
        Dim pad = $"crm/v4/objects/companies/{bedrijf.Item1}/associations/deals?limit=500" & If(volgende Is Nothing, "", $"&after={volgende}")
        Using antwoord = Await VraagAsync(HttpMethod.Get, pad, Nothing)
          For Each item In antwoord.RootElement.GetProperty("results").EnumerateArray
            dealIds.Add(item.GetProperty("toObjectId").ToString)
          Next
          volgende = Nogmeer(antwoord.RootElement)
        End Using
      Loop Until volgende Is Nothing OrElse dealIds.Count >= 2000
      If dealIds.Count = 0 Then Return resultaat

      Dim fasen = Await DealFasenAsync()
      Dim eigenaars = Await EigenaarsAsync()
      ' Each id is read once, at most 100 ids per batch request.
      For Each batch In dealIds.Distinct.Chunk(100)
        Dim body = JsonSerializer.Serialize(New With {
          .properties = DealVelden,
          .inputs = batch.Select(Function(i) New With {.id = i}).ToArray
        })
        Using antwoord = Await VraagAsync(HttpMethod.Post, "crm/v3/objects/deals/batch/read", body)
          For Each r In antwoord.RootElement.GetProperty("results").EnumerateArray
            resultaat.Deals.Add(DealUit(r, fasen, eigenaars, portaal))
          Next
        End Using
      Next
      ' Open deals without a close date sort last (MaxValue). Closed deals without one also sort
      ' last (MinValue, descending). Example: open 1 Mar, 10 Feb, none gives 10 Feb, 1 Mar, none.
      ' Closed 5 Jan, 20 Jan follow as 20 Jan, 5 Jan.
      resultaat.Deals = resultaat.Deals _
        .Where(Function(d) Not d.IsGesloten).OrderBy(Function(d) If(d.Sluitdatum, Date.MaxValue)) _
        .Concat(resultaat.Deals.Where(Function(d) d.IsGesloten).OrderByDescending(Function(d) If(d.Sluitdatum, Date.MinValue))).ToList
    Catch ex As HubspotFout
      resultaat.Melding = ex.Message
    Catch ex As HttpRequestException
      resultaat.Melding = "HubSpot is niet bereikbaar: " & ex.Message
    Catch ex As TaskCanceledException
      resultaat.Melding = "HubSpot antwoordt niet (time-out)."
    End Try
    Return resultaat
  End Function

  ''' <summary>Vult het antwoordvoorstel (Aan, Cc en onderwerp) uit de berichten van het ticket.</summary>
  Private Shared Sub VulAntwoordVoorstel(d As HubspotTicketDetail)
    ' Berichten waarvan de richting niet vaststaat (typisch "Notitie") tellen niet mee.
    Dim berichten = d.Berichten.Where(Function(b) b.Soort = "Inkomend" OrElse b.Soort = "Uitgaand").ToList
    ' Een deelnemer die al in het ticket staat, wordt niet nog eens toegevoegd.
    Dim inTicket = Function(a As HubspotAdres) d.AllenAan.Any(Function(t) t.Email.Equals(a.Email, StringComparison.OrdinalIgnoreCase)) OrElse
                             d.AllenCc.Any(Function(t) t.Email.Equals(a.Email, StringComparison.OrdinalIgnoreCase))
    Dim inkomend = berichten.FirstOrDefault(Function(b) b.Soort = "Inkomend")
    ' Stops duplicates within this pass, ignoring case. inTicket covers participants already
    ' present.
    Dim aangeschreven As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
    If inkomend IsNot Nothing Then
      ' The sender of the first incoming message becomes To. Its To and Cc recipients become Cc.
      If Not inTicket(inkomend.Van) AndAlso aangeschreven.Add(inkomend.Van.Email) Then d.AllenAan.Add(inkomend.Van)
      For Each contact In inkomend.Aan.Concat(inkomend.Cc)
        If Not inTicket(contact) AndAlso aangeschreven.Add(contact.Email) Then d.AllenCc.Add(contact)
      Next
    ElseIf berichten.Count > 0 Then
      ' Geen inkomend bericht: neem de ontvangers van het eerste bericht over.
      For Each contact In berichten(0).Aan
        If Not inTicket(contact) AndAlso aangeschreven.Add(contact.Email) Then d.AllenAan.Add(contact)
      Next
      For Each contact In berichten(0).Cc
        If Not inTicket(contact) AndAlso aangeschreven.Add(contact.Email) Then d.AllenCc.Add(contact)
      Next
    End If
    Dim onderwerp = berichten.FirstOrDefault(Function(b) b.Onderwerp <> "")?.Onderwerp
    If onderwerp Is Nothing Then onderwerp = d.Ticket.Onderwerp
    ' "RE: " is only prefixed when the subject does not already start with re, aw or antw.
    d.Onderwerp = If(Regex.IsMatch(onderwerp, "^\s*(re|aw|antw)\s*:", RegexOptions.IgnoreCase), onderwerp, "RE: " & onderwerp)
  End Sub

  ''' <summary>Zet vermeldingen (@naam) in de HTML om in HubSpot-tags.</summary>
  Public Shared Function MetVermeldingen(html As String, vermeld As IEnumerable(Of (id As String, naam As String))) As String
    If vermeld Is Nothing Then Return html
    ' Een vermelding zonder id of naam kan nooit tot een tag leiden en zou de vervanging juist
    ' kapotmaken (""-match na HTML-codering); sla die over.
    Dim lijst = vermeld.Where(Function(x) x.id <> "" AndAlso x.naam <> "").Distinct.OrderByDescending(Function(x) x.naam.Length).ToList
    ' Two passes with control-character placeholders: a span built for a longer name contains
    ' "@name" again, so a shorter name replaced directly would match inside it. Longest names go
    ' first, so "@Jan Peters" is tagged before "@Jan" can claim its first part.
    For i = 0 To lijst.Count - 1
      ' Alleen een echte vermelding aanmerken: de "@" telt niet mee wanneer die deel uitmaakt van een
      ' e-mailadres.
      html = Regex.Replace(html, "(?<![\p{L}\p{N}._%+-])@" & Regex.Escape(WebUtility.HtmlEncode(lijst(i).naam)) & "(?![\p{L}\p{N}])", $"{ChrW(1)}{i}{ChrW(2)}")
    Next
    For i = 0 To lijst.Count - 1
      Dim naam = WebUtility.HtmlEncode(lijst(i).naam)
      html = html.Replace($"{ChrW(1)}{i}{ChrW(2)}", $"<span data-mention-id=""{WebUtility.HtmlEncode(lijst(i).id)}"" data-mention-name=""{naam}"" style=""color: #425b76;font-weight: 600;"">@{naam}</span>")
    Next
    Return html
  End Function
End Class

End Namespace
