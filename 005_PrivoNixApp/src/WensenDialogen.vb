' Builds the modal dialogs of the wishes screen: showing a new read key once, creating a customer
' with its key, submitting a wish, and reviewing a wish. Each public function assembles a
' StackPanel from the small helpers, then loops on Dialoog.ToonAsync. A result of 1 means the
' confirm button was pressed; any other result returns the cancel value. A failed local check or a
' WensenFout from the service writes the error line and shows the same panel again, so typed input
' is kept. In the submit dialog, typing a title drives ToonGelijkaardige, which lists up to three
' similar wishes from v.Alle.
Option Strict On

Imports Avalonia.Controls
Imports Avalonia.Interactivity
Imports Avalonia.Layout
Imports Avalonia.Media
Imports PrivoNix.Wensen

''' <summary>Terwijl je een wens intikt, duiken gelijkaardige bestaande wensen op: liever
'''      één stem dan tien dubbele wensen.</summary>
Public NotInheritable Class WensenDialogen

    ''' <summary>
    ''' Title words that would match almost any wish, so they must not count as evidence of a
    ''' duplicate; they are compared ignoring case and are used only by ToonGelijkaardige.
    ''' </summary>
    Private Shared ReadOnly Stopwoorden As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "voor", "naar", "kunnen", "willen", "graag", "moet", "moeten", "zodat",
        "worden", "wordt", "niet", "deze", "door", "alle", "eigen", "onze", "zelf",
        "erp", "taltenix", "met", "een", "het", "van", "ook", "bij", "als", "dan",
        "wat", "hoe", "per", "meer", "nieuwe", "nieuw"}

