' Builds the row menus, picks which rows those menus act on, lays out the calculation panel
' controls and keeps an undo/redo history for the offer view. The menu items run the class's
' actions and are enabled or disabled by the permission flags _magToevoegen, _magWeg and
' _magVerplaatsen. Undo works on whole-state JSON snapshots. BeginStappen takes a baseline,
' LegStapVast pushes the previous snapshot when the state has changed, and Herstel rebuilds the
' rows, resources and changed-element set from a chosen snapshot. The shared fields _rijen, _grid
' and _offerte connect all of these parts.
Imports System.Collections.ObjectModel
Imports System.Text.Json
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Controls.Primitives
Imports Avalonia.Input
Imports Avalonia.Interactivity
Imports Avalonia.Layout
Imports Avalonia.Media
Imports PrivoNix.Offertes

Partial Public Class OfferteView
    Inherits UserControl
    Implements IHerkenbaar, ILaadbaar


    ''' <summary>
    ''' Keeps at most one analysis window open. A second call brings the open one to the front, and
    ''' users with GeenKost get a message instead of a window.
    ''' </summary>
    Private Sub OpenAnalyse()
        If _offerte Is Nothing Then Exit Sub
        If GeenKost Then
            _melding.Text = "Kostprijzen en marges zijn voor jou verborgen (instelling van je gebruiker in TALTENIX)."
            Exit Sub
        End If
        If _analyse IsNot Nothing Then
            _analyse.Activate()
            Exit Sub
        End If
        _analyse = New Analyse(Me)
        ' Clearing the field on close lets the next call create a fresh window rather than
        ' activate one that is already closed.
        AddHandler _analyse.Closed, Sub(s, e) _analyse = Nothing
        ' The owner is the worksheet window when there is one, otherwise the window that hosts
        ' this control. With neither, the analysis opens without an owner.
        Dim eigenaar = If(_werkblad, TryCast(TopLevel.GetTopLevel(Me), Window))
        If eigenaar IsNot Nothing Then _analyse.Show(eigenaar) Else _analyse.Show()
    End Sub


