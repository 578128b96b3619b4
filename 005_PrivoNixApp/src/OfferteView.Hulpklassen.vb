' Small helper classes nested in OfferteView, most of which hold a few public fields and expose
' one or two methods used as predicates, event handlers or callbacks. The view fills the fields
' first, then hands a method over by AddressOf to LINQ calls, control events or row updates, so
' each object carries the state that a lambda would otherwise capture. Many keep a reference to
' the owning view and forward into its members, such as _diensten, _gewijzigd and its async insert
' methods. FormFieldBinder holds an Actief flag, so change tracking starts only after Activeer is
' called.
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Input
Imports Avalonia.Interactivity
Imports PrivoNix.Beheer
Imports PrivoNix.Offertes

Partial Public Class OfferteView
    Inherits UserControl

    ''' <summary>Vergelijkt omzettingsparen met een te vervangen artikel</summary>
    Partial Friend NotInheritable Class ItemCapture

        ''' <summary>
        ''' Must be set before Matches runs, because Matches reads Artikel's Id, Type and Code.
        ''' </summary>
        Public Artikel As VervangArtikel

        Friend Function Matches(p As OmzettingPaar) As Boolean
            ' A pair matches by id only when the article has a positive Id and the types agree, or
            ' else by code, compared trimmed and case-insensitively. A blank pair code never
            ' matches by code. Example: an article with Id 0 and Code " ab " matches a pair with
            ' VanCode "AB" but matches nothing by id.
            Return (Artikel.Id > 0 AndAlso p.VanType = Artikel.Type AndAlso p.VanId = Artikel.Id) _
                OrElse (p.VanCode.Trim() <> "" AndAlso p.VanCode.Trim().Equals(Artikel.Code.Trim(), StringComparison.OrdinalIgnoreCase))
        End Function

    End Class

    ''' <summary>Zoekt vervangdoelen en omzettingen op naam</summary>
    Friend NotInheritable Class OmzettingLookup

        ''' <summary>
        ''' Keyed by Artikel.Sleutel, so lookups use the dictionary's own key comparer.
        ''' </summary>
        Public Doelen As Dictionary(Of String, VervangDoel)
        Public Naam As String

        Friend Function HasDoelForKeuze(x As VervangKeuze) As Boolean
            ' True when a replacement target is registered under the key of the choice's article.
            Return Doelen.ContainsKey(x.Artikel.Sleutel)
        End Function

        Friend Function NaamMatches(o As Omzetting) As Boolean
            ' Uses current-culture, case-insensitive comparison, so the result can depend on the
            ' user's culture settings.
            Return o.Naam.Equals(Naam, StringComparison.CurrentCultureIgnoreCase)
        End Function

        Friend Function HasDoelForKeuzeAgain(x As VervangKeuze) As Boolean
            ' Performs the same key lookup as HasDoelForKeuze.
            Return Doelen.ContainsKey(x.Artikel.Sleutel)
        End Function

    End Class

    ''' <summary>Lijst van omzettingsparen in opbouw</summary>
    Friend NotInheritable Class OmzettingDraft

        Public Paren As List(Of OmzettingPaar)

        Friend Function HasNoMatchingPair(p As OmzettingPaar) As Boolean
            ' Wraps p in a PairMatcher so its SamePairAs can serve as the Any predicate. An empty
            ' Paren yields True.
            Dim vergelijker As New PairMatcher()
            vergelijker.Paar = p
            Return Not Paren.Any(AddressOf vergelijker.SamePairAs)
        End Function

    End Class

    ''' <summary>Vergelijkt twee omzettingsparen</summary>
    Friend NotInheritable Class PairMatcher

        Public Paar As OmzettingPaar

        Friend Function SamePairAs(n As OmzettingPaar) As Boolean
            ' All three fields must agree, and VanCode is compared exactly, with case and
            ' whitespace counted, unlike ItemCapture.Matches.
            Return n.VanType = Paar.VanType AndAlso n.VanId = Paar.VanId AndAlso n.VanCode = Paar.VanCode
        End Function

    End Class

    ''' <summary>Opslagpunten per soort</summary>
    Friend NotInheritable Class OpslagState

        ''' <summary>
        ''' Read by index in HasPunten and FormatPunten with the same index used for OpslagSoorten.
        ''' An index outside the array throws.
        ''' </summary>
        Public Verschuivingen As Double()

        Friend Function HasPunten(i As Integer) As Boolean
            ' Exact comparison, so any nonzero shift, however small, counts as present.
            Return Verschuivingen(i) <> 0
        End Function

        Friend Function FormatPunten(i As Integer) As String
            ' Produces the lower-cased translated kind name, a space, then the shift as formatted
            ' by Punten.
            Return String.Format("{0} {1}", VertaalFuncties.Vt(OpslagSoorten(i)).ToLowerInvariant(), Punten(Verschuivingen(i)))
        End Function

    End Class

    ''' <summary>Voegt een kandidaat uit de bibliotheek toe</summary>
    Friend NotInheritable Class BibliotheekRemover

        Public Kandidaat As ElementKandidaat
        Public Hoeveelheid As Double
        Public View As OfferteView

        ''' <summary>
        ''' As an Async Sub it returns to its caller at the first Await, so the caller cannot wait
        ''' for the insert to finish.
        ''' </summary>
        Friend Async Sub RemoveFromBibliotheek()
            Await View.VoegUitBibliotheekToeAsync(Kandidaat, Hoeveelheid)
        End Sub

    End Class

    ''' <summary>Slepen van bibliotheekitems naar de lijnen</summary>
    Friend NotInheritable Class DoelSleepState

        ''' <summary>
        ''' Maps a drag event to the row under the pointer and a Boolean that is passed on as the
        ''' third argument of ZetBibliotheekNeerAsync.
        ''' </summary>
        Public Resolver As EventFunc(Of DragEventArgs, (OfferteRij, Boolean))
        Public Datagrid As DataGrid
        Public Owner As OfferteView

        Friend Sub HandleDragOver(s As Object, e As DragEventArgs)
            ' Only drags that carry the library format are handled. Other drags are left unhandled
            ' for other handlers.
            If e.Data.Contains("taltenix-bibliotheek") Then
                ' Copy is offered only when the view allows adding and a dragged item is set.
                ' Otherwise None signals that the drop is refused.
                e.DragEffects = If(Owner._magToevoegen AndAlso Bibliotheek.Gesleept IsNot Nothing, DragDropEffects.Copy, DragDropEffects.None)
                Dim doel As (OfferteRij, Boolean) = Resolver.Invoke(e)
                ' The resolved row is selected as feedback while dragging. When no row is found,
                ' the current selection stays.
                If doel.Item1 IsNot Nothing Then
                    Datagrid.SelectedItem = doel.Item1
                End If
                e.Handled = True
            End If
        End Sub

        Friend Async Sub HandleDropAsync(s As Object, e As DragEventArgs)
            If e.Data.Contains("taltenix-bibliotheek") Then
                ' Handled is set before the await, so routing stops at once even though the drop
                ' finishes asynchronously.
                e.Handled = True
                Dim doel As (OfferteRij, Boolean) = Resolver.Invoke(e)
                Await Owner.ZetBibliotheekNeerAsync(Bibliotheek.Gesleept, doel.Item1, doel.Item2)
            End If
        End Sub

    End Class

    ''' <summary>Koppelingen naar relatie en project van de offerte</summary>
    Friend NotInheritable Class BouwScope

        Public Offerte As Offerte
        Public Owner As OfferteView

        ''' <summary>
        ''' Predicate for finding the status entry whose code equals the offer's StatusCode. The
        ''' tuple's text part is ignored.
        ''' </summary>
        Friend Function MatchesStatus(x As (Integer, String)) As Boolean
            Return x.Item1 = Offerte.StatusCode
        End Function

        Friend Sub OpenRelatie(s As Object, e As RoutedEventArgs)
            ' The relation card opens through NieuwVenster, whereas OpenProject calls Ga directly.
            Owner._diensten.NieuwVenster(Sub() Owner._diensten.Ga(New RelatieFicheView(Owner._diensten, Offerte.KlantId, "", "")))
        End Sub

        Friend Sub OpenProject(s As Object, e As RoutedEventArgs)
            Owner._diensten.Ga(New ProjectFicheView(Owner._diensten, Offerte.ProjectId, Nothing))
        End Sub

    End Class

    ''' <summary>Voegt een tekst toe</summary>
    Friend NotInheritable Class AddItemHandler

        Public Soort As String
        Public Parent As BouwScope

        Friend Sub InsertText(s As Object, e As RoutedEventArgs)
            ' Soort is fixed when the handler is created, one instance per insert option.
            Parent.Owner.VoegToe(Soort)
        End Sub

    End Class

    ''' <summary>Verplaatst naar een positie</summary>
    Friend NotInheritable Class LijnVerplaatsScope

        Public Index As Integer
        Public Parent As BouwScope

        Friend Sub MoveTo(s As Object, e As RoutedEventArgs)
            ' Index is fixed when the handler is created, so each menu entry moves to its own
            ' position.
            Parent.Owner.Verplaats(Index)
        End Sub

    End Class

    ''' <summary>Voegt een artikel uit het zoekvak toe</summary>
    Friend NotInheritable Class ArtikelAddHandler

        Public Zoek As ZoekVak
        Public Owner As OfferteView

        Friend Async Sub AddArtikel(x As Object)
            ' The search box is cleared before the add is awaited. DirectCast throws if x is not
            ' an ElementKandidaat.
            Zoek.Leeg()
            Await Owner.VoegArtikelToeAsync(DirectCast(x, ElementKandidaat))
        End Sub

    End Class

    ''' <summary>Velden van de offertekop</summary>
    Friend NotInheritable Class FormFieldBinder

        Public Offerte As Offerte
        Public Actief As Boolean
        Public Grid As Grid
        Public Owner As OfferteView
        Public PropertyChangedHandler As EventHandler(Of AvaloniaPropertyChangedEventArgs)

        Friend Function MatchesStatusCode(x As (Integer, String)) As Boolean
            Return x.Item1 = Offerte.StatusCode
        End Function

        Friend Sub OnPropertyChanged(afzender As Object, e As AvaloniaPropertyChangedEventArgs)
            ' Changes are ignored until Activeer has been called. Filling the fields before
            ' that does not set _gewijzigd.
            If Actief Then
                ' Only edits to these four properties mark the offer as changed; other property
                ' notifications are ignored.
                If e.Property.Name = "Text" OrElse e.Property.Name = "SelectedIndex" OrElse e.Property.Name = "SelectedDate" OrElse e.Property.Name = "IsChecked" Then
                    Owner._gewijzigd = True
                End If
            End If
        End Sub

        Friend Sub Activeer()
            ' Call after the header fields have been filled, so that loading values does not count
            ' as edits.
            Actief = True
        End Sub

        Friend Sub AddField(label As String, c As Control, kol As Integer)
            ' The label goes in row 0 and the control in row 1 of the same column, so Grid needs
            ' at least two rows.
            Dim kop As TextBlock = Kaart.CreateTextBlock(label, New String() {"FieldLabel"})
            Grid.SetColumn(kop, kol)
            Grid.Children.Add(kop)
            ' Overwrites any margin the caller set on c.
            c.Margin = New Thickness(0, 2, 0, 0)
            Grid.SetColumn(c, kol)
            Grid.SetRow(c, 1)
            Grid.Children.Add(c)
        End Sub

        Friend Async Sub OnSelectionChangedAsync(afz As Object, args As SelectionChangedEventArgs)
            ' Unlike OnPropertyChanged, any selection change triggers the reload once the binder
            ' is active.
            If Actief Then
                Await Owner.KopTaalGewijzigdAsync()
            End If
        End Sub

    End Class

    ''' <summary>Kopieert de gegevens van een lijn</summary>
    Friend NotInheritable Class LijnCopier

        Public Lijn As OfferteLijn
        Public Bron As OfferteLijn

        Friend Function MatchesComposition(m As ElementMiddel) As Boolean
            ' Predicate for finding the resource that belongs to the same composition as Lijn.
            Return m.CompositionId = Lijn.CompositionId
        End Function

        ''' <summary>
        ''' Description, quantity, unit and the four factors are always copied. Cost fields, norm
        ''' and hourly cost are copied only when the target is not an element line, so an element
        ''' line keeps its own costs.
        ''' </summary>
        Friend Sub CopyFrom(x As OfferteLijn)
            x.Omschrijving = Bron.Omschrijving
            x.Aantal = Bron.Aantal
            x.Eenheid = Bron.Eenheid
            x.FactorMateriaal = Bron.FactorMateriaal
            x.FactorArbeid = Bron.FactorArbeid
            x.FactorMaterieel = Bron.FactorMaterieel
            x.FactorOnderaanneming = Bron.FactorOnderaanneming
            If Not x.IsElement Then
                x.KostMateriaal = Bron.KostMateriaal
                x.Norm = Bron.Norm
                x.Uurkost = Bron.Uurkost
                x.KostMaterieel = Bron.KostMaterieel
                x.KostOnderaanneming = Bron.KostOnderaanneming
                x.ExtraKost = Bron.ExtraKost
            End If
        End Sub

    End Class

    ''' <summary>Detail van een lijn</summary>
    Friend NotInheritable Class DetailContext

        Public OmschrijvingVak As TextBox
        Public Lijn As OfferteLijn
        Public Rij As OfferteRij
        Public Owner As OfferteView

        Friend Sub OnOmschrijvingChanged(o As Object, e As RoutedEventArgs)
            ' Writes only when the text differs from the line, so an unchanged box does not set an
            ' edit on the row.
            If OmschrijvingVak.Text <> Lijn.Omschrijving Then
                Rij.OmschrijvingBewerk = OmschrijvingVak.Text
            End If
        End Sub

        Friend Async Sub OnOpenPost(o As Object, e As RoutedEventArgs)
            Await Owner.OpenPostAsync(Rij)
        End Sub

    End Class

    ''' <summary>Variantkeuze van een post</summary>
    Friend NotInheritable Class PostContext

        Public Checkbox As CheckBox
        Public Parent As DetailContext

        Friend Sub OnVariantChanged(o As Object, e As RoutedEventArgs)
            ' An indeterminate state (Nothing) counts as False, and the row is touched only when
            ' the value actually differs.
            If Checkbox.IsChecked.GetValueOrDefault() <> Parent.Lijn.IsVariant Then
                Parent.Rij.IsVariant = Checkbox.IsChecked.GetValueOrDefault()
            End If
        End Sub

    End Class

    ''' <summary>Invoer van de norm</summary>
    Friend NotInheritable Class NormContext

        Public Invoer As TextBox
        Public Context As CostContext

        Friend Sub OnNormInput(o As Object, e As RoutedEventArgs)
            Dim ingave As New FormuleContext()
            ' Formule starts as Nothing, and only a True result from LeesInvoer leads to an
            ' update.
            ingave.Formule = Nothing
            If OfferteRij.LeesInvoer(Invoer.Text, ingave.Norm, ingave.Formule) Then
                ' The norm must differ by more than 1e-7, or a formula must be present. Example:
                ' an old norm of 2.5 and input 2.50000001 give no update. In VB a Nothing string
                ' equals "", so a Nothing Formule counts as no formula.
                If Math.Abs(ingave.Norm - Context.Lijn.Norm) > 0.0000001 OrElse ingave.Formule <> "" Then
                    ' ApplyNorm is passed as the action that ZetComponent runs on the line.
                    Context.Rij.ZetComponent(AddressOf ingave.ApplyNorm)
                End If
            End If
        End Sub

    End Class

    ''' <summary>Lijn en rij van een kostencomponent</summary>
    Friend NotInheritable Class CostContext

        ''' <summary>
        ''' Carries no behaviour. It gives NormContext the stored line to compare against and the
        ''' row to update.
        ''' </summary>
        Public Lijn As OfferteLijn
        Public Rij As OfferteRij

    End Class

    ''' <summary>Norm en formule uit de invoer</summary>
    Friend NotInheritable Class FormuleContext

        Public Norm As Double
        Public Formule As String

        Friend Sub ApplyNorm(x As OfferteLijn)
            x.Norm = Norm
            ' Formule can be Nothing when the input held only a number. It is passed on as is.
            OfferteRij.NoteerFormule(x, Formule)
        End Sub

    End Class

    ''' <summary>Componenten van een lijn in een raster</summary>
    Partial Friend NotInheritable Class ComponentContext

        Public GridRow As Integer
        Public Grid As Grid
        Public Enabled As Boolean
        Public Rij As OfferteRij
        Public CellFactory As ValueFormatFunc(Of Double, String, Action(Of OfferteLijn, Double), Integer, Control)
        Public Owner As OfferteView

        Friend Sub AddLabel(tekst As String, kol As Integer)
            Dim etiket As TextBlock = Kaart.CreateTextBlock(tekst, New String() {"Muted"})
            ' Column 0 is left-aligned as the row caption, and every other column is
            ' right-aligned.
            etiket.HorizontalAlignment = If(kol = 0, Avalonia.Layout.HorizontalAlignment.Left, Avalonia.Layout.HorizontalAlignment.Right)
            Grid.SetColumn(etiket, kol)
            Grid.SetRow(etiket, GridRow)
            Grid.Children.Add(etiket)
        End Sub

    End Class

End Class
