' Maps the active screen to a manual and a section title, and keeps at most one manual window
' open. Voor looks up a sales document view by its Bronsoort in Bronnen first, and any screen by
' its short type name in Schermen. Open builds the window and its HandleidingView on the first
' call, or restores and activates the existing one, and then always asks the view to show the
' requested section. The two module fields are shared state: they are set together, and the
' window's Closed handler clears them together.
Imports Avalonia
Imports Avalonia.Controls

''' <summary>Opent de handleiding bij het scherm waar je bent, in een apart venster dat op de juiste sectie staat.</summary>
Public Module Hulp

    ''' <summary>
    ''' The single manual window. Nothing means none is open, and Open takes that as the signal to
    ''' build a new one.
    ''' </summary>
    Private _venster As Window
    ''' <summary>
    ''' The view inside _venster. It is kept in step with _venster, so Open always has a view to
    ''' call at its last line.
    ''' </summary>
    Private _weergave As HandleidingView

    ''' <summary>Wijs elk scherm een handleiding en een sectie toe. De sleutel is de typenaam van het scherm.</summary>
    Private ReadOnly Schermen As New Dictionary(Of String, (handleiding As String, titel As String))(StringComparer.Ordinal) From {
        {"MijnWerkView", ("welkom", "Mijn werk: je startscherm")},
        {"TakenView", ("welkom", "Mijn werk: je startscherm")},
        {"ChatView", ("welkom", "Chatten met collega's")},
        {"TakenlijstView", ("welkom", "Taken (tickets)")},
        {"RelatiesView", ("relaties", "De lijst zoeken en filteren")},
        {"RelatieFicheView", ("relaties", "Een relatie openen: het overzicht")},
        {"MailingView", ("relaties", "Mailing en groepen")},
        {"KboView", ("relaties", "Prospectie (KBO): nieuwe bedrijven per activiteit")},
        {"OffertesView", ("grote-offerte", "De lijst met offertes")},
        {"NieuweOfferteView", ("grote-offerte", "De lijst met offertes")},
        {"OfferteView", ("grote-offerte", "Een offerte berekenen")},
        {"OfferteGoedgekeurdView", ("grote-offerte", "De klant keurt goed: Goedgekeurd…")},
        {"OrderbevestigingenView", ("grote-offerte", "Orderbevestigingen en werkvoorbereidingen")},
        {"DossiersView", ("grote-offerte", "Dossiers")},
        {"DossierView", ("grote-offerte", "Dossiers")},
        {"VerkoopoffertesView", ("verkoop", "Verkoopoffertes maken en omzetten")},
        {"WerkbonnenView", ("verkoop", "Werkbonnen: uren, materiaal en technieker")},
        {"LeveringsbonnenView", ("verkoop", "Doorboeken: van werkbon of leveringsbon naar factuur")},
        {"FacturenView", ("verkoop", "Facturen en creditnota's")},
        {"CodaView", ("verkoop", "Betalingen en bankafschriften (CODA)")},
        {"BestelbonnenView", ("aankoop", "Bestelbonnen opvolgen")},
        {"BestelbonView", ("aankoop", "Een bestelbon maken")},
        {"AankoopfacturenView", ("aankoop", "Aankoopfacturen")},
        {"AankoopfactuurView", ("aankoop", "Aankoopfacturen")},
        {"AankoopfactuurIngaveView", ("aankoop", "Een aankoopfactuur intikken")},
        {"GoedkeuringView", ("aankoop", "Goedkeuring instellen en herinneringen")},
        {"UblImportView", ("aankoop", "UBL-facturen importeren")},
        {"VoorraadView", ("voorraad", "Het overzicht en de lijst")},
        {"VoorraadFicheView", ("voorraad", "Het overzicht en de lijst")},
        {"LocatiesView", ("voorraad", "Locaties en plaatsen")},
        {"BestelvoorstelView", ("voorraad", "Bestelvoorstel en bestelbonnen")},
        {"ProjectMateriaalView", ("voorraad", "Materiaal naar een project en retour")},
        {"ProjectenView", ("projecten", "De projectlijst")},
        {"ProjectFicheView", ("projecten", "De projectfiche")},
        {"VorderingView", ("projecten", "Een vordering maken")},
        {"IndexenView", ("projecten", "Indexen per maand")},
        {"OnderhoudView", ("onderhoud", "De lijst met contracten")},
        {"OnderhoudFicheView", ("onderhoud", "Kalenders en componenten")},
        {"PlanbordView", ("personeel", "Het planbord")},
        {"PlanningView", ("personeel", "Projectplanning per week")},
        {"UrenView", ("personeel", "Uren per week")},
        {"UrenWeekView", ("personeel", "Uren per week")},
        {"UrenVerwerkenView", ("personeel", "Uren verwerken uit de tikkingen")},
        {"TikkingImportView", ("personeel", "Uren verwerken uit de tikkingen")},
        {"PersoneelView", ("personeel", "Personeel")},
        {"WerknemerView", ("personeel", "Personeel")},
        {"VerlofView", ("personeel", "Verlof en loonexport")},
        {"LoonexportView", ("personeel", "Verlof en loonexport")},
        {"BeheerView", ("beheer", "Artikels en elementen")},
        {"BedrijfsinstellingenView", ("beheer", "Bedrijfsinstellingen")},
        {"GebruikersView", ("beheer", "Gebruikers en rechten")},
        {"BoekhoudingView", ("boekhouding", "Instellen")},
        {"BetalenView", ("aankoop", "Betalen: een betaalbestand voor de bank")},
        {"InstellingenView", ("beheer", "Instellingen op deze pc")}
    }

    ''' <summary>De verkoopdocumenten (werkbon, factuur, offerte) delen één scherm, maar verschillen in bronsoort. We kiezen de sectie op de bronsoort; zonder passende bron valt Voor terug op de Schermen-tabel.</summary>
    Private ReadOnly Bronnen As New Dictionary(Of String, (handleiding As String, titel As String))(StringComparer.Ordinal) From {
        {"WerkbonBron", ("verkoop", "Werkbonnen: uren, materiaal en technieker")},
        {"LeveringsbonBron", ("verkoop", "Doorboeken: van werkbon of leveringsbon naar factuur")},
        {"FactuurBron", ("verkoop", "Facturen en creditnota's")},
        {"OfferteBron", ("verkoop", "Verkoopoffertes maken en omzetten")},
        {"OrderbevestigingBron", ("grote-offerte", "Orderbevestigingen en werkvoorbereidingen")}
    }

    ''' <summary>De kaart voor dit actieve scherm, of Nothing als er geen sectie bij hoort.</summary>
    Public Function Voor(scherm As Object) As (handleiding As String, titel As String)?
        ' A missing screen gives Nothing, the same answer as a screen without a section.
        If scherm Is Nothing Then Return Nothing
        ' Only a VerkoopdocumentView gets the source-kind lookup; for any other screen this stays
        ' Nothing and the first branch is skipped.
        Dim verkoopdocument = TryCast(scherm, VerkoopdocumentView)
        Dim gevonden As (handleiding As String, titel As String) = Nothing
        ' When the Bronsoort is not in Bronnen, the code falls through to the type-name lookup
        ' instead of giving up.
        If verkoopdocument IsNot Nothing AndAlso Bronnen.TryGetValue(verkoopdocument.Bronsoort, gevonden) Then
            Return gevonden
        ElseIf Schermen.TryGetValue(scherm.GetType().Name, gevonden) Then
            Return gevonden
        End If
        ' An empty nullable tuple, so the caller can tell "no section" apart from a real mapping.
        Return Nothing
    End Function

    ''' <summary>Toon de handleiding, gericht op de sectie. Er is hooguit één venster: als het er al is, brengen we het naar voren en tonen we daarin de sectie.</summary>
    Public Sub Open(eigenaar As Window, handleiding As String, sectie As String)
        ' Builds a new window on the first call, and again after the previous window was closed.
        If _venster Is Nothing Then
            ' The view starts with the requested manual, yet the call at the end of Open still
            ' runs to move it to the section.
            _weergave = New HandleidingView(handleiding)
            _venster = New Window With {
                .Title = "Handleiding · PRIVONIX",
                .Width = 1180,
                .Height = 820,
                .Content = New Border() With {.Child = _weergave, .Padding = New Thickness(24, 20)},
                .WindowStartupLocation = WindowStartupLocation.CenterOwner,
                .Icon = eigenaar?.Icon
            }
            ' The background follows the "PageBg" resource through an observable rather than a
            ' one-time value, so it updates when that resource changes.
            _venster.Bind(Window.BackgroundProperty, _venster.GetResourceObservable("PageBg"))
            ' Clearing both fields on close makes the next Open build a fresh window instead of
            ' reusing one that has already been closed.
            AddHandler _venster.Closed, Sub(s As Object, e As EventArgs)
                                            _venster = Nothing
                                            _weergave = Nothing
                                        End Sub
            ' With an owner, the window is shown as owned by it; without one, it opens as a free
            ' window.
            If eigenaar IsNot Nothing Then _venster.Show(eigenaar) Else _venster.Show()
        Else
            ' Restores a minimized window first, so that activating it actually brings it into
            ' view.
            If _venster.WindowState = WindowState.Minimized Then _venster.WindowState = WindowState.Normal
            _venster.Activate()
        End If
        ' Runs in both branches, so a reused window also switches to the new manual and section.
        _weergave.Toon(handleiding, sectie)
    End Sub

End Module