#Region "Naar een lijn springen"

    ''' <summary>Selecteert de rij, scrolt ernaar en activeert het venster.</summary>
    Private Sub GaNaarLijn(r As OfferteRij)
        ' Herstel replaces every row object, so a row reference taken before an undo is no longer
        ' in _rijen and is ignored here.
        If r Is Nothing OrElse Not _rijen.Contains(r) Then Exit Sub
        ' Clearing first makes the target the only selected row, even in a multi-selection.
        _grid.SelectedItems.Clear()
        _grid.SelectedItem = r
        _grid.ScrollIntoView(r, Nothing)
        If _werkblad IsNot Nothing Then
            _werkblad.Activate()
        Else
            TryCast(TopLevel.GetTopLevel(Me), Window)?.Activate()
        End If
    End Sub

#End Region


#Region "De menu's"

    ''' Het menu met de bloklijst-acties en het hernummeren.
    Private Function BlokMenu() As MenuFlyout
        Dim menu As New MenuFlyout
        Dim bewaar = New MenuItem With {.Header = "Gekozen lijnen bewaren als bloklijst…"}
        AddHandler bewaar.Click, Async Sub(s, e) Await BewaarBloklijstAsync()
        Dim plak = New MenuItem With {.Header = "Bloklijst invoegen…", .IsEnabled = _magToevoegen}
        AddHandler plak.Click, Async Sub(s, e) Await BloklijstInvoegenAsync()
        Dim hernummerItem = New MenuItem With {.Header = "Hernummeren (1 · 1.1 · 1.1.1)", .IsEnabled = _magToevoegen}
        ' Renumbers every line in list order, then marks the offer as changed and redraws so the
        ' new numbers appear.
        AddHandler hernummerItem.Click, Sub(s, e)
                                    _hernummeren = True
                                    Hernummer()
                                    _gewijzigd = True
                                    Herteken()
                                End Sub
        menu.Items.Add(bewaar)
        menu.Items.Add(plak)
        menu.Items.Add(New Separator)
        menu.Items.Add(hernummerItem)
        Return menu
    End Function

    ''' <summary>Het rechtsklik-menu op de rijen.</summary>
    Private Function RechtsklikMenu() As ContextMenu
        Dim menu As New ContextMenu
        ' Local factory for menu items. An empty gesture string shows no shortcut. Actions are
        ' Func(Of Task), so synchronous steps such as Verplaats return a completed task.
        Dim item = Function(tekst As String, toets As String, aan As Boolean,
                            actie As Func(Of Task)) As MenuItem
                       Dim m As New MenuItem With {.Header = tekst,
                                                   .InputGesture = If(toets = "", Nothing, KeyGesture.Parse(toets)),
                                                   .IsEnabled = aan}
                       AddHandler m.Click, Async Sub(s, e) Await actie()
                       Return m
                   End Function
        menu.Items.Add(item("Knippen", "Ctrl+X", _magWeg, AddressOf KnipAsync))
        ' Copying is always enabled because it does not change the offer.
        menu.Items.Add(item("Kopiëren", "Ctrl+C", True, AddressOf KopieerAsync))
        menu.Items.Add(item("Plakken", "Ctrl+V", _magToevoegen, AddressOf PlakAsync))
        menu.Items.Add(item("Dupliceren (meteen eronder)", "Ctrl+D", _magToevoegen, AddressOf DupliceerAsync))
        menu.Items.Add(item("Verwijderen", "Delete", _magWeg, AddressOf VerwijderAsync))
        menu.Items.Add(New Separator)
        menu.Items.Add(item("Omhoog", "Alt+Up", _magVerplaatsen, Function()
                                                                   Verplaats(-1)
                                                                   Return Task.CompletedTask
                                                               End Function))
        menu.Items.Add(item("Omlaag", "Alt+Down", _magVerplaatsen, Function()
                                                                     Verplaats(1)
                                                                     Return Task.CompletedTask
                                                                 End Function))
        ' Further actions are inserted between the move items and the block-list section.
        VoegRechtsklikActiesToe(menu)
        menu.Items.Add(New Separator)
        menu.Items.Add(item("Bewaren als bloklijst…", "", True, AddressOf BewaarBloklijstAsync))
        menu.Items.Add(item("Bloklijst invoegen…", "", _magToevoegen, AddressOf BloklijstInvoegenAsync))
        Return menu
    End Function

#End Region


#Region "Slim kiezen van de rijen voor het menu"


    ''' <summary>Geeft de rijen die in het menu gebruikt worden: de geselecteerde rijen, en bij
    ''' een koptitel (T of S) ook alle rijen daaronder tot aan een gelijke of hogere titel.</summary>
    Private Function GekozenBlok() As List(Of OfferteRij)
        ' Het gemarkeerde in rijnummers (de globale volgorde in _rijen)
        Dim indexen = _grid.SelectedItems.OfType(Of OfferteRij)().
                        Select(Function(r) _rijen.IndexOf(r)).Where(Function(i) i >= 0).ToHashSet
        ' Van elke titel ook alles eronder tot aan een gelijke of hogere titel
        For Each i In indexen.ToList()
            ' A T title takes every following row up to the next T. An S title stops at the next T
            ' or S. For example, with rows T,S,post,S,post,T, selecting the first S adds index 2
            ' and stops at 3, while selecting the T adds 1 through 4 and stops at 5.
            Dim k = _rijen(i).Lijn.Titel
            If k = "T" OrElse k = "S" Then
                ' The loop runs over a snapshot of the selected indexes, so rows added here are
                ' not expanded again. The HashSet drops overlaps when a title and its children are
                ' both selected.
                For j = i + 1 To _rijen.Count - 1
                    Dim n = _rijen(j).Lijn.Titel
                    If n = "T" OrElse (k = "S" AndAlso n = "S") Then Exit For
                    indexen.Add(j)
                Next
            End If
        Next
        ' De rijen in de volgorde van de lijst
        Return indexen.OrderBy(Function(i) i).Select(Function(i) _rijen(i)).ToList
    End Function

    ''' <summary>Geeft van de opgegeven lijnen de gekoppelde middelen.</summary>
    Private Function MiddelenVan(lijnen As IEnumerable(Of OfferteLijn)) As List(Of ElementMiddel)
        ' Only element lines carry resources. Because _middelen is a lookup, a CompositionId with
        ' no resources yields an empty sequence instead of failing.
        Return lijnen.Where(Function(l) l.IsElement).
                      SelectMany(Function(l) _middelen(l.CompositionId)).ToList
    End Function

#End Region


