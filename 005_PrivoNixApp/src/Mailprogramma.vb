Imports System.IO
Imports System.Net
Imports System.Net.Mail
Imports System.Text.RegularExpressions
Imports PrivoNix.Afdrukken

''' <summary>
''' Opent een mailvenster van het gebruikte mailprogramma, met onderwerp,
''' geadresseerden en bijlage al ingevuld. Windows zelf kent slechts een
''' "standaard mailprogramma", via de shell; met de klassieke Outlook gaat het
''' via COM.
''' </summary>
Public Module Mailprogramma

    ''' <summary>De lopende of afgeronde opstart van Outlook.</summary>
    Private _start As Task(Of Boolean)

    ''' <summary>De Outlook-sessie die we vasthouden, zolang ze draait - zie WachtOpOutlook.</summary>
    Private _vasthouden As Object

    ''' <summary>Hoelang (in seconden) we mogen wachten op het opstarten van Outlook.</summary>
    Private Const MaxWachten As Integer = 120

    Private ReadOnly Slot As New Object

    ''' <summary>
    ''' True als er een klassieke Outlook-desktop-app (Outlook.Application)
    ''' op deze pc staat; alleen daarmee gaan we een concept via COM aanmaken
    ''' en verzenden.
    ''' </summary>
    Public Function KanDirectVersturen() As Boolean
        Return Type.GetTypeFromProgID("Outlook.Application") IsNot Nothing
    End Function

    ''' <summary>
    ''' True als er een Outlook-proces draait.
    ''' </summary>
    Private Function OutlookDraait() As Boolean
        Return Process.GetProcessesByName("OUTLOOK").Length > 0
    End Function

    ''' <summary>
    ''' Begint al alvast met het opstarten van de klassieke Outlook, op de
    ''' achtergrond terwijl het programma verder werkt, zodat dat niet hoeft te
    ''' gebeuren op het ogenblik dat er een e-mail wordt aangemaakt.
    ''' </summary>
    Public Sub Voorbereiden()

        If Not KanDirectVersturen() Then
            Exit Sub
        End If

        SyncLock Slot

            ' A start still running, or one that succeeded while Outlook still runs, is reused.
            ' Result is read only once IsCompleted is true, so this never blocks. A failed start,
            ' or one whose Outlook has since quit, gets a fresh attempt.
            If _start IsNot Nothing AndAlso (Not _start.IsCompleted OrElse (_start.Result AndAlso OutlookDraait())) Then
                Exit Sub
            End If

            ' Assigned inside the lock so two callers never start two retry loops at once.
            _start = Task.Run(Function() WachtOpOutlook())
        End SyncLock

    End Sub

    ''' <summary>
    ''' Start Outlook los van het programma en op de achtergrond, tot
    ''' <see cref="MaxWachten"/> seconden, en breekt nadien stilletjes af.
    ''' </summary>
    ''' <returns>True als Outlook ondertussen op punt staat.</returns>
    Private Function WachtOpOutlook() As Boolean
        ' Via Type.GetTypeFromProgID gaan: staat Outlook niet op de pc, dan
        ' moeten we niet crashen.

        Dim soort = Type.GetTypeFromProgID("Outlook.Application")
        If soort Is Nothing Then
            Return False
        End If

        ' With a 2-second pause between attempts, this allows roughly 60 attempts within 120
        ' seconds.
        Dim uiterlijk = DateTime.Now.AddSeconds(MaxWachten)

        Do
            Try
                ' We houden de Outlook-sessie vast (zie _vasthouden) zolang
                ' ze draait.
                _vasthouden = Activator.CreateInstance(soort)
                Return True
            Catch
                ' Any failure counts as "not ready yet"; only the deadline ends the loop.
                Threading.Thread.Sleep(2000)
            End Try
        Loop While DateTime.Now < uiterlijk

        Return False
    End Function

    ''' <summary>
    ''' True als de nieuwe Outlook gebruikt wordt: het olk-proces draait, of
    ''' olk.exe staat in de WindowsApps-map van de gebruiker en er is geen
    ''' klassieke Outlook.
    ''' </summary>
    Public Function NieuweOutlookAan() As Boolean
        If Not OperatingSystem.IsWindows() Then
            Return False
        End If

        If Process.GetProcessesByName("olk").Length > 0 Then
            Return True
        End If

        ' The WindowsApps file alone counts only when no classic Outlook is registered.
        Return File.Exists(IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
            "Microsoft", "WindowsApps", "olk.exe")) AndAlso Not KanDirectVersturen()
    End Function

    ''' <summary>
    ''' Start of hergebruikt de klassieke Outlook (COM). Is Outlook nog niet
    ''' klaar, dan wachten we tot het opgestart is en proberen we opnieuw.
    ''' </summary>
    Private Function Outlook(soort As Type) As Object
        Try
            Return Activator.CreateInstance(soort)
        Catch ex As Runtime.InteropServices.COMException When ex.HResult = &H80080005 OrElse
            ex.HResult = &H800401F0
            ' CO_E_SERVER_EXEC_FAILURE / CO_E_NOTINITIALIZED: Outlook is nog niet
            ' klaar; wachten tot het opgestart is en opnieuw proberen.
            If Not KlaarAsync().GetAwaiter().GetResult() Then
                Throw New InvalidOperationException(
                    VtF($"Outlook (klassiek) startte niet binnen {MaxWachten} seconden."), ex)
            End If

            Return Activator.CreateInstance(soort)
        End Try
    End Function

    ''' <summary>
    ''' Bouwt het conceptbericht via COM en verstuurt het meteen, zonder
    ''' venster te tonen.
    ''' </summary>
    Public Sub Verstuur(m As MailBericht, bijlagen As IEnumerable(Of String))

        Dim soort = Type.GetTypeFromProgID("Outlook.Application")
        If soort Is Nothing Then
            Throw New InvalidOperationException(Vt("Meteen versturen kan enkel met Outlook op deze pc."))
        End If

        Dim ol = Outlook(soort)
        Dim mail = ol.CreateItem(0)
        ZetAfzender(ol, mail, m.Afzender)
        ' Reading GetInspector before HTMLBody is set lets Outlook put the default signature into
        ' the body, and the assignment below keeps that body after the new text.
        Dim inspector = mail.GetInspector

        mail.To = m.Aan
        mail.CC = m.Cc
        mail.BCC = m.Bcc
        mail.Subject = m.Onderwerp
        mail.HTMLBody = $"<div style=""font-family:Calibri,Arial,sans-serif;font-size:11pt"">{m.Html}</div><br>" & CStr(mail.HTMLBody)

        For Each bijlage In bijlagen
            If File.Exists(bijlage) Then
                mail.Attachments.Add(bijlage)
            End If
        Next

        Try
            ' A failed activation is ignored; the message is sent regardless.
            inspector.Activate()
        Catch
        End Try
        mail.Send()
    End Sub

    ''' <summary>
    ''' Het adres als het een goed gevormd e-mailadres is, leeg anders.
    ''' </summary>
    Private Function GeldigAdres(adres As String) As String
        Dim adr = If(adres, "").Trim
        Dim resultaat As MailAddress = Nothing

        If adr = "" OrElse
           Not MailAddress.TryCreate(adr, resultaat) OrElse
           Not resultaat.Address = adr Then
            Return ""
        End If

        Return adr
    End Function

    ''' <summary>
    ''' Stelt de afzender in: het Outlook-account met dat adres, en anders
    ''' stilletjes "namens" dat adres.
    ''' </summary>
    Private Sub ZetAfzender(ol As Object, mail As Object, afzender As String)
        Dim adr = GeldigAdres(afzender)
        If adr = "" Then
            Exit Sub
        End If

        Try
            For Each a In ol.Session.Accounts
                If String.Equals(CStr(a.SmtpAddress), adr, StringComparison.OrdinalIgnoreCase) Then
                    ' SendUsingAccount takes an account object, so it is set with a by-reference
                    ' put.
                    mail.GetType().InvokeMember("SendUsingAccount",
                        Reflection.BindingFlags.PutRefDispProperty, Nothing, mail, {a})
                    Exit Sub
                End If
            Next
        Catch
        End Try

        ' Reached when no account matches or the accounts cannot be read. Errors are ignored so
        ' the message still goes out.
        Try
            mail.SentOnBehalfOfName = adr
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Bouwt of start het bericht in het gebruikte mailprogramma en geeft,
    ''' voor de melding, de naam daarvan terug. Zonder klassieke Outlook wordt
    ''' een niet-verzonden .eml aangemaakt en met het standaard mailprogramma
    ''' geopend.
    ''' </summary>
    Public Function Open(m As MailBericht, bijlagen As IEnumerable(Of String)) As String

        Dim html = $"<div style=""font-family:Calibri,Arial,sans-serif;font-size:11pt"">{m.Html}</div><br>"

        ' Checked before the Try, so the returned name can also mention the new Outlook on the
        ' .eml path.
        Dim modernOutlook = NieuweOutlookAan()
        Dim getoond As Boolean = False

        Try
            Dim soort = Type.GetTypeFromProgID("Outlook.Application")

            ' With the new Outlook in use, COM is skipped even when the classic one is registered.
            ' A COM error before the draft is shown falls through to the .eml path.
            If soort IsNot Nothing AndAlso Not modernOutlook Then
                Dim ol = Outlook(soort)
                Dim mail = ol.CreateItem(0)

                mail.To = m.Aan
                mail.CC = m.Cc
                mail.BCC = m.Bcc
                mail.Subject = m.Onderwerp
                ZetAfzender(ol, mail, m.Afzender)
                ' Openen vóór het vullen van Body
                mail.Display()
                getoond = True
                mail.HTMLBody = html & CStr(mail.HTMLBody)
                For Each bijlage In bijlagen
                    If File.Exists(bijlage) Then
                        mail.Attachments.Add(bijlage)
                    End If
                Next
                Return "Outlook"
            End If
        Catch When Not getoond
            ' Val terug op het .eml-mechanisme.
        End Try

        ' Andere mailprogramma's voegen zelf geen handtekening toe.
        If Not String.IsNullOrWhiteSpace(Instellingen.Huidig.Handtekening) Then
            html &= $"<div style=""font-family:Calibri,Arial,sans-serif;font-size:11pt"">{Instellingen.Huidig.Handtekening}</div>"
        End If

        ' A fresh folder per message, so the *.eml search below finds only this message's file.
        Dim map = IO.Path.Combine(IO.Path.GetTempPath(), "PrivoNix", "mail-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(map)

        ' --- Conceptbericht via SMTP naar een lokale .eml
        Using mail As New MailMessage()
            ' Send needs a From address; that line is removed from the written file further down.
            mail.From = New MailAddress("concept@privonix.local")
            For Each a In Adressen(m.Aan)
                mail.[To].Add(a)
            Next
            For Each a In Adressen(m.Cc)
                mail.CC.Add(a)
            Next
            For Each a In Adressen(m.Bcc)
                mail.Bcc.Add(a)
            Next
            mail.Subject = m.Onderwerp
            Dim inline As New List(Of LinkedResource)
            html = System.Text.RegularExpressions.Regex.Replace(html,
                "src=""data:(image/(?:png|jpeg|gif));base64,([A-Za-z0-9+/=\s]+)""",
                Function(mt)
                    ' Ids are numbered in match order: the first image becomes logo1@privonix, the
                    ' second logo2@privonix.
                    Dim cid = $"logo{inline.Count + 1}@privonix"
                    inline.Add(New LinkedResource(New IO.MemoryStream(
                        Convert.FromBase64String(mt.Groups(2).Value)), mt.Groups(1).Value) With {
                        .ContentId = cid})
                    Return $"src=""cid:{cid}"""
                End Function)
            ' Only when images were found does the body go into an alternate view with linked
            ' resources.
            If inline.Count > 0 Then
                ' Ingesloten afbeeldingen blijven inline in een alternatieve weergave.
                Dim beeld = AlternateView.CreateAlternateViewFromString(html, Text.Encoding.UTF8, "text/html")
                For Each logo In inline
                    beeld.LinkedResources.Add(logo)
                Next
                mail.AlternateViews.Add(beeld)
            Else
                mail.Body = html
                mail.IsBodyHtml = True
            End If
            ' Het mailprogramma opent het bericht als concept.
            mail.Headers.Add("X-Unsent", "1")

            For Each bijlage In bijlagen
                If File.Exists(bijlage) Then
                    mail.Attachments.Add(New Attachment(bijlage))
                End If
            Next

            ' The message is written as an .eml file into map instead of going over the network.
            Using smtp As New SmtpClient() With {
                .DeliveryMethod = SmtpDeliveryMethod.SpecifiedPickupDirectory,
                .PickupDirectoryLocation = map
            }
                smtp.Send(mail)
            End Using
        End Using

        ' --- De afzender- en transportkoppen vervangen door de eigen afzender
        '     en het bestand naar het onderwerp noemen.
        Dim eml = Directory.GetFiles(map, "*.eml").First
        ' Removes the From line and the sender and receiver headers that carry the address set
        ' above. The receivers include the Bcc addresses, which are written as a Bcc header.
        Dim regels = File.ReadAllLines(eml).Where(
            Function(r) Not r.StartsWith("From: ", StringComparison.OrdinalIgnoreCase) AndAlso
                 Not r.StartsWith("X-Sender: ", StringComparison.OrdinalIgnoreCase) AndAlso
                 Not r.StartsWith("X-Receiver: ", StringComparison.OrdinalIgnoreCase))
        Dim adr = GeldigAdres(m.Afzender)
        If adr <> "" Then
            ' Without a valid sender the file has no From header at all.
            regels = {"From: " & adr}.Concat(regels)
        End If
        If Adressen(m.Bcc).Any Then regels = {"Bcc: " & String.Join("," & Environment.NewLine & " ", Adressen(m.Bcc))}.Concat(regels)
        Dim pad = IO.Path.Combine(map, Bestandsnaam(m.Onderwerp) & ".eml")
        File.WriteAllLines(pad, regels)
        File.Delete(eml)

        ' --- Openen met het standaard mailprogramma
        Process.Start(New ProcessStartInfo(pad) With {.UseShellExecute = True})
        Return Vt(If(modernOutlook, "de nieuwe Outlook", "standaard mailprogramma"))

    End Function

    ''' <summary>
    ''' Het mime-type en de breedte in pixels van een PNG-, JPEG- of
    ''' GIF-afbeelding; leeg en 0 voor andere formaten.
    ''' </summary>
    Public Function Afbeelding(b As Byte()) As (String, Integer)
        ' Het formaat uit de inhoud lezen, in plaats van een meegeleverd
        ' bestandsformaat te vertrouwen.

        If b Is Nothing OrElse b.Length < 24 Then
            Return ("", 0)
        End If

        ' PNG: de breedte staat in de IHDR-kop, bytes 16 tot 19.
        If b(0) = &H89 AndAlso b(1) = &H50 AndAlso b(2) = &H4E AndAlso b(3) = &H47 Then
            ' Big-endian: bytes 00 00 01 F4 give 500.
            Return ("image/png", CInt(b(16)) << 24 Or CInt(b(17)) << 16 Or CInt(b(18)) << 8 Or b(19))
        End If

        ' GIF: de breedte twee bytes lang, little-endian
        If b(0) = &H47 AndAlso b(1) = &H49 AndAlso b(2) = &H46 Then
            ' Bytes 2C 01 give 300.
            Return ("image/gif", b(6) Or (CInt(b(7)) << 8))
        End If

        ' JPEG: de segmenten aflopen tot aan het SOF-segment met de afmetingen.
        If b(0) = &HFF AndAlso b(1) = &HD8 Then
            Dim i = 2
            ' Keeps every byte up to i + 8 within the array.
            While i + 9 < b.Length
                If b(i) <> &HFF Then
                    i += 1
                    Continue While
                End If
                ' The segment layout is marker, two length bytes, precision, two height bytes and
                ' two width bytes, so the width sits at i + 7 and i + 8.
                Dim merker = b(i + 1)
                Dim lengte = (CInt(b(i + 2)) << 8) Or b(i + 3)
                ' SOF-merkers (&HC0-&HCF) behalve DHT, JPG en DAC (&HC4, &HC8, &HCC)
                If merker >= &HC0 AndAlso merker <= &HCF AndAlso merker <> &HC4 AndAlso merker <> &HC8 AndAlso merker <> &HCC Then
                    Return ("image/jpeg", (CInt(b(i + 7)) << 8) Or b(i + 8))
                End If
                ' The length counts its own two bytes, so with i = 2 and length 16 the next marker
                ' is at 20.
                i += 2 + lengte
            End While
            ' A JPEG without a size segment still reports its type, with width 0.
            Return ("image/jpeg", 0)
        End If

        Return ("", 0)
    End Function

    ''' <summary>
    ''' De adressen uit een lijst gescheiden door ; of , - enkel wat een @ bevat.
    ''' </summary>
    Private Function Adressen(lijst As String) As IEnumerable(Of String)
        ' Entries made of spaces only are dropped by the @ test.
        Return (If(lijst, "").Split({";"c, ","c}, StringSplitOptions.RemoveEmptyEntries)).
            Select(Function(a) a.Trim()).
            Where(Function(a) a.Contains("@"c))
    End Function

    ''' <summary>
    ''' Een geldige bestandsnaam uit het onderwerp, "mail" als er niets overblijft.
    ''' </summary>
    Private Function Bestandsnaam(naam As String) As String
        Dim ongeldig = IO.Path.GetInvalidFileNameChars()
        ' A null subject gives "mail". Characters not allowed in file names become "_": on
        ' Windows, "a/b?" gives "a_b_".
        Dim schoon = New String((If(naam, "mail")).Select(
            Function(c) If(ongeldig.Contains(c), "_"c, c)).ToArray()).Trim()
        ' A subject of only spaces also ends up as "mail".
        Return If(schoon <> "", schoon, "mail")
    End Function

    ''' <summary>
    ''' Zet platte tekst om naar HTML in het lettertype van de mail.
    ''' </summary>
    Public Function NaarHtml(tekst As String) As String
        ' CRLF is reduced to LF first, so a Windows line end yields one <br>, not two. Encoding
        ' happens before the tags are added, so they are not escaped.
        Dim html = WebUtility.HtmlEncode(If(tekst, "")) _
            .Replace(vbCrLf, vbLf).Replace(vbLf, "<br>")
        Return $"<div style=""font-family:Calibri,Arial,sans-serif;font-size:11pt"">{html}</div><br>"
    End Function

    ''' <summary>
    ''' Maakt Outlook klaar voor een bericht. Met de nieuwe Outlook hoeft er
    ''' voor openen niets te gebeuren.
    ''' </summary>
    Public Async Function KlaarVoorAsync(versturen As Boolean) As Task(Of Boolean)
        ' Only opening with the new Outlook skips the wait; sending always needs the classic one.
        If Not versturen AndAlso NieuweOutlookAan() Then
            Return True
        End If

        Return Await KlaarAsync()
    End Function

    ''' <summary>
    ''' Start de klassieke Outlook indien nodig en wacht tot ze klaar is.
    ''' </summary>
    Public Async Function KlaarAsync() As Task(Of Boolean)
        If Not KanDirectVersturen() Then
            Return False
        End If

        ' Starts a new attempt if none is running or the last one failed, then awaits whichever
        ' attempt is current.
        Voorbereiden()

        Dim bezig As Task(Of Boolean)
        SyncLock Slot
            bezig = _start
        End SyncLock

        Return Await bezig
    End Function

End Module
