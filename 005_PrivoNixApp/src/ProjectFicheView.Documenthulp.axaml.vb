' Nested helper classes hold the state that event handlers and deferred view factories in
' ProjectFicheView need, each exposing one small method to hand over as a delegate. Several open a
' document through the owning view's OpenDocument, or build a document or relation view from the
' shared _diensten. CockpitContext decides which documents count as recent, NextStepsContext adds
' notice rows with optional action buttons, and TabHeaderMatcher finds a tab by its header text.
' Public fields are set after construction, so each object must be filled in before its method
' runs.
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Controls.Primitives
Imports Avalonia.Layout
Imports Avalonia.Media
Imports Avalonia.Interactivity
Imports Avalonia.Input
Imports PrivoNix.Documenten
Imports PrivoNix.Projecten

Partial Public Class ProjectFicheView
    Inherits UserControl
    Implements IHerkenbaar, ILaadbaar

    Partial Friend NotInheritable Class DocumentsClosure

        Friend Sub OpenSelectedDocument()
            ' TryCast gives Nothing when no row is selected or the selection is not a
            ' ProjectDocument, and that Nothing is passed on to OpenDocument unchanged.
            Owner.OpenDocument(TryCast(DocumentGrid.SelectedItem, ProjectDocument))
        End Sub

        Friend Sub OnTapped(s As Object, e As TappedEventArgs)
            ' The tap's sender and arguments are ignored; any tap only triggers the stored Refresh
            ' delegate.
            Refresh.Invoke()
        End Sub
    End Class

    Friend NotInheritable Class DocumentOpener
        Public Document As ProjectDocument
        Public Owner As ProjectFicheView

        ''' <summary>
        ''' Each factory builds a view for the same Document.Nummer, so Document and Owner must be
        ''' set before any of them is called.
        ''' </summary>
        Friend Function CreateInvoiceView() As Control
            Return VerkoopdocumentView.Factuur(Owner._diensten, Document.Nummer, FactuurSoort.Algemeen)
        End Function

        Friend Function CreateAdvanceInvoiceView() As Control
            Return VerkoopdocumentView.Factuur(Owner._diensten, Document.Nummer, FactuurSoort.Voorschot)
        End Function

        Friend Function CreateDeliveryNoteView() As Control
            Return VerkoopdocumentView.Leveringsbon(Owner._diensten, Document.Nummer)
        End Function

        Friend Function CreateWorkOrderView() As Control
            Return VerkoopdocumentView.Werkbon(Owner._diensten, Document.Nummer)
        End Function

        Friend Function CreateQuoteView() As Control
            Return VerkoopdocumentView.Offerte(Owner._diensten, Document.Nummer)
        End Function

        Friend Function CreateOfferView() As Control
            ' Unlike the VerkoopdocumentView factories, offers and purchase orders use their own
            ' view types with fixed extra arguments.
            Return New OfferteView(Owner._diensten, Document.Nummer, False)
        End Function

        Friend Function CreatePurchaseOrderView() As Control
            Return New BestelbonView(Owner._diensten, Document.Nummer, 0, "")
        End Function

        Friend Function CreateOrderConfirmationView() As Control
            Return VerkoopdocumentView.Orderbevestiging(Owner._diensten, Document.Nummer)
        End Function

        Friend Function CreatePreparationView() As Control
            Return VerkoopdocumentView.Werkvoorbereiding(Owner._diensten, Document.Nummer)
        End Function
    End Class

    Friend NotInheritable Class CockpitContext
        Public Score As DataFunc(Of ProjectDocument, Integer)
        Public Fiche As ProjectFicheView

        ''' <summary>
        ''' Only Score is copied; Fiche stays Nothing until it is assigned separately.
        ''' </summary>
        Public Sub New(other As CockpitContext)
            If other IsNot Nothing Then
                Score = other.Score
            End If
        End Sub

        ''' <summary>
        ''' A score of 9 or more always gives False. Below 9, a running document with a date is
        ''' recent only if that date is at most six months old; every other case gives True.
        ''' Example: score 3, "Lopend", dated eight months ago gives False; the same document
        ''' without a date gives True.
        ''' </summary>
        Friend Function IsRecent(d As ProjectDocument) As Boolean
            If Score.Invoke(d) < 9 Then
                If d.Toestand = "Lopend" Then
                    If d.Datum.HasValue Then
                        Return Date.Compare(d.Datum.Value, Date.Today.AddMonths(-6)) >= 0
                    End If
                End If
                Return True
            End If
            Return False
        End Function
    End Class

    Friend NotInheritable Class DocumentOpenHandler
        Public Document As ProjectDocument
        Public Context As CockpitContext

        ''' <summary>
        ''' Only Document is copied; Context must be assigned before Open is called, since Open
        ''' reaches the view through Context.Fiche.
        ''' </summary>
        Public Sub New(other As DocumentOpenHandler)
            If other IsNot Nothing Then
                Document = other.Document
            End If
        End Sub

        Friend Sub Open()
            Context.Fiche.OpenDocument(Document)
        End Sub
    End Class

    Friend NotInheritable Class ActionClickHandler
        Public OnClick As Action

        Friend Sub HandleClick(o As Object, e As RoutedEventArgs)
            OnClick.Invoke()
        End Sub
    End Class

    Friend NotInheritable Class NextStepsContext
        Public Container As StackPanel
        Public Document As ProjectDocument
        Public Card As ProjectKort
        Public Owner As ProjectFicheView

        Friend Sub AddNoticeRow(tekst As String, knop As String, actie As Action)
            Dim handler As New ActionClickHandler()
            handler.OnClick = actie
            ' Text fills the star column and the optional button sizes to its content in the Auto
            ' column.
            Dim rij As New Grid() With {.ColumnDefinitions = New ColumnDefinitions("*,Auto")}
            Dim tekstBlok As New TextBlock() With {.Text = tekst, .TextWrapping = TextWrapping.Wrap}
            tekstBlok.VerticalAlignment = VerticalAlignment.Center
            tekstBlok.FontSize = 12.5
            rij.Children.Add(tekstBlok)
            ' With an empty button label or no action the row shows only the text.
            If knop <> "" AndAlso handler.OnClick IsNot Nothing Then
                Dim knopControl As New Button()
                knopControl.Content = knop
                knopControl.Margin = New Thickness(12, 0, 0, 0)
                knopControl.VerticalAlignment = VerticalAlignment.Center
                knopControl.Classes.Add("Secondary")
                ' The handler object keeps the action so the click invokes it later.
                AddHandler knopControl.Click, AddressOf handler.HandleClick
                Grid.SetColumn(knopControl, 1)
                rij.Children.Add(knopControl)
            End If
            Container.Children.Add(rij)
        End Sub

        Friend Sub OpenCard()
            Owner.OpenDocument(Document)
        End Sub

        Friend Sub ShowBestelbon()
            ' The lambda lets GaMetTerug build the view when it needs it; the view receives an
            ' empty number, 0 and the card's Id.
            Owner._diensten.GaMetTerug(Function() New BestelbonView(Owner._diensten, "", 0, Card.Id), Owner)
        End Sub

        Friend Sub ShowRelatie()
            Owner._diensten.GaMetTerug(Function() New RelatieFicheView(Owner._diensten, Card.KlantId, "", ""), Owner)
        End Sub
    End Class

    Friend NotInheritable Class TabHeaderMatcher
        Public HeaderText As String

        Friend Function MatchesHeader(x As TabItem) As Boolean
            ' The header is read through Vertaalhaak.Nederlands and compared exactly with
            ' HeaderText.
            Return CStr(Vertaalhaak.Nederlands(x, HeaderedContentControl.HeaderProperty)) = HeaderText
        End Function
    End Class

End Class
