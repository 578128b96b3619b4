' Lets a user view and edit the covering mail template (subject, Cc, Bcc, HTML body) for each
' document kind and language. When two or more billing companies exist, it also handles a template
' and a sender address per company. Every change in the three combo boxes goes through WisselAsync
' to LaadAsync, which fetches the applicable template from the Versturen service and explains
' where that text comes from. The _laden and _opnieuw flags together keep one load running at a
' time and replay one reload for changes made in the meantime. Saving and reverting call the
' service and then reload, so the origin text reflects what is now stored.
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Layout
Imports Avalonia.Media
Imports Avalonia.Threading
Imports PrivoNix.Aanmelding
Imports PrivoNix.Afdrukken
Imports PrivoNix.Relaties

''' <summary>
''' Mailsjablonen beheren: per soort (factuur, bestelbon, offerte, ...), per taal en eventueel
''' per facturatiebedrijf de tekst van de begeleidende mail.
''' </summary>
Public Class MailTekstenPaneel
    Inherits UserControl

    Private ReadOnly _diensten As Diensten
    Private ReadOnly _soort As New ComboBox With {.MinWidth = 180}
    Private ReadOnly _taal As New ComboBox With {.MinWidth = 140, .Margin = New Thickness(10, 0, 0, 0)}
    ''' <summary>
    ''' Each of the three names gets its own TextBox instance, not one shared box.
    ''' </summary>
    Private ReadOnly _onderwerp, _cc, _bcc As New TextBox()
    Private ReadOnly _editor As New HtmlEditor With {.Height = 380}
    Private ReadOnly _herkomst As TextBlock = Kaart.CreateTextBlock("", "Muted")
    Private ReadOnly _melding As TextBlock = Kaart.CreateTextBlock("", "Muted")
    Private ReadOnly _btnBewaar As New Button With {.Content = "Bewaren"}
    ''' <summary>
    ''' LaadAsync rewrites the caption per kind and company, and shows the button only when the
    ''' loaded text is an own version and saving is allowed.
    ''' </summary>
    Private ReadOnly _btnTerug As New Button With {.Content = "Terug naar de tekst van TALTENIX", .IsVisible = False}
    ' Facturatiebedrijf; alleen zichtbaar als er meer dan één is.
    Private ReadOnly _bedrijf As New ComboBox With {.MinWidth = 190, .Margin = New Thickness(10, 0, 0, 0), .IsVisible = False}
    Private ReadOnly _afzender As New TextBox With {.Width = 300, .Watermark = "bv. facturen@bedrijf.be (leeg = je gewone account)"}
    Private ReadOnly _btnAfzender As New Button With {.Content = "Afzender bewaren"}
    Private ReadOnly _afzenderMelding As TextBlock = Kaart.CreateTextBlock("", "Muted")
    ''' <summary>
    ''' Shown by LaadAsync only while a real company (Id above 0) is selected in the visible company
    ''' list.
    ''' </summary>
    Private ReadOnly _afzenderVak As New StackPanel With {.Spacing = 6, .IsVisible = False, .Margin = New Thickness(0, 0, 0, 12)}
    ' Het sjabloon zoals het voor de gekozen soort/taal/bedrijf geladen werd.
    Private _huidig As MailSjabloon
    ''' <summary>
    ''' True while LaadAsync runs or the company list is being filled; WisselAsync then only sets
    ''' _opnieuw instead of starting a load.
    ''' </summary>
    Private _laden As Boolean
    ' A selection changed while a load was running; LaadAsync loads again when it is done.
    Private _opnieuw As Boolean

    ''' <summary>
    ''' Waarde is the DocumentSoort number and list order is display order, so index 0 chosen in the
    ''' constructor is Factuur with Waarde 1, the same value Gekozen falls back to.
    ''' </summary>
    Private Shared ReadOnly Soorten As New List(Of Keuze) From {
        New Keuze With {.Waarde = 1, .Tekst = "Factuur"},
        New Keuze With {.Waarde = 2, .Tekst = "Creditnota"},
        New Keuze With {.Waarde = 0, .Tekst = "Leveringsbon"},
        New Keuze With {.Waarde = 19, .Tekst = "Transport (leveringsbon naar de transporteur)"},
        New Keuze With {.Waarde = 7, .Tekst = "Offerte (calculatie)"},
        New Keuze With {.Waarde = 5, .Tekst = "Verkoopofferte"},
        New Keuze With {.Waarde = 8, .Tekst = "Orderbevestiging"},
        New Keuze With {.Waarde = 9, .Tekst = "Werkvoorbereiding"},
        New Keuze With {.Waarde = 3, .Tekst = "Werkbon"},
        New Keuze With {.Waarde = 6, .Tekst = "Bestelbon"},
        New Keuze With {.Waarde = 18, .Tekst = "Prijsaanvraag (bestelbon)"},
        New Keuze With {.Waarde = 4, .Tekst = "Aanmaning"},
        New Keuze With {.Waarde = 10, .Tekst = "Afspraak (klant)"},
        New Keuze With {.Waarde = 11, .Tekst = "Afspraak (technieker)"}}

    ''' <summary>
    ''' Waarde 1 is Dutch; LaadAsync treats any Taal above 1 as a language that can fall back to the
    ''' Dutch text.
    ''' </summary>
    Private Shared ReadOnly Talen As New List(Of Keuze) From {
        New Keuze With {.Waarde = 1, .Tekst = "Nederlands"},
        New Keuze With {.Waarde = 2, .Tekst = "Frans"},
        New Keuze With {.Waarde = 3, .Tekst = "Engels"},
        New Keuze With {.Waarde = 4, .Tekst = "Duits"}}

    ' De mail van een afspraak (naar de klant of naar de technieker): geen bedrijf,
    ' wel een eigen set velden.
    Private Shared Function IsAfspraak(s As DocumentSoort) As Boolean
        Return s = DocumentSoort.AfspraakKlant OrElse s = DocumentSoort.AfspraakTechnieker
    End Function

    Public Sub New(diensten As Diensten)
        _diensten = diensten
        _soort.ItemsSource = Soorten
        _taal.ItemsSource = Talen
        _editor.Velden = MailVelden.Alle
        _herkomst.TextWrapping = TextWrapping.Wrap
        _melding.TextWrapping = TextWrapping.Wrap
        _btnBewaar.Classes.Add("Primary")
        _btnBewaar.Classes.Add("Bewaar")
        _btnTerug.Classes.Add("Ghost")

        ' Column 3 is an empty star column that pushes the revert and save buttons to the right
        ' edge.
        Dim balk As New Grid With {
            .ColumnDefinitions = New ColumnDefinitions("Auto,Auto,Auto,*,Auto,Auto"),
            .Margin = New Thickness(0, 0, 0, 12)}
        balk.Children.Add(_soort)
        Grid.SetColumn(_taal, 1)
        balk.Children.Add(_taal)
        Grid.SetColumn(_bedrijf, 2)
        balk.Children.Add(_bedrijf)
        ToolTip.SetTip(_bedrijf, "Alle bedrijven = de algemene tekst. Kies een facturatiebedrijf voor zijn eigen tekst en afzender; een bedrijf zonder eigen tekst krijgt de algemene.")
        Grid.SetColumn(_btnTerug, 4)
        balk.Children.Add(_btnTerug)
        _btnBewaar.Margin = New Thickness(8, 0, 0, 0)
        Grid.SetColumn(_btnBewaar, 5)
        balk.Children.Add(_btnBewaar)

        _btnAfzender.Classes.Add("Secondary")
        _afzenderMelding.TextWrapping = TextWrapping.Wrap
        Dim afzenderLijn As New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 8}
        Dim van = Kaart.CreateTextBlock("Van (afzender)", "FieldLabel")
        van.VerticalAlignment = VerticalAlignment.Center
        afzenderLijn.Children.Add(van)
        afzenderLijn.Children.Add(_afzender)
        afzenderLijn.Children.Add(_btnAfzender)
        ToolTip.SetTip(_afzender, "Mails van documenten van dit bedrijf vertrekken van dit adres. Outlook (klassiek) neemt het account met dit adres, of verstuurt namens dit adres (daarvoor moet je rechten hebben op die mailbox). Leeg = je gewone account.")
        _afzenderVak.Children.Add(afzenderLijn)
        _afzenderVak.Children.Add(_afzenderMelding)
        Dim afzenderKader As New Border With {.Child = _afzenderVak}

        Dim velden As New StackPanel With {.Spacing = 8}
        ' The field set is passed as a function rather than its current value, so it can follow
        ' the set LaadAsync assigns per kind.
        velden.Children.Add(Veld("Onderwerp (leeg = soort en nummer, bv. ""Factuur F2614617"")", Veldkeuze.Met(_onderwerp, Function() _editor.Velden)))
        Dim kopieen As New Grid With {.ColumnDefinitions = New ColumnDefinitions("*,16,*")}
        kopieen.Children.Add(Veld("Altijd in kopie (Cc)", _cc))
        Dim bcc = Veld("Verborgen kopie (Bcc), bv. je eigen archief", _bcc)
        Grid.SetColumn(bcc, 2)
        kopieen.Children.Add(bcc)
        velden.Children.Add(kopieen)
        velden.Children.Add(Kaart.CreateTextBlock("Tekst", "FieldLabel"))
        velden.Children.Add(New Border With {.Child = _editor, .BorderBrush = Thema.Borstel("#D5DBE1"),
            .BorderThickness = New Thickness(1), .CornerRadius = New CornerRadius(6)})
        Dim uitleg = Kaart.CreateTextBlock("Velden zoals @ID, @OGM of @DUEDATE (kies ze in ‘Veld invoegen…’) worden bij het versturen ingevuld met de gegevens van het document. Bij het versturen kun je de tekst nog aanpassen voor die ene mail.", "Muted")
        uitleg.TextWrapping = TextWrapping.Wrap
        velden.Children.Add(uitleg)
        velden.Children.Add(_herkomst)
        velden.Children.Add(_melding)

        Dim kaartVak As New Border With {.Child = velden}
        kaartVak.Classes.Add("Card")
        Dim lijn As New StackPanel()
        lijn.Children.Add(balk)
        lijn.Children.Add(afzenderKader)
        lijn.Children.Add(kaartVak)
        Content = New ScrollViewer With {.Content = lijn, .Padding = New Thickness(0, 0, 14, 0)}

        ' These indices are set before the SelectionChanged handlers are attached, so no load
        ' starts before the company list is known.
        _soort.SelectedIndex = 0
        _taal.SelectedIndex = 0

        ' Write permission decides whether saving, reverting and setting a sender are offered at
        ' all; without it the texts can still be browsed.
        Dim schrijven = _diensten.Mag(21, Toegang.Schrijven)
        _btnBewaar.IsVisible = schrijven
        _onderwerp.IsReadOnly = Not schrijven
        ' Geen bewaarknop betekent: geen bewaren, dus ook geen eigen afzender stellen.
        _btnAfzender.IsVisible = schrijven
        _afzender.IsReadOnly = Not schrijven

        ' Every selection change reloads the text, but while _laden is set WisselAsync only marks
        ' that a reload is due, which LaadAsync does once it is done. Otherwise filling the company
        ' list, or a change made during a load, would start a second load alongside the first.
        AddHandler _soort.SelectionChanged, Async Sub(s, e) Await WisselAsync()
        AddHandler _taal.SelectionChanged, Async Sub(s, e) Await WisselAsync()
        AddHandler _bedrijf.SelectionChanged, Async Sub(s, e) Await WisselAsync()
        AddHandler _btnBewaar.Click, Async Sub(s, e) Await BewaarAsync()
        AddHandler _btnTerug.Click, Async Sub(s, e) Await TerugAsync()
        AddHandler _btnAfzender.Click, Async Sub(s, e) Await BewaarAfzenderAsync()
        ' Posted so the first load runs after construction, with companies loaded first so Gekozen
        ' and the sender box see the company selection.
        Dispatcher.UIThread.Post(Async Sub()
                                     Await LaadBedrijvenAsync()
                                     Await LaadAsync()
                                 End Sub)
    End Sub

    Private Shared Function Veld(label As String, c As Control) As Control
        Dim v As New StackPanel With {.Spacing = 5}
        v.Children.Add(Kaart.CreateTextBlock(label, "FieldLabel"))
        v.Children.Add(c)
        Return v
    End Function

    Private Function Gekozen() As (Soort As DocumentSoort, Taal As Integer, Bedrijf As Integer)
        ' Falls back to 1 (Factuur) and, below, to language 1 when nothing is selected; for
        ' example, kind Aanmaning with company 3 selected still yields company 0.
        Dim soort = CType(If(TryCast(_soort.SelectedItem, Keuze)?.Waarde, 1), DocumentSoort)
        ' Een afspraak en een aanmaning hebben geen bedrijf.
        Dim bedrijfId = If(Not MetBedrijf(soort), 0, If(TryCast(_bedrijf.SelectedItem, MailBedrijf)?.Id, 0))
        Return (soort, If(TryCast(_taal.SelectedItem, Keuze)?.Waarde, 1), bedrijfId)
    End Function

    Private Shared Function MetBedrijf(s As DocumentSoort) As Boolean
        Return Not IsAfspraak(s) AndAlso Not s = DocumentSoort.Aanmaning
    End Function

    Private Function BedrijfNaam(id As Integer) As String
        ' Gives a generic label when the list was never filled (fewer than two companies) or the
        ' id is not in it.
        Return If(TryCast(_bedrijf.ItemsSource, List(Of MailBedrijf))?.FirstOrDefault(Function(x) x.Id = id)?.Naam,
            VtF($"bedrijf {id}"))
    End Function

    Private Async Function LaadBedrijvenAsync() As Task
        Try
            Dim lijst = Await _diensten.Versturen.MailBedrijvenAsync()
            ' With zero or one company the combo box stays hidden and without items, so Gekozen
            ' always returns company 0 and only general texts are edited.
            If lijst.Count >= 2 Then
                ' Set before filling the list, so the SelectionChanged fired by ItemsSource and
                ' SelectedIndex only marks _opnieuw; the LaadAsync that follows clears that mark.
                _laden = True
                ' The Id 0 entry stands for the general text that applies to every company without
                ' its own text.
                Dim iedereen As New List(Of MailBedrijf) From {New MailBedrijf With {.Id = 0, .Naam = "Alle bedrijven"}}
                iedereen.AddRange(lijst)
                _bedrijf.ItemsSource = iedereen
                _bedrijf.SelectedIndex = 0
                _bedrijf.IsVisible = True
            End If
        Catch ex As Exception
            _melding.Text = Vt("De facturatiebedrijven laden lukte niet: ") & ex.Message
        Finally
            ' Also reached on failure and on the short-list path, so WisselAsync is never left
            ' blocked.
            _laden = False
        End Try
    End Function

    Private Async Function BewaarAfzenderAsync() As Task
        Dim bedr = TryCast(_bedrijf.SelectedItem, MailBedrijf)
        ' The sender belongs to one company, so nothing is stored for the Alle bedrijven entry.
        If bedr Is Nothing OrElse bedr.Id = 0 Then Return
        Dim afzender = If(_afzender.Text, "").Trim()
        _btnAfzender.IsEnabled = False
        Try
            Await _diensten.Versturen.BewaarAfzenderAsync(bedr.Id, afzender)
            ' Updating the list item keeps the cached company in step, so LaadAsync shows the
            ' saved sender after switching back without refetching the list.
            bedr.Afzender = afzender
            _afzenderMelding.Text = If(afzender = "",
                VtF($"Bewaard: mails van {bedr.Naam} vertrekken van je gewone account."),
                VtF($"Bewaard: mails van {bedr.Naam} vertrekken van {afzender}. In het mailvenster zie je het adres bij ""Van"" en kun je het nog wijzigen."))
        Catch ex As Exception
            _afzenderMelding.Text = Vt("Bewaren lukte niet: ") & ex.Message
        Finally
            _btnAfzender.IsEnabled = True
        End Try
    End Function

    Private Async Function WisselAsync() As Task
        ' A change during a running load is only remembered; the running LaadAsync replays it when
        ' done.
        If _laden Then
            _opnieuw = True
        Else
            Await LaadAsync()
        End If
    End Function

    Private Async Function LaadAsync() As Task
        _laden = True
        ' Cleared at the start, so marks set before this load (such as while filling the company
        ' list) do not cause an extra load.
        _opnieuw = False
        Try
            Dim keuze = Gekozen()
            ' Elke soort toont enkel de velden die erin kunnen vallen.
            _editor.Velden = If(keuze.Soort = DocumentSoort.Aanmaning, MailVelden.Aanmaning, If(IsAfspraak(keuze.Soort), MailVelden.Afspraak, MailVelden.Alle))
            ' Een afspraak gaat naar klant of naar de eigen technieker, niet van een bedrijf uit.
            _bedrijf.IsEnabled = MetBedrijf(keuze.Soort)
            Dim bedr = TryCast(_bedrijf.SelectedItem, MailBedrijf)
            ' The sender box depends on the selected company, not on the kind; for example,
            ' company 2 selected shows its sender and Alle bedrijven hides it.
            _afzenderVak.IsVisible = _bedrijf.IsVisible AndAlso bedr IsNot Nothing AndAlso bedr.Id > 0
            If _afzenderVak.IsVisible Then
                _afzender.Text = bedr.Afzender
                _afzenderMelding.Text = VtF($"De afzender van {bedr.Naam} geldt voor al zijn mails (elke soort en taal). Leeg = de gebruiker verstuurt met zijn gewone account.")
            End If
            ' The service returns the template that applies to the selection, which may be the
            ' general one; _huidig.Bedrijf and IsEigen tell which one it is.
            _huidig = Await _diensten.Versturen.SjabloonAsync(keuze.Soort, keuze.Taal, keuze.Bedrijf)
            _onderwerp.Text = _huidig.Onderwerp
            _cc.Text = _huidig.Cc
            _bcc.Text = _huidig.Bcc
            _editor.Html = _huidig.Html
            ' Only above 0 when the kind takes a company and a real company is selected, as
            ' Gekozen ensures.
            If keuze.Bedrijf > 0 Then
                ' Facturatiebedrijf: er is de algemene tekst (van elk bedrijf) en soms zijn eigen tekst.
                Dim naam = BedrijfNaam(keuze.Bedrijf)
                _btnTerug.Content = "Terug naar de algemene tekst"
                ' A returned Bedrijf equal to the chosen one means the company has its own text;
                ' any other value means the general text was supplied instead.
                _herkomst.Text = If(_huidig.Bedrijf = keuze.Bedrijf,
                    VtF($"Dit is de eigen tekst van {naam}. Documenten van {naam} krijgen deze tekst; de andere bedrijven de algemene."),
                    VtF($"{naam} heeft nog geen eigen tekst voor deze soort en taal: het krijgt de algemene tekst hieronder. ") &
                    VtF($"Pas ze aan en bewaar om een eigen tekst voor {naam} te maken.")
                )
                ' Reverting only makes sense when an own company text exists and the user may
                ' save.
                _btnTerug.IsVisible = (_huidig.Bedrijf = keuze.Bedrijf) AndAlso _btnBewaar.IsVisible
            Else
                ' Geen bedrijf: alle bedrijven, een aanmaning of een afspraak.
                _btnTerug.Content = If(IsAfspraak(keuze.Soort), "Terug naar de standaardtekst", "Terug naar de tekst van TALTENIX")
                ' Example: French (Taal 2) Factuur with no own text and empty Html gets the
                ' falls-back-to-Dutch message; an Aanmaning with empty Html instead says the mail
                ' starts empty, with a note about its standard text.
                _herkomst.Text = If(IsAfspraak(keuze.Soort),
                    If(_huidig.IsEigen, "Dit is jullie eigen afspraaktekst (werkbon › Afspraak mailen). Regels met een leeg veld, bv. ""Wat: @WAT"", vallen bij het versturen weg.",
                       "Dit is de standaardtekst van de app. Pas ze aan en bewaar om jullie eigen versie te gebruiken. Regels met een leeg veld vallen bij het versturen weg."),
                    If(_huidig.IsEigen, "Dit is de tekst van deze app. TALTENIX gebruikt nog zijn eigen tekst (Begeleidende e-mailtekst).",
                    If(_huidig.Html = "", If(keuze.Taal > 1 AndAlso keuze.Soort <> DocumentSoort.Aanmaning,
                    "Er is nog geen tekst voor deze soort in deze taal: een document in deze taal krijgt dan de Nederlandse tekst, met een melding in het mailvenster om te vertalen.",
                    Vt("Er is nog geen tekst voor deze soort en taal: de mail start dan leeg") & If(keuze.Soort = DocumentSoort.Aanmaning, Vt(" (een aanmaning krijgt een standaardtekst in de taal van de klant)."), ".")),
                    "Dit is de tekst uit TALTENIX (zonder opmaak overgenomen). Pas ze aan en bewaar: dan gebruikt deze app voortaan jouw versie; TALTENIX de zijne.")))
                _btnTerug.IsVisible = _huidig.IsEigen AndAlso _btnBewaar.IsVisible
            End If
            ' Cleared only on success; this is why BewaarAsync and TerugAsync set their own
            ' message after their reload.
            _melding.Text = ""
        Catch ex As Exception
            _melding.Text = Vt("Laden lukte niet: ") & ex.Message
        Finally
            _laden = False
        End Try
        ' Runs after _laden is reset, so the recursive call can proceed; it repeats until no
        ' change arrived during a load.
        If _opnieuw Then Await LaadAsync()
    End Function

    Private Async Function BewaarAsync() As Task
        Dim keuze = Gekozen()
        Dim s As New MailSjabloon()
        s.Soort = keuze.Soort
        s.Taal = keuze.Taal
        s.Bedrijf = keuze.Bedrijf
        s.Onderwerp = If(_onderwerp.Text, "").Trim()
        s.Cc = If(_cc.Text, "").Trim()
        s.Bcc = If(_bcc.Text, "").Trim()
        ' The editor HTML is awaited before the button is disabled and before the service call.
        s.Html = Await _editor.HaalHtmlAsync()
        _btnBewaar.IsEnabled = False
        Try
            Await _diensten.Versturen.BewaarSjabloonAsync(s)
            ' The reload comes before the message because a successful LaadAsync clears _melding
            ' and refreshes the origin text and revert button.
            Await LaadAsync()
            ' Example: Factuur, Nederlands, company 3 gives "…voor factuur in het Nederlands van
            ' <name>."; the non-French branch lowercases the kind but not the language.
            _melding.Text = If(Vertaling.IsFrans,
                VtF($"Bewaard. Vanaf nu gebruikt deze app deze tekst voor {Vt(Soorten.First(Function(k) k.Waarde = CInt(keuze.Soort)).Tekst).ToLowerInvariant()} in het {Vt(Talen.First(Function(k) k.Waarde = keuze.Taal).Tekst).ToLowerInvariant()}") & If(keuze.Bedrijf > 0, VtF($" van {BedrijfNaam(keuze.Bedrijf)}"), "") & ".",
                "Bewaard. Vanaf nu gebruikt deze app deze tekst voor " & Soorten.First(Function(k) k.Waarde = CInt(keuze.Soort)).Tekst.ToLowerInvariant() & " in het " & Talen.First(Function(k) k.Waarde = keuze.Taal).Tekst & If(keuze.Bedrijf > 0, $" van {BedrijfNaam(keuze.Bedrijf)}", "") & "."
            )
        Catch ex As Exception
            _melding.Text = Vt("Bewaren lukte niet: ") & ex.Message
        Finally
            _btnBewaar.IsEnabled = True
        End Try
    End Function

    Private Async Function TerugAsync() As Task
        Dim keuze = Gekozen()
        Try
            ' Removes the own text for the current selection; afterwards LaadAsync shows the
            ' general, standard or imported text that applies again.
            Await _diensten.Versturen.SjabloonTerugAsync(keuze.Soort, keuze.Taal, keuze.Bedrijf)
            Await LaadAsync()
            _melding.Text = If(keuze.Bedrijf > 0,
                VtF($"De eigen tekst van {BedrijfNaam(keuze.Bedrijf)} is weg: het krijgt weer de algemene tekst."),
                If(IsAfspraak(keuze.Soort), "De eigen tekst is weg: de standaardtekst geldt weer.",
                "De eigen tekst is weg: deze app gebruikt weer de tekst van TALTENIX."))
        Catch ex As Exception
            _melding.Text = Vt("Lukte niet: ") & ex.Message
        End Try
    End Function

End Class
