' Shows one ticket, fetched by id, as a single page. The page has a fixed header, a card for
' changing the pipeline stage and the owner, a writing card that switches between a reply and an
' internal note, and the message history below. The constructor shows a loading placeholder and
' posts LaadAsync to the UI thread. LaadAsync stores the fetched detail in _d, rebuilds the whole
' content through Bouw and completes the Geladen task. Every card builder reads _d, so none may
' run before a load has set it. After a successful write, the page reloads from fresh data instead
' of patching controls, and tickets linked to an Outlook conversation reply and log their mails
' through Outlook.
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Layout
Imports Avalonia.Media
Imports Avalonia.Threading
Imports PrivoNix.Relaties

' Het HubSpot-ticket: een wandeling door de tijd.
' Bovenaan de knop terug; daaronder, boven alles, wat er momenteel aan de
' hand is: de pipeline-stap en de eigenaar, altijd zichtbaar en wijzigbaar.
' Eronder schrijven we: een antwoord op het ticket, of een interne notitie.
' Onderaan het verleden: de berichten, met de op HubSpot-wijze kleur: grijs
' in, blauw uit, geel voor een interne notitie.
Public Class HubspotTicketView
    Inherits UserControl
    Implements ILaadbaar

    ''' <summary>
    ''' Service bundle used for the HubSpot calls, the current user's name and navigation through
    ''' Ga.
    ''' </summary>
    Private ReadOnly _diensten As Diensten
    Private ReadOnly _ticketId As String
    ''' <summary>
    ''' The control that the back button navigates to.
    ''' </summary>
    Private ReadOnly _terug As Control
    ''' <summary>
    ''' Optional callback, invoked with ?. so it may be Nothing; it is called after changes were
    ''' written to HubSpot so the caller can refresh itself.
    ''' </summary>
    Private ReadOnly _gewijzigd As Action
    ''' <summary>
    ''' Completed after the first load attempt, whether it succeeded or failed; TrySetResult makes
    ''' later reloads harmless.
    ''' </summary>
    Private ReadOnly _klaar As New TaskCompletionSource(Of Boolean)()

    ''' <summary>
    ''' The message banner is created once and reused across every rebuild, so a message set after
    ''' Bouw stays visible.
    ''' </summary>
    Private ReadOnly _melding As New TextBlock With {.TextWrapping = TextWrapping.Wrap, .FontWeight = FontWeight.SemiBold}
    Private ReadOnly _meldingKader As New Border With {.IsVisible = False}

    ''' <summary>
    ''' The last loaded ticket detail, Nothing until the first load. LaadAsync replaces it
    ''' wholesale, while OphalenAsync appends to its Berichten in place.
    ''' </summary>
    Private _d As HubspotTicketDetail
    ''' <summary>
    ''' Kept as a field rather than a local so that a rebuild after a reload reopens the writing
    ''' card in the same mode.
    ''' </summary>
    Private _notitieModus As Boolean

    Public Sub New(ByVal diensten As Diensten, ByVal ticketId As String, ByVal terug As Control, ByVal gewijzigd As Action)
        _diensten = diensten
        _ticketId = ticketId
        _terug = terug
        _gewijzigd = gewijzigd
        _meldingKader.Classes.Add("Uitleg")
        _meldingKader.Child = _melding
        ' Placeholder shown until LaadAsync swaps in the built page or an error text.
        Me.Content = Kaart.Laden("Ticket ophalen bij HubSpot…")
        ' Posting defers the load until after construction, so the constructor returns
        ' immediately; LaadAsync catches its own exceptions, so this Async Sub does not let one
        ' escape.
        Dispatcher.UIThread.Post(
            Async Sub()
                Await LaadAsync("")
            End Sub)
    End Sub

    Public ReadOnly Property Geladen As Task Implements ILaadbaar.Geladen
        Get
            ' Lets a caller await the first load, for example before measuring or navigating.
            Return _klaar.Task
        End Get
    End Property

    Private Sub Melding(ByVal t As String)
        _melding.Text = t
        ' An empty text hides the whole frame instead of showing an empty banner.
        _meldingKader.IsVisible = t <> ""
    End Sub

    ' ---------- kaart 1: de actualiteit: fase en eigenaar, op zich zien en veranderen ----------

    Private Function TicketKaart() As Control
        ' Builds the present-state card: two combo boxes and a save button that only becomes
        ' enabled once either choice differs from the loaded ticket.
        Dim fase = _d.Ticket
        Dim fasen = _d.Fasen.ToList()
        ' If the ticket's current stage is missing from the offered stages, it is appended so the
        ' combo can still show it selected. For example, stage id "s9" with an empty name becomes
        ' the entry ("s9", "s9").
        If fase.FaseId <> "" AndAlso Not fasen.Any(Function(f) f.Item1 = fase.FaseId) Then
            fasen.Add((fase.FaseId, If(fase.Fase <> "", fase.Fase, fase.FaseId)))
        End If
        ' Keuze pairs a code that is sent to HubSpot with the text that is shown.
        Dim faseKeuzes = fasen.Select(Function(f) New Keuze With {.Code = f.Item1, .Tekst = f.Item2}).ToList()
        Dim faseBox = New ComboBox With {
            .ItemsSource = faseKeuzes,
            .SelectedItem = faseKeuzes.FirstOrDefault(Function(k) k.Code = fase.FaseId),
            .MinWidth = 240}
        ' The leading "(niemand)" entry has an empty code, so a ticket with EigenaarId "" selects
        ' it and choosing it means no owner.
        Dim eigenaarLijst = New List(Of Keuze) From {New Keuze With {.Code = "", .Tekst = "(niemand)"}}
        eigenaarLijst.AddRange(_d.Eigenaars.Select(Function(e) New Keuze With {.Code = e.Item1, .Tekst = e.Item2}))
        ' Same fallback as for the stage: an owner not in the list is added under its name, or
        ' under its id when the name is empty.
        If fase.EigenaarId <> "" AndAlso Not eigenaarLijst.Any(Function(k) k.Code = fase.EigenaarId) Then _
            eigenaarLijst.Add(New Keuze With {.Code = fase.EigenaarId, .Tekst = If(fase.Eigenaar <> "", fase.Eigenaar, fase.EigenaarId)})
        Dim eigenaarBox = New ComboBox With {
            .ItemsSource = eigenaarLijst,
            .SelectedItem = eigenaarLijst.FirstOrDefault(Function(k) k.Code = fase.EigenaarId),
            .MinWidth = 220}
        Dim bewaar = New Button With {.Content = "Bewaren", .IsEnabled = False}
        bewaar.Classes.Add("Primary")
        ' Returns the selected stage and owner codes; either is Nothing when nothing is selected.
        Dim gekozen = Function() (TryCast(faseBox.SelectedItem, Keuze)?.Code, TryCast(eigenaarBox.SelectedItem, Keuze)?.Code)
        Dim pas = Sub()
                      Dim nu = gekozen()
                      ' The owner code is coerced from Nothing to "" before comparing. Choosing
                      ' back the original values therefore disables the button again.
                      bewaar.IsEnabled = (nu.Item1 <> fase.FaseId) OrElse (If(nu.Item2, "") <> fase.EigenaarId)
                  End Sub
        AddHandler faseBox.SelectionChanged, Sub() pas()
        AddHandler eigenaarBox.SelectionChanged, Sub() pas()
        AddHandler bewaar.Click, Async Sub()
                                      Dim nieuw = gekozen()
                                      bewaar.IsEnabled = False
                                      ' Only changed fields are sent; an unchanged one goes as
                                      ' Nothing. For example, keeping the stage but choosing
                                      ' "(niemand)" for a ticket owned by "7" sends Nothing for
                                      ' the stage and "" for the owner.
                                      Dim fout = Await _diensten.Hubspot.WijzigAsync(fase.Id, If(nieuw.Item1 <> fase.FaseId, nieuw.Item1, Nothing), If(If(nieuw.Item2, "") <> fase.EigenaarId, If(nieuw.Item2, ""), Nothing))
                                      ' An empty string means success; any other text is the error
                                      ' to show.
                                      If fout <> "" Then
                                          Melding(VertaalFuncties.Vt("Bewaren in HubSpot lukte niet: ") & fout)
                                          ' Re-evaluates the selection so the button becomes
                                          ' usable again for a retry.
                                          pas()
                                      Else
                                          _gewijzigd?.Invoke()
                                          ' The reload rebuilds this card, so the saved values
                                          ' become the new baseline for the comparison.
                                          Await LaadAsync("Fase en eigenaar bewaard in HubSpot.")
                                      End If
                                  End Sub
        Dim rij = New WrapPanel With {.Orientation = Orientation.Horizontal}
        ' The first element is cast to Control so the array literal is typed Control and can hold
        ' labels, combos and the button together.
        For Each c In {CType(Ouder.Los(Kaart.CreateTextBlock("Fase", "FieldLabel")), Control), faseBox, Ouder.Los(Kaart.CreateTextBlock("Eigenaar", "FieldLabel")), eigenaarBox, bewaar}
            c.Margin = New Thickness(0, 0, 10, 4)
            c.VerticalAlignment = VerticalAlignment.Center
            rij.Children.Add(c)
        Next
        Dim kader = New Border With {.Child = rij}
        kader.Classes.Add("Card")
        Return kader
    End Function

    ' ---------- kaart 2: schrijven: antwoorden op het ticket, of een interne notitie ----------

    Private Function Schrijfkaart() As Control
        ' Builds the writing card: two toggle buttons above a content area that holds either the
        ' reply form or the note form.
        Dim antwoordKnop As New Button With {.Content = "✉  Antwoorden"}
        Dim notitieKnop As New Button With {.Content = "📝  Interne notitie"}
        Dim vak As New ContentControl
        ' De gekozen modus blijft bewaard wanneer het ticket opnieuw geladen wordt.
        Dim modus = Sub(notitie As Boolean)
                        _notitieModus = notitie
                        ' Classes.Set adds or removes the "Actief" style class, so exactly one of
                        ' the two buttons looks selected.
                        antwoordKnop.Classes.Set("Actief", Not notitie)
                        notitieKnop.Classes.Set("Actief", notitie)
                        ' A fresh form is built on every switch, so text typed in the other mode
                        ' is discarded.
                        vak.Content = If(notitie, CType(NotitieVak(), Object), AntwoordVak())
                    End Sub
        For Each k In {antwoordKnop, notitieKnop}
            k.Classes.Add("Secondary")
        Next
        AddHandler antwoordKnop.Click, Sub() modus(False)
        AddHandler notitieKnop.Click, Sub() modus(True)
        Dim knoppen = New StackPanel With {.Orientation = Orientation.Horizontal}
        knoppen.Children.Add(antwoordKnop)
        knoppen.Children.Add(notitieKnop)
        ' Applies the remembered mode once when the card is built.
        modus(_notitieModus)
        Dim schrijf = New StackPanel With {.Spacing = 10}
        schrijf.Children.Add(knoppen)
        schrijf.Children.Add(vak)
        Dim kader = New Border With {.Child = schrijf}
        kader.Classes.Add("Card")
        Return kader
    End Function

    ' De standaardafzender: jijzelf (op naam), anders de eigenaar van het
    ' ticket, anders de eerste in de lijst.
    Private Function StandaardAfzender(ByVal keuzes As List(Of Keuze)) As Keuze
        ' A user without a name yields "", which makes the name match below fail for every entry.
        Dim naam = If(_diensten.Gebruiker?.Naam, "")
        ' The match is case-insensitive on the shown name, not on the address.
        Dim laatste = keuzes.FirstOrDefault(Function(k) naam <> "" AndAlso
                                                        k.Tekst.Equals(naam, StringComparison.OrdinalIgnoreCase))
        If laatste IsNot Nothing Then Return laatste
        ' Falls back to the address of the ticket's owner; failing that, the first address in the
        ' list, or Nothing when the list is empty.
        Dim enEigenaar = _d.Eigenaars.FirstOrDefault(Function(e) e.Item1 = _d.Ticket.EigenaarId)
        Return If(keuzes.FirstOrDefault(Function(k) k.Code = enEigenaar.Item3),
                  keuzes.FirstOrDefault())
    End Function

    ''' <summary>
    ''' Chooses between three reply forms: the Outlook form, a plain explanation, or the HubSpot
    ''' inbox form built further down.
    ''' </summary>
    Private Function AntwoordVak() As Control
        ' Taken only when the ticket has no inbox thread but does have an Outlook link.
        If _d.DraadId = "" AndAlso OutlookMails.KoppelingVan(_ticketId) IsNot Nothing Then
            ' Uit Outlook, niet uit HubSpot: dit ticket komt uit onze eigen
            ' mailbox, en daaruit antwoorden we ook, zelf in eigen naam.
            Return OutlookAntwoordVak()
        End If
        ' Without a thread and without an Outlook link, replying is impossible here, so only an
        ' explanation is returned.
        If _d.DraadId = "" Then
            Dim uitleg = Kaart.CreateTextBlock("Dit ticket hangt niet aan een gesprek in de HubSpot-inbox (bv. manueel aangemaakt). Antwoorden kan dan enkel in HubSpot zelf; een interne notitie kan wel.", "Muted")
            uitleg.TextWrapping = TextWrapping.Wrap
            Return uitleg
        End If
        ' Als wie: de eigenaars met een adres; de mail vertrekt vanuit de inbox.
        Dim adressen = _d.Eigenaars.Where(Function(e) e.Item3 <> "").
            Select(Function(e) New Keuze With {.Code = e.Item3, .Tekst = e.Item2}).ToList()
        ' Each entry's Code is an owner's mail address and its Tekst is that owner's name; the
        ' address is what AntwoordAsync receives as the sender.
        Dim vanBox = New ComboBox With {
            .ItemsSource = adressen,
            .SelectedItem = StandaardAfzender(adressen),
            .MinWidth = 220}
        ToolTip.SetTip(vanBox, VertaalFuncties.VtF($"De mail vertrekt vanuit {If(_d.VanAdres <> "", _d.VanAdres, VertaalFuncties.Vt("de inbox"))}, met deze naam en handtekening."))
        ' Each tuple holds the checkbox, the address and whether it is a cc. All To entries are
        ' added before the Cc entries, so index 0 is the first To address when there is one.
        Dim ontvangers = New List(Of (CheckBox, String, Boolean))()
        Dim adressenRij = New WrapPanel With {.Orientation = Orientation.Horizontal}
        For Each a In _d.AllenAan
            Dim cb = New CheckBox With {.Content = VertaalFuncties.Vt("Aan: ") & a.ToString(), .IsChecked = True, .Margin = New Thickness(0, 0, 14, 0)}
            ontvangers.Add((cb, a.Email, False))
            adressenRij.Children.Add(cb)
        Next
        For Each a In _d.AllenCc
            Dim cb = New CheckBox With {.Content = VertaalFuncties.Vt("Cc: ") & a.ToString(), .IsChecked = True, .Margin = New Thickness(0, 0, 14, 0)}
            ontvangers.Add((cb, a.Email, True))
            adressenRij.Children.Add(cb)
        Next
        ' "Enkel de afzender" vinkt enkel de eerste ontvanger aan.
        Dim enkel As New Button With {
            .Content = "Enkel de afzender",
            .IsVisible = _d.AllenCc.Count > 0 OrElse _d.AllenAan.Count > 1}
        enkel.Classes.Add("Secondary")
        AddHandler enkel.Click, Sub()
                                    For i = 0 To ontvangers.Count - 1
                                        ' Checks index 0 and unchecks all others.
                                        ontvangers(i).Item1.IsChecked = (i = 0)
                                    Next
                                End Sub
        ' Shares visibility with the "Enkel de afzender" button, since both only matter when there
        ' are several recipients.
        Dim allen As New Button With {.Content = "Allen", .IsVisible = enkel.IsVisible}
        allen.Classes.Add("Secondary")
        AddHandler allen.Click, Sub()
                                    For Each o In ontvangers
                                        o.Item1.IsChecked = True
                                    Next
                                End Sub
        Dim extraBox = New TextBox With {.Watermark = "Nog iemand (aan of cc)? E-mailadressen, gescheiden door ;"}
        Dim extraCc = New CheckBox With {.Content = "als cc", .IsChecked = True, .VerticalAlignment = VerticalAlignment.Center, .Margin = New Thickness(8, 0, 0, 0)}
        Dim onderwerp As New TextBox With {.Text = _d.Onderwerp}
        Dim tekst As New TextBox With {.AcceptsReturn = True, .TextWrapping = TextWrapping.Wrap, .MinHeight = 140,
            .Watermark = "Je antwoord… (@ noemt een collega en zet hem in cc)"}
        ' Vermelden wires @-mentions into the text box against the list of colleagues and exposes
        ' Geheel as the control to place.
        Dim vermelder As New Vermelden(tekst, Collegas())
        ' Een genoemde collega komt bij de extra adressen, tenzij hij er al bij is.
        AddHandler vermelder.CollegaGekozen,
            Sub(c As Collega)
                If c.Email <> "" Then
                    ' Splits on ";" or ",", trims the parts and drops empty ones. The duplicate
                    ' check is case-insensitive against both the typed extras and the existing
                    ' recipients, and rejoining normalises the separators to "; ".
                    Dim lijst = If(extraBox.Text, "").Split({";"c, ","c}, StringSplitOptions.RemoveEmptyEntries Or StringSplitOptions.TrimEntries).ToList()
                    If Not lijst.Contains(c.Email, StringComparer.OrdinalIgnoreCase) AndAlso Not ontvangers.Any(Function(v) v.Item2.Equals(c.Email, StringComparison.OrdinalIgnoreCase)) Then
                        lijst.Add(c.Email)
                        extraBox.Text = String.Join("; ", lijst)
                    End If
                End If
            End Sub
        Dim verstuur As New Button With {.Content = "Versturen"}
        verstuur.Classes.Add("Primary")
        AddHandler verstuur.Click,
            Async Sub()
                ' Same parsing as the mention handler, so both treat the field alike.
                Dim extraAdressen = If(extraBox.Text, "").Split({";"c, ","c}, StringSplitOptions.RemoveEmptyEntries Or StringSplitOptions.TrimEntries).ToList()
                If extraAdressen.Any(Function(x) Not x.Contains("@"c)) Then
                    Melding(VertaalFuncties.Vt("Een extra adres is geen e-mailadres: ") & extraAdressen.First(Function(x) Not x.Contains("@"c)))
                    Return
                End If
                ' Splits the checked recipients into To and Cc using the tuple's cc flag.
                Dim [to] = (From o In ontvangers Where o.Item1.IsChecked.GetValueOrDefault() AndAlso Not o.Item3 Select o.Item2).ToList()
                Dim cc = (From o In ontvangers Where o.Item1.IsChecked.GetValueOrDefault() AndAlso o.Item3 Select o.Item2).ToList()
                ' De extra adressen gaan naar cc of naar aan, naargelang het
                ' vinkje; zonder aan schuift de eerste cc op.
                If extraCc.IsChecked.GetValueOrDefault() Then
                    cc.AddRange(extraAdressen)
                Else
                    [to].AddRange(extraAdressen)
                End If
                ' If nothing is left for To, the first Cc is promoted. For example, only Cc a and
                ' b checked gives To [a] and Cc [b].
                If [to].Count = 0 AndAlso cc.Count > 0 Then
                    [to].Add(cc(0))
                    cc.RemoveAt(0)
                End If
                Dim afzender = TryCast(vanBox.SelectedItem, Keuze)
                ' Happens when no owner has an address, which leaves the sender list empty.
                If afzender Is Nothing Then
                    Melding("Kies als wie je antwoordt.")
                    Return
                End If
                ' The confirmation lists sender, To, Cc and subject; any result other than 1
                ' cancels.
                If Await Dialoog.VraagAsync(Me, "Antwoord versturen?",
                    VertaalFuncties.VtF($"Vanuit {If(_d.VanAdres <> "", _d.VanAdres, VertaalFuncties.Vt("de HubSpot-inbox"))} als {afzender.Tekst}") & vbLf &
                    VertaalFuncties.VtF($"Aan: {String.Join(", ", [to])}") & If(cc.Count > 0, vbLf & VertaalFuncties.VtF($"Cc: {String.Join(", ", cc)}"), "") & vbLf &
                    VertaalFuncties.VtF($"Onderwerp: {onderwerp.Text}"), "Annuleren", "Versturen") <> 1 Then Return
                ' Disabled while sending; re-enabled only on failure, because success rebuilds the
                ' page.
                verstuur.IsEnabled = False
                ' A Nothing subject or body becomes "", and both are trimmed.
                Dim fout = Await _diensten.Hubspot.AntwoordAsync(_d, afzender.Code, [to], cc, If(onderwerp.Text, "").Trim(), If(tekst.Text, "").Trim())
                If fout <> "" Then
                    Melding(VertaalFuncties.Vt("Versturen lukte niet: ") & fout)
                    verstuur.IsEnabled = True
                    Return
                End If
                _gewijzigd?.Invoke()
                Await LaadAsync(VertaalFuncties.VtF($"Antwoord verstuurd naar {String.Join(", ", [to].Concat(cc))}."))
            End Sub
        Dim keuzeKnoppen = New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 6}
        keuzeKnoppen.Children.Add(allen)
        keuzeKnoppen.Children.Add(enkel)
        Dim ontvangersBox = New StackPanel With {.Spacing = 6}
        ontvangersBox.Children.Add(adressenRij)
        ontvangersBox.Children.Add(keuzeKnoppen)
        ' Column 0 holds the labels, column 1 is a 12-pixel gap and column 2 holds the fields.
        ' Even rows carry content and odd rows are 8-pixel spacers, which is why plaats is called
        ' with rows 0, 2, 4, 6, 8 and 10.
        Dim rijen = New Grid With {.ColumnDefinitions = New ColumnDefinitions("Auto,12,*"), .RowDefinitions = New RowDefinitions("Auto,8,Auto,8,Auto,8,Auto,8,Auto,8,Auto")}
        ' Labels are left in the default column 0. An empty label adds only the control, as for
        ' the send button.
        Dim plaats = Sub(label As String, c As Control, rij As Integer)
                         If label <> "" Then
                             Dim l = Ouder.Los(Kaart.CreateTextBlock(label, "FieldLabel"))
                             l.VerticalAlignment = VerticalAlignment.Center
                             Grid.SetRow(l, rij)
                             rijen.Children.Add(l)
                         End If
                         Grid.SetColumn(c, 2)
                         Grid.SetRow(c, rij)
                         rijen.Children.Add(c)
                     End Sub
        plaats("Als", vanBox, 0)
        plaats("Naar", ontvangersBox, 2)
        Dim extraRij = New Grid With {.ColumnDefinitions = New ColumnDefinitions("*,Auto")}
        extraRij.Children.Add(extraBox)
        Grid.SetColumn(extraCc, 1)
        extraRij.Children.Add(extraCc)
        plaats("Extra", extraRij, 4)
        plaats("Onderwerp", onderwerp, 6)
        plaats("Bericht", vermelder.Geheel, 8)
        verstuur.HorizontalAlignment = HorizontalAlignment.Left
        plaats("", verstuur, 10)
        Return rijen
    End Function

    ' Een gesprek dat vanuit Outlook naar het ticket kwam: we antwoorden in
    ' Outlook zelf, op de laatste inkomende mail, dus met de eigen adressen
    ' en handtekening; het verstuurde bericht loggen we in het ticket.
    Private Function OutlookAntwoordVak() As Control
        ' The user's own address, used below to leave the user out of the recipients.
        Dim mijn = OutlookMails.MijnAdres()
        Dim ontvangers = New List(Of (CheckBox, String, Boolean))()
        Dim rij = New WrapPanel With {.Orientation = Orientation.Horizontal}
        ' To entries come first, each flagged False, then Cc entries flagged True; the flag drives
        ' both the "Aan"/"Cc" prefix and the later split.
        For Each v In (_d.AllenAan.Select(Function(x) (x, False)).Concat(_d.AllenCc.Select(Function(x) (x, True))))
            ' Skips the user's own address so a reply-all does not mail the user.
            If v.Item1.Email.Equals(mijn, StringComparison.OrdinalIgnoreCase) Then Continue For
            Dim cb = New CheckBox With {.Content = VertaalFuncties.Vt(If(v.Item2, "Cc: ", "Aan: ")) & v.Item1.ToString(),
                                        .IsChecked = True, .Margin = New Thickness(0, 0, 14, 0)}
            ontvangers.Add((cb, v.Item1.Email, v.Item2))
            rij.Children.Add(cb)
        Next
        Dim tekst As New TextBox With {.AcceptsReturn = True, .TextWrapping = TextWrapping.Wrap, .MinHeight = 140,
            .Watermark = "Je antwoord… (vanuit je eigen Outlook, met je handtekening; @ noemt een collega en zet hem in cc)"}
        Dim vermelder As New Vermelden(tekst, Collegas())
        ' Een genoemde collega komt er als cc bij, tenzij jijzelf of al aanwezig.
        AddHandler vermelder.CollegaGekozen,
            Sub(c As Collega)
                ' Unlike the HubSpot form, a mention adds a checked Cc checkbox directly, unless
                ' the address is empty, the user's own, or already present.
                If c.Email <> "" AndAlso Not c.Email.Equals(mijn, StringComparison.OrdinalIgnoreCase) AndAlso Not ontvangers.Any(Function(v) v.Item2.Equals(c.Email, StringComparison.OrdinalIgnoreCase)) Then
                    Dim cb = New CheckBox With {.Content = VertaalFuncties.VtF($"Cc: {c.Naam} <{c.Email}>"),
                                                .IsChecked = True, .Margin = New Thickness(0, 0, 14, 0)}
                    ontvangers.Add((cb, c.Email, True))
                    rij.Children.Add(cb)
                End If
            End Sub
        Dim verstuur As New Button With {.Content = "Versturen via Outlook", .HorizontalAlignment = HorizontalAlignment.Left}
        verstuur.Classes.Add("Primary")
        AddHandler verstuur.Click,
            Async Sub()
                ' The link is read again at click time rather than captured when the form was
                ' built.
                Dim kop = OutlookMails.KoppelingVan(_ticketId)
                Dim [to] = (From o In ontvangers Where o.Item1.IsChecked.GetValueOrDefault() AndAlso Not o.Item3 Select o.Item2).ToList()
                Dim cc = (From o In ontvangers Where o.Item1.IsChecked.GetValueOrDefault() AndAlso o.Item3 Select o.Item2).ToList()
                If [to].Count = 0 AndAlso cc.Count > 0 Then
                    [to].Add(cc(0))
                    cc.RemoveAt(0)
                End If
                ' Both a recipient and non-blank text are required here before the confirmation.
                If [to].Count = 0 OrElse String.IsNullOrWhiteSpace(tekst.Text) Then
                    Melding("Kies een ontvanger en schrijf je antwoord.")
                    Return
                End If
                Dim metkopie = If(cc.Count > 0, $", cc {String.Join(", ", cc)}", "")
                If Await Dialoog.VraagAsync(Me, "Antwoord versturen?", VertaalFuncties.VtF($"Vanuit je Outlook aan {String.Join(", ", [to])}") & metkopie & ".", "Annuleren", "Versturen") <> 1 Then Return
                verstuur.IsEnabled = False
                Try
                    ' Antwoorden op wat de klant net schreef: de laatste
                    ' inkomende mail, anders de laatste mail van het gesprek.
                    Dim gesprekMails = OutlookMails.Gesprek(kop.EntryId)
                    ' Falls back to the last mail of any direction when none is incoming; an empty
                    ' conversation makes Last throw, which the Catch reports.
                    Dim laatste = If(gesprekMails.LastOrDefault(Function(m) Not m.IsUitgaand), gesprekMails.Last())
                    ' The mail is sent before it is logged, so an error from the logging call is
                    ' reported after the mail has already left.
                    Dim uitkomst = OutlookMails.Antwoord(laatste.EntryId, [to], cc, tekst.Text.Trim())
                    ' The sent mail is converted with AlsBericht and logged to the ticket together
                    ' with the link's contact and company.
                    Await _diensten.Hubspot.MailLoggenAsync(_ticketId, kop.ContactId, kop.BedrijfId, OutlookMails.AlsBericht(uitkomst))
                    _gewijzigd?.Invoke()
                    Await LaadAsync(VertaalFuncties.VtF($"Antwoord verstuurd via Outlook naar {String.Join(", ", [to].Concat(cc))} en in het ticket gezet."))
                Catch ex As Exception
                    Melding(VertaalFuncties.Vt("Versturen lukte niet: ") & ex.Message)
                    verstuur.IsEnabled = True
                End Try
            End Sub
        Dim stapel = New StackPanel With {.Spacing = 8}
        stapel.Children.Add(Kaart.CreateTextBlock("Dit ticket komt uit je Outlook: je antwoordt vanuit je eigen mailbox, op de laatste mail van het gesprek.", "Muted"))
        stapel.Children.Add(rij)
        stapel.Children.Add(vermelder.Geheel)
        stapel.Children.Add(verstuur)
        Return stapel
    End Function

    ' De collega's: de eigenaars uit het ticketmodel.
    Private Function Collegas() As List(Of Collega)
        ' Maps Item1 to the id, Item2 to the name and Item4 to the mail address; the sender list
        ' above uses Item3 instead.
        Return _d.Eigenaars.Select(Function(e) New Collega With {.Id = e.Item1, .Naam = e.Item2, .Email = e.Item4}).ToList()
    End Function

    ''' <summary>
    ''' Builds the internal-note form: a text box with @-mentions and a save button.
    ''' </summary>
    Private Function NotitieVak() As Control
        Dim tekst As New TextBox With {.AcceptsReturn = True, .TextWrapping = TextWrapping.Wrap, .MinHeight = 100,
            .Watermark = "Interne notitie: enkel zichtbaar voor jullie, niet voor de klant… (@ noemt een collega)"}
        Dim vermelder As New Vermelden(tekst, Collegas())
        Dim bewaar As New Button With {.Content = "Notitie bewaren", .HorizontalAlignment = HorizontalAlignment.Left}
        bewaar.Classes.Add("Primary")
        AddHandler bewaar.Click,
            Async Sub()
                ' A blank note is ignored without any message.
                If String.IsNullOrWhiteSpace(tekst.Text) Then Return
                bewaar.IsEnabled = False
                Dim naam = If(_diensten.Gebruiker?.Naam, "")
                ' The author is the owner whose name matches the user's name, compared
                ' case-insensitively. When nobody matches, the default tuple's Item1 is passed.
                Dim eigenaarId = _d.Eigenaars.FirstOrDefault(Function(x) naam <> "" AndAlso x.Item2.Equals(naam, StringComparison.OrdinalIgnoreCase)).Item1
                ' The colleagues picked through @-mentions, as (id, name) pairs for the note and
                ' for the tasks.
                Dim vermeld = vermelder.Gekozen.Select(Function(c) (c.Id, c.Naam)).ToList()
                ' The note is stored first; tasks are only attempted after it succeeded.
                Dim fout = Await _diensten.Hubspot.NotitieAsync(_d.Ticket.Id, tekst.Text.Trim(), eigenaarId, vermeld)
                If fout <> "" Then
                    Melding(VertaalFuncties.Vt("Notitie bewaren lukte niet: ") & fout)
                    bewaar.IsEnabled = True
                    Return
                End If
                ' Taken voor de genoemde collega's: los van de notitie zelf;
                ' mislukt het, dan is de notitie toch bewaard.
                Dim takenFout = If(vermeld.Count = 0, "",
                    Await _diensten.Hubspot.VermeldingTakenAsync(_d.Ticket.Id, _d.Onderwerp, tekst.Text.Trim(), If(_diensten.Gebruiker?.Naam, ""), vermeld))
                ' One message reports both outcomes. For example, two mentions with working tasks
                ' end in "… Taak gemaakt voor An, Bo.", while no mentions add nothing after the
                ' first sentence.
                Await LaadAsync(VertaalFuncties.Vt("Interne notitie bewaard bij het ticket in HubSpot.") &
                    If(vermeld.Count <> 0, If(takenFout <> "",
                        VertaalFuncties.Vt(" Een taak voor de genoemde collega lukte niet: ") & takenFout,
                        VertaalFuncties.VtF($" Taak gemaakt voor {String.Join(", ", vermeld.Select(Function(v) v.Item2))}.")), ""))
            End Sub
        Dim stapel = New StackPanel With {.Spacing = 8}
        stapel.Children.Add(vermelder.Geheel)
        stapel.Children.Add(bewaar)
        Return stapel
    End Function

    ' ---------- het gesprek: een bericht ----------

    Private Shared Function Bericht(ByVal b As HubspotBericht) As Control
        ' Een intern bericht is heel licht, met dikke gele kantlijn; een
        ' antwoord (uit) lichtblauw, met een blauwe kantlijn.
        Dim achter = If(b.IsIntern, "#FFF8E1",
                        If(b.Soort = "Uitgaand", "#EEF5FC",
                           If(b.Soort = "Oproep", "#F1F8E9", "#FFFFFF")))
        ' The checks run in the same order as for the background: an internal message always gets
        ' the internal style, whatever its Soort, and unknown kinds share the last, default style.
        Dim kant = If(b.IsIntern, "#E8C547",
                      If(b.Soort = "Uitgaand", "#0A72C2",
                         If(b.Soort = "Oproep", "#4E7A0F", "#9AA3AE")))
        ' Turns the kind code into a label for the header.
        Dim soort = SoortTekst(b.Soort)
        Dim stapel = New StackPanel With {.Spacing = 4}
        ' De kop: soort en afzender links, het tijdstip rechts.
        Dim kopRij = New Grid With {.ColumnDefinitions = New ColumnDefinitions("*,Auto")}
        ' Ellipsis trimming keeps a long sender from pushing the time out of the Auto column.
        Dim sender As New TextBlock With {
            .Text = $"{soort}  ·  {b.Van}",
            .FontWeight = FontWeight.SemiBold, .TextTrimming = TextTrimming.CharacterEllipsis}
        kopRij.Children.Add(sender)
        ' Today's messages show "vandaag" plus the time, compared against the local date. Older
        ' ones get weekday and date formatted with the culture from UrenTaal.Datumcultuur.
        Dim tijdstip = New TextBlock With {.Text = If(b.Tijd.Date = Date.Today, VertaalFuncties.Vt("vandaag ") & b.Tijd.ToString("HH:mm"), b.Tijd.ToString("ddd dd/MM/yyyy HH:mm", UrenTaal.Datumcultuur())), .FontSize = 12, .Foreground = Thema.Borstel("#5F6773"), .Margin = New Thickness(12, 0, 0, 0)}
        Grid.SetColumn(tijdstip, 1)
        kopRij.Children.Add(tijdstip)
        stapel.Children.Add(kopRij)
        ' Aan, cc en bijlagen op één regel.
        Dim delen = {If(b.Aan.Count > 0, VertaalFuncties.Vt("aan ") & String.Join(", ", b.Aan), ""),
            If(b.Cc.Count > 0, "cc " & String.Join(", ", b.Cc), ""),
            If(b.Bijlagen > 0, If(b.Bijlagen > 1, VertaalFuncties.VtF($"{b.Bijlagen} bijlagen"), VertaalFuncties.VtF($"{b.Bijlagen} bijlage")), "")}
        ' Empty parts are dropped before joining. For example, no To, no Cc and 2 attachments give
        ' just "2 bijlagen"; one attachment gives the singular form.
        Dim extra = String.Join(" · ", delen.Where(Function(x) x <> ""))
        If extra <> "" Then
            stapel.Children.Add(New TextBlock With {.Text = extra, .FontSize = 12, .Foreground = Thema.Borstel("#5B6570"), .TextWrapping = TextWrapping.Wrap})
        End If
        ' The subject is hidden for internal messages.
        If b.Onderwerp <> "" AndAlso Not b.IsIntern Then
            stapel.Children.Add(New TextBlock With {.Text = b.Onderwerp, .FontSize = 12, .FontStyle = FontStyle.Italic, .Foreground = Thema.Borstel("#5B6570")})
        End If
        ' Selectable so the text can be copied; an empty body shows a placeholder.
        Dim tekst = New SelectableTextBlock With {.Text = If(b.Tekst <> "", b.Tekst, "(geen tekst)"), .TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(0, 4, 0, 0)}
        stapel.Children.Add(tekst)
        ' De volledige mail (met citaten) enkel op verzoek.
        If b.Volledig <> "" Then
            Dim toonVol As New Button With {.Content = "Toon de volledige mail (met citaten)", .Padding = New Thickness(0),
                .Background = Brushes.Transparent, .Foreground = Thema.Borstel("#0A72C2"), .FontSize = 12,
                .BorderThickness = New Thickness(0)}
            ' Each message has its own flag captured by the handler, so toggling one message
            ' leaves the others unchanged.
            Dim toontVolledig = False
            AddHandler toonVol.Click,
                Sub(o, e)
                    toontVolledig = Not toontVolledig
                    ' Switches between the full mail and the new text, reusing the same
                    ' placeholder for an empty body.
                    tekst.Text = If(toontVolledig, b.Volledig, If(b.Tekst <> "", b.Tekst, "(geen tekst)"))
                    toonVol.Content = If(toontVolledig, "Toon enkel het nieuwe", "Toon de volledige mail (met citaten)")
                End Sub
            stapel.Children.Add(toonVol)
        End If
        Dim kader As New Border With {.Child = stapel, .Padding = New Thickness(14, 10), .CornerRadius = New CornerRadius(8)}
        kader.Background = Thema.Borstel(achter)
        kader.BorderBrush = Thema.Borstel(kant)
        ' The 4-pixel left border forms the coloured margin; the other sides are 1 pixel.
        kader.BorderThickness = New Thickness(4, 1, 1, 1)
        Return kader
    End Function

    Private Shared Function SoortTekst(ByVal soort As String) As String
        ' Any kind not listed here is shown as its raw code.
        Select Case soort
            Case "Inkomend" : Return VertaalFuncties.Vt("📨 Van de klant")
            Case "Uitgaand" : Return VertaalFuncties.Vt("📤 Antwoord")
            Case "Notitie" : Return VertaalFuncties.Vt("📝 Interne notitie")
            Case "Commentaar" : Return VertaalFuncties.Vt("💬 Intern commentaar")
            Case "Oproep" : Return VertaalFuncties.Vt("📞 Oproep")
            Case Else : Return soort
        End Select
    End Function

    Private Shared Sub OpenUrl(ByVal url As String)
        Dim adres As Uri = Nothing
        ' Only absolute http or https addresses are opened; anything else is ignored without a
        ' message.
        If Not Uri.TryCreate(url, UriKind.Absolute, adres) OrElse
           (adres.Scheme <> Uri.UriSchemeHttps AndAlso adres.Scheme <> Uri.UriSchemeHttp) Then Return
        Try
            ' UseShellExecute hands the address to the operating system's default handler;
            ' failures to start it are swallowed.
            Process.Start(New ProcessStartInfo(adres.AbsoluteUri) With {.UseShellExecute = True})
        Catch
        End Try
    End Sub

    ' ---------- de vernieuwing ----------

    Private Async Function LaadAsync(ByVal tekst As String) As Task
        Try
            ' The reload path shared by every action: fetch, rebuild, then show the message.
            _d = Await _diensten.Hubspot.TicketAsync(_ticketId)
            ' Bouw replaces Content entirely, which discards any text still being typed in the
            ' forms.
            Bouw()
            ' An explicit text wins; with "" the server-side Melding of the detail is shown, and
            ' an empty one hides the banner.
            Melding(If(tekst <> "", tekst, _d.Melding))
        Catch ex As Exception
            ' On failure the whole page, header and back button included, is replaced by the error
            ' text.
            Content = Kaart.CreateTextBlock(VertaalFuncties.Vt("Ticket laden lukte niet: ") & ex.Message, "Muted")
        Finally
            ' Runs on every call, but only the first completes the task; later TrySetResult calls
            ' return False.
            _klaar.TrySetResult(True)
        End Try
    End Function

    ' De mails van het gekoppelde Outlook-gesprek die nog niet in het ticket
    ' staan, er een voor een bij zetten (dubbel: zelfde soort, binnen twee
    ' minuten van elkaar).
    Private Async Function OphalenAsync() As Task
        ' Does nothing for a ticket without an Outlook link; Bouw only offers the button for
        ' linked tickets.
        Dim koppeling = OutlookMails.KoppelingVan(_ticketId)
        If koppeling IsNot Nothing Then
            Dim mails As List(Of OutlookMail)
            Try
                ' A failure to read the conversation is reported and stops the method before
                ' anything is logged.
                mails = OutlookMails.Gesprek(koppeling.EntryId)
            Catch ex As Exception
                Melding(VertaalFuncties.Vt("Het gesprek in Outlook lezen lukte niet (mail verplaatst of verwijderd?): ") & ex.Message)
                Return
            End Try
            Dim toegevoegd = 0
            Try
                For Each mail In mails
                    Dim nieuwBericht = OutlookMails.AlsBericht(mail)
                    ' A mail counts as already present when a message of the same kind lies less
                    ' than two minutes away. For example, an incoming message at 10:00 hides an
                    ' incoming Outlook mail at 10:01:30, but not one at 10:02:30.
                    If _d.Berichten.Any(Function(b) b.Soort = nieuwBericht.Soort AndAlso Math.Abs((b.Tijd - nieuwBericht.Tijd).TotalMinutes) < 2) Then Continue For
                    Await _diensten.Hubspot.MailLoggenAsync(_ticketId, koppeling.ContactId, koppeling.BedrijfId, nieuwBericht)
                    ' Appending right after logging makes later mails in the same loop also check
                    ' against the ones just added.
                    _d.Berichten.Add(nieuwBericht)
                    toegevoegd += 1
                Next
            Catch ex As Exception
                ' Mails logged before the error stay logged; the count tells how many, and the
                ' page is not reloaded.
                Melding(VertaalFuncties.VtF($"Mails in het ticket zetten lukte niet ({toegevoegd} wel): ") & ex.Message)
                Return
            End Try
            If toegevoegd > 0 Then _gewijzigd?.Invoke()
            ' Reloads with a count message, choosing the singular or plural wording from
            ' toegevoegd.
            Await LaadAsync(If(toegevoegd = 0, VertaalFuncties.Vt("Geen nieuwe mails in dit gesprek in Outlook."),
                If(toegevoegd > 1, VertaalFuncties.VtF($"{toegevoegd} nieuwe mails uit Outlook in het ticket gezet."),
                    VertaalFuncties.VtF($"{toegevoegd} nieuwe mail uit Outlook in het ticket gezet."))))
        End If
    End Function

    Private Sub Bouw()
        ' Builds the page: a fixed header with back button, title and actions, and below it a
        ' scrolling body.
        Dim t = _d.Ticket
        Dim terug = New Button With {.Content = "← Tickets", .VerticalAlignment = VerticalAlignment.Top, .Margin = New Thickness(0, 0, 12, 0)}
        terug.Classes.Add("Terug")
        ' Navigates back through the services to the control given at construction.
        AddHandler terug.Click, Sub() _diensten.Ga(_terug)
        Dim kop = New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 10}
        ' Falls back to "Ticket" plus the id when the subject is empty.
        kop.Children.Add(Kaart.CreateTextBlock(If(t.Onderwerp <> "", t.Onderwerp, "Ticket " & t.Id), "PageTitle"))
        Dim badge = Kaart.Badge(t.Toestand)
        badge.VerticalAlignment = VerticalAlignment.Center
        kop.Children.Add(badge)
        ' Subtitle parts are the pipeline, the creation date if known, and two counts. Every
        ' non-internal message counts as a mail and every internal one as a note.
        Dim delen = {t.Pipeline,
            If(t.Aangemaakt IsNot Nothing, VertaalFuncties.VtF($"aangemaakt {t.Aangemaakt:dd/MM/yyyy}"), ""),
            $"{_d.Berichten.Where(Function(b) Not b.IsIntern).Count()} mails",
            VertaalFuncties.VtF($"{_d.Berichten.Where(Function(b) b.IsIntern).Count()} notities")}
        ' Empty parts, such as a missing creation date, are dropped before joining with " · ".
        Dim subtitel = Kaart.CreateTextBlock(String.Join(" · ", delen.Where(Function(x) x <> "")), "PageSubtitle")
        Dim titelBlok = New StackPanel With {.Spacing = 3}
        titelBlok.Children.Add(kop)
        titelBlok.Children.Add(subtitel)
        Dim opties = New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 8, .VerticalAlignment = VerticalAlignment.Top}
        Dim vernieuw As New Button With {.Content = "Vernieuwen"}
        vernieuw.Classes.Add("Secondary")
        ' Reloads without a message, so the detail's own Melding is shown.
        AddHandler vernieuw.Click, Async Sub() Await LaadAsync("")
        opties.Children.Add(vernieuw)
        ' Enkel voor een ticket dat uit Outlook komt.
        If OutlookMails.KoppelingVan(_ticketId) IsNot Nothing Then
            Dim ophaal As New Button With {.Content = "Nieuwe mails uit Outlook ophalen"}
            ophaal.Classes.Add("Secondary")
            ToolTip.SetTip(ophaal, "De mails van dit gesprek in je Outlook die nog niet in het ticket staan, erbij zetten.")
            AddHandler ophaal.Click,
                Async Sub(o, e)
                    ' Disabled during the fetch to prevent overlapping runs; a successful run
                    ' rebuilds the page anyway.
                    ophaal.IsEnabled = False
                    Await OphalenAsync()
                    ophaal.IsEnabled = True
                End Sub
            opties.Children.Insert(0, ophaal)  ' vóór de "Vernieuwen"
        End If
        If t.Url <> "" Then
            Dim openWeb As New Button With {.Content = "Openen in HubSpot ↗"}
            openWeb.Classes.Add("Secondary")
            ' OpenUrl checks the address before anything is started.
            AddHandler openWeb.Click, Sub() OpenUrl(t.Url)
            opties.Children.Add(openWeb)
        End If
        ' Back button, title and actions take the three columns; the title column absorbs the free
        ' width.
        Dim hoofd = New Grid With {.ColumnDefinitions = New ColumnDefinitions("Auto,*,Auto")}
        hoofd.Margin = New Thickness(0, 0, 0, 10)
        hoofd.Children.Add(terug)
        Grid.SetColumn(titelBlok, 1)
        hoofd.Children.Add(titelBlok)
        Grid.SetColumn(opties, 2)
        hoofd.Children.Add(opties)
        ' De kop blijft staan; daaronder scrollen de melding, het ticket, het
        ' schrijven en het gesprek.
        Dim gesprek = New StackPanel With {.Spacing = 10}
        ' An empty history gets a short hint instead of a blank area.
        If _d.Berichten.Count = 0 Then gesprek.Children.Add(Kaart.CreateTextBlock("Nog geen berichten bij dit ticket.", "Muted"))
        For Each b In _d.Berichten
            gesprek.Children.Add(Bericht(b))
        Next
        Dim romp = New StackPanel With {.Spacing = 12}
        ' The shared banner instance is passed through Ouder.Los each time it is placed in the
        ' freshly built body.
        romp.Children.Add(Ouder.Los(_meldingKader))
        romp.Children.Add(TicketKaart())
        romp.Children.Add(Schrijfkaart())
        romp.Children.Add(gesprek)
        ' Row 0 holds the header at its natural height, and row 1 gives the rest to the scroll
        ' viewer, so only the body scrolls.
        Dim bufferDetail As New Grid With {.RowDefinitions = New RowDefinitions("Auto,*")}
        bufferDetail.Children.Add(hoofd)
        Dim scroll = New ScrollViewer With {.Content = romp, .Padding = New Thickness(0, 0, 14, 0)}
        Grid.SetRow(scroll, 1)
        bufferDetail.Children.Add(scroll)
        ' Swapping Content replaces the loading placeholder or the previous build in one step.
        Content = bufferDetail
    End Sub
End Class
