Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Controls.Primitives
Imports Avalonia.Input
Imports Avalonia.Layout
Imports Avalonia.Media
Imports PrivoNix.Projecten

Partial Public Class ProjectFicheView
    Inherits UserControl

    Private ReadOnly _klaar As New TaskCompletionSource(Of Boolean)

    ' Meldregel.
    Private ReadOnly _melding As TextBlock = Kaart.CreateTextBlock("", "Muted")
    ' Toolbar-knop Bewaren, om hem tijdens Laden uit te schakelen en na bewaren aan/uit te zetten.
    ' Lege vakken voor de KPI-reeks.
    Private ReadOnly _kostenVak As ContentControl = New ContentControl()
    Private ReadOnly _urenVak As ContentControl = New ContentControl()

    ' Documenten uit alle modules die aan dit project hangen (aanvragen, offertes, overhangen,
    ' orders, producties, vorderingsstaten) — elk rijdubbelklikt open in de eigen ficheview.
    Private Async Function DocumentenAsync() As Task(Of Control)
        Dim lijst = Await _diensten.Projecten.DocumentenAsync(_id)

        Dim raster As New DataGrid With {.AutoGenerateColumns = False, .IsReadOnly = True, .CanUserSortColumns = True}
        raster.Columns.Add(ProjectTaal.KolomInTaal(Kolom.Tekst("Soort", "Soort", 160, 0, Nothing), "soort"))
        raster.Columns.Add(Kolom.Tekst("Nummer", "Nummer", 120, 0, Nothing))
        raster.Columns.Add(Kolom.Tekst("Datum", "Datum", 100, 0, "{0:dd/MM/yyyy}"))
        ' omschrijving vangt de meeste plaats op, neemt de resterende breedte
        raster.Columns.Add(Kolom.Lang("Omschrijving / referentie", "Omschrijving", 220, Nothing, 3, True))
        ' The three format sections cover positive, negative and zero. For example, 1234.5
        ' gives "€ 1,234.50", -12 gives "−€ 12.00" and 0 gives "€ 0", with separators
        ' following the current culture.
        raster.Columns.Add(Kolom.Rechts("Excl. btw", "Bedrag", "{0:€ #,##0.00;−€ #,##0.00;€ 0}", 120, False))
        raster.Columns.Add(Kolom.Tekst("Status", "Status", 130, 0, Nothing))
        raster.Columns.Add(Kolom.Badge(Of ProjectDocument)(VertaalFuncties.Vt("Toestand", "naast status"), Function(d) d.Toestand, 130))
        raster.Columns.Add(Kolom.Rechts("Open", "Open", "{0:€ #,##0.00;−€ #,##0.00;€ 0}", 110, False))
        Dim openen As NoArgAction = Sub() OpenDocument(TryCast(raster.SelectedItem, ProjectDocument))
        EnterOpent.Aan(raster)
        AddHandler raster.DoubleTapped, Sub(s, e) openen()

        ' Only these four fields make up the search text, so dates and amounts are not
        ' matched.
        Return Zoeklijst(lijst,
                         Function(r) String.Join(" ", {r.Soort, r.Nummer, r.Omschrijving, r.Status}),
                         Function(l) VertaalFuncties.VtF($"{l.Count} documenten · dubbelklik opent het document (vorderingsstaten nog in TALTENIX)"),
                         raster)
    End Function

    ' ---- Cockpit
    Private Async Sub VulCockpit(plek As ContentControl)
        ' An Async Sub cannot be awaited by its caller, so every failure has to be caught
        ' here.
        Try
            Dim documenten As List(Of ProjectDocument) = Await _diensten.Projecten.DocumentenAsync(_id)
            plek.Content = Cockpit(documenten)
        Catch ex As Exception
            plek.Content = Nothing ' zonder cockpit liever geen bovenkant dan een halve
        End Try
    End Sub

    Public Sub New(diensten As Diensten, id As String, Optional terug As Action(Of Boolean) = Nothing)

        _diensten = diensten
        _id = id

        Dim terugNaar = diensten.NeemTerug()
        _metTerug = terugNaar IsNot Nothing
        ' When NeemTerug supplies a screen, going back to it always wins and the callback is never
        ' called. Otherwise the callback gets _gewijzigd, so the caller learns
        ' whether anything changed.
        _terug = Sub()
                     If _metTerug Then
                         diensten.Ga(terugNaar)
                     Else
                         terug?.Invoke(_gewijzigd)
                     End If
                 End Sub

        Content = Kaart.Laden("Project laden…")

        ' Ctrl+S bewaart de wijzigingen.
        AddHandler KeyDown, Sub(s, e)
                                ' Ctrl+S only saves once the Bewaren button exists and is
                                ' enabled, so it does nothing while loading. Handled stops the
                                ' key from reaching other handlers.
                                If e.Key = Key.S AndAlso e.KeyModifiers.HasFlag(KeyModifiers.Control) AndAlso _bewaar IsNot Nothing AndAlso _bewaar.IsEnabled Then
                                    e.Handled = True
                                    BewarenAsync().ConfigureAwait(False)
                                End If
                            End Sub

        ' Loading is posted to the UI thread so the constructor can return with the loading
        ' card already showing.
        Avalonia.Threading.Dispatcher.UIThread.Post(Async Sub()
                                                        Await LaadAsync()
                                                    End Sub)
    End Sub

    ' De knop "Budget instellen…", geplaatst onder de boekhoudkaarten (links, rechts en
    ' documenten). Verbergt de knop als gebruiker het ook niet mag openen
    ' (type 38).
    Private Function MetBudgetknop(inhoud As Control) As Control

        ' Without read access to type 38, the content is returned unchanged and no wrapper
        ' panel is added.
        If _diensten.Mag(38, Aanmelding.Toegang.Lezen) Then

            Dim knop As New Button With {.Content = "Budget instellen…", .HorizontalAlignment = HorizontalAlignment.Left}
            knop.Classes.Add("Ghost")
            ToolTip.SetTip(knop, "Het budget van het project zelf (materiaal, materieel, onderaanneming, diversen), zoals Project › Budget in TALTENIX.")
            AddHandler knop.Click, Async Sub(s, e)
                                    Await BudgetAsync()
                                End Sub

            Dim paneel As New StackPanel With {.Spacing = 6}
            paneel.Children.Add(inhoud)
            paneel.Children.Add(knop)
            Return paneel
        Else
            Return inhoud
        End If

    End Function


End Class
