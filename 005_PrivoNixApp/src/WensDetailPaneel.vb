' Shows one chosen wish in a scrollable panel and lets the user act on it. ToonAsync is the single
' entry for loading: it records the id, fetches the detail from _v.Dienst.Wensen, and Bouw then
' rebuilds every child of _inhoud from _detail, with Stemblok, Reactie and Reageervak building the
' sub-blocks. Voting, replying, publishing and reviewing each call the service, then
' _v.VernieuwAsync, then ToonAsync again for the chosen wish, so the panel is rebuilt from fresh
' data rather than patched. The fields _id, _detail and _versie are shared by all of these, and
' _versie lets a newer ToonAsync call win over a slower older one. Whether _v.Wie.Beheerder is set
' decides which blocks, buttons and texts appear.
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Controls.Primitives
Imports Avalonia.Interactivity
Imports Avalonia.Layout
Imports Avalonia.Media
Imports PrivoNix.Wensen

''' <summary>
''' Het detailpaneel van de wensenlijst.
''' Toont één gekozen wens: titel, status, het antwoord van Taltenix,
''' omschrijving, stemmen, reacties en het reageervak; voor Taltenix ook
''' de interne notitie, publiceren en beoordelen.
''' </summary>
Friend Class WensDetailPaneel
    Inherits UserControl

    ''' <summary>
    ''' Supplies the service (Dienst), the current user (Ik, Wie), the loaded list (Alle), list
    ''' refreshing and navigation to another wish.
    ''' </summary>
    Private ReadOnly _v As WensenView
    Private ReadOnly _lijst As WensenLijst
    ''' <summary>
    ''' Emptied and refilled on every load or rebuild; it is the only content of the scroll viewer.
    ''' </summary>
    Private ReadOnly _inhoud As New StackPanel With {.Spacing = 12, .Margin = New Thickness(20, 18, 20, 20)}
    ''' <summary>
    ''' Created once and re-added at each rebuild, so an error message from an action stays visible
    ''' until the next Bouw clears it with Meld("").
    ''' </summary>
    Private ReadOnly _melding As TextBlock = Kaart.CreateTextBlock("", "Muted")

    ''' <summary>
    ''' The wish asked for most recently, set before any await; 0 means none, and the action
    ''' handlers compare against it to see whether the user moved on.
    ''' </summary>
    Private _id As Integer
    ''' <summary>
    ''' The last successfully loaded detail; it is Nothing for id 0 and after a failed load.
    ''' </summary>
    Private _detail As WensDetail
    ''' <summary>
    ''' Counts ToonAsync calls: each call takes the next number, and only the call holding the
    ''' current number may write _detail or the content.
    ''' </summary>
    Private _versie As Integer

    Friend Sub New(v As WensenView, lijst As WensenLijst)
        _v = v
        _lijst = lijst
        _melding.TextWrapping = TextWrapping.Wrap
        _melding.Foreground = Thema.Borstel("#C53030")
        ' Horizontal scrolling is disabled so the content gets the viewer's width and wrapping
        ' text wraps instead of growing sideways.
        Dim sv As New ScrollViewer With {
            .Content = _inhoud,
            .HorizontalScrollBarVisibility = ScrollBarVisibility.Disabled
        }
        Content = sv
        ' Starts in the empty state with its hint card.
        Toon(0)
    End Sub

    Private Sub Meld(tekst As String)
        _melding.Text = tekst
        ' An empty text hides the block, so Meld("") both clears and hides an earlier message.
        _melding.IsVisible = tekst <> ""
    End Sub

    ''' <summary>Toont het paneel deze wens al?</summary>
    Friend Function Toont(id As Integer) As Boolean
        ' True only once the detail for that id has arrived: while a load is running, _id already
        ' matches but _detail does not, so the result is False. For id 0 no detail is needed.
        Return _id = id AndAlso (id = 0 OrElse (_detail IsNot Nothing AndAlso _detail.Wens.Id = id))
    End Function

    Friend Sub Toon(id As Integer)
#Disable Warning BC42358 ' Dit is de synchrone wrapper
        ' The task is not awaited, so callers return at once; a WensenFout during loading is shown
        ' by ToonAsync itself.
        ToonAsync(id)
#Enable Warning BC42358
    End Sub

    ' ─────────────────────────────────────────────────────────────────
    '  Tekstblokjes
    ' ─────────────────────────────────────────────────────────────────

    Private Shared Function Alinea(tekst As String,
                                   Optional klasse As String = "Body") _
                                   As TextBlock
        Dim blok = Kaart.CreateTextBlock(tekst, klasse)
        ' Wrapping is switched on so long user text stays within the panel width.
        blok.TextWrapping = TextWrapping.Wrap
        Return blok
    End Function

    ''' <summary>Bouwt de inhoud uit <see cref="_detail"/>.</summary>
    Private Sub Bouw()
        ' Bouw assumes _detail is set; ToonAsync calls it only right after storing a loaded
        ' detail.
        Dim w = _detail.Wens
        Dim beheerder = _v.Wie.Beheerder

        ' Everything is rebuilt from scratch, including any loading card ToonAsync placed.
        _inhoud.Children.Clear()
        Meld("")

        ' Titel
        _inhoud.Children.Add(New TextBlock With {
            .Text = w.Titel, .FontSize = 19, .FontWeight = FontWeight.SemiBold,
            .TextWrapping = TextWrapping.Wrap
        })

        ' Status, onderdeel en zichtbaarheid als kleine balletjes.
        Dim labels As New WrapPanel With {.Orientation = Orientation.Horizontal}
        ' Every label gets the same right and bottom margin so the badges keep their spacing when
        ' the WrapPanel breaks them over several lines.
        Dim voegBij = Sub(c As Control)
                          c.Margin = New Thickness(0, 0, 6, 4)
                          labels.Children.Add(c)
                      End Sub
        voegBij(WensenTeksten.StatusBadge(w))
        If w.Onderdeel <> "" Then _
            voegBij(WensenTeksten.Label(VertaalFuncties.Vt(w.Onderdeel)))
        ' Only the managing side sees the visibility badge; its text and both colours follow
        ' Gepubliceerd.
        If beheerder Then _
            voegBij(WensenTeksten.Badge(If(w.Gepubliceerd,
                VertaalFuncties.Vt("Zichtbaar voor alle klanten"),
                VertaalFuncties.Vt("Enkel aanvrager en Taltenix")),
                If(w.Gepubliceerd, "#4E7A0F", "#6B7280"),
                If(w.Gepubliceerd, "#EAF5D7", "#F4F6F8")))
        If w.Voorbeeld Then _
            voegBij(WensenTeksten.Label(VertaalFuncties.Vt("fictief")))
        _inhoud.Children.Add(labels)

        ' Wie het vroeg: de aanvrager en wie precies, voor Taltenix; bij de
        ' eigen wens "jullie", anders enkel een neutrale omschrijving.
        Dim wie As String
        ' Example: for the managing side with Aanvrager and Door both empty the text is "?"; with
        ' both filled it is the requester followed by Door in brackets. A customer never sees
        ' another customer's name.
        If beheerder Then
            wie = If(w.Aanvrager <> "", w.Aanvrager, "?") &
                  If(w.Door <> "", " (" & w.Door & ")", "")
        ElseIf w.Eigen Then
            wie = VertaalFuncties.Vt("jullie") &
                  If(w.Door <> "", " (" & w.Door & ")", "")
        Else
            wie = VertaalFuncties.Vt("een klant")
        End If
        _inhoud.Children.Add(Alinea(
            VertaalFuncties.VtF($"Wens #{w.Id}, gevraagd door {wie} op {w.Aangemaakt:d/MM/yyyy}."), "Muted"))

        ' The vote block comes right after the header line, before the answer and the management
        ' blocks.
        _inhoud.Children.Add(Stemblok(w, beheerder))

        ' Het eindantwoord, in de status-accentkleur van de wens, als er
        ' een antwoord is (de status verschijnt al bovenaan).
        If w.Reden <> "" OrElse w.Status = WensStatus.AlIngebouwd Then
            ' Kleuren gives a pair per status: Item1 colours the heading and the left border,
            ' Item2 the background.
            Dim kleur = WensenTeksten.Kleuren(w.Status)
            Dim antwoord As New StackPanel With {.Spacing = 6}
            antwoord.Children.Add(New TextBlock With {
                .Text = VertaalFuncties.Vt("Antwoord van Taltenix"), .FontWeight = FontWeight.SemiBold,
                .Foreground = Thema.Borstel(kleur.Item1)
            })
            If w.Reden <> "" Then antwoord.Children.Add(Alinea(w.Reden))
            ' Opgegaan in een andere wens.
            If w.Status = WensStatus.AlIngebouwd AndAlso w.SamengevoegdMet > 0 Then
                ' The merge target is looked up only in the list already loaded in _v.Alle; if it
                ' is not there, no link button is added.
                Dim naar = _v.Alle.FirstOrDefault(Function(x) x.Id = w.SamengevoegdMet)
                If naar IsNot Nothing Then
                    ' The id is copied to a local so the click lambda holds only that number.
                    Dim naarWens = naar.Id
                    Dim knop As New Button With {
                        .Content = VertaalFuncties.VtF($"→ Naar de wens: {naar.Titel}"),
                        .HorizontalAlignment = HorizontalAlignment.Left
                    }
                    knop.Classes.Add("Ghost")
                    AddHandler knop.Click, Sub(s, e) _v.ToonWens(naarWens)
                    antwoord.Children.Add(knop)
                End If
            End If
            _inhoud.Children.Add(New Border With {
                .Child = antwoord,
                .Background = Thema.Borstel(kleur.Item2),
                .CornerRadius = New CornerRadius(8),
                .BorderBrush = Thema.Borstel(kleur.Item1),
                .BorderThickness = New Thickness(4, 0, 0, 0),
                .Padding = New Thickness(14, 10)})
        ElseIf w.Status = WensStatus.Nieuw AndAlso Not beheerder Then
            ' Nog niet beoordeeld: de klant ziet waar de wens staat.
            _inhoud.Children.Add(Alinea(
                "Taltenix heeft deze wens nog niet beoordeeld. " &
                "Andere klanten zien ze pas als Taltenix ze publiceert, en nooit " &
                "wie ze vroeg.", "Muted"))
        End If

        ' Beheer: de interne notitie, en publiceren (naar klanten,
        ' zodat ze kunnen stemmen) plus beoordelen.
        If beheerder Then
            If w.Notitie <> "" Then
                Dim notitie As New StackPanel With {.Spacing = 4}
                notitie.Children.Add(New TextBlock With {
                    .Text = VertaalFuncties.Vt("Interne notitie (enkel Taltenix)"), .FontWeight = FontWeight.SemiBold,
                    .Foreground = Thema.Borstel("#8A6100")
                })
                notitie.Children.Add(Alinea(w.Notitie))
                _inhoud.Children.Add(New Border With {
                    .Child = notitie,
                    .Background = Thema.Borstel("#FFF7DB"),
                    .CornerRadius = New CornerRadius(8),
                    .Padding = New Thickness(14, 10)})
            End If
            Dim beheer As New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 8}
            ' Publishing is offered only for a wish that is unpublished and not AlIngebouwd; the
            ' review button is always added for the managing side and gets the Primary style once
            ' the wish is published.
            If Not w.Gepubliceerd AndAlso w.Status <> WensStatus.AlIngebouwd Then
                Dim publiceer As New Button With {.Content = "Publiceren"}
                publiceer.Classes.Add("Primary")
                ToolTip.SetTip(publiceer, "Zichtbaar voor alle klanten " &
                    "(zonder naam van de aanvrager), zodat ze kunnen stemmen. " &
                    "Een nieuwe wens komt op In overweging.")
                AddHandler publiceer.Click, AddressOf PubliceerKlik
                beheer.Children.Add(publiceer)
            End If
            Dim beoordeel As New Button With {.Content = "Beoordelen…"}
            beoordeel.Classes.Add(If(w.Gepubliceerd, "Primary", "Secondary"))
            AddHandler beoordeel.Click, AddressOf BeoordeelKlik
            beheer.Children.Add(beoordeel)
            _inhoud.Children.Add(beheer)
        End If
        ' The message block sits right under the action buttons, so errors from publishing or
        ' reviewing appear next to them.
        _inhoud.Children.Add(Ouder.Los(_melding))

        ' Beschrijving
        If w.Omschrijving <> "" Then
            _inhoud.Children.Add(Kaart.CreateTextBlock("Omschrijving", "SectionTitle"))
            _inhoud.Children.Add(Alinea(w.Omschrijving))
        End If

        ' Waarom en hoe vaak: enkel voor de aanvrager en Taltenix
        If w.Waarom <> "" Then
            _inhoud.Children.Add(Kaart.CreateTextBlock("Waarom en hoe vaak", "SectionTitle"))
            _inhoud.Children.Add(Alinea(w.Waarom))
            ' Customers get a note that this section is private; the managing side does not.
            If Not beheerder Then _
                _inhoud.Children.Add(Alinea("Dit zien enkel jullie en Taltenix.", "Muted"))
        End If

        ' Wie wil dit: de bedrijven die stemden (enkel voor Taltenix)
        If beheerder AndAlso _detail.Stemmers.Count > 0 Then
            _inhoud.Children.Add(Kaart.CreateTextBlock("Wie wil dit", "SectionTitle"))
            ' The company names of all voters are joined with commas, in the order the service
            ' returned them.
            _inhoud.Children.Add(Alinea(
                String.Join(", ", _detail.Stemmers.Select(Function(x) x.Bedrijf)),
                "Muted"))
        End If

        ' Reacties
        _inhoud.Children.Add(Kaart.CreateTextBlock("Reacties en geschiedenis", "SectionTitle"))
        ' Each entry becomes either a timeline row or a text block (see Reactie), kept in the
        ' order received.
        For Each r In _detail.Reacties
            _inhoud.Children.Add(Reactie(r, beheerder))
        Next
        ' The reply box closes the content and is built fresh on every rebuild, so unsent text is
        ' lost when the panel reloads.
        _inhoud.Children.Add(Reageervak(w, beheerder))
    End Sub

    ''' <summary>Het stemblok: hoeveel klanten de wens willen, met de
    ''' stemknop voor andere klanten.</summary>
    Private Function Stemblok(w As Wens, beheerder As Boolean) As Control
        Dim rij As New DockPanel
        Dim tekst As New StackPanel With {.Spacing = 2, .VerticalAlignment = VerticalAlignment.Center}
        ' Example: 1 gives the singular text; 0 or 3 give the plural form with the number.
        tekst.Children.Add(New TextBlock With {
            .Text = If(w.Stemmen = 1, VertaalFuncties.Vt("1 klant wil dit"),
                       VertaalFuncties.VtF($"{w.Stemmen} klanten willen dit")),
            .FontSize = 15, .FontWeight = FontWeight.SemiBold})
        Dim uitleg As String
        ' The explanation is chosen in order: managing side, own wish, already voted and still
        ' open, open, closed. An own wish never shows the vote button, since the request already
        ' counts as a vote.
        If beheerder Then
            uitleg = If(w.KanStemmen, "Klanten kunnen stemmen.",
                        "Stemmen kan enkel op een gepubliceerde wens die nog niet beslist is.")
        ElseIf w.Eigen Then
            uitleg = "Jullie aanvraag telt mee als stem."
        ElseIf w.Gestemd AndAlso w.KanStemmen Then
            uitleg = "Jullie stemden: Taltenix weet dat jullie dit ook willen."
        ElseIf w.KanStemmen Then
            uitleg = "Één stem per bedrijf. Taltenix ziet hoeveel klanten iets willen."
        Else
            uitleg = "Hierop kan je niet meer stemmen."
        End If
        tekst.Children.Add(Kaart.CreateTextBlock(uitleg, "Muted"))
        If Not beheerder AndAlso Not w.Eigen AndAlso w.KanStemmen Then
            ' The direction is fixed when the block is built: a click after voting withdraws and a
            ' click before it votes; the rebuild after StemAsync flips it.
            Dim wordtGestemd = Not w.Gestemd
            Dim knop As New Button With {
                .Content = If(w.Gestemd, "Stem intrekken", "Wij willen dit ook"),
                .VerticalAlignment = VerticalAlignment.Center
            }
            knop.Classes.Add(If(w.Gestemd, "Secondary", "Primary"))
            AddHandler knop.Click, Async Sub(s, e) Await StemAsync(wordtGestemd)
            ' The button is docked right and added before the text, so the text fills the
            ' remaining width.
            DockPanel.SetDock(knop, Dock.Right)
            rij.Children.Add(knop)
        End If
        rij.Children.Add(tekst)
        Dim kader As New Border With {
            .Child = rij,
            .CornerRadius = New CornerRadius(8),
            .Padding = New Thickness(14, 10)}
        kader.Classes.Add("Uitleg")
        Return kader
    End Function

    ''' <summary>Een reactie: een tijdlijn-rij voor een wijziging in de
    ''' geschiedenis, anders een tekstblok van Taltenix of van een klant.</summary>
    Private Function Reactie(r As WensReactie, beheerder As Boolean) As Control
        ' Any kind other than Normaal is a history entry, rendered as a compact timeline row.
        If r.Soort <> WensReactieSoort.Normaal Then
            ' Merges use a fixed colour; other entries take the status accent, and a missing
            ' Status falls back to the enum's default value through GetValueOrDefault.
            Dim kleur = If(r.Soort = WensReactieSoort.SamenvoegenNaar, "#4E7A0F",
                           WensenTeksten.Kleuren(r.Status.GetValueOrDefault).Item1)
            ' The dot and time columns size to their content; the text takes the rest and wraps.
            Dim rij As New Grid With {.ColumnDefinitions = New ColumnDefinitions("Auto,Auto,*")}
            rij.Margin = New Thickness(2, 0, 0, 0)
            Dim stip As New Border With {
                .Width = 8, .Height = 8, .CornerRadius = New CornerRadius(4),
                .VerticalAlignment = VerticalAlignment.Top,
                .Margin = New Thickness(0, 5, 8, 0),
                .Background = Thema.Borstel(kleur)}
            Dim wanneer As New TextBlock With {
                .Text = WensenTeksten.Wanneer(r.Aangemaakt), .FontSize = 12,
                .Foreground = Thema.Borstel("#8A939E"),
                .Margin = New Thickness(0, 1, 8, 0)}
            Dim tekst As New TextBlock With {
                .Text = WensenTeksten.Geschiedenis(r), .FontSize = 12.5,
                .Foreground = Thema.Borstel("#4A5568"),
                .TextWrapping = TextWrapping.Wrap}
            rij.Children.Add(stip)
            Grid.SetColumn(wanneer, 1) : rij.Children.Add(wanneer)
            Grid.SetColumn(tekst, 2) : rij.Children.Add(tekst)
            Return rij
        End If

        ' Van picks the style by exact, case-sensitive string match: one value marks the managing
        ' side, "eigen" the user's own company, and any other value gets the neutral style.
        Dim vanTaltenix = (r.Van = "taltenix")
        Dim kop As New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 8}
        kop.Children.Add(New TextBlock With {
            .Text = WensenTeksten.Van(r, beheerder),
            .FontWeight = FontWeight.SemiBold, .FontSize = 12.5,
            .Foreground = Thema.Borstel(If(vanTaltenix, "#0A72C2", "#1F2933"))})
        kop.Children.Add(New TextBlock With {
            .Text = WensenTeksten.Wanneer(r.Aangemaakt), .FontSize = 12,
            .Foreground = Thema.Borstel("#8A939E")})
        Dim inhoud As New StackPanel With {.Spacing = 4}
        inhoud.Children.Add(kop)
        inhoud.Children.Add(Alinea(r.Tekst))
        Return New Border With {
            .Child = inhoud,
            .CornerRadius = New CornerRadius(8),
            .Padding = New Thickness(12, 8),
            .Background = Thema.Borstel(If(vanTaltenix, "#EEF5FC",
                                           If(r.Van = "eigen", "#F4F6F8", "#FAFAFB"))),
            .BorderBrush = Thema.Borstel("#E3E7EC"),
            .BorderThickness = New Thickness(1)}
    End Function

    ''' <summary>De onderkant van het vak: de tekst en het versturen. Wie
    ''' het leest hangt af van wie schrijft en hoe de wens zichtbaar staat
    ''' (als Taltenix ze publiceert, leest elke klant het).</summary>
    Private Function Reageervak(w As Wens, beheerder As Boolean) As Control
        ' MaxLength stops typing at 2000 characters before anything is sent.
        Dim antw As New TextBox With {
            .AcceptsReturn = True, .TextWrapping = TextWrapping.Wrap, .MinHeight = 60,
            .MaxLength = 2000,
            .Watermark = If(beheerder, "Antwoord aan de klant(en)…",
                            "Schrijf een reactie, bv. hoe jullie het zouden gebruiken…")}
        Dim verstuur As New Button With {.Content = "Reageren",
                                         .HorizontalAlignment = HorizontalAlignment.Left}
        verstuur.Classes.Add("Secondary")
        AddHandler verstuur.Click,
            Async Sub(s2, e2)
                ' A null Text counts as empty and whitespace is trimmed, so a blank reply sends
                ' nothing.
                Dim tekst = If(antw.Text, "").Trim()
                If tekst = "" Then Exit Sub
                ' The button is disabled during the request so a double click cannot post the same
                ' reply twice.
                verstuur.IsEnabled = False
                Try
                    ' The reply is sent in the name of _v.Ik.
                    Await _v.Dienst.Wensen.ReageerAsync(
                        w.Id, tekst, _v.Ik)
                    antw.Text = ""
                    Await _v.VernieuwAsync()
                    ' After the list refresh, the wish is re-shown only if the user has not chosen
                    ' another one meanwhile.
                    If _id = w.Id Then Await ToonAsync(w.Id)
                Catch ex As WensenFout
                    ' A WensenFout is shown in the message block; the typed text stays in the box
                    ' so it can be sent again.
                    Meld(WensenTeksten.Uitleg(ex))
                End Try
                verstuur.IsEnabled = True
            End Sub

        Dim bereik As String
        ' The hint tells who will read the reply: for the managing side it depends only on
        ' publication; for a customer, others read it only when the wish is published and not
        ' AlIngebouwd.
        If beheerder Then
            bereik = If(w.Gepubliceerd,
                    "Je antwoord komt als Taltenix bij de wens: elke klant " &
                    "die ze ziet, leest het.",
                    "De wens is niet gepubliceerd: enkel de aanvrager leest je antwoord.")
        ElseIf w.Gepubliceerd AndAlso w.Status <> WensStatus.AlIngebouwd Then
            bereik = "Andere klanten lezen je reactie ook, zonder jullie " &
                     "bedrijfsnaam of je naam."
        Else
            bereik = "Enkel Taltenix leest mee."
        End If
        Dim box As New StackPanel With {.Spacing = 6, .Margin = New Thickness(0, 4, 0, 0)}
        box.Children.Add(antw)
        Dim knoprij As New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 10}
        knoprij.Children.Add(verstuur)
        Dim wat As TextBlock = Kaart.CreateTextBlock(bereik, "Muted")
        wat.VerticalAlignment = VerticalAlignment.Center
        wat.TextWrapping = TextWrapping.Wrap
        knoprij.Children.Add(wat)
        box.Children.Add(knoprij)
        Return box
    End Function

    ''' <summary>Start het beoordelen van de getoonde wens.</summary>
    Friend Sub BeoordeelVanuitProef()
