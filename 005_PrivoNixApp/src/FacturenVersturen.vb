' Builds the send action for the invoice overview and runs it. Each selected key is loaded into a
' Regel with its invoice and proposed mail, then shown in a dialog grid where the user confirms
' the checkboxes and picks either Peppol or mail only. The chosen rows are then sent one by one.
' Each row first gets a PDF; Peppol is tried when chosen, and a row not sent that way falls
' through to mail, which is either sent directly or opened in the mail program. Per-row failures
' are collected without stopping the loop, and the function returns a summary string, or an empty
' string when the user cancels or nothing is chosen.
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Layout
Imports Avalonia.Media
Imports PrivoNix.Afdrukken
Imports PrivoNix.Peppol
Imports PrivoNix.Documenten

''' <summary>Het <b>facturenoverzicht</b> versturen: van elke aangevinkte
''' factuur komt de eigen PDF van het juiste soort (factuur of creditnota)
''' mee. Waar de klant op Peppol bereikbaar is, gaat de factuur daarlangs,
''' anders per e-mail met dat PDF.
''' </summary>
Public Module FacturenVersturen

    ''' <summary>De actie in de balk van het facturenoverzicht.</summary>
    Public Function Actie(d As Diensten) As Lijstactie
        ' Doe captures d and passes the calling control and the selected keys to VersturenAsync;
        ' the string it returns is the closing message.
        Return New Lijstactie() With {
            .Tekst = "Versturen…",
            .Uitleg = "De gekozen facturen versturen: via Peppol waar de " &
                      "klant bereikbaar is, anders per e-mail, met de PDF.",
            .Doe = Function(v, ks) VersturenAsync(v, d, ks)
        }
    End Function

    ''' <summary>
    ''' One row of the dialog. A non-empty Waarom means the row cannot be sent, and its checkbox is
    ''' disabled. Vink is set while the grid is built and read back after the dialog closes.
    ''' </summary>
    Private Class Regel
        Public Nummer As String = ""
        Public Soort As FactuurSoort
        Public Factuur As Factuur
        Public Mail As MailBericht
        Public Waarom As String = ""
        Public Vink As CheckBox
        Public ReadOnly Property PdfSoort As DocumentSoort
            Get
                ' Crediteren maps to Creditnota and every other kind to Factuur; this one value
                ' drives the PDF, the mail proposal and marking the document as sent.
                Return If(Soort = FactuurSoort.Crediteren,
                    DocumentSoort.Creditnota, DocumentSoort.Factuur)
            End Get
        End Property
    End Class

    Public Async Function VersturenAsync(vanaf As Control, d As Diensten,
                                         sleutels As List(Of String)) As Task(Of String)
        ' The rights check runs before anything is loaded, and it answers with a message instead
        ' of throwing.
        If Not d.Mag(14, Aanmelding.Toegang.Bewerken) _
        Then Return Vt("Je hebt in TALTENIX geen recht om facturen te versturen.")
        ' Above 100 keys the user must confirm first; only button index 1 continues, and any other
        ' answer returns an empty string.
        If sleutels.Count > 100 AndAlso
           Await Dialoog.VraagAsync(vanaf,
                VtF($"{sleutels.Count} facturen versturen?"),
                "Dat zijn er veel; het overzicht maken duurt even.",
                "Annuleren", "Verder") <> 1 Then Return ""

        Dim regels As New List(Of Regel)
        For Each sleutel As String In sleutels
            ' A key is "number|kind", and a second part of "2" means a credit note: "F17|2" gives
            ' Nummer "F17" and Crediteren, while "F17" without a pipe gives Factureren.
            Dim l = sleutel.Split("|"c)
            Dim r As New Regel() With {.Nummer = l(0)}
            r.Soort = If(l.Length > 1 AndAlso l(1) = "2",
                                    FactuurSoort.Crediteren, FactuurSoort.Factureren)
            ' A load failure does not stop the loop: its message goes into Waarom and the row is
            ' still added, so the user sees why it cannot be sent.
            Try
                r.Factuur = Await d.Facturen.HaalAsync(r.Nummer, r.Soort)
                If r.Factuur Is Nothing _
                Then r.Waarom = Vt("bestaat niet meer") : GoTo toegevoegd
                r.Mail = Await d.Versturen.VoorstelAsync(r.PdfSoort, r.Nummer)
            Catch ex As Exception
                r.Waarom = ex.Message
            End Try
