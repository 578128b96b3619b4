' Turns the mail selected in Outlook into a HubSpot ticket and can send a reply or follow-up mail
' from Outlook in the same action. The constructor shows a loading card and defers LaadAsync.
' LaadAsync reads the mail, fetches the pipelines, the owners and the customer's HubSpot company,
' and passes them to Bouw, which builds the form; Geladen completes once that attempt ends,
' whether it succeeded or not. Both action buttons go through one closure that checks the choices
' and then calls MaakAsync. MaakAsync finds the contact, creates and links the ticket, logs the
' mail and the optional reply, and then moves to the ticket view.
Imports System.Text.RegularExpressions
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Layout
Imports Avalonia.Media
Imports Avalonia.Threading
Imports PrivoNix.Relaties

''' <summary>
''' Maak van een Outlook-mail meteen een HubSpot-ticket, eventueel met een
''' antwoord dat vanuit je eigen Outlook vertrekt.
''' </summary>
Public Class OutlookTicketView
    Inherits UserControl
    Implements ILaadbaar

    Private ReadOnly _diensten As Diensten
    Private ReadOnly _relatieId As Integer
    Private ReadOnly _btw As String
    ''' <summary>
    ''' The screen the back button returns to; it is also passed on to the ticket view after a
    ''' successful creation.
    ''' </summary>
    Private ReadOnly _terug As Control
    ''' <summary>
    ''' Optional callback, invoked once after the ticket and any reply have been handled without
    ''' error and before navigating away.
    ''' </summary>
    Private ReadOnly _gelukt As Action
    ''' <summary>
    ''' Backs Geladen; TrySetResult is used so completing it from more than one path never throws.
    ''' </summary>
    Private ReadOnly _klaar As New TaskCompletionSource(Of Boolean)
    Private ReadOnly _melding As New TextBlock() With {.TextWrapping = TextWrapping.Wrap, .FontWeight = FontWeight.SemiBold}
    ''' <summary>
    ''' Hidden until Melding receives a non-empty text; loading, validation and MaakAsync all report
    ''' through this one frame.
    ''' </summary>
    Private ReadOnly _meldingKader As New Border With {.IsVisible = False}

    ''' <summary>
    ''' Wachtvlag: voltooid zodra het scherm gebouwd is of het laden mislukte.
    ''' </summary>
    Public ReadOnly Property Geladen As Task Implements ILaadbaar.Geladen
        Get
            Return _klaar.Task
        End Get
    End Property

    ''' <summary>
    ''' Set only by LaadAsync; Bouw and MaakAsync run only after it was read without error, so they
    ''' use it without a null check.
    ''' </summary>
    Private _mail As OutlookMail
    Private _bedrijfId As String = ""       ' HubSpot-bedrijf van de klant, voor
                                            ' het ticket daar zeker aan te hangen

    ''' <summary>
    ''' Geen vulling? Dan verdwijnt de kader gewoon; er is niets om te missen.
    ''' </summary>
    Private Sub Melding(t As String)
        _melding.Text = t
        ' An empty string both clears the text and hides the frame, so Melding("") removes a
        ' previous notice.
        _meldingKader.IsVisible = t <> ""
    End Sub

    Public Sub New(diensten As Diensten, relatieId As Integer, btw As String, terug As Control, gelukt As Action)
        _diensten = diensten
        _relatieId = relatieId
        _btw = btw
        _terug = terug
        _gelukt = gelukt
        _meldingKader.Classes.Add("Uitleg")
        _meldingKader.Child = _melding
        ' Placeholder content until LaadAsync replaces it with the form or an error text.
        Content = Kaart.Laden("De geselecteerde mail in Outlook lezen…")

        ' Uitstellen: laat het scherm verschijnen vóór dit (Com via de
        ' STA-thread, soms een trage VPN-Exchange).
        Dispatcher.UIThread.Post(
            Async Sub()
                Await LaadAsync()
            End Sub)
    End Sub

    ''' <summary>
    ''' Runs two stages with separate failure screens: a failed Outlook read shows only a back
    ''' button and the message, while a failed HubSpot read replaces the whole content with an error
    ''' text.
    ''' </summary>
    Private Async Function LaadAsync() As Task
        Try
            _mail = OutlookMails.Geselecteerd()
        Catch ex As Exception
            Dim fout = New StackPanel With {.Spacing = 10}
            fout.Children.Add(TerugKnop())
            fout.Children.Add(Kaart.CreateTextBlock(ex.Message, "Muted"))
            Content = fout
            ' Geladen must also complete on this early exit; the Finally below is not reached
            ' because that Try is never entered.
            _klaar.TrySetResult(True)
            Exit Function
        End Try

        Try
            Dim keuzes = Await _diensten.Hubspot.KeuzesAsync()
            ' An empty result means the customer was not found in HubSpot; the form is still built
            ' and only a notice is shown.
            _bedrijfId = Await _diensten.Hubspot.BedrijfAsync(_relatieId, _btw)

            Bouw(keuzes.Item1, keuzes.Item2)
            If _bedrijfId = "" Then _
                Melding("Deze klant staat niet in HubSpot: het ticket hangt dan enkel aan de contactpersoon.")
        Catch ex As Exception
            ' An exception thrown by Bouw also ends up here and replaces the partly built form
            ' with this message.
            Content = Kaart.CreateTextBlock(VertaalFuncties.Vt("HubSpot lezen lukte niet: ") & ex.Message, "Muted")
        Finally
            _klaar.TrySetResult(True)
        End Try
    End Function

    ''' <summary>
    ''' Knop terug naar het vorige scherm.
    ''' </summary>
    Private Function TerugKnop() As Button
        Dim knop = New Button With {.Content = "← Tickets", .VerticalAlignment = VerticalAlignment.Top, .Margin = New Thickness(0, 0, 12, 0)}
        knop.Classes.Add("Terug")
        ' Navigation goes through Diensten.Ga, so this control does not remove itself.
        AddHandler knop.Click, Sub(s, e) _diensten.Ga(_terug)
        Return knop
    End Function

    ''' <summary>
    ''' Each pipeline tuple holds a code, a display text and that pipeline's stages as (code, text).
    ''' Each owner tuple holds a code, a name and, in Item4, an e-mail address, which is used to
    ''' leave your own address out of the recipients.
    ''' </summary>
    Private Sub Bouw(pijplijnen As List(Of (String, String, List(Of (String, String)))), eigenaars As List(Of (String, String, String, String)))
        Dim bericht = OutlookMails.AlsBericht(_mail)

        Dim titel = New StackPanel With {.Spacing = 4}
        If _mail.IsUitgaand Then
            titel.Children.Add(Kaart.CreateTextBlock("Ticket van verzonden mail", "PageTitle"))
            titel.Children.Add(Kaart.CreateTextBlock("Van een mail die je zelf verstuurde een ticket maken: het hangt aan de (eerste) ontvanger en de mail komt in het ticket. Je kan er eventueel meteen nog een mail achteraan sturen.", "PageSubtitle"))
        Else
            titel.Children.Add(Kaart.CreateTextBlock("Ticket van Outlook-mail", "PageTitle"))
            titel.Children.Add(Kaart.CreateTextBlock("Antwoorden en er een ticket van maken, in één keer. De mail en je antwoord komen in het ticket; het antwoord vertrekt vanuit je eigen Outlook.", "PageSubtitle"))
        End If
        Dim kop = New Grid With {.ColumnDefinitions = New ColumnDefinitions("Auto,*"), .Margin = New Thickness(0, 0, 0, 10)}
        kop.Children.Add(TerugKnop())
        Grid.SetColumn(titel, 1)
        kop.Children.Add(titel)

        ' --- De mail zelf, als scharnier naar het antwoord of als voorbeeld ---

        Dim gesprek = New StackPanel With {.Spacing = 3}
        ' For an outgoing mail the sender line is marked as sent by the user; for an incoming mail
        ' it shows the sender as is.
        gesprek.Children.Add(New TextBlock With {.Text = If(_mail.IsUitgaand, VertaalFuncties.VtF($"📤 Verzonden door {_mail.Van}"), $"📨 {_mail.Van}"), .FontWeight = FontWeight.SemiBold})
        ' Time, To and Cc are joined with " · " after the empty parts are dropped, so a mail
        ' without Cc gives a two-part line and no trailing separator.
        gesprek.Children.Add(New TextBlock With {
            .Text = String.Join(" · ", New String() {
                _mail.Tijd.ToString("ddd dd/MM/yyyy HH:mm", UrenTaal.Datumcultuur()),
                If(_mail.Aan.Count > 0, VertaalFuncties.Vt("aan ") & String.Join(", ", _mail.Aan), ""),
                If(_mail.Cc.Count > 0, "cc " & String.Join(", ", _mail.Cc), "")}.Where(Function(x) x <> "")),
            .FontSize = 12, .Foreground = Thema.Borstel("#5B6570"), .TextWrapping = TextWrapping.Wrap})
        gesprek.Children.Add(New TextBlock With {.Text = _mail.Onderwerp, .FontSize = 12, .FontStyle = FontStyle.Italic, .Foreground = Thema.Borstel("#5B6570")})
        ' Selectable so text can be copied; MaxHeight keeps a long body from pushing the ticket
        ' fields off screen.
        gesprek.Children.Add(New SelectableTextBlock With {.Text = bericht.Tekst, .TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(0, 4, 0, 0), .MaxHeight = 260})
        Dim afzender = New Border With {.Child = gesprek, .Padding = New Thickness(14, 10), .CornerRadius = New CornerRadius(8),
                                        .Background = Thema.Borstel("#FFFFFF"), .BorderBrush = Thema.Borstel("#9AA3AE"), .BorderThickness = New Thickness(4, 1, 1, 1)}

        ' Het onderwerp van het ticket, zonder de Re:/Fw:-voorvoegsels die de
        ' mail al meedraagt
        Dim onderwerpVeld As New TextBox With {.Text = Regex.Replace(_mail.Onderwerp, "^\s*((re|aw|antw|fw|fwd|tr|doorst)\s*:\s*)+", "", RegexOptions.IgnoreCase).Trim}

        ' --- Over het ticket ---

        Dim pijplijnKeuze = New ComboBox With {.ItemsSource = pijplijnen.Select(Function(p) New Keuze With {.Code = p.Item1, .Tekst = p.Item2}).ToList, .MinWidth = 220}
        Dim faseKeuze = New ComboBox With {.MinWidth = 220}

        ' Elke pijplijn heeft eigen fases: kiest men een andere pijplijn, dan
        ' worden de bijhorende fases de enige die nog te kiezen zijn, niet
        ' zomaar alle fases uit de lijst.
        Dim vulFases =
            Sub()
                Dim gekozen = TryCast(pijplijnKeuze.SelectedItem, Keuze)
                ' With no pipeline selected the stage list is empty. Otherwise First looks the
                ' code up again in the original tuples, so codes are assumed to be unique.
                Dim fases = If(gekozen Is Nothing, New List(Of Keuze), pijplijnen.First(Function(p) p.Item1 = gekozen.Code).Item3.Select(Function(f) New Keuze With {.Code = f.Item1, .Tekst = f.Item2}).ToList)
                faseKeuze.ItemsSource = fases
                ' Always preselects the first stage, so a stage is never left empty while the
                ' pipeline has stages.
                faseKeuze.SelectedIndex = If(fases.Count > 0, 0, -1)
            End Sub
        AddHandler pijplijnKeuze.SelectionChanged, Sub(s, e) vulFases.Invoke()
        Dim pijplijnKeuzes = CType(pijplijnKeuze.ItemsSource, List(Of Keuze))
        ' Begin bij Ondersteuning: dat is verreweg de drukste route, en vlot
        ' ompunten blijft altijd mogelijk.
        pijplijnKeuze.SelectedItem = If(pijplijnKeuzes.FirstOrDefault(Function(k) k.Tekst.StartsWith("Ondersteuning", StringComparison.OrdinalIgnoreCase)), pijplijnKeuzes.FirstOrDefault)
        ' Called directly so the stage box is filled even if setting the selection raised no
        ' change event, for example when there are no pipelines and the selection stays Nothing.
        vulFases.Invoke()

        ' --- Wie de eigenaar wordt: begint als 'van jou', met de volledige
        '     lijst er nog achter om dat anders te regelen. ---
        Dim mijnNaam = If(_diensten.Gebruiker?.Naam, "")
        Dim eigenaarKeuzes = New List(Of Keuze) From {
            New Keuze With {.Code = "", .Tekst = "(niemand)"}}
        ' The "(niemand)" entry with an empty code comes first; it is the fallback default and
        ' means no owner.
        eigenaarKeuzes.AddRange(eigenaars.Select(Function(e) New Keuze With {.Code = e.Item1, .Tekst = e.Item2}))
        ' Matches the logged-in user's name against the owner names, ignoring case. Without a name
        ' or a match, "(niemand)" is selected.
        Dim eigenaarKeuze As New ComboBox With {.ItemsSource = eigenaarKeuzes, .MinWidth = 220,
            .SelectedItem = If(eigenaarKeuzes.FirstOrDefault(Function(k) mijnNaam <> "" AndAlso k.Tekst.Equals(mijnNaam, StringComparison.OrdinalIgnoreCase)), eigenaarKeuzes(0))}

        ' Column 1 and the odd rows are fixed 12- and 8-pixel gaps, which is why fieldRow is
        ' called with rows 0, 2, 4 and 6.
        Dim ticket = New Grid With {.ColumnDefinitions = New ColumnDefinitions("Auto,12,*"), .RowDefinitions = New RowDefinitions("Auto,8,Auto,8,Auto,8,Auto")}
        ' Puts the label in column 0 and the control in column 2 of the given row; an empty label
        ' leaves column 0 empty.
        Dim fieldRow = Sub(rooster As Grid, label As String, c As Control, rij As Integer)
                           If label <> "" Then
                               Dim veldlabel = Ouder.Los(Kaart.CreateTextBlock(label, "FieldLabel"))
                               veldlabel.VerticalAlignment = VerticalAlignment.Center
                               Grid.SetRow(veldlabel, rij)
                               rooster.Children.Add(veldlabel)
                           End If
                           Grid.SetColumn(c, 2)
                           Grid.SetRow(c, rij)
                           rooster.Children.Add(c)
                       End Sub
        fieldRow(ticket, "Onderwerp", onderwerpVeld, 0)
        fieldRow(ticket, "Pipeline", pijplijnKeuze, 2)
        fieldRow(ticket, "Fase", faseKeuze, 4)
        fieldRow(ticket, "Eigenaar", eigenaarKeuze, 6)
        Dim overTicket = New Border With {.Child = ticket}
        overTicket.Classes.Add("Card")

        ' --- De ontvangers: Aan/Cc uit de mail als voorstel, aanvinken
        '     wat behouden blijft ---

        Dim aanvinkjes As New List(Of (CheckBox, String, Boolean))      ' vinkdoosje, e-mail, cc?
        ' Checkboxes are added in proposal order, and the "first only" button depends on that
        ' order.
        Dim ontvangers As New WrapPanel With {.Orientation = Orientation.Horizontal}
        ' Geen dubbele adressen.
        Dim uniek As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        Dim toevoegen = Sub(a As HubspotAdres, cc As Boolean)
                            ' Skips empty addresses, addresses already added (ignoring case) and
                            ' any address that belongs to an owner whose name is the current
                            ' user's. Note that HashSet.Add runs before the owner test, so your
                            ' own address is still recorded as seen.
                            If a.Email = "" OrElse Not uniek.Add(a.Email) OrElse eigenaars.Any(Function(e) e.Item4.Equals(a.Email, StringComparison.OrdinalIgnoreCase) AndAlso e.Item2.Equals(mijnNaam, StringComparison.OrdinalIgnoreCase)) Then Exit Sub

                            Dim cb = New CheckBox With {.Content = VertaalFuncties.Vt(If(cc, "Cc: ", "Aan: ")) & a.ToString(), .IsChecked = True, .Margin = New Thickness(0, 0, 14, 0)}
                            aanvinkjes.Add((cb, a.Email, cc))
                            ontvangers.Children.Add(cb)
                        End Sub
        If _mail.IsUitgaand Then
            ' For a sent mail the original To recipients stay To.
            For Each x In _mail.Aan : toevoegen(x, False) : Next
        Else
            ' For a received mail the reply goes To the sender, and the other original To
            ' recipients become Cc.
            toevoegen(_mail.Van, False)
            For Each x In _mail.Aan : toevoegen(x, True) : Next
        End If
        For Each x In _mail.Cc : toevoegen(x, True) : Next

        ' Leaves only index 0 checked, which is the sender or the first To recipient unless that
        ' one was skipped above. Shown only when there is more than one checkbox.
        Dim eersteKnop = New Button With {.Content = If(_mail.IsUitgaand, "Enkel de eerste ontvanger", "Enkel de afzender"), .IsVisible = aanvinkjes.Count > 1}
        eersteKnop.Classes.Add("Secondary")
        AddHandler eersteKnop.Click, Sub(s, e)
                                                For i As Integer = 0 To aanvinkjes.Count - 1
                                                    aanvinkjes(i).Item1.IsChecked = (i = 0)
                                                Next
                                            End Sub
        Dim alleKnop = New Button With {.Content = "Allen", .IsVisible = aanvinkjes.Count > 1}
        alleKnop.Classes.Add("Secondary")
        AddHandler alleKnop.Click, Sub(s, e)
                                              For Each vinkje In aanvinkjes : vinkje.Item1.IsChecked = True : Next
                                          End Sub
        Dim ontvangersKnoppen = New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 6}
        ontvangersKnoppen.Children.Add(alleKnop)
        ontvangersKnoppen.Children.Add(eersteKnop)
        Dim ontvangersMetKnoppen = New StackPanel With {.Spacing = 6}
        ontvangersMetKnoppen.Children.Add(ontvangers)
        ontvangersMetKnoppen.Children.Add(ontvangersKnoppen)

        ' --- Het antwoord, of bij een verzonden mail een extra mail ---

        Dim mailTekst As New TextBox With {.AcceptsReturn = True, .TextWrapping = TextWrapping.Wrap,
            .MinHeight = If(_mail.IsUitgaand, 100, 160),
            .Watermark = If(_mail.IsUitgaand, "Optioneel: nog een mail achteraan sturen… (je handtekening uit Outlook komt er vanzelf onder)", "Je antwoord… (je handtekening uit Outlook komt er vanzelf onder)")}

        Dim mailOfAntwoord = New Grid With {.ColumnDefinitions = New ColumnDefinitions("Auto,12,*"), .RowDefinitions = New RowDefinitions("Auto,8,Auto")}
        fieldRow(mailOfAntwoord, "Naar", ontvangersMetKnoppen, 0)
        fieldRow(mailOfAntwoord, If(_mail.IsUitgaand, "Nog een mail", "Antwoord"), mailTekst, 2)

        Dim verstuurKnop = New Button With {.Content = "Versturen + ticket maken"}
        ' The button style is swapped by direction: for a sent mail, creating only the ticket is
        ' the main action.
        verstuurKnop.Classes.Add(If(_mail.IsUitgaand, "Secondary", "Primary"))
        Dim ticketKnop = New Button With {.Content = If(_mail.IsUitgaand, "Ticket maken", "Enkel ticket maken (zonder antwoord)")}
        ticketKnop.Classes.Add(If(_mail.IsUitgaand, "Primary", "Secondary"))

        ' Eén plek waar het ticket wordt aangemaakt en eventueel de mail
        ' vertrekt: zowel "alleen ticket" als "mail + ticket" delen dit verloop
        Dim maakEnOfStuur =
                    Async Function(metAntwoord As Boolean)
                        Dim pijplijn = TryCast(pijplijnKeuze.SelectedItem, Keuze)
                        Dim fase = TryCast(faseKeuze.SelectedItem, Keuze)
                        ' Stops with a notice without disabling anything; both the pipeline and
                        ' the stage are needed by NieuwTicketAsync.
                        If pijplijn Is Nothing OrElse fase Is Nothing Then Melding("Kies een pipeline en een fase.") : Exit Function

                        ' GetValueOrDefault counts an undetermined checkbox as unchecked; Item3
                        ' separates Cc from To entries.
                        Dim aanAdressen = aanvinkjes.Where(Function(v) v.Item1.IsChecked.GetValueOrDefault() AndAlso Not v.Item3).Select(Function(v) v.Item2).ToList()
                        Dim ccAdressen = aanvinkjes.Where(Function(v) v.Item1.IsChecked.GetValueOrDefault() AndAlso v.Item3).Select(Function(v) v.Item2).ToList()
                        ' With no To chosen, the first checked Cc is promoted. For example To {}
                        ' and Cc {a, b} become To {a} and Cc {b}, so a mail never goes out with
                        ' only Cc recipients.
                        If aanAdressen.Count = 0 AndAlso ccAdressen.Count > 0 Then aanAdressen.Add(ccAdressen(0)) : ccAdressen.RemoveAt(0)
                        If metAntwoord Then
                            ' The recipient and text checks apply only when sending; creating only
                            ' the ticket is allowed without recipients or text.
                            If aanAdressen.Count = 0 Then Melding("Kies minstens één ontvanger.") : Exit Function
                            If String.IsNullOrWhiteSpace(mailTekst.Text) Then Melding("Schrijf eerst je antwoord (of kies 'Enkel ticket maken').") : Exit Function
                            ' The summary lists the final To and Cc after the promotion above; a
                            ' result of 1 ends the action before anything is created.
                            If Not Await Dialoog.VraagAsync(Me, "Versturen en ticket maken?",
                                                            VertaalFuncties.VtF($"Antwoord vanuit je Outlook aan {String.Join(", ", aanAdressen)}") & If(ccAdressen.Count > 0, $", cc {String.Join(", ", ccAdressen)}", "") & "." & vbLf & VertaalFuncties.VtF($"Ticket '{onderwerpVeld.Text}' in {pijplijn.Tekst} ({fase.Tekst})."),
                                                            "Annuleren", "Versturen + ticket maken") = 1 Then Exit Function
                        End If

                        ' Disabled during the awaited work so a second click cannot create a
                        ' duplicate ticket. MaakAsync catches its own exceptions, so the lines
                        ' re-enabling them are always reached.
                        verstuurKnop.IsEnabled = False
                        ticketKnop.IsEnabled = False
                        Await MaakAsync(
                              onderwerpVeld.Text.Trim(),
                              pijplijn.Code,
                              fase.Code,
                              TryCast(eigenaarKeuze.SelectedItem, Keuze)?.Code,
                              bericht,
                              metAntwoord,
                              aanAdressen,
                              ccAdressen,
                              If(mailTekst.Text, "").Trim())

                        verstuurKnop.IsEnabled = True
                        ticketKnop.IsEnabled = True

                    End Function

        ' Async Sub is needed because Click handlers return nothing; errors inside MaakAsync are
        ' caught there.
        AddHandler verstuurKnop.Click, Async Sub(s, e) Await maakEnOfStuur.Invoke(True)
        AddHandler ticketKnop.Click, Async Sub(s, e) Await maakEnOfStuur.Invoke(False)

        ' De drukste knop van de twee eerst
        Dim knoppen = New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 8}
        If _mail.IsUitgaand Then
            knoppen.Children.Add(ticketKnop)
            knoppen.Children.Add(verstuurKnop)
        Else
            knoppen.Children.Add(verstuurKnop)
            knoppen.Children.Add(ticketKnop)
        End If
        Dim uitgaand = New StackPanel With {.Spacing = 10}
        uitgaand.Children.Add(mailOfAntwoord)
        uitgaand.Children.Add(knoppen)

        Dim mailkadertje = New Border With {.Child = uitgaand}
        mailkadertje.Classes.Add("Card")

        ' De meldingen staan bovenaan
        Dim kolom = New StackPanel With {.Spacing = 12}
        ' The notice frame sits at the top of the scrolling column.
        kolom.Children.Add(Ouder.Los(_meldingKader))
        kolom.Children.Add(afzender)
        kolom.Children.Add(overTicket)
        kolom.Children.Add(mailkadertje)

        Dim pagina = New Grid With {.RowDefinitions = New RowDefinitions("Auto,*")}
        pagina.Children.Add(kop)
        ' The right padding keeps the scrollbar from covering the cards.
        Dim scroller = New ScrollViewer With {.Content = kolom, .Padding = New Thickness(0, 0, 14, 0)}
        Grid.SetRow(scroller, 1)
        pagina.Children.Add(scroller)
        Content = pagina
    End Sub

    Private Async Function MaakAsync(onderwerp As String, pijplijn As String, fase As String, eigenaar As String, bericht As HubspotBericht, metAntwoord As Boolean, aan As List(Of String), cc As List(Of String), tekst As String) As Task
        ' Stays empty until the ticket exists; the error message uses it to tell whether a ticket
        ' was left behind.
        Dim ticket As String = ""
        ' Updated before each step, so the error message names the step that failed.
        Dim wat As String = "de contactpersoon zoeken"
        Try
            Melding("Contactpersoon zoeken in HubSpot…")
            ' Raakt het Contact het bedrijf dan ook, zélfs als het bedrijf — niet
            ' het Contact — de gewichtige kant van deze mail is (leverancier,
            ' kandidaat-klant)
            Dim contactAdres = If(_mail.IsUitgaand, _mail.Aan.FirstOrDefault, _mail.Van)
            ' The contact is the first To recipient of a sent mail or the sender of a received
            ' mail; with no such address the ticket is made without a contact.
            Dim contactId = If(contactAdres Is Nothing, "", Await _diensten.Hubspot.ContactAsync(contactAdres, _bedrijfId))
            wat = "het ticket maken"
            Melding("Ticket maken…")
            ' An empty subject field falls back to the mail's own subject, prefixes included.
            ticket = Await _diensten.Hubspot.NieuwTicketAsync(If(onderwerp <> "", onderwerp, _mail.Onderwerp), pijplijn, fase, eigenaar, contactId, _bedrijfId)
            ' Stores the link between the new ticket and this mail's EntryId together with the
            ' contact and company used.
            OutlookMails.Koppel(ticket, New OutlookMails.Koppeling With {.EntryId = _mail.EntryId, .ContactId = contactId, .BedrijfId = _bedrijfId})
            wat = "de mail in het ticket zetten"
            ' The original mail is logged before any reply is sent, so a failed send still leaves
            ' the mail in the ticket.
            Await _diensten.Hubspot.MailLoggenAsync(ticket, contactId, _bedrijfId, bericht)
            If metAntwoord Then
                wat = "het antwoord versturen via Outlook"
                Melding("Antwoord versturen via Outlook…")
                ' The reply is sent through Outlook first and only then logged; it is logged from
                ' the sent item returned by Antwoord.
                Dim antwoord = OutlookMails.Antwoord(_mail.EntryId, aan, cc, tekst)
                wat = "het antwoord in het ticket zetten"
                Await _diensten.Hubspot.MailLoggenAsync(ticket, contactId, _bedrijfId, OutlookMails.AlsBericht(antwoord))
            End If
            _gelukt?.Invoke()
            _diensten.Ga(New HubspotTicketView(_diensten, ticket, _terug, _gelukt))
        Catch ex As Exception
            ' When the ticket exists the message says so, and it adds that the reply was sent only
            ' when the failure came at the final step of logging the reply. The page stays open,
            ' so the user can see what already happened.
            Melding(VertaalFuncties.VtF($"Het lukte niet om {VertaalFuncties.Vt(wat)}: {ex.Message}") & If(ticket <> "", VertaalFuncties.VtF($" Het ticket ({ticket}) is wel gemaakt") & If(metAntwoord AndAlso wat = "het antwoord in het ticket zetten", VertaalFuncties.Vt(" en het antwoord is verstuurd"), "") & ".", ""))
        End Try
    End Function

End Class
