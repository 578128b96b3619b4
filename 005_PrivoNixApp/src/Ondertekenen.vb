' Shows and starts the online signing of an offer. Balk returns one ContentControl whose content a
' self-referencing loader fills: it fetches the signing requests of the document, asks the server
' for news while the first request is still open, and hands that request to Inhoud. Inhoud builds
' a status-coloured bar with buttons, and their actions call the signing services and then run the
' same loader, so the bar redraws in place. LatenTekenenAsync runs the whole send flow: readiness
' check, choice of term and language, mail proposal, PDF, request, link in the mail, review, then
' send or open. That flow withdraws the request again if the mail is cancelled.
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Layout
Imports Avalonia.Media
Imports Avalonia.Threading
Imports PrivoNix.Documenten

''' <summary>
''' Digitaal laten tekenen van een offerte: de aanvraag starten en de toestand
''' van de handtekening bij het document tonen: nog te tekenen (link kopiëren /
''' vernieuwen / intrekken), getekend (getekende PDF openen), niet akkoord,
''' verlopen of ingetrokken.
''' </summary>
Public Module Ondertekenen

    ''' <summary>Een balk met de toestand van de handtekening van dit document
    ''' (verstuurd/getekend/geweigerd/...); ze laadt zichzelf en herlaadt na
    ''' een actie.</summary>
    Public Function Balk(diensten As Diensten, soort As Afdrukken.DocumentSoort, nummer As String, Optional gewijzigd As Action = Nothing) As Control
        ' The returned control stays the same for the caller; each load only swaps its Content, so
        ' a reload after a button click replaces the bar where it stands.
        Dim vak As New ContentControl()
        ' Declared as Nothing first so the lambda can refer to itself and be passed to Inhoud,
        ' whose buttons call it to reload.
        Dim laad As Func(Of Task) = Nothing
        laad = Async Function()
                   Dim lijst As List(Of Documenten.Handtekeningaanvraag)
                   Try
                       lijst = Await diensten.Handtekeningen.VanDocumentAsync(soort, nummer)
                       ' No requests for this document clears the bar, so documents that were
                       ' never sent for signing show nothing.
                       If lijst.Count = 0 Then
                           vak.Content = Nothing
                           Return
                       End If
                       ' Only the first element of the list is shown and refreshed.
                       If lijst(0).Status = Handtekeningstatus.Aangevraagd Then
                           ' A failed refresh is swallowed on purpose, so the list fetched just
                           ' before is still shown.
                           Try
                               ' even vernieuwen: intussen zou de klant het getekend kunnen hebben
                               If Await diensten.Handtekeningen.VernieuwAsync() > 0 Then
                                   lijst = Await diensten.Handtekeningen.VanDocumentAsync(soort, nummer)
                               End If
                           Catch
                           End Try
                       End If
                       ' The loader itself is passed along, so every action in the bar reloads
                       ' this same vak.
                       vak.Content = Inhoud(vak, diensten, lijst(0), laad, gewijzigd)
                   Catch ex As Exception
                       ' Any failure while fetching or building replaces the bar with a muted
                       ' message that includes the exception text.
                       vak.Content = Kaart.CreateTextBlock(VertaalFuncties.Vt("Toestand van de handtekening ophalen lukte niet: ") & ex.Message, "Muted")
                   End Try
               End Function
        ' The load is posted to the UI thread, so Balk returns the empty container at once and the
        ' bar appears when the load finishes; errors are already caught inside laad.
        Dispatcher.UIThread.Post(Async Sub() Await laad())
        Return vak
    End Function

    Private Function Inhoud(vak As Control, diensten As Diensten, aanvraag As Documenten.Handtekeningaanvraag,
                            laad As Func(Of Task), gewijzigd As Action) As Control
        ' Signed is green, declined is red and open is blue; expired, withdrawn and any other
        ' status fall through to grey.
        Dim kleur As String = If(aanvraag.Status = Handtekeningstatus.Getekend, "#4E7A0F",
            If(aanvraag.Status = Handtekeningstatus.Geweigerd, "#C53030",
            If(aanvraag.Status = Handtekeningstatus.Aangevraagd, "#0A72C2", "#9AA3AE")))
        ' Only the left edge gets a border (4 px), so the status colour shows as a stripe beside
        ' the light background.
        Dim balk As New Border With {.BorderBrush = Thema.Borstel(kleur), .BorderThickness = New Thickness(4, 0, 0, 0),
            .Background = Thema.Borstel("#F7F9FB"), .CornerRadius = New CornerRadius(6), .Padding = New Thickness(12, 8), .Margin = New Thickness(0, 0, 0, 8)}
        Dim rij As New WrapPanel() With {.Orientation = Avalonia.Layout.Orientation.Horizontal}
        Dim badge = Kaart.Badge(aanvraag.StatusTekst)
        badge.VerticalAlignment = VerticalAlignment.Center : badge.Margin = New Thickness(0, 0, 10, 0)
        rij.Children.Add(badge)
        Dim tekst As String
        ' Case Else covers every status not listed above, and its text treats it as a withdrawn
        ' link.
        Select Case aanvraag.Status
            Case Handtekeningstatus.Getekend
                ' Optional parts are only added when filled in, e.g. a Functie of "zaakvoerder"
                ' adds " (zaakvoerder)" after the name, and an empty Opmerking adds nothing.
                tekst = VertaalFuncties.VtF($"Getekend door {aanvraag.Naam}") &
                    If(aanvraag.Functie <> "", $" ({aanvraag.Functie})", "") & VertaalFuncties.VtF($" op {aanvraag.Beslist:dd/MM/yyyy HH:mm}.") & If(aanvraag.Opmerking <> "", VertaalFuncties.VtF($" Opmerking: {aanvraag.Opmerking}"), "")
            Case Handtekeningstatus.Geweigerd
                tekst = VertaalFuncties.VtF($"Niet akkoord: {aanvraag.Naam} op {aanvraag.Beslist:dd/MM/yyyy HH:mm}.") & If(aanvraag.Opmerking <> "", VertaalFuncties.VtF($" Reden: {aanvraag.Opmerking}"), "")
            Case Handtekeningstatus.Aangevraagd
                ' Bekeken is nullable; without a value the text says the link was not opened yet.
                tekst = VertaalFuncties.VtF($"Link verstuurd op {aanvraag.Verstuurd:dd/MM/yyyy}") & If(aanvraag.Email <> "", VertaalFuncties.VtF($" naar {aanvraag.Email}"), "") & ", " &
                    If(aanvraag.Bekeken.HasValue, VertaalFuncties.VtF($"geopend op {aanvraag.Bekeken.Value:dd/MM/yyyy HH:mm}"), VertaalFuncties.Vt("nog niet geopend")) &
                    VertaalFuncties.VtF($", geldig tot {aanvraag.Vervalt:dd/MM/yyyy}.")
            Case Handtekeningstatus.Verlopen
                tekst = VertaalFuncties.VtF($"Niet getekend binnen de termijn (tot {aanvraag.Vervalt:dd/MM/yyyy}). Laat opnieuw tekenen voor een nieuwe link.")
            Case Else
                tekst = VertaalFuncties.VtF($"De link van {aanvraag.Verstuurd:dd/MM/yyyy} werd ingetrokken.")
        End Select
        Dim omschrijving = Kaart.CreateTextBlock(tekst, "")
        omschrijving.TextWrapping = TextWrapping.Wrap
        omschrijving.VerticalAlignment = VerticalAlignment.Center
        omschrijving.MaxWidth = 760
        omschrijving.Margin = New Thickness(0, 0, 12, 0)
        rij.Children.Add(omschrijving)
        ' Helper for every action button: it disables the button while the action runs, which
        ' blocks double clicks, and catches the error so it can be shown in a dialog.
        Dim knop = Function(inhoudTekst As String, uitleg As String, actie As Func(Of Task)) As Button
                       Dim b As New Button() With {.Content = inhoudTekst, .Margin = New Thickness(0, 0, 8, 0), .VerticalAlignment = VerticalAlignment.Center}
                       b.Classes.Add("Secondary") : ToolTip.SetTip(b, uitleg)
                       AddHandler b.Click, Async Sub(s, e)
                                               b.IsEnabled = False
                                               Dim fout As String = ""
                                               Try
                                                   Await actie()
                                               Catch ex As Exception
                                                   fout = ex.Message
                                               End Try
                                               ' The button is enabled again before the error
                                               ' dialog opens; an exception with an empty message
                                               ' shows no dialog.
                                               b.IsEnabled = True
                                               If fout <> "" Then Await Dialoog.VraagAsync(vak, "Lukte niet", fout, "Sluiten")
                                           End Sub
                       Return b
                   End Function
        If aanvraag.Status = Handtekeningstatus.Getekend Then
            rij.Children.Add(knop("Getekende offerte",
                "De verstuurde PDF met achteraan een blad met de handtekening, de naam, het tijdstip, het IP-adres en de vingerafdruk van de offerte.",
                Async Function()
                    ' The signed PDF is written to a temp folder named after the request Id, so
                    ' opening it again for the same request overwrites the same file.
                    Dim pdf = Await diensten.Handtekeningen.GetekendePdfAsync(aanvraag.Id)
                    Dim map = IO.Path.Combine(IO.Path.GetTempPath(), "PrivoNix", "getekend-" & CStr(aanvraag.Id))
                    IO.Directory.CreateDirectory(map)
                    Dim pad = IO.Path.Combine(map, $"Offerte {aanvraag.Nummer} getekend.pdf")
                    Await IO.File.WriteAllBytesAsync(pad, pdf)
                    ' UseShellExecute hands the file to the system's default PDF viewer.
                    Process.Start(New ProcessStartInfo(pad) With {.UseShellExecute = True})
                End Function))
        End If
        ' Only decided requests that are not yet marked as handled get this button; after marking,
        ' the reload hides it and gewijzigd tells the caller.
        If (aanvraag.Status = Handtekeningstatus.Getekend OrElse aanvraag.Status = Handtekeningstatus.Geweigerd) AndAlso Not aanvraag.Verwerkt Then
            rij.Children.Add(knop("Verwerkt", "Opgevolgd (goedgekeurd, omgezet of afgesloten): niet meer bij Mijn werk.",
                Async Function()
                    Await diensten.Handtekeningen.AlsVerwerktAsync(aanvraag.Id)
                    Await laad()
                    If gewijzigd Is Nothing = False Then gewijzigd()
                End Function))
        End If
        If aanvraag.Status = Handtekeningstatus.Aangevraagd Then
            rij.Children.Add(knop("Link kopiëren", "De link naar de pagina waar de klant tekent (bv. om ze zelf door te sturen).",
                Async Function()
                    ' The clipboard comes from the window holding vak; without a window or
                    ' clipboard, nothing is copied and no error is shown.
                    Dim v = TopLevel.GetTopLevel(vak)
                    If v Is Nothing = False AndAlso v.Clipboard Is Nothing = False Then Await v.Clipboard.SetTextAsync(aanvraag.Link)
                End Function))
            rij.Children.Add(knop("Vernieuwen", "Nu bij de server nagaan of de klant al getekend heeft.",
                Async Function()
                    ' The number of changes is ignored here; the bar is always reloaded after the
                    ' refresh.
                    Await diensten.Handtekeningen.VernieuwAsync()
                    Await laad()
                End Function))
            rij.Children.Add(knop("Intrekken", "De link werkt niet meer: de klant kan niet meer tekenen.",
                Async Function()
                    ' Only a result of 1 goes on; the same check guards the Verder button in
                    ' LatenTekenenAsync, so closing the dialog also cancels.
                    If Await Dialoog.VraagAsync(vak, "Link intrekken", "De klant kan deze offerte dan niet meer online tekenen.", "Annuleren", "Intrekken") <> 1 Then Return
                    Await diensten.Handtekeningen.IntrekkenAsync(aanvraag.Id)
                    Await laad()
                End Function))
        End If
        balk.Child = rij
        Return balk
    End Function

    ''' <summary>Laat de klant de offerte online tekenen: vraagt hoe lang de
    ''' link geldig is en in welke taal de klant de pagina ziet, maakt de PDF
    ''' en de handtekeningaanvraag aan, zet de link in de mail, laat die
    ''' nakijken en verstuurt of opent ze.</summary>
    Public Async Function LatenTekenenAsync(vanaf As Control, diensten As Diensten, soort As Afdrukken.DocumentSoort,
            nummer As String, klant As String, titel As String,
            maakPdf As Func(Of Task(Of (pad As String, fout As String)))) As Task(Of String)
        ' An empty text means the signing service is ready; any other text is shown as the reason.
        ' Every abort in this function returns "", which the caller can read as nothing done.
        Dim fout = Await diensten.Handtekeningen.KlaarAsync()
        If fout <> "" Then
            Await Dialoog.VraagAsync(vanaf, "Digitaal tekenen", fout, "Sluiten")
            Return ""
        End If
        ' keuzes: vervaldatum (standaard 30 dagen) en de taal waarin de klant de pagina ziet
        Dim velVerval As New ComboBox() With {.ItemsSource = New String() {"14 dagen", "30 dagen", "60 dagen", "90 dagen"}, .SelectedIndex = 1, .HorizontalAlignment = HorizontalAlignment.Stretch}
        Dim velTaal As New ComboBox() With {.ItemsSource = New String() {"Nederlands", "Frans", "Engels"}, .SelectedIndex = 0, .HorizontalAlignment = HorizontalAlignment.Stretch}
        Dim paneel As New StackPanel() With {.Spacing = 6}
        Dim overzicht = Kaart.CreateTextBlock("De klant krijgt een mail met een link. Daar bekijkt hij de offerte en tekent hij met zijn naam en een handtekening (met de muis of op zijn gsm), of geeft hij aan dat hij niet akkoord gaat. Het ERP haalt het resultaat op; de getekende offerte (met een blad met handtekening en bewijs) open je hier op de offerte.", "Muted")
        overzicht.TextWrapping = TextWrapping.Wrap : paneel.Children.Add(overzicht)
        paneel.Children.Add(Kaart.CreateTextBlock("De link is geldig", "Muted")) : paneel.Children.Add(velVerval)
        paneel.Children.Add(Kaart.CreateTextBlock("Taal van de pagina voor de klant", "Muted")) : paneel.Children.Add(velTaal)
        If Await Dialoog.ToonAsync(vanaf, VertaalFuncties.VtF($"Offerte {nummer} laten tekenen"), paneel, 520, "Annuleren", "Verder") <> 1 Then Return ""
        ' Maps the choice onto days with an array in the same order as the ComboBox items, e.g.
        ' index 2 gives 60; Math.Max turns a missing selection (-1) into the first option, 14
        ' days.
        Dim vervalDagen = (New Integer() {14, 30, 60, 90})(Math.Max(0, velVerval.SelectedIndex))
        ' Same mapping for the page language: "Frans" at index 1 gives "fr".
        Dim taal = (New String() {"nl", "fr", "en"})(Math.Max(0, velTaal.SelectedIndex))
        ' het voorstel voor de mail, zoals bij versturen
        Dim bericht = Await diensten.Versturen.VoorstelAsync(soort, nummer)
        ' Without a mail proposal the flow stops quietly, before any PDF or request is made.
        If bericht Is Nothing Then Return ""
        ' maakPdf returns a path and an error text; a non-empty error stops the flow before
        ' anything is stored on the server.
        Dim pdf As (pad As String, fout As String) = Await maakPdf()
        If pdf.fout <> "" Then
            Await Dialoog.VraagAsync(vanaf, "PDF maken lukte niet", pdf.fout, "Sluiten")
            Return ""
        End If
        ' The PDF is read into memory for the request; the file on disk is used again later as the
        ' mail attachment.
        Dim pdfBytes As Byte() = Await IO.File.ReadAllBytesAsync(pdf.pad)
        Dim aanmaakFout As String = ""
        Dim aanvraag As Documenten.Handtekeningaanvraag = Nothing
        Try
            aanvraag = Await diensten.Handtekeningen.AanvragenAsync(soort, nummer, pdfBytes, titel, "", klant, bericht.Aan, taal, vervalDagen)
        Catch ex As Exception
            ' If the service returns Nothing without an exception, the dialog below shows an empty
            ' message.
            aanvraag = Nothing
            aanmaakFout = ex.Message
        End Try
        If aanvraag Is Nothing Then
            Await Dialoog.VraagAsync(vanaf, "Laten tekenen lukte niet", aanmaakFout, "Sluiten")
            Return ""
        End If
        ' Button and intro follow the chosen page language; anything other than "fr" or "en" gets
        ' the Dutch text.
        Dim knop = If(taal = "fr", "Consulter et signer l'offre",
                      If(taal = "en", "View and sign the quotation", "Offerte bekijken en tekenen"))
        Dim intro = If(taal = "fr", $"Vous pouvez consulter et signer l'offre {nummer} en ligne jusqu'au {aanvraag.Vervalt:dd/MM/yyyy} :",
                       If(taal = "en", $"You can view and sign quotation {nummer} online until {aanvraag.Vervalt:dd/MM/yyyy}:",
                                       $"U kan offerte {nummer} online bekijken en tekenen tot {aanvraag.Vervalt:dd/MM/yyyy}:"))
        ' The link is HTML-encoded once and used both as href and as visible text; the block is
        ' put in front of the proposal's existing HTML.
        Dim link As String = Net.WebUtility.HtmlEncode(aanvraag.Link)
        bericht.Html = $"<p>{Net.WebUtility.HtmlEncode(intro)}</p><p><a href=""{link}"" style=""display:inline-block;background:#0b67c2;color:#ffffff;padding:10px 18px;border-radius:6px;text-decoration:none;font-weight:600"">{Net.WebUtility.HtmlEncode(knop)}</a></p><p style=""font-size:12px;color:#5b6472"">{link}</p>" & bericht.Html
        Dim keuze = Await MailDialoog.NakijkenAsync(vanaf, bericht)
        ' Cancelling the review withdraws the request just created, so no live link exists for a
        ' mail that was never sent; errors while withdrawing are ignored.
        If keuze = MailDialoog.MailKeuze.Annuleren Then
            Try
                Await diensten.Handtekeningen.IntrekkenAsync(aanvraag.Id)
            Catch
            End Try
            Return ""
        End If
        ' A new GUID folder per send keeps attachments with the same Bestandsnaam from overwriting
        ' each other.
        Dim bijlageMap = IO.Path.Combine(IO.Path.GetTempPath(), "PrivoNix", "bijlage-" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(bijlageMap)
        Dim pdfBestand = IO.Path.Combine(bijlageMap, bericht.Bestandsnaam & ".pdf")
        IO.File.Copy(pdf.pad, pdfBestand, True)
        ' The mail program is prepared with whether the mail will be sent directly or only opened,
        ' before either call below.
        Await Mailprogramma.KlaarVoorAsync(keuze = MailDialoog.MailKeuze.Versturen)
        Dim uitleg As String
        If keuze = MailDialoog.MailKeuze.Versturen Then
            ' The offer PDF comes first in the attachment list, followed by the proposal's extra
            ' attachments.
            Mailprogramma.Verstuur(bericht, Enumerable.Concat(New String() {pdfBestand}, bericht.ExtraBijlagen))
            uitleg = VertaalFuncties.VtF($"Verstuurd naar {bericht.Aan} met de link om te tekenen (geldig tot {aanvraag.Vervalt:dd/MM/yyyy}).")
        Else
            ' Open returns where the mail now waits, and that place is shown to the user in the
            ' result text.
            Dim openPad As String = Mailprogramma.Open(bericht, Enumerable.Concat(New String() {pdfBestand}, bericht.ExtraBijlagen))
            uitleg = VertaalFuncties.VtF($"De mail met de link om te tekenen staat klaar in {openPad}.")
        End If
        ' zoals bij een gewone verzending: als verstuurd markeren
        Await diensten.Versturen.AlsVerstuurdAsync(soort, nummer)
        ' de verstuurde PDF automatisch bewaren, zoals bij het versturen van andere documenten
        Return uitleg & Await AutomatischBewaren.NaVersturenAsync(diensten, soort, nummer, pdfBestand)
    End Function

End Module
