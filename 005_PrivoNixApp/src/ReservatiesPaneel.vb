' Shows stock reservations in a read-only grid and lets a user tick rows and release them. The
' constructor builds the layout and wires the filter, bulk-tick and release buttons. LaadAsync
' fetches reservations for the selected filter index, wraps each in a Rij kept in _rijen, and
' rebinds the grid through Toon. VrijgevenAsync works only on the ticked rows in _rijen: it asks
' for confirmation, hands them to the stock-project service, reports the outcome and reloads.
' Nothing in the constructor loads data, so the grid stays empty until LaadAsync is called from
' outside or the filter changes.
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Layout
Imports Avalonia.Media
Imports PrivoNix.Aanmelding
Imports PrivoNix.Voorraad

''' <summary>
''' Voorraadproject → Reservaties: overzicht van de artikelreservaties.
''' Vrijgeven verwijdert de reservatie; bij een orderbevestiging of
''' werkvoorbereiding wordt ook de reservatie op de orderlijn gewist.
''' </summary>
Public Class ReservatiesPaneel
    Inherits UserControl

    Private ReadOnly _diensten As Diensten
    Private ReadOnly _filter As New ComboBox With {.MinWidth = 180}
    Private ReadOnly _grid As New DataGrid With {.AutoGenerateColumns = False, .IsReadOnly = True}
    Private ReadOnly _voortgang As New Voortgangsbalk
    Private ReadOnly _melding As TextBlock = Kaart.CreateTextBlock("", "Muted")
    Private _rijen As New List(Of Rij)

    Public Sub New(diensten As Diensten)
        _diensten = diensten

        ' The tick and release buttons are shown when either right allows deleting; without it
        ' they stay hidden, but the list can still be viewed and filtered.
        Dim mag As Boolean = diensten.Mag(56, Toegang.Verwijderen) OrElse
                             diensten.Mag(54, Toegang.Verwijderen)

        _grid.Columns.Add(Kolom.Vink("", "Kies", Nothing, 44))
        _grid.Columns.Add(Kolom.Tekst("Artikel", "Code", 130, 0, Nothing))
        _grid.Columns.Add(Kolom.Lang("Omschrijving", "Omschrijving", 200, Nothing, 2, True))
        _grid.Columns.Add(Kolom.Tekst("Document", "Document", 240, 0, Nothing))
        _grid.Columns.Add(Kolom.Lang("Project · klant", "Voor", 160, Nothing, 1.5, True))
        _grid.Columns.Add(Kolom.Tekst(Vt("Locatie", "voorraad"), "Waar", 150, 0, Nothing))
        ' Shows up to two decimals with group separators, e.g. 1234.5 becomes 1,234.5 (separators
        ' follow the current culture).
        _grid.Columns.Add(Kolom.Rechts("Aantal", "Aantal", "{0:#,##0.##}", 80, False))
        _grid.Columns.Add(Kolom.Tekst("Tot", "Tot", 105, 0, "{0:dd/MM/yyyy}"))
        _grid.Columns.Add(Kolom.Badge(Of Rij)("Toestand", Function(r) r.Toestand, 100))

        ' The item order must match the ReservatieFilter values, because LaadAsync casts the
        ' selected index to that enum.
        _filter.ItemsSource = {"Alle reservaties", "Vervallen", "Lopend"}
        ' Index 0 is set before the handler is attached, so building the panel does not trigger a
        ' load.
        _filter.SelectedIndex = 0
        AddHandler _filter.SelectionChanged, Async Sub(s, e) Await LaadAsync()

        Dim alleVervallen As New Button With {.Content = "Alle vervallen aanvinken", .IsVisible = mag}
        alleVervallen.Classes.Add("Secondary")
        AddHandler alleVervallen.Click, Sub(s, e)
                                            For Each r As Rij In _rijen
                                                ' Assigns Kies from expiry rather than only adding
                                                ' ticks, so ongoing rows that were ticked before
                                                ' become unticked.
                                                r.Kies = r.Reservatie.IsVervallen
                                            Next
                                            ' The grid must be rebound because Rij raises no
                                            ' change notification, so new Kies values would not
                                            ' appear otherwise.
                                            Toon()
                                        End Sub

        Dim vrijgeven As New Button With {.Content = "Aangevinkte vrijgeven", .IsVisible = mag}
        vrijgeven.Classes.Add("Primary")
        AddHandler vrijgeven.Click, Async Sub(s, e) Await VrijgevenAsync()

        Dim filters As New WrapPanel With {.Orientation = Orientation.Horizontal}
        For Each c As Control In New Control() {_filter, alleVervallen, vrijgeven}
            c.Margin = New Thickness(0, 0, 8, 8)
            filters.Children.Add(c)
        Next

        Dim toelichting As TextBlock = Kaart.CreateTextBlock("Vrijgeven verwijdert de reservatie; bij een orderbevestiging of werkvoorbereiding wordt ook de reservatie op de orderlijn gewist (zoals TALTENIX). De voorraad zelf verandert niet.", "Muted")
        toelichting.TextWrapping = TextWrapping.Wrap
        toelichting.Margin = New Thickness(0, 0, 0, 8)
        ' Rows hold the explanation, filters, progress bar and message, and the grid takes all
        ' remaining height.
        Dim body As New Grid With {.RowDefinitions = New RowDefinitions("Auto,Auto,Auto,Auto,*")}
        body.Children.Add(toelichting)
        Grid.SetRow(filters, 1)
        body.Children.Add(filters)
        Grid.SetRow(_voortgang, 2)
        body.Children.Add(_voortgang)
        _melding.Margin = New Thickness(0, 0, 0, 6)
        Grid.SetRow(_melding, 3)
        body.Children.Add(_melding)
        Grid.SetRow(_grid, 4)
        body.Children.Add(_grid)
        Content = body
    End Sub

    ''' <summary>
    ''' Eén reservatie in de lijst: reservatie plus de aanvink-toestand en
    ''' hulpeigenschappen voor de kolommen.
    ''' </summary>
    Public Class Rij
        Public Property Reservatie As ReservatieRij
        Public Property Kies As Boolean

        Public ReadOnly Property Code As String
            Get
                Return Reservatie.Code
            End Get
        End Property

        Public ReadOnly Property Omschrijving As String
            Get
                Return Reservatie.Omschrijving
            End Get
        End Property

        Public ReadOnly Property Document As String
            Get
                ' When the document name is empty, Trim drops the leading space so only the number
                ' remains.
                Return $"{Vt(Reservatie.DocNaam)} {Reservatie.DocNummer}".Trim()
            End Get
        End Property

        Public ReadOnly Property Voor As String
            Get
                ' Empty parts are skipped so no stray separator appears, e.g. an empty project and
                ' customer "X" gives just "X".
                Return String.Join(" · ", {Reservatie.ProjectId, Reservatie.Klant}.Where(Function(x) x <> ""))
            End Get
        End Property

        Public ReadOnly Property Waar As String
            Get
                ' The place is added after " / " only when it is non-empty, so a bare location
                ' shows without a trailing slash.
                Return Reservatie.Locatie & If(Reservatie.Plaats <> "", " / " & Reservatie.Plaats, "")
            End Get
        End Property

        Public ReadOnly Property Aantal As Double
            Get
                Return Reservatie.Aantal
            End Get
        End Property

        Public ReadOnly Property Tot As Date?
            Get
                Return Reservatie.Tot
            End Get
        End Property

        Public ReadOnly Property Toestand As String
            Get
                Return If(Reservatie.IsVervallen, "Vervallen", "Lopend")
            End Get
        End Property
    End Class

    Public Async Function LaadAsync() As Task
        Try
            Dim reservaties As List(Of ReservatieRij) =
                Await _diensten.VoorraadProject.
                    ReservatiesAsync(CType(Math.Max(0, _filter.SelectedIndex), ReservatieFilter))
            ' Each load replaces _rijen with new Rij objects, so all ticks are lost.
            _rijen = reservaties.Select(Function(r) New Rij With {.Reservatie = r}).ToList()
            Toon()
            Dim vervallen As Integer =
                reservaties.Where(Function(r) r.IsVervallen).Count()
            ' The expired clause is added only when at least one row is expired, and the sentence
            ' always ends with a period.
            _melding.Text = VtF($"{reservaties.Count} reservatie(s)") &
                            If(vervallen > 0, VtF($", waarvan {vervallen} vervallen"), "") & "."
        Catch ex As Exception
            ' On failure _rijen and the grid keep their previous contents; only the message
            ' changes.
            _melding.Text = Vt("Laden lukte niet: ") & ex.Message
        End Try
    End Function

    Private Sub Toon()
        ' Clearing first forces the grid to rebuild even though the same list instance is assigned
        ' again.
        _grid.ItemsSource = Nothing
        _grid.ItemsSource = _rijen
    End Sub

    Private Async Function VrijgevenAsync() As Task
        Dim gekozen As List(Of Rij) = _rijen.Where(Function(r) r.Kies).ToList()
        If gekozen.Count = 0 Then
            _melding.Text = "Vink eerst de reservaties aan."
            Return
        End If
        ' Any answer other than 1 cancels, and nothing is released.
        If Await Dialoog.VraagAsync(Me, VtF($"{gekozen.Count} reservatie(s) vrijgeven?"),
                                    "De reservaties verdwijnen; het materiaal is weer vrij voor andere documenten.",
                                    "Annuleren", "Vrijgeven") <> 1 Then Return
        Dim probleem As String = Await _diensten.VoorraadProject.
            VrijgevenAsync(gekozen.Select(Function(r) r.Reservatie))
        ' An empty string means success; any other text is the error shown with the failure.
        If probleem <> "" Then
            _voortgang.Fout("Niet vrijgegeven.", probleem)
        Else
            _voortgang.Klaar(VtF($"{gekozen.Count} reservatie(s) vrijgegeven."), "")
        End If
        ' The panel reloads after both success and failure, so the list reflects what was actually
        ' released and all ticks are cleared.
        Await LaadAsync()
    End Function

End Class