#Region "Opbouw"
    ''' <summary>
    ''' Only shared members are used, so the private constructor prevents instances.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Puts a caption styled "FieldLabel" above the given control, 4 pixels apart, so every form
    ''' field gets the same label layout.
    ''' </summary>
    Private Shared Function Veld(label As String, c As Control) As Control
        Dim paneel As New StackPanel With {.Spacing = 4}
        paneel.Children.Add(Kaart.CreateTextBlock(label, "FieldLabel"))
        paneel.Children.Add(c)
        Return paneel
    End Function

    ''' <summary>
    ''' Multi-line input with a fixed height, wrapping, Enter allowed for new lines, and a hard
    ''' MaxLength cap on what the user can type.
    ''' </summary>
    Private Shared Function Meerregelig(tekst As String, hoogte As Double, max As Integer, watermerk As String) As TextBox
        Return New TextBox With {.Text = tekst, .AcceptsReturn = True,
                                 .TextWrapping = TextWrapping.Wrap, .Height = hoogte,
                                 .MaxLength = max, .Watermark = watermerk}
    End Function

    ''' <summary>
    ''' Red error line that starts hidden and only appears once ToonFout gives it text.
    ''' </summary>
    Private Shared Function Foutregel() As TextBlock
        Return New TextBlock With {.Foreground = Thema.Borstel("#C53030"),
                                   .TextWrapping = TextWrapping.Wrap, .IsVisible = False}
    End Function

    Private Shared Sub ToonFout(regel As TextBlock, tekst As String)
        regel.Text = tekst
        ' An empty text hides the line again; in VB a Nothing string also compares equal to "", so
        ' it hides too.
        regel.IsVisible = (tekst <> "")
    End Sub
#End Region

#Region "Gelijkaardige wensen"
    ''' <summary>Duidt de titel en zoekt de drie meest gelijkaardige bestaande wensen,
    '''      zodat een idee niet dubbel ingediend wordt.</summary>
    Private Shared Sub ToonGelijkaardige(v As WensenView, titel As String, paneel As StackPanel)
        ' Rebuilt from scratch on every title change, so results from the previous keystroke never
        ' linger.
        paneel.Children.Clear()
        ' Lowercases and splits the title on spaces and punctuation, keeping distinct words of at
        ' least 4 letters that are not stop words; "Werkbon laten tekenen op de tablet" gives
        ' werkbon, laten, tekenen, tablet.
        Dim woorden As List(Of String) = If(titel, "").ToLowerInvariant.
            Split(New Char() {" "c, ","c, "."c, "-"c, "/"c, "("c, ")"c}, StringSplitOptions.RemoveEmptyEntries).
            Where(Function(x) x.Length >= 4 AndAlso Not Stopwoorden.Contains(x)).Distinct.ToList
        ' Nothing meaningful typed yet, so no suggestions are shown.
        If woorden.Count = 0 Then
            paneel.IsVisible = False
            Return
        End If
        ' A wish needs at least two matching words, or one when the title yields only one word; 4
        ' words need 2 hits, 1 word needs 1.
        Dim nodigeTreffers As Integer = Math.Min(2, woorden.Count)
        ' Candidates are published wishes that are not merged, plus the user's own wishes whatever
        ' their state. Hits count title words found as substrings of title plus description, so
        ' "werkbon" also matches "werkbonnen". The most hits win, ties go to the most votes, and
        ' at most 3 are kept.
        Dim gelijkaardige = v.Alle.
            Where(Function(x) (x.Gepubliceerd AndAlso x.Status <> WensStatus.Samenvoegt) OrElse x.Eigen).
            Select(Function(x) (wens:=x, tp:=woorden.Where(Function(wd) (x.Titel & " " & x.Omschrijving).Contains(wd, StringComparison.CurrentCultureIgnoreCase)).Count)).
            Where(Function(x) x.tp >= nodigeTreffers).
            OrderByDescending(Function(x) x.tp).ThenByDescending(Function(x) x.wens.Stemmen).
            Take(3).ToList
        ' No wish reaches the threshold, so the panel stays out of the layout.
        If gelijkaardige.Count = 0 Then
            paneel.IsVisible = False
            Return
        End If
        paneel.Children.Add(Kaart.CreateTextBlock("Bestaat dit al? Stem dan liever op die wens:", "Muted"))
        For Each x In gelijkaardige
            Dim g = x.wens
            ' Shows the vote count, the title and the translated status text, so the user can
            ' judge whether to vote instead of submitting.
            Dim knop As Button = New Button With {
                .Content = VertaalFuncties.VtF($"▲ {g.Stemmen}  ·  {g.Titel}  ({VertaalFuncties.Vt(g.StatusTekst)})"),
                .HorizontalAlignment = HorizontalAlignment.Left}
            knop.Classes.Add("Ghost")
            ' The click handler opens the wish by this id.
            Dim id As Integer = g.Id
            AddHandler knop.Click, Sub(s, e)
                                       ' Presses the dialog's "Annuleren" button before opening
                                       ' the existing wish; in NieuweWensAsync any result other
                                       ' than 1 makes the submit loop return 0.
                                       Dialoog.KlikKnop(v, "Annuleren")
                                       v.ToonWens(id)
                                   End Sub
            paneel.Children.Add(knop)
        Next
        ' Made visible only after at least one button has been added.
        paneel.IsVisible = True
    End Sub
#End Region

#Region "Klant"
    ''' <summary>De eerste (en enige) keer dat Taltenix de leessleutel toont. Taltenix
    '''      bewaart enkel de vingerafdruk: kwijt = nieuwe sleutel.</summary>
    Public Shared Async Function ToonSleutelAsync(vanaf As Control, bedrijf As String, sleutel As String) As Task
        ' Read-only so the key can be selected and copied but not altered; the monospace font
        ' keeps similar-looking characters apart.
        Dim tekstvak As New TextBox With {.Text = sleutel, .IsReadOnly = True,
                                          .FontFamily = New FontFamily("Consolas, Cascadia Mono, monospace"),
                                          .FontSize = 17, .HorizontalContentAlignment = HorizontalAlignment.Center}
        Dim melding As TextBlock = Kaart.CreateTextBlock("", "Muted")
        Dim knop As Button = New Button With {.Content = "Kopiëren"}
        knop.Classes.Add("Secondary")
        ' The clipboard is taken from the top-level window that holds vanaf; without one, the
        ' click does nothing and no confirmation appears.
        AddHandler knop.Click, Async Sub(s, e)
                                   Dim klembord = TopLevel.GetTopLevel(vanaf)?.Clipboard
                                   If klembord Is Nothing Then Return
                                   Await klembord.SetTextAsync(sleutel)
                                   ' Confirmation is shown only after the text has been placed on
                                   ' the clipboard.
                                   melding.Text = VertaalFuncties.Vt("Gekopieerd.")
                               End Sub
        Dim rij As New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 10}
        rij.Children.Add(knop)
        melding.VerticalAlignment = VerticalAlignment.Center
        rij.Children.Add(melding)
        Dim uitleg As TextBlock = Kaart.CreateTextBlock("Geef deze sleutel aan de klant. Hij vult " &
            "ze één keer in bij Beheer › Bedrijfsinstellingen › Extensies › Wensen en " &
            "ideeën. Ze wordt maar één keer getoond: Taltenix bewaart enkel een " &
            "vingerafdruk. Kwijt? Maak dan een nieuwe.", "Muted")
        uitleg.TextWrapping = TextWrapping.Wrap
        Dim paneel As New StackPanel With {.Spacing = 10, .Width = 520}
        paneel.Children.Add(tekstvak)
        paneel.Children.Add(rij)
        paneel.Children.Add(uitleg)
        ' Single "Klaar" button; the result is not inspected because there is nothing to confirm.
        Await Dialoog.ToonAsync(vanaf, VertaalFuncties.VtF($"Sleutel voor {bedrijf}"), paneel, 600, "Klaar")
    End Function

    ''' <summary>Maakt een nieuwe klant en haar leessleutel aan. Geeft de sleutel terug,
    '''      of Nothing bij annuleren.</summary>
    Public Shared Async Function NieuweKlantAsync(v As WensenView) As Task(Of WensSleutel)
        ' Limits of 200, 200 and 1000 characters on name, contact and remark are enforced by the
        ' text boxes themselves.
        Dim bedrijf As New TextBox With {.MaxLength = 200, .Watermark = "Naam van het klantbedrijf"}
        Dim contact As New TextBox With {.MaxLength = 200, .Watermark = "Wie bij de klant (optioneel)"}
        Dim kenmerk As New TextBox With {.MaxLength = 1000, .Watermark = "Bv. TALTENIX-klantnummer, database (optioneel)"}
        Dim beheer As New CheckBox With {.Content = "Beheerder (Taltenix): ziet en beoordeelt alles"}
        Dim fout As TextBlock = Foutregel()

        Dim paneel As New StackPanel With {.Spacing = 10, .Width = 480}
        paneel.Children.Add(Veld("Bedrijf", bedrijf))
        paneel.Children.Add(Veld("Contact", contact))
        paneel.Children.Add(Veld("Opmerking", kenmerk))
        paneel.Children.Add(beheer)
        paneel.Children.Add(fout)

        Do
            ' Button index 1 is "Sleutel maken"; cancel or closing the dialog returns Nothing,
            ' with no customer created.
            If Await Dialoog.ToonAsync(v, "Klant en sleutel", paneel, 560, "Annuleren", "Sleutel maken") <> 1 Then Return Nothing
            ' The company name is the only required field; a name of only spaces counts as empty.
            If If(bedrijf.Text, "").Trim = "" Then
                ToonFout(fout, VertaalFuncties.Vt("Geef de naam van het bedrijf."))
                Continue Do
            End If
            Try
                ' Values are trimmed and empty optional fields become "", and an indeterminate
                ' admin checkbox counts as False. The key from the service is returned directly,
                ' which ends the loop.
                Return Await v.Dienst.Wensen.KlantNieuwAsync(bedrijf.Text.Trim, If(contact.Text, "").Trim, If(kenmerk.Text, "").Trim, beheer.IsChecked.GetValueOrDefault)
            Catch ex As WensenFout
                ToonFout(fout, WensenTeksten.Uitleg(ex))
            End Try
        Loop
    End Function
#End Region

#Region "Indienen"
    ''' <summary>Dient een wens in. Geeft het id van de wens, of 0.</summary>
    Public Shared Async Function NieuweWensAsync(v As WensenView, voorTitel As String) As Task(Of Integer)
        Dim titel As New TextBox With {.MaxLength = 150,
                                       .Watermark = "Kort en duidelijk, bv. Werkbon laten tekenen op de tablet"}
        ' The list shows translated part names, but the selected index is mapped back to the
        ' untranslated WensenTeksten.Onderdelen entry when submitting.
        Dim onderdeel As New ComboBox With {.ItemsSource = WensenTeksten.Onderdelen.Select(Function(o) VertaalFuncties.Vt(o)).ToList,
                                            .SelectedIndex = 0, .MinWidth = 260}
        Dim omschrijving As TextBox = Meerregelig("", 110, 4000, "Wat moet de ERP kunnen? Hoe zou je het gebruiken?")
        Dim waarom As TextBox = Meerregelig("", 70, 2000, "Bv. we maken elke dag 30 werkbonnen op papier en scannen ze nadien in.")
        ' Hidden until ToonGelijkaardige finds at least one similar wish.
        Dim gelijkaardig As New StackPanel With {.Spacing = 2, .IsVisible = False}
        Dim fout As TextBlock = Foutregel()
        AddHandler titel.TextChanged, Sub(s, e) ToonGelijkaardige(v, titel.Text, gelijkaardig)

        Dim uitleg As TextBlock = Kaart.CreateTextBlock(
            "Taltenix leest elke wens. Andere klanten zien ze pas als Taltenix ze " &
            "publiceert, en nooit wie ze vroeg. Waarom en hoe vaak blijft tussen " &
            "jullie en Taltenix.", "Muted")
        uitleg.TextWrapping = TextWrapping.Wrap

        Dim paneel As New StackPanel With {.Spacing = 10, .Width = 600}
        paneel.Children.Add(uitleg)
        paneel.Children.Add(Veld("Titel", titel))
        paneel.Children.Add(gelijkaardig)
        paneel.Children.Add(Veld("Over welk deel van de ERP", onderdeel))
        paneel.Children.Add(Veld("Omschrijving", omschrijving))
        paneel.Children.Add(Veld("Waarom en hoe vaak (enkel voor Taltenix)", waarom))
        paneel.Children.Add(fout)

        ' The handler is already attached, so a prefilled title also fills the similar-wishes
        ' panel before the dialog opens.
        If voorTitel <> "" Then titel.Text = voorTitel

        Do
            ' Cancel returns 0, the documented value for no wish created.
            If Await Dialoog.ToonAsync(v, "Nieuwe wens", paneel, 680, "Annuleren", "Indienen") <> 1 Then Return 0
            ' A title must have at least 3 characters after trimming; "ab " is refused.
            If If(titel.Text, "").Trim.Length < 3 Then
                ToonFout(fout, VertaalFuncties.Vt("Geef de wens een titel."))
                Continue Do
            End If
            Try
                ' Math.Max turns a missing selection (-1) into the first part, so the index never
                ' goes out of range.
                Return Await v.Dienst.Wensen.NieuwAsync(New NieuweWens With {
                    .Titel = titel.Text.Trim, .Onderdeel = WensenTeksten.Onderdelen(Math.Max(0, onderdeel.SelectedIndex)),
                    .Omschrijving = If(omschrijving.Text, "").Trim, .Waarom = If(waarom.Text, "").Trim, .Door = v.Ik})
            Catch ex As WensenFout
                ToonFout(fout, WensenTeksten.Uitleg(ex))
            End Try
        Loop
    End Function
