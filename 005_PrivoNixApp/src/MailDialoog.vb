' Builds two Avalonia dialogs: a review form for an outgoing mail and an editor for the mail
' signature. NakijkenAsync fills its fields from a MailBericht and shows the form through
' Dialoog.ToonAsync in a loop until the choice passes its check. It then writes the edited values
' back into that same MailBericht. HandtekeningBewerkenAsync starts from the saved signature, and
' its logo button appends an embedded image to the editor. Instellingen.BewaarHandtekening is
' called only when the user presses Bewaren.
Imports Avalonia.Controls
Imports Avalonia.Layout
Imports Avalonia.Media
Imports PrivoNix.Afdrukken

''' <summary>Het inkijkscherm vóór het versturen: je kan alles nog
''' aanpassen en kiest daarna tussen meteen versturen of openen in het
''' mailprogramma.</summary>
Public Module MailDialoog

    ''' <summary>
    ''' NakijkenAsync maps the button index to these values: 2 gives Versturen, 1 gives Openen and
    ''' any other index gives Annuleren.
    ''' </summary>
    Public Enum MailKeuze
        Annuleren
        Openen
        Versturen
    End Enum

    ''' <summary>
    ''' Stacks a label above the control, so each form row has the same layout.
    ''' </summary>
    Private Function Rij(label As String, c As Control) As Control
        Dim sp As New StackPanel With {.Spacing = 4}
        sp.Children.Add(Kaart.CreateTextBlock(label, "FieldLabel"))
        sp.Children.Add(c)
        Return sp
    End Function

    ''' <summary>Toont de invulstrook van de mail. Geeft <see cref="MailKeuze.Versturen"/>
    ''' bij "Nu versturen" (meteen versturen), <see cref="MailKeuze.Openen"/>
    ''' om het mailprogramma te openen, <see cref="MailKeuze.Annuleren"/> bij
    ''' annuleren. Zonder e-mailadres opent het scherm bij "Nu versturen" opnieuw.</summary>
    Public Async Function NakijkenAsync(vanaf As Control, m As MailBericht) _
            As Task(Of MailKeuze)
        ' Mailprogramma.Voorbereiden runs before the dialog is built, but only when
        ' NieuweOutlookAan returns False.
        If Not Mailprogramma.NieuweOutlookAan() Then Mailprogramma.Voorbereiden()

        ' Alle velden uit het bericht: de gebruiker past gerust aan;
        ' een lege afzender betekent: mail uit zijn gewone account.
        Dim invAan As New TextBox With {
            .Text = m.Aan, .Watermark = "e-mailadres; meerdere gescheiden door ;"}
        Dim invCc As New TextBox With {.Text = m.Cc}
        Dim invBcc As New TextBox With {.Text = m.Bcc}
        Dim invOnderwerp As New TextBox With {.Text = m.Onderwerp}
        Dim editor As New HtmlEditor With {
            .Html = m.Html, .Height = 280, .Velden = MailVelden.Alle}
        Dim invBestand As New TextBox With {.Text = m.Bestandsnaam}

        Dim sp As New StackPanel With {.Spacing = 6, .Width = 620}

        ' Waarschuwing bovenaan als de taal niet klopt.
        If If(m.TaalMelding, "") <> "" Then
            ' A Nothing TaalMelding counts as empty. When a warning is set, it replaces the softer
            ' language note in the ElseIf branch, so the two never appear together.
            Dim w As New TextBlock With {.Text = "⚠ " & m.TaalMelding,
                .TextWrapping = TextWrapping.Wrap,
                .FontWeight = FontWeight.SemiBold,
                .Foreground = New SolidColorBrush(Color.Parse("#B45309"))}
            sp.Children.Add(New Border With {.Child = w,
                .Padding = New Avalonia.Thickness(8, 6),
                .CornerRadius = New Avalonia.CornerRadius(4),
                .Background = New SolidColorBrush(Color.Parse("#FEF3C7")),
                .BorderBrush = New SolidColorBrush(Color.Parse("#F59E0B")),
                .BorderThickness = New Avalonia.Thickness(1)})
        ElseIf m.Taal > 1 Then
            ' Anders nog een zacht bericht dat het document zelf in een
            ' andere taal is.
            Dim taalNaam = VertaalFuncties.Vt(Documenten.Documenttaal.Naam(m.Taal), "taal")
            sp.Children.Add(Kaart.CreateTextBlock(VertaalFuncties.VtF(
                $"Deze mail is in het {taalNaam}, de taal van het document."),
                                    "Muted"))
        End If

        ' De afzender staat enkel in beeld als het bericht er een heeft;
        ' Outlook controleert de rechten op dat adres.
        Dim invAfzender As New TextBox With {.Text = m.Afzender,
            .Watermark = "leeg = je gewone account"}
        If If(m.Afzender, "") <> "" Then
            ToolTip.SetTip(invAfzender,
                           "Outlook verstuurt met het account met dit adres, " &
                           "of anders namens dit adres (daarvoor moet je rechten " &
                           "hebben op die mailbox). Maak het veld leeg om met " &
                           "je gewone account te versturen.")
            sp.Children.Add(Rij(
                VertaalFuncties.Vt("Van", "mail") &
                If(If(m.AfzenderUitleg, "") <> "",
                   $" ({m.AfzenderUitleg})", ""),
                invAfzender))
        End If
        sp.Children.Add(Rij("Aan", invAan))
        ' The grid has two equal star columns with a fixed 12-pixel gap. Cc sits in the default
        ' column 0 and Bcc is placed in column 2.
        Dim ccBccRij As New Grid With {.ColumnDefinitions = New ColumnDefinitions("*,12,*")}
        ccBccRij.Children.Add(Rij("Cc", invCc))
        Dim bccRij = Rij("Bcc", invBcc)
        Grid.SetColumn(bccRij, 2)
        ccBccRij.Children.Add(bccRij)
        sp.Children.Add(ccBccRij)
        sp.Children.Add(Rij("Onderwerp", invOnderwerp))
        sp.Children.Add(Rij("Tekst", editor))
        sp.Children.Add(Rij("Naam van de PDF (zonder .pdf)", invBestand))

        ' Only when direct sending is possible is the third button offered, so a button index of 2
        ' cannot occur otherwise.
        Dim direct = Mailprogramma.KanDirectVersturen()
        Dim uitleg = Kaart.CreateTextBlock(
            VertaalFuncties.Vt(If(direct,
                "Nu versturen: de mail vertrekt meteen via Outlook, met je " &
                "handtekening en de PDF als bijlage (hij staat daarna in " &
                "Verzonden items). Openen in mailprogramma: je ziet hem eerst " &
                "nog en verstuurt hem zelf. ",
                "De mail opent daarna in je mailprogramma, met de PDF als " &
                "bijlage: daar kun je nog alles aanpassen en verstuur je hem " &
                "zelf. Meteen versturen kan enkel met Outlook op deze pc. ")) &
            VertaalFuncties.Vt("Het document wordt als verstuurd gemarkeerd, " &
            "zoals in TALTENIX.") &
            If(Mailprogramma.NieuweOutlookAan() AndAlso
               String.IsNullOrWhiteSpace(Instellingen.Huidig.Handtekening),
               VertaalFuncties.Vt(" Tip: de nieuwe Outlook zet je handtekening " &
                    "er niet onder. Stel ze één keer in bij Instellingen › " &
                    "Handtekening onder mails."), ""), "Muted")
        uitleg.TextWrapping = TextWrapping.Wrap
        sp.Children.Add(uitleg)
        Dim knoppen() = If(direct,
            New String() {"Annuleren", "Openen in mailprogramma", "Nu versturen"},
            New String() {"Annuleren", "Openen in mailprogramma"})
        Dim keuze As MailKeuze
        Do
            ' Each pass shows the same StackPanel, so text typed before a rejected attempt stays
            ' in the fields.
            Dim knop = Await Dialoog.ToonAsync(vanaf, "E-mail versturen", sp,
                                               700, knoppen)
            keuze = If(knop = 2, MailKeuze.Versturen,
                       If(knop = 1, MailKeuze.Openen, MailKeuze.Annuleren))

            ' Meteen versturen vraagt een e-mailadres: zonder @ een melding
            ' in het veld, en het scherm opent opnieuw.
            If keuze = MailKeuze.Versturen AndAlso
               Not (If(invAan.Text, "")).Contains("@"c) Then
                ' The check only looks for an '@' character: "jan" fails and "a@" passes. The
                ' watermark is replaced by a hint for the next pass.
                invAan.Watermark = "Vul eerst een e-mailadres in om meteen " &
                    "te versturen"
                ' The panel is detached from the previous dialog's container before it is shown
                ' again, because an Avalonia control can have only one parent. If that parent is
                ' not a Panel, nothing is removed.
                TryCast(sp.Parent, Panel)?.Children.Remove(sp)
                Continue Do
            End If

            Exit Do
        Loop
        ' On cancel, m is returned to the caller untouched, so none of the edits leak into the
        ' message.
        If keuze = MailKeuze.Annuleren Then Return keuze

        ' Every text field is copied back trimmed, and Nothing becomes an empty string.
        m.Afzender = (If(invAfzender.Text, "")).Trim()
        m.Aan = (If(invAan.Text, "")).Trim()
        m.Cc = (If(invCc.Text, "")).Trim()
        m.Bcc = (If(invBcc.Text, "")).Trim()
        m.Onderwerp = (If(invOnderwerp.Text, "")).Trim()
        ' The HTML is read from the editor asynchronously, so the returned value includes edits
        ' made in the editor.
        m.Html = Await editor.HaalHtmlAsync()
        ' A blank or whitespace-only file name keeps the previous Bestandsnaam instead of clearing
        ' it.
        m.Bestandsnaam = If(String.IsNullOrWhiteSpace(invBestand.Text),
                             m.Bestandsnaam, invBestand.Text.Trim())
        Return keuze
    End Function

    ''' <summary>De mailhandtekening onder elke mail: een editor waarin je
    ''' ze typt of uit Outlook plakt, plus "Logo toevoegen" om een logo in
    ''' te bedden (hooguit 300 kB, met een breedte van hooguit 240 pixel).</summary>
    Public Async Function HandtekeningBewerkenAsync(vanaf As Control) As Task
        ' The editor is seeded with the stored signature HTML. Nothing is written back unless
        ' Bewaren is pressed.
        Dim editor As New HtmlEditor With {
            .Html = Instellingen.Huidig.Handtekening, .Height = 260}
        Dim sp As New StackPanel With {.Spacing = 8, .Width = 620}
        Dim uitleg = Kaart.CreateTextBlock(
            "Typ je handtekening, of kopieer ze uit Outlook (Instellingen › " &
            "Accounts › Handtekeningen) en plak ze hier. Ze komt onder elke " &
            "mail die het ERP in de nieuwe Outlook opent. Een logo plakken " &
            "lukt niet (Outlook geeft enkel een link naar zijn eigen " &
            "opslag): voeg het toe met Logo toevoegen.", "Muted")
        uitleg.TextWrapping = TextWrapping.Wrap
        sp.Children.Add(uitleg)
        Dim logoKnop As New Button With {.Content = "Logo toevoegen…"}
        logoKnop.Classes.Add("Secondary")
        ToolTip.SetTip(logoKnop, "Een afbeelding (PNG, JPG, GIF; andere " &
            "zoals WebP worden een PNG; hooguit 300 kB) onderaan de " &
            "handtekening. Verwijderen: klik erop in de tekst en druk " &
            "Delete.")
        Dim melding = Kaart.CreateTextBlock("", "Muted")
        ' The handler picks a single image file and reads it fully into memory. It converts the
        ' image to PNG if needed, checks its size and appends it as a data-URI img tag. Each early
        ' exit leaves a message in melding, except when there is no TopLevel or the picker is
        ' cancelled, which end silently.
        AddHandler logoKnop.Click, Async Sub(s, e)
            Dim top = TopLevel.GetTopLevel(vanaf)
            If top Is Nothing Then Return
            Dim keuzes = Await top.StorageProvider.OpenFilePickerAsync(
                New Avalonia.Platform.Storage.FilePickerOpenOptions With {
                    .Title = "Logo voor de handtekening",
                    .AllowMultiple = False,
                    .FileTypeFilter = {New Avalonia.Platform.Storage.FilePickerFileType(
                        "Afbeelding") With {
                        .Patterns = {"*.png", "*.jpg", "*.jpeg", "*.gif",
                                     "*.webp", "*.bmp"}}}})
            ' A cancelled picker returns Nothing or an empty list. Both end the handler without
            ' changing the editor.
            If keuzes Is Nothing OrElse keuzes.Count = 0 Then Return
            Dim data As Byte()
            Using lees = Await keuzes(0).OpenReadAsync()
                Using buf As New IO.MemoryStream()
                    Await lees.CopyToAsync(buf)
                    data = buf.ToArray()
                End Using
            End Using
            ' Een afbeelding die niet herkend wordt (bv. WebP) wordt
            ' omgezet naar PNG.
            Dim info = Mailprogramma.Afbeelding(data)
            ' Item1 is used as the media type in the data URI and Item2 as the image width. An
            ' empty Item1 means the bytes were not recognised.
            If info.Item1 = "" Then
                Try
                    Using buf As New IO.MemoryStream(data)
                        Using bm As New Avalonia.Media.Imaging.Bitmap(buf)
                            Using uit As New IO.MemoryStream()
                                ' The image is decoded with Avalonia's Bitmap and saved again as
                                ' PNG, and the new bytes are checked a second time.
                                bm.Save(uit)
                                data = uit.ToArray()
                            End Using
                        End Using
                    End Using
                    info = Mailprogramma.Afbeelding(data)
                Catch
                    ' If decoding fails, the result is reset to an empty type, so the check below
                    ' reports an unreadable file.
                    info = ("", 0)
                End Try
            End If
            If info.Item1 = "" Then
                melding.Text = "Dit bestand kan ik niet als afbeelding lezen."
                Return
            End If
            ' The limit is 300 × 1024 = 307200 bytes. It is checked after any PNG conversion, so
            ' it applies to the bytes that are actually embedded. Base64 makes the embedded text
            ' about a third larger.
            If data.Length > 300 * 1024 Then
                melding.Text = "Het logo is groter dan 300 kB: maak het " &
                    "kleiner (een logo in een mail is meestal 10 à 50 kB)."
                Return
            End If
            ' De breedte: hooguit 240 pixel, zodat een groot logo niet
            ' doodgroot in de mail staat; 200 als de breedte onbekend is.
            Dim breed As Integer =
                If(info.Item2 > 0, Math.Min(info.Item2, 240), 200)
            ' Example widths: an 800-pixel logo gets width 240, a 120-pixel logo keeps 120, and an
            ' unknown width of 0 gets 200.
            Dim logoHtml =
                $"<p><img src=""data:{info.Item1};base64," &
                $"{System.Convert.ToBase64String(data)}"" width=""{breed}"" " &
                $"alt=""logo""></p>"
            ' The logo is appended to the editor's current HTML rather than to the saved setting,
            ' so unsaved typing is kept. Each click adds one more image.
            editor.Html = Await editor.HaalHtmlAsync() & logoHtml
            melding.Text = "Logo toegevoegd. Vergeet niet te bewaren."
        End Sub
        Dim logoRij As New StackPanel() With {
            .Orientation = Orientation.Horizontal, .Spacing = 8}
        logoRij.Children.Add(logoKnop)
        logoRij.Children.Add(melding)
        melding.VerticalAlignment = VerticalAlignment.Center
        sp.Children.Add(logoRij)
        sp.Children.Add(editor)
        Dim keuze = Await Dialoog.ToonAsync(vanaf, "Handtekening onder mails",
            sp, 700, {"Annuleren", "Bewaren"})
        ' Only index 1 (Bewaren) saves. Cancelling also throws away any logos added during this
        ' dialog.
        If keuze <> 1 Then Return
        Instellingen.BewaarHandtekening(Await editor.HaalHtmlAsync())
    End Function

End Module
