' Shows a dialog for sending one purchase order (bestelbon) as a price request to several
' suppliers, and for tracking each supplier's contact, status, sent and received dates and remark.
' ToonAsync builds the grid, the row for adding suppliers and the action buttons. Each action
' calls a service on d.Bestelbonnen and then reloads the grid through the shared vernieuwen
' closure. WijzigAsync edits and saves one request in a sub-dialog, and VerstuurAsync mails a PDF
' to each supplier and returns a summary that ToonAsync shows in the info line. ToonAsync returns
' True when an action in the dialog moved the order to a supplier.
Imports Avalonia.Controls
Imports Avalonia.Controls.Primitives
Imports Avalonia.Input
Imports Avalonia.Interactivity
Imports Avalonia.Layout
Imports Avalonia.Media
Imports PrivoNix.Aankoop
Imports PrivoNix.Afdrukken
Imports PrivoNix.Relaties

Public Module PrijsaanvraagVenster

   ''' <summary>
   ''' Grid row wrapper around one Prijsaanvraag. The column definitions bind to these read-only
   ''' property names, and P is kept so that selected rows can be mapped back to their requests.
   ''' </summary>
   Private Class Rij
      Public Property P As Prijsaanvraag
      Public ReadOnly Property Leverancier As String
         Get
            ' Adds a marker to the name when this supplier is already the order's own supplier, so
            ' that row stands out in the list.
            Return P.Leverancier & If(P.IsLeverancierVanBon,
                                      Vt("  (leverancier van de bon)"), "")
         End Get
      End Property
      Public ReadOnly Property Contact As String
         Get
            ' VB string comparison treats Nothing as "", so a missing contact also shows the dash
            ' instead of an empty cell.
            Return If(P.Contact <> "", P.Contact, "—")
         End Get
      End Property
      Public ReadOnly Property Email As String
         Get
            ' As with Contact, both Nothing and "" show the "no e-mail address" text.
            Return If(P.Email <> "", P.Email, Vt("geen e-mailadres"))
         End Get
      End Property
      Public ReadOnly Property Status As String
         Get
            Return P.StatusTekst
         End Get
      End Property
      Public ReadOnly Property Verstuurd As Date?
         Get
            Return P.Verstuurd
         End Get
      End Property
      Public ReadOnly Property Ontvangen As Date?
         Get
            Return P.Ontvangen
         End Get
      End Property
      Public ReadOnly Property Opmerking As String
         Get
            Return P.Opmerking
         End Get
      End Property
   End Class

   ''' <summary>Een bestelbon als prijsaanvraag naar meerdere leveranciers
   ''' sturen.</summary>
   Public Async Function ToonAsync(vanaf As Control, d As Diensten,
                                   bestelbon As String,
                                   magWijzigen As Boolean) As Task(Of Boolean)
      ' Becomes True only after a successful BestelBijAsync from the Wijzigen or Bestellen action,
      ' and is the value returned to the caller.
      Dim keuzeGekozenLeverancier = False
      Dim info = Kaart.CreateTextBlock("", "Muted")
      info.TextWrapping = TextWrapping.Wrap

      ' Extended selection lets Verwijderen and Versturen act on several rows. Wijzigen, PDF and
      ' Bestellen use only the first selected row.
      Dim lijst As New DataGrid With {.AutoGenerateColumns = False,
                                      .IsReadOnly = True,
                                      .SelectionMode = DataGridSelectionMode.Extended,
                                      .Height = 300}
      ' The second argument of each column matches a Rij property name.
      lijst.Columns.Add(Kolom.Lang("Leverancier", "Leverancier", 200, Nothing, 2, True))
      lijst.Columns.Add(Kolom.Tekst("Contact", "Contact", 130, 0, Nothing))
      lijst.Columns.Add(Kolom.Lang("E-mail", "Email", 160, Nothing, 1, True))
      lijst.Columns.Add(Kolom.Tekst("Status", "Status", 130, 0, Nothing))
      lijst.Columns.Add(Kolom.Tekst("Verstuurd", "Verstuurd", 95, 0, "dd/MM/yyyy"))
      lijst.Columns.Add(Kolom.Tekst("Ontvangen", "Ontvangen", 95, 0, "dd/MM/yyyy"))
      lijst.Columns.Add(Kolom.Lang("Opmerking", "Opmerking", 160, Nothing, 2, True))
      ' The list starts with a "(geen)" choice of value 0. WijzigAsync therefore has choices even
      ' if loading the statuses fails, which the empty Catch below lets pass so the dialog still
      ' opens.
      Dim statussen As New List(Of Keuze) From {
         New Keuze With {.Waarde = 0, .Tekst = Vt("(geen)")}}

      Try
         statussen.AddRange(Await d.Bestelbonnen.StatussenAsync())
      Catch
      End Try
      ' Maps the selected grid rows back to their requests. Returns an empty list when nothing is
      ' selected.
      Dim gekozen = Function() As List(Of Prijsaanvraag)
                       Return lijst.SelectedItems.OfType(Of Rij)().Select(Function(r) r.P).ToList()
                    End Function
      ' Replaces ItemsSource with fresh rows from the service. The info text is only overwritten
      ' for an empty list or a load error, so the message an action just wrote stays visible after
      ' the reload.
      Dim vernieuwen = Async Function() As Task
                          Try
                             Dim l = Await d.Bestelbonnen.PrijsaanvragenAsync(bestelbon)
                             lijst.ItemsSource = l.Select(Function(p) New Rij With {.P = p}).ToList()
                             If l.Count = 0 Then info.Text = "Nog geen leveranciers. Zoek er hierboven een, of voeg een groep toe."
                          Catch ex As Exception
                             info.Text = Vt("Laden lukte niet: ") & ex.Message
                          End Try
                       End Function

      ' toevoegen: een leverancier via snelzoeken
      Dim snelLev As New ZoekVak With {.Watermark = "Leverancier toevoegen: naam, leveranciersnummer, gemeente…",
                                       .MinWidth = 380}
      ' Searches relations filtered to suppliers and passes the ZoekVak's annuleer token through
      ' to the search.
      snelLev.Snel = Async Function(t, annuleer) Await d.Relaties.ZoekAsync(t, RelatieFilter.Leveranciers,
                                                                            False, 30, annuleer)
      ' A result shows the name, plus the municipality when it is not empty.
      snelLev.Weergave = Function(o)
                            Dim relatie = DirectCast(o, RelatieKort)
                            Return New Avalonia.Controls.TextBlock With {
                               .Text = relatie.Naam & If(relatie.Gemeente <> "", "  ·  " & relatie.Gemeente, "")}
                         End Function
      AddHandler snelLev.Gekozen, Async Sub(o)
                                     Try
                                     ' The service returns how many suppliers were actually added,
                                     ' and 0 is treated as the supplier already being in the list.
                                     Dim aantal = Await d.Bestelbonnen.PrijsaanvraagToevoegenAsync(
                                        bestelbon, {DirectCast(o, RelatieKort).Id})
                                     info.Text = If(aantal = 0, Vt("Die leverancier staat er al bij."),
                                                    VtF($"{DirectCast(o, RelatieKort).Naam} toegevoegd."))
                                     ' The search box is cleared only on success, so after an
                                     ' error the typed text remains.
                                     snelLev.Leeg()
                                     Await vernieuwen()
                                     Catch ex As Exception
                                        info.Text = Vt("Lukte niet: ") & ex.Message
                                     End Try
                                  End Sub

      Dim groepen As New ComboBox With {.MinWidth = 220,
                                        .PlaceholderText = Vt("of een groep…")}
      ' If loading the groups fails, the combo simply stays empty.
      Try : groepen.ItemsSource = Await d.Bestelbonnen.GroepenAsync() : Catch : End Try
      Dim groepToevoegen As New Button With {.Content = "Groep toevoegen"}
      groepToevoegen.Classes.Add("Secondary")
      AddHandler groepToevoegen.Click, Async Sub(s, e)
                                          Try
                                          Dim k = TryCast(groepen.SelectedItem, Keuze)
                                          If k Is Nothing Then info.Text = "Kies eerst een groep." : Exit Sub
                                          ' Example: a group with 5 suppliers of which 2 are
                                          ' already listed gives aantal = 3, and the info line
                                          ' reads "3 leverancier(s) van de groep toegevoegd (2
                                          ' stonden er al bij)."
                                          Dim ids = Await d.Bestelbonnen.LeveranciersVanGroepAsync(k.Waarde)
                                          Dim aantal = Await d.Bestelbonnen.PrijsaanvraagToevoegenAsync(bestelbon, ids)
                                          info.Text = VtF($"{aantal} leverancier(s) van de groep toegevoegd") &
                                             If(ids.Count > aantal, VtF($" ({ids.Count - aantal} stonden er al bij)."), ".")
                                          Await vernieuwen()
                                          Catch ex As Exception
                                             info.Text = Vt("Lukte niet: ") & ex.Message
                                          End Try
                                       End Sub
      ' The whole add row is hidden when the user may not make changes.
      Dim toevoegRij As New StackPanel With {.Orientation = Orientation.Horizontal,
                                                  .Spacing = 8, .IsVisible = magWijzigen}
      toevoegRij.Children.Add(snelLev) : toevoegRij.Children.Add(groepen)
      toevoegRij.Children.Add(groepToevoegen)

      ' knoppen onderaan: bij de geselecteerde leverancier(s). PDF werkt
      ' altijd; wijzigen, versturen, bestellen en verwijderen enkel als je
      ' mag wijzigen.
      Dim knop = Function(tekst As String, tip As String,
                          actie As Func(Of Task)) As Button
                    Dim b = New Button With {.Content = tekst}
                    b.Classes.Add("Secondary")
                    ToolTip.SetTip(b, tip)
                    AddHandler b.Click, Async Sub(s, e)
                                           b.IsEnabled = False
                                           Try
                                              Await actie()
                                           Catch ex As Exception
                                              info.Text = Vt("Lukte niet: ") & ex.Message
                                           Finally
                                              b.IsEnabled = True
                                           End Try
                                        End Sub
                    Return b
                 End Function
      Dim wijzig = knop("Wijzigen…",
         "Contactpersoon, status, ontvangen en opmerking van de gekozen leverancier.",
         Async Function() As Task
            Dim p = gekozen().FirstOrDefault()
            If p Is Nothing Then info.Text = "Kies eerst een leverancier in de lijst." : Exit Function
            ' WijzigAsync returns False when the edit is cancelled. In that case nothing was saved
            ' and the grid is not reloaded.
            If Not Await WijzigAsync(vanaf, d, bestelbon, p, statussen) Then Exit Function
            ' After an edit that leaves status value 3 on a supplier other than the order's own,
            ' the user is offered to place the order there. Index 1 is the "Bestellen" button.
            If p.Status = 3 AndAlso Not p.IsLeverancierVanBon AndAlso
               Await Dialoog.VraagAsync(vanaf, "Bestellen?",
                                VtF($"Wil je de bestelling bij {p.Leverancier} plaatsen? De bestelbon krijgt de gegevens van die leverancier."),
                                {"Nee", "Bestellen"}) = 1 Then
               ' BestelBijAsync returns "" on success, otherwise a message that is shown instead.
               Dim r = Await d.Bestelbonnen.BestelBijAsync(bestelbon, p.LeverancierId, p.ContactVolgnr)
               info.Text = If(r = "",
                  VtF($"De bestelling gaat nu naar {p.Leverancier}. Kijk de prijzen van de lijnen na."),
                  Vt(r))
               If r = "" Then keuzeGekozenLeverancier = True  ' de bon volgt de aanvraag
            End If
            Await vernieuwen()
         End Function)
      Dim verwijder = knop("Verwijderen",
         "De gekozen leveranciers van de prijsaanvraag halen.",
         Async Function() As Task
            ' Deletes the requests one at a time. If one call fails, knop reports the error and
            ' earlier deletions stay done, but vernieuwen is skipped, so the grid still shows them
            ' until the next reload.
            Dim selectie = gekozen()
            If selectie.Count = 0 Then Exit Function
            If Await Dialoog.VraagAsync(vanaf, "Verwijderen?",
                VtF($"{selectie.Count} leverancier(s) van de prijsaanvraag halen?"),
                {"Annuleren", "Verwijderen"}) <> 1 Then Exit Function
            For Each p In selectie
               Await d.Bestelbonnen.PrijsaanvraagVerwijderenAsync(bestelbon, p.LeverancierId)
            Next
            Await vernieuwen()
         End Function)
      Dim toonPdf = knop("PDF",
         "De prijsaanvraag zoals de gekozen leverancier ze krijgt (lay-out van TALTENIX).",
         Async Function() As Task
            Dim p = gekozen().FirstOrDefault()
            If p Is Nothing Then info.Text = "Kies eerst een leverancier in de lijst." : Exit Function
            info.Text = "PDF maken…"
            ' The PDF is built from the request's key, Sleutel(bestelbon), the same key
            ' VerstuurAsync uses for mailing.
            Dim a = Await d.Afdrukken.PdfAsync(DocumentSoort.Prijsaanvraag, p.Sleutel(bestelbon), Nothing)
            If a.Fout <> "" Then info.Text = Vt("PDF maken lukte niet: ") & a.Fout : Exit Function
            info.Text = ""
            ' Opens the generated file with the shell's default handler for PDFs.
            Process.Start(New ProcessStartInfo(a.PdfPad) With {.UseShellExecute = True})
         End Function)
      Dim mailVerstuur = knop("Versturen…",
         "De prijsaanvraag per e-mail naar de gekozen leveranciers (of naar allemaal als je niets kiest), elk met zijn PDF.",
         Async Function() As Task
            Dim selectie = gekozen()
            ' With no selection, the action falls back to every row in the grid. If the grid was
            ' never loaded, ItemsSource is Nothing, the TryCast chain yields Nothing, and the
            ' empty list leads to the message below.
            If selectie.Count = 0 Then
               selectie = If(TryCast(lijst.ItemsSource, IEnumerable(Of Rij))?.Select(Function(r) r.P).ToList(),
                             New List(Of Prijsaanvraag))
            End If
            If selectie.Count = 0 Then info.Text = "Voeg eerst leveranciers toe." : Exit Function
            info.Text = Await VerstuurAsync(vanaf, d, bestelbon, selectie)
            Await vernieuwen()
         End Function)
      Dim bestellen = knop("Bestellen bij deze leverancier",
         "De bestelbon krijgt de gegevens van de gekozen leverancier (zoals status Goedgekeurd in TALTENIX). De lijnen blijven; pas de prijzen aan.",
         Async Function() As Task
            Dim p = gekozen().FirstOrDefault()
            If p Is Nothing Then info.Text = "Kies eerst een leverancier in de lijst." : Exit Function
            If p.IsLeverancierVanBon Then info.Text = VtF($"De bestelling gaat al naar {p.Leverancier}.") : Exit Function
            If Await Dialoog.VraagAsync(vanaf, "Bestellen?",
                VtF($"De bestelling bij {p.Leverancier} plaatsen? De bestelbon krijgt de gegevens van die leverancier; de lijnen blijven, kijk de prijzen na."),
                {"Annuleren", "Bestellen"}) <> 1 Then Exit Function
            Dim fout = Await d.Bestelbonnen.BestelBijAsync(bestelbon, p.LeverancierId, p.ContactVolgnr)
            If fout = "" Then  ' de bon volgt de aanvraag
               ' On success the request is marked with status value 3 locally. Its text is taken
               ' from statussen, or "" if that list has no value 3, and the request is then saved.
               ' The Wijzigen path skips this because there the status was already saved by
               ' WijzigAsync.
               p.Status = 3 : p.StatusTekst = If(statussen.FirstOrDefault(Function(s) s.Waarde = 3)?.Tekst, "")
               Await d.Bestelbonnen.PrijsaanvraagBewarenAsync(bestelbon, p)
               keuzeGekozenLeverancier = True
            End If
            info.Text = If(fout = "",
               VtF($"De bestelling gaat nu naar {p.Leverancier}. Kijk de prijzen van de lijnen na."),
               Vt(fout))
            Await vernieuwen()
         End Function)

      ' The first load happens before the dialog is shown, so the grid opens filled or with the
      ' message from vernieuwen.
      Await vernieuwen()
      Dim actiePanel As New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 8}
      If magWijzigen Then actiePanel.Children.Add(wijzig)
      actiePanel.Children.Add(toonPdf)
      If magWijzigen Then
         actiePanel.Children.Add(mailVerstuur)
         actiePanel.Children.Add(bestellen)
         actiePanel.Children.Add(verwijder)
      End If

      ' dubbelklik = wijzigen (enkel als je mag wijzigen)
      AddHandler lijst.DoubleTapped, Sub(s, e)
                                        ' Raising Click on the Wijzigen button runs the same knop
                                        ' handler, including disabling the button and reporting
                                        ' errors.
                                        If magWijzigen Then wijzig.RaiseEvent(New RoutedEventArgs(Button.ClickEvent))
                                     End Sub

      Dim uitleg = Kaart.CreateTextBlock("Vraag dezelfde bestelling aan meerdere leveranciers: elk krijgt de bestelbon als prijsaanvraag (de lay-out ‘prijsaanvraag’ van TALTENIX, zonder prijzen), per e-mail naar de contactpersoon. Houd bij wie antwoordde; wie de beste prijs gaf, krijgt de bestelling.", "Muted")
      uitleg.TextWrapping = TextWrapping.Wrap
      Dim inhoud As New StackPanel() With {.Spacing = 10}
      inhoud.Children.Add(uitleg)
      inhoud.Children.Add(toevoegRij)
      inhoud.Children.Add(lijst)
      inhoud.Children.Add(actiePanel)
      inhoud.Children.Add(info)

      ' Waits until the dialog is closed. Its result is ignored because the only button is
      ' "Sluiten".
      Await Dialoog.ToonAsync(vanaf, VtF($"Prijsaanvraag – bestelbon {bestelbon}"),
                              inhoud, 1100, "Sluiten")
      Return keuzeGekozenLeverancier
   End Function

   ''' <summary>Contactpersoon, status, ontvangen-datum en opmerking van
   ''' één leverancier bewerken.</summary>
   Private Async Function WijzigAsync(vanaf As Control, d As Diensten, bestelbon As String,
                                      p As Prijsaanvraag,
                                      statussen As List(Of Keuze)) As Task(Of Boolean)
      ' The current contact is preselected if found, otherwise the first contact; with no contacts
      ' the selection stays Nothing and 0 is saved.
      Dim contacten = Await d.Bestelbonnen.ContactenAsync(p.LeverancierId)
      Dim contact As New ComboBox With {.ItemsSource = contacten,
                                        .HorizontalAlignment = HorizontalAlignment.Stretch,
                                        .SelectedItem = If(contacten.FirstOrDefault(Function(c) c.Volgnr = p.ContactVolgnr), contacten.FirstOrDefault)}
      ' A copy is made so that adding the request's own status does not change the shared
      ' statussen list. That status is added when it is unknown, so it stays selectable and saving
      ' does not silently replace it.
      Dim statusKeuzes As New List(Of Keuze)(statussen)
      If Not statusKeuzes.Any(Function(s) s.Waarde = p.Status) Then
         statusKeuzes.Add(New Keuze With {.Waarde = p.Status, .Tekst = p.StatusTekst})
      End If
      Dim status As New ComboBox With {.ItemsSource = statusKeuzes,
                                       .HorizontalAlignment = HorizontalAlignment.Stretch,
                                       .SelectedItem = If(statusKeuzes.FirstOrDefault(Function(s) s.Waarde = p.Status), statusKeuzes(0))}
      Dim verstuurd As New CalendarDatePicker With {.SelectedDate = p.Verstuurd}
      Dim ontvangen As New CalendarDatePicker With {.SelectedDate = p.Ontvangen}
      Dim vandaag As New Button With {.Content = "vandaag"} : vandaag.Classes.Add("Ghost")
      AddHandler vandaag.Click, Sub(s, e) ontvangen.SelectedDate = Date.Today
      Dim ontvangenRij As New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 6}
      ontvangenRij.Children.Add(ontvangen) : ontvangenRij.Children.Add(vandaag)
      Dim opmerking As New TextBox With {.Text = p.Opmerking,
                                         .Watermark = "bv. € 1.240 excl., levering in 3 dagen",
                                         .MaxLength = 255}
      Dim inhoud As New StackPanel() With {.Spacing = 6}
      ' Label and control pairs. The DirectCast to Control gives the tuple array a single element
      ' type.
      For Each r In {
            ("Contactpersoon", DirectCast(contact, Control)),
            ("Status", DirectCast(status, Control)),
            ("Verstuurd op", DirectCast(verstuurd, Control)),
            ("Antwoord ontvangen op", DirectCast(ontvangenRij, Control)),
            ("Opmerking (prijs, levertermijn, …)", DirectCast(opmerking, Control))}
         inhoud.Children.Add(Kaart.CreateTextBlock(r.Item1, "FieldLabel"))
         inhoud.Children.Add(r.Item2)
      Next
      ' Only index 1 ("Bewaren") saves. Cancelling or closing returns False and leaves p
      ' untouched.
      If Await Dialoog.ToonAsync(vanaf, p.Leverancier, inhoud, 520,
                                 "Annuleren", "Bewaren") <> 1 Then Return False
      ' Fields are copied into p before saving, so the caller's object reflects the edit. An empty
      ' contact or status selection is stored as 0.
      p.ContactVolgnr = If(TryCast(contact.SelectedItem, LeverancierContact)?.Volgnr, 0)
      p.Status = If(TryCast(status.SelectedItem, Keuze)?.Waarde, 0)
      p.Verstuurd = verstuurd.SelectedDate
      p.Ontvangen = ontvangen.SelectedDate
      ' Text can be Nothing, and it is normalised to "" before trimming.
      p.Opmerking = If(opmerking.Text, "").Trim()
      Await d.Bestelbonnen.PrijsaanvraagBewarenAsync(bestelbon, p)
      Return True
   End Function

   ''' <summary>De prijsaanvraag naar elke leverancier per e-mail sturen, met
   ''' de PDF als bijlage. Geeft een samenvatting terug.</summary>
   Private Async Function VerstuurAsync(vanaf As Control, d As Diensten,
                                        bestelbon As String,
                                        lijst As List(Of Prijsaanvraag)) As Task(Of String)
      ' With a single supplier, that mail is reviewed in MailDialoog instead of through the batch
      ' confirmation below.
      Dim vierOgen = lijst.Count = 1
      Dim directGekozen As Boolean
      If Not vierOgen Then
         ' This list only feeds the warning text. The actual skipping happens in the loop, which
         ' checks the proposal's Aan field.
         Dim zonderAdres = lijst.Where(Function(p) p.Email = "").Select(Function(p) p.Leverancier).ToList()
         Dim direct = Mailprogramma.KanDirectVersturen()
         ' When direct sending isn't available, the box is unchecked and disabled, so directGekozen
         ' stays False and every mail is opened instead.
         Dim kiesDirect As New CheckBox With {.IsChecked = direct,
                                              .IsEnabled = direct,
                                              .Content = If(direct,
                                                 "Meteen versturen (anders staat elke mail klaar in je mailprogramma)",
                                                 "Elke mail klaarzetten in je mailprogramma")}
         Dim inhoud As New StackPanel() With {.Spacing = 8}
         inhoud.Children.Add(New TextBlock With {.TextWrapping = TextWrapping.Wrap,
            .Text = VtF($"De prijsaanvraag naar {lijst.Count} leveranciers sturen, elk met zijn eigen PDF.") &
                    If(zonderAdres.Count > 0,
                       VtF($" Zonder e-mailadres (worden overgeslagen): {String.Join(", ", zonderAdres)}."), "")})
         inhoud.Children.Add(kiesDirect)
         If Await Dialoog.ToonAsync(vanaf, "Prijsaanvraag versturen", inhoud, 560,
                                    "Annuleren", "Versturen") <> 1 Then Return ""
         ' GetValueOrDefault turns an indeterminate check box into False, which means opening each
         ' mail instead of sending it.
         directGekozen = kiesDirect.IsChecked.GetValueOrDefault()
      End If

      Dim verstuurd = 0
      Dim mislukt As New List(Of String)
      Dim mailKlaar = False
      ' Each supplier has its own Try, so a failure is recorded in mislukt and the loop continues
      ' with the next one.
      For Each p In lijst
         Try
            Dim sleutel = p.Sleutel(bestelbon)
            Dim b = Await d.Versturen.VoorstelAsync(DocumentSoort.Prijsaanvraag, sleutel)
            If b Is Nothing OrElse b.Aan.Trim() = "" Then
               mislukt.Add(VtF($"{p.Leverancier} (geen e-mailadres)")) : Continue For
            End If
            Dim meteen = directGekozen
            If vierOgen Then
               ' Cancelling the review returns "" before anything is sent. The review's choice
               ' then decides between sending and only opening the mail.
               Dim keuze = Await MailDialoog.NakijkenAsync(vanaf, b)
               If keuze = MailDialoog.MailKeuze.Annuleren Then Return ""
               meteen = keuze = MailDialoog.MailKeuze.Versturen
            End If
            Dim pdf = Await d.Afdrukken.PdfAsync(DocumentSoort.Prijsaanvraag, sleutel, Nothing)
            If pdf.Fout <> "" Then
               mislukt.Add(VtF($"{p.Leverancier} (PDF: {pdf.Fout})")) : Continue For
            End If
            ' Each attachment gets its own unique temporary folder, so two suppliers whose
            ' proposals share a Bestandsnaam cannot overwrite each other's PDF.
            Dim bijlagenMap = IO.Path.Combine(IO.Path.GetTempPath(), "PrivoNix",
                                              "bijlage-" & Guid.NewGuid().ToString("N"))
            IO.Directory.CreateDirectory(bijlagenMap)
            Dim bijlage = IO.Path.Combine(bijlagenMap, b.Bestandsnaam & ".pdf")
            IO.File.Copy(pdf.PdfPad, bijlage, True)
            ' The mail program is prepared only once, with the meteen value of the first supplier
            ' that reaches this point.
            If Not mailKlaar Then
               Await Mailprogramma.KlaarVoorAsync(meteen)
               mailKlaar = True
            End If
            If meteen Then
               Mailprogramma.Verstuur(b, {bijlage}.Concat(b.ExtraBijlagen))
            Else
               Mailprogramma.Open(b, {bijlage}.Concat(b.ExtraBijlagen))
            End If
            ' The request is marked as sent after it is handed to the mail program, also when the
            ' mail was only opened and not sent.
            Await d.Versturen.AlsVerstuurdAsync(DocumentSoort.Prijsaanvraag, sleutel)
            verstuurd += 1
         Catch ex As Exception
            mislukt.Add($"{p.Leverancier} ({ex.Message})")
         End Try
      Next
      ' Example: 4 suppliers, one without an address, give "Prijsaanvraag naar 3 leverancier(s).
      ' Niet gelukt: X (geen e-mailadres)." ToonAsync puts this text in its info line.
      Return VtF($"Prijsaanvraag naar {verstuurd} leverancier(s).") &
         If(mislukt.Count > 0, VtF($" Niet gelukt: {String.Join("; ", mislukt)}."), "")
   End Function

End Module
