Imports System.Threading
Imports Avalonia.Controls
Imports Avalonia.Input
Imports Avalonia.Interactivity
Imports PrivoNix.Aanmelding
Imports PrivoNix.Beheer
Imports PrivoNix.Relaties

Partial Public Class BeheerPaneel
    Inherits UserControl

#Region "Ophalen en zoeken"

    ''' <summary>
    ''' Komt op gang als het paneel net verschijnt, laat de lijsten halen, toont wat bij de
    ''' gekozen soort past, vult de filter, zoekt en opent zo nodig een fiche.
    ''' </summary>
    Private Async Function StartAsync(openId As Int32) As Task
        Try
            Me._lijsten = Await Me._lijstenTask
        Catch ex As Exception
            ' Without the lists no filter can be filled, so the panel stops here.
            Me.Melding(VertaalFuncties.Vt("Keuzelijsten laden lukte niet: ") & ex.Message)
            Exit Function
        End Try

        If Me._definitie.Soort = BeheerSoort.Artikelen Then
            Me._cmbType.ItemsSource = Me._lijsten.Van("arttype")
            Me._cmbType.SelectedIndex = 0
            ' Handlers are attached only after SelectedIndex is set, so the initial selection does
            ' not start a search before the one below.
            AddHandler Me._cmbType.SelectionChanged, AddressOf TypeSelectionChanged
        End If

        If Me._definitie.MetCatalogus OrElse Me._definitie.Soort = BeheerSoort.Artikelen Then
            Me._cmbCatalogus.ItemsSource = MetAlle("Alle catalogi", Me._lijsten.Van("catalogus"))
            Me._cmbCatalogus.SelectedIndex = 0
            AddHandler Me._cmbCatalogus.SelectionChanged, AddressOf OnSelectionChangedAsync
        End If

        If Me._definitie.MetGroep Then
            Await Me.VulGroepfilterAsync()
            AddHandler Me._cmbGroep.SelectionChanged, AddressOf CatalogusSelectionChanged
        End If

        Me._btnNieuw.IsVisible = Me.Mag(Toegang.Muteren)
        Me._btnKopie.IsVisible = False
        Me._btnVerwijder.IsVisible = False
        Me._btnBewaar.IsVisible = False
        Me.Leeg()

        Await Me.ZoekAsync()
        If openId <> 0 Then Await Me.OpenAsync(openId)
        Me._zoek.Focus()
    End Function

    ''' <summary>Vult de groepfilter met de groepen van de gekozen catalogus (bij soorten met een catalogus).</summary>
    Private Async Function VulGroepfilterAsync() As Task
        Dim catalogusId = Gekozen(Me._cmbCatalogus)
        ' Zonder catalogus is er niets te tonen.
        Dim groepen = If(Me._definitie.MetCatalogus AndAlso catalogusId = 0,
            New List(Of Keuze),
            Await Me._diensten.Beheer.GroepenAsync(CInt(Me._definitie.Soort), catalogusId))
        Me._cmbGroep.ItemsSource = MetAlle(
            If(Me._definitie.MetCatalogus AndAlso catalogusId = 0, "Kies eerst een catalogus", "Alle groepen"),
            groepen)
        Me._cmbGroep.SelectedIndex = 0
        Me._cmbGroep.IsEnabled = Not Me._definitie.MetCatalogus OrElse catalogusId <> 0
    End Function

    ''' <summary>Zoekt de rijen volgens de filter, stopt een vorige zoekopdracht en kiest zo nodig
    ''' de rij met het opgegeven id.</summary>
    Private Async Function ZoekAsync(Optional kies As Integer = 0) As Task
        ' Cancel the running search first, then store the new source so the next call can cancel
        ' this one.
        ZoekVak.StopVorige(Me._bezig)
        Dim annulering = New CancellationTokenSource()
        Me._bezig = annulering
        Dim zoekFilter = Me.Filter()
        ' On a large table an empty filter would fetch everything, so no query is sent until there
        ' is text, a group or a catalogue.
        If Me._definitie.GroteTabel AndAlso zoekFilter.Tekst.Trim() = "" AndAlso zoekFilter.GroepId = 0 AndAlso zoekFilter.CatalogusId = 0 Then
            Me._grid.ItemsSource = Nothing
            Me._aantal.Text = "Zoek een artikel, of kies een catalogus en groep."
            Exit Function
        End If

        Try
            Dim klok = Stopwatch.StartNew()
            Dim rijen = Await Me._diensten.Beheer.ZoekAsync(Me._definitie.Soort, zoekFilter, annulering.Token)
            ' A newer search may have started during the await. Its results win, and these stale
            ' rows are dropped.
            If annulering.IsCancellationRequested Then Exit Function

            ' Replacing ItemsSource and SelectedItem fires selection changes. The flag keeps
            ' RijGekozenAsync from treating them as a user choice.
            Me._terugzetten = True
            Me._grid.ItemsSource = rijen
            If kies <> 0 Then
                Me._grid.SelectedItem = rijen.FirstOrDefault(Function(r) r.Id = kies)
            End If
            ' Remember the current row so a refused switch can put the selection back on it.
            Me._vorigeRij = TryCast(Me._grid.SelectedItem, BeheerRij)
            Me._terugzetten = False
            ' Reaching Maximum means the list is probably cut off.
            Me._aantal.Text = If(rijen.Count >= Maximum,
                VertaalFuncties.VtF($"De eerste {Maximum} — verfijn de zoekopdracht"),
                VertaalFuncties.VtF($"{rijen.Count} gevonden")) & $" · {klok.ElapsedMilliseconds} ms"
        Catch ex As OperationCanceledException
        Catch ex As Exception
            If Not annulering.IsCancellationRequested Then
                Me._aantal.Text = VertaalFuncties.Vt("Zoeken mislukt: ") & ex.Message
            End If
        End Try
    End Function

#End Region

#Region "Rijen"

    ''' <summary>Een andere rij gekozen in de lijst: eerst vragen om een eventuele wijziging te
    ''' bewaren, dan de keuze zetten en de rij openen. Het terugzetten van de keuze bij een
    ''' afgewezen wissel wordt door deze handler overgeslagen.</summary>
    Private Async Function RijGekozenAsync() As Task
        ' Setting SelectedItem in code raises this handler again. While the flag is set, that echo
        ' is ignored, so no second prompt or open happens.
        If Me._terugzetten Then Exit Function

        Dim rij = TryCast(Me._grid.SelectedItem, BeheerRij)
        ' A row that is already open needs no prompt, as after a restored selection.
        If rij Is Nothing OrElse (Me._fiche IsNot Nothing AndAlso rij.Id = Me._fiche.Id) Then Exit Function

        If Not Await Me.MagWeggaanAsync() Then
            Me._terugzetten = True
            Me._grid.SelectedItem = Me._vorigeRij
            Me._terugzetten = False
            Exit Function
        End If
        Me._vorigeRij = rij
        Await Me.OpenAsync(rij.Id)
    End Function

#End Region

#Region "Weggaan"

    ''' <summary>Vraagt, als er iets is veranderd, of dat moet worden bewaard; True als we mogen doorgaan.</summary>
    ''' <returns>True als we mogen doorgaan, False als we moeten blijven (annuleren)</returns>
    Private Async Function MagWeggaanAsync() As Task(Of Boolean)
        If Not Me.IsGewijzigd() Then Return True

        Dim keuze = Await Dialoog.VraagAsync(Me,
            "Wijzigingen bewaren?",
            VertaalFuncties.VtF($"Je wijzigingen aan {Me._titel.Text} zijn nog niet bewaard."),
            New String() {"Annuleren", "Niet bewaren", "Bewaren"})

        ' Case 2 continues only if saving succeeds. Every other value stays on the current record.
        Select Case keuze
            Case 1 : Return True
            Case 2 : Return Await Me.BewaarAsync(False)
            Case Else : Return False
        End Select
    End Function

#End Region

End Class
