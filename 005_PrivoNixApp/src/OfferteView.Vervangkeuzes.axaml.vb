' Deletes a chosen standard text and builds one editable row per article replacement choice in a
' quotation view. Deletion asks for confirmation, removes the text through the offers service,
' then awaits the saved callback before reporting status. Each replacement row pairs a checkbox,
' the current article and its usage counts with a search box. A per-row closure shares the row's
' choice with its parent handler object, so a picked candidate becomes the choice's target and is
' shown through the parent's display routine.
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Interactivity
Imports Avalonia.Layout
Imports Avalonia.Media
Imports PrivoNix.Contract
Imports PrivoNix.Offertes
Imports PrivoNix.Beheer

Partial Public Class OfferteView
    Inherits UserControl
    Implements IHerkenbaar, ILaadbaar

    Partial Friend NotInheritable Class DeleteStandardTextHandler

        Friend Async Sub OnDeleteClicked(s As Object, e As RoutedEventArgs)
            ' With no selected standard text there is nothing to name in the dialog or to delete,
            ' so the handler stops before asking.
            If Me.SelectedStandaardtekst Is Nothing Then Return
            Select Case Await Dialoog.VraagAsync(Me.Owner.Vanaf, "Standaardtekst verwijderen?",
                VtF($"‘{Me.SelectedStandaardtekst.Omschrijving}’ verdwijnt, ook in TALTENIX."),
                "Annuleren", "Verwijderen")
                ' Only a dialog result of 1 performs the deletion; any other value leaves the text
                ' and the status line unchanged.
                Case 1
                    Try
                        Await Me.Owner._diensten.Offertes.VerwijderStandaardtekstAsync(Me.Eind, Me.SelectedStandaardtekst.Id)
                        ' The saved callback is awaited inside the Try, so an exception from it or
                        ' from the service call ends in the catch and sets the failure message
                        ' instead of "Verwijderd.".
                        Await Me.SavedCallback(0)
                        Me.StatusText.Text = "Verwijderd."
                    Catch ex As Exception
                        ' The exception message is appended to the translated prefix so the status
                        ' line shows why the call failed.
                        Me.StatusText.Text = Vt("Niet verwijderd: ") & ex.Message
                    End Try
            End Select
        End Sub

    End Class

    Friend NotInheritable Class StandaardtekstFilter
        Public Id As Integer

        ''' <summary>
        ''' Passing Nothing leaves Id at its default 0.
        ''' </summary>
        Public Sub New(other As StandaardtekstFilter)
            If other IsNot Nothing Then
                Id = other.Id
            End If
        End Sub

        ''' <summary>
        ''' Compares Id only; the argument must not be Nothing.
        ''' </summary>
        Friend Function Matches(x As Standaardtekst) As Boolean
            Return x.Id = Id
        End Function
    End Class

    ''' <summary>
    ''' Holds the state one replacement row needs when a search result is picked: its search box,
    ''' its choice and the handler object that owns the display routine.
    ''' </summary>
    Private NotInheritable Class ReplacementPickClosure
        Public _searchBox As ZoekVak
        Public _choice As VervangKeuze
        Public _parent As OfferteHandlers

        Public Sub New(other As ReplacementPickClosure)
            If other IsNot Nothing Then
                _searchBox = other._searchBox
                _choice = other._choice
            End If
        End Sub

        ''' <summary>
        ''' Results that are not an ElementKandidaat are ignored, leaving the row unchanged.
        ''' </summary>
        Friend Sub OnPicked(x As Object)
            Dim h = TryCast(x, ElementKandidaat)
            If h Is Nothing Then Return
            _searchBox.Leeg()
            ' The candidate's fields are copied into a new proposal with Score 0, which replaces
            ' any earlier target on the choice.
            _choice.Naar = New VervangVoorstel With {.Type = h.Type, .Id = h.Id, .Code = h.Code,
                                                     .Omschrijving = h.Omschrijving, .Eenheid = h.Eenheid,
                                                     .Kostprijs = h.Kostprijs, .Score = 0}
            ' The target is redrawn first, then the checkbox is ticked so the row counts as
            ' selected for replacement.
            _parent._toonNaar(_choice)
            _choice.Vink.IsChecked = True
        End Sub
    End Class

    Partial Friend NotInheritable Class OfferteHandlers
        Public _searchInput As TextBox
        Public _summaryText As TextBlock
        Public _vinkArtikelnummer As CheckBox
        Public _vinkOmschrijving As CheckBox
        Public _vinkLeverancier As CheckBox
        Public _vinkGroep As CheckBox
        Public _offerLines As List(Of OfferteLijn)
        Public _articleInfoByCode As Dictionary(Of String, ArtikelInfo)
        Public _vervangtekst As TextBox
        Public _zoekKnop As Button
        Public _detailPanel As StackPanel
        Public _conversion As Omzetting
        Public _omzettingNaam As TextBox
        Public _zoekActie As ResultFunc(Of Task)
        Public _conversionCombo As ComboBox
        Public _conversions As List(Of Omzetting)
        Public _owner As OfferteView
        Public _toonNaar As KeyAction(Of VervangKeuze)
        Public _zoekKeuzes As List(Of VervangKeuze)
        Public _bouwRij As KeyMapper(Of VervangKeuze, Control)

        ''' <summary>
        ''' Copies references only, so the copy shares the same lists, dictionary and controls as
        ''' the source.
        ''' </summary>
        Public Sub New(other As OfferteHandlers)
            If other IsNot Nothing Then
                _toonNaar = other._toonNaar
                _searchInput = other._searchInput
                _summaryText = other._summaryText
                _vinkArtikelnummer = other._vinkArtikelnummer
                _vinkOmschrijving = other._vinkOmschrijving
                _vinkLeverancier = other._vinkLeverancier
                _vinkGroep = other._vinkGroep
                _offerLines = other._offerLines
                _articleInfoByCode = other._articleInfoByCode
                _vervangtekst = other._vervangtekst
                _zoekKnop = other._zoekKnop
                _zoekKeuzes = other._zoekKeuzes
                _detailPanel = other._detailPanel
                _conversion = other._conversion
                _bouwRij = other._bouwRij
                _omzettingNaam = other._omzettingNaam
                _zoekActie = other._zoekActie
                _conversionCombo = other._conversionCombo
                _conversions = other._conversions
            End If
        End Sub

        ''' <summary>
        ''' Lays the row out in four columns: a 28-pixel checkbox, the current article at 2*, a
        ''' 130-pixel count summary and the replacement area at 3*.
        ''' </summary>
        Friend Function BuildReplacementRow(k As VervangKeuze) As Control
            ' The closure starts empty and is filled field by field; its search box is only
            ' assigned later, before the Gekozen handler is attached.
            Dim pick As New ReplacementPickClosure(Nothing)
            pick._parent = Me
            pick._choice = k
            Dim g As New Grid With {.ColumnDefinitions = New ColumnDefinitions("28,2*,130,3*")}
            g.Margin = New Thickness(0, 4)

            ' aan- of uitvinken
            k.Vink = New CheckBox With {.IsChecked = k.Naar IsNot Nothing, .VerticalAlignment = VerticalAlignment.Top}
            ToolTip.SetTip(k.Vink, "Dit artikel vervangen.")
            g.Children.Add(k.Vink)

            ' waar-voor-welk-artikel-staat-hier
            Dim voor As New StackPanel With {.Spacing = 1, .Margin = New Thickness(0, 0, 10, 0)}
            voor.Children.Add(New TextBlock With {.Text = k.Artikel.Omschrijving,
                                                           .FontWeight = FontWeight.SemiBold, .TextTrimming = TextTrimming.CharacterEllipsis})
            ' Empty parts are dropped before joining, so code "A1" with no brand and a nonzero Id
            ' gives just "A1", while Id 0 appends the "zonder artikel" note.
            voor.Children.Add(New TextBlock With {.Text = String.Join(" · ", {k.Artikel.Code, k.Artikel.Merk, If(k.Artikel.Id = 0, Vt("zonder artikel"), "")}.Where(Function(x) x <> "")),
                                                           .FontSize = 11, .Foreground = Thema.Borstel("#5F6773"),
                                                           .TextTrimming = TextTrimming.CharacterEllipsis})
            ToolTip.SetTip(voor, k.Artikel.Omschrijving)
            Grid.SetColumn(voor, 1) : g.Children.Add(voor)

            ' Post and resource lines appear only for counts above zero; the total quantity line
            ' is always present and keeps at most three decimals with digit grouping.
            Dim ans = Kaart.CreateTextBlock(String.Join(Environment.NewLine, {If(k.Artikel.Posten > 0, VtF($"{k.Artikel.Posten} post{VerkoopTaal.PluralSuffix(k.Artikel.Posten, "en")}"), ""),
                                                                If(k.Artikel.Middelen > 0, VtF($"{k.Artikel.Middelen} middel{VerkoopTaal.PluralSuffix(k.Artikel.Middelen, "en")}"), ""),
                                                                VtF($"samen {k.Artikel.Hoeveelheid:#,##0.###}")}.Where(Function(x) x <> "")), "Muted")
            ans.FontSize = 11 : Grid.SetColumn(ans, 2) : g.Children.Add(ans)

            ' alternatief
            Dim keuze As New StackPanel With {.Spacing = 2}
            k.Tekst = New TextBlock With {.TextTrimming = TextTrimming.CharacterEllipsis}
            keuze.Children.Add(k.Tekst)
            pick._searchBox = New ZoekVak With {.Watermark = "Ander artikel zoeken: materiaal, arbeid, materieel, onderaanneming of element…"}

            ' Typed text and the cancellation argument go straight to the owning view's candidate
            ' fetch.
            pick._searchBox.Snel = Function(t, annuleer) Me._owner.FetchCandidatesAsync(t, annuleer)
            ' Each result arrives as Object and is converted to ElementKandidaat to render its
            ' description and a detail line.
            pick._searchBox.Weergave = Function(x)
                                           Dim h As ElementKandidaat = x
                                           Dim lijn As New StackPanel With {.Margin = New Thickness(4, 2), .MinWidth = 420}
                                           lijn.Children.Add(New TextBlock With {.Text = h.Omschrijving,
                                               .FontWeight = FontWeight.SemiBold, .TextTrimming = TextTrimming.CharacterEllipsis, .MaxWidth = 420})
                                           ' The unit is shown only when non-empty, and the cost
                                           ' price is left out whenever the owner has GeenKost
                                           ' set.
                                           lijn.Children.Add(New TextBlock With {.Text = $"{h.TypeNaam} · {h.Code}{If(h.Eenheid <> "", " · " & h.Eenheid, "")}{If(Me._owner.GeenKost, "", " · " & Fmt.Prijs(h.Kostprijs))}",
                                               .FontSize = 11, .Foreground = Thema.Borstel("#5F6773")})
                                           Return lijn
                                       End Function

            AddHandler pick._searchBox.Gekozen, AddressOf pick.OnPicked

            keuze.Children.Add(pick._searchBox) : Grid.SetColumn(keuze, 3) : g.Children.Add(keuze)

            ' Runs once while the row is built, after k.Vink and k.Tekst have been assigned on the
            ' choice.
            Me._toonNaar(k)
            Return g
        End Function

        ''' <summary>
        ''' Focus is requested on attachment to the visual tree, since the search input cannot take
        ''' focus before it is attached.
        ''' </summary>
        Friend Sub FocusSearchOnAttached(s As Object, e As VisualTreeAttachmentEventArgs)
            Me._searchInput.Focus()
        End Sub

    End Class

End Class