toegevoegd:     regels.Add(r)
        Next

        ' KlaarAsync returns an empty string when Peppol is usable; any text or exception disables
        ' the Peppol option and preselects mail.
        Dim peppolFout As String = ""
        Try
            peppolFout = Await d.Peppol.KlaarAsync(0)
        Catch ex As Exception
            peppolFout = ex.Message
        End Try

        Dim p As New StackPanel With {.Spacing = 10}
        p.Children.Add(New TextBlock() With {.TextWrapping = TextWrapping.Wrap,
            .Text = "Kijk na wat er vertrekt. Wat al verstuurd is, staat " &
                    "niet aangevinkt. Elke factuur gaat met haar eigen PDF " &
                    "en de mailtekst van de factuur (zoals bij " &
                    "Versturen in de factuur)."})
        ' The five columns are checkbox, number, customer, amount incl. VAT, and recipient or
        ' reason; row 0 holds the headers.
        Dim rooster As New Grid With {.ColumnDefinitions =
                                      New ColumnDefinitions("Auto,Auto,2*,Auto,2*")}
        rooster.RowDefinitions.Add(New RowDefinition(GridLength.Auto))
        Dim koptekst = Sub(t As String, kol As Integer)
                           Dim k As New TextBlock() With {.Text = t,
                                  .FontWeight = FontWeight.SemiBold,
                                  .Margin = New Thickness(6, 0, 12, 6)}
                           Grid.SetColumn(k, kol)
                           rooster.Children.Add(k)
                       End Sub
        koptekst("", 0) : koptekst("Nummer", 1) : koptekst("Klant", 2)
        koptekst("Incl. btw", 3) : koptekst(Vt("Naar", "ontvanger"), 4)
        ' rij is incremented before use, so data rows start at 1, below the header row.
        Dim rij As Integer = 0
        For Each r In regels
            rij += 1
            rooster.RowDefinitions.Add(New RowDefinition(GridLength.Auto))
            Dim f = r.Factuur
            ' Invoices already on Peppol also get a Waarom, so they are disabled; invoices sent
            ' only by mail start unchecked but can be ticked again.
            Dim al = f IsNot Nothing AndAlso (f.IsVerstuurd OrElse f.IsNaarPeppol)
            If r.Waarom = "" AndAlso f IsNot Nothing AndAlso f.IsNaarPeppol _
            Then r.Waarom = Vt("al via Peppol verstuurd")
            ' A reason replaces the whole text; otherwise the column shows the mail address, or
            ' the Peppol/no-address hint, and the " · al verstuurd" suffix is added only in this
            ' no-reason branch.
            Dim ontvanger As String = If(r.Waarom <> "", r.Waarom,
                If(r.Mail Is Nothing OrElse r.Mail.Aan.Trim = "",
                   Vt("Peppol, of: geen e-mailadres"), r.Mail.Aan) &
                (If(al, Vt(" · al verstuurd"), "")))
            ' The box is checked only when there is no reason and nothing was sent yet, and it is
            ' enabled only when there is no reason.
            r.Vink = New CheckBox() With {.IsChecked = (r.Waarom = "" AndAlso
                          Not al), .IsEnabled = (r.Waarom = ""),
                                          .VerticalAlignment = VerticalAlignment.Top}
            ' The lambda is created again in each iteration and reads rij when called, so its
            ' controls land in the current row.
            Dim plaats = Sub(c As Control, kol As Integer)
                           Grid.SetColumn(c, kol) : Grid.SetRow(c, rij)
                           rooster.Children.Add(c)
                       End Sub
            plaats(r.Vink, 0)
            plaats(New TextBlock() With {.Text = r.Nummer &
                    If(r.Soort = FactuurSoort.Crediteren,
                    Vt(" (CN)"), ""),
                    .Margin = New Thickness(6, 4, 12, 4)}, 1)
            ' The null-conditional on the cast yields an empty name when the invoice could not be
            ' loaded.
            plaats(New TextBlock() With {.Text = If(CType(f, Verkoopdocument)?.Naam, ""),
                    .TextWrapping = TextWrapping.Wrap,
                    .Margin = New Thickness(6, 4, 12, 4)}, 2)
            plaats(New TextBlock() With {.Text = If(f Is Nothing, "",
                    Fmt.Prijs(CType(f, Verkoopdocument).TotaalIncl)),
                    .HorizontalAlignment = HorizontalAlignment.Right,
                    .Margin = New Thickness(6, 4, 12, 4)}, 3)
            Dim ontvangerTekst As New TextBlock() With {.Text = ontvanger,
                    .TextWrapping = TextWrapping.Wrap,
                    .Margin = New Thickness(6, 4, 0, 4)}
            ' Rows with a reason or already sent get the "Muted" resource colour through a
            ' binding, so the colour follows later resource changes.
            If r.Waarom <> "" OrElse al _
            Then ontvangerTekst.Bind(TextBlock.ForegroundProperty,
                    ontvangerTekst.GetResourceObservable("Muted"))
            plaats(ontvangerTekst, 4)
        Next
        p.Children.Add(New ScrollViewer() With {.Content = rooster,
                                                .MaxHeight = 380})
        ' Both radio buttons share GroupName "hoe", and peppolFout decides which of the two is
        ' preselected.
        Dim peppolKeuze As New RadioButton() With {
            .GroupName = "hoe", .IsChecked = (peppolFout = ""),
            .IsEnabled = (peppolFout = ""),
            .Content = "Via Peppol waar de klant bereikbaar is, " &
                  "anders per e-mail"}
        Dim mailKeuze As New RadioButton() With {
            .GroupName = "hoe", .IsChecked = (peppolFout <> ""),
            .Content = "Alles per e-mail"}
        p.Children.Add(peppolKeuze)
        If peppolFout <> "" _
        Then p.Children.Add(New TextBlock() With {.Text = Vt("Peppol: ") &
                       peppolFout, .FontSize = 12,
                       .TextWrapping = TextWrapping.Wrap})
        p.Children.Add(mailKeuze)
        ' When direct sending is not available, the checkbox is unchecked and disabled, so mails
        ' can only be prepared.
        Dim direct As Boolean = Mailprogramma.KanDirectVersturen()
        Dim meteenKeuze As New CheckBox() With {.IsChecked = direct,
                                          .IsEnabled = direct,
            .Content = If(direct,
                "Mails meteen versturen (anders staat elke mail klaar " &
                "in je mailprogramma)",
                "Mails klaarzetten in je mailprogramma (meteen versturen " &
                "kan enkel met de klassieke Outlook)")}
        p.Children.Add(meteenKeuze)
        ' Only button index 1, "Versturen", goes on; closing or cancelling returns an empty
        ' string.
        If Await Dialoog.ToonAsync(vanaf, VtF($"{Lijstacties.Aantal("Facturen", regels.Count)} versturen"),
               p, 900, "Annuleren", "Versturen") <> 1 _
        Then Return ""

        ' The selection is read from the checkboxes after the dialog closes; a null state counts
        ' as not chosen.
        Dim gekozen = regels.Where(Function(x) x.Vink.IsChecked.GetValueOrDefault()).ToList()
        If gekozen.Count = 0 Then Return ""
        Dim perPeppol As Boolean = peppolKeuze.IsChecked.GetValueOrDefault()
        Dim meteenVersturen As Boolean = meteenKeuze.IsChecked.GetValueOrDefault()
        Dim totPerPeppol As Integer = 0, totPerMail As Integer = 0, totKlaar As Integer = 0
        Dim mislukt As New List(Of String)
        ' This flag makes KlaarVoorAsync run once, just before the first mail, and not at all when
        ' every row goes through Peppol or fails earlier.
        Dim mailVoorstelGeladen As Boolean = False
        For Each r In gekozen
            Dim f = r.Factuur
            Try
                ' The PDF is made for every chosen row; Peppol gets its path and mail gets a copy.
                ' A PDF error records the row as failed and moves on.
                Dim afdruk = Await d.Afdrukken.PdfAsync(r.PdfSoort, r.Nummer, Documentopties.Afdrukopties(r.PdfSoort))
                If afdruk.Fout <> "" Then mislukt.Add($"{r.Nummer} (PDF: {afdruk.Fout})") : Continue For
                Dim perPeppolGelukt As Boolean = False, perPeppolFout As String = ""
                If perPeppol AndAlso Not f.IsNaarPeppol Then
                    ' If the first attempt finds no recipient, OntvangerAsync checks the relation.
                    ' When it is reachable the same send is tried once more; otherwise the reason
                    ' becomes "niet op Peppol".
                    Dim peppolUitkomst = Await d.Peppol.VerstuurAsync(r.Nummer, r.Soort, afdruk.PdfPad)
                    If peppolUitkomst.GeenOntvanger Then
                        Dim ontv = Await d.Peppol.OntvangerAsync(CType(f, Verkoopdocument).RelatieId)
                        If ontv.Bereikbaar Then
                            peppolUitkomst = Await d.Peppol.VerstuurAsync(r.Nummer, r.Soort, afdruk.PdfPad)
                        Else
                            perPeppolFout = Vt("niet op Peppol")
                        End If
                    End If
                    ' A retry that again finds no recipient counts as a failure. A reason set
                    ' earlier is kept over peppolUitkomst.Fout.
                    If peppolUitkomst.Fout = "" AndAlso Not peppolUitkomst.GeenOntvanger Then
                        perPeppolGelukt = True
                    ElseIf perPeppolFout = "" Then
                        perPeppolFout = peppolUitkomst.Fout
                    End If
                End If
                ' A Peppol success is counted, reported through SlackMeldingen, and skips the mail
                ' path.
                If perPeppolGelukt Then
                    totPerPeppol += 1
                    SlackMeldingen.Meld(d, "FactuurVerstuurd", $"Factuur {r.Nummer} voor " &
                         $"{CType(f, Verkoopdocument).Naam} " &
                         $"({Fmt.Prijs(CType(f, Verkoopdocument).TotaalIncl)} " &
                         $"incl. btw) via Peppol verstuurd.")
                    Continue For
                End If
                ' Everything not sent through Peppol falls back to mail. Without an address the
                ' Peppol reason is joined in, for example "F17 (niet op Peppol en geen
                ' e-mailadres)".
                Dim mail = r.Mail
                If mail Is Nothing OrElse mail.Aan.Trim = "" Then
                    mislukt.Add(VtF($"{r.Nummer} ({If(perPeppolFout <> "", perPeppolFout & Vt(" en "), "")}geen e-mailadres)"))
                    Continue For
                End If
                ' Each attachment gets its own GUID-named temp folder, so equal Bestandsnaam
                ' values never clash. The file is named Bestandsnaam, or the number if that is
                ' empty, plus ".pdf", and the copy overwrites.
                Dim map = System.IO.Path.Combine(System.IO.Path.GetTempPath(),
                         "PrivoNix", "bijlage-" & Guid.NewGuid().ToString("N"))
                System.IO.Directory.CreateDirectory(map)
                Dim pad = System.IO.Path.Combine(map,
                         If(mail.Bestandsnaam <> "", mail.Bestandsnaam,
                            r.Nummer) & ".pdf")
                System.IO.File.Copy(afdruk.PdfPad, pad, True)
                If Not mailVoorstelGeladen _
                Then Await Mailprogramma.KlaarVoorAsync(meteenVersturen) : mailVoorstelGeladen = True
                ' A direct send counts as per e-mail; otherwise the mail is opened in the mail
                ' program and counts as klaargezet.
                If meteenVersturen Then
                    Mailprogramma.Verstuur(mail,
                        New String() {pad}.Concat(mail.ExtraBijlagen))
                    totPerMail += 1
                Else
                    Mailprogramma.Open(mail, New String() {pad}.Concat(
                                       mail.ExtraBijlagen))
                    totKlaar += 1
                End If
                ' In both mail modes the document is marked as sent and AutomatischBewaren
                ' receives the copied PDF path.
                Await d.Versturen.AlsVerstuurdAsync(r.PdfSoort, r.Nummer)
                Await AutomatischBewaren.NaVersturenAsync(d, r.PdfSoort,
                        r.Nummer, pad)
                ' The notification goes out only for direct sends, not for prepared mails.
                If meteenVersturen _
                Then SlackMeldingen.Meld(d, "FactuurVerstuurd", $"{If(r.Soort = FactuurSoort.Crediteren, "Creditnota", "Factuur")} {r.Nummer} " &
                         $"voor {CType(f, Verkoopdocument).Naam} " &
                         $"({Fmt.Prijs(CType(f, Verkoopdocument).TotaalIncl)} " &
                         $"incl. btw) per e-mail verstuurd.")
            Catch ex As Exception
                ' Any exception for a row is recorded with its message, and the loop continues
                ' with the next row.
                mislukt.Add($"{r.Nummer} ({ex.Message})")
            End Try
        Next

        Dim onderdelen As New List(Of String)
        ' Only non-zero totals are listed; for 3 via Peppol and 2 by mail the message is
        ' "Verstuurd: 3 via Peppol, 2 per e-mail."
        If totPerPeppol > 0 Then _
            onderdelen.Add(VtF($"{totPerPeppol} via Peppol"))
        If totPerMail > 0 Then _
            onderdelen.Add(VtF($"{totPerMail} per e-mail"))
        If totKlaar > 0 Then _
            onderdelen.Add(VtF($"{totKlaar} klaargezet in je mailprogramma"))
        Dim slotmelding As String = If(
            onderdelen.Count = 0, Vt("Er is niets verstuurd."),
            Vt("Verstuurd: ") & String.Join(", ", onderdelen) & ".")
        ' At most 10 failures are listed; with 13 failures the first 10 appear, followed by " en
        ' nog 3".
        If mislukt.Count > 0 Then slotmelding &= Vt(" Niet gelukt: ") & String.Join("; ", mislukt.Take(10)) & If(mislukt.Count > 10, VtF($" en nog {mislukt.Count - 10}"), "") & "."
        Return slotmelding
    End Function

End Module
