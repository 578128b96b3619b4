' Supplies the figures and loading logic for the quote analysis window: a totals record per row
' that can be summed into its parents, a tree node type, handlers that open or close groups, a
' background cost-price check and loading of saved versions for comparison. Each handler changes
' shared fields such as _open, _alleGroepen, _prijsplan, _versieLijnen and the status strings,
' then calls Bouw to redraw from them. The async routines set busy flags so overlapping runs are
' refused, and they redraw at the end only while the window is still visible.
Imports System.Threading
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Controls.Primitives
Imports Avalonia.Controls.Documents
Imports Avalonia.Interactivity
Imports Avalonia.Layout
Imports Avalonia.Media
Imports Avalonia.Threading
Imports PrivoNix.App.Afdruk
Imports PrivoNix
Imports PrivoNix.Interfaces
Imports PrivoNix.Artikelen
Imports PrivoNix.Offertes
Imports PrivoNix.Documenten

Partial Public Class OfferteView
    Inherits UserControl

    Partial Private Class Analyse
        Inherits Window

        ''' <summary>
        ''' Sales, cost and hours for one row or a summed group, with sales and cost also split into
        ''' separate category pairs.
        ''' </summary>
        Private Class Cijfers
            Public Verkoop As Double
            Public Kost As Double
            Public Uren As Double
            Public VerkoopMat As Double
            Public KostMat As Double
            Public VerkoopArb As Double
            Public KostArb As Double
            Public VerkoopMatl As Double
            Public KostMatl As Double
            Public VerkoopOa As Double
            Public KostOa As Double
            Public Extra As Double
            Public Posten As Integer

            Public ReadOnly Property Winst As Double
                Get
                    Return Verkoop - Kost
                End Get
            End Property

            ''' <summary>
            ''' Nothing when there are no sales, which avoids dividing by zero; for example, Verkoop
            ''' 200 and Kost 150 give Winst 50 and Marge 25.
            ''' </summary>
            Public ReadOnly Property Marge As Double?
                Get
                    If Verkoop = 0 Then
                        Return Nothing
                    Else
                        Return Winst / Verkoop * 100
                    End If
                End Get
            End Property

            ''' <summary>
            ''' Adds every field of c into this instance, including Posten, so a parent's totals can
            ''' be built by calling Tel once for each child.
            ''' </summary>
            Public Sub Tel(c As Cijfers)
                Verkoop += c.Verkoop
                Kost += c.Kost
                Uren += c.Uren
                VerkoopMat += c.VerkoopMat
                KostMat += c.KostMat
                VerkoopArb += c.VerkoopArb
                KostArb += c.KostArb
                VerkoopMatl += c.VerkoopMatl
                KostMatl += c.KostMatl
                VerkoopOa += c.VerkoopOa
                KostOa += c.KostOa
                Extra += c.Extra
                Posten += c.Posten
            End Sub
        End Class

        ''' <summary>Knoop met niveau en cijfers — voor de boomweergave.</summary>
        Private Class Knoop
            Public Rij As OfferteRij
            Public Niveau As Integer
            ''' <summary>
            ''' ReadOnly and created with the node, so totals are added into it with Tel rather than
            ''' replaced.
            ''' </summary>
            Public ReadOnly Cijfers As New Cijfers()
            Public ReadOnly Kinderen As New List(Of Knoop)()
        End Class

        #Region "Gesloten/open groepering"

        ''' <summary>Alle titels en groepen openklappen.</summary>
        Private Sub ExpandTitleRows(s As Object, e As RoutedEventArgs)
            ' Marks as open every title row and every row whose Titel is "S"; rows that are
            ' already open are added again.
            For Each t In _scherm._rijen.Where(Function(k) k.Lijn.IsTitel OrElse k.Lijn.Titel = "S")
                _open.Add(Sleutel(t))
            Next
            Bouw()
        End Sub

        Private Sub CollapseAll(s As Object, e As RoutedEventArgs)
            _open.Clear() : Bouw()
        End Sub

        Private Sub ToggleAllGroups(s As Object, e As RoutedEventArgs)
            _alleGroepen = Not _alleGroepen
            Bouw()
        End Sub

        #End Region

        #Region "Prijsvoorstel"

        ''' <summary>
        ''' Id 0 means the row has no group, so it never counts as an unnamed group.
        ''' </summary>
        Private Function IsUnnamedGroup(id As Integer) As Boolean
            Return id <> 0 AndAlso Not _groepNamen.ContainsKey(id)
        End Function

        Private Function IsLowMargin(p As (OfferteRij, Cijfers)) As Boolean
            ' Rows without sales are skipped because their Marge is Nothing.
            Return p.Item2.Verkoop <> 0 AndAlso IsLaag(p.Item2.Marge, p.Item2.Winst)
        End Function

        Private Sub ReportPriceProgress(i As Integer, n As Integer)
            ' The progress label may not exist yet, so the update is skipped until it does.
            If _prijsVoortgang IsNot Nothing Then
                _prijsVoortgang.Text = VertaalFuncties.VtF($"Kostprijzen ophalen uit de bibliotheek… {i} van {n} posten")
            End If
        End Sub

        Private Async Sub Nakijken()
            ' Refuses a second run while one is still busy.
            If _prijsBezig Then Return
            _prijsBezig = True
            _prijsFout = ""
            _prijsMelding = ""
            _prijsStop = New CancellationTokenSource()
            ' The local copy keeps this run tied to its own token source.
            Dim stopBron = _prijsStop
            ' Redraws before the await so the busy state and cleared messages show at once.
            Bouw()
            Try
                ' Only post rows are priced, and progress is reported as, for example, "3 van 10
                ' posten".
                Dim plan = Await _scherm.PrijsplanAsync(_scherm._rijen.Where(Function(x) x.Lijn.IsPost).ToList(), New HashSet(Of Integer) From {1, 2, 3, 4, 5}, False, True, AddressOf ReportPriceProgress, stopBron.Token)
                _prijsplan = plan.Item1
                _prijsNietGevonden = plan.Item2
                _prijsTijd = DateTime.Now
            Catch ex As OperationCanceledException
                ' A cancelled run is reported as a notice rather than as an error.
                _prijsMelding = "Gestopt."
            Catch ex As Exception
                _prijsFout = ex.Message
            Finally
                ' Cleared before the final redraw so the window no longer shows the busy state.
                _prijsBezig = False
            End Try
            If IsVisible Then Bouw()
        End Sub

        #End Region

        #Region "Versies"

        Private Function IsCurrentVersion(v As DocumentVersie) As Boolean
            Return v.Id = _versieId
        End Function

        ''' <summary>Haalt de bewaarde versies van de offerte op en laadt er standaard één.</summary>
        Private Async Sub LaadVersies()
            If _versiesBezig Then Return
            _versiesBezig = True
            Try
                _versies = Await _scherm._diensten.Versies.LijstAsync("offerte", _scherm._id)
                If _versies.Count > 0 Then
                    ' With unsaved changes or only one saved version, the first version is
                    ' compared; otherwise the second one is.
                    Dim versie = If(_scherm._gewijzigd OrElse _versies.Count = 1, _versies(0), _versies(1))
                    Await LaadVersie(versie.Id)
                    ' LaadVersie already redraws, so the redraw below is skipped; Finally still
                    ' clears the busy flag.
                    Return
                End If
            Catch ex As Exception
                _versieFout = ex.Message
                ' An empty list after a failure lets the window show no versions instead of the
                ' previous list.
                _versies = New List(Of DocumentVersie)()
            Finally
                _versiesBezig = False
            End Try
            If IsVisible Then Bouw()
        End Sub

        ''' <summary>Een andere versie gekozen om mee te vergelijken: die laden.</summary>
        Private Async Sub VersieAangepast(s As Object, e As SelectionChangedEventArgs)
            Dim i = DirectCast(s, ComboBox).SelectedIndex
            ' SelectedIndex is -1 when nothing is selected, and the range check prevents indexing
            ' past the list.
            If i >= 0 AndAlso i < _versies.Count Then Await LaadVersie(_versies(i).Id)
        End Sub

        Private Async Function LaadVersie(id As Long) As Task
            _versieId = id
            ' Cleared before the await so a redraw during loading shows no old lines; after a
            ' failure the lines stay Nothing.
            _versieLijnen = Nothing
            Try
                _versieLijnen = Await _scherm._diensten.Versies.OfferteLijnenAsync(_scherm._id, id)
            Catch ex As Exception
                _versieFout = ex.Message
            End Try
            If IsVisible Then Bouw()
        End Function

        #End Region

    End Class
End Class
