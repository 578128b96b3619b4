' Reads bank statement files from a chosen folder, shows each incoming payment with its proposed
' invoice match, and books the checked ones as payments. Reading fills three shared lists: the
' movements, the open invoices and the rows with their proposals. These lists drive the KPI cards,
' the grid, manual invoice entry and moving finished files. Booking and ignoring both move fully
' handled files into a "verwerkt" subfolder and then re-read the folder, so the screen always
' shows fresh data from the services. Editing the invoice column, booking and ignoring are enabled
' only when the edit right checked in the constructor is granted.
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Controls.Primitives
Imports Avalonia.Layout
Imports Avalonia.Media
Imports Avalonia.Platform.Storage
Imports PrivoNix.Aanmelding
Imports PrivoNix.Documenten

''' <summary>
''' Het CODA-inleesscherm: bankafschriften uit een map lezen, elke ontvangst koppelen aan
''' de juiste verkoopfactuur en als betaling boeken. Map kiezen, inlezen, de voorstellen
''' nalezen, boeken.
''' </summary>
Public Class CodaView : Inherits UserControl

    ''' <summary>
    ''' Shared services used for rights, the stored folder, reading, booking and ignoring.
    ''' </summary>
    Private ReadOnly _diensten As Diensten
    Private ReadOnly _map As New TextBox With {.Watermark = "Map met de CODA-bestanden van de bank, bv. \\server\boekhouding\coda"}
    Private ReadOnly _grid As New DataGrid With {.AutoGenerateColumns = False, .SelectionMode = DataGridSelectionMode.Extended, .IsReadOnly = False}
    Private ReadOnly _kpis As New UniformGrid With {.Columns = 4, .Margin = New Thickness(0, 0, -12, 4)}
    Private ReadOnly _melding As TextBlock = Kaart.CreateTextBlock("", "Muted")
    Private ReadOnly _voortgang As New Voortgangsbalk
    Private ReadOnly _ookGeboekt As New CheckBox With {.Content = "Ook al geboekte tonen", .VerticalAlignment = VerticalAlignment.Center, .Margin = New Thickness(0, 0, 12, 0)}
    Private ReadOnly _boek As New Button With {.Content = "Aangevinkte boeken"}
    Private ReadOnly _knoppen As New StackPanel With {.Orientation = Orientation.Horizontal, .HorizontalAlignment = HorizontalAlignment.Right}

    ''' <summary>De ontvangsten uit de ingelezen bestanden, elk met hun voorstel.</summary>
    Private _rijen As List(Of Rij) = New List(Of Rij)
    ''' <summary>
    ''' Open invoices from the last read; ZelfGekozen looks up typed invoice numbers here, so
    ''' numbers not in this list are rejected.
    ''' </summary>
    Private _open As List(Of OpenFactuur) = New List(Of OpenFactuur)
    ''' <summary>
    ''' All movements from the last read, including outgoing ones, each carrying its source file and
    ''' a key; used to decide which files are fully handled.
    ''' </summary>
    Private _bewegingen As List(Of CodaBeweging) = New List(Of CodaBeweging)

    Public Sub New(diensten As Diensten)
        _diensten = diensten
        ' One rights check drives three things: whether the Factuur column is editable, whether
        ' the book button works and whether the ignore button works.
        Dim mag = _diensten.Mag(14, Toegang.Bewerken)

        Dim kop As New StackPanel With {.Spacing = 4}
        kop.Children.Add(Kaart.CreateTextBlock("Bankafschriften (CODA)", "PageTitle"))
        Dim uitleg = Kaart.CreateTextBlock("Ontvangsten van de bank als betaling op de verkoopfacturen. Met gestructureerde mededeling gaat het vanzelf; bij de rest stelt de app de factuur voor (nummer in de tekst, of klant en bedrag). Vul zelf factuurnummers in waar niets gevonden is.", "PageSubtitle")
        uitleg.TextWrapping = TextWrapping.Wrap
        kop.Children.Add(uitleg)
        Dim terug As New Button With {.Content = "← Facturen", .VerticalAlignment = VerticalAlignment.Top}
        terug.Classes.Add("Terug")
        ' The null-conditional call does nothing when no module switcher is set.
        AddHandler terug.Click, Sub(s, e) _diensten.ToonModule?.Invoke("Facturen")

        Dim hoofd As New Grid With {.ColumnDefinitions = New ColumnDefinitions("*,Auto"), .Margin = New Thickness(0, 0, 0, 12)}
        hoofd.Children.Add(kop)
        Grid.SetColumn(terug, 1)
        hoofd.Children.Add(terug)

        Dim kiesKnop As New Button With {.Content = "Kies…", .Margin = New Thickness(8, 0, 0, 0)}
        kiesKnop.Classes.Add("Secondary")
        AddHandler kiesKnop.Click, Async Sub(s, e) Await KiesMapAsync()
        Dim inlezen As New Button With {.Content = "Inlezen", .Margin = New Thickness(8, 0, 0, 0)}
        inlezen.Classes.Add("Primary")
        AddHandler inlezen.Click, Async Sub(s, e) Await LeesAsync()
        Dim bron As New Grid With {.ColumnDefinitions = New ColumnDefinitions("*,Auto,Auto"), .Margin = New Thickness(0, 0, 0, 10)}
        bron.Children.Add(_map)
        Grid.SetColumn(kiesKnop, 1) : bron.Children.Add(kiesKnop)
        Grid.SetColumn(inlezen, 2) : bron.Children.Add(inlezen)

        _grid.Columns.Add(Kolom.Vink("", "Kies", Nothing, 44))
        _grid.Columns.Add(Kolom.Tekst("Datum", "Datum", 112, 0, Nothing))
        _grid.Columns.Add(Kolom.Rechts("Bedrag", "Bedrag", "{0:€ #,##0.00;−€ #,##0.00;€ 0}", 115, False))
        _grid.Columns.Add(Kolom.Lang(Vt("Van", "afzender"), "Tegenpartij", 170, Nothing, 1, True))
        _grid.Columns.Add(Kolom.Lang("Mededeling", "Mededeling", 170, Nothing, 1.2, True))
        ' The only editable column is bound to the row's FacturenTekst, so typed numbers land
        ' there before ZelfGekozen parses them.
        Dim factuur = Kolom.Bewerkbaar("Factuur", "FacturenTekst", 175, False, 0)
        _grid.Columns.Add(factuur)
        _grid.Columns.Add(Kolom.Lang("Klant · uitleg", "Uitleg", 200, Nothing, 1.6, True))
        _grid.Columns.Add(Kolom.Badge(Of Rij)("Toestand", Function(r) r.Toestand, 110))
        ' Alleen de kolom "Factuur" is bewerkbaar, en enkel voor wie mag boeken.
        For Each k In _grid.Columns
            If k IsNot factuur Then k.IsReadOnly = True
        Next
        factuur.IsReadOnly = Not mag
        ' After each edit the row's proposal is rebuilt from the typed numbers; the guard skips
        ' rows that aren't a Rij.
        AddHandler _grid.CellEditEnded, Sub(s, e)
                                            Dim r = TryCast(e.Row.DataContext, Rij)
                                            If r IsNot Nothing Then ZelfGekozen(r)
                                        End Sub

        _boek.Classes.Add("Primary")
        _boek.IsEnabled = mag
        AddHandler _boek.Click, Async Sub(s, e) Await BoekAsync(True)

        Dim zeker As New Button With {.Content = "Zekere en voorstellen aanvinken", .Margin = New Thickness(0, 0, 8, 0)}
        zeker.Classes.Add("Secondary")
        ' Checks rows whose certainty is at or below Voorstel in the enum order and that have at
        ' least one invoice, the same rule LeesAsync uses for the initial check marks.
        AddHandler zeker.Click, Sub(s, e) Kies(Function(r) r.Voorstel.Zekerheid <= CodaZekerheid.Voorstel AndAlso r.Voorstel.Facturen.Count > 0)
        Dim niets As New Button With {.Content = "Niets", .Margin = New Thickness(0, 0, 8, 0)}
        niets.Classes.Add("Secondary")
        ' A predicate that is always False unchecks every row.
        AddHandler niets.Click, Sub(s, e) Kies(Function(r) False)
        ' Ignoring works on the grid's row selection (Extended mode, so Ctrl+click adds rows), not
        ' on the check boxes.
        Dim negeren As New Button With {.Content = "Geselecteerde negeren", .Margin = New Thickness(0, 0, 8, 0), .IsEnabled = mag}
        negeren.Classes.Add("Secondary")
        ToolTip.SetTip(negeren, "Voor ontvangsten die geen klantenbetaling zijn (bv. terugbetaling, rente): ze komen niet meer terug in deze lijst.")
        AddHandler negeren.Click, Async Sub(s, e) Await NegeerAsync()

        AddHandler _ookGeboekt.IsCheckedChanged, Sub(s, e) ToonRijen()

        ' These controls share one panel so BoekAsync can disable them all at once while booking
        ' runs.
        For Each knop In New Control() {_ookGeboekt, zeker, niets, negeren, _boek}
            _knoppen.Children.Add(knop)
        Next

        ' Rows 0 to 4 size to their content and the grid takes the remaining height in row 5.
        Dim vaste As New Grid With {.RowDefinitions = New RowDefinitions("Auto,Auto,Auto,Auto,Auto,*")}
        vaste.Children.Add(hoofd)
        Grid.SetRow(bron, 1) : vaste.Children.Add(bron)
        Grid.SetRow(_kpis, 2) : vaste.Children.Add(_kpis)
        _knoppen.Margin = New Thickness(0, 0, 0, 8)
        Grid.SetRow(_knoppen, 3) : vaste.Children.Add(_knoppen)
        Dim balk As New StackPanel
        balk.Children.Add(_voortgang)
        _melding.TextWrapping = TextWrapping.Wrap : _melding.Margin = New Thickness(0, 0, 0, 6)
        balk.Children.Add(_melding)
        Grid.SetRow(balk, 4) : vaste.Children.Add(balk)
        Grid.SetRow(_grid, 5) : vaste.Children.Add(_grid)

        Content = vaste

        ' De laatst gebruikte map klaarzetten en meteen inlezen.
        Avalonia.Threading.Dispatcher.UIThread.Post(Async Sub()
                                                        Try
                                                            _map.Text = Await _diensten.Coda.MapAsync()
                                                            If _map.Text <> "" Then Await LeesAsync()

                                                            ' Only when Program.Schermafdruk is non-empty, an
                                                            ' environment variable equals "1" and the current
                                                            ' database name matches a fixed name (ignoring case)
                                                            ' are the checked rows booked, with False so no
                                                            ' confirmation dialog appears.
                                                            If Program.Schermafdruk <> "" AndAlso Environment.GetEnvironmentVariable("TALTENIX_UITVOEREN") = "1" _
                                                               AndAlso String.Equals(Instellingen.Huidig.Database, "DCNEW", StringComparison.OrdinalIgnoreCase) Then
                                                                Await BoekAsync(False)
                                                            End If
                                                        Catch ex As Exception
                                                            ' The message speaks of settings, but any failure in
                                                            ' loading the folder, reading or that booking lands
                                                            ' here.
                                                            _melding.Text = Vt("Instellingen laden lukte niet: ") & ex.Message
                                                        End Try
                                                    End Sub)
    End Sub

    Private ReadOnly Property Map As String
        Get
            ' Null text is treated as empty, then trimmed and environment variables expanded; for
            ' example "%USERPROFILE%\coda " becomes the expanded full path.
            Return Environment.ExpandEnvironmentVariables(If(_map.Text, "").Trim())
        End Get
    End Property

    ''' <summary>Kengetallen per zekerheid: aantal en som van de ontvangsten.</summary>
    Private Sub ToonKpis()
        ' Groups rows by exact certainty; rows with any other value appear on no card.
        Dim indeling = Function(z As CodaZekerheid) _rijen.Where(Function(r) r.Voorstel.Zekerheid = z).ToList()
        Dim zeker = indeling(CodaZekerheid.ZekereFactuur), voorstel = indeling(CodaZekerheid.Voorstel),
            zelf = indeling(CodaZekerheid.ZelfKiezen), geboekt = indeling(CodaZekerheid.Geboekt)

        ' The cards are rebuilt from scratch on each call, so their numbers follow the current
        ' _rijen after each read.
        _kpis.Children.Clear()
        _kpis.Children.Add(Kaart.KpiCard("Zeker", zeker.Count.ToString("N0"), Fmt.Euro(zeker.Sum(Function(r) r.Bedrag)),
                                     "Gestructureerde mededeling van een open factuur: wordt zonder twijfel op die factuur geboekt.",
                                     "#5F6773", "#81C019"))
        _kpis.Children.Add(Kaart.KpiCard("Voorstel", voorstel.Count.ToString("N0"), Fmt.Euro(voorstel.Sum(Function(r) r.Bedrag)),
                                     "Factuurnummer in de mededeling, of klant (rekeningnummer of naam) met een factuur voor exact dat bedrag. Kijk ze even na.",
                                     "#5F6773", "#0A72C2"))
        _kpis.Children.Add(Kaart.KpiCard("Zelf kiezen", zelf.Count.ToString("N0"), Fmt.Euro(zelf.Sum(Function(r) r.Bedrag)),
                                     "Niets gevonden: vul de factuurnummers in, of negeer de ontvangst als het geen klantenbetaling is.",
                                     "#5F6773", "#E3A21A"))
        _kpis.Children.Add(Kaart.KpiCard("Al geboekt", geboekt.Count.ToString("N0"), Fmt.Euro(geboekt.Sum(Function(r) r.Bedrag)),
                                     "Eerder geboekt of genegeerd; komt niet nog eens.",
                                     "#5F6773", "#B8C0CA"))
    End Sub

    Private Sub ToonRijen()
        ' Clearing the source first makes the grid drop its old rows before the filtered list is
        ' bound.
        _grid.ItemsSource = Nothing
        ' Booked rows (this includes ignored ones, as the Al geboekt card text says) are hidden
        ' unless the check box is ticked; a null check state counts as unticked.
        _grid.ItemsSource = _rijen.Where(Function(r) _ookGeboekt.IsChecked.GetValueOrDefault() OrElse r.Voorstel.Zekerheid <> CodaZekerheid.Geboekt).ToList()
    End Sub

    ''' <summary>
    ''' Applies the predicate to every row, but a booked row is always unchecked whatever the
    ''' predicate says, so it can't be booked twice.
    ''' </summary>
    Private Sub Kies(wat As Func(Of Rij, Boolean))
        For Each r In _rijen
            r.Kies = r.Voorstel.Zekerheid <> CodaZekerheid.Geboekt AndAlso wat(r)
        Next
        ToonRijen()
    End Sub

    ''' <summary>
    ''' Rebuilds a row's proposal from the numbers typed in the Factuur column. Booked rows are left
    ''' untouched.
    ''' </summary>
    Private Sub ZelfGekozen(r As Rij)
        Dim v = r.Voorstel
        If v.Zekerheid <> CodaZekerheid.Geboekt Then
            ' Numbers may be separated by commas, semicolons or spaces; "F1; F2,F3" gives three
            ' parts and empty pieces are dropped.
            Dim delen = If(r.FacturenTekst, "").Split({","c, ";"c, " "c}, StringSplitOptions.RemoveEmptyEntries)
            ' Duplicates are removed ignoring case, keeping the first spelling, so "f1 F1" becomes
            ' one number "f1".
            Dim nrs = delen.Select(Function(n) n.Trim()).Distinct(StringComparer.OrdinalIgnoreCase).ToList()
            If nrs.Count = 0 Then
                ' An empty entry clears the invoices and unchecks the row, so BoekAsync won't pick
                ' it up.
                v.Facturen.Clear() : v.Uitleg = "Geen factuur gekozen." : r.Kies = False
            Else
                ' One entry per typed number in the same order, null where no open invoice
                ' matches; the next line relies on that index alignment.
                Dim gekozen = nrs.Select(Function(n) _open.FirstOrDefault(Function(f) String.Equals(f.Nummer, n, StringComparison.OrdinalIgnoreCase))).ToList()
                ' Collects the typed numbers whose looked-up invoice is null; any one of them
                ' clears the whole proposal and unchecks the row.
                Dim buiten = nrs.Where(Function(n, i) gekozen(i) Is Nothing).ToList()
                If buiten.Count > 0 Then
                    v.Facturen.Clear() : v.Uitleg = VtF($"Geen open factuur: {String.Join(", ", buiten)}.") : r.Kies = False
                Else
                    ' Every element is non-null here, so the cast yields all typed invoices in
                    ' typed order.
                    Dim doel = gekozen.Cast(Of OpenFactuur)().ToList()
                    ' Wat andere aangevinkte rijen al op dezelfde facturen zetten, telt niet meer als open.
                    Dim vast = _rijen.Where(Function(x) x IsNot r AndAlso x.Kies).SelectMany(Function(x) x.Voorstel.Facturen) _
                        .GroupBy(Function(f) f.Item1, StringComparer.OrdinalIgnoreCase) _
                        .ToDictionary(Function(gr) gr.Key, Function(gr) gr.Sum(Function(f) f.Item3), StringComparer.OrdinalIgnoreCase)
                    ' Remaining open amount after those claims: an invoice with 100 open and 40
                    ' claimed elsewhere counts as 60 open.
                    Dim openNa = Function(f As OpenFactuur) f.Open - If(vast.ContainsKey(f.Nummer), vast(f.Nummer), 0)
                    ' The amount split across the chosen invoices is left to
                    ' CodaKoppeling.Verdeel, which gets the reduced open amounts through openNa.
                    CodaKoppeling.Verdeel(v, doel, v.Beweging.Bedrag, openNa)
                    ' Client and relation come from the first typed invoice, even when the numbers
                    ' belong to different clients.
                    v.RelatieId = doel(0).RelatieId : v.Klant = doel(0).Klant
                    Dim totaal = doel.Sum(Function(f) openNa(f))
                    v.Zekerheid = CodaZekerheid.Voorstel
                    ' Within half a cent the amount matches. With 60 still open, a payment of 50
                    ' gives "deelbetaling, nog 10.00 open" and a payment of 75 gives "15.00 meer
                    ' dan open".
                    v.Uitleg = VtF($"Zelf gekozen ({v.Klant})") & If(Math.Abs(totaal - v.Beweging.Bedrag) <= 0.005, Vt("; bedrag klopt."), If(v.Beweging.Bedrag < totaal, VtF($"; deelbetaling, nog {totaal - v.Beweging.Bedrag:N2} open."), VtF($"; {v.Beweging.Bedrag - totaal:N2} meer dan open.")))
                    r.Kies = True
                End If
            End If
            ' Writes back the cleaned, de-duplicated list, so the cell shows the normalised
            ' numbers.
            r.FacturenTekst = String.Join(", ", nrs)
            ' Deferred so the grid finishes its own edit handling before its item source is
            ' replaced.
            Avalonia.Threading.Dispatcher.UIThread.Post(Sub() ToonRijen())
        End If
    End Sub

    ''' <summary>Eén rij uit de CODA-invoerlijst.</summary>
    Public Class Rij
        ''' <summary>Het voorstel zelf (beweging, klant, facturen, zekerheid, uitleg).</summary>
        Public Property Voorstel As CodaVoorstel
        ''' <summary>
        ''' Bound to the check box column; only checked rows with at least one invoice are booked.
        ''' </summary>
        Public Property Kies As Boolean
        ''' <summary>Factuurnummer(s) waarop de betaling geboekt wordt.</summary>
        Public Property FacturenTekst As String = ""
        Public ReadOnly Property Datum As String
            Get
                ' Shown as text in day/month/year form, so sorting this column is by string.
                Return Voorstel.Beweging.Datum.ToString("dd/MM/yyyy")
            End Get
        End Property
        Public ReadOnly Property Bedrag As Double
            Get
                Return Voorstel.Beweging.Bedrag
            End Get
        End Property
        Public ReadOnly Property Tegenpartij As String
            Get
                Dim b = Voorstel.Beweging
                ' Name and account on two lines when both exist; the account alone when there is
                ' no name.
                Return If(b.TegenNaam <> "", b.TegenNaam & If(b.TegenRekening <> "", vbLf & b.TegenRekening, ""), b.TegenRekening)
            End Get
        End Property
        Public ReadOnly Property Mededeling As String
            Get
                Return Voorstel.Beweging.Mededeling
            End Get
        End Property
        Public ReadOnly Property Klant As String
            Get
                Return Voorstel.Klant
            End Get
        End Property
        Public ReadOnly Property Uitleg As String
            Get
                ' Puts the client name in front of the explanation when a client is known.
                Return If(Voorstel.Klant <> "", Voorstel.Klant & ": ", "") & Vt(Voorstel.Uitleg)
            End Get
        End Property
        Public ReadOnly Property Toestand As String
            Get
                Select Case Voorstel.Zekerheid
                    Case CodaZekerheid.ZekereFactuur : Return "Zeker"
                    Case CodaZekerheid.Voorstel : Return "Voorstel"
                    Case CodaZekerheid.Geboekt : Return "Geboekt"
                    ' ZelfKiezen and any other certainty value show as "Zelf kiezen".
                    Case Else : Return "Zelf kiezen"
                End Select
            End Get
        End Property
    End Class

    ''' <summary>Kiest de map en leest ze meteen in. Het inlezen legt het gekozen pad vast
    ''' als laatst gebruikt, zodat het scherm er de volgende keer mee start.</summary>
    Private Async Function KiesMapAsync() As Task
        ' Without a top-level window there is no storage provider, so nothing happens.
        Dim venster = TopLevel.GetTopLevel(Me)
        If venster Is Nothing Then Exit Function
        Dim mappen = Await venster.StorageProvider.OpenFolderPickerAsync(New FolderPickerOpenOptions With {.Title = "Map met CODA-bestanden", .AllowMultiple = False})
        If mappen Is Nothing OrElse mappen.Count = 0 Then Exit Function
        Dim lokaal = mappen(0).TryGetLocalPath()
        ' Folders without a local file path (for example from a non-file storage provider) are
        ' ignored.
        If lokaal Is Nothing Then Exit Function
        _map.Text = lokaal
        Await LeesAsync()
    End Function

    ''' <summary>
    ''' Reads the folder again and replaces all three lists, so any manual edits or check marks not
    ''' yet booked are lost.
    ''' </summary>
    Public Async Function LeesAsync() As Task
        _melding.Text = ""
        ' Clears the previous message and hides the progress bar before the checks below.
        _voortgang.Verberg()
        If Map = "" Then
            _melding.Text = "Kies eerst de map waarin de bank (of het boekhoudpakket) de CODA-bestanden zet."
            Exit Function
        End If
        If Not IO.Directory.Exists(Map) Then
            _melding.Text = VtF($"De map {Map} bestaat niet of is niet bereikbaar.")
            Exit Function
        End If
        Try
            ' Saves the folder only with edit rights and only when it differs from the stored one;
            ' the trimmed text is saved unexpanded, so environment variables stay in the stored
            ' path.
            If _diensten.Mag(14, Toegang.Bewerken) AndAlso _map.Text.Trim() <> Await _diensten.Coda.MapAsync() Then
                Await _diensten.Coda.BewaarMapAsync(_map.Text.Trim())
            End If
            ' The result holds the movements (Item1), the proposals (Item2) and the open invoices
            ' (Item3).
            Dim resultaat = Await Bankafschriften.LeesAsync(_diensten, Map)
            _bewegingen = resultaat.Item1
            _open = resultaat.Item3
            _rijen = resultaat.Item2.Select(Function(v)
                                                Dim nieuw As New Rij With {.Voorstel = v}
                                                ' A row starts checked only when its certainty is at
                                                ' or below Voorstel in the enum order and it has at
                                                ' least one invoice.
                                                nieuw.Kies = v.Zekerheid <= CodaZekerheid.Voorstel AndAlso v.Facturen.Count > 0
                                                ' The invoice column starts with the proposed
                                                ' invoice numbers, comma-separated.
                                                nieuw.FacturenTekst = String.Join(", ", v.Facturen.Select(Function(f) f.Item1))
                                                Return nieuw
                                            End Function).ToList()
            ToonKpis()
            ToonRijen()
            ' Files are counted by distinct source file among all movements, and outgoing payments
            ' by negative amount; _rijen holds only the proposals.
            Dim bestanden = _bewegingen.Select(Function(b) b.Bestand).Distinct().Count()
            Dim uitgaand = _bewegingen.Where(Function(b) b.Bedrag < 0).Count()
            ' With zero movements the folder counts as holding no statement files.
            _melding.Text = If(_bewegingen.Count = 0, "Geen CODA-bestanden in deze map.",
                               VtF($"{bestanden} bestand(en), {_rijen.Count} ontvangst(en)") & If(uitgaand > 0, VtF($" en {uitgaand} uitgaande betaling(en) (die tellen hier niet)"), "") & ".")
        Catch ex As Exception
            _melding.Text = Vt("Inlezen lukte niet: ") & ex.Message
        End Try
    End Function

    Private Async Function BoekAsync(Optional vraag As Boolean = True) As Task
        ' Commits a pending cell edit first, so typed invoice numbers pass through ZelfGekozen
        ' before rows are selected.
        _grid.CommitEdit()
        ' Only checked, not yet booked rows with at least one invoice are booked.
        Dim geselecteerd = _rijen.Where(Function(r) r.Kies AndAlso r.Voorstel.Zekerheid <> CodaZekerheid.Geboekt AndAlso r.Voorstel.Facturen.Count > 0).ToList()
        If geselecteerd.Count = 0 Then
            _melding.Text = "Vink eerst de ontvangsten aan die geboekt moeten worden (met een factuur)."
            Exit Function
        End If
        ' The dialog returns the index of the chosen button; anything other than 1 ("Boeken")
        ' cancels.
        If vraag AndAlso Await Dialoog.VraagAsync(Me, VtF($"{geselecteerd.Count} betaling(en) boeken?"),
                                                 VtF($"Samen {Fmt.Prijs(geselecteerd.Sum(Function(r) r.Bedrag))} op {geselecteerd.Sum(Function(r) r.Voorstel.Facturen.Count)} factuur/facturen, als overschrijving met de datum van het afschrift. Volledig betaalde facturen staan daarna op betaald."),
                                                 {"Annuleren", "Boeken"}) <> 1 Then
            Exit Function
        End If

        ' Disables the whole button panel so no second booking or ignore can start while this loop
        ' runs.
        _knoppen.IsEnabled = False
        _melding.Text = ""
        Dim klok = Stopwatch.StartNew()
        _voortgang.Start("Betalingen boeken", geselecteerd.Count)
        Dim mislukt As New List(Of String)
        Try
            For i = 0 To geselecteerd.Count - 1
                Dim huidige = geselecteerd(i)
                _voortgang.Bezig(i, If(huidige.Klant <> "", huidige.Klant, huidige.Voorstel.Beweging.TegenNaam), VtF($"{Fmt.Prijs(huidige.Bedrag)} op {huidige.FacturenTekst}"))
                ' Books one proposal per call, so a failure is reported for that row only and the
                ' loop goes on with the next.
                Dim resultaat = Await _diensten.Coda.BoekAsync(New CodaVoorstel() {huidige.Voorstel})
                ' A result entry with a non-empty Item2 counts as a failure and is reported with
                ' the row's invoice numbers.
                mislukt.AddRange(resultaat.Where(Function(x) x.Item2 <> "").Select(Function(x) $"{huidige.FacturenTekst}: {x.Item2}"))
            Next
            ' Moves finished files before re-reading, so the re-read no longer sees them.
            Dim verplaatst = Await VerwerkteBestandenWegAsync()
            Await LeesAsync()
            ' The success count is selected rows minus failure messages; for example 10 selected
            ' with 2 failures gives 8 booked.
            Dim tekst = VtF($"{geselecteerd.Count - mislukt.Count} betaling(en) geboekt in {klok.Elapsed.TotalSeconds:0} s.")
            Dim detail = If(verplaatst > 0, VtF($"{verplaatst} bestand(en) volledig verwerkt en verplaatst naar de submap ""verwerkt""."), "")
            If mislukt.Count = 0 Then
                _voortgang.Klaar(tekst, detail)
            Else
                _voortgang.Fout(tekst & VtF($" {mislukt.Count} niet gelukt."), String.Join(vbLf, mislukt))
            End If
        Catch ex As Exception
            _voortgang.Fout("Boeken lukte niet.", ex.Message)
        Finally
            ' Runs on success, on failure and on any exception, so the buttons always come back.
            _knoppen.IsEnabled = True
        End Try
    End Function

    Private Async Function NegeerAsync() As Task
        ' Booked rows in the selection are skipped, which only matters while "Ook al geboekte
        ' tonen" is ticked.
        Dim geselecteerd = _grid.SelectedItems.OfType(Of Rij)().Where(Function(r) r.Voorstel.Zekerheid <> CodaZekerheid.Geboekt).ToList()
        If geselecteerd.Count = 0 Then
            _melding.Text = "Selecteer eerst de ontvangst(en) die je wil negeren (klik op de rij; Ctrl+klik voor meer)."
            Exit Function
        End If
        If Await Dialoog.VraagAsync(Me, VtF($"{geselecteerd.Count} ontvangst(en) negeren?"),
                                    "Ze worden niet geboekt en komen niet meer terug in deze lijst (wel met 'Ook al geboekte tonen').",
                                    {"Annuleren", "Negeren"}) <> 1 Then
            Exit Function
        End If
        Try
            ' Ignores the selected rows' movements through the service; afterwards they count as
            ' booked and stay hidden unless "Ook al geboekte tonen" is ticked.
            Await _diensten.Coda.NegeerAsync(geselecteerd.Select(Function(r) r.Voorstel.Beweging))
            ' Unlike BoekAsync, the number of moved files isn't reported here.
            Await VerwerkteBestandenWegAsync()
            Await LeesAsync()
        Catch ex As Exception
            _melding.Text = Vt("Negeren lukte niet: ") & ex.Message
        End Try
    End Function

    ''' <summary>Verplaatst de bestanden waarvan alle ontvangsten verwerkt zijn naar de submap
    ''' "verwerkt" en geeft het aantal verplaatste bestanden terug.</summary>
    Private Async Function VerwerkteBestandenWegAsync() As Task(Of Integer)
        ' Asks the service which movement keys are already handled; the result is used as a set of
        ' keys.
        Dim sleutels = Await _diensten.Coda.GedaanAsync(_bewegingen.Select(Function(b) b.Sleutel))
        Dim aantal = 0
        ' Groups by the source file path stored on each movement, which is also the path that gets
        ' moved.
        For Each groep In _bewegingen.GroupBy(Function(b) b.Bestand)
            ' Only positive amounts must be handled, so outgoing payments never keep a file in
            ' place; a file with no incoming payments is moved at once.
            If groep.Where(Function(b) b.Bedrag > 0).All(Function(b) sleutels.Contains(b.Sleutel)) Then
                Try
                    ' The "verwerkt" subfolder sits next to the file and is created when missing;
                    ' creating an existing folder does nothing.
                    Dim doelmap = IO.Path.Combine(IO.Path.GetDirectoryName(groep.Key), "verwerkt")
                    IO.Directory.CreateDirectory(doelmap)
                    Dim doel = IO.Path.Combine(doelmap, IO.Path.GetFileName(groep.Key))
                    If IO.File.Exists(doel) Then
                        ' A name clash gets a timestamp suffix, so "a.cod" becomes
                        ' "a-20240101120000.cod" instead of overwriting the older copy.
                        doel = IO.Path.Combine(doelmap, $"{IO.Path.GetFileNameWithoutExtension(groep.Key)}-{Date.Now:yyyyMMddHHmmss}{IO.Path.GetExtension(groep.Key)}")
                    End If
                    IO.File.Move(groep.Key, doel)
                    aantal += 1
                Catch ex As Exception
                End Try
            End If
        Next
        ' Counts only files actually moved; a file whose move throws stays where it is and isn't
        ' counted.
        Return aantal
    End Function
End Class
