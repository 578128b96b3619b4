' Gathers HubSpot data for the ticket-creation dialog and company lookups: owner names, the portal
' id, ticket pipelines with their stages, and a company id. Every request in this file goes
' through VraagAsync. Paged owner lists are read by following the cursor from Nogmeer until it is
' Nothing. EigenaarsAsync and PortalAsync store their results in instance fields. KeuzesAsync
' reads _pijplijnen and _eigenaarsVol, so it awaits FasenAsync and EigenaarsAsync first.
Imports System.Globalization
Imports System.Net.Http
Imports System.Text.Json
Imports System.Text.RegularExpressions

Namespace Relaties

Partial Public Class HubspotKoppeling
  Implements PrivoNix.Relaties.IHubspot

  ' ---- Hulpfuncties ----------------------------

  ''' <summary>Map van HubSpot ownerId naar naam (actief + gearchiveerd), met in-memory cache.</summary>
  Private Async Function EigenaarsAsync() As Task(Of Dictionary(Of String, String))
    ' Once set, the map is never fetched again, so it lives as long as this instance; a failed
    ' read is not kept, so the next call tries again.
    If _eigenaars IsNot Nothing Then Return _eigenaars
    Dim namen As New Dictionary(Of String, String)()
    Try
      ' Active owners are read before archived ones, so an archived entry with the same id
      ' overwrites the name. Only active owners go into _eigenaarsVol.
      For Each gearchiveerd In {"false", "true"}
        Dim after As String = Nothing
        Do
          Using doc = Await VraagAsync(HttpMethod.Get, $"crm/v3/owners?limit=500&archived={gearchiveerd}" & If(after Is Nothing, "", "&after=" & after), Nothing)
            For Each o In doc.RootElement.GetProperty("results").EnumerateArray()
              ' Empty parts are dropped before joining, so "Jan" with an empty last name gives
              ' "Jan". If both parts are empty, the email is used.
              Dim naam = String.Join(" ", {Prop(o,"firstName"), Prop(o,"lastName")}.Where(Function(x) x <> "")) : If naam = "" Then naam = Prop(o,"email")
              namen(o.GetProperty("id").ToString()) = naam
              If gearchiveerd = "false" Then
                Dim uid As JsonElement
                ' userId is kept only when it is a JSON number; otherwise "" is stored.
                _eigenaarsVol.Add((o.GetProperty("id").ToString(), naam, If(o.TryGetProperty("userId", uid) AndAlso uid.ValueKind = JsonValueKind.Number, uid.ToString(), ""), Prop(o,"email")))
              End If
            Next
            after = Nogmeer(doc.RootElement)
          End Using
        Loop While after IsNot Nothing
      Next
    Catch
      ' Partial entries are removed so the dialog never shows half a list. The names read so far
      ' are returned but not cached.
      _eigenaarsVol.Clear()
      Return namen
    End Try
    _eigenaars = namen : Return namen
  End Function

  ' ---- Publieke functies ----------------------------------------------------

  ''' <summary>HubSpot-portal-id (voor deeplinks naar records). Gecached; "" bij fout.</summary>
  Private Async Function PortalAsync() As Task(Of String)
    If _portal IsNot Nothing Then Return _portal
    Try
      Using doc = Await VraagAsync(HttpMethod.Get, "account-info/v3/details", Nothing)
        _portal = doc.RootElement.GetProperty("portalId").ToString()
      End Using
    Catch
      ' A failure is cached as "", so unlike the owner map it is not retried.
      _portal = ""
    End Try
    Return _portal
  End Function

  ''' <summary>Keuzeopties voor de aanmaak-dialoog: tickets-pijplijnen+fases en ticket-eigenaars.</summary>
  Public Async Function KeuzesAsync() As Task(Of (pijplijnen As List(Of (id As String, label As String, fases As List(Of (id As String, label As String)))), eigenaars As List(Of (id As String, naam As String, userId As String, email As String)))) Implements PrivoNix.Relaties.IHubspot.KeuzesAsync
    Await FasenAsync()        ' vult _pijplijnen
    ' If the owner read failed, _eigenaarsVol is empty here and the dialog gets no owners.
    Await EigenaarsAsync()    ' vult _eigenaarsVol
    Dim pijplijnen As New List(Of (id As String, label As String, fases As List(Of (id As String, label As String))))
    Using doc = Await VraagAsync(HttpMethod.Get, "crm/v3/pipelines/tickets", Nothing)
      For Each pijplijn In doc.RootElement.GetProperty("results").EnumerateArray()
        Dim id = pijplijn.GetProperty("id").GetString()                                           ' TryGetValue levert Nothing bij een afwezige id.
        Dim lijst As List(Of (fase As String, label As String)) = Nothing
        ' A pipeline missing from _pijplijnen still appears, with an empty stage list.
        pijplijnen.Add((id, pijplijn.GetProperty("label").GetString(), If(_pijplijnen.TryGetValue(id, lijst), lijst, New List(Of (String, String))())))
      Next
    End Using
    ' Owners are sorted by display name.
    Dim eigenaars = _eigenaarsVol.OrderBy(Function(e) e.Item2).ToList()
    Return (pijplijnen, eigenaars)
  End Function

  Public Async Function BedrijfAsync(relatieId As Integer, btw As String) As Task(Of String) Implements PrivoNix.Relaties.IHubspot.BedrijfAsync
    Dim bedrijf = Await ZoekBedrijfAsync("cafcaid", relatieId.ToString(CultureInfo.InvariantCulture))
    ' Whitespace, dots, hyphens and slashes are removed after upper-casing, so " be 0123.456-789 "
    ' becomes "BE0123456789".
    Dim schoon = Regex.Replace(If(btw, "").Trim().ToUpperInvariant(), "[\s\.\-/]", "")
    ' The VAT number is searched only when the relation id found nothing, which shows as an empty
    ' Item1.
    If bedrijf.Item1 = "" AndAlso schoon <> "" Then bedrijf = Await ZoekBedrijfAsync("btw_nummer", schoon)
    Return bedrijf.Item1
  End Function


End Class

End Namespace
