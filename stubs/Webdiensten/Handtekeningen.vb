' Stand-in for the vendor's signing page Tekenen.ashx on the TaltenixMobile server, not that service. The ERP posts
' (with the TaltenixMobile sign-in of Data/klanten.csv) actie=nieuw/status/opgehaald/intrekken; the customer opens
' Tekenen.ashx?t=<token>, sees the PDF, and signs (a drawn PNG) or refuses. Requests are kept in tekenen.json.
Public Class Handtekeningen
    Implements IDienst

    Public ReadOnly Property Prefix As String = "/tekenen/" Implements IDienst.Prefix

    Private Shared ReadOnly Opslag As New Opslag("tekenen")
    Private Const Tijd As String = "yyyy-MM-ddTHH:mm:ss"

    Public Async Function BehandelAsync(ctx As HttpListenerContext, pad As String) As Task Implements IDienst.BehandelAsync
        Dim q = Http.Query(ctx)
        If ctx.Request.HttpMethod = "GET" Then
            Await KlantAsync(ctx, q("t"), q("pdf") = "1")
            Return
        End If
        Dim f = Await Http.LeesFormulierAsync(ctx)
        If f("actie") Is Nothing AndAlso f("t") IsNot Nothing Then
            Await BeslisAsync(ctx, f)
            Return
        End If
        Dim klant = Klanten.Bedrijf(f)
        If klant Is Nothing Then
            Await Http.JsonAsync(ctx, 401, New JsonObject From {{"ok", False}, {"error", "Aanmelding geweigerd (bedrijf, sleutel, login of wachtwoord)."}})
            Return
        End If
        Dim rijen As New JsonArray()
        SyncLock Opslag
            Dim lijst = Opslag.Lijst("aanvragen")
            Dim van = Function(token As String) lijst.FirstOrDefault(Function(a) CStr(a("token")) = token AndAlso CStr(a("bedrijf")) = klant("bedrijf"))
            Select Case f("actie")
                Case "nieuw"
                    Dim pdf As Byte() = Nothing
                    Try
                        pdf = Convert.FromBase64String(If(f("pdf"), ""))
                    Catch ex As FormatException
                    End Try
                    If pdf Is Nothing OrElse pdf.Length < 5 OrElse Encoding.ASCII.GetString(pdf, 0, 5) <> "%PDF-" Then Weiger(ctx, 400, "Geen PDF meegestuurd.") : Return
                    If If(f("document"), "") = "" Then Weiger(ctx, 400, "Geen document.") : Return
                    Dim dagen = Math.Max(1, Math.Min(365, If(Integer.TryParse(f("dagen"), Nothing), CInt(f("dagen")), 30)))
                    Dim a As New JsonObject From {
                        {"token", Convert.ToHexString(Security.Cryptography.RandomNumberGenerator.GetBytes(16)).ToLowerInvariant()},
                        {"hash", Convert.ToHexString(Security.Cryptography.SHA256.HashData(pdf)).ToLowerInvariant()},
                        {"bedrijf", klant("bedrijf")}, {"document", f("document")}, {"titel", f("titel")}, {"afzender", f("bedrijf")},
                        {"klant", f("klant")}, {"email", f("email")}, {"taal", f("taal")}, {"vervalt", Date.Today.AddDays(dagen).ToString("yyyy-MM-dd")},
                        {"status", 0}, {"pdf", Convert.ToBase64String(pdf)}}
                    lijst.Add(a)
                    rijen.Add(New JsonObject From {{"token", CStr(a("token"))}, {"hash", CStr(a("hash"))}})
                Case "status"
                    For Each token In If(f("tokens"), "").Split(","c).Select(Function(t) t.Trim()).Where(Function(t) t <> "")
                        Dim a = van(token)
                        If a Is Nothing Then Continue For
                        Dim rij As New JsonObject From {{"token", token}, {"status", CInt(a("status"))}}
                        For Each veld In {"bekeken", "beslist", "naam", "functie", "opmerking", "ip", "browser", "handtekening"}
                            If a(veld) IsNot Nothing Then rij(veld) = a(veld).DeepClone()
                        Next
                        rijen.Add(rij)
                    Next
                Case "opgehaald", "intrekken"
                    Dim a = van(f("token"))
                    If a Is Nothing Then Weiger(ctx, 404, "Onbekende token.") : Return
                    If f("actie") = "opgehaald" Then a("opgehaald") = Date.Now.ToString(Tijd)
                    If f("actie") = "intrekken" AndAlso CInt(a("status")) = 0 Then
                        a("status") = 3
                        a("beslist") = Date.Now.ToString(Tijd)
                    End If
                    rijen.Add(New JsonObject From {{"token", f("token")}, {"status", CInt(a("status"))}})
                Case Else
                    Weiger(ctx, 400, "Onbekende actie: " & f("actie")) : Return
            End Select
            Opslag.Bewaar()
        End SyncLock
        Await Http.JsonAsync(ctx, 200, New JsonObject From {{"ok", True}, {"rows", rijen}})
    End Function

    Private Shared Sub Weiger(ctx As HttpListenerContext, status As Integer, fout As String)
        Http.JsonAsync(ctx, status, New JsonObject From {{"ok", False}, {"error", fout}}).Wait()
    End Sub

    Private Shared Function Aanvraag(token As String) As JsonNode
        Return Opslag.Lijst("aanvragen").FirstOrDefault(Function(a) CStr(a("token")) = If(token, ""))
    End Function

    ''' <summary>What the customer's link shows: the PDF, or the page to sign or refuse it (the first visit is kept).</summary>
    Private Async Function KlantAsync(ctx As HttpListenerContext, token As String, pdf As Boolean) As Task
        Dim a As JsonNode
        SyncLock Opslag
            a = Aanvraag(token)
            If a IsNot Nothing AndAlso a("bekeken") Is Nothing Then
                a("bekeken") = Date.Now.ToString(Tijd)
                Opslag.Bewaar()
            End If
            a = a?.DeepClone()
        End SyncLock
        If a Is Nothing Then
            Await Http.TekstAsync(ctx, 404, "<html><body><p>Deze link bestaat niet.</p></body></html>", "text/html; charset=utf-8")
        ElseIf pdf Then
            Await Http.SchrijfAsync(ctx, 200, Convert.FromBase64String(CStr(a("pdf"))), "application/pdf")
        Else
            Dim enc = Function(s As String) WebUtility.HtmlEncode(If(s, ""))
            Dim open = CInt(a("status")) = 0 AndAlso Date.Parse(CStr(a("vervalt")), CultureInfo.InvariantCulture) >= Date.Today
            Dim html = $"<!DOCTYPE html><html><head><meta charset=""utf-8""><title>{enc(CStr(a("titel")))}</title></head><body style=""font-family:sans-serif"">" &
                $"<h2>{enc(CStr(a("afzender")))}: {enc(CStr(a("document")))} {enc(CStr(a("titel")))}</h2><p><a href=""?t={token}&amp;pdf=1"">Het document (PDF)</a></p>" &
                If(Not open, "<p>Deze aanvraag is afgesloten.</p>",
                $"<form method=""post""><input type=""hidden"" name=""t"" value=""{token}"">" &
                "<p>Naam <input name=""naam"" required> Functie <input name=""functie""></p><p>Opmerking<br><textarea name=""opmerking""></textarea></p>" &
                "<canvas id=""c"" width=""400"" height=""150"" style=""border:1px solid #888""></canvas><input type=""hidden"" name=""handtekening"" id=""h"">" &
                "<p><button name=""beslissing"" value=""teken"">Tekenen</button> <button name=""beslissing"" value=""weiger"">Weigeren</button></p></form>" &
                "<script>var c=document.getElementById('c'),x=c.getContext('2d'),d=false;c.onmousedown=function(e){d=true;x.beginPath();x.moveTo(e.offsetX,e.offsetY)};" &
                "c.onmousemove=function(e){if(d){x.lineTo(e.offsetX,e.offsetY);x.stroke()}};c.onmouseup=function(){d=false};" &
                "document.forms[0].onsubmit=function(){document.getElementById('h').value=c.toDataURL('image/png').split(',')[1]}</script>") &
                "</body></html>"
            Await Http.TekstAsync(ctx, 200, html, "text/html; charset=utf-8")
        End If
    End Function

    ''' <summary>The customer's decision: signing needs a name and a drawn signature (a PNG).</summary>
    Private Async Function BeslisAsync(ctx As HttpListenerContext, f As Specialized.NameValueCollection) As Task
        Dim teken = f("beslissing") <> "weiger"
        Dim png As Byte() = Nothing
        Try
            png = Convert.FromBase64String(If(f("handtekening"), ""))
        Catch ex As FormatException
        End Try
        Dim fout = ""
        SyncLock Opslag
            Dim a = Aanvraag(f("t"))
            If a Is Nothing OrElse CInt(a("status")) <> 0 OrElse Date.Parse(CStr(a("vervalt")), CultureInfo.InvariantCulture) < Date.Today Then
                fout = "Deze aanvraag is niet meer open."
            ElseIf If(f("naam"), "").Trim() = "" Then
                fout = "Vul je naam in."
            ElseIf teken AndAlso (png Is Nothing OrElse png.Length < 8 OrElse png(1) <> AscW("P"c) OrElse png(2) <> AscW("N"c)) Then
                fout = "Teken eerst in het vak."
            Else
                a("status") = If(teken, 1, 2)
                a("beslist") = Date.Now.ToString(Tijd)
                a("naam") = f("naam").Trim()
                a("functie") = If(f("functie"), "").Trim()
                a("opmerking") = If(f("opmerking"), "").Trim()
                a("ip") = ctx.Request.RemoteEndPoint?.Address.ToString()
                a("browser") = If(ctx.Request.UserAgent, "")
                If teken Then a("handtekening") = Convert.ToBase64String(png)
                Opslag.Bewaar()
            End If
        End SyncLock
        Await Http.TekstAsync(ctx, If(fout = "", 200, 400), $"<html><body><p>{WebUtility.HtmlEncode(If(fout <> "", fout, If(teken, "Getekend. Dank je wel.", "Geweigerd.")))}</p></body></html>", "text/html; charset=utf-8")
    End Function
End Class
