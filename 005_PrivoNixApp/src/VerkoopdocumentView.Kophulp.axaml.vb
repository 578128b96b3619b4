' Small nested classes hold the state and event handlers for the sales-document view, each keeping
' references to the view, grids, controls or document fields it needs and exposing methods that
' are bound as delegates. Row taps and the context menu route to View.OpenLijnAsync. BadgeState
' builds one status badge per flag through VinkjeToggle, which reads and writes the flag through
' delegates, records its name in GewijzigdeVinkjes and calls View.Gewijzigd. PricingState runs the
' pricing flyout: radio buttons choose a PrijsWijze, UpdateEnabled enables only the matching
' inputs, and OnConfirm stores the built Prijsbepaling on the view's _bon. Several classes take a
' previous instance in their constructor and copy selected fields from it.
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Input
Imports Avalonia.Interactivity
Imports Avalonia.Layout
Imports Avalonia.Threading
Imports Avalonia.VisualTree
Imports PrivoNix.Documenten
Imports PrivoNix.Relaties

Partial Public Class VerkoopdocumentView
    Inherits UserControl

    Partial Friend NotInheritable Class ContextMenuHandlers
        ''' <summary>
        ''' View receives the open requests; LineGrid feeds the menu action and MainGrid the tap
        ''' action, so each must be set before its handler fires.
        ''' </summary>
        Public View As VerkoopdocumentView
        Public LineGrid As DataGrid
        Public MainGrid As DataGrid

        Friend Async Sub OnOpenLijnClick(s As Object, e As RoutedEventArgs)
            ' A missing selection or an item of another type reaches OpenLijnAsync as Nothing.
            Await View.OpenLijnAsync(TryCast(LineGrid.SelectedItem, LijnRij))
        End Sub

        ' Dubbeltikken op een rij opent de lijn, behalve op een keuzelijst of knop in de rij.
        Friend Async Sub OnRowTapped(s As Object, e As TappedEventArgs)
            ' Lists the tapped visual and all its ancestors; when the source is not a Visual the
            ' list is Nothing.
            Dim keten = TryCast(e.Source, Visual)?.GetSelfAndVisualAncestors().ToList()
            ' Taps outside any row, such as on headers or empty space, are ignored.
            If keten Is Nothing OrElse Not keten.OfType(Of DataGridRow)().Any() Then Return
            ' Combo boxes and buttons inside the row keep their own tap behaviour.
            If keten.Any(Function(x) TypeOf x Is ComboBox OrElse TypeOf x Is Button) Then Return
            ' Uses the grid's current selection rather than the tapped row itself.
            Dim rij = TryCast(MainGrid.SelectedItem, LijnRij)
            If rij Is Nothing Then Return
            ' Set before the Await, because an Async Sub returns to the event routing at its first
            ' Await and a later change would come too late.
            e.Handled = True
            Await View.OpenLijnAsync(rij)
        End Sub

    End Class

    Friend NotInheritable Class RelatieFicheClosure
        Public RelatieId As Integer
        Public Owner As VerkoopdocumentView

        ''' <summary>
        ''' Only RelatieId is copied; Owner must be assigned separately.
        ''' </summary>
        Public Sub New(vorige As RelatieFicheClosure)
            If vorige IsNot Nothing Then
                RelatieId = vorige.RelatieId
            End If
        End Sub

        ' Opent de relatie-fiche; geen rechten nodig om de fiche te openen.
        Friend Sub OpenRelatieFiche()
            ' Navigates through Owner._diensten to a fiche for RelatieId, passing two empty
            ' strings.
            Owner._diensten.Ga(New RelatieFicheView(Owner._diensten, RelatieId, "", ""))
        End Sub
    End Class

    Friend NotInheritable Class ContactSelectionChangedFlow
        Public Naam As String

        Public Sub New(vorige As ContactSelectionChangedFlow)
            If vorige IsNot Nothing Then
                Naam = vorige.Naam
            End If
        End Sub

        ''' <summary>
        ''' VB string equality treats Nothing and an empty string as equal, so a Nothing Naam
        ''' matches an empty name.
        ''' </summary>
        Friend Function MatchesNaam(persoon As Contactpersoon) As Boolean
            Return persoon.Naam = Naam
        End Function
    End Class

    Friend NotInheritable Class BronactieClosure
        Public Actie As Bronactie
        Public Owner As ContextMenuHandlers

        ''' <summary>
        ''' Copies Actie only; Owner must be assigned separately.
        ''' </summary>
        Public Sub New(vorige As BronactieClosure)
            If vorige IsNot Nothing Then
                Actie = vorige.Actie
            End If
        End Sub

        ''' <summary>
        ''' Returns the task unawaited so the caller decides when to await it.
        ''' </summary>
        Friend Function RunBronactie() As Task
            Return Owner.View.BronactieAsync(Actie)
        End Function
    End Class

    Friend NotInheritable Class CustomerPickerState
        Public SearchBox As ZoekVak
        Public FocusAction As Action

        Friend Sub FocusSearchBox()
            SearchBox.Focus2()
        End Sub
    End Class

    ''' <summary>
    ''' AttachedHandler must be the very delegate that was added, or RemoveHandler has no effect.
    ''' </summary>
    Friend NotInheritable Class AttachedFocusClosure
        Public AttachedHandler As EventHandler(Of VisualTreeAttachmentEventArgs)
        Public Picker As CustomerPickerState

        ' Eenmalig: zodra het zoekvak in beeld komt, krijgt het de focus.
        Friend Sub OnAttachedToVisualTree(s As Object, e As VisualTreeAttachmentEventArgs)
            ' Removing the handler first makes the focus request fire only on the first attach.
            RemoveHandler Picker.SearchBox.AttachedToVisualTree, AttachedHandler
            ' The focus delegate is created once and reused on later attaches.
            If Picker.FocusAction Is Nothing Then
                Picker.FocusAction = AddressOf Picker.FocusSearchBox
            End If
            ' Posted at Background priority so it runs after higher-priority dispatcher work,
            ' letting the box be ready before it takes focus.
            Dispatcher.UIThread.Post(Picker.FocusAction, DispatcherPriority.Background)
        End Sub
    End Class

    ''' <summary>
    ''' Only the Actief pair reads Document; every other getter and setter needs FactuurDoc to be
    ''' set.
    ''' </summary>
    Friend NotInheritable Class BadgeState
        Public IsEditable As Boolean
        Public Document As Verkoopdocument
        Public Panel As WrapPanel
        Public FactuurDoc As Factuur
        Public View As VerkoopdocumentView

        ' Voegt een vinkje-badge toe aan het paneel; klikbaar als het document bewerkbaar is.
        Friend Sub AddVinkje(naam As String, lees As Func(Of Boolean), zet As Action(Of Boolean), tekst As String, uitleg As String, slot As Boolean, vraag As Func(Of Boolean, Task(Of Boolean)))
            ' Slot selects the alternative colour set when the flag is on; Vraag, when given, may
            ' veto a click.
            Dim vinkje = New VinkjeToggle() With {
                .Owner = Me,
                .VinkjeName = naam,
                .ReadValue = lees,
                .WriteValue = zet,
                .Tekst = tekst,
                .IsSlot = slot,
                .Vraag = vraag
            }
            vinkje.ValueText = New TextBlock() With {.FontSize = 11.5, .VerticalAlignment = VerticalAlignment.Center}
            vinkje.Border = New Border() With {
                .Child = vinkje.ValueText,
                .Padding = New Thickness(7, 2),
                .CornerRadius = New CornerRadius(9),
                .VerticalAlignment = VerticalAlignment.Center
            }
            ' A badge with no setter stays display-only even on an editable document.
            Dim klikbaar = IsEditable AndAlso vinkje.WriteValue IsNot Nothing
            ' Kept on the toggle so the click handler can redraw the badge after a change.
            vinkje.Refresh = New NoArgAction(AddressOf vinkje.UpdateVisuals)
            vinkje.Refresh.Invoke()
            ' The extra hint line about saving appears only on clickable badges.
            ToolTip.SetTip(vinkje.Border, VertaalFuncties.Vt(uitleg) & If(klikbaar, vbCrLf & VertaalFuncties.Vt("Klik om aan of uit te zetten (wordt bewaard met Bewaren)."), ""))
            If klikbaar Then
                vinkje.Border.Cursor = New Cursor(StandardCursorType.Hand)
                AddHandler vinkje.Border.PointerPressed, AddressOf vinkje.OnPointerPressed
            End If
            Panel.Children.Add(vinkje.Border)
        End Sub

        Friend Function GetActief() As Boolean
            Return Document.IsActief
        End Function

        Friend Sub SetActief(v As Boolean)
            Document.IsActief = v
        End Sub

        Friend Function GetBetaald() As Boolean
            Return FactuurDoc.IsBetaald
        End Function

        Friend Sub SetBetaald(v As Boolean)
            FactuurDoc.IsBetaald = v
        End Sub

        Friend Function GetAfgedrukt() As Boolean
            Return FactuurDoc.IsAfgedrukt
        End Function

        Friend Sub SetAfgedrukt(v As Boolean)
            FactuurDoc.IsAfgedrukt = v
        End Sub

        Friend Function GetVerstuurd() As Boolean
            Return FactuurDoc.IsVerstuurd
        End Function

        Friend Sub SetVerstuurd(v As Boolean)
            FactuurDoc.IsVerstuurd = v
        End Sub

        Friend Function GetAfgewerkt() As Boolean
            Return FactuurDoc.IsAfgewerkt
        End Function

        Friend Sub SetAfgewerkt(v As Boolean)
            FactuurDoc.IsAfgewerkt = v
        End Sub

        ''' <summary>
        ''' Inverted: the badge is on when Aanmanen is False.
        ''' </summary>
        Friend Function GetNietAanmanen() As Boolean
            Return Not FactuurDoc.Aanmanen
        End Function

        ''' <summary>
        ''' SetNietAanmanen(True) stores Aanmanen = False.
        ''' </summary>
        Friend Sub SetNietAanmanen(v As Boolean)
            FactuurDoc.Aanmanen = Not v
        End Sub

        Friend Function GetNaarPeppol() As Boolean
            Return FactuurDoc.IsNaarPeppol
        End Function

        Friend Function GetGeboekt() As Boolean
            Return FactuurDoc.IsGeboekt
        End Function

        ' Betaald uitzetten terwijl er al betalingen zijn vraagt eerst bevestiging.
        Friend Async Function ToggleBetaaldAsync(nieuw As Boolean) As Task(Of Boolean)
            ' Switching on, or off with nothing paid, passes without asking; with Betaald = 120
            ' switching off shows the dialog.
            If nieuw OrElse FactuurDoc.Betaald = 0 Then Return True
            Dim keuze = Await Dialoog.VraagAsync(View, "Betaald uitzetten?", VertaalFuncties.VtF($"Er is al {Fmt.Prijs(FactuurDoc.Betaald)} betaald op deze factuur. Wil je ze toch op ‘niet betaald’ zetten? De betalingen zelf blijven staan."), {"Annuleren", "Uitzetten"})
            ' Index 1 is "Uitzetten"; any other result keeps the flag on.
            Return keuze = 1
        End Function
    End Class

    Friend NotInheritable Class VinkjeToggle
        Public ReadValue As Func(Of Boolean)
        Public ValueText As TextBlock
        Public Tekst As String
        Public IsSlot As Boolean
        Public Border As Border
        Public Vraag As Func(Of Boolean, Task(Of Boolean))
        Public WriteValue As Action(Of Boolean)
        Public VinkjeName As String
        Public Refresh As NoArgAction
        Public Owner As BadgeState

        ''' <summary>
        ''' Picks one of three colour sets: on with slot, on without slot, or off.
        ''' </summary>
        Friend Sub UpdateVisuals()
            Dim aan = ReadValue.Invoke()
            ValueText.Text = If(aan, "✓ ", "– ") & VertaalFuncties.Vt(Tekst)
            ValueText.Foreground = Thema.Borstel(If(aan, If(IsSlot, "#9C4A00", "#2F6B1F"), "#9AA3AE"))
            Border.Background = Thema.Borstel(If(aan, If(IsSlot, "#FDF1E3", "#EEF7EA"), "#F2F4F6"))
        End Sub

        Friend Async Sub OnPointerPressed(s As Object, e As PointerPressedEventArgs)
            ' Marked handled before any Await for the same routing reason as the row tap.
            e.Handled = True
            ' The new value is the inverse of the value read at click time.
            Dim nieuw = Not ReadValue.Invoke()
            ' A False answer from Vraag leaves the flag, list and view untouched.
            If Vraag IsNot Nothing AndAlso Not Await Vraag.Invoke(nieuw) Then Return
            WriteValue.Invoke(nieuw)
            ' Each flag name is recorded at most once in the changed list.
            If Not Owner.Document.GewijzigdeVinkjes.Contains(VinkjeName) Then
                Owner.Document.GewijzigdeVinkjes.Add(VinkjeName)
            End If
            Refresh.Invoke()
            ' Marks the view as changed; the value is persisted only on save.
            Owner.View.Gewijzigd()
        End Sub
    End Class

    Friend NotInheritable Class BtwCodeSelector
        Public SelectedPercentage As Double?

        Public Sub New(vorige As BtwCodeSelector)
            If vorige IsNot Nothing Then
                SelectedPercentage = vorige.SelectedPercentage
            End If
        End Sub

        Friend Function MatchesPercentage(c As BtwCode) As Boolean
            ' Nearly equal percentages match, e.g. 21.0 against 20.9995; SelectedPercentage must
            ' have a value or .Value throws.
            Return Math.Abs(c.Percentage - SelectedPercentage.Value) < 0.001
        End Function
    End Class

    Friend NotInheritable Class BtwCodeFilter
        Public Line As DocumentLijn

        Public Sub New(vorige As BtwCodeFilter)
            If vorige IsNot Nothing Then
                Line = vorige.Line
            End If
        End Sub

        Friend Function MatchesBtwCode(c As BtwCode) As Boolean
            ' Finds the VAT code whose Code equals the line's current BtwCode.
            Return c.Code = Line.BtwCode
        End Function
    End Class

    Partial Friend NotInheritable Class PricingState
        Public GroupName As String
        Public Current As Prijsbepaling
        Public Buttons As List(Of RadioButton)
        Public GetWijze As ResultFunc(Of PrijsWijze)
        Public PrijstypeBox As ComboBox
        Public KortingsgroepBox As ComboBox
        Public FactorMateriaalBox As TextBox
        Public Refresher As NoArgAction
        Public Flyout As Flyout
        Public GetPrijsbepaling As ResultFunc(Of Prijsbepaling)
        Public Owner As VerkoopdocumentView
        Public OkHandler As EventHandler(Of RoutedEventArgs)

        ''' <summary>
        ''' Copies every field except Owner and OkHandler, which must be assigned afresh.
        ''' </summary>
        Public Sub New(vorige As PricingState)
            If vorige IsNot Nothing Then
                GroupName = vorige.GroupName
                Current = vorige.Current
                Buttons = vorige.Buttons
                GetWijze = vorige.GetWijze
                PrijstypeBox = vorige.PrijstypeBox
                KortingsgroepBox = vorige.KortingsgroepBox
                FactorMateriaalBox = vorige.FactorMateriaalBox
                Refresher = vorige.Refresher
                Flyout = vorige.Flyout
                GetPrijsbepaling = vorige.GetPrijsbepaling
            End If
        End Sub

        ''' <summary>
        ''' Item1 is the label and Item2 the mode; the Tag keeps the mode for SelectedWijze.
        ''' </summary>
        Friend Function CreateRadioButton(o As (String, PrijsWijze)) As RadioButton
            Return New RadioButton() With {
                .Content = o.Item1,
                .GroupName = GroupName,
                .IsChecked = Current.Wijze = o.Item2,
                .Tag = o.Item2
            }
        End Function

        Friend Function SelectedWijze() As PrijsWijze
            ' Takes the Tag of the first checked button, falling back to Current.Wijze when none
            ' is checked.
            Return CType(If(Buttons.FirstOrDefault(Function(k) k.IsChecked.GetValueOrDefault())?.Tag, Current.Wijze), PrijsWijze)
        End Function

        ' Prijstype en kortingsgroep enkel bij prijslijst; factor enkel bij factor.
        Friend Sub UpdateEnabled()
            ' Reads the mode through GetWijze, so the delegate must be set before the first call.
            Dim wijze = GetWijze.Invoke()
            PrijstypeBox.IsEnabled = wijze = PrijsWijze.Prijslijst
            KortingsgroepBox.IsEnabled = wijze = PrijsWijze.Prijslijst
            FactorMateriaalBox.IsEnabled = wijze = PrijsWijze.Factor
        End Sub

        Friend Sub OnSelectionChanged(s As Object, e As RoutedEventArgs)
            Refresher.Invoke()
        End Sub

        Friend Function BuildPrijsbepaling() As Prijsbepaling
            Dim wijze = GetWijze.Invoke()
            Dim factor As Double
            ' The factor text is parsed here even when the mode does not use it.
            LijnRij.LeesGetal(FactorMateriaalBox.Text, factor)
            ' Fields of unused modes become 0; the other factors and Afspraak carry over from
            ' Current, and Bron marks the setting as document-level.
            Return New Prijsbepaling() With {
                .Wijze = wijze,
                .Prijstype = If(wijze = PrijsWijze.Prijslijst, PrijstypeBox.SelectedIndex + 1, 0),
                .Kortingsgroep = If(wijze = PrijsWijze.Prijslijst, Math.Max(0, KortingsgroepBox.SelectedIndex), 0),
                .FactorMateriaal = If(wijze = PrijsWijze.Factor, factor, 0),
                .FactorArbeid = Current.FactorArbeid,
                .FactorMaterieel = Current.FactorMaterieel,
                .FactorOnderaanneming = Current.FactorOnderaanneming,
                .Bron = "op dit document",
                .Afspraak = Current.Afspraak
            }
        End Function

        Friend Sub OnConfirm(s As Object, e As RoutedEventArgs)
            ' Hides the flyout, then stores the new setting on _bon, flags the view as changed and
            ' redraws the pricing display.
            Flyout.Hide()
            Owner._bon.Prijsbepaling = GetPrijsbepaling.Invoke()
            Owner.Gewijzigd()
            Owner.ToonPrijsbepaling()
        End Sub
    End Class

End Class
