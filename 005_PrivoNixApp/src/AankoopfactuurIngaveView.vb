' Builds and runs the entry screen for one purchase invoice or credit note: either a new one for a
' chosen supplier, or an existing one loaded by id. LaadAsync fetches an AankoopIngave and the
' choice lists through IAankoopIngave, and Bouw then builds every control from that object. Lees
' copies the header fields back into it before a save or rebuild, while line edits and the amount
' fields write into it at once. A _vullen flag marks filling done by the code, so change handlers
' neither mark the screen as modified nor feed values back. _gewijzigd records real user edits for
' the leave-without-saving question, and for a new invoice the line in _automatisch keeps
' following the unbooked remainder until the user edits it, deletes it or adds another line.
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Input
Imports Avalonia.Layout
Imports Avalonia.Media
Imports PrivoNix.Aankoop
Imports PrivoNix.Relaties

''' <summary>
''' Implements ILaadbaar so callers can await Geladen until the first load attempt has finished,
''' whether that attempt built the form, showed a message or failed.
''' </summary>
Public Class AankoopfactuurIngaveView : Inherits UserControl : Implements ILaadbaar

    Private ReadOnly _diensten As Diensten
    ''' <summary>
    ''' Return target taken once at construction from diensten.NeemTerug(). It may be Nothing;
    ''' GaTerug and VerwijderAsync then fall back to the purchase invoice list.
    ''' </summary>
    Private ReadOnly _terugNaar As Control

    ''' <summary>
    ''' Completed in the Finally of LaadAsync. TrySetResult makes a second completion harmless,
    ''' which happens when picking a supplier runs LaadAsync again.
    ''' </summary>
    Private ReadOnly _klaar As New TaskCompletionSource(Of Boolean)
    Public ReadOnly Property Geladen As Task Implements ILaadbaar.Geladen
        Get
            Return _klaar.Task
        End Get
    End Property

    ''' <summary>
    ''' Shared status line below the memo, used for save progress, errors and notes about locked
    ''' lines or projects. It is passed through Kaart.Detach whenever a rebuilt layout adds it
    ''' again.
    ''' </summary>
    Private ReadOnly _melding As TextBlock = Kaart.CreateTextBlock("", "Muted")
    ''' <summary>
    ''' 0 for a new entry, otherwise the id of the invoice being edited. It also decides where the
    ''' back button leads and what its label says.
    ''' </summary>
    Private ReadOnly _id As Integer
    ''' <summary>
    ''' Supplier for a new entry. 0 means none is chosen yet, which makes LaadAsync show the
    ''' supplier picker; KiesLeverancier sets it before loading again.
    ''' </summary>
    Private _leverancierId As Integer
    ''' <summary>
    ''' Kind of document: 2 is a credit note and 1 an invoice, as the kind combo and the radio
    ''' buttons map it.
    ''' </summary>
    Private _soort As Integer

    ''' <summary>
    ''' Shows a loading placeholder and posts LaadAsync to the UI dispatcher, so the constructor
    ''' returns at once and the form is built afterwards.
    ''' </summary>
    Public Sub New(diensten As Diensten, id As Integer, Optional leverancierId As Integer = 0,
                   Optional soort As Integer = 1)
        _diensten = diensten
        _terugNaar = diensten.NeemTerug()
        _id = id
        _leverancierId = leverancierId
        ' Any value other than 2 becomes 1, so 0 or 5 both give an invoice.
        _soort = If(soort = 2, 2, 1)
        Me.Content = Kaart.Laden("Laden…")

        ' Ctrl+S saves only when the save button exists and is enabled. BewaarAsync disables the
        ' button while the save runs, so presses during a save are ignored.
        AddHandler Me.KeyDown,
            Async Sub(s, e)
                If e.Key = Key.S AndAlso e.KeyModifiers.HasFlag(KeyModifiers.Control) AndAlso _bewaar IsNot Nothing AndAlso _bewaar.IsEnabled Then
                    e.Handled = True
                    Await BewaarAsync(False)
                End If
            End Sub
        Avalonia.Threading.Dispatcher.UIThread.Post(Async Sub() Await LaadAsync())
    End Sub

    ''' <summary>
    ''' Two-line result row for the search boxes: a bold title trimmed with an ellipsis, and a
    ''' smaller grey line below it.
    ''' </summary>
    Private Shared Function ZoekRegel(titel As String, onder As String) As Control
        Dim kolom As New StackPanel() With {.Margin = New Thickness(4, 2), .MinWidth = 420}
        kolom.Children.Add(New TextBlock() With {.Text = titel, .FontWeight = FontWeight.SemiBold,
                                                 .TextTrimming = TextTrimming.CharacterEllipsis, .MaxWidth = 520})
        kolom.Children.Add(New TextBlock() With {.Text = onder, .FontSize = 11, .Foreground = Thema.Borstel("#5F6773")})
        Return kolom
    End Function

    ''' <summary>
    ''' A saved invoice returns to its own detail view and keeps the original return target. A new
    ''' entry goes to the stored target or, if there is none, to the invoice list.
    ''' </summary>
    Private Sub GaTerug()
        If _id <> 0 Then
            _diensten.GaMetTerug(Function() CType(New AankoopfactuurView(_diensten, _id), Control), _terugNaar)
        Else
            _diensten.Ga(If(_terugNaar, Lijstschermen.OpLijst(New AankoopfacturenView(_diensten))))
        End If
    End Sub

    ''' <summary>
    ''' Single place that sets the change flag. Changes made while _vullen is True are the code
    ''' filling the form and are not counted as edits.
    ''' </summary>
    Private Sub Gewijzigd()
        If Not _vullen Then _gewijzigd = True
    End Sub

    ''' <summary>
    ''' Working copy of the invoice: Bouw reads it, Lees and the handlers write into it, and
    ''' BewaarAsync sends it.
    ''' </summary>
    Private _ingave As AankoopIngave
    ''' <summary>
    ''' Choice lists for the supplier's country (journals, statuses, rates, accounts, phases, cost
    ''' types and others), loaded together with the invoice.
    ''' </summary>
    Private _keuzes As IngaveKeuzes
    ''' <summary>
    ''' True when Vergrendeld is empty and the user has the create right (new invoice) or the modify
    ''' right (saved invoice). Every editable header control follows it.
    ''' </summary>
    Private _bewerk As Boolean
    ''' <summary>
    ''' Line rights, each granted only when _bewerk is True. A line that is still new may be edited
    ''' with the add right alone, as PasLijnAan and VulEditor check.
    ''' </summary>
    Private _lijnToevoegen, _lijnWijzigen, _lijnWeg As Boolean
    Private _automatisch As IngaveLijn                    'De lijn met het nog te boeken restant
    ''' <summary>
    ''' Set by user edits and cleared by a build, a successful save or a delete. MagWeggaanAsync
    ''' only asks its question when this is True and the form is editable.
    ''' </summary>
    Private _gewijzigd As Boolean
    Private _vullen As Boolean                            'De code vult de velden in: dat is geen wijziging

    ''' <summary>
    ''' Line shown in the editor below the grid. Nothing hides the editor.
    ''' </summary>
    Private _gekozen As IngaveLijn                          'De geselecteerde lijn
    Private _soortKeuze As ComboBox
    Private _nummer As TextBox
    Private _datum, _boekdatum, _verval As CalendarDatePicker
    Private _dagboek As ComboBox
    Private _ogm As TextBox
    Private _ogmWaarschuwing As TextBlock
    Private _ref As TextBox
    Private _status, _btwType, _tarief As ComboBox
    Private _project As ZoekVak
    Private _projectNaam As TextBlock
    Private _med1, _med2 As AutoCompleteBox
    Private _opm1, _opm2 As TextBox
    Private _excl, _incl, _korting As TextBox
    Private _btwTekst As TextBlock
    Private _memo As TextBox
    Private _grid As DataGrid
    Private _teBoeken As TextBlock
    Private _editor As Border
    Private _lRekening As AutoCompleteBox
    Private _lOmschrijving As TextBox
    Private _lBedrag As TextBox
    Private _lTarief As ComboBox
    Private _lBtw As TextBox
    Private _lProject As ZoekVak
    Private _lFase, _lKostsoort As ComboBox
    Private _lBtwvak As AutoCompleteBox
    Private _lVent As ComboBox
    Private _lOpm As TextBox
    Private _lijnWegKnop As Button
    Private _bewaar As Button

    ''' <summary>
    ''' Set by Herbouw, so that the posted reset at the end of Bouw leaves the screen marked as
    ''' changed.
    ''' </summary>
    Private _herbouwd As Boolean
    ''' <summary>
    ''' One row wrapper per line of _ingave.Lijnen, in the same order. VernieuwLijnen reuses the
    ''' wrappers while that still holds.
    ''' </summary>
    Private _rijen As New List(Of IngaveLijnRij)

    ''' <summary>
    ''' Chooses the start. Without the create right a message is shown, and a new entry without a
    ''' supplier opens the picker. A new entry with a supplier asks for a proposal, and a non-zero
    ''' id loads the stored invoice.
    ''' </summary>
    Private Async Function LaadAsync() As Task
        Try
            If _id = 0 Then
                If Not _diensten.Mag(79, Aanmelding.Toegang.Aanmaken) Then
                    Me.Content = Kaart.CreateTextBlock("Je mag in TALTENIX geen aankoopfacturen toevoegen.", "Muted")
                ElseIf _leverancierId = 0 Then
                    KiesLeverancier()
                Else
                    ' The result is Nothing when the supplier no longer exists. Otherwise it is a
                    ' prefilled entry whose journal number is only a proposal, as the subtitle
                    ' states.
                    Dim leverancier = Await DirectCast(_diensten.Aankoopfacturen, IAankoopIngave).NieuweIngaveAsync(_leverancierId, _soort)
                    If leverancier Is Nothing Then
                        Me.Content = Kaart.CreateTextBlock("Deze leverancier bestaat niet (meer).", "Muted")
                        Return
                    End If
                    _keuzes = Await DirectCast(_diensten.Aankoopfacturen, IAankoopIngave).IngaveKeuzesAsync(leverancier.LeverancierLand)
                    'De automatische lijn: het nog te boeken restant, met de standaardrekening, het tarief en de ventilatie van de leverancier.
                    _automatisch = New IngaveLijn With {.Rekening = leverancier.StandaardRekening,
                                                        .BtwCode = leverancier.BtwCode,
                                                        .Ventilatiecode = leverancier.StandaardVentilatie}
                    ' The automatic line is added before Bouw so the grid shows it. Bouw removes
                    ' it again when the user may not add lines.
                    leverancier.Lijnen.Add(_automatisch)
                    Bouw(leverancier)
                End If
            Else
                Dim bestaande = Await DirectCast(_diensten.Aankoopfacturen, IAankoopIngave).HaalIngaveAsync(_id)
                If bestaande Is Nothing Then
                    Me.Content = Kaart.CreateTextBlock("Deze aankoopfactuur bestaat niet (meer).", "Muted")
                    Return
                End If
                _keuzes = Await DirectCast(_diensten.Aankoopfacturen, IAankoopIngave).IngaveKeuzesAsync(bestaande.LeverancierLand)
                ' A saved invoice gets no automatic line; its lines stay exactly as stored.
                _automatisch = Nothing : Bouw(bestaande)
            End If
        Catch ex As Exception
            ' Any load error replaces the form with the message, and the Finally still completes
            ' Geladen.
            Me.Content = Kaart.CreateTextBlock(VertaalFuncties.Vt("Laden mislukt: ") & ex.Message, "Muted")
        Finally
            _klaar.TrySetResult(True)
        End Try
    End Function

    'Bij niet bewaarde wijzigingen eerst vragen of ze bewaard moeten worden.
    Private Async Function MagWeggaanAsync() As Task(Of Boolean)
        ' The question is only asked for an editable form with changes. An answer of 0 or less
        ' cancels, 2 returns the result of BewaarAsync, and any other answer leaves without
        ' saving.
        If _gewijzigd AndAlso _bewerk Then
            Select Case Await Dialoog.VraagAsync(Me, "Wijzigingen bewaren?",
                                                 "Deze aankoopfactuur heeft wijzigingen die nog niet bewaard zijn.",
                                                 "Annuleren", "Niet bewaren", "Bewaren")
                Case Is <= 0 : Return False
                Case 2 : Return Await BewaarAsync(False)
            End Select
        End If
        Return True
    End Function

    '- - - Bouwen - - -

    Private Sub Bouw(f As AankoopIngave)
        ' From here until the posted reset, _vullen is True, so the values put into the new
        ' controls do not count as edits.
        _vullen = True
        _ingave = f : _gewijzigd = False
        ' An Id of 0 means the invoice has not been saved yet.
        Dim nieuw = (f.Id = 0)
        ' A non-empty Vergrendeld text makes the invoice read-only regardless of rights. The same
        ' text also appears in the subtitle.
        _bewerk = (f.Vergrendeld = "") AndAlso _diensten.Mag(79,
               If(nieuw, Aanmelding.Toegang.Aanmaken, Aanmelding.Toegang.Wijzigen))
        _lijnToevoegen = _bewerk AndAlso _diensten.MagDetail(79, Aanmelding.Toegang.Aanmaken)
        _lijnWijzigen = _bewerk AndAlso _diensten.MagDetail(79, Aanmelding.Toegang.Wijzigen)
        _lijnWeg = _bewerk AndAlso _diensten.MagDetail(79, Aanmelding.Toegang.Verwijderen)
        ' Without the add right, a new invoice starts without lines: the automatic line is dropped
        ' here and nothing follows the remainder.
        If nieuw AndAlso Not _lijnToevoegen Then f.Lijnen.Remove(_automatisch) : _automatisch = Nothing

        'Titel, met rechts de knoppen.
        Dim koptekst As New WrapPanel With {.ItemSpacing = 10, .LineSpacing = 4}
        ' The title depends on new versus saved and on invoice versus credit note. A saved
        ' document shows its journal number.
        koptekst.Children.Add(Kaart.CreateTextBlock(If(nieuw,
                                         If(f.IsCreditnota, "Nieuwe creditnota", "Nieuwe aankoopfactuur"),
                                         If(f.IsCreditnota, VertaalFuncties.VtF($"Creditnota {f.Journaal} wijzigen"), VertaalFuncties.VtF($"Aankoopfactuur {f.Journaal} wijzigen"))), "PageTitle"))
        If f.Vergrendeld <> "" Then
            Dim vast = Kaart.Badge("Vergrendeld") : vast.VerticalAlignment = VerticalAlignment.Center
            koptekst.Children.Add(vast)
        End If
        ' Subtitle parts joined with a dot. Parts that are empty or only spaces are filtered out
        ' first, such as a missing VAT number or the read-only note on an editable form.
        Dim onder = Kaart.CreateTextBlock(String.Join(" · ", New String() {
             f.Leverancier & If(f.LeverancierNummer <> "", $" ({f.LeverancierNummer})", ""),
             f.LeverancierBtw,
             If(nieuw, VertaalFuncties.VtF($"journaal {f.Dagboek} {f.Journaal} (voorstel, volgt bij bewaren)"), VertaalFuncties.VtF($"journaal {f.Dagboek} {f.Journaal}")),
             If(f.Vergrendeld <> "", VertaalFuncties.Vt(f.Vergrendeld), If(_bewerk, "", VertaalFuncties.Vt("enkel lezen (rechten in TALTENIX)"))),
             If(f.Onderaannemer, VertaalFuncties.Vt("onderaannemer: kijk de inhoudingsplicht na"), "")}.Where(Function(x) x.Trim() <> "")), "PageSubtitle")
        onder.TextWrapping = TextWrapping.Wrap

        Dim kantoor As New StackPanel With {.Spacing = 3}
        kantoor.Children.Add(koptekst) : kantoor.Children.Add(onder)

        Dim knoppen As New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 8,
                                            .VerticalAlignment = VerticalAlignment.Top}
        ' Delete is only offered for a saved, unlocked invoice and only with the delete right.
        If Not nieuw AndAlso f.Vergrendeld = "" AndAlso _diensten.Mag(79, Aanmelding.Toegang.Verwijderen) Then
            Dim schrap As New Button With {.Content = "Verwijderen…"} : schrap.Classes.Add("Secondary")
            ToolTip.SetTip(schrap, "Zoals Verwijder in TALTENIX: de factuur met haar lijnen. Niet als ze (deels) betaald is " &
                           "of als er iets van doorgeboekt is.")
            AddHandler schrap.Click, Async Sub(s, e) Await VerwijderAsync()
            knoppen.Children.Add(schrap)
        End If
        ' Save-and-new exists only while a new invoice is being entered.
        If _bewerk AndAlso nieuw Then
            Dim nogeen As New Button With {.Content = "Bewaren en nieuwe"} : nogeen.Classes.Add("Secondary")
            ToolTip.SetTip(nogeen, "Bewaren en meteen de volgende factuur intikken.")
            AddHandler nogeen.Click, Async Sub(s, e) Await BewaarAsync(True)
            knoppen.Children.Add(nogeen)
        End If
        ' The save button is created even when the form is not editable, just hidden and disabled,
        ' so later code can refer to it after any build.
        _bewaar = New Button With {.Content = "Bewaren", .IsEnabled = _bewerk, .IsVisible = _bewerk}
        _bewaar.Classes.Add("Primary") : ToolTip.SetTip(_bewaar, "Bewaren (Ctrl+S)")
        AddHandler _bewaar.Click, Async Sub(s, e) Await BewaarAsync(False)
        knoppen.Children.Add(_bewaar)

        ' Header row: the back button, a title block that takes the remaining width, and the
        ' buttons on the right.
        Dim kop As New Grid With {.ColumnDefinitions = New ColumnDefinitions("Auto,*,Auto"), .Margin = New Thickness(0, 0, 0, 10)}
        kop.Children.Add(TerugKnop()) : Grid.SetColumn(kantoor, 1) : kop.Children.Add(kantoor)
        Grid.SetColumn(knoppen, 2) : kop.Children.Add(knoppen)

        Dim pagina As New StackPanel With {.Spacing = 10}
        pagina.Children.Add(kop)
        pagina.Children.Add(KopKaart(f, nieuw))
        pagina.Children.Add(BedragenKaart(f))
        Dim lijnen = LijnenKaart(f)

        ' Three rows: the header cards sized to their content, the lines card in the star row
        ' taking the leftover height, and the memo with the status line at the bottom.
        Dim pak As New Grid With {.RowDefinitions = New RowDefinitions("Auto,*,Auto")}
        pak.Children.Add(pagina) : Grid.SetRow(lijnen, 1) : pak.Children.Add(lijnen)

        Dim voet As New StackPanel With {.Spacing = 6, .Margin = New Thickness(0, 10, 0, 0)}
        voet.Children.Add(MemoKaart(f))
        _melding.TextWrapping = TextWrapping.Wrap
        voet.Children.Add(Kaart.Detach(_melding))
        Grid.SetRow(voet, 2) : pak.Children.Add(voet)

        Dim scherm As New ScrollViewer With {.Content = pak, .Padding = New Thickness(0, 0, 14, 0)}
        ' A star row inside a ScrollViewer gets no spare height of its own, so pak is kept at
        ' least as tall as the visible area, with 760 as the floor. A 900-high view gives 900; a
        ' 600-high view gives 760 and scrolls.
        AddHandler scherm.SizeChanged,
            Sub(s, e) pak.MinHeight = Math.Max(scherm.Bounds.Height, 760)

        Me.Content = scherm

        ' VolgAutomatisch runs first so the automatic line has its amount before the grid is
        ' filled. A single line is preselected so its editor opens at once.
        VolgAutomatisch() : _gekozen = If(f.Lijnen.Count = 1, f.Lijnen(0), Nothing)
        VernieuwLijnen() : VulEditor() : ToonTotalen()

        ' The reset is posted at Background priority, so it runs after the work that building the
        ' controls has queued. Change events raised in the meantime still find _vullen True.
        Avalonia.Threading.Dispatcher.UIThread.Post(Sub()
                                                        ' After a rebuild for another kind, the screen stays
                                                        ' marked as changed, because Lees copied the earlier
                                                        ' input into _ingave. On a first build _herbouwd is
                                                        ' False, so the screen starts clean.
                                                        _vullen = False : _gewijzigd = _herbouwd : _herbouwd = False
                                                        If nieuw AndAlso _bewerk AndAlso _nummer.Text = "" Then _nummer.Focus()
                                                    End Sub, Avalonia.Threading.DispatcherPriority.Background)
    End Sub

    ''' <summary>
    ''' Creates the header fields from f, wires their change handlers and lays them out in a grid of
    ''' six fields per row.
    ''' </summary>
    Private Function KopKaart(f As AankoopIngave, nieuw As Boolean) As Control
        ' The kind can only be switched on a new, editable invoice. Index 1 stands for credit
        ' note, which is soort 2.
        _soortKeuze = New ComboBox With {.ItemsSource = New String() {"Factuur", "Creditnota"}, .SelectedIndex = If(f.IsCreditnota, 1, 0),
                    .IsEnabled = _bewerk AndAlso nieuw, .HorizontalAlignment = HorizontalAlignment.Stretch}
        ToolTip.SetTip(_soortKeuze, "Na het bewaren ligt de soort vast, zoals in TALTENIX.")
        AddHandler _soortKeuze.SelectionChanged,
            Async Sub(s, e)
                ' Ignored while filling, and when the chosen kind already matches _ingave.Soort.
                If _vullen OrElse _ingave Is Nothing Then Exit Sub
                Dim soort = If(_soortKeuze.SelectedIndex = 1, 2, 1)
                If soort = _ingave.Soort Then Exit Sub
                ' Lees copies the current input into _ingave first, because Herbouw rebuilds every
                ' control from _ingave. The new kind brings its own proposed journal and journal
                ' number.
                Lees()
                Dim nieuweIngave = Await DirectCast(_diensten.Aankoopfacturen, IAankoopIngave).NieuweIngaveAsync(_ingave.LeverancierId, soort)
                ' Only the kind, journal and journal number come from the new proposal. Every
                ' other field keeps what Lees has just copied.
                If nieuweIngave IsNot Nothing Then _ingave.Soort = soort : _ingave.Dagboek = nieuweIngave.Dagboek : _ingave.Journaal = nieuweIngave.Journaal : Herbouw()
            End Sub
        ' The invoice number, like the journal and the kind, can only be entered while the invoice
        ' is new.
        _nummer = New TextBox With {.Text = f.Factuurnummer, .IsEnabled = _bewerk AndAlso nieuw, .MaxLength = 50,
                                    .Watermark = "nummer van de leverancier"}
        ToolTip.SetTip(_nummer, "Het factuurnummer van de leverancier (verplicht). Na het bewaren ligt het vast, zoals in TALTENIX.")
        _datum = New CalendarDatePicker With {.SelectedDate = f.Datum, .HorizontalAlignment = HorizontalAlignment.Stretch, .IsEnabled = _bewerk}
        _boekdatum = New CalendarDatePicker With {.SelectedDate = f.Boekdatum, .HorizontalAlignment = HorizontalAlignment.Stretch, .IsEnabled = _bewerk}
        _verval = New CalendarDatePicker With {.SelectedDate = f.Vervaldatum, .HorizontalAlignment = HorizontalAlignment.Stretch, .IsEnabled = _bewerk}
        ToolTip.SetTip(_verval, If(f.Termijn > 0,
                                   "Volgens de betalingstermijn van de leverancier; wijzigt mee met de factuurdatum.",
                                   "De leverancier heeft geen betalingstermijn: 30 dagen, zoals in TALTENIX."))
        ' A date the user picks recomputes the due date from the supplier's term. With KorteIngave
        ' on, it also sets the booking date to the same day. Both can still be changed by hand
        ' afterwards.
        AddHandler _datum.SelectedDateChanged,
            Sub()
                If Not _vullen AndAlso _datum.SelectedDate.HasValue Then
                    _verval.SelectedDate = AankoopIngaveRegels.Vervaldag(_datum.SelectedDate.Value, _ingave.Termijn)
                    If _keuzes.KorteIngave Then _boekdatum.SelectedDate = _datum.SelectedDate
                End If
            End Sub

        ' Copied with ToList, so the insert below does not touch _keuzes.Dagboeken.
        Dim dagboeken As List(Of String) = _keuzes.Dagboeken.ToList()
        ' The invoice's own journal is kept in the list even when it is not among the current
        ' choices. Otherwise the combo would show nothing, and Lees falls back to _ingave.Dagboek
        ' anyway. The comparison ignores case.
        If f.Dagboek <> "" AndAlso Not dagboeken.Contains(f.Dagboek, StringComparer.OrdinalIgnoreCase) Then
            dagboeken.Insert(0, f.Dagboek)
        End If
        ' The selection is matched ignoring case, so a stored journal in other casing still
        ' selects its list entry.
        _dagboek = New ComboBox With {.ItemsSource = dagboeken,
                                      .SelectedItem = dagboeken.FirstOrDefault(Function(d) String.Equals(d, f.Dagboek, StringComparison.OrdinalIgnoreCase)),
                                      .IsEnabled = _bewerk AndAlso nieuw, .HorizontalAlignment = HorizontalAlignment.Stretch}
        ToolTip.SetTip(_dagboek, "Aankoopdagboek (codegroep 90). Het journaalnummer is het volgende in dit dagboek; " &
                       "na het bewaren liggen beide vast.")
        _ogm = New TextBox With {.Text = f.Ogm, .IsEnabled = _bewerk, .MaxLength = 50, .Watermark = "+++000/0000/00000+++ of vrije tekst"}
        _ogmWaarschuwing = Kaart.CreateTextBlock("", "Muted") : _ogmWaarschuwing.Foreground = Thema.Borstel("#C05621")
        _ogmWaarschuwing.TextWrapping = TextWrapping.Wrap
        ' The warning is recomputed on every keystroke, and once here for the stored value, so a
        ' saved invoice opens with its warning already shown.
        AddHandler _ogm.TextChanged,
            Sub() _ogmWaarschuwing.Text = AankoopIngaveRegels.OgmWaarschuwing(_ogm.Text)
        _ogmWaarschuwing.Text = AankoopIngaveRegels.OgmWaarschuwing(f.Ogm)
        _ref = New TextBox With {.Text = f.Referentie, .IsEnabled = _bewerk, .MaxLength = 50}

        'Status: met een lege eerste keuze (de standaardwaarde)
        Dim stappen As New List(Of Keuze) From {New Keuze With {.Waarde = 0, .Tekst = VertaalFuncties.Vt("(geen)")}}
        ' The leading (geen) entry has value 0. A stored status of 0, or one that is not in the
        ' list, selects that entry.
        stappen.AddRange(_keuzes.Statussen)
        _status = New ComboBox With {.ItemsSource = stappen,
                                     .SelectedItem = If(stappen.FirstOrDefault(Function(k) k.Waarde = f.Status), stappen(0)),
                                     .IsEnabled = _bewerk, .HorizontalAlignment = HorizontalAlignment.Stretch}
        ' The VAT type and the rate have no empty entry. An unknown stored value leaves the combo
        ' empty, and Lees then keeps the stored value.
        _btwType = New ComboBox With {.ItemsSource = _keuzes.BtwTypes,
                                      .SelectedItem = _keuzes.BtwTypes.FirstOrDefault(Function(k) k.Waarde = f.BtwType),
                                      .IsEnabled = _bewerk, .HorizontalAlignment = HorizontalAlignment.Stretch}
        'Het btw-tarief van de leverancier: bepaalt het voorstel incl. btw en het tarief van een nieuwe lijn
        _tarief = New ComboBox With {.ItemsSource = _keuzes.BtwTarieven,
                                     .SelectedItem = _keuzes.BtwTarieven.FirstOrDefault(Function(t) t.Id = f.BtwCode),
                                     .IsEnabled = _bewerk, .HorizontalAlignment = HorizontalAlignment.Stretch}
        ToolTip.SetTip(_tarief, "Btw-tarief van de leverancier: voor het voorstel incl. btw en voor een nieuwe lijn.")
        ' Changing the header rate renews the incl. proposal. While the automatic line still
        ' exists, it takes the new rate too, and its amount, VAT and grid row are renewed.
        AddHandler _tarief.SelectionChanged,
            Sub()
                If Not _vullen Then
                    Gewijzigd() : StelInclVoor()
                    If _automatisch IsNot Nothing Then
                        _automatisch.BtwCode = If(TryCast(_tarief.SelectedItem, BtwTarief)?.Id, 0)
                        VolgAutomatisch() : VernieuwLijnen()
                    End If
                    ToonTotalen()
                End If
            End Sub

        'Project van de factuur
        _project = New ZoekVak With {.Watermark = "Geen", .Tekst = f.ProjectId, .IsEnabled = _bewerk}
        ' Project search for the header. A picked result goes through KopProjectAsync, and so does
        ' the × button, with an empty id and name.
        _project.Snel = Async Function(t, annuleer) CType(Await _diensten.Bestelbonnen.ZoekProjectenAsync(t, 30, annuleer), IList)
        _project.Weergave = Function(o As Object) As Control
                                Dim r = DirectCast(o, BestelProject)
                                Return ZoekRegel(r.Id & "  " & r.Omschrijving,
                                                 String.Join("  ·  ", New String() {r.Klant, If(r.Actief, "", VertaalFuncties.Vt("niet actief"))}.Where(Function(x) x <> "")))
                            End Function
        AddHandler _project.Gekozen,
            Async Sub(o) Await KopProjectAsync(DirectCast(o, BestelProject).Id, DirectCast(o, BestelProject).Omschrijving)
        ' The project name is only shown when the invoice has a project.
        _projectNaam = Kaart.CreateTextBlock(If(f.ProjectId <> "", f.ProjectNaam, ""), "Muted")
        Dim projectGom As New Button With {.Content = "×", .Padding = New Thickness(10, 4), .IsVisible = _bewerk,
                                           .VerticalAlignment = VerticalAlignment.Stretch, .Margin = New Thickness(4, 0, 0, 0)}
        projectGom.Classes.Add("Secondary") : ToolTip.SetTip(projectGom, "Geen project")
        AddHandler projectGom.Click, Async Sub(s, e) Await KopProjectAsync("", "")
        Dim projectVeld As New Grid With {.ColumnDefinitions = New ColumnDefinitions("*,Auto")}
        projectVeld.Children.Add(_project) : Grid.SetColumn(projectGom, 1) : projectVeld.Children.Add(projectGom)

        _med1 = New AutoCompleteBox With {.Text = f.Medewerker1, .ItemsSource = _keuzes.Medewerkers,
                                          .FilterMode = AutoCompleteFilterMode.ContainsOrdinal, .MinimumPrefixLength = 0,
                                          .IsEnabled = _bewerk, .HorizontalAlignment = HorizontalAlignment.Stretch}
        _med2 = New AutoCompleteBox With {.Text = f.Medewerker2, .ItemsSource = _keuzes.Medewerkers,
                                          .FilterMode = AutoCompleteFilterMode.ContainsOrdinal, .MinimumPrefixLength = 0,
                                          .IsEnabled = _bewerk, .HorizontalAlignment = HorizontalAlignment.Stretch}
        _opm1 = New TextBox With {.Text = f.Opmerking1, .IsEnabled = _bewerk, .MaxLength = 100}
        _opm2 = New TextBox With {.Text = f.Opmerking2, .IsEnabled = _bewerk, .MaxLength = 100}

        ' One handler for the plain header fields: a change of Text, SelectedItem or SelectedDate
        ' marks the form as changed. The kind, the rate and the project are left out because their
        ' own handlers deal with them.
        For Each veld As Control In New Control() {_nummer, _datum, _boekdatum, _verval, _dagboek, _ogm, _ref, _status, _btwType,
                                    _med1, _med2, _opm1, _opm2}
            AddHandler veld.PropertyChanged,
                Sub(o2, e2)
                    If e2.Property.Name = "Text" OrElse e2.Property.Name = "SelectedItem" OrElse e2.Property.Name = "SelectedDate" Then Gewijzigd()
                End Sub
        Next

        Dim vakken As New Grid With {.ColumnDefinitions = New ColumnDefinitions("*,12,*,12,*,12,*,12,*,12,*"),
                                     .RowDefinitions = New RowDefinitions("Auto,Auto,10,Auto,Auto,10,Auto,Auto,Auto")}
        ' Puts a label in row rij and its control in row rij + 1 at column kol, spanning breed
        ' columns. Even columns hold fields and odd ones are 12-pixel gaps, so a span of 3 covers
        ' two fields and the gap between them.
        Dim zet = Sub(label As String, c As Control, kol As Integer, rij As Integer, breed As Integer)
                      Dim l = Kaart.CreateTextBlock(label, "FieldLabel") : Grid.SetColumn(l, kol) : Grid.SetRow(l, rij) : vakken.Children.Add(l)
                      ' Keeps the control's own left and right margins and only sets a 2-pixel gap
                      ' under the label.
                      c.Margin = New Thickness(c.Margin.Left, 2, c.Margin.Right, 0)
                      Grid.SetColumn(c, kol) : Grid.SetRow(c, rij + 1) : Grid.SetColumnSpan(c, breed) : vakken.Children.Add(c)
                  End Sub
        zet("Soort", _soortKeuze, 0, 0, 1)
        zet("Factuurnummer", _nummer, 2, 0, 1)
        zet("Factuurdatum", _datum, 4, 0, 1)
        zet("Boekingsdatum", _boekdatum, 6, 0, 1)
        zet("Vervaldag", _verval, 8, 0, 1)
        zet("Aankoopdagboek", _dagboek, 10, 0, 1)
        zet("(Gestructureerde) mededeling", _ogm, 0, 3, 3)
        zet("Referentie", _ref, 4, 3, 1)
        zet("Status", _status, 6, 3, 1)
        zet("Btw-type", _btwType, 8, 3, 1)
        zet("Btw-tarief", _tarief, 10, 3, 1)
        'Gewoon onder de mededeling, over de breedte van drie vakken.
        Grid.SetRow(_ogmWaarschuwing, 5) : Grid.SetColumnSpan(_ogmWaarschuwing, 3) : vakken.Children.Add(_ogmWaarschuwing)
        zet("Project", projectVeld, 0, 6, 3)
        Grid.SetRow(_projectNaam, 8) : Grid.SetColumnSpan(_projectNaam, 3) : vakken.Children.Add(_projectNaam)
        zet("Medewerker 1", _med1, 4, 6, 1)
        zet("Medewerker 2", _med2, 6, 6, 1)
        zet("Opmerking 1", _opm1, 8, 6, 1)
        zet("Opmerking 2", _opm2, 10, 6, 1)

        Dim kaart2 As New Border With {.Child = vakken}
        kaart2.Classes.Add("Card")
        Return kaart2
    End Function

    ''' <summary>
    ''' Builds the amounts card: excl., the computed VAT text, incl. and the payment discount, with
    ''' handlers that keep the incl. proposal and the automatic line in step.
    ''' </summary>
    Private Function BedragenKaart(f As AankoopIngave) As Control
        '- Wat in de velden incl. btw staat, is een voorstel: bij wijziging van het totaal excl. btw, van het tarief of
        '  van de korting berekenen we het incl. btw opnieuw
        '- Wijzig je het totaal incl. btw zelf, dan laten we dat zo
        _excl = New TextBox With {.Text = Bedrag(f.Excl), .IsEnabled = _bewerk, .Width = 140, .HorizontalContentAlignment = HorizontalAlignment.Right}
        _incl = New TextBox With {.Text = Bedrag(f.Incl), .IsEnabled = _bewerk, .Width = 140, .HorizontalContentAlignment = HorizontalAlignment.Right}
        ToolTip.SetTip(_incl, "Zoals op de factuur. Wordt voorgesteld uit excl. btw en het tarief van de kop; " &
                       "pas aan als de factuur meerdere tarieven heeft.")
        ' An empty field means no discount. Otherwise the value has up to two decimals in the
        ' current culture: 2 shows as 2, and 2.5 as 2.5 or 2,5.
        _korting = New TextBox With {.Text = If(f.Betalingskorting = 0, "", f.Betalingskorting.ToString("0.##", Globalization.CultureInfo.CurrentCulture)),
                                     .IsEnabled = _bewerk, .Width = 70, .HorizontalContentAlignment = HorizontalAlignment.Right}
        ToolTip.SetTip(_korting, "Betalingskorting in % (van de leverancier). MvH = excl. btw − korting; " &
                       "de lijnen verdelen de MvH, zoals in TALTENIX.")
        _btwTekst = Kaart.CreateTextBlock("", "SectionTitle")

        ' Every readable excl. value recomputes the incl. proposal, the automatic remainder and
        ' the totals on each keystroke. The grid itself is only refreshed when the field loses
        ' focus.
        AddHandler _excl.TextChanged,
            Sub()
                Dim n As Double
                If _vullen Then Exit Sub
                Gewijzigd()
                ' Unreadable text leaves _ingave.Excl and the proposals as they were until the text
                ' parses.
                If Not OfferteRij.LeesGetal(_excl.Text, n) Then Exit Sub
                _ingave.Excl = n
                StelInclVoor() : VolgAutomatisch() : ToonTotalen()
            End Sub
        AddHandler _excl.LostFocus, Sub() VernieuwLijnen()
        ' A hand-typed incl. total is stored as it is, until excl., the rate or the discount
        ' change again. An unreadable value keeps the previous one but still refreshes the totals.
        AddHandler _incl.TextChanged,
            Sub()
                Dim r As Double
                If _vullen Then Exit Sub
                Gewijzigd()
                If OfferteRij.LeesGetal(_incl.Text, r) Then _ingave.Incl = r
                ToonTotalen()
            End Sub
        ' A percent sign is stripped before parsing, so "2%" and "2" both give 2.
        AddHandler _korting.TextChanged,
            Sub()
                Dim p As Double
                If _vullen Then Exit Sub
                Gewijzigd()
                If Not OfferteRij.LeesGetal(_korting.Text.Replace("%", ""), p) Then Exit Sub
                _ingave.Betalingskorting = p
                StelInclVoor() : VolgAutomatisch() : ToonTotalen()
            End Sub

        Dim rij As New WrapPanel With {.ItemSpacing = 24, .LineSpacing = 8}
        Dim veld = Function(label As String, c As Control, uitleg As String) As Control
                       Dim blok As New StackPanel With {.Spacing = 2}
                       blok.Children.Add(Kaart.CreateTextBlock(label, "FieldLabel")) : blok.Children.Add(c)
                       If uitleg <> "" Then ToolTip.SetTip(blok, uitleg)
                       Return blok
                   End Function
        rij.Children.Add(veld("Totaal excl. btw", _excl, "Zoals op de factuur (total_price_excl)."))
        rij.Children.Add(veld("Btw", _btwTekst, "Totaal incl. − excl., zoals 'Recup. btw' in TALTENIX."))
        rij.Children.Add(veld("Totaal incl. btw", _incl, ""))
        Dim kortingVeld = veld("Betalingskorting %", _korting, "")
        ' The discount field is hidden when f has no payment discount.
        kortingVeld.IsVisible = f.Betalingskorting <> 0
        rij.Children.Add(kortingVeld)

        Dim kaart2 As New Border With {.Child = rij}
        kaart2.Classes.Add("Card") : kaart2.Classes.Add("Compact")
        Return kaart2
    End Function

    '- - - Het voorstel incl. btw, en het volgen van het automatische restant - - -

    'Wat in het incl.-veld staat, is een voorstel (met het tarief van de kop): alles wijzigt mee, tot je het zelf
    '  overschrijft.
    Private Sub StelInclVoor()
        ' Without a selected header rate, the proposal uses 0 percent.
        If _ingave Is Nothing Then Exit Sub
        Dim tarief = (TryCast(_tarief?.SelectedItem, BtwTarief))?.Percentage
        _ingave.Incl = AankoopIngaveRegels.VoorstelIncl(_ingave.Excl, If(tarief, 0), _ingave.Korting)
        ' The incl. text is written with _vullen True, so its TextChanged handler does not count
        ' it as a user edit. The previous _vullen value is put back because this can run inside
        ' other filling code.
        Dim nogVullen = _vullen : _vullen = True : _incl.Text = Bedrag(_ingave.Incl) : _vullen = nogVullen
    End Sub

    'Het automatische restant (wat nog te boeken is) volgt het verschil tussen de MvH en de andere lijnen; de
    '  lijnbtw wordt meegezet.
    Private Sub VolgAutomatisch()
        ' Nothing to follow once the automatic line is gone, whether it was edited, deleted or
        ' overtaken by a line added by hand.
        If _automatisch Is Nothing OrElse _ingave Is Nothing Then Exit Sub
        Dim anderen = _ingave.Lijnen.Where(Function(l) l IsNot _automatisch).ToList
        ' The amount comes from AankoopIngaveRegels.TeBoeken, using _ingave.Mvh, NietOnderworpen,
        ' NietRecup and every other line. The VAT follows the line's own rate.
        _automatisch.Bedrag = AankoopIngaveRegels.TeBoeken(_ingave.Mvh, _ingave.NietOnderworpen, _ingave.NietRecup, anderen)
        _automatisch.Btw = AankoopIngaveRegels.LijnBtw(_automatisch.Bedrag, Percentage(_automatisch.BtwCode))
        ' The editor is refilled when it shows this line, so its amount and VAT fields stay
        ' current.
        If _gekozen Is _automatisch Then VulEditor()
    End Sub

    Private Function Percentage(btwCode As Integer) As Double
        ' An unknown rate id counts as 0 percent.
        Return If(_keuzes.BtwTarieven.FirstOrDefault(Function(t) t.Id = btwCode)?.Percentage, 0)
    End Function

    '- - - De boekhoudlijnen - - -
    Private Sub ToonTotalen()
        ' Both text blocks are created during Bouw, so each is guarded. _btwTekst can already
        ' exist while _teBoeken does not, because the amounts card is built before the lines card.
        If _ingave Is Nothing OrElse _btwTekst Is Nothing Then Exit Sub
        _btwTekst.Text = Fmt.Prijs(_ingave.Btw)
        If _teBoeken Is Nothing Then Exit Sub
        ' An invoice marked for manual booking skips the balance check entirely.
        If _ingave.ManueelBoeken Then
            _teBoeken.Text = "Manueel boeken (TALTENIX): Te boeken telt niet." : _teBoeken.Foreground = Thema.Borstel("#5F6773") : Exit Sub
        End If
        Dim teBoeken = _ingave.TeBoeken, lijnBtw = _ingave.Lijnen.Sum(Function(l) l.Btw)
        Dim t As New List(Of String)
        ' Amounts below half a cent count as zero: a remainder of 0.004 shows the check mark,
        ' while 0.01 shows the amount still to book.
        If _ingave.Lijnen.Count = 0 Then
            t.Add(VertaalFuncties.VtF($"Nog geen lijnen: + Lijn verdeelt {Fmt.Prijs(teBoeken)} over rekeningen en projecten."))
        ElseIf Math.Abs(teBoeken) < 0.005 Then
            t.Add(VertaalFuncties.Vt("Te boeken: € 0,00 ✓"))
        Else
            t.Add(VertaalFuncties.VtF($"Te boeken: {Fmt.Prijs(teBoeken)} — de lijnen moeten samen de MvH ({Fmt.Prijs(_ingave.Mvh)}) geven."))
        End If
        If _ingave.Lijnen.Count > 0 Then
            ' The second part compares the lines' VAT with the incl. total. When ControleTotaal is
            ' on, the text adds that such a difference blocks saving.
            Dim verschil = AankoopIngaveRegels.VerschilMetIncl(_ingave.Lijnen, _ingave.Korting, _ingave.Incl)
            t.Add(VertaalFuncties.VtF($"Btw van de lijnen: {Fmt.Prijs(lijnBtw)}") & If(Math.Abs(verschil) >= 0.005, VertaalFuncties.VtF($" ({Fmt.Prijs(verschil)} naast het totaal incl. btw{If(_keuzes.ControleTotaal, VertaalFuncties.Vt(": zo kan je niet bewaren"), "")})"), ""))
        End If
        _teBoeken.Text = String.Join("   ·   ", t)
        ' One colour only when there are lines and a remainder of half a cent or more; the other
        ' colour otherwise, including when there are no lines yet.
        _teBoeken.Foreground = Thema.Borstel(If(_ingave.Lijnen.Count > 0 AndAlso Math.Abs(teBoeken) >= 0.005,
                    "#C53030", "#2F6B3A"))
    End Sub

    ''' <summary>
    ''' The grid is read-only and single-select. Lines are edited in the editor below it, which
    ''' shows the selected line.
    ''' </summary>
    Private Function LijnenKaart(f As AankoopIngave) As Control
        _grid = New DataGrid With {.AutoGenerateColumns = False, .IsReadOnly = True,
                                   .SelectionMode = DataGridSelectionMode.Single, .MinHeight = 140,
                                   .CanUserSortColumns = False, .Margin = New Thickness(0, 8, 0, 0)}
        _grid.Columns.Add(Kolom.Tekst("Rekening", "Rekening", 110, 0, Nothing))
        _grid.Columns.Add(Kolom.Lang("Omschrijving", "Omschrijving", 160, Nothing, 2, False))
        _grid.Columns.Add(Kolom.Rechts("Bedrag excl.", "Bedrag", "{0:€ #,##0.00;−€ #,##0.00;€ 0}", 120, False))
        _grid.Columns.Add(Kolom.Tekst("Tarief", "Tarief", 70, 0, Nothing))
        _grid.Columns.Add(Kolom.Rechts("Btw", "Btw", "{0:€ #,##0.00;−€ #,##0.00;€ 0}", 100, False))
        'Het project, de fase en de kostsoort waarop de kost hoort
        _grid.Columns.Add(Kolom.Tekst("Project", "Project", 100, 0, Nothing))
        _grid.Columns.Add(Kolom.Tekst("Fase", "Fase", 110, 0, Nothing))
        _grid.Columns.Add(Kolom.Tekst("Kostsoort", "Kostsoort", 110, 0, Nothing))
        ' Last column: a badge with the row's Toestand.
        _grid.Columns.Add(Kolom.Badge(Of IngaveLijnRij)("", Function(r) r.Toestand, 110))

        AddHandler _grid.SelectionChanged,
            Sub()
                ' Selection changes made by VernieuwLijnen happen with _vullen True and are
                ' ignored here, so they cannot overwrite _gekozen.
                If _vullen Then Exit Sub
                _gekozen = TryCast(_grid.SelectedItem, IngaveLijnRij)?.Lijn : VulEditor()
            End Sub
        AddHandler _grid.KeyDown,
            Sub(o, e)
                ' Delete removes the chosen line only with the delete right, and the key is marked
                ' handled in that case.
                If e.Key = Key.Delete AndAlso _lijnWeg Then e.Handled = True : VerwijderLijn()
            End Sub

        Dim kolom2 As New Grid With {.ColumnDefinitions = New ColumnDefinitions("Auto,*,Auto")}
        Dim regel1 As New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 12}
        regel1.Children.Add(Kaart.CreateTextBlock("Boekhoudlijnen", "SectionTitle"))
        Dim hint = Kaart.CreateTextBlock("bedragen per btw-tarief, met de rekening en het project waarop de kost hoort", "Muted")
        hint.VerticalAlignment = VerticalAlignment.Center : regel1.Children.Add(hint)
        kolom2.Children.Add(regel1)
        Dim regel2 As New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 8}
        ' The add and delete buttons exist only with the matching right. Otherwise _lijnWegKnop
        ' stays Nothing, which VulEditor checks.
        If _lijnToevoegen Then
            Dim leeg As New Button With {.Content = "+ Lijn"} : leeg.Classes.Add("Secondary")
            ToolTip.SetTip(leeg, "Een lijn voor wat nog te boeken is, met de rekening van de leverancier, het tarief " &
                           "en het project van de kop (zoals Toevoegen in TALTENIX).")
            AddHandler leeg.Click, Sub() NieuweLijn()
            regel2.Children.Add(leeg)
        End If
        If _lijnWeg Then
            _lijnWegKnop = New Button With {.Content = "Lijn verwijderen"} : _lijnWegKnop.Classes.Add("Secondary")
            ToolTip.SetTip(_lijnWegKnop, "Verwijdert de gekozen lijn (Delete). Doorgeboekte of verdeelde lijnen " &
                           "liggen vast.")
            AddHandler _lijnWegKnop.Click, Sub() VerwijderLijn()
            regel2.Children.Add(_lijnWegKnop)
        End If
        Grid.SetColumn(regel2, 2) : kolom2.Children.Add(regel2)

        _teBoeken = Kaart.CreateTextBlock("", "Muted") : _teBoeken.TextWrapping = TextWrapping.Wrap : _teBoeken.Margin = New Thickness(0, 6, 0, 0)
        Dim pak2 As New Grid With {.RowDefinitions = New RowDefinitions("Auto,*,Auto,Auto")}
        pak2.Children.Add(kolom2)
        Grid.SetRow(_grid, 1) : pak2.Children.Add(_grid)
        Grid.SetRow(_teBoeken, 2) : pak2.Children.Add(_teBoeken)
        ' The editor is built after _keuzes is loaded and starts hidden.
        _editor = LijnEditor() : Grid.SetRow(_editor, 3) : pak2.Children.Add(_editor)

        Dim kaart2 As New Border With {.Child = pak2}
        kaart2.Classes.Add("Card") : kaart2.Classes.Add("Compact")
        Return kaart2
    End Function

    ''' <summary>
    ''' Builds the line editor. Every field writes straight into _gekozen through PasLijnAan, which
    ''' applies the rights and the locked-line rule.
    ''' </summary>
    Private Function LijnEditor() As Border
        _lRekening = New AutoCompleteBox With {.ItemsSource = _keuzes.Rekeningen, .FilterMode = AutoCompleteFilterMode.ContainsOrdinal,
                                               .MinimumPrefixLength = 0, .HorizontalAlignment = HorizontalAlignment.Stretch,
                                               .Watermark = "rekening"}
        _lOmschrijving = New TextBox With {.MaxLength = 50}
        _lBedrag = New TextBox With {.HorizontalContentAlignment = HorizontalAlignment.Right}
        _lTarief = New ComboBox With {.ItemsSource = _keuzes.BtwTarieven, .HorizontalAlignment = HorizontalAlignment.Stretch}
        _lBtw = New TextBox With {.HorizontalContentAlignment = HorizontalAlignment.Right}
        ToolTip.SetTip(_lBtw, "Round(bedrag × tarief, 2), zoals TALTENIX; pas aan als de factuur een ander btw-bedrag geeft.")
        _lProject = New ZoekVak With {.Watermark = "Geen"}
        _lProject.Snel = Async Function(t, annuleer) CType(Await _diensten.Bestelbonnen.ZoekProjectenAsync(t, 30, annuleer), IList)
        _lProject.Weergave = Function(o As Object) As Control
                                 Dim r = DirectCast(o, BestelProject)
                                 Return ZoekRegel(r.Id & "  " & r.Omschrijving, r.Klant)
                             End Function
        AddHandler _lProject.Gekozen, Async Sub(o) Await LijnProjectAsync(DirectCast(o, BestelProject).Id)
        Dim gom As New Button With {.Content = "×", .Padding = New Thickness(10, 4), .Margin = New Thickness(4, 0, 0, 0)}
        gom.Classes.Add("Secondary")
        AddHandler gom.Click, Async Sub(s, e) Await LijnProjectAsync("")
        Dim projectVeld As New Grid With {.ColumnDefinitions = New ColumnDefinitions("*,Auto")}
        projectVeld.Children.Add(_lProject) : Grid.SetColumn(gom, 1) : projectVeld.Children.Add(gom)
        ' Phase, cost type and ventilation lists get a (geen) entry with value 0 in front, so a
        ' line holding 0 selects that entry.
        Dim fasen As New List(Of Keuze) From {New Keuze With {.Waarde = 0, .Tekst = VertaalFuncties.Vt("(geen)")}} : fasen.AddRange(_keuzes.Fasen)
        _lFase = New ComboBox With {.ItemsSource = fasen, .HorizontalAlignment = HorizontalAlignment.Stretch}
        Dim kostsoorten As New List(Of Keuze) From {New Keuze With {.Waarde = 0, .Tekst = VertaalFuncties.Vt("(geen)")}} : kostsoorten.AddRange(_keuzes.Kostsoorten)
        _lKostsoort = New ComboBox With {.ItemsSource = kostsoorten, .HorizontalAlignment = HorizontalAlignment.Stretch}
        _lBtwvak = New AutoCompleteBox With {.ItemsSource = _keuzes.Btwvakken, .HorizontalAlignment = HorizontalAlignment.Stretch,
                                             .FilterMode = AutoCompleteFilterMode.StartsWith, .MinimumPrefixLength = 0}
        Dim ventilaties As New List(Of Keuze) From {New Keuze With {.Waarde = 0, .Tekst = VertaalFuncties.Vt("(geen)")}} : ventilaties.AddRange(_keuzes.Ventilatiecodes)
        _lVent = New ComboBox With {.ItemsSource = ventilaties, .HorizontalAlignment = HorizontalAlignment.Stretch}
        _lOpm = New TextBox With {.MaxLength = 50}

        AddHandler _lRekening.TextChanged, Sub() PasLijnAan(Sub(l) l.Rekening = If(_lRekening.Text, "").Trim())
        AddHandler _lOmschrijving.TextChanged, Sub() PasLijnAan(Sub(l) l.Omschrijving = If(_lOmschrijving.Text, ""))
        ' A readable amount is rounded with RondFormat, and the line VAT is recalculated from the
        ' line's rate. btwMee then shows that VAT in its field at once.
        AddHandler _lBedrag.TextChanged,
            Sub()
                Dim bedrag As Double
                If Not OfferteRij.LeesGetal(_lBedrag.Text, bedrag) Then Exit Sub
                PasLijnAan(Sub(l)
                               l.Bedrag = AankoopIngaveRegels.RondFormat(bedrag)
                               l.Btw = AankoopIngaveRegels.LijnBtw(l.Bedrag, Percentage(l.BtwCode))
                           End Sub, True)   'bedrag, en het btw-voorstel mee
            End Sub
        ' A new rate recalculates the line VAT and refreshes the grid right away; text fields only
        ' refresh it when they are left.
        AddHandler _lTarief.SelectionChanged,
            Sub()
                If Not _vullen Then
                    PasLijnAan(Sub(l)
                                   l.BtwCode = If(TryCast(_lTarief.SelectedItem, BtwTarief)?.Id, 0)
                                   l.Btw = AankoopIngaveRegels.LijnBtw(l.Bedrag, Percentage(l.BtwCode))
                               End Sub, True)
                    VernieuwLijnen()
                End If
            End Sub
        ' A typed VAT overrides the computed one until the amount or the rate changes again.
        AddHandler _lBtw.TextChanged,
            Sub()
                Dim b As Double
                If Not OfferteRij.LeesGetal(_lBtw.Text, b) Then Exit Sub
                PasLijnAan(Sub(l) l.Btw = AankoopIngaveRegels.RondFormat(b))
            End Sub
        AddHandler _lFase.SelectionChanged,
            Sub()
                If Not _vullen Then
                    PasLijnAan(Sub(l) l.Fase = If(TryCast(_lFase.SelectedItem, Keuze)?.Waarde, 0))
                    VernieuwLijnen()
                End If
            End Sub
        AddHandler _lKostsoort.SelectionChanged,
            Sub()
                If Not _vullen Then
                    PasLijnAan(Sub(l) l.Kostsoort = If(TryCast(_lKostsoort.SelectedItem, Keuze)?.Waarde, 0))
                    VernieuwLijnen()
                End If
            End Sub
        AddHandler _lBtwvak.TextChanged, Sub() PasLijnAan(Sub(l) l.Btwvak = If(_lBtwvak.Text, "").Trim())
        AddHandler _lVent.SelectionChanged, Sub() PasLijnAan(Sub(l) l.Ventilatiecode = If(TryCast(_lVent.SelectedItem, Keuze)?.Waarde, 0))
        AddHandler _lOpm.TextChanged, Sub() PasLijnAan(Sub(l) l.Opmerking = If(_lOpm.Text, ""))
        ' These text fields refresh the grid when they are left, not on every keystroke.
        For Each c As Control In New Control() {_lRekening, _lOmschrijving, _lBedrag, _lBtw, _lBtwvak, _lOpm}
            AddHandler c.LostFocus, Sub() If Not _vullen Then VernieuwLijnen()
        Next
        'Het project: bij verlaten van het veld het ingetikte project overnemen (niet bij elk teken)
        AddHandler _lProject.LostFocus,
            Async Sub(s, e)
                ' Only a typed project that differs from the line's current one, ignoring case, is
                ' applied. Results picked from the list arrive through Gekozen instead.
                If _vullen OrElse _gekozen Is Nothing Then Exit Sub
                Dim lijnProject = If(_lProject.Tekst, "").Trim()
                If String.Equals(lijnProject, If(_gekozen.ProjectId, ""), StringComparison.OrdinalIgnoreCase) Then Exit Sub
                Await LijnProjectAsync(lijnProject)
            End Sub

        ' Same layout scheme as the header: fields in even columns with 10-pixel gaps between
        ' them, each label above its control.
        Dim altijd As New Grid With {.ColumnDefinitions = New ColumnDefinitions("1.2*,10,2*,10,*,10,0.8*,10,*,10,1.4*"),
                                     .RowDefinitions = New RowDefinitions("Auto,Auto,8,Auto,Auto")}
        Dim veld = Sub(label As String, c As Control, kol As Integer, rij As Integer, breed As Integer)
                       Dim l = Kaart.CreateTextBlock(label, "FieldLabel") : Grid.SetColumn(l, kol) : Grid.SetRow(l, rij) : altijd.Children.Add(l)
                       c.Margin = New Thickness(c.Margin.Left, 2, c.Margin.Right, 0)
                       Grid.SetColumn(c, kol) : Grid.SetRow(c, rij + 1) : Grid.SetColumnSpan(c, breed) : altijd.Children.Add(c)
                   End Sub
        veld("Rekening", _lRekening, 0, 0, 1)
        veld("Omschrijving", _lOmschrijving, 2, 0, 1)
        veld("Bedrag excl. btw", _lBedrag, 4, 0, 1)
        veld("Tarief", _lTarief, 6, 0, 1)
        veld("Btw", _lBtw, 8, 0, 1)
        veld("Project", projectVeld, 10, 0, 1)
        veld("Fase", _lFase, 0, 3, 1)
        veld("Kostsoort", _lKostsoort, 2, 3, 1)
        veld("Btw-vak", _lBtwvak, 4, 3, 1)
        veld("Ventilatie", _lVent, 6, 3, 3)
        veld("Opmerking", _lOpm, 10, 3, 1)

        ' Hidden until VulEditor has a line to show.
        Return New Border With {.Child = altijd, .Margin = New Thickness(0, 10, 0, 0), .Padding = New Thickness(12, 10),
                                .CornerRadius = New CornerRadius(6), .Background = Thema.Borstel("#F4F6F8"), .IsVisible = False}
    End Function

    '- Wijziging van de lijn onder de editor: rechtstreeks in de rij, zonder herbouw, met onmiddellijk totalen en btw.
    '  btwMee: het btw-veld toont meteen de nieuwe btw van de lijn.
    Private Sub PasLijnAan(actie As Action(Of IngaveLijn), Optional btwMee As Boolean = False)
        ' Has no effect while filling, without a chosen line, or on a locked line.
        If _vullen OrElse _gekozen Is Nothing OrElse _gekozen.Vast Then Exit Sub
        ' Changing a line needs the modify right, except that a line that is still new may be
        ' changed with the add right alone.
        If Not _lijnWijzigen AndAlso Not (_lijnToevoegen AndAlso _gekozen.IsNieuw) Then Exit Sub
        actie(_gekozen)
        ' Editing the automatic line by hand ends its following. From then on its values stay as
        ' typed, because VolgAutomatisch stops at its first check.
        If _gekozen Is _automatisch Then _automatisch = Nothing
        Gewijzigd()
        ' The VAT field is written under _vullen, so its own TextChanged does not feed the value
        ' back into the line.
        If btwMee Then _vullen = True : _lBtw.Text = Bedrag(_gekozen.Btw) : _vullen = False
        ' When a different line changed, the automatic line's remainder is recomputed here.
        VolgAutomatisch() : ToonTotalen()
    End Sub

    ''' <summary>
    ''' Copies the chosen line into the editor under _vullen, so filling it raises no edits. The
    ''' fields are then enabled only when the line may be changed.
    ''' </summary>
    Private Sub VulEditor()
        Dim l = _gekozen : _editor.IsVisible = (l IsNot Nothing)
        If l Is Nothing Then Exit Sub
        Dim nogVullen = _vullen : _vullen = True
        _lRekening.Text = l.Rekening : _lOmschrijving.Text = l.Omschrijving : _lBedrag.Text = Bedrag(l.Bedrag)
        _lTarief.SelectedItem = _keuzes.BtwTarieven.FirstOrDefault(Function(t) t.Id = l.BtwCode)
        _lBtw.Text = Bedrag(l.Btw)
        _lProject.Tekst = l.ProjectId
        _lFase.SelectedItem = CType(_lFase.ItemsSource, List(Of Keuze)).FirstOrDefault(Function(k) k.Waarde = l.Fase)
        _lKostsoort.SelectedItem = CType(_lKostsoort.ItemsSource, List(Of Keuze)).FirstOrDefault(Function(k) k.Waarde = l.Kostsoort)
        _lBtwvak.Text = l.Btwvak
        _lVent.SelectedItem = CType(_lVent.ItemsSource, List(Of Keuze)).FirstOrDefault(Function(k) k.Waarde = l.Ventilatiecode)
        _lOpm.Text = l.Opmerking
        ' The same rule as PasLijnAan: the line must not be locked, and the user needs either the
        ' modify right or, for a new line, the add right.
        Dim werkbaar = Not l.Vast AndAlso (_lijnWijzigen OrElse (_lijnToevoegen AndAlso l.IsNieuw))
        For Each c As Control In New Control() {_lRekening, _lOmschrijving, _lBedrag, _lTarief, _lBtw, _lProject, _lFase, _lKostsoort,
                                  _lBtwvak, _lVent, _lOpm}
            c.IsEnabled = werkbaar
        Next
        ' The delete button follows only the lock; the delete right has already decided whether
        ' the button exists.
        If _lijnWegKnop IsNot Nothing Then _lijnWegKnop.IsEnabled = Not l.Vast

        'Verdeelde lijnen liggen vast; wijziging dan in TALTENIX.
        If l.Vast Then _melding.Text = "Deze lijn is doorgeboekt of verdeeld over projecten: ze ligt vast (wijzigen in TALTENIX)."
        ' The earlier _vullen value is put back, because VulEditor is also called from
        ' VolgAutomatisch and other handlers.
        _vullen = nogVullen
    End Sub

    ''' <summary>
    ''' Refreshes the grid after line changes and reselects the chosen line.
    ''' </summary>
    Private Sub VernieuwLijnen()
        If _grid Is Nothing OrElse _ingave Is Nothing Then Exit Sub
        Dim nogVullen = _vullen : _vullen = True
        ' If the rows still wrap the same line objects in the same order and the grid is bound to
        ' them, each row is only refreshed. Any add, delete or rebuild creates new rows and binds
        ' them again.
        If _rijen.Count = _ingave.Lijnen.Count AndAlso _rijen.Select(Function(r) r.Lijn).SequenceEqual(_ingave.Lijnen) AndAlso
                _grid.ItemsSource Is _rijen Then
            For Each r In _rijen : r.Ververs() : Next
        Else
            _rijen = _ingave.Lijnen.Select(Function(l) New IngaveLijnRij(l, _keuzes)).ToList()
            _grid.ItemsSource = _rijen
        End If
        ' Reselects the row of _gekozen, or clears the selection when no row matches. _vullen is
        ' True here, so the grid handler leaves _gekozen alone.
        Dim rij = _rijen.FirstOrDefault(Function(r) r.Lijn Is _gekozen)
        If _grid.SelectedItem IsNot rij Then _grid.SelectedItem = rij
        _vullen = nogVullen : ToonTotalen()
    End Sub

    ''' <summary>
    ''' Prefills the new line with the supplier's default account and ventilation and with the
    ''' header rate and project. Its amount is the current _ingave.TeBoeken and its VAT uses the
    ''' header rate.
    ''' </summary>
    Private Sub NieuweLijn()
        If Not _lijnToevoegen OrElse _ingave Is Nothing Then Exit Sub
        Dim tarief = TryCast(_tarief.SelectedItem, BtwTarief)
        Dim l As New IngaveLijn With {.Rekening = _ingave.StandaardRekening, .BtwCode = If(tarief?.Id, 0),
                                      .Ventilatiecode = _ingave.StandaardVentilatie, .ProjectId = If(_ingave.ProjectId, "")}
        l.Bedrag = _ingave.TeBoeken
        l.Btw = AankoopIngaveRegels.LijnBtw(l.Bedrag, If(tarief?.Percentage, 0))
        _ingave.Lijnen.Add(l)
        ' Adding a line by hand ends the automatic line's following, even though that line stays
        ' in the list.
        _automatisch = Nothing : _gekozen = l : Gewijzigd() : VernieuwLijnen() : VulEditor()
        'Fase en kostsoort van de standaardlijn van het project: trage databank-oproep, dus het toevoegen zelf eerst
        If l.ProjectId <> "" Then
            ' The project's default phase and cost type are fetched after the line is already
            ' shown. They are only written when both are still 0, so choices the user made in the
            ' meantime are kept.
            Avalonia.Threading.Dispatcher.UIThread.Post(
                Async Sub()
                    Dim standaard = Await DirectCast(_diensten.Aankoopfacturen, IAankoopIngave).ProjectStandaardAsync(l.ProjectId)
                    If l.Fase = 0 AndAlso l.Kostsoort = 0 Then
                        l.Fase = standaard.Item2
                        l.Kostsoort = standaard.Item3
                        If _gekozen Is l Then VulEditor()
                        VernieuwLijnen()
                    End If
                End Sub)
        End If
        ' Focus moves to the amount of the new line.
        _lBedrag.Focus()
    End Sub

    ''' <summary>
    ''' Locked lines are refused with a message. Deleting the automatic line also ends its
    ''' following.
    ''' </summary>
    Private Sub VerwijderLijn()
        If _gekozen Is Nothing OrElse _ingave Is Nothing Then Exit Sub
        If _gekozen.Vast Then _melding.Text = "Deze lijn is doorgeboekt of verdeeld over projecten: ze kan niet weg (in TALTENIX wel)." : Exit Sub
        _ingave.Lijnen.Remove(_gekozen)
        If _gekozen Is _automatisch Then _automatisch = Nothing
        ' Clears the selection, hides the editor and rebuilds the grid rows, since the list has
        ' changed.
        _gekozen = Nothing : Gewijzigd() : VulEditor() : VernieuwLijnen()
    End Sub

    Private Function MemoKaart(f As AankoopIngave) As Control
        _memo = New TextBox With {.Text = f.Memo, .AcceptsReturn = True, .TextWrapping = TextWrapping.Wrap,
                                  .MinHeight = 70, .MaxHeight = 160, .IsEnabled = _bewerk}
        ' Memo changes mark the form as changed through its Text property.
        AddHandler _memo.PropertyChanged, Sub(o, e) If e.Property.Name = "Text" Then Gewijzigd()
        Dim veld As New StackPanel With {.Spacing = 2}
        veld.Children.Add(Kaart.CreateTextBlock("Memo (goedkeurstappen en betalingen komen hier met datum en naam)", "FieldLabel"))
        veld.Children.Add(_memo)
        Return veld
    End Function

    Private Shared Function Bedrag(v As Double) As String
        ' Two decimals with group separators in the current culture: 1234.5 gives 1,234.50 in
        ' English and 1.234,50 in Dutch.
        Return v.ToString("#,##0.00", Globalization.CultureInfo.CurrentCulture)
    End Function

    ''' <summary>
    ''' Copies the header controls into _ingave. The lines and the discount are already there from
    ''' their handlers, so of the amounts only excl. and incl. are read again.
    ''' </summary>
    Private Sub Lees()
        Dim getal As Double
        ' _nummer is Nothing before the first build, so there is nothing to read then.
        If _ingave Is Nothing OrElse _nummer Is Nothing Then Exit Sub
        _ingave.Factuurnummer = If(_nummer.Text, "").Trim()
        ' An empty invoice date becomes today; empty booking and due dates fall back to the
        ' invoice date.
        _ingave.Datum = If(_datum.SelectedDate, Date.Today).Date
        _ingave.Boekdatum = If(_boekdatum.SelectedDate, _ingave.Datum).Date
        _ingave.Vervaldatum = If(_verval.SelectedDate, _ingave.Datum).Date
        ' With nothing selected, the journal, VAT type and rate keep their previous values in _ingave.
        _ingave.Dagboek = If(TryCast(_dagboek.SelectedItem, String), _ingave.Dagboek)
        _ingave.Ogm = If(_ogm.Text, "").Trim()
        _ingave.Referentie = If(_ref.Text, "").Trim()
        ' An empty status selection gives 0, like the (geen) entry.
        _ingave.Status = If(TryCast(_status.SelectedItem, Keuze)?.Waarde, 0)
        _ingave.BtwType = If(TryCast(_btwType.SelectedItem, Keuze)?.Waarde, _ingave.BtwType)
        _ingave.BtwCode = If(TryCast(_tarief.SelectedItem, BtwTarief)?.Id, _ingave.BtwCode)
        _ingave.Medewerker1 = If(_med1.Text, "").Trim() : _ingave.Medewerker2 = If(_med2.Text, "").Trim()
        _ingave.Opmerking1 = If(_opm1.Text, "").Trim() : _ingave.Opmerking2 = If(_opm2.Text, "").Trim()
        _ingave.Memo = If(_memo.Text, "")
        Dim project = If(_project.Tekst, "").Trim()
        ' The project is only overwritten when it differs ignoring case, so a stored id keeps its
        ' casing when it was only retyped in other case.
        If Not String.Equals(project, If(_ingave.ProjectId, ""), StringComparison.OrdinalIgnoreCase) Then
            _ingave.ProjectId = project
        End If
        ' An amount that cannot be parsed keeps the value already in _ingave.
        If OfferteRij.LeesGetal(_excl.Text, getal) Then _ingave.Excl = getal
        If OfferteRij.LeesGetal(_incl.Text, getal) Then _ingave.Incl = getal
    End Sub

    'Na een andere soort opnieuw opbouwen; wat al ingevuld was, blijft een wijziging
    Private Sub Herbouw()
        ' Bouw first clears _gewijzigd and later uses _herbouwd in its posted reset.
        _herbouwd = True : Bouw(_ingave)
    End Sub

    '- - - Het project van de kop en van een lijn - - -

    Private Async Function KopProjectAsync(id As String, naam As String) As Task
        ' The search box is written under _vullen, so the code's own change is not treated as
        ' input.
        Gewijzigd()
        Dim vorige = If(_ingave.ProjectId, "")
        _ingave.ProjectId = id
        _ingave.ProjectNaam = naam
        _vullen = True : _project.Tekst = id : _vullen = False
        _projectNaam.Text = If(id <> "", naam, "")
        ' While the automatic line exists, it follows the header project with that project's
        ' default phase and cost type, or 0 and 0 when the project is cleared.
        If _automatisch IsNot Nothing Then
            ' The line is kept in a local before the await, so the result still reaches it even if
            ' _automatisch is cleared meanwhile.
            Dim auto = _automatisch
            auto.ProjectId = id
            Dim standaard = If(id = "", ("", 0, 0), Await DirectCast(_diensten.Aankoopfacturen, IAankoopIngave).ProjectStandaardAsync(id))
            auto.Fase = standaard.Item2
            auto.Kostsoort = standaard.Item3
            VernieuwLijnen()
        ElseIf vorige <> id AndAlso _ingave.Lijnen.Any(Function(l) Not l.Vast AndAlso String.Equals(l.ProjectId, vorige, StringComparison.OrdinalIgnoreCase)) Then
            ' Otherwise the lines keep their projects. The note only appears when the project
            ' really changed and an unlocked line still carries the previous one.
            _melding.Text = "De lijnen houden hun eigen project, zoals in TALTENIX. Pas ze hieronder aan als dat nodig is."
        End If
    End Function

    ''' <summary>
    ''' Sets a line's project together with its default phase and cost type. An empty id clears all
    ''' three, to an empty project and 0.
    ''' </summary>
    Private Async Function LijnProjectAsync(id As String) As Task
        If _gekozen Is Nothing OrElse _gekozen.Vast Then Exit Function
        ' The chosen line is captured before the await.
        Dim lijn = _gekozen
        Dim standaard = If(id = "", ("", 0, 0), Await DirectCast(_diensten.Aankoopfacturen, IAankoopIngave).ProjectStandaardAsync(id))
        ' PasLijnAan works on _gekozen, so the captured line is made current for that call.
        ' Afterwards the selection of that moment is put back, in case another line was picked
        ' during the lookup.
        Dim nu = _gekozen : _gekozen = lijn
        PasLijnAan(Sub(l)
                       l.ProjectId = id
                       l.Fase = standaard.Item2
                       l.Kostsoort = standaard.Item3
                   End Sub)
        _gekozen = nu
        ' The editor and grid are refreshed afterwards, because PasLijnAan neither refreshes the
        ' grid nor writes the project field.
        VulEditor()
        VernieuwLijnen()
    End Function

    '- - - Bewaren - - -

    Private Async Function BewaarAsync(daarnaNieuwe As Boolean) As Task(Of Boolean)
        ' Lees must come first, because the save sends _ingave.
        If Not _bewerk OrElse _ingave Is Nothing Then Return False
        ' The save button stays disabled for the whole call, which also blocks Ctrl+S.
        Lees() : _bewaar.IsEnabled = False : _melding.Text = "Bewaren…"
        Dim resultaat As IngaveResultaat
        Try
            ' An exception becomes an error result, so the button is enabled again and the message
            ' is shown the same way.
            resultaat = Await DirectCast(_diensten.Aankoopfacturen, IAankoopIngave).BewaarIngaveAsync(_ingave)
        Catch ex As Exception
            resultaat = New IngaveResultaat With {.Fout = ex.Message}
        End Try
        _bewaar.IsEnabled = True
        ' On an error the screen stays and False is returned, so MagWeggaanAsync does not leave.
        If resultaat.Fout <> "" Then
            _melding.Text = VertaalFuncties.Vt("Niet bewaard: ") & VertaalFuncties.Vt(resultaat.Fout) : Return False
        End If
        _gewijzigd = False : _melding.Text = ""
        ' Notes returned by the save are shown in one dialog, with the journal number, before the
        ' screen moves on.
        If resultaat.Meldingen.Count > 0 Then
            Await Dialoog.VraagAsync(Me, "Bewaard",
                If(_ingave.IsCreditnota, VertaalFuncties.VtF($"Creditnota {resultaat.Journaal} is bewaard."), VertaalFuncties.VtF($"Aankoopfactuur {resultaat.Journaal} is bewaard.")) & vbCrLf & vbCrLf & String.Join(vbCrLf, resultaat.Meldingen.Select(Function(m) VertaalFuncties.Vt(m))), "OK")
        End If
        ' Save-and-new opens an empty entry of the same kind without a supplier, so the picker
        ' appears with that kind preselected. Otherwise the saved invoice's view opens; both keep
        ' the original return target.
        If daarnaNieuwe Then
            Dim s = _ingave.Soort : _diensten.GaMetTerug(Function() CType(New AankoopfactuurIngaveView(_diensten, 0, 0, s), Control), _terugNaar)
        Else
            _diensten.GaMetTerug(Function() CType(New AankoopfactuurView(_diensten, resultaat.Id), Control), _terugNaar)
        End If
        ' True tells MagWeggaanAsync that the save worked.
        Return True
    End Function

    Private Async Function VerwijderAsync() As Task
        ' Only answer 1, the Verwijderen button, goes on to delete.
        If Await Dialoog.VraagAsync(Me, "Verwijderen",
            If(_ingave.IsCreditnota, VertaalFuncties.VtF($"Creditnota {_ingave.Journaal} van {_ingave.Leverancier} (factuur {_ingave.Factuurnummer}) verwijderen? Dat kan niet ongedaan gemaakt worden."), VertaalFuncties.VtF($"Aankoopfactuur {_ingave.Journaal} van {_ingave.Leverancier} (factuur {_ingave.Factuurnummer}) verwijderen? Dat kan niet ongedaan gemaakt worden.")), "Annuleren", "Verwijderen") <> 1 Then Exit Function
        ' An empty error text means the invoice is gone. The screen then leaves without the
        ' unsaved-changes question.
        Dim fout As String = Await DirectCast(_diensten.Aankoopfacturen, IAankoopIngave).VerwijderAankoopAsync(_ingave.Id)
        If fout <> "" Then _melding.Text = VertaalFuncties.Vt("Niet verwijderd: ") & VertaalFuncties.Vt(fout) Else _gewijzigd = False : _diensten.Ga(If(_terugNaar, Lijstschermen.OpLijst(New AankoopfacturenView(_diensten))))
    End Function

    '- - - De leverancier kiezen - - -

    'Nieuwe ingave zonder leverancier: eerst de soort en de leverancier kiezen.
    Private Sub KiesLeverancier()
        ' The radio buttons start from _soort, and their state is only read when a supplier is
        ' picked.
        Dim soortKeuze As New RadioButton With {.Content = "Factuur", .GroupName = "soort", .IsChecked = (_soort <> 2)}
        Dim soortCrediet As New RadioButton With {.Content = "Creditnota", .GroupName = "soort", .IsChecked = (_soort = 2)}
        Dim zoek As New ZoekVak With {.Watermark = "Zoek de leverancier: naam, leveranciersnummer, gemeente…", .MaxWidth = 640, .HorizontalAlignment = HorizontalAlignment.Left}
        zoek.Snel = Async Function(t, annuleer) CType(Await _diensten.Relaties.ZoekAsync(t, RelatieFilter.Leveranciers, False, 30, annuleer), IList)
        zoek.Weergave = Function(o As Object) As Control
                            Dim r = DirectCast(o, RelatieKort)
                            Return ZoekRegel(r.Naam,
                                             String.Join("  ·  ", New String() {r.Leveranciersnummer, r.Gemeente}.Where(Function(x) x <> "")))
                        End Function
        ' Picking a supplier stores it and the chosen kind, then runs LaadAsync again, which now
        ' takes the branch with a supplier.
        AddHandler zoek.Gekozen,
            Async Sub(o)
                _leverancierId = DirectCast(o, RelatieKort).Id
                _soort = If(soortCrediet.IsChecked, 2, 1)
                Me.Content = Kaart.Laden("Laden…")
                Await LaadAsync()
            End Sub

        Dim kop As New StackPanel With {.Spacing = 4}
        kop.Children.Add(Kaart.CreateTextBlock("Nieuwe aankoopfactuur", "PageTitle"))
        Dim uitleg = Kaart.CreateTextBlock("Voor een factuur die niet via Peppol/UBL binnenkomt. Kies de soort en de leverancier; " &
                        "het journaalnummer volgt bij het bewaren.", "PageSubtitle")
        uitleg.TextWrapping = TextWrapping.Wrap : kop.Children.Add(uitleg)
        Dim regel As New Grid With {.ColumnDefinitions = New ColumnDefinitions("Auto,*"), .Margin = New Thickness(0, 0, 0, 14)}
        regel.Children.Add(TerugKnop()) : Grid.SetColumn(kop, 1) : regel.Children.Add(kop)

        Dim soorten As New StackPanel With {.Orientation = Orientation.Horizontal, .Margin = New Thickness(0, 0, 0, 10), .Spacing = 16}
        soorten.Children.Add(soortKeuze) : soorten.Children.Add(soortCrediet)
        Dim kolom As New StackPanel()
        kolom.Children.Add(regel)
        kolom.Children.Add(soorten)
        kolom.Children.Add(zoek)
        Me.Content = kolom
        ' Focus is posted at Background priority, so it happens after the new content is laid out.
        Avalonia.Threading.Dispatcher.UIThread.Post(Sub() zoek.Focus2(), Avalonia.Threading.DispatcherPriority.Background)
    End Sub

    '- - - De terugknop - - -

    Private Function TerugKnop() As Button
        ' A saved invoice shows a plain back label; a new one uses the label for its return
        ' target.
        Dim terug As New Button With {.Content = If(_id <> 0, "← Terug", Lijstschermen.TerugTekst(_terugNaar)),
                                      .VerticalAlignment = VerticalAlignment.Top, .Margin = New Thickness(0, 0, 12, 0)}
        terug.Classes.Add("Terug")
        AddHandler terug.Click,
            Async Sub(s, e)
                ' Leaves only when MagWeggaanAsync agrees, possibly after saving or discarding the
                ' changes.
                If Await MagWeggaanAsync() Then GaTerug()
            End Sub
        Return terug
    End Function

End Class
