' Holds small helper classes that carry state for the quote view's event handlers and async loads.
' They cache fetched posts and lines, match elements by composition id, and shift a line's extra
' cost by a delta. They also load standard texts into a text box, pick and open a Word document,
' and edit and save standard texts. Each helper is filled through public fields by the caller, and
' most hold an Owner reference to the view, whose services, id, offer and message label they use.
' Copy constructors carry state across but never copy Owner, so it must be assigned afterwards.
Imports System.Diagnostics
Imports Avalonia.Controls
Imports Avalonia.Interactivity
Imports Avalonia.Platform.Storage
Imports PrivoNix.Offertes

Partial Public Class OfferteView
    Inherits UserControl
    Implements IHerkenbaar, ILaadbaar

    ''' <summary>
    ''' Memoizes post and line lookups so that repeated requests for the same key reach the service
    ''' only once.
    ''' </summary>
    Friend NotInheritable Class PostLoadContext
        ''' <summary>
        ''' A Nothing result is stored too, so TryGetValue finds it later and a missing post is not
        ''' fetched again.
        ''' </summary>
        Public PostCache As Dictionary(Of (Integer, Integer), NieuwePost)
        Public LijnCache As Dictionary(Of Integer, OfferteLijn)
        Public PostFetcher As Func(Of Integer, Integer, Task(Of NieuwePost))
        Public Owner As OfferteView

        ''' <summary>
        ''' Assigns the same dictionary instances, so the copies share one cache. Without a source,
        ''' the caches stay Nothing and must be set before loading, or TryGetValue fails.
        ''' </summary>
        Public Sub New(other As PostLoadContext)
            If other IsNot Nothing Then
                PostCache = other.PostCache
                LijnCache = other.LijnCache
                PostFetcher = other.PostFetcher
            End If
        End Sub

        ''' <summary>
        ''' On a miss it calls the service with the owner's id and the offer's language. For
        ''' example, the first call with (1, 5) fetches and stores the post, and the second call
        ''' with (1, 5) returns the stored one.
        ''' </summary>
        Friend Async Function LoadPostAsync(type As Integer, id As Integer) As Task(Of NieuwePost)
            Dim nieuwePost As NieuwePost = Nothing
            If Not PostCache.TryGetValue((type, id), nieuwePost) Then
                nieuwePost = Await Owner._diensten.Offertes.NieuwePostAsync(Owner._id, type, id, Owner._offerte.Taal)
                PostCache((type, id)) = nieuwePost
            End If
            Return nieuwePost
        End Function

        ''' <summary>
        ''' Goes through PostFetcher with type 2 rather than through LoadPostAsync, so the caller
        ''' decides how posts are obtained. A Nothing post caches a Nothing line.
        ''' </summary>
        Friend Async Function LoadLijnAsync(id As Integer) As Task(Of OfferteLijn)
            Dim lijn As OfferteLijn = Nothing
            If Not LijnCache.TryGetValue(id, lijn) Then
                Dim nieuwePost = Await PostFetcher(2, id)
                lijn = nieuwePost?.Lijn
                LijnCache(id) = lijn
            End If
            Return lijn
        End Function
    End Class

    ''' <summary>
    ''' Carries a line so that MatchesComposition can be passed as a one-argument predicate.
    ''' </summary>
    Friend NotInheritable Class LijnCompositionMatcher
        Public Lijn As OfferteLijn

        Public Sub New(other As LijnCompositionMatcher)
            If other IsNot Nothing Then
                Lijn = other.Lijn
            End If
        End Sub

        ''' <summary>
        ''' True only when the element's CompositionId equals the line's.
        ''' </summary>
        Friend Function MatchesComposition(m As ElementMiddel) As Boolean
            ' Lijn must be set before this is called.
            Return m.CompositionId = Lijn.CompositionId
        End Function
    End Class

    ''' <summary>
    ''' Same predicate as LijnCompositionMatcher but without a copy constructor.
    ''' </summary>
    Friend NotInheritable Class KoppelContext
        Public Lijn As OfferteLijn

        Friend Function MatchesComposition(m As ElementMiddel) As Boolean
            ' Lijn must be set before this is called.
            Return m.CompositionId = Lijn.CompositionId
        End Function
    End Class

    ''' <summary>
    ''' Applies a change in a value to a line's ExtraKost as a difference rather than an absolute
    ''' value, so that other contributions to ExtraKost stay in place.
    ''' </summary>
    Friend NotInheritable Class ExtraKostAdjuster
        Public NewValue As Double
        Public OldValue As Double

        Public Sub New(other As ExtraKostAdjuster)
            If other IsNot Nothing Then
                NewValue = other.NewValue
                OldValue = other.OldValue
            End If
        End Sub

        Friend Sub AdjustExtraKost(x As OfferteLijn)
            ' For example, with ExtraKost 10, OldValue 2 and NewValue 5, the value 13 is passed to
            ' Offerteberekening.R with 6.
            x.ExtraKost = Offerteberekening.R(x.ExtraKost + (NewValue - OldValue), 6)
        End Sub
    End Class

    Friend NotInheritable Class StandaardtekstLoader
        Public Eind As Boolean
        Public TekstVak As TextBox
        Public Owner As OfferteView

        ''' <summary>
        ''' Sends Eind and the current text to the owner. A Nothing result leaves the text box as it
        ''' was.
        ''' </summary>
        Friend Async Sub OnLoadStandaardtekstClicked(afzender As Object, e As RoutedEventArgs)
            Dim tekst As String = Await Owner.StandaardtekstenAsync(Eind, TekstVak.Text)
            If tekst IsNot Nothing Then
                TekstVak.Text = tekst
            End If
        End Sub
    End Class

    ' Besturing Word-link:
    Friend NotInheritable Class DocumentPathPicker
        Public PathBox As TextBox
        Public Owner As OfferteView

        ''' <summary>
        ''' Trims the path. An empty or non-existent path only writes a message to the owner's
        ''' _melding label, and opening stops there.
        ''' </summary>
        Friend Sub OnOpenDocumentClicked(s As Object, e As RoutedEventArgs)
            Dim naam As String = If(PathBox.Text, "").Trim()
            If naam = "" OrElse Not System.IO.File.Exists(naam) Then
                Owner._melding.Text = If(naam = "", "Er is geen Word-document gekozen.", VertaalFuncties.VtF($"{naam} is niet te vinden vanaf deze pc."))
                Return
            End If
            ' UseShellExecute is needed so that a document path, not an executable, opens in its
            ' associated program.
            Process.Start(New ProcessStartInfo(naam) With {.UseShellExecute = True})
        End Sub

        ''' <summary>
        ''' Does nothing when the owner has no top-level. The picker allows one file of type .doc,
        ''' .docx or .rtf.
        ''' </summary>
        Friend Async Sub OnPickDocumentClicked(s As Object, e As RoutedEventArgs)
            Dim view = TopLevel.GetTopLevel(Owner)
            If view IsNot Nothing Then
                ' Bestanden presenteren ter keuze
                Dim files = Await view.StorageProvider.OpenFilePickerAsync(New FilePickerOpenOptions With {
                .Title = "Word-document",
                .AllowMultiple = False,
                .FileTypeFilter = New FilePickerFileType() {
                    New FilePickerFileType("Word") With {.Patterns = New String() {"*.doc", "*.docx", "*.rtf"}}}})
                ' If nothing is chosen or there is no local path, the result is Nothing and the
                ' box is left alone. A 130-character path is cut to its first 100 characters.
                Dim path = files?.FirstOrDefault()?.TryGetLocalPath()
                If Not String.IsNullOrEmpty(path) Then
                    PathBox.Text = If(path.Length > 100, path.Substring(0, 100), path)
                End If
            End If
        End Sub
    End Class

    Partial Friend NotInheritable Class DeleteStandardTextHandler
        ''' <summary>
        ''' Mirrors the list selection. When it is Nothing, saving creates a new text with Id 0.
        ''' </summary>
        Public SelectedStandaardtekst As Standaardtekst
        Public StandaardtekstList As ListBox
        Public OmschrijvingBox As TextBox
        Public TekstBox As TextBox
        Public Standaardteksten As List(Of Standaardtekst)
        Public Eind As Boolean
        Public DefaultTekst As String
        Public SavedCallback As Func(Of Integer, Task)
        Public StatusText As TextBlock
        Public Owner As OfferteView

        Public Sub New(other As DeleteStandardTextHandler)
            If other IsNot Nothing Then
                SelectedStandaardtekst = other.SelectedStandaardtekst
                StandaardtekstList = other.StandaardtekstList
                OmschrijvingBox = other.OmschrijvingBox
                TekstBox = other.TekstBox
                Standaardteksten = other.Standaardteksten
                Eind = other.Eind
                DefaultTekst = other.DefaultTekst
                SavedCallback = other.SavedCallback
                StatusText = other.StatusText
            End If
        End Sub

        ''' <summary>
        ''' Clearing the selection empties both boxes.
        ''' </summary>
        Friend Sub OnSelectionChanged(s As Object, e As SelectionChangedEventArgs)
            SelectedStandaardtekst = TryCast(StandaardtekstList.SelectedItem, Standaardtekst)

            OmschrijvingBox.Text = If(SelectedStandaardtekst?.Omschrijving, "")
            TekstBox.Text = If(SelectedStandaardtekst?.Tekst, "")
        End Sub

        ''' <summary>
        ''' Clears the selection and both boxes so that the next save creates a new text. Focus goes
        ''' to the description.
        ''' </summary>
        Friend Sub OnNewClicked(s As Object, e As RoutedEventArgs)
            StandaardtekstList.SelectedItem = Nothing
            SelectedStandaardtekst = Nothing
            OmschrijvingBox.Text = ""
            TekstBox.Text = ""
            OmschrijvingBox.Focus()
        End Sub

        ''' <summary>
        ''' Like New, but TekstBox is filled with DefaultTekst instead of being emptied.
        ''' </summary>
        Friend Sub OnResetClicked(s As Object, e As RoutedEventArgs)
            StandaardtekstList.SelectedItem = Nothing
            SelectedStandaardtekst = Nothing
            OmschrijvingBox.Text = ""
            TekstBox.Text = DefaultTekst
            OmschrijvingBox.Focus()
        End Sub

        ''' <summary>
        ''' Reloads the list for Eind and selects the item with the given id. If no item matches,
        ''' nothing is selected. For example, after a save returns id 7, text 7 is selected.
        ''' </summary>
        Friend Async Function LoadStandaardtekstenAsync(id As Integer) As Task
            Standaardteksten = Await Owner._diensten.Offertes.StandaardtekstenAsync(Eind)
            StandaardtekstList.ItemsSource = Standaardteksten
            StandaardtekstList.SelectedItem = Standaardteksten.FirstOrDefault(Function(st) st.Id = id)
        End Function

        ''' <summary>
        ''' Id 0 is sent when nothing is selected. The returned id goes to SavedCallback, whose
        ''' signature matches LoadStandaardtekstenAsync. Failures in the service or in the callback
        ''' show the translated "Niet bewaard: " prefix with the message.
        ''' </summary>
        Friend Async Sub OnSaveClicked(s As Object, e As RoutedEventArgs)
            Try
                Dim tekstId = Await Owner._diensten.Offertes.BewaarStandaardtekstAsync(Eind, New Standaardtekst With
                    {.Id = If(SelectedStandaardtekst?.Id, 0), .Omschrijving = OmschrijvingBox.Text, .Tekst = TekstBox.Text})

                ' The success text is set only after the callback has finished.
                Await SavedCallback(tekstId)
                StatusText.Text = "Bewaard, ook in TALTENIX."
            Catch exc As Exception
                StatusText.Text = VertaalFuncties.Vt("Niet bewaard: ") & exc.Message
            End Try
        End Sub
    End Class
End Class
