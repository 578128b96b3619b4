' Builds the settings screen for approving purchase invoices, laying out all controls in code and
' greying out editing when the user lacks write permission. Filling is posted to the UI thread as
' LaadAsync, which reads the approval settings and approvers from the purchase-invoice service,
' maps them onto the controls and then calls LaadHerinneringenAsync to list the reminders due now.
' BewaarAsync and BewaarMailAsync validate and save settings or changed e-mail addresses, then
' reload the reminder list on success. NuAsync sends the reminders held in _klaar after
' confirmation and reloads everything. Failures are shown as text in a status line rather than
' thrown.
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Controls.Primitives
Imports Avalonia.Interactivity
Imports Avalonia.Layout
Imports Avalonia.Media
Imports Avalonia.Threading

Public Class GoedkeuringView
    Inherits UserControl

    Private ReadOnly _diensten As Diensten
    ''' <summary>
    ''' Control handed over by the services when this view opens; the back button returns to it, or
    ''' to a new invoices view when it is Nothing.
    ''' </summary>
    Private ReadOnly _terugNaar As Control
    Private ReadOnly _financieel As New ComboBox With {.MinWidth = 260}
    Private ReadOnly _projectleider As New CheckBox With {.Content = "De projectleider van het project op de factuur voorstellen"}
    Private ReadOnly _frequentie As ComboBox
    Private ReadOnly _weekdag As ComboBox
    Private ReadOnly _maxDagen As TextBox
    Private ReadOnly _testAdres As TextBox
    Private ReadOnly _laatst As TextBlock = Kaart.CreateTextBlock("", "Muted")
    Private ReadOnly _op As TextBlock = Kaart.CreateTextBlock("op", "Muted")
    Private ReadOnly _melding As TextBlock = Kaart.CreateTextBlock("", "Muted")
    Private ReadOnly _personen As New DataGrid With {.AutoGenerateColumns = False, .SelectionMode = DataGridSelectionMode.Single, .MaxHeight = 420}
    Private ReadOnly _mailMelding As TextBlock = Kaart.CreateTextBlock("", "Muted")
    Private ReadOnly _herinneringen As New StackPanel With {.Spacing = 6}

    ''' <summary>
    ''' Rows bound to the grid; BewaarMailAsync compares each row's NieuwEmail with Email, so the
    ''' grid must edit these same objects.
    ''' </summary>
    Private _lijst As New List(Of Aankoop.Goedkeurder)
    ''' <summary>
    ''' Loaded from the service and changed in place by BewaarAsync before it is saved.
    ''' </summary>
    Private _instellingen As New Aankoop.GoedkeurInstellingen
    ''' <summary>
    ''' Reminders from the latest completed load; Nothing until the first load finishes, and NuAsync
    ''' sends exactly this list.
    ''' </summary>
    Private _klaar As List(Of Aankoop.Herinnering)
    ''' <summary>
    ''' Raised at each reminder load so an earlier, slower load can tell it has been overtaken.
    ''' </summary>
    Private _laadNummer As Integer

    Public Sub New(diensten As Diensten)
        _frequentie = New ComboBox With {.ItemsSource = {"Geen herinneringen", "Dagelijks (werkdagen)", "Wekelijks"}, .MinWidth = 200}
        _weekdag = New ComboBox With {.ItemsSource = {"maandag", "dinsdag", "woensdag", "donderdag", "vrijdag"}, .MinWidth = 130}
        _maxDagen = New TextBox With {.Width = 70}
        _testAdres = New TextBox With {.Watermark = "leeg = naar de goedkeurders zelf", .MinWidth = 260}

        _diensten = diensten
        _terugNaar = diensten.NeemTerug()

        ' Read once here: it decides both save buttons' visibility, which inputs are enabled and
        ' whether the e-mail column is editable.
        Dim magBewerken = _diensten.Mag(79, Aanmelding.Toegang.Schrijven)
        For Each t As TextBlock In {_melding, _mailMelding}
            t.TextWrapping = TextWrapping.Wrap
        Next

        Dim terug As New Button With {.Content = If(_terugNaar IsNot Nothing, "← Terug", "← Aankoopfacturen"), .VerticalAlignment = VerticalAlignment.Top, .Margin = New Thickness(0, 0, 12, 0)}
        terug.Classes.Add("Terug")
        AddHandler terug.Click, Sub() _diensten.Ga(If(_terugNaar, New AankoopfacturenView(_diensten)))

        Dim kop As New StackPanel With {.Spacing = 4}
        kop.Children.Add(Kaart.CreateTextBlock("Goedkeuring van aankoopfacturen", "PageTitle"))
        Dim uitleg = Kaart.CreateTextBlock("Wie keurt goed, met welk e-mailadres, en wanneer krijgen ze een herinnering. Goedkeurders zijn gebruikers of medewerkers (bv. projectleiders); per factuur zijn er drie plaatsen, zoals in TALTENIX.", "PageSubtitle")
        uitleg.TextWrapping = TextWrapping.Wrap
        kop.Children.Add(uitleg)

        Dim bovenste As New Grid With {.ColumnDefinitions = New ColumnDefinitions("Auto,*"), .Margin = New Thickness(0, 0, 0, 12)}
        bovenste.Children.Add(terug)
        Grid.SetColumn(kop, 1)
        bovenste.Children.Add(kop)

        Dim kaartVast As New StackPanel With {.Spacing = 8}
        kaartVast.Children.Add(_projectleider)
        kaartVast.Children.Add(Rij("Vaste goedkeurder (bv. financieel verantwoordelijke)", _financieel))

        Dim kaartMail As New StackPanel With {.Spacing = 8}
        kaartMail.Children.Add(Rij("Herinnering", _frequentie, _op, _weekdag))
        kaartMail.Children.Add(Rij("Enkel facturen van de laatste", _maxDagen, Kaart.CreateTextBlock("dagen", "Muted")))
        kaartMail.Children.Add(Rij("Testadres", _testAdres))
        kaartMail.Children.Add(_laatst)

        '"op weekdag ..." enkel tonen bij wekelijks
        AddHandler _frequentie.SelectionChanged, Sub()
                                                     _weekdag.IsVisible = _frequentie.SelectedIndex = 2
                                                     _op.IsVisible = _weekdag.IsVisible
                                                 End Sub

        Dim bewaarInstellingen As New Button With {.Content = "Instellingen bewaren", .IsVisible = magBewerken}
        bewaarInstellingen.Classes.Add("Primary")
        AddHandler bewaarInstellingen.Click, Async Sub(s, e) Await BewaarAsync()

        Dim barInstellingen As New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 10}
        barInstellingen.Children.Add(bewaarInstellingen)
        barInstellingen.Children.Add(Kaart.Detach(_melding))

        ' The hint shows a ready-to-copy command line built from the running executable's path and
        ' the current server and database settings.
        Dim tipAutoVerzenden = Kaart.CreateTextBlock(VertaalFuncties.Vt("Automatisch versturen: plan in Windows Taakplanner elke werkdag (bv. om 7u30) op een pc met Outlook:") & vbLf & $"""{Environment.ProcessPath}"" --goedkeurherinnering --server ""{Instellingen.Huidig.Server}"" --db {Instellingen.Huidig.Database}" & vbLf & VertaalFuncties.Vt("Het programma kijkt zelf of het volgens de instelling (dagelijks / wekelijks) tijd is, en schrijft wat het deed in ") & GoedkeurHerinnering.Logbestand & ".", "Muted")
        tipAutoVerzenden.TextWrapping = TextWrapping.Wrap
        tipAutoVerzenden.FontSize = 12

        Dim linkerkant As New StackPanel With {.Spacing = 14}
        linkerkant.Children.Add(Projectoverzicht.Kaartje("Wie keurt goed", "Wordt voorgesteld bij 'Goedkeurders toewijzen'; je kan per factuur altijd iemand anders kiezen.", kaartVast))
        linkerkant.Children.Add(Projectoverzicht.Kaartje("Herinneringsmail", "Per goedkeurder één mail met de facturen die op hem wachten. Gaat via Outlook, zoals de mails van TALTENIX.", kaartMail))
        linkerkant.Children.Add(barInstellingen)
        linkerkant.Children.Add(tipAutoVerzenden)

        _personen.Columns.Add(Kolom.Lang("Naam", "Naam", 160, Nothing, 2, False))
        _personen.Columns.Add(VoorraadTaal.LabelsInTaal(Kolom.Tekst("Soort", "Bron", 125, 0, Nothing)))
        _personen.Columns.Add(Kolom.Bewerkbaar("E-mail", "NieuwEmail", 220, False, 0))
        _personen.Columns.Add(Kolom.Rechts("Wacht", "Wachtend", "{0:#,##0}", 70, False))
        ' Only the E-mail column becomes editable, and only with write permission; the match is on
        ' header text, so renaming that header would lock it.
        For Each k In _personen.Columns
            k.IsReadOnly = Not magBewerken OrElse k.Header?.ToString() <> "E-mail"
        Next

        Dim bewaarMail As New Button With {.Content = "E-mailadressen bewaren", .IsVisible = magBewerken}
        bewaarMail.Classes.Add("Secondary")
        AddHandler bewaarMail.Click, Async Sub(s, e) Await BewaarMailAsync()

        Dim kaartPersonen As New StackPanel With {.Spacing = 8}
        kaartPersonen.Children.Add(_personen)
        Dim barEmail As New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 10}
        barEmail.Children.Add(bewaarMail)
        barEmail.Children.Add(Kaart.Detach(_mailMelding))
        kaartPersonen.Children.Add(barEmail)

        Dim rechterkant As New StackPanel With {.Spacing = 14}
        rechterkant.Children.Add(Projectoverzicht.Kaartje("Gebruikers en medewerkers", "Het e-mailadres komt bij de gebruiker en/of de medewerker in TALTENIX. 'Wacht' = facturen die nu op die persoon wachten (alle, ook oude).", kaartPersonen))
        rechterkant.Children.Add(Projectoverzicht.Kaartje("Herinneringen nu", "Wat er vandaag zou vertrekken (enkel de recente facturen).", _herinneringen))

        Dim twee As New Grid With {.ColumnDefinitions = New ColumnDefinitions("*,16,1.4*")}
        twee.Children.Add(linkerkant)
        Grid.SetColumn(rechterkant, 2)
        twee.Children.Add(rechterkant)

        Dim hoofd As New StackPanel
        hoofd.Children.Add(bovenste)
        hoofd.Children.Add(twee)
        Dim scroll As New ScrollViewer With {.Content = hoofd, .Padding = New Thickness(0, 0, 14, 0)}
        Content = scroll

        For Each v In New Control() {_financieel, _projectleider, _frequentie, _weekdag, _maxDagen, _testAdres}
            v.IsEnabled = magBewerken
        Next

        ' A constructor cannot await, so the load is posted; the controls already exist, so the
        ' async fill writes straight into them.
        Dispatcher.UIThread.Post(Async Sub() Await LaadAsync())
    End Sub

    ''' <summary>
    ''' Puts a label at least 140 wide and then the given controls in one horizontal row, centring
    ''' each vertically; a control can be placed in only one row.
    ''' </summary>
    Private Shared Function Rij(label As String, ParamArray c() As Control) As Control
        Dim r As New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 8}
        Dim l = Kaart.CreateTextBlock(label, "FieldLabel")
        l.VerticalAlignment = VerticalAlignment.Center
        l.MinWidth = 140
        r.Children.Add(l)
        For Each e In c
            e.VerticalAlignment = VerticalAlignment.Center
            r.Children.Add(e)
        Next
        Return r
    End Function

    Private Async Function LaadAsync() As Task
        Try
            _instellingen = Await _diensten.Aankoopfacturen.GoedkeurInstellingenAsync()
            _lijst = Await _diensten.Aankoopfacturen.GoedkeurdersAsync()
            _personen.ItemsSource = _lijst

            ' "(geen)" at index 0 means no fixed approver; only entries linked to a user or
            ' employee (either id non-zero) are offered by name.
            Dim lijst As New List(Of String) From {"(geen)"}
            lijst.AddRange(_lijst.Where(Function(x) x.GebruikerId <> 0 OrElse x.MedewerkerId <> 0).Select(Function(x) x.Naam))
            ' A stored name no longer among the approvers is appended so it stays selected instead
            ' of being dropped on the next save; the check ignores case.
            If _instellingen.Financieel <> "" AndAlso Not lijst.Contains(_instellingen.Financieel, StringComparer.OrdinalIgnoreCase) Then lijst.Add(_instellingen.Financieel)
            _financieel.ItemsSource = lijst
            ' FindIndex gives -1 when nothing matches, for example an empty Financieel; Math.Max
            ' turns that into 0, selecting "(geen)".
            _financieel.SelectedIndex = Math.Max(0, lijst.FindIndex(Function(n) String.Equals(n, _instellingen.Financieel, StringComparison.OrdinalIgnoreCase)))

            _projectleider.IsChecked = _instellingen.Projectleider
            ' Stored values are clamped to valid indexes: Herinnering maps straight to 0..2, while
            ' Weekdag is one-based, so 1 becomes index 0 (maandag) and 7 clamps to 4 (vrijdag).
            _frequentie.SelectedIndex = Math.Max(0, Math.Min(2, _instellingen.Herinnering))
            _weekdag.SelectedIndex = Math.Max(0, Math.Min(4, _instellingen.Weekdag - 1))
            _weekdag.IsVisible = _instellingen.Herinnering = 2
            _op.IsVisible = _weekdag.IsVisible
            _maxDagen.Text = _instellingen.MaxDagen.ToString()
            _testAdres.Text = _instellingen.TestAdres
            _laatst.Text = If(_instellingen.LaatstVerstuurd.HasValue, VertaalFuncties.VtF($"Laatst verstuurd: {_instellingen.LaatstVerstuurd.Value:dd/MM/yyyy HH:mm}"), VertaalFuncties.Vt("Nog nooit verstuurd."))

            ' Approvers with waiting invoices but no stored address; they are reported so the user
            ' knows these rows still need an address.
            Dim zonderEmail = _lijst.Where(Function(x) x.Wachtend > 0 AndAlso x.Email = "").Count
            _mailMelding.Text = If(zonderEmail > 0, VertaalFuncties.VtF($"{zonderEmail} goedkeurder(s) met wachtende facturen hebben nog geen e-mailadres."), "")

            ' Awaited inside the Try so a failure while fetching reminders also ends up in
            ' _melding.
            Await LaadHerinneringenAsync()
        Catch ex As Exception
            _melding.Text = VertaalFuncties.Vt("Laden lukte niet: ") & ex.Message
        End Try
    End Function

    Private Async Function LaadHerinneringenAsync() As Task
        ' The number is taken and the panel cleared before the await, so the panel stays empty
        ' until the newest load fills it.
        _laadNummer += 1
        Dim nummer As Integer = _laadNummer
        _herinneringen.Children.Clear()
        Dim klaar = Await _diensten.Aankoopfacturen.HerinneringenAsync()
        ' A newer load has started meanwhile; only that one fills the list.
        If nummer <> _laadNummer Then Return
        _klaar = klaar
        ' An empty result gets a note instead of rows, and no send button is added.
        If _klaar.Count = 0 Then
            _herinneringen.Children.Add(Kaart.CreateTextBlock("Niemand heeft recente facturen die op hem wachten.", "Muted"))
            Return
        End If

        For Each h In _klaar
            Dim regel As New Grid With {.ColumnDefinitions = New ColumnDefinitions("*,Auto")}
            ' Credit notes count negative in the total: invoices of 100 and 250 plus a credit note
            ' of 50 give 300.
            regel.Children.Add(Kaart.CreateTextBlock(VertaalFuncties.VtF($"{h.Naam} — {h.Facturen.Count} facturen, {Fmt.Euro(h.Facturen.Sum(Function(f) If(f.IsCreditnota, -f.Incl, f.Incl)))}") & If(h.Email = "", VertaalFuncties.Vt(" · geen e-mailadres"), $" · {h.Email}")))
            Dim bekijk As New Button With {.Content = "Bekijken"}
            bekijk.Classes.Add("Secondary")
            ToolTip.SetTip(bekijk, "Zet de mail klaar in je mailprogramma, zonder te versturen.")
            ' The handler keeps this iteration's h and reads the test-address box at click time,
            ' so an unsaved address is already used; an empty or missing box falls back to
            ' h.Email.
            AddHandler bekijk.Click, Sub(s, e)
                                         Try
                                             Dim bericht As New Afdrukken.MailBericht
                                             bericht.Aan = If(_testAdres.Text?.Trim() <> "", _testAdres.Text.Trim(), h.Email)
                                             bericht.Onderwerp = h.Onderwerp
                                             bericht.Html = h.Html
                                             Mailprogramma.Open(bericht, Array.Empty(Of String)())
                                         Catch ex As Exception
                                             _melding.Text = VertaalFuncties.Vt("Openen lukte niet: ") & ex.Message
                                         End Try
                                     End Sub
            Grid.SetColumn(bekijk, 1)
            regel.Children.Add(bekijk)
            _herinneringen.Children.Add(regel)
        Next

        ' Added after the rows, so it is rebuilt at each load; it shows only with write permission
        ' and is enabled only when the mail program can send directly.
        If _diensten.Mag(79, Aanmelding.Toegang.Schrijven) Then
            Dim nu As New Button With {.Content = "Nu versturen", .Margin = New Thickness(0, 6, 0, 0)}
            nu.Classes.Add("Primary")
            nu.IsEnabled = Mailprogramma.KanDirectVersturen()
            ToolTip.SetTip(nu, If(nu.IsEnabled, "Verstuurt de herinneringen meteen via Outlook (met een testadres: alles naar dat adres).", "Meteen versturen kan enkel met Outlook (klassiek) op deze pc."))
            AddHandler nu.Click, Async Sub(s, e) Await NuAsync()
            _herinneringen.Children.Add(nu)
        End If
    End Function

    Private Async Function NuAsync() As Task        'verstuur de klaarstaande herinneringen meteen, na bevestigen (bv. met een testadres: alles naar dat adres)
        ' Uses the box contents, not the saved TestAdres, matching what the confirmation text
        ' shows.
        Dim testAdres = (If(_testAdres.Text, "")).Trim()
        ' Only a result of 1, the "Versturen" button, goes ahead; any other result, including
        ' closing the dialog, stops here.
        If Await Dialoog.VraagAsync(Me, "Herinneringen versturen", VertaalFuncties.VtF($"{_klaar.Count} mail(s) versturen, {If(testAdres <> "", VertaalFuncties.VtF($"allemaal naar het testadres {testAdres}"), VertaalFuncties.Vt("naar de goedkeurders zelf"))}?"), "Annuleren", "Versturen") <> 1 Then Return

        Try
            ' Each result carries a label, a success flag and a reason; after Verstuur returns the
            ' send time is stored and LaadAsync refreshes the last-sent text and both lists.
            Dim resultaat = GoedkeurHerinnering.Verstuur(_klaar, testAdres)
            Await _diensten.Aankoopfacturen.HerinneringVerstuurdAsync(Date.Now)
            _melding.Text = String.Join(" · ", resultaat.Select(Function(x) VertaalFuncties.VtF($"{x.Item1}: {If(x.Item2, VertaalFuncties.Vt("verstuurd"), VertaalFuncties.VtF($"niet verstuurd ({x.Item3})"))}")))
            Await LaadAsync()
        Catch ex As Exception
            _melding.Text = VertaalFuncties.Vt("Versturen lukte niet: ") & ex.Message
        End Try
    End Function

    Private Async Function BewaarAsync() As Task        'de instellingen van de goedkeuring
        Dim dagen As Integer
        ' A non-number or a value outside 1..3650 stops here, before any setting is changed.
        If Not Integer.TryParse(_maxDagen.Text, dagen) OrElse dagen < 1 OrElse dagen > 3650 Then
            _melding.Text = "Geef een aantal dagen tussen 1 en 3650."
            Return
        End If
        Dim testAdres = (If(_testAdres.Text, "")).Trim()
        ' The test address is only checked for an @; empty means mails go to the approvers
        ' themselves.
        If testAdres <> "" AndAlso Not testAdres.Contains("@"c) Then
            _melding.Text = "Het testadres is geen e-mailadres."
            Return
        End If

        ' Index 0, "(geen)", is stored as an empty string, which LaadAsync maps back to index 0.
        _instellingen.Financieel = If(_financieel.SelectedIndex > 0, CStr(_financieel.SelectedItem), "")
        _instellingen.Projectleider = _projectleider.IsChecked.GetValueOrDefault
        ' The reverse of loading: the frequency index is stored as is and the weekday index plus
        ' one, so maandag is 1; an unselected box (-1) gives 0 and 1.
        _instellingen.Herinnering = Math.Max(0, _frequentie.SelectedIndex)
        _instellingen.Weekdag = Math.Max(0, _weekdag.SelectedIndex) + 1
        _instellingen.MaxDagen = dagen
        _instellingen.TestAdres = testAdres

        Try
            Await _diensten.Aankoopfacturen.BewaarGoedkeurInstellingenAsync(_instellingen)
            Await LaadHerinneringenAsync()     'het aantal dagen / testadres kan de herinneringen veranderen
            _melding.Text = "Bewaard."
        Catch ex As Exception
            _melding.Text = VertaalFuncties.Vt("Bewaren lukte niet: ") & ex.Message
        End Try
    End Function

    Private Async Function BewaarMailAsync() As Task        'de e-mailadressen
        ' Pushes a cell still in edit mode into NieuwEmail, otherwise the last typed address would
        ' be missed by the comparison.
        _personen.CommitEdit()
        ' NieuwEmail is treated as empty when Nothing and trimmed; only rows where it then differs
        ' from Email are saved.
        Dim gewijzigd = _lijst.Where(Function(x) (If(x.NieuwEmail, "")).Trim() <> x.Email).ToList
        If gewijzigd.Count = 0 Then
            _mailMelding.Text = "Niets gewijzigd."
            Return
        End If
        Try
            Dim fout As New List(Of String)
            For Each g In gewijzigd
                ' Saved one at a time; a non-empty returned string is an error message that is
                ' collected while the remaining rows are still saved.
                Dim f = Await _diensten.Aankoopfacturen.BewaarEmailAsync(g, g.NieuwEmail)
                If f <> "" Then fout.Add(f)
            Next
            _mailMelding.Text = If(fout.Count <> 0,
                                   String.Join(" ", fout.Select(Function(fx) VertaalFuncties.Vt(fx))),
                                   VertaalFuncties.VtF($"{gewijzigd.Count} e-mailadres(sen) bewaard."))
            ' Reminders are reloaded only when every address was saved, since the addresses decide
            ' who receives a mail.
            If fout.Count = 0 Then Await LaadHerinneringenAsync()
        Catch ex As Exception
            _mailMelding.Text = VertaalFuncties.Vt("Bewaren lukte niet: ") & ex.Message
        End Try
    End Function

End Class