#End Region

#Region "Beoordelen"
    ''' <summary>Beoordeel of herschrijf een wens. Geeft True wanneer er iets bewaard werd.</summary>
    Public Shared Async Function BeoordeelAsync(v As WensenView, d As WensDetail) As Task(Of Boolean)
        Dim wens = d.Wens
        ' All enum values in declaration order; a position in this list is also the ComboBox
        ' index, which keeps display and value in step.
        Dim statussen = [Enum].GetValues(Of WensStatus)().ToList
        Dim status As New ComboBox With {
            .ItemsSource = statussen.Select(Function(x) VertaalFuncties.Vt(WensStatussen.Tekst(x))).ToList,
            .SelectedIndex = statussen.IndexOf(wens.Status), .MinWidth = 220}
        Dim gepubliceerd As New CheckBox With {
            .Content = "Zichtbaar voor alle klanten (zonder naam van de aanvrager)",
            .IsChecked = wens.Gepubliceerd}
        Dim versie As New TextBox With {.Text = wens.Versie, .Watermark = "bv. 1.2", .Width = 140, .MaxLength = 30}
        ' Merge targets are other published wishes that are not merged themselves, most-voted
        ' first, so a wish cannot be merged into itself or into an already merged one.
        Dim open As List(Of Wens) = v.Alle.Where(Function(x) x.Id <> wens.Id AndAlso x.Gepubliceerd AndAlso x.Status <> WensStatus.Samenvoegt) _
            .OrderByDescending(Function(x) x.Stemmen).ToList
        Dim samenvoegen As New ComboBox With {
            .ItemsSource = open.Select(Function(x) $"#{x.Id} · {x.Titel}").ToList,
            .MinWidth = 520, .MaxWidth = 600, .SelectedIndex = open.FindIndex(Function(x) x.Id = wens.SamengevoegdMet)}
        Dim reden As TextBox = Meerregelig(wens.Reden, 80, 2000, "Waarom wel of niet? Bv. Gepland voor 1.2: veel gevraagd en het past in de planning.")
        Dim notitie As TextBox = Meerregelig(wens.Notitie, 60, 4000, "Enkel voor Taltenix: inschatting, prioriteit, wie vroeg het nog…")
        Dim titel As New TextBox With {.Text = wens.Titel, .MaxLength = 150}
        Dim onderdelen As List(Of String) = WensenTeksten.Onderdelen.ToList
        ' An existing part that is not in the standard list is appended, so saving does not
        ' silently replace it with the first entry.
        If wens.Onderdeel <> "" AndAlso Not onderdelen.Contains(wens.Onderdeel) Then onderdelen.Add(wens.Onderdeel)
        Dim onderdeel As New ComboBox With {
            .ItemsSource = onderdelen.Select(Function(o) VertaalFuncties.Vt(o)).ToList,
            .MinWidth = 260, .SelectedIndex = Math.Max(0, onderdelen.IndexOf(wens.Onderdeel))}
        Dim omschrijving As TextBox = Meerregelig(wens.Omschrijving, 90, 4000, "")
        Dim fout As TextBlock = Foutregel()

        Dim rijSamenvoegen As Control = Veld("Samenvoegen met (de stemmen gaan mee)", samenvoegen)
        ' Keeps the form consistent with the chosen status. The merge row shows only for
        ' Samenvoegt, and publishing is disabled for Nieuw and Samenvoegt. Nieuw clears
        ' publishing, and an unpublished wish moved to an active or finished status gets
        ' publishing checked. A manual uncheck is overridden again when the status changes.
        Dim bijStatus As NoArgAction = Sub()
                                           Dim gekozenStatus As WensStatus = statussen(Math.Max(0, status.SelectedIndex))
                                           rijSamenvoegen.IsVisible = (gekozenStatus = WensStatus.Samenvoegt)
                                           gepubliceerd.IsEnabled = (gekozenStatus <> WensStatus.Nieuw AndAlso gekozenStatus <> WensStatus.Samenvoegt)
                                           If gekozenStatus = WensStatus.Nieuw Then gepubliceerd.IsChecked = False
                                           If Not wens.Gepubliceerd AndAlso
                                              (gekozenStatus = WensStatus.InBehandeling OrElse gekozenStatus = WensStatus.Aanvaard OrElse gekozenStatus = WensStatus.Ingepland OrElse gekozenStatus = WensStatus.Uitgevoerd) _
                                              Then gepubliceerd.IsChecked = True
                                       End Sub
        AddHandler status.SelectionChanged, Sub(o, e) bijStatus()
        ' Run once so the initial state matches the stored status; an unpublished wish stored as
        ' Aanvaard opens with publishing already checked.
        bijStatus()

        ' Shows "?" for a missing requester, with the Door value in parentheses only when present.
        Dim aanvrager As String = If(wens.Aanvrager <> "", wens.Aanvrager, "?") & If(wens.Door <> "", " (" & wens.Door & ")", "")
        Dim kop As TextBlock = Kaart.CreateTextBlock(VertaalFuncties.VtF($"#{wens.Id} · {wens.Titel} · van {aanvrager}, {wens.Aangemaakt:d/MM/yyyy}"), "Muted")
        kop.TextWrapping = TextWrapping.Wrap

        Dim samenStatus As New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 16}
        samenStatus.Children.Add(Veld("Status", status))
        samenStatus.Children.Add(Veld("Versie (gepland voor / klaar in)", versie))

        Dim opkuis As New StackPanel With {.Spacing = 8, .Margin = New Avalonia.Thickness(0, 6, 0, 0)}
        opkuis.Children.Add(Veld("Titel", titel))
        opkuis.Children.Add(Veld("Onderdeel", onderdeel))
        opkuis.Children.Add(Veld("Omschrijving", omschrijving))
        Dim opkuisKaart As New Expander With {.Header = "Tekst opkuisen vóór het publiceren (titel, onderdeel, omschrijving)", .Content = opkuis, .HorizontalAlignment = HorizontalAlignment.Stretch}
        Dim uitleg As TextBlock = Kaart.CreateTextBlock(
            "De aanvrager ziet altijd de status en de reden. Andere klanten " &
            "zien de wens enkel als ze zichtbaar is; de interne notitie ziet " &
            "enkel Taltenix.", "Muted")
        uitleg.TextWrapping = TextWrapping.Wrap

        Dim paneel As New StackPanel With {.Spacing = 10, .Width = 640}
        paneel.Children.Add(kop)
        ' The customer's reason line is only added when one was given.
        If wens.Waarom <> "" Then
            Dim bedoeling As TextBlock = Kaart.CreateTextBlock(VertaalFuncties.VtF($"Waarom: {wens.Waarom}"), "Muted")
            bedoeling.TextWrapping = TextWrapping.Wrap
            paneel.Children.Add(bedoeling)
        End If
        paneel.Children.Add(samenStatus)
        paneel.Children.Add(gepubliceerd)
        paneel.Children.Add(rijSamenvoegen)
        paneel.Children.Add(Veld("Reden voor de klanten (waarom wel of niet)", reden))
        paneel.Children.Add(Veld("Interne notitie (enkel Taltenix)", notitie))
        paneel.Children.Add(opkuisKaart)
        paneel.Children.Add(uitleg)
        paneel.Children.Add(fout)

        Do
            If Await Dialoog.ToonAsync(v, "Wens beoordelen", paneel, 720, "Annuleren", "Bewaren") <> 1 Then Return False
            ' Math.Max keeps a missing selection from indexing the list with -1.
            Dim ingevoerd As WensStatus = statussen(Math.Max(0, status.SelectedIndex))
            Dim redenTekst As String = If(reden.Text, "").Trim
            Dim versieTekst As String = If(versie.Text, "").Trim
            ' A refusal must carry a reason for the customer, a finished wish must name its
            ' version, and a merge needs a target; each failure keeps the dialog open.
            If ingevoerd = WensStatus.Geweigerd AndAlso redenTekst = "" Then
                ToonFout(fout, VertaalFuncties.Vt("Geef de klant een reden waarom de wens niet aanvaard wordt."))
                Continue Do
            End If
            If ingevoerd = WensStatus.Uitgevoerd AndAlso versieTekst = "" Then
                ToonFout(fout, VertaalFuncties.Vt("In welke versie zit het? Vul de versie in."))
                Continue Do
            End If
            If ingevoerd = WensStatus.Samenvoegt AndAlso samenvoegen.SelectedIndex < 0 Then
                ToonFout(fout, VertaalFuncties.Vt("Kies de wens waarmee deze samengevoegd wordt."))
                Continue Do
            End If
            Dim titelTekst As String = If(titel.Text, "").Trim
            Try
                ' Publishing is sent as False for Nieuw even if the box is checked. A title under
                ' 3 characters is sent as Nothing instead of the text. SamenvoegenMet is 0 unless
                ' the wish is merged into a chosen target.
                Await v.Dienst.Wensen.BeoordeelAsync(wens.Id, New WensBeoordeling With {
                    .Status = ingevoerd,
                    .Gepubliceerd = gepubliceerd.IsChecked.GetValueOrDefault AndAlso ingevoerd <> WensStatus.Nieuw,
                    .Reden = redenTekst, .Versie = versieTekst, .Notitie = If(notitie.Text, "").Trim,
                    .Titel = If(titelTekst.Length >= 3, titelTekst, Nothing),
                    .Onderdeel = onderdelen(Math.Max(0, onderdeel.SelectedIndex)),
                    .Omschrijving = If(omschrijving.Text, "").Trim,
                    .SamenvoegenMet = If(ingevoerd = WensStatus.Samenvoegt AndAlso samenvoegen.SelectedIndex >= 0, open(samenvoegen.SelectedIndex).Id, 0),
                    .Door = v.Ik})
                ' True only after the service call succeeded, so the caller knows something was
                ' stored.
                Return True
            Catch ex As WensenFout
                ToonFout(fout, WensenTeksten.Uitleg(ex))
            End Try
        Loop
    End Function
#End Region

End Class