#Disable Warning BC42358
        ' Not awaited, like Toon; it does nothing when no detail is loaded.
        BeoordeelAsync()
#Enable Warning BC42358
    End Sub

    ' ─────────────────────────────────────────────────────────────────
    '  Acties
    ' ─────────────────────────────────────────────────────────────────

    ''' <summary>Van id tot detail: toont de gekozen wens; het antwoord
    ''' van een verzoek dat intussen door een nieuwer is ingehaald, wordt
    ''' genegeerd.</summary>
    Friend Async Function ToonAsync(id As Integer) As Task
        ' _id is set before the first await so Toont and the action handlers see the new choice at
        ' once.
        _id = id
        ' Example: Toon(5) then Toon(7) before 5 returns gives versions 1 and 2; when the detail
        ' for 5 arrives, 1 <> 2, so it is dropped and only 7 is built.
        Dim versie = _versie + 1
        _versie = versie
        ' The content is cleared before loading; when the same wish is reloaded no loading card is
        ' added, so the panel stays empty until Bouw refills it.
        _inhoud.Children.Clear()
        If id = 0 Then
            _detail = Nothing
            _inhoud.Children.Add(Kaart.Leeg("Kies links een wens om ze te lezen.", "lamp"))
            Exit Function
        End If
        If _detail Is Nothing OrElse _detail.Wens.Id <> id Then _
            _inhoud.Children.Add(Kaart.Laden("Laden…"))
        Try
            Dim d = Await _v.Dienst.Wensen.DetailAsync(id)
            If versie <> _versie Then Exit Function
            _detail = d
            Bouw()
        Catch ex As WensenFout
            ' A failure from an outdated request is ignored too, so it cannot replace the content
            ' of a newer one.
            If versie <> _versie Then Exit Function
            ' After an error the panel holds only the explanation, without the message block or
            ' reply box, and Toont returns False for this id.
            _detail = Nothing
            _inhoud.Children.Clear()
            Dim la As TextBlock = Kaart.CreateTextBlock(WensenTeksten.Uitleg(ex), "Muted")
            la.TextWrapping = TextWrapping.Wrap
            _inhoud.Children.Add(la)
        End Try
    End Function

    Private Async Function StemAsync(aan As Boolean) As Task
        Try
            ' The vote goes to the wish in _id at the time of the click; afterwards the list and
            ' the detail are reloaded so the count and the button update.
            Await _v.Dienst.Wensen.StemAsync(_id, aan)
            Await _v.VernieuwAsync()
            Await ToonAsync(_id)
        Catch ex As WensenFout
            Meld(WensenTeksten.Uitleg(ex))
        End Try
    End Function


    Private Async Function PubliceerAsync() As Task
        ' _detail is read without a check; the publish button exists only after Bouw, which needs
        ' a loaded detail.
        Dim w = _detail.Wens
        Try
            ' Publishing reuses the review call: every field is sent back as loaded, except that
            ' Gepubliceerd becomes True and a Nieuw status moves to InOverweging; any other status
            ' is kept.
            Await _v.Dienst.Wensen.BeoordeelAsync(w.Id,
                New WensBeoordeling With {
                    .Status = If(w.Status = WensStatus.Nieuw, WensStatus.InOverweging, w.Status),
                    .Gepubliceerd = True,
                    .Reden = w.Reden, .Versie = w.Versie,
                    .Notitie = w.Notitie, .SamenvoegenMet = w.SamengevoegdMet,
                    .Door = _v.Ik})
            Await _v.VernieuwAsync()
            If _id = w.Id Then Await ToonAsync(w.Id)
        Catch ex As WensenFout
            Meld(WensenTeksten.Uitleg(ex))
        End Try
    End Function

    Private Async Function BeoordeelAsync() As Task
        ' There is nothing to review while no detail is loaded, for example for id 0 or after a
        ' failed load.
        If _detail Is Nothing Then Exit Function
        ' Only a True result from the dialog triggers a refresh; a False result leaves the panel
        ' as it is.
        If Await WensenDialogen.BeoordeelAsync(_v, _detail) Then
            ' The id is read before awaiting, so the reload targets the wish that was
            ' reviewed, and only while it is still the chosen one.
            Dim id = _detail.Wens.Id
            Await _v.VernieuwAsync()
            If _id = id Then Await ToonAsync(id)
        End If
    End Function

    ' async-void-click-wrappers (op het hoofddraadje)

    Private Async Sub PubliceerKlik(s As Object, e As RoutedEventArgs)
        ' Async Sub lets the click handler await; a WensenFout is caught inside PubliceerAsync and
        ' shown through Meld.
        Await PubliceerAsync()
    End Sub

    Private Async Sub BeoordeelKlik(s As Object, e As RoutedEventArgs)
        ' The same pattern applies to reviewing; BeoordeelAsync does its own refresh after a True
        ' dialog result.
        Await BeoordeelAsync()
    End Sub

End Class