#Region "Nummering en de lijst met rijen"

    ''' Of de lijnen de nummering volgen.
    Private Function VolgtNummering() As Boolean
        ' Checks the lines in their current grid order.
        Return Offerteberekening.VolgtNummering(_rijen.Select(Function(r) r.Lijn).ToList)
    End Function

    ''' Hernummert.
    Private Sub Hernummer()
        ' Rewrites the numbers in place on the same line objects the rows hold.
        Offerteberekening.Hernummer(_rijen.Select(Function(r) r.Lijn).ToList)
    End Sub

#End Region


#Region "Panelen met netjes uitgelijnde kolommen"

    ''' Maakt de rij met tekst-knop voor het tabblad Tekst en calculatie-knop voor de calculatie.
    Private Function TekstEnCalculatieKnoppen(bewerk As Boolean) As Control
        ' The calculation button is only shown when costs are visible. Both handlers receive
        ' bewerk.
        Dim p As New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 8}
        _tekstKnop = New Button
        _tekstKnop.Classes.Add("Secondary")
        ToolTip.SetTip(_tekstKnop, "De tekst boven en onder de offerte op de afdruk (tabblad Tekst in TALTENIX).")
        AddHandler _tekstKnop.Click, Async Sub(s, e) Await TekstenAsync(bewerk)
        ' Must run after _tekstKnop is assigned, otherwise it exits without setting a caption.
        ToonTekstKnop()
        Dim calculatieKnop As New Button With {.Content = "Calculatie…"}
        calculatieKnop.Classes.Add("Secondary")
        ToolTip.SetTip(calculatieKnop, "Standaard voor nieuwe posten en de calculatie toepassen op de posten (tabblad Calculatie in TALTENIX).")
        AddHandler calculatieKnop.Click, Async Sub(s, e) Await CalculatieAsync(bewerk)
        p.Children.Add(_tekstKnop)
        If Not GeenKost Then p.Children.Add(calculatieKnop)
        Return p
    End Function

    Private Sub ToonTekstKnop()
        If _tekstKnop Is Nothing OrElse _offerte Is Nothing Then Exit Sub
        ' Counts the begin and end texts that are not blank. With both filled in, the caption ends
        ' in " (2)".
        Dim n = {_offerte.BeginTekst, _offerte.EindTekst}.Count(Function(tb) If(tb, "").Trim <> "")
        _tekstKnop.Content = Vt("Begin- en eindtekst…") & If(n = 0, "", $" ({n})")
    End Sub

    ''' <summary>Leest een calculatie-getal uit het dictionary (0 als niet ingevuld).</summary>
    Private Function CalcGetal(kolom As String) As Double
        Dim v As Object = Nothing
        ' Stored values are read with the invariant culture. A missing key or a Nothing value
        ' gives 0.
        If _offerte.Calculatie.TryGetValue(kolom, v) AndAlso v IsNot Nothing Then
            Return Convert.ToDouble(v, Globalization.CultureInfo.InvariantCulture)
        End If
        Return 0
    End Function

    ''' Leest een calculatie-tekst uit het dictionary (leeg als niet ingevuld).
    Private Function CalcTekst(kolom As String) As String
        Dim v As Object = Nothing
        If _offerte.Calculatie.TryGetValue(kolom, v) AndAlso v IsNot Nothing Then
            Return Convert.ToString(v, Globalization.CultureInfo.InvariantCulture)
        End If
        Return ""
    End Function

    ''' Zet een calculatie-waarde in het dictionary en markeert de calculatie als gewijzigd.
    Private Sub CalcZet(kolom As String, waarde As Object)
        ' The flag records that the calculation settings differ from what was loaded.
        _offerte.Calculatie(kolom) = waarde
        _offerte.CalculatieGewijzigd = True
    End Sub

    ''' <summary>
    ''' Shows at most four decimals in the user's culture. For example, 0.123456 shows as 0.1235 and
    ''' 12.5 as 12.5 (with the culture's own separator).
    ''' </summary>
    Private Shared Function GetalVak(waarde As Double, Optional breedte As Double = 110) As TextBox
        Return New TextBox With {.Text = waarde.ToString("0.####", Globalization.CultureInfo.CurrentCulture),
                                 .Width = breedte, .TextAlignment = TextAlignment.Right,
                                 .HorizontalAlignment = HorizontalAlignment.Left}
    End Function

    Private Shared Function LeesVak(vak As TextBox) As Double
        Dim g As Double
        ' A null text is read as "0".
        OfferteRij.LeesGetal(If(vak.Text, "0"), g)
        Return g
    End Function

    ''' <summary>De (ingevulde) posten waar de calculatie toegepast wordt:
    ''' de geselecteerde bij “alleen op de geselecteerde posten”, anders alle.</summary>
    Private Function CalcPosten(enkelGekozen As Boolean) As List(Of OfferteRij)
        ' Only posts that the row allows editing and whose line is not locked are included. With
        ' enkelGekozen, GekozenBlok is used, so selecting a title covers the posts beneath it.
        Return If(enkelGekozen, GekozenBlok(), _rijen.ToList) _
                         .Where(Function(rw) rw.Lijn.IsPost AndAlso rw.MagBewerken AndAlso Not rw.Lijn.Vergrendeld).ToList
    End Function

    ''' <summary>Een rij in de calculatie: label links met een vaste breedte, controls er naast,
    ''' zodat ze netjes op één lijn staan.</summary>
    Private Shared Function CalcRij(label As String, ParamArray c As Control()) As Control
        Dim p As New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 8}
        Dim t = Kaart.CreateTextBlock(label)
        ' The fixed label width lines up the controls of successive rows in one column.
        t.Width = 220
        t.VerticalAlignment = VerticalAlignment.Center
        p.Children.Add(t)
        For Each x In c : p.Children.Add(x) : Next
        Return p
    End Function

    ''' <summary>Maakt een ondiepe kopie van een middel.</summary>
    Private Shared Function KloonMiddel(m As ElementMiddel) As ElementMiddel
        ' Calls the protected Object.MemberwiseClone through reflection. Reference-type fields
        ' stay shared with the original.
        Return CType(GetType(ElementMiddel).GetMethod("MemberwiseClone",
            System.Reflection.BindingFlags.Instance Or
            System.Reflection.BindingFlags.NonPublic).Invoke(m, Nothing), ElementMiddel)
    End Function

    ''' Werkt de tekst met de verkooptarief-instellingen bij.
    Private Sub KopTekstBijwerken()
        If _prijzenTekst Is Nothing Then Exit Sub
        Dim o = _offerte
        ' The customer's pricing wins first, then a fixed sales price, and otherwise cost ×
        ' factors. The locked-price note is appended in any of these cases.
        _prijzenTekst.Text = Vt("Nieuwe posten: ") &
            If(o.PrijstypeKlant, Vt("prijsbepaling van de klant"),
            If(o.VerkoopprijsToepassen, VtF($"verkoopprijs {o.StandaardVerkoopprijs}"), Vt("kostprijs × factoren"))) &
            If(o.PrijsBlokkeren, Vt(", prijs van elementen vergrendeld"), "")
    End Sub

