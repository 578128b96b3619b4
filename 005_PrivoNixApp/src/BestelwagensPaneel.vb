' Shows the vans (Bestelwagen locations) in a list and, for the selected van, a grid of its
' articles where minimum, maximum and top-up quantity can be edited, saved, and moved in from a
' fixed source location. Selecting a van or a source runs ToonWagenAsync, which fills _rijen, and
' ToonRijen rebinds the grid from that list after every change. Edits are reported to a Stappen
' object, which snapshots the rows through RijenStand and restores them through ZetRijenStand.
' Saving and topping up both call LaadAsync afterwards, which reloads the vans and reselects the
' same van so that its rows are fetched again. The counter _laadNr discards the results of loads
' that a later load has overtaken.
Imports Avalonia
Imports Avalonia.Layout
Imports Avalonia.Controls
Imports Avalonia.Controls.Primitives
Imports Avalonia.Controls.Templates
Imports Avalonia.Input
Imports Avalonia.Media
Imports System.Text.Json
Imports PrivoNix.Voorraad
Imports PrivoNix.Aanmelding

''' <summary>
''' Bestelwagens: wat echt in de wagen ligt, en voor elk artikel een minimum 
''' en maximum. Wat onder het minimum is komt in het blok 'Aanvullen' en de 
''' knop 'Aanvullen uit…' verplaatst het naar de wagen. Bronlocatie is een 
''' vaste locatie die geen bestelwagen is (kies naast de knop).
''' </summary>
Public Class BestelwagensPaneel
    Inherits UserControl

    ''' <summary>Eén artikel op een bestelwagen, met zijn min/max.</summary>
    Public Class Rij
        ''' <summary>
        ''' The stock line this row edits. The three properties below are working copies: min and
        ''' max reach it on a min/max cell edit or in BewaarAsync, and Aanvullen never does.
        ''' </summary>
        Public Property Wagen As WagenRij
        Public Property Minimum As Double
        Public Property Maximum As Double
        ''' <summary>
        ''' Quantity that AanvullenAsync moves into the van. It starts from the WagenRij proposal,
        ''' and it stays 0 for rows added through the search box.
        ''' </summary>
        Public Property Aanvullen As Double

        ' voor DataGrid en Badge
        Public ReadOnly Property Code As String
            Get
                Return Wagen.Code
            End Get
        End Property

        Public ReadOnly Property Omschrijving As String
            Get
                Return Wagen.Omschrijving
            End Get
        End Property

        Public ReadOnly Property InWagen As Double
            Get
                Return Wagen.InWagen
            End Get
        End Property

        Public ReadOnly Property InMagazijn As Double
            Get
                Return Wagen.InMagazijn
            End Get
        End Property

        Public ReadOnly Property Toestand As String
            Get
                ' Empty while no minimum is set. Otherwise the stock in the van is compared with
                ' the edited minimum: with minimum 5, a van holding 3 gives 'Aanvullen' and one
                ' holding 5 gives 'In orde'.
                If Minimum <= 0 Then Return ""
                Return If(Wagen.InWagen < Minimum, "Aanvullen", "In orde")
            End Get
        End Property
    End Class

    Private ReadOnly _diensten As Diensten
    Private ReadOnly _wagens As New ListBox With {.MinWidth = 260}
    Private ReadOnly _grid As New DataGrid With {.AutoGenerateColumns = False, .IsReadOnly = False,
                                                 .SelectionMode = DataGridSelectionMode.Single}
    Private ReadOnly _titel As TextBlock = Kaart.CreateTextBlock("", "SectionTitle")
    Private ReadOnly _van As New ComboBox With {.MinWidth = 200}
    Private ReadOnly _voortgang As New Voortgangsbalk()
    Private ReadOnly _melding As TextBlock = Kaart.CreateTextBlock("", "Muted")
    Private ReadOnly _knoppen As New WrapPanel With {.Orientation = Orientation.Horizontal}
    Private ReadOnly _zoek As New AutoCompleteBox With {.Watermark = Vt("Artikel toevoegen aan deze wagen (code of omschrijving)…"),
                                                        .MinimumPrefixLength = 2, .FilterMode = AutoCompleteFilterMode.None,
                                                        .MinWidth = 320}
    Private _lijst As New List(Of Bestelwagen)
    Private _rijen As New List(Of Rij)
    Private _locaties As New List(Of Locatie)
    Private _gezocht As New List(Of VoorraadRij)
    ''' <summary>
    ''' True when either of the two permissions checked in the constructor allows changes. When
    ''' false, the toolbar is hidden and every grid column is read-only.
    ''' </summary>
    Private ReadOnly _mag As Boolean
    ''' <summary>
    ''' LocatieId of the van whose source was last looked up. It is -1 until a van is shown, so the
    ''' first selection always looks up a source.
    ''' </summary>
    Private _getoond As Integer = -1
    ' telt de laadbeurten van de rijen, zodat alleen de laatste zijn rijen toont
    Private _laadNr As Integer
    Private ReadOnly _stappen As Stappen
    ' de wagenrijen per artikel, om een vorige stand van de rijen terug te zetten
    Private ReadOnly _wagenArtikels As New Dictionary(Of Integer, WagenRij)

    Public Sub New(diensten As Diensten)
        _diensten = diensten
        _mag = _diensten.Mag(55, Toegang.Wijzigen) OrElse _diensten.Mag(54, Toegang.Wijzigen)

        ' Stappen gets the snapshot and restore functions. It is active only for users with edit
        ' rights while a van is selected. Pending grid edits are committed before a restore, and
        ' the text it hands back is shown in the message line.
        _stappen = New Stappen(AddressOf RijenStand, AddressOf ZetRijenStand) With {
            .Mag = Function() _mag AndAlso _wagens.SelectedItem IsNot Nothing,
            .VoorHerstel = Sub() _grid.CommitEdit(),
            .NaHerstel = Sub(t) _melding.Text = t
        }
        _stappen.KoppelToetsen(Me)

        ' ——— rechts: rijen ———
        _grid.Columns.Add(Kolom.Tekst("Artikel", "Code", 130, 0, Nothing))
        _grid.Columns.Add(Kolom.Lang("Omschrijving", "Omschrijving", 200, Nothing, 3, True))
        _grid.Columns.Add(Kolom.Rechts("In wagen", "InWagen", "{0:#,##0.##}", 90, False))
        Dim colMin = Kolom.Bewerkbaar("Minimum", "Minimum", 90, True, 0)
        Dim colMax = Kolom.Bewerkbaar("Maximum", "Maximum", 90, True, 0)
        Dim colAan = Kolom.Bewerkbaar("Aanvullen", "Aanvullen", 95, True, 0)
        _grid.Columns.Add(colMin)
        _grid.Columns.Add(colMax)
        _grid.Columns.Add(Kolom.Rechts("Magazijn", "InMagazijn", "{0:#,##0.##}", 90, False))
        _grid.Columns.Add(colAan)
        _grid.Columns.Add(Kolom.Badge(Of Rij)("Toestand", Function(r) r.Toestand, 110))
        For Each k In _grid.Columns
            ' A column is editable only when the user has edit rights and the column is Minimum,
            ' Maximum or Aanvullen.
            k.IsReadOnly = Not _mag OrElse (k IsNot colMin AndAlso k IsNot colMax AndAlso Not k Is colAan)
        Next

        ' aantal/min/max gewijzigd: breng het voorstel mee
        AddHandler _grid.CellEditEnded, Sub(s, e)
                                            Dim r = TryCast(e.Row.DataContext, Rij)
                                            If r Is Nothing Then Return
                                            ' Only min/max edits are pushed into the WagenRij, so
                                            ' that its Voorstel is recomputed and overwrites the
                                            ' top-up. An edit of Aanvullen itself stays on the
                                            ' Rij.
                                            If e.Column Is colMin OrElse e.Column Is colMax Then
                                                r.Wagen.Minimum = r.Minimum
                                                r.Wagen.Maximum = r.Maximum
                                                r.Aanvullen = r.Wagen.Voorstel
                                                ' The rebind is posted rather than called directly,
                                                ' so it runs after the current edit event has
                                                ' finished. It re-sorts rows whose top-up crossed
                                                ' zero.
                                                Avalonia.Threading.Dispatcher.UIThread.Post(Sub() ToonRijen())
                                            End If
                                            ' Every edited cell, Aanvullen included, is reported
                                            ' to _stappen.
                                            _stappen.LegStraks()
                                        End Sub

        ' ——— knoppen ———
        Dim bBewaar As New Button With {.Content = "Minimum/maximum bewaren"}
        bBewaar.Classes.Add("Secondary")
        AddHandler bBewaar.Click, Async Sub(s, e) Await BewaarAsync()
        Dim bHuidige As New Button With {.Content = "Huidige inhoud = minimum"}
        bHuidige.Classes.Add("Secondary")
        ToolTip.SetTip(bHuidige, "Snel instellen: wat er nu in de wagen ligt, wordt het minimum (en het maximum, als dat nog leeg is). Daarna nog bewaren.")
        AddHandler bHuidige.Click, Sub(s, e)
                                       ' Only rows with stock in the van change, and a lower
                                       ' maximum is raised to the new minimum. For example, 4 in
                                       ' the van with max 3 gives min 4 and max 4. Nothing is
                                       ' stored, and Aanvullen is not recomputed.
                                       For Each r In _rijen.Where(Function(x) x.InWagen > 0)
                                           r.Minimum = r.InWagen
                                           If r.Maximum < r.Minimum Then r.Maximum = r.Minimum
                                       Next
                                       ToonRijen()
                                       _stappen.LegStraks()
                                   End Sub

        Dim bAanvul As New Button With {.Content = "Aanvullen uit"}
        bAanvul.Classes.Add("Primary")
        AddHandler bAanvul.Click, Async Sub(s, e) Await AanvullenAsync()
        For Each c As Control In {_zoek, bBewaar, bHuidige, _stappen.Knoppen(), bAanvul, _van}
            c.Margin = New Thickness(0, 0, 8, 6)
            _knoppen.Children.Add(c)
        Next

        ' ——— een artikel voor op de wagen zoeken ———
        _knoppen.IsVisible = _mag
        AddHandler _zoek.TextChanged, Async Sub(s, e)
                                              Await ZoekArtikelAsync()
                                          End Sub
        AddHandler _zoek.SelectionChanged, Sub(s, e) ArtikelGekozen()

        Dim uitleg As TextBlock = Kaart.CreateTextBlock("Een bestelwagen is een locatie met het vinkje 'voertuig' (Locaties…) of waaraan een technieker gekoppeld is (personeelsfiche › Werk › Magazijnlocatie). Werkbonnen van die technieker boeken materiaal uit zijn wagen als het daar ligt.", "Muted")
        uitleg.TextWrapping = TextWrapping.Wrap
        uitleg.Margin = New Thickness(0, 0, 0, 10)

        ' Each entry shows the van's name and linked technicians, its article count, and its stock
        ' value unless cost prices are hidden. A badge is added when articles need topping up.
        _wagens.ItemTemplate = New FuncDataTemplate(Of Bestelwagen)(
            Function(w, ns)
                If w Is Nothing Then Return New TextBlock()
                Dim blok As New StackPanel() With {.Spacing = 2}
                blok.Margin = New Thickness(4, 6)
                blok.Children.Add(New TextBlock With {.Text = w.Naam, .FontWeight = FontWeight.SemiBold})
                blok.Children.Add(Kaart.CreateTextBlock(If(w.Techniekers = "", "geen technieker gekoppeld", w.Techniekers), "Muted"))
                Dim onder As New StackPanel() With {.Orientation = Orientation.Horizontal, .Spacing = 8}
                onder.Children.Add(Kaart.CreateTextBlock(VtF($"{w.Artikels} art.") & If(_diensten.KostprijzenVerborgen, "", $" · {Fmt.Euro(w.Waarde)}"), "Muted"))
                If w.Aanvullen > 0 Then onder.Children.Add(Kaart.Badge(VtF($"{w.Aanvullen} aanvullen")))
                blok.Children.Add(onder)
                Return blok
            End Function)

        AddHandler _wagens.SelectionChanged, Async Sub(s, e) Await ToonWagenAsync()
        ' Changing the source also reloads the rows, because the row query in ToonWagenAsync takes
        ' the selected source id.
        AddHandler _van.SelectionChanged, Async Sub(s, e) Await ToonWagenAsync()

        ' ——— layout ———
        Dim rechts As New Grid() With {.RowDefinitions = New RowDefinitions("Auto,Auto,Auto,Auto,*")}
        _titel.Margin = New Thickness(0, 0, 0, 8)
        rechts.Children.Add(_titel)
        Grid.SetRow(_knoppen, 1) : rechts.Children.Add(_knoppen)
        Grid.SetRow(_voortgang, 2) : rechts.Children.Add(_voortgang)
        _melding.Margin = New Thickness(0, 0, 0, 6) : _melding.TextWrapping = TextWrapping.Wrap
        Grid.SetRow(_melding, 3) : rechts.Children.Add(_melding)
        Grid.SetRow(_grid, 4) : rechts.Children.Add(_grid)

        Dim links As New Grid() With {.ColumnDefinitions = New ColumnDefinitions("Auto,16,*"),
                                      .RowDefinitions = New RowDefinitions("Auto,*")}
        Grid.SetColumnSpan(uitleg, 3) : links.Children.Add(uitleg)
        Grid.SetRow(_wagens, 1) : links.Children.Add(_wagens)
        Grid.SetRow(rechts, 1) : Grid.SetColumn(rechts, 2) : links.Children.Add(rechts)
        Content = links
    End Sub

    Private Sub ToonRijen()
        _grid.ItemsSource = Nothing
        ' ItemsSource is cleared first so that the grid rebuilds from the new list. Rows with a
        ' positive top-up come first (True sorts above False when descending), then rows follow by
        ' article code.
        _grid.ItemsSource = _rijen.OrderByDescending(Function(r) r.Aanvullen > 0).ThenBy(Function(r) r.Code).ToList()
    End Sub

    ''' <summary>De stand van de rijen (min/max/aanvullen) als tekst, om later 
    ''' terug te zetten.</summary>
    Private Function RijenStand() As String
        ' Each row's WagenRij is remembered by ArtId. A later restore can then rebuild rows,
        ' including rows added since the load, that point to the same stock lines.
        For Each r In _rijen : _wagenArtikels(r.Wagen.ArtId) = r.Wagen : Next
        Return JsonSerializer.Serialize(_rijen.Select(Function(x) New WagenStand With {
            .ArtId = x.Wagen.ArtId, .Minimum = x.Minimum, .Maximum = x.Maximum,
            .Aanvullen = x.Aanvullen}).ToList)
    End Function

    Private Sub ZetRijenStand(tekst As String)
        ' An empty text leaves the rows unchanged. Entries whose ArtId was never snapshotted are
        ' dropped. Restored values go only into new Rij objects, not into the WagenRij.
        Dim standen = If(tekst = "", Nothing, JsonSerializer.Deserialize(Of List(Of WagenStand))(tekst))
        If standen IsNot Nothing Then
            _rijen = standen.Where(Function(x) _wagenArtikels.ContainsKey(x.ArtId)).
                             Select(Function(x) New Rij With {.Wagen = _wagenArtikels(x.ArtId),
                                 .Minimum = x.Minimum, .Maximum = x.Maximum, .Aanvullen = x.Aanvullen}).ToList
            ToonRijen()
        End If
    End Sub

    Private Class WagenStand
        Public Property ArtId As Integer
        Public Property Minimum As Double
        Public Property Maximum As Double
        Public Property Aanvullen As Double
    End Class

    Public Async Function LaadAsync() As Task
        Try
            ' vaste locaties, voor de keuze 'van'
            _locaties = Await _diensten.Voorraadbeheer.LocatiesAsync()

            ' LocatieId of the van that was shown before the reload, or -1, so that the same van
            ' can be selected again in the new list.
            Dim teBeproeven As Integer = If(TryCast(_wagens.SelectedItem, Bestelwagen)?.LocatieId, -1)
            _lijst = Await _diensten.VoorraadProject.BestelwagensAsync()
            _wagens.ItemsSource = _lijst

            Dim wagenLocaties = _lijst.Select(Function(w) w.LocatieId).ToHashSet
            ' Only fixed locations that are not vans can be a source, and those holding the most
            ' articles are listed first.
            Dim bronnen As List(Of Locatie) = _locaties.Where(Function(l) Not wagenLocaties.Contains(l.Id)).OrderByDescending(Function(l) l.AantalArtikels).ToList
            Dim vorigeBron As Integer = If(TryCast(_van.SelectedItem, Locatie)?.Id, -1)
            _van.ItemsSource = bronnen
            _van.ItemTemplate = New FuncDataTemplate(Of Locatie)(Function(l, ns) New TextBlock With {.Text = If(l Is Nothing, "", l.Naam)})
            ' A default source is picked only when none is selected; the previous source is kept
            ' when it is still among the choices.
            If _van.SelectedItem Is Nothing Then _van.SelectedItem = If(bronnen.FirstOrDefault(Function(l) l.Id = vorigeBron), If(bronnen.Count > 0, bronnen(0), Nothing))

            If _lijst.Count = 0 Then
                _titel.Text = "Nog geen bestelwagens"
                _melding.Text = "Vink bij Locaties… 'voertuig' aan voor de bestelwagens, of koppel een technieker aan een locatie in zijn personeelsfiche."
                _knoppen.IsVisible = False
            Else
                _knoppen.IsVisible = _mag
                ' Selecting a van raises SelectionChanged, which loads its rows through
                ' ToonWagenAsync. The first van is used when the previous one is no longer in the
                ' list.
                _wagens.SelectedItem = If(_lijst.FirstOrDefault(Function(w) w.LocatieId = teBeproeven),
                                       _lijst(0))
            End If
        Catch ex As Exception
            _melding.Text = Vt("Laden lukte niet: ") & ex.Message
        End Try
    End Function

    Private Async Function ToonWagenAsync() As Task
        Dim wagen = TryCast(_wagens.SelectedItem, Bestelwagen)
        If wagen Is Nothing Then Return
        ' Each call takes a new number. After an await, a call whose number is no longer the
        ' latest stops, so only the latest selection fills the grid.
        _laadNr += 1
        Dim nr = _laadNr
        _titel.Text = $"{wagen.Naam}" & If(wagen.Techniekers <> "", $" — {wagen.Techniekers}", "")
        Try
            ' Only when switching to another van is the progress bar hidden and the van's own
            ' source looked up. Reloads of the same van after saving or topping up keep the
            ' current source and the result message.
            If wagen.LocatieId <> _getoond Then
                _voortgang.Verberg()
                _getoond = wagen.LocatieId
                Dim bronId = Await _diensten.VoorraadProject.BronVoorWagenAsync(wagen.LocatieId)
                If nr <> _laadNr Then Return

                Dim bron = TryCast(_van.ItemsSource, List(Of Locatie))?.FirstOrDefault(Function(x) x.Id = bronId)
                ' Selecting the van's source raises _van.SelectionChanged, which runs this method
                ' again. That run finds _getoond already set and loads the rows, so this run stops
                ' to avoid loading them twice.
                If bron IsNot Nothing AndAlso Not _van.SelectedItem Is bron Then
                    _van.SelectedItem = bron
                    Return
                End If
            End If
            ' Stappen is switched off while rows load. It restarts with Begin only after the new
            ' rows are shown and the stock-line dictionary has been emptied.
            _stappen.Uit()
            ' Source id 0 is passed when no source is selected. Each row starts from the stored
            ' min/max and the proposed top-up.
            Dim nieuweRijen = (Await _diensten.VoorraadProject.WagenAsync(wagen.LocatieId, If(TryCast(_van.SelectedItem, Locatie)?.Id, 0))).
                Select(Function(x) New Rij With {.Wagen = x, .Minimum = x.Minimum, .Maximum = x.Maximum,
                                                 .Aanvullen = x.Voorstel}).ToList
            ' A later load has started meanwhile; its rows are the ones to show.
            If nr <> _laadNr Then Return
            _rijen = nieuweRijen
            ToonRijen()
            _wagenArtikels.Clear() : _stappen.Begin()
            Dim aan = _rijen.Where(Function(r) r.Aanvullen > 0).Count
            ' For example, 12 rows of which 3 have a positive top-up give '12 artikels, 3 aan te
            ' vullen …'.
            _melding.Text = If(_rijen.Count = 0,
                Vt("Deze wagen is leeg en heeft nog geen minimum. Voeg artikels toe met het zoekvak."),
                VtF($"{_rijen.Count} artikels") & If(aan > 0, VtF($", {aan} aan te vullen (pas de aantallen aan of zet ze op 0)."), Vt(", alles in orde.")))
        Catch ex As Exception
            _melding.Text = Vt("Laden lukte niet: ") & ex.Message
        End Try
    End Function

#Region "Zoeken"

    ''' <summary>
    ''' The suggestion text also serves as the key for finding the chosen VoorraadRij again, in both
    ''' the search handler and the selection handler.
    ''' </summary>
    Private Shared Function Weergave(r As VoorraadRij) As String
        Return $"{r.Code} · {r.Omschrijving}"
    End Function

    Private Async Function ZoekArtikelAsync() As Task
        Dim tekst = If(_zoek.Text, "").Trim
        ' Nothing is searched below two characters. Text that equals a current suggestion, as
        ' written by choosing one, starts no new search.
        If tekst.Length < 2 OrElse _gezocht.Any(Function(r) Weergave(r) = tekst) Then Return
        Try
            ' Only articles of type 1 are kept, one per ArtId (the first hit). On an error, the
            ' previous suggestions remain.
            _gezocht = (Await _diensten.Voorraadbeheer.ZoekAsync(tekst, VoorraadFilter.Alles, 0, 30, Nothing)).
                Where(Function(r) r.ArtType = 1).
                GroupBy(Function(r) r.ArtId).Select(Function(g) g.First).ToList
            _zoek.ItemsSource = _gezocht.Select(AddressOf Weergave).ToList
        Catch
        End Try
    End Function

    Private Sub ArtikelGekozen()
        Dim gekozen = TryCast(_zoek.SelectedItem, String)
        ' When nothing matches, for example after the box is cleared below, the method does
        ' nothing.
        Dim art = _gezocht.FirstOrDefault(Function(x) Weergave(x) = gekozen)
        If art Is Nothing Then Return
        ' An article already on the van is not added twice. A new one gets min 1, max 1 and a
        ' top-up of 0.
        If Not _rijen.Any(Function(r) r.Wagen.ArtId = art.ArtId) Then
            _rijen.Add(New Rij With {.Wagen = New WagenRij With {.ArtId = art.ArtId, .ArtType = 1, .Code = art.Code,
                                         .Omschrijving = art.Omschrijving, .Eenheid = art.Eenheid,
                                         .Kostprijs = art.Aankoopprijs},
                                     .Minimum = 1,
                                     .Maximum = 1
                })
            _melding.Text = VtF($"{art.Code} toegevoegd: vul minimum en maximum in en bewaar.")
        End If
        ToonRijen()
        _stappen.LegStraks()
        ' Clearing the text fires TextChanged, which ZoekArtikelAsync ignores because the text is
        ' shorter than two characters.
        _zoek.Text = ""
    End Sub

#End Region

    Private Async Function BewaarAsync() As Task
        Dim wagen = TryCast(_wagens.SelectedItem, Bestelwagen)
        If wagen Is Nothing Then Return
        _grid.CommitEdit()
        Try
            For Each r In _rijen
                r.Wagen.Minimum = r.Minimum
                ' A maximum below the minimum is saved as the minimum, so min 5 with max 3 stores
                ' 5 and 5. All rows of the van are sent, changed or not.
                r.Wagen.Maximum = Math.Max(r.Minimum, r.Maximum)
            Next
            Await _diensten.VoorraadProject.BewaarMinMaxAsync(wagen.LocatieId, _rijen.Select(Function(x) x.Wagen))
            _voortgang.Klaar("Minimum en maximum bewaard.", "")
            ' Reloading refreshes the badges in the van list and the rows of this van, and the
            ' progress message stays visible.
            Await LaadAsync()
        Catch ex As Exception
            _voortgang.Fout("Bewaren lukte niet.", ex.Message)
        End Try
    End Function

    Private Async Function AanvullenAsync() As Task
        Dim wagen = TryCast(_wagens.SelectedItem, Bestelwagen)
        Dim van = TryCast(_van.SelectedItem, Locatie)
        If wagen Is Nothing OrElse van Is Nothing Then Return
        _grid.CommitEdit()
        ' Only rows with a positive top-up are moved, each with the quantity from its Aanvullen
        ' column.
        Dim rijen = _rijen.Where(Function(r) r.Aanvullen > 0).ToList
        If rijen.Count = 0 Then
            _melding.Text = "Er is niets aan te vullen (kolom Aanvullen)."
            Return
        End If
        ' Rows asking for more than the warehouse shows are counted for the warning, for example a
        ' top-up of 10 with 6 in stock. The move is still allowed.
        Dim tekort = rijen.Where(Function(r) r.Aanvullen > r.InMagazijn).Count
        ' The answer is the index of the chosen button, and only 1 (the 'Aanvullen' button)
        ' continues.
        If (Await Dialoog.VraagAsync(Me, VtF($"{wagen.Naam} aanvullen?"), VtF($"{rijen.Count} artikel(s) van {van.Naam} naar {wagen.Naam} verplaatsen.") & If(tekort > 0, VtF($" Bij {tekort} artikel(s) ligt er in het magazijn minder dan gevraagd (het magazijn wordt dan negatief)."), ""), {"Annuleren", Vt("Aanvullen", "knop")})) <> 1 Then Return
        Try
            Dim boodschap = Await _diensten.VoorraadProject.AanvullenAsync(wagen.LocatieId, van.Id,
                rijen.Select(Function(r) (r.Wagen.ArtId, r.Wagen.ArtType, r.Aanvullen, r.Wagen.Kostprijs)))
            ' A non-empty text from the service means nothing was moved. The text is shown, and
            ' the rows are not reloaded.
            If boodschap <> "" Then
                _voortgang.Fout("Niet aangevuld.", boodschap)
            Else
                _voortgang.Klaar(VtF($"{wagen.Naam} aangevuld: {rijen.Count} artikel(s) uit {van.Naam}."), "")
                Await LaadAsync()
            End If
        Catch ex As Exception
            _voortgang.Fout("Aanvullen lukte niet.", ex.Message)
        End Try
    End Function

End Class
