' Drives the import assistant's preview and column pickers for a measurement sheet, plus small
' capture classes whose fields hold state for event handlers and LINQ predicates. After a
' worksheet is chosen, the recognizer's column mapping feeds both the picker strip and the preview
' rows. Every picker change rewrites that shared mapping and then calls RefreshAction. Option
' classes store checkbox changes through a delegate or the company settings. Other classes decide
' which posts share an article and copy chosen values between them, or build menu items whose
' clicks await a Func(Of Task), one of which exports the offer to a document target.
Imports Avalonia.Controls
Imports Avalonia.Interactivity
Imports Avalonia.Layout
Imports Avalonia.Media

Partial Public Class OfferteView
    Inherits UserControl
    Implements ILaadbaar, IHerkenbaar


#Region "Importassistentie"

    ''' <summary>Het werkblad, de herkende kolommen en de besturingselementen van de importassistent.</summary>
    Partial Friend NotInheritable Class ImportPanel

        ''' <summary>Vult de rijen en het aantal per soort opnieuw vanuit het werkblad.</summary>
        Friend Sub RefreshPreview()
            ' Lijnen reads the sheet rows through the recognizer's current column mapping, so a
            ' changed mapping shows up in the preview on the next refresh.
            Dim lijnen As List(Of PrivoNix.Offertes.MeetstaatLijn) = PrivoNix.Offertes.Meetstaat.Lijnen(Sheet.Rijen, MeetstaatRecognizer)
            ' Rows is replaced with a new list rather than edited, and the grid is pointed at that
            ' new list.
            Rows = lijnen.Select(Function(l As PrivoNix.Offertes.MeetstaatLijn) New ImportRij(l)).ToList()
            Grid.ItemsSource = Rows
            ' The counter is built once, but it reads the Rows field each time it is called, so
            ' the cached delegate still counts the list built by the latest refresh.
            If CachedKindCounter Is Nothing Then
                CachedKindCounter = Function(s As String)
                                        Dim filter As New KindFilter(Nothing)
                                        filter.Kind = s
                                        Return Rows.Where(AddressOf filter.MatchesKind).Count()
                                    End Function
            End If
            Dim aantal As StringMapper(Of String, Integer) = CachedKindCounter
            ' The kind codes T, S, P and X are counted separately; for example, 2 titles and 5
            ' posts give "2 titels · 0 subtitels · 5 posten · 0 tekstlijnen".
            Dim tekst As String = VertaalFuncties.VtF($"{aantal("T")} titels · {aantal("S")} subtitels · {aantal("P")} posten · {aantal("X")} tekstlijnen")
            ' The remark count is appended only when at least one line has a non-empty Opmerking;
            ' otherwise nothing is added to the status text.
            Dim opmerkingen As String = If(Rows.Any(Function(r As ImportRij) r.Lijn.Opmerking <> ""),
                VertaalFuncties.VtF($" · {Rows.Where(Function(r As ImportRij) r.Lijn.Opmerking <> "").Count()} met een opmerking"),
                "")
            StatusText.Text = tekst & opmerkingen
            ' The number checkbox and the remark column box appear only while some column is
            ' mapped to that field, so they update after each picker change.
            NummerVink.IsVisible = MeetstaatRecognizer.Kolommen.Contains(PrivoNix.Offertes.MeetstaatVeld.Nummer)
            OpmerkingColumnBox.IsVisible = MeetstaatRecognizer.Kolommen.Contains(PrivoNix.Offertes.MeetstaatVeld.Opmerking)
        End Sub

        ''' <summary>
        ''' Gives the same count as the cached counter, using a fresh filter on each call.
        ''' </summary>
        Friend Function CountByKind(s As String) As Integer
            Dim filter As New KindFilter(Nothing)
            filter.Kind = s
            Return Rows.Where(AddressOf filter.MatchesKind).Count()
        End Function

        ''' <summary>Vult de strook met een keuzevak per kolom; een aangeduid veld staat in het vet.</summary>
        Friend Sub BuildColumnPickers()
            ' Both collections are cleared together so that position c in ColumnPickers stays the
            ' picker for column c, which OnFieldSelectionChanged relies on when it resets other
            ' columns.
            KolomPaneel.Children.Clear()
            ColumnPickers.Clear()
            ' A KopRij below zero means no header row was found, and in that case every column
            ' gets a generated name.
            Dim kop As String() = If(MeetstaatRecognizer.KopRij >= 0, Sheet.Rijen(MeetstaatRecognizer.KopRij), Nothing)
            ' A single index object is shared by all pickers and advanced by the loop, so its
            ' Index is only correct during the current iteration.
            Dim kolom As New ColumnIndexCapture(Nothing)
            kolom.Owner = Me
            Dim laatste As Integer = MeetstaatRecognizer.Kolommen.Count - 1
            kolom.Index = 0
            Dim keuze As ColumnPickerCapture = Nothing
            Do While kolom.Index <= laatste
                ' The copy constructor carries over the previous picker and index, but both are
                ' overwritten below for this column.
                keuze = New ColumnPickerCapture(keuze)
                keuze.Capture = kolom
                ' The column index is copied into the capture here because the shared Index keeps
                ' moving; the handler later needs the value it had for this column.
                keuze.ColumnIndex = keuze.Capture.Index
                ' When the header cell is missing or empty, a letter name is used: index 2 gives
                ' "Kolom C", and the Min with 25 makes every column from index 25 onward read
                ' "Kolom Z".
                Dim naam As String = If(kop IsNot Nothing AndAlso keuze.Capture.Index < kop.Length AndAlso kop(keuze.Capture.Index) <> "",
                    kop(keuze.Capture.Index),
                    VertaalFuncties.VtF($"Kolom {ChrW(65 + Math.Min(keuze.Capture.Index, 25))}"))
                Dim paneel As New StackPanel() With {.Spacing = 2, .Width = 150, .Margin = New Avalonia.Thickness(0, 0, 8, 6)}
                ' Names longer than 22 characters are cut to 21 characters plus an ellipsis. The
                ' full name, and whether the column was recognized by header or by content, goes
                ' in the tooltip.
                Dim label As TextBlock = Kaart.CreateTextBlock(If(naam.Length > 22, naam.Substring(0, 21) & "…", naam), New String() {"FieldLabel"})
                ToolTip.SetTip(label, naam & If(MeetstaatRecognizer.Waarom(keuze.Capture.Index) = "kop", " · herkend op de titel",
                    If(MeetstaatRecognizer.Waarom(keuze.Capture.Index) = "inhoud", " · herkend op de inhoud", "")))
                paneel.Children.Add(label)
                ' SelectedIndex is the position in VeldNamen of the field currently mapped to this
                ' column, found by the shared capture while its Index still equals this column.
                keuze.Picker = New ComboBox() With {
                    .ItemsSource = VeldNamen.Select(Function(v As (PrivoNix.Offertes.MeetstaatVeld, String)) v.Item2).ToList(),
                    .HorizontalAlignment = HorizontalAlignment.Stretch,
                    .SelectedIndex = Array.FindIndex(VeldNamen, AddressOf keuze.Capture.MatchesColumnField)}
                ' A column that already has a field other than Geen starts in semibold, matching
                ' what the handler sets after a change.
                If MeetstaatRecognizer.Kolommen(keuze.Capture.Index) <> PrivoNix.Offertes.MeetstaatVeld.Geen Then
                    keuze.Picker.FontWeight = FontWeight.SemiBold
                End If
                ' The handler is bound to this iteration's capture, so each picker updates its own
                ' column.
                AddHandler keuze.Picker.SelectionChanged, AddressOf keuze.OnFieldSelectionChanged
                ColumnPickers.Add(keuze.Picker)
                paneel.Children.Add(keuze.Picker)
                KolomPaneel.Children.Add(paneel)
                kolom.Index += 1
            Loop
            ' The header row is shown 1-based: a KopRij of 0 is reported as row 1.
            HeaderText.Text = If(MeetstaatRecognizer.KopRij >= 0,
                VertaalFuncties.VtF($"Kopregel gevonden op rij {MeetstaatRecognizer.KopRij + 1}; de kolommen zijn herkend en hieronder aan te passen. Een titel of post die verkeerd herkend is, pas je aan in de kolom Soort."),
                "Geen kopregel gevonden: de kolommen zijn herkend op hun inhoud. Kijk ze na.")
            ' The preview is refreshed once after all pickers are built, so it matches the mapping
            ' they show.
            RefreshAction()
        End Sub

        Friend Sub SelectWorksheet()
            ' Recognition and the follow-up step run only when the selected item is a worksheet.
            Sheet = TryCast(WerkbladKeuze.SelectedItem, Tabelbestand.Werkblad)
            If Sheet IsNot Nothing Then
                MeetstaatRecognizer = PrivoNix.Offertes.Meetstaat.Herken(Sheet.Rijen)
                NaWerkbladKeuze()
            End If
        End Sub

        Friend Sub OnPickerChanged(s As Object, e As SelectionChangedEventArgs)
            PickerChanged()
        End Sub
    End Class

    ''' <summary>
    ''' Holds the kind to compare, so MatchesKind can be passed as a predicate via AddressOf.
    ''' </summary>
    Private NotInheritable Class KindFilter
        Public Kind As String

        Public Sub New(other As KindFilter)
            If other IsNot Nothing Then
                Kind = other.Kind
            End If
        End Sub

        ''' <summary>
        ''' The comparison is exact and case-sensitive against the line's Soort.
        ''' </summary>
        Friend Function MatchesKind(r As ImportRij) As Boolean
            Return r.Lijn.Soort = Kind
        End Function
    End Class

    ''' <summary>
    ''' Lets Array.FindIndex compare VeldNamen entries with the owner's mapping for the column at
    ''' Index.
    ''' </summary>
    Friend NotInheritable Class ColumnIndexCapture
        Public Index As Integer
        Public Owner As ImportPanel

        Public Sub New(other As ColumnIndexCapture)
            If other IsNot Nothing Then
                Index = other.Index
            End If
        End Sub

        Friend Function MatchesColumnField(v As (PrivoNix.Offertes.MeetstaatVeld, String)) As Boolean
            Return v.Item1 = Owner.MeetstaatRecognizer.Kolommen(Index)
        End Function
    End Class

    ''' <summary>
    ''' Holds what one picker's SelectionChanged handler needs: the picker itself, its fixed column
    ''' and the owner reached through Capture.
    ''' </summary>
    Friend NotInheritable Class ColumnPickerCapture
        Public Picker As ComboBox
        Public ColumnIndex As Integer
        Public Capture As ColumnIndexCapture

        Public Sub New(other As ColumnPickerCapture)
            If other IsNot Nothing Then
                Picker = other.Picker
                ColumnIndex = other.ColumnIndex
            End If
        End Sub

        ''' <summary>Een veld hoort bij één kolom: een andere kolom met hetzelfde veld wordt weer niet-aangeduid.</summary>
        Friend Sub OnFieldSelectionChanged(s As Object, e As SelectionChangedEventArgs)
            ' A SelectedIndex of -1 is treated as the first VeldNamen entry, so the handler always
            ' has a field to write.
            Dim veld As PrivoNix.Offertes.MeetstaatVeld = VeldNamen(Math.Max(0, Picker.SelectedIndex)).Item1
            ' Only a real field must be unique. Example: if column 1 holds a field and the user
            ' picks that field on column 3, column 1 is set to Geen and its picker moves to the
            ' first entry, which raises that picker's own SelectionChanged as well.
            If veld <> PrivoNix.Offertes.MeetstaatVeld.Geen Then
                For c As Integer = 0 To Capture.Owner.MeetstaatRecognizer.Kolommen.Count - 1
                    If c <> ColumnIndex AndAlso Capture.Owner.MeetstaatRecognizer.Kolommen(c) = veld Then
                        Capture.Owner.MeetstaatRecognizer.Kolommen(c) = PrivoNix.Offertes.MeetstaatVeld.Geen
                        Capture.Owner.ColumnPickers(c).SelectedIndex = 0
                    End If
                Next
            End If
            ' The chosen field is written after any duplicates are cleared, and RefreshAction then
            ' rebuilds the preview from the new mapping.
            Capture.Owner.MeetstaatRecognizer.Kolommen(ColumnIndex) = veld
            Picker.FontWeight = If(veld <> PrivoNix.Offertes.MeetstaatVeld.Geen, FontWeight.SemiBold, FontWeight.Normal)
            Capture.Owner.RefreshAction()
        End Sub
    End Class

    ''' <summary>
    ''' Used as a predicate that finds candidates whose Code equals the line's Artikelnummer,
    ''' ignoring case.
    ''' </summary>
    Friend NotInheritable Class ArticleMatchCapture
        Public Line As PrivoNix.Offertes.MeetstaatLijn

        Public Sub New(other As ArticleMatchCapture)
            If other IsNot Nothing Then
                Line = other.Line
            End If
        End Sub

        Friend Function MatchesArticle(x As PrivoNix.Beheer.ElementKandidaat) As Boolean
            Return String.Equals(x.Code, Line.Artikelnummer, StringComparison.OrdinalIgnoreCase)
        End Function
    End Class
#End Region

#Region "Opties"

    Friend NotInheritable Class ArticleChoiceHandler
        Public SearchBox As ZoekVak
        Public Rij As OfferteRij
        Public View As OfferteView

        ''' <summary>
        ''' The search box is cleared before awaiting; DirectCast throws if the chosen item is not
        ''' an ElementKandidaat.
        ''' </summary>
        Friend Async Sub HandleArticleChosen(x As Object)
            SearchBox.Leeg()
            Await View.OnderbouwAsync(Rij, DirectCast(x, PrivoNix.Beheer.ElementKandidaat))
        End Sub
    End Class

    Friend NotInheritable Class OptionsCapture
        Public StatusText As TextBlock
        Public OptionStore As NameValueAction(Of String, Boolean)
        Public SameArticlesPanel As StackPanel
        Public StatusToggle As CheckBox
        Public View As OfferteView

        Public Sub New(other As OptionsCapture)
            If other IsNot Nothing Then
                StatusText = other.StatusText
                OptionStore = other.OptionStore
                SameArticlesPanel = other.SameArticlesPanel
                StatusToggle = other.StatusToggle
            End If
        End Sub

        ''' <summary>
        ''' A failed save is reported in the status text instead of being thrown to the caller.
        ''' </summary>
        Friend Sub SaveOption(naam As String, waarde As Boolean)
            Try
                OfferteOpties.Zet(naam, waarde)
            Catch ex As Exception
                StatusText.Text = VertaalFuncties.Vt("Bewaren lukte niet: ") & ex.Message
            End Try
        End Sub

        ''' <summary>Bewaart voor het bedrijf of de status naar het memo gaat; lukt dat niet, dan springt het vinkje terug.</summary>
        Friend Async Sub OnOptionToggled(s As Object, e As RoutedEventArgs)
            ' An unchecked or undetermined checkbox counts as off.
            Dim aan As Boolean = StatusToggle.IsChecked.GetValueOrDefault()
            Try
                ' The setting is stored as "1" or "0" under the company key.
                Await View._diensten.Bedrijfsinstellingen.BewaarAsync(New Dictionary(Of String, String) From {{"Bedrijf:fl_estimate_statetomemo", If(aan, "1", "0")}})
                ' The in-memory flag is changed only after the save succeeds, so it never runs
                ' ahead of the stored value.
                View._statusNaarMemo = aan
            Catch ex As Exception
                StatusText.Text = VertaalFuncties.Vt("Bewaren lukte niet: ") & ex.Message
                ' On failure the checkbox is set back to its earlier state, so the screen matches
                ' what is stored.
                StatusToggle.IsChecked = Not aan
            End Try
        End Sub
    End Class

    Friend NotInheritable Class OptionRowScope
        Public Key As String
        Public Toggle As CheckBox
        Public Owner As OptionsCapture

        Public Sub New(other As OptionRowScope)
            If other IsNot Nothing Then
                Key = other.Key
                Toggle = other.Toggle
            End If
        End Sub

        Friend Sub OnToggled(s As Object, e As RoutedEventArgs)
            ' Every option row writes its own key and checkbox state through the shared option
            ' delegate.
            Owner.OptionStore.Invoke(Key, Toggle.IsChecked.GetValueOrDefault())
            If Key = "ShowElementsBold" Then
                ' Clearing and then restoring ItemsSource makes the grid build its rows again, so
                ' the bold setting takes effect on rows already shown.
                Owner.View._grid.ItemsSource = Nothing
                Owner.View._grid.ItemsSource = Owner.View._rijen
            End If
            If Key = "ChangeSameArticles" Then
                ' The sub-options for matching articles can be used only while the main option is
                ' on.
                Owner.SameArticlesPanel.IsEnabled = Toggle.IsChecked.GetValueOrDefault()
            End If
        End Sub
    End Class

    ''' <summary>
    ''' A sub-option under "ChangeSameArticles"; it reaches the option delegate through its parent
    ''' row.
    ''' </summary>
    Friend NotInheritable Class SameArticleScope
        Public Key As String
        Public Toggle As CheckBox
        Public Parent As OptionRowScope

        Public Sub New(other As SameArticleScope)
            If other IsNot Nothing Then
                Key = other.Key
                Toggle = other.Toggle
            End If
        End Sub

        Friend Sub OnToggled(s As Object, e As RoutedEventArgs)
            Parent.Owner.OptionStore.Invoke(Key, Toggle.IsChecked.GetValueOrDefault())
        End Sub
    End Class

    ''' <summary>Neemt de waarden van een post over in de andere posten van hetzelfde artikel.</summary>
    Friend NotInheritable Class ChangeSameArticlesContext
        Public Source As PrivoNix.Offertes.OfferteLijn
        Public Matcher As ItemFunc(Of PrivoNix.Offertes.OfferteLijn, Boolean)
        Public CopyCosts As Boolean
        Public CopyUurkost As Boolean
        Public CopyNorm As Boolean
        Public CopyAantal As Boolean
        Public AfterApply As System.Action(Of PrivoNix.Offertes.OfferteLijn)

        Public Sub New(other As ChangeSameArticlesContext)
            If other IsNot Nothing Then
                Source = other.Source
                Matcher = other.Matcher
                CopyCosts = other.CopyCosts
                CopyUurkost = other.CopyUurkost
                CopyNorm = other.CopyNorm
                CopyAantal = other.CopyAantal
            End If
        End Sub

        Friend Function MatchesSource(x As PrivoNix.Offertes.OfferteLijn) As Boolean
            Dim result As Boolean
            ' The source itself, non-posts, element lines and locked lines never match.
            If x Is Source OrElse Not x.IsPost OrElse x.IsElement OrElse x.Vergrendeld Then
                result = False
            ElseIf Source.ArtType >= 1 AndAlso Source.ArtType <= 4 AndAlso Source.ArtId > 0 Then
                result = x.ArtType = Source.ArtType AndAlso x.ArtId = Source.ArtId
            Else
                ' Otherwise only free lines (ArtType 0 on both sides) with the same non-empty
                ' trimmed code match, ignoring case. A source with type 1 to 4 but ArtId 0
                ' therefore matches nothing.
                result = Source.ArtType = 0 AndAlso x.ArtType = 0 AndAlso Source.Code.Trim() <> "" AndAlso String.Equals(x.Code.Trim(), Source.Code.Trim(), StringComparison.OrdinalIgnoreCase)
            End If
            Return result
        End Function

        Friend Function MatchesEditable(x As OfferteRij) As Boolean
            ' A row must be editable and also pass the Matcher delegate before values are copied
            ' into it.
            Return x.MagBewerken AndAlso Matcher.Invoke(x.Lijn)
        End Function

        ''' <summary>
        ''' Each flag copies one group; the cost flag copies the three cost fields together.
        ''' </summary>
        Friend Sub CopyValues(x As PrivoNix.Offertes.OfferteLijn)
            If CopyCosts Then
                x.KostMateriaal = Source.KostMateriaal
                x.KostMaterieel = Source.KostMaterieel
                x.KostOnderaanneming = Source.KostOnderaanneming
            End If
            If CopyUurkost Then
                x.Uurkost = Source.Uurkost
            End If
            If CopyNorm Then
                x.Norm = Source.Norm
            End If
            If CopyAantal Then
                x.Aantal = Source.Aantal
            End If
        End Sub
    End Class
#End Region

#Region "Openen en naar document"

    ''' <summary>
    ''' Holds the menu being filled and whether new items start enabled.
    ''' </summary>
    Friend NotInheritable Class ActionsScope
        Public Enabled As Boolean
        Public Menu As MenuFlyout
        Public View As OfferteView

        Public Sub New(other As ActionsScope)
            If other IsNot Nothing Then
                Enabled = other.Enabled
                Menu = other.Menu
            End If
        End Sub

        Friend Sub AddMenuItem(tekst As String, tip As String, actie As Func(Of Task))
            ' Each item gets its own action object, so each click runs the action that was passed
            ' for that item.
            Dim klik As New MenuItemAction(Nothing)
            klik.Action = actie
            Dim item As New MenuItem() With {.Header = tekst, .IsEnabled = Enabled}
            ToolTip.SetTip(item, tip)
            AddHandler item.Click, AddressOf klik.OnClick
            Menu.Items.Add(item)
        End Sub
    End Class

    Friend NotInheritable Class MenuItemAction
        Public Action As Func(Of Task)

        Public Sub New(other As MenuItemAction)
            If other IsNot Nothing Then
                Action = other.Action
            End If
        End Sub

        ''' <summary>
        ''' The click handler awaits the stored action, so the action's work finishes inside the
        ''' handler.
        ''' </summary>
        Friend Async Sub OnClick(s As Object, e As RoutedEventArgs)
            Await Action.Invoke()
        End Sub
    End Class

    Friend NotInheritable Class DocumentExportCapture
        Public Target As OfferteNaarDocument.Doel
        Public Menu As ActionsScope

        Public Sub New(other As DocumentExportCapture)
            If other IsNot Nothing Then
                Target = other.Target
            End If
        End Sub

        ''' <summary>
        ''' Has the Func(Of Task) shape that AddMenuItem expects, and reaches the view through the
        ''' menu scope to export to the stored target.
        ''' </summary>
        Friend Function ExportDocument() As Task
            Return Menu.View.NaarDocumentAsync(Target)
        End Function
    End Class
#End Region

End Class