#End Region


#Region "Ongedaan maken"

    Private Function Toestandstekst() As String
        ' The changed elements are sorted so the same set always gives the same JSON. LegStapVast
        ' relies on plain string comparison to detect a real change.
        Dim t = New Toestand With {
            .Lijnen = _rijen.Select(Function(x) x.Lijn).ToList,
            .Middelen = _offerte.Middelen,
            .GewijzigdeElementen = _offerte.GewijzigdeElementen.OrderBy(Function(i) i).ToList
        }
        Return JsonSerializer.Serialize(t)
    End Function

    Private Sub BeginStappen()
        ' Starts a fresh history. Until this sets _huidigeStand, LegStapVast records nothing.
        _ongedaan.Clear()
        _opnieuw.Clear()
        _huidigeStand = Toestandstekst()
        WerkStapknoppenBij()
    End Sub

    Private Sub LegStapVast()
        ' _herstellen blocks recording while Herstel is rebuilding rows, because those changes
        ' would otherwise be logged as new steps.
        If _herstellen OrElse _huidigeStand Is Nothing OrElse _offerte Is Nothing Then Exit Sub
        Dim nieuw = Toestandstekst()
        ' An edit that leaves the snapshot identical adds no step.
        If nieuw = _huidigeStand Then Exit Sub
        _ongedaan.Add(_huidigeStand)
        ' Once there are more than MaxStappen steps, the oldest is dropped.
        If _ongedaan.Count > MaxStappen Then _ongedaan.RemoveAt(0)
        ' A new edit makes the redo steps unreachable, so they are discarded.
        _opnieuw.Clear()
        _huidigeStand = nieuw
        WerkStapknoppenBij()
    End Sub

    Private ReadOnly Property KanStappen As Boolean
        Get
            ' Stepping is only possible once the view is built and the grid is editable.
            Return _gebouwd AndAlso Not _grid.IsReadOnly
        End Get
    End Property

    Private Sub OngedaanMaken()
        Herstel(_ongedaan, _opnieuw, "Ongedaan gemaakt")
    End Sub

    Private Sub Opnieuw()
        Herstel(_opnieuw, _ongedaan, "Opnieuw gedaan")
    End Sub

    ''' <summary>
    ''' Shared by undo and redo. It pops the newest snapshot from van, pushes the current state onto
    ''' naar, and rebuilds the offer from the popped snapshot.
    ''' </summary>
    Private Sub Herstel(van As List(Of String), naar As List(Of String), wat As String)
        If Not KanStappen OrElse van.Count = 0 OrElse _huidigeStand Is Nothing Then Exit Sub
        Dim stap = van(van.Count - 1)
        van.RemoveAt(van.Count - 1)
        naar.Add(_huidigeStand)
        Dim t = JsonSerializer.Deserialize(Of Toestand)(stap)
        ' The old selected index is restored afterwards, clamped to the new list. For example,
        ' index 7 with 5 rows becomes 4, and -1 becomes 0.
        Dim i = _grid.SelectedIndex
        _herstellen = True
        Try
            _offerte.Middelen.Clear()
            _offerte.Middelen.AddRange(If(t.Middelen, New List(Of ElementMiddel)))
            _offerte.GewijzigdeElementen.Clear()
            For Each g In If(t.GewijzigdeElementen, New List(Of Integer))
                _offerte.GewijzigdeElementen.Add(g)
            Next
            ' The lookup is derived from Middelen, so it must be rebuilt after the list is
            ' replaced.
            _middelen = _offerte.Middelen.ToLookup(Function(m) m.CompositionId)
            _rijen.Clear()
            For Each li In If(t.Lijnen, New List(Of OfferteLijn))
                ' Rebuilt rows are editable and reconnected to RijGewijzigd so later edits are
                ' tracked again.
                Dim rw As New OfferteRij(li) With {.MagBewerken = True}
                AddHandler rw.Gewijzigd, AddressOf RijGewijzigd
                _rijen.Add(rw)
            Next
            OnthoudStand()
            _gewijzigd = True
            Herteken()
        Finally
            ' The flag is reset even when the rebuild throws, so recording does not stay switched
            ' off.
            _herstellen = False
        End Try
        ' From here on, the restored snapshot is the reference that the next LegStapVast compares
        ' against.
        _huidigeStand = stap
        If _rijen.Count > 0 Then
            _grid.SelectedIndex = Math.Max(0, Math.Min(i, _rijen.Count - 1))
            _grid.ScrollIntoView(_grid.SelectedItem, Nothing)
        End If
        ' Reports how many undo and redo steps remain, and that the result is not yet saved.
        _melding.Text = VtF($"{Vt(wat)}. Nog {_ongedaan.Count} stap{VerkoopTaal.PluralSuffix(_ongedaan.Count, "pen")} terug, {_opnieuw.Count} vooruit. Niet bewaard.")
        WerkStapknoppenBij()
    End Sub

    Private Sub WerkStapknoppenBij()
        If _knopOngedaan IsNot Nothing Then
            _knopOngedaan.IsEnabled = KanStappen AndAlso _ongedaan.Count > 0
            ToolTip.SetTip(_knopOngedaan,
                VtF($"Ongedaan maken (Ctrl+Z){If(_ongedaan.Count > 0, VtF($": nog {_ongedaan.Count} stap{VerkoopTaal.PluralSuffix(_ongedaan.Count, "pen")}"), "")}. Tot je bewaart."))
        End If
        If _knopOpnieuw IsNot Nothing Then
            _knopOpnieuw.IsEnabled = KanStappen AndAlso _opnieuw.Count > 0
        End If
        ' Keeps the worksheet window's step buttons in line with this view.
        _werkblad?.WerkStapknoppenBij()
    End Sub

#End Region


End Class
