' Connects the app to a locally installed classic Outlook through late-bound COM. It finds the
' mail the user has open or selected, reads a whole conversation, sends replies, and saves mails
' or attachments dragged out of Outlook to disk. Each public entry point creates its own Outlook
' object via Outlook(), and Lees turns every mail item into a Relaties.OutlookMail, using
' EigenAdres to decide whether the mail is outgoing. AlsBericht then maps such a mail to a HubSpot
' message. Separately, links between tickets and mails are kept in a JSON file under the user's
' application data, which Alle reads whole and Koppel rewrites whole.
Imports System.Runtime.InteropServices
Imports System.Text.Json
Imports System.Text.RegularExpressions
Imports PrivoNix.Data.Relaties.MailTekst

Public NotInheritable Class OutlookMails

    ''' <summary>
    ''' MAPI property names in PropertyAccessor form. Lees reads SmtpAdres for each recipient, and
    ''' ZelfAntwoord reads the message id and references of the original and sets In-Reply-To and
    ''' the references on the new message.
    ''' </summary>
    Private Const SmtpAdres As String = "http://schemas.microsoft.com/mapi/proptag/0x39FE001E"
    Private Const InternetMessageId As String = "http://schemas.microsoft.com/mapi/proptag/0x1035001F"
    Private Const InReplyTo As String = "http://schemas.microsoft.com/mapi/proptag/0x1042001F"
    Private Const InternetReferences As String = "http://schemas.microsoft.com/mapi/proptag/0x1039001F"


    ''' <summary>
    ''' The class has only shared members, so the private constructor prevents instances.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Resolves Outlook through its COM ProgID and creates an instance. When the ProgID is not
    ''' registered it throws with the translated message, which MijnAdres turns into an empty
    ''' string. Every call on the returned Object is late-bound.
    ''' </summary>
    Private Shared Function Outlook() As Object
        Dim type = System.Type.GetTypeFromProgID("Outlook.Application")
        If type Is Nothing Then Throw New InvalidOperationException(VertaalFuncties.Vt("Daarvoor is Outlook (klassiek) nodig op deze pc."))
        Return Activator.CreateInstance(type)
    End Function

    ''' Wat in Outlook momenteel geopend of geselecteerd is.
    Public Shared Function Geselecteerd() As Relaties.OutlookMail
        ' An open mail window wins over the explorer selection: the inspector's item is used only
        ' when its Class is 43, the value this code treats as a mail, and otherwise the first
        ' selected item is taken.
        Dim ol = OutlookMails.Outlook()
        Dim item As Object = Nothing
        Try
            Dim inspector = ol.ActiveInspector
            If inspector IsNot Nothing Then item = inspector.CurrentItem
        Catch
        End Try
        If item Is Nothing OrElse item.Class <> 43 Then
            Dim sel = ol.ActiveExplorer?.Selection
            If sel Is Nothing OrElse sel.Count = 0 Then Throw New InvalidOperationException(VertaalFuncties.Vt("Selecteer eerst een mail in Outlook."))
            item = sel.Item(1)
        End If
        If item.Class <> 43 Then Throw New InvalidOperationException(VertaalFuncties.Vt("Wat in Outlook geselecteerd is, is geen mail."))
        ' Unsent items are rejected, so a reply is never based on a draft.
        If Not CBool(item.Sent) Then Throw New InvalidOperationException(VertaalFuncties.Vt("In Outlook is een concept geselecteerd. Selecteer de mail waarop je wil antwoorden."))
        Return Lees(item, OutlookMails.EigenAdres(ol))
    End Function

    Public Shared Function Gesprek(entryId As String) As List(Of Relaties.OutlookMail)
        Dim ol = OutlookMails.Outlook()
        Dim eigen = OutlookMails.EigenAdres(ol)
        ' When Outlook can give the conversation, its table is walked row by row, and each row's
        ' EntryID is opened and kept only if it is a mail. Rows that fail to open are skipped.
        Dim item = ol.Session.GetItemFromID(entryId)
        Dim resultaat As New List(Of Relaties.OutlookMail)
        Dim conversatie As Object = Nothing
        Try : conversatie = item.GetConversation() : Catch : End Try
        ' A failing or empty GetConversation reduces the result to the single item, returned
        ' unsorted.
        If conversatie Is Nothing Then
            resultaat.Add(Lees(item, eigen))
        Else
            Dim tabel = conversatie.GetTable()
            Do While Not tabel.EndOfTable
                Dim rij = tabel.GetNextRow()
                Try
                    Dim bericht = ol.Session.GetItemFromID(CStr(rij("EntryID")))
                    If bericht.Class = 43 Then resultaat.Add(Lees(bericht, eigen))
                Catch
                End Try
            Loop
            ' Duplicates by EntryId keep their first occurrence, and the list is ordered by Tijd,
            ' which Lees sets to the send time for outgoing mails and the receive time for
            ' incoming ones.
            Return resultaat.GroupBy(Function(x) x.EntryId).Select(Function(g) g.First()).OrderBy(Function(x) x.Tijd).ToList()
        End If
        Return resultaat
    End Function


    ''' Antwoord versturen via het antwoordformulier van Outlook.
    Public Shared Function Antwoord(entryId As String, aan As IEnumerable(Of String), cc As IEnumerable(Of String), tekst As String) As Relaties.OutlookMail
        Dim ol = OutlookMails.Outlook()
        Dim item = ol.Session.GetItemFromID(entryId)
        Dim reply As Object
        ' Outlook's own Reply is tried first. If it throws a COMException, ZelfAntwoord builds a
        ' comparable new message instead.
        Try
            reply = item.Reply()
        Catch ex As COMException
            reply = OutlookMails.ZelfAntwoord(ol, item)
        End Try
        ' Recipients is 1-based, so removing index 1 until the count reaches zero clears whatever
        ' Reply prefilled, and only aan and cc are used.
        Do While reply.Recipients.Count > 0
            reply.Recipients.Remove(1)
        Loop
        For Each a In aan
            ' Type 1 puts an address on the To line and type 2 on the CC line, the same values
            ' Lees maps back to Aan and Cc.
            reply.Recipients.Add(a).Type = 1
        Next
        For Each a In cc
            reply.Recipients.Add(a).Type = 2
        Next
        reply.Recipients.ResolveAll()

        Dim form = reply.GetInspector()
        Dim blok = $"<div style=""font-family:Calibri,Arial,sans-serif;font-size:11pt"">{Mailprogramma.NaarHtml(tekst)}</div><br>"
        Dim html = CStr(reply.HTMLBody)
        ' The new text goes right after the opening body tag. For "<html><body lang=nl><p>x" the
        ' code finds "<body", then the next ">", and inserts blok after it, above the quoted
        ' original. Without a body tag, blok is prepended.
        Dim lichaamBegin = html.IndexOf("<body", StringComparison.OrdinalIgnoreCase)
        Dim sluit = If(lichaamBegin < 0, -1, html.IndexOf(">"c, lichaamBegin))
        reply.HTMLBody = If(sluit < 0, blok & html, html.Substring(0, sluit + 1) & blok & html.Substring(sluit + 1))
        Try : form.Activate() : Catch : End Try
        Dim onderwerp = CStr(reply.Subject)
        reply.Send()
        Dim eigen = OutlookMails.EigenAdres(ol)
        ' The returned record is built from the inputs, not re-read from Outlook. It carries the
        ' original's entry id and Date.Now as its time, and each recipient string serves as both
        ' name and address.
        Dim verstuurd As New Relaties.OutlookMail With {
            .EntryId = entryId, .GesprekId = CStr(item.ConversationID), .Onderwerp = onderwerp, .Tekst = tekst,
            .Tijd = Date.Now, .IsUitgaand = True}
        verstuurd.Van = New Relaties.HubspotAdres With {.Naam = ol.Session.CurrentUser.Name, .Email = eigen}
        verstuurd.Aan = aan.Select(Function(adres) New Relaties.HubspotAdres With {.Naam = adres, .Email = adres}).ToList()
        verstuurd.Cc = cc.Select(Function(adres) New Relaties.HubspotAdres With {.Naam = adres, .Email = adres}).ToList()
        Return verstuurd
    End Function

    ''' Nieuw bericht in reactie op item, met onderwerp, In-Reply-To/References en het geciteerde
    ''' origineel; voor als Reply op de mail faalt (E_ACCESSDENIED).
    Private Shared Function ZelfAntwoord(ol As Object, item As Object) As Object
        Dim zelf = ol.CreateItem(0)
        Dim onderwerp = CStr(item.Subject)
        ' Subjects that already start with re, aw or antw followed by a colon (any case, leading
        ' spaces allowed) stay as they are. "Aw: Offerte" is kept, while "Offerte" and "Reactie:
        ' x" both get "RE: " prepended, because the pattern needs only spaces and then a colon
        ' after the prefix.
        zelf.Subject = If(Text.RegularExpressions.Regex.IsMatch(onderwerp, "^\s*(re|aw|antw)\s*:", RegexOptions.IgnoreCase),
                          onderwerp, "RE: " & onderwerp)
        Try
            ' The original's message id becomes In-Reply-To and is appended to its references. For
            ' example, references "<a> <b>" and id "<c>" give "<a> <b> <c>", and no references
            ' give just "<c>". If the id cannot be read or is empty, neither property is set.
            Dim refId = CStr(item.PropertyAccessor.GetProperty(InternetMessageId))
            If refId <> "" Then
                Dim refs = ""
                Try : refs = CStr(item.PropertyAccessor.GetProperty(InternetReferences)) : Catch : End Try
                zelf.PropertyAccessor.SetProperty(InReplyTo, refId)
                zelf.PropertyAccessor.SetProperty(InternetReferences, (refs & " " & refId).Trim())
            End If
        Catch
        End Try

        ' Only the part between the original's body tags is quoted. When either tag is missing or
        ' the tags are out of order, the whole HTML is used.
        Dim inhoud = CStr(item.HTMLBody)
        Dim lb = inhoud.IndexOf("<body", StringComparison.OrdinalIgnoreCase)
        Dim le = If(lb < 0, -1, inhoud.IndexOf(">"c, lb))
        Dim ls = inhoud.LastIndexOf("</body>", StringComparison.OrdinalIgnoreCase)
        Dim lichaam = If(le >= 0 AndAlso ls > le, inhoud.Substring(le + 1, ls - le - 1), inhoud)
        ' Each header field is HTML-encoded separately, the CC line is left out when it is empty,
        ' and the date uses the current culture's names.
        Dim kop = $"<b>Van:</b> {Net.WebUtility.HtmlEncode(CStr(item.SenderName))} &lt;{Net.WebUtility.HtmlEncode(CStr(item.SenderEmailAddress))}&gt;<br>" &
                  $"<b>Verzonden:</b> {CDate(item.SentOn):dddd d MMMM yyyy HH:mm}<br><b>Aan:</b> {Net.WebUtility.HtmlEncode(CStr(item.To))}<br>" &
                  If(CStr(item.CC) <> "", $"<b>CC:</b> {Net.WebUtility.HtmlEncode(CStr(item.CC))}<br>", "") &
                  $"<b>Onderwerp:</b> {Net.WebUtility.HtmlEncode(onderwerp)}"
        Dim zelfForm = zelf.GetInspector()
        ' The header and quote are inserted before "</body>" in the new message's body
        ' (case-sensitive match). If no such tag exists, the body stays unchanged.
        zelf.HTMLBody = CStr(zelf.HTMLBody).Replace("</body>", $"<hr><div style=""font-family:Calibri,Arial,sans-serif;font-size:11pt"">{kop}</div><br>{lichaam}</body>")
        Return zelf
    End Function

    Private Shared Function Lees(item As Object, eigen As String) As Relaties.OutlookMail
        Dim resultaat As New Relaties.OutlookMail With {
            .EntryId = CStr(item.EntryID), .Onderwerp = CStr(item.Subject), .Tekst = CStr(item.Body)}
        ' Conversation id and attachment count are optional: if reading them fails, they keep
        ' their defaults.
        Try : resultaat.GesprekId = CStr(item.ConversationID) : Catch : End Try
        Try : resultaat.Bijlagen = CInt(item.Attachments.Count) : Catch : End Try

        Dim adres = ""
        Try
            ' For an "EX" sender the primary SMTP address comes from the Exchange user. Any
            ' failure there falls back to SenderEmailAddress.
            adres = If(CStr(item.SenderEmailType) = "EX", CStr(item.Sender.GetExchangeUser().PrimarySmtpAddress), CStr(item.SenderEmailAddress))
        Catch
            adres = CStr(item.SenderEmailAddress)
        End Try
        resultaat.Van = New Relaties.HubspotAdres With {.Naam = CStr(item.SenderName), .Email = adres}

        For Each r In item.Recipients
            Dim webAdres = ""
            Try
                ' For each recipient the SMTP property is preferred, with Address as the fallback
                ' when the property cannot be read.
                webAdres = CStr(r.PropertyAccessor.GetProperty(SmtpAdres))
            Catch
                webAdres = CStr(r.Address)
            End Try
            Dim rec = New Relaties.HubspotAdres With {.Naam = CStr(r.Name), .Email = webAdres}
            ' Recipients whose type is neither 1 nor 2 are dropped.
            If CInt(r.Type) = 2 Then
                resultaat.Cc.Add(rec)
            ElseIf CInt(r.Type) = 1 Then
                resultaat.Aan.Add(rec)
            End If
        Next
        ' A mail counts as outgoing when its sender equals eigen, ignoring case (only when eigen
        ' is non-empty), or when InVerzonden returns True.
        resultaat.IsUitgaand = (eigen <> "" AndAlso adres.Equals(eigen, StringComparison.OrdinalIgnoreCase)) OrElse OutlookMails.InVerzonden(item)
        Try
            ' Outgoing mails take SentOn and incoming ones take ReceivedTime. If that property
            ' fails, CreationTime is used.
            resultaat.Tijd = If(resultaat.IsUitgaand, CDate(item.SentOn), CDate(item.ReceivedTime))
        Catch
            resultaat.Tijd = CDate(item.CreationTime)
        End Try
        Return resultaat
    End Function

    Private Shared Function InVerzonden(item As Object) As Boolean
        Try
            Dim map = item.Parent
            ' Compares the entry id of the item's folder with that of default folder 5 in the same
            ' store. Any error yields False.
            Return CStr(map.EntryID) = CStr(map.Store.GetDefaultFolder(5).EntryID)
        Catch
            Return False
        End Try
    End Function

    ''' Het eigen e-mailadres in Outlook, of leeg als dat niet op te vragen is.
    Public Shared Function MijnAdres() As String
        Try
            ' This also catches the exception Outlook() throws when Outlook is absent, so callers
            ' always get a string.
            Return OutlookMails.EigenAdres(OutlookMails.Outlook())
        Catch
            Return ""
        End Try
    End Function

    Private Shared Function EigenAdres(ol As Object) As String
        Try
            ' Prefers the Exchange user's primary SMTP address, otherwise the address entry's own
            ' Address. Any COM error gives an empty string, which Lees treats as an unknown own
            ' address.
            Dim eigen = ol.Session.CurrentUser.AddressEntry
            Dim gebruiker = eigen.GetExchangeUser()
            If gebruiker IsNot Nothing Then Return CStr(gebruiker.PrimarySmtpAddress)
            Return CStr(eigen.Address)
        Catch
            Return ""
        End Try
    End Function

    ''' De CRM-weergave van een mail: de tekst zonder citaat, en de volledige tekst alleen als die verschilt.
    Public Shared Function AlsBericht(m As Relaties.OutlookMail) As Relaties.HubspotBericht
        Dim tekst = ZonderCitaat(m.Tekst)
        ' Volledig is left empty when the processed full text equals the text without quote, so an
        ' unquoted mail is not stored twice.
        Dim volledig = Opgekuist(ZonderBanner(m.Tekst))
        Return New Relaties.HubspotBericht With {
            .Soort = If(m.IsUitgaand, "Uitgaand", "Inkomend"), .Tijd = m.Tijd, .Van = m.Van, .Aan = m.Aan, .Cc = m.Cc,
            .Onderwerp = m.Onderwerp, .Tekst = tekst, .Bijlagen = m.Bijlagen,
            .Volledig = If(tekst = volledig, "", volledig)}
    End Function


    ''' <summary>
    ''' For example, on Windows this resolves to the roaming AppData folder, then
    ''' PrivoNix\hubspot-outlook.json.
    ''' </summary>
    Private Shared ReadOnly Bestand As String = System.IO.Path.Combine(
        Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "PrivoNix", "hubspot-outlook.json")

    ''' Lokale koppeling van een HubSpot-ticket aan een Outlook-mail (EntryId) en aan het
    ''' contact en het bedrijf in HubSpot.
    Public Class Koppeling
        ''' <summary>
        ''' The empty-string defaults remain when the JSON lacks a property, because the serializer
        ''' leaves unset properties at their initial values.
        ''' </summary>
        Public Property EntryId As String = ""
        Public Property ContactId As String = ""
        Public Property BedrijfId As String = ""
    End Class

    Private Shared Function Alle() As Dictionary(Of String, Koppeling)
        Try
            ' A missing file gives an empty set of links, keyed by ticket id; an unreadable one gives
            ' Nothing, so Koppel does not overwrite it.
            If IO.File.Exists(Bestand) Then Return JsonSerializer.Deserialize(Of Dictionary(Of String, Koppeling))(IO.File.ReadAllText(Bestand))
        Catch
            Return Nothing
        End Try
        Return New Dictionary(Of String, Koppeling)
    End Function

    Public Shared Function KoppelingVan(ticketId As String) As Koppeling
        Dim k As Koppeling = Nothing
        ' An unreadable file is treated like an empty one here, so both a missing link and a
        ' broken file return Nothing.
        If Not If(Alle(), New Dictionary(Of String, Koppeling)).TryGetValue(ticketId, k) Then Return Nothing
        Return k
    End Function

    Public Shared Sub Koppel(ticketId As String, k As Koppeling)
        ' This is a read-modify-write of the whole file: an existing link for the same ticket is
        ' replaced. When Alle returned Nothing, the sub exits and the unreadable file stays
        ' untouched.
        Dim alles = Alle()
        If alles Is Nothing Then Exit Sub
        alles(ticketId) = k
        ' The folder is created first because WriteAllText does not create directories.
        IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(Bestand))
        IO.File.WriteAllText(Bestand, JsonSerializer.Serialize(alles))
    End Sub

    ''' Bewaart wat uit Outlook gesleept werd als bestanden in map: een naam op .msg wordt de
    ''' volgende geselecteerde mail als geheel, elke andere naam de bijlage met die bestandsnaam.
    Public Shared Function SleepBewaren(namen As List(Of String), map As String, vrijeNaam As Func(Of String, String)) As List(Of String)
        Dim ol = OutlookMails.Outlook()
        Dim mails As New List(Of Object)
        ' The candidates are the explorer selection in order, then the open inspector's item. The
        ' same mail can appear twice when it is both selected and open.
        Try
            Dim sel = ol.ActiveExplorer?.Selection
            If sel IsNot Nothing Then
                For i = 1 To CInt(sel.Count)
                    mails.Add(sel.Item(i))
                Next
            End If
        Catch
        End Try
        Try
            Dim inspector = ol.ActiveInspector
            If inspector IsNot Nothing Then mails.Add(inspector.CurrentItem)
        Catch
        End Try
        Dim opgeslagen As New List(Of String)
        Dim msgs = mails.Where(Function(x) CInt(x.Class) = 43).ToList()
        Dim volgendeMsg = 0
        For Each naam In namen
            ' .msg names are paired with mails by position: the first such name saves the first
            ' mail, the second saves the second, and surplus names are skipped.
            If naam.EndsWith(".msg", StringComparison.OrdinalIgnoreCase) Then
                If volgendeMsg < msgs.Count Then
                    ' vrijeNaam receives the intended path and returns the path actually written,
                    ' which is what gets returned.
                    Dim locatie = vrijeNaam(IO.Path.Combine(map, Veilig(naam)))
                    msgs(volgendeMsg).SaveAs(locatie, 3)
                    volgendeMsg += 1
                    opgeslagen.Add(locatie)
                End If
            Else
                ' Any other name saves the first attachment, searching candidates in order, whose
                ' file name matches ignoring case. Names without a match are skipped, so the
                ' result can be shorter than namen.
                Dim gevonden = False
                For Each mail In mails
                    Dim bijlagen = Nothing
                    Try : bijlagen = mail.Attachments : Catch : End Try
                    If bijlagen Is Nothing Then Continue For
                    For nr = 1 To CInt(bijlagen.Count)
                        Dim a = bijlagen.Item(nr)
                        If String.Equals(CStr(a.FileName), naam, StringComparison.OrdinalIgnoreCase) Then
                            Dim locatie = vrijeNaam(IO.Path.Combine(map, Veilig(naam)))
                            a.SaveAsFile(locatie)
                            opgeslagen.Add(locatie)
                            gevonden = True
                            Exit For
                        End If
                    Next
                    If gevonden Then Exit For
                Next
            End If
        Next
        Return opgeslagen
    End Function

    Private Shared Function Veilig(naam As String) As String
        Dim ongeldig = System.IO.Path.GetInvalidFileNameChars()
        ' Each character invalid in a file name on this platform becomes an underscore, then the
        ' result is trimmed. On Windows, "Offerte: mei.msg" becomes "Offerte_ mei.msg", and a name
        ' that ends up empty becomes "mail.msg".
        Dim t = New String(naam.Select(Function(c) If(ongeldig.Contains(c), "_"c, c)).ToArray()).Trim()
        Return If(t = "", "mail.msg", t)
    End Function

End Class
