Imports System.Globalization
Imports System.Text.Json
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Input
Imports Avalonia.Interactivity
Imports Avalonia.Layout
Imports Avalonia.Media
Imports Avalonia.Threading
Imports PrivoNix.Aankoop
Imports PrivoNix.Eigen
Imports PrivoNix.Relaties

''' <summary>Het scherm voor één rij van een eigen tabel.</summary>
Public Class EigenRijView : Inherits UserControl

  Private Shared ReadOnly Nl As CultureInfo = CultureInfo.GetCultureInfo("nl-BE")

  Private ReadOnly _diensten As Diensten
  Private ReadOnly _tabel As EigenTabel
  Private ReadOnly _rij As EigenRij
  Private ReadOnly _terugNaar As Control
  Private ReadOnly _invoer As New List(Of EigenVeldInvoer)
  Private ReadOnly _melding As TextBlock = Kaart.CreateTextBlock("", "Muted")
  Private ReadOnly _magWijzigen As Boolean
  Private _relatieId As Integer?
  Private _projectId As String = ""
  Private ReadOnly _koppelVak As ZoekVak
  Private ReadOnly _knopVak As New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 8}
  ' De rij zoals ze geladen of laatst bewaard is — om wijzigingen te
  ' herkennen.
  Private _origineel As EigenRij
  ' Ongedaan maken en opnieuw doen: de stand is de koppeling en de waarden
  ' van de invoer.
  Private ReadOnly _stappen As Stappen
  ' De namen achter de gekozen koppeling, per stand — alleen om bij een
  ' ongedaan maken die naam op te zoeken, want de namen komen niet in de rij
  ' zelf.
  Private ReadOnly _koppelNamen As New Dictionary(Of String, String)

  Public Sub New(diensten As Diensten, tabel As EigenTabel, rij As EigenRij,
                 Optional relatieId As Integer? = Nothing, Optional projectId As String = "")
    MyBase.New()
    _diensten = diensten
    _tabel = tabel
    _terugNaar = diensten.NeemTerug()
    ' Zonder rij begint een nieuwe, met de meegegeven koppeling.
    _rij = If(rij, New EigenRij With {.TabelId = tabel.Id,
                                      .RelatieId = relatieId, .ProjectId = If(projectId, "")})
    ' Een bestaande rij: een kopie om wijzigingen te herkennen.
    _origineel = If(_rij.Id = 0, Nothing, Kopie(_rij))
    _relatieId = _rij.RelatieId
    _projectId = If(_rij.ProjectId, "")
    _magWijzigen = EigenTabelTekst.MagWijzigen(diensten, tabel)

    _stappen = New Stappen(AddressOf InvoerStand, AddressOf ZetInvoerStand) _
      With {.Mag = Function() _magWijzigen,
            .NaHerstel = Sub(t) _melding.Text = t}

    _melding.TextWrapping = TextWrapping.Wrap
    Dim terugButton As New Button() With {.Content = If(_terugNaar Is Nothing,
                                                        "← " & tabel.Naam, Lijstschermen.TerugTekst(_terugNaar)),
                                          .VerticalAlignment = VerticalAlignment.Top,
                                          .Margin = New Thickness(0, 0, 12, 0)}
    terugButton.Classes.Add("Terug")
    AddHandler terugButton.Click, Sub(s, e) Terug()

    Dim titelcel As New StackPanel With {.Spacing = 4}
    titelcel.Children.Add(Kaart.CreateTextBlock(If(_rij.Id = 0, Vt("Nieuwe ") & tabel.Enkelvoud.ToLower(Nl), tabel.Enkelvoud), "PageTitle"))
    Dim ondertitel = If(_rij.Id = 0, tabel.Naam,
      VtF($"{tabel.Naam} · aangemaakt {Datum(_rij.Aangemaakt)}{Door(_rij.AangemaaktDoor)} · gewijzigd {Datum(_rij.Gewijzigd)}{Door(_rij.GewijzigdDoor)}"))
    titelcel.Children.Add(Kaart.CreateTextBlock(ondertitel, "PageSubtitle"))

    Dim bewaarButton As New Button() With {.Content = "Bewaren (Ctrl+S)", .IsVisible = _magWijzigen,
                                           .VerticalAlignment = VerticalAlignment.Top}
    bewaarButton.Classes.Add("Primary")
    AddHandler bewaarButton.Click, Async Sub(s, e) Await BewaarAsync()

    ' A new row has nothing to delete, so the button stays hidden.
    Dim verwijderButton As New Button() With {.Content = "Verwijderen…", .IsVisible = _magWijzigen AndAlso _rij.Id <> 0,
                                              .VerticalAlignment = VerticalAlignment.Top}
    verwijderButton.Classes.Add("Secondary")
    AddHandler verwijderButton.Click, Async Sub(s, e) Await VerwijderAsync()

    ' De eigen knoppen van deze tabel — naast het ingebouwde bewaren en
    ' verwijderen.
    Dim knoppen As New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 8}
    knoppen.Children.Add(_knopVak)
    knoppen.Children.Add(verwijderButton)
    ' The undo and redo buttons only appear when editing is allowed. Stappen.Mag blocks the steps
    ' as well.
    If _magWijzigen Then
      Dim stapknoppen = _stappen.Knoppen()
      stapknoppen.VerticalAlignment = VerticalAlignment.Top
      knoppen.Children.Add(stapknoppen)
    End If
    knoppen.Children.Add(bewaarButton)
    ' Only an existing row gets the table's own buttons. They are filled into _knopVak after the
    ' constructor returns.
    If _rij.Id <> 0 Then
      Dispatcher.UIThread.Post(Async Sub() Await EigenKnopUitvoeren.KnoppenbalkAsync(
        _knopVak, Me, _diensten, _tabel, AddressOf RijVoorKnopAsync, AddressOf HerlaadAsync, False))
    End If

    Dim kop As New Grid With {.ColumnDefinitions = New ColumnDefinitions("Auto,*,Auto"),
                              .Margin = New Thickness(0, 0, 0, 14)}
    kop.Children.Add(terugButton)
    Grid.SetColumn(titelcel, 1) : kop.Children.Add(titelcel)
    Grid.SetColumn(knoppen, 2) : kop.Children.Add(knoppen)

    ' Het formulier: labels links, vakken rechts.
    Dim veldenRaster As New Grid With {.ColumnDefinitions = New ColumnDefinitions("200,*")}
    Dim volgendeRij As Integer = 0
    Dim voegRijToe As Action(Of String, Control, Boolean) =
      Sub(label, vak, verplicht)
        veldenRaster.RowDefinitions.Add(New RowDefinition(GridLength.Auto))
        Dim labelBlok = Kaart.CreateTextBlock(label & If(verplicht, " *", ""), "FieldLabel")
        labelBlok.VerticalAlignment = VerticalAlignment.Center
        labelBlok.Margin = New Thickness(0, 6, 12, 6)
        Grid.SetRow(labelBlok, volgendeRij) : veldenRaster.Children.Add(labelBlok)
        vak.Margin = New Thickness(0, 6, 0, 6)
        Grid.SetRow(vak, volgendeRij) : Grid.SetColumn(vak, 1) : veldenRaster.Children.Add(vak)
        volgendeRij += 1
      End Sub

    ' De koppeling: een klant of leverancier bij een relatietabel, een
    ' project bij een projecttabel.
    If _tabel.Koppeling = "relatie" Then
      _koppelVak = New ZoekVak With {
        .Watermark = "Zoek een klant of leverancier", .IsEnabled = _magWijzigen,
        .Tekst = _rij.RelatieNaam,
        .Snel = Async Function(t, annuleer) As Task(Of IList)
                  Return Await _diensten.Relaties.ZoekAsync(t, RelatieFilter.Alles, False, 30, annuleer)
                End Function,
        .Weergave = Function(o) Kaart.CreateTextBlock(DirectCast(o, RelatieKort).Naam &
                      If(DirectCast(o, RelatieKort).Gemeente <> "", "  ·  " & DirectCast(o, RelatieKort).Gemeente, ""), "Body")}
      AddHandler _koppelVak.Gekozen, Sub(o)
                                       _relatieId = DirectCast(o, RelatieKort).Id
                                       _koppelVak.Tekst = DirectCast(o, RelatieKort).Naam
                                       ' The name is stored under the new key so an undo or redo
                                       ' back to this choice can show it again.
                                       _koppelNamen(KoppelId()) = _koppelVak.Tekst
                                       _stappen.LegStraks()
                                     End Sub
      voegRijToe("Klant of leverancier", EigenVeldInvoer.MetWissen(_koppelVak,
        Sub()
          _relatieId = Nothing
          _koppelVak.Leeg()
          _stappen.LegStraks()
        End Sub, _magWijzigen), True)
      ' Kent de rij alleen de sleutel, dan zoekt hij de naam er zelf bij.
      If _rij.RelatieNaam = "" AndAlso _relatieId.HasValue Then
        Dispatcher.UIThread.Post(Async Sub() Await ZetRelatieNaamAsync())
      End If
    ElseIf _tabel.Koppeling = "project" Then
      _koppelVak = New ZoekVak With {
        .Watermark = "Zoek een project", .IsEnabled = _magWijzigen,
        .Tekst = If(_rij.ProjectNaam <> "", _rij.ProjectNaam, _projectId),
        .Snel = Async Function(t, annuleer) As Task(Of IList)
                  Return Await _diensten.Bestelbonnen.ZoekProjectenAsync(t, 30, annuleer)
                End Function,
        .Weergave = Function(o) Kaart.CreateTextBlock(DirectCast(o, BestelProject).Id & "  " & DirectCast(o, BestelProject).Omschrijving, "Body")}
      AddHandler _koppelVak.Gekozen, Sub(o)
                                       _projectId = DirectCast(o, BestelProject).Id
                                       _koppelVak.Tekst = DirectCast(o, BestelProject).Id & " " & DirectCast(o, BestelProject).Omschrijving
                                       _koppelNamen(KoppelId()) = _koppelVak.Tekst
                                       _stappen.LegStraks()
                                     End Sub
      voegRijToe("Project", EigenVeldInvoer.MetWissen(_koppelVak,
        Sub()
          _projectId = ""
          _koppelVak.Leeg()
          _stappen.LegStraks()
        End Sub, _magWijzigen), True)
    End If
    ' The starting name is recorded under the starting key, so undoing back to the loaded state
    ' restores it.
    If _koppelVak IsNot Nothing Then _koppelNamen(KoppelId()) = _koppelVak.Tekst
    ' Een rij zonder koppeling doet ook een stap — leeg is haar stand.
    _koppelNamen("") = ""

    ' De eigen velden, in de volgorde van de tabel.
    For Each veld In _tabel.Velden
      Dim vi As New EigenVeldInvoer(_diensten, veld, _rij, _magWijzigen)
      _invoer.Add(vi)
      voegRijToe(veld.Label, vi.Vak, veld.Verplicht)
      ' Een keuze uit een zoekvak sluit een stap af; de andere vakken volgt
      ' Stappen zelf.
      If TypeOf vi.Invoer Is ZoekVak Then
        ' A search box reports only a finished choice, not each keystroke, as a step.
        vi.NaKeuze = AddressOf _stappen.LegStraks
      Else
        _stappen.Volg(vi.Invoer)
      End If
    Next

    Dim kaartRand As New Border With {.MaxWidth = 900, .HorizontalAlignment = HorizontalAlignment.Left,
                                      .Child = veldenRaster}
    kaartRand.Classes.Add("Card")
    Dim inhoud As New StackPanel With {.Spacing = 10}
    inhoud.Children.Add(kaartRand)
    inhoud.Children.Add(_melding)

    Dim raster As New Grid With {.RowDefinitions = New RowDefinitions("Auto,*")}
    raster.Children.Add(kop)
    Dim schuif As New ScrollViewer With {.Content = inhoud}
    Grid.SetRow(schuif, 1) : raster.Children.Add(schuif)
    Content = raster

    AddHandler KeyDown, Async Sub(s, e)
                          ' HasFlag also accepts Ctrl with other modifiers held. Without edit
                          ' rights the key is left unhandled.
                          If e.Key = Key.S AndAlso e.KeyModifiers.HasFlag(KeyModifiers.Control) AndAlso _magWijzigen Then
                            ' The key is marked handled before the save, so no other handler acts
                            ' on it.
                            e.Handled = True
                            Await BewaarAsync()
                          End If
                        End Sub
    _stappen.KoppelToetsen(Me)
    ' Pas hier beginnen de stappen tellen: het tekenen en het zetten van de
    ' stand hierboven was het leggen van het scherm, nog niet het eerste doen.
    Dim begonnen As Boolean = False
    AddHandler AttachedToVisualTree, Sub(s, e)
                                       ' The view can be attached more than once. Only the first
                                       ' attach starts the steps.
                                       If begonnen Then Return
                                       begonnen = True
                                       ' Background priority lets the higher-priority work queued
                                       ' during construction run before the first state is taken.
                                       Dispatcher.UIThread.Post(
                                         Sub() _stappen.Begin(), DispatcherPriority.Background)
                                     End Sub
  End Sub

  ' De id van de gekozen koppeling in de huidige stand — om bij een ongedaan
  ' maken de naam achter weer zichtbaar te maken.
  Private Function KoppelId() As String
    ' Invariant culture keeps the key the same in the JSON state, in _koppelNamen and in the parse
    ' in ZetInvoerStand.
    If _tabel.Koppeling = "relatie" Then Return If(_relatieId.HasValue, _relatieId.Value.ToString(CultureInfo.InvariantCulture), "")
    If _tabel.Koppeling = "project" Then Return If(_projectId, "")
    Return ""
  End Function

  ' De stand van de rij: de koppeling en de waarden van de invoervakken.
  Private Function InvoerStand() As String
    ' This layout must stay in step with ZetInvoerStand: the link key first, then one entry per
    ' field in the order of _invoer.
    Dim stand As New List(Of String) From {KoppelId()}
    stand.AddRange(_invoer.Select(Function(i) i.Stand()))
    Return JsonSerializer.Serialize(stand)
  End Function

  ' Een stand terugzetten: de koppeling, haar naam en de waarden van de
  ' invoer.
  Private Sub ZetInvoerStand(tekst As String)
    ' An empty text means there is no state to apply, and nothing changes. A state without its
    ' link entry is ignored too.
    Dim stand = If(tekst = "", Nothing, JsonSerializer.Deserialize(Of List(Of String))(tekst))
    If stand Is Nothing OrElse stand.Count = 0 Then Return
    Dim koppel = stand(0)
    If _tabel.Koppeling = "relatie" Then
      Dim rid As Integer
      ' An empty or unparseable key becomes no relation.
      _relatieId = If(Integer.TryParse(koppel, NumberStyles.Integer, CultureInfo.InvariantCulture, rid),
                      CType(rid, Integer?), CType(Nothing, Integer?))
    ElseIf _tabel.Koppeling = "project" Then
      _projectId = koppel
    End If
    If _koppelVak IsNot Nothing Then
      Dim naam As String = Nothing
      ' If no name was recorded for this key, the box shows the raw key. The "" entry makes an
      ' empty link restore an empty box.
      _koppelVak.Tekst = If(_koppelNamen.TryGetValue(koppel, naam), naam, koppel)
    End If
    ' Index 0 of a state is the link, so field i is at i + 1. Only the overlap is restored: with 3
    ' fields and a state of 5 entries, i runs 0 to 2, and the extra entries are ignored.
    For i = 0 To Math.Min(_invoer.Count, stand.Count - 1) - 1
      _invoer(i).ZetStand(stand(i + 1))
    Next
  End Sub

  Private Shared Function Datum(d As Date?) As String
    Return If(d Is Nothing, "—", d.Value.ToString("dd/MM/yyyy HH:mm", Nl))
  End Function

  Private Shared Function Door(wie As String) As String
    Return If(String.IsNullOrEmpty(wie), "", Vt(" door ") & wie)
  End Function

  Private Sub Terug()
    ' Without a screen to return to, the table's list opens.
    _diensten.Ga(If(_terugNaar, New EigenTabelView(_diensten, _tabel, Nothing, Nothing, Nothing, Nothing)))
  End Sub

  ' De gekozen relatie: is het vak leeggemaakt, dan geen.
  Private Function GekozenRelatie() As Integer?
    ' A blank box counts as no relation even while _relatieId still holds the last choice.
    ' Clearing the text by hand therefore also unlinks.
    If _koppelVak Is Nothing OrElse _tabel.Koppeling <> "relatie" _
       OrElse Not String.IsNullOrWhiteSpace(_koppelVak.Tekst) Then Return _relatieId
    Return Nothing
  End Function

  ' Het gekozen project: is het vak leeggemaakt, dan geen.
  Private Function GekozenProject() As String
    If _koppelVak Is Nothing OrElse _tabel.Koppeling <> "project" _
       OrElse Not String.IsNullOrWhiteSpace(_koppelVak.Tekst) Then Return _projectId
    Return ""
  End Function

  ' Een kopie — zodat een mislukte bewaring de vergelijking niet vertroebelt.
  Private Shared Function Kopie(r As EigenRij) As EigenRij
    Return New EigenRij With {.Id = r.Id, .TabelId = r.TabelId, .RelatieId = r.RelatieId,
                              .ProjectId = If(r.ProjectId, ""),
                              .Waarden = New Dictionary(Of String, String)(r.Waarden, StringComparer.OrdinalIgnoreCase),
                              .RelatieNaam = r.RelatieNaam, .ProjectNaam = r.ProjectNaam,
                              .Namen = New Dictionary(Of String, String)(r.Namen, StringComparer.OrdinalIgnoreCase)}
  End Function

  ' Wijkt de invoer af van wat uit de tabel kwam? Een nieuwe rij geldt altijd
  ' als gewijzigd.
  Private Function IsGewijzigd() As Boolean
    If _origineel Is Nothing Then Return True
    ' GetValueOrDefault makes no relation and 0 compare equal.
    If _tabel.Koppeling = "relatie" AndAlso GekozenRelatie().GetValueOrDefault() <> _origineel.RelatieId.GetValueOrDefault() Then Return True
    ' Nothing and "" are the same project, and project ids compare case-insensitively.
    If _tabel.Koppeling = "project" AndAlso Not String.Equals(If(GekozenProject(), ""), If(_origineel.ProjectId, ""), StringComparison.OrdinalIgnoreCase) Then Return True
    For Each i In _invoer
      Dim huidigeTekst = i.Lees()
      Dim huidige = EigenRegels.Normaliseer(i.Veld.Soort, huidigeTekst)
      ' If Normaliseer gives Nothing, the raw text is compared instead.
      If huidige Is Nothing Then huidige = huidigeTekst
      Dim oud = _origineel.Waarde(i.Veld.Sleutel)
      ' Geen waarde en "neen" zijn dezelfde stand — zoals bij het bewaren zelf.
      If i.Veld.Soort = "janee" Then
        ' For example, an original "" and a current "0" both become "0", so they do not count as a
        ' change.
        If huidige = "" Then huidige = "0"
        If oud = "" Then oud = "0"
      End If
      If Not String.Equals(huidige, oud, StringComparison.OrdinalIgnoreCase) Then Return True
    Next
    Return False
  End Function

  Private Async Function BewaarAsync(Optional terugGaan As Boolean = True) As Task(Of Boolean)
    ' _rij takes the edits before saving. If the save fails, _rij keeps them while _origineel
    ' still holds the separate copy.
    _rij.RelatieId = GekozenRelatie()
    _rij.ProjectId = GekozenProject()
    For Each i In _invoer
      _rij.Waarden(i.Veld.Sleutel) = i.Lees()
    Next
    Try
      Dim id = Await _diensten.EigenTabellen.BewaarRijAsync(_rij)
      Dim bewaard = Await _diensten.EigenTabellen.RijAsync(id)
      ' This receives the previous _origineel, so it must run before _origineel is replaced below.
      Await EigenKnopUitvoeren.NaBewarenAsync(Me, _diensten, _tabel, _origineel, bewaard)
      ' If the saved row cannot be read back, _origineel becomes Nothing and every later check
      ' reports a change.
      _origineel = If(bewaard Is Nothing, Nothing, Kopie(bewaard))
      If terugGaan Then Terug()
      Return True
    Catch ex As InvalidOperationException
      ' Eigen validatie: de melding zelf tonen.
      _melding.Text = ex.Message
    Catch ex As Exception
      _melding.Text = Vt("Bewaren lukte niet: ") & ex.Message
    End Try
    Return False
  End Function

  ' De rij zoals ze nu in beeld staat — bewaart ze eerst als ze gewijzigd is, zodat
  ' een knop op verse invoer kan werken. Een mislukte bewaring onderbreekt de
  ' knop (en wordt gemeld).
  Private Async Function RijVoorKnopAsync() As Task(Of IList(Of EigenRij))
    ' Nothing tells the caller to stop the button. Without edit rights no save is tried, and the
    ' row is used as it stands.
    If _magWijzigen AndAlso IsGewijzigd() AndAlso Not Await BewaarAsync(terugGaan:=False) Then Return Nothing
    Return New List(Of EigenRij) From {_rij}
  End Function

  ' Na een knop die de tabel aanpaste: deze rij opnieuw lezen — haar velden
  ' kunnen verschoven zijn. Is ze weg, dan gaan we terug naar de lijst.
  Private Async Function HerlaadAsync() As Task
    Dim gelezen = Await _diensten.EigenTabellen.RijAsync(_rij.Id)
    If gelezen Is Nothing Then
      Terug()
    Else
      ' The view is rebuilt from the fresh row, keeping the same screen to return to.
      _diensten.GaMetTerug(Function() New EigenRijView(_diensten, _tabel, gelezen, Nothing, ""), _terugNaar)
    End If
  End Function

  Private Async Function VerwijderAsync() As Task
    ' Only answer 1, "Verwijderen", goes on. Cancelling or closing the dialog stops here.
    If Await Dialoog.VraagAsync(Me, "Verwijderen", VtF($"Deze {_tabel.Enkelvoud.ToLower(Nl)} verwijderen? Dat kan niet ongedaan gemaakt worden."),
                                 "Annuleren", "Verwijderen") <> 1 Then Return
    Try
      Await _diensten.EigenTabellen.VerwijderRijAsync(_rij.Id)
      Terug()
    Catch ex As Exception
      _melding.Text = Vt("Verwijderen lukte niet: ") & ex.Message
    End Try
  End Function

  ' De naam van de gekoppelde relatie opzoeken als de rij alleen de sleutel
  ' kent. Lukt dat niet, dan toont het lege vak de sleutel.
  Private Async Function ZetRelatieNaamAsync() As Task
    Try
      ' On failure an empty box shows the raw key, so the link is kept.
      Dim r = If(_relatieId Is Nothing, Nothing, Await _diensten.Relaties.HaalAsync(_relatieId.Value))
      ' The name is only filled in while the box is still empty, so a choice made in the meantime
      ' is kept.
      If r IsNot Nothing AndAlso _koppelVak IsNot Nothing AndAlso _koppelVak.Tekst = "" Then
        _koppelVak.Tekst = r.Naam : _koppelNamen(KoppelId()) = r.Naam
      End If
    Catch ex As Exception
      If _koppelVak IsNot Nothing AndAlso _koppelVak.Tekst = "" AndAlso _relatieId.HasValue Then
        _koppelVak.Tekst = KoppelId() : _koppelNamen(KoppelId()) = _koppelVak.Tekst
      End If
      _melding.Text = Vt("Naam van de relatie opzoeken lukte niet: ") & ex.Message
    End Try
  End Function

End Class
