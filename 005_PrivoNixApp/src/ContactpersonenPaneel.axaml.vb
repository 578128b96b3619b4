' A user control that lists the contact persons of one relation in a grid and edits the selected
' one in a form beside it. LaadAsync fetches the list through the service object and binds it to
' the grid. Selecting a row calls Toon, which fills the form and remembers the person in _huidig.
' Saving builds a new Contactpersoon from the form plus the key and timestamp of _huidig, sends
' it, and reloads so the saved row is selected again. Deleting asks for confirmation before it
' reloads. The write flag only decides whether the new, save and delete buttons are visible.
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Controls.Primitives
Imports Avalonia.Input
Imports Avalonia.Interactivity
Imports Avalonia.Layout
Imports Avalonia.Markup.Xaml
Imports Avalonia.Media
Imports System.Threading.Tasks
Imports PrivoNix.Relaties

Public Class ContactpersonenPaneel
    Inherits UserControl

    Private ReadOnly _diensten As Diensten
    Private ReadOnly _relatieId As Integer
    ''' <summary>
    ''' Choices for the language combo box; the first value becomes the language of a new person, or
    ''' 1 when the list is empty.
    ''' </summary>
    Private ReadOnly _talen As List(Of Keuze)
    ''' <summary>
    ''' When false, the new, save and delete buttons are hidden, but the form itself is still shown.
    ''' </summary>
    Private ReadOnly _magWijzigen As Boolean

    ''' <summary>
    ''' Replaced as a whole on each load and used directly as the grid's ItemsSource.
    ''' </summary>
    Private _lijst As New List(Of Contactpersoon)
    ''' <summary>
    ''' Person shown in the editor, or Nothing when none is. A Volgnr of 0 marks a person that has
    ''' not been saved yet.
    ''' </summary>
    Private _huidig As Contactpersoon
    ''' <summary>
    ''' Set while a save runs, so a second click on save is ignored until the first one finishes.
    ''' </summary>
    Private _bezig As Boolean

    ''' <summary>
    ''' Raised after every load with the list count, also when that count is zero.
    ''' </summary>
    Public Event AantalGewijzigd(ByVal aantal As Integer)

    ' Parameterloos voor de designer.
    Public Sub New()
        Me.New(Nothing, 0, New List(Of Keuze), False)
    End Sub

    Public Sub New(ByVal diensten As Diensten, ByVal relatieId As Integer, ByVal talen As List(Of Keuze), ByVal magWijzigen As Boolean)
        _diensten = diensten
        _relatieId = relatieId
        _talen = talen
        _magWijzigen = magWijzigen
        ' The XAML must be loaded first, because the named controls that FindControl looks up
        ' exist only after loading.
        AvaloniaXamlLoader.Load(Me)

        ' Velden in hoofdletters, voor de duidelijkheid dat ze dat moeten zijn.
        KoppelHoofdletters(Me, New String() {"TxtNaam", "TxtFunctie", "TxtAfdeling"})

        Dim grid = Me.FindControl(Of DataGrid)("Grid")
        grid.Columns.Add(Kolom.Lang("Naam", "Naam", 140, Nothing, 2, True))
        grid.Columns.Add(Kolom.Lang("Functie", "Functie", 90, Nothing, 1, True))

        ' Telefoon en e-mail zijn klikbaar, met symbool ervoor.
        grid.Columns.Add(ContactLinks.Kolom(Of Contactpersoon)("Telefoon",
            Function(c) (c.Telefoon, If(c.Gsm <> "" AndAlso c.Telefoon = c.Gsm, "gsm", "telefoon")), 170))
        grid.Columns.Add(ContactLinks.Kolom(Of Contactpersoon)("E-mail",
            Function(c) (c.Email, "mail"), 0))

        ' Each pair names a text box and the symbol kind it gets, the same kinds the grid columns
        ' use.
        For Each v As (String, String) In {("TxtGsm", "gsm"), ("TxtTelWerk", "telefoon"), ("TxtTelPrive", "telefoon"),
                                           ("TxtEmail", "mail"), ("TxtEmailPrive", "mail")}
            ContactLinks.MaakKlikbaar(Me.FindControl(Of TextBox)(v.Item1), v.Item2)
        Next

        ' Any selection change refreshes the editor, including a cleared selection, which shows
        ' the empty state.
        AddHandler grid.SelectionChanged, Sub(s, e) Toon(TryCast(grid.SelectedItem, Contactpersoon))

        Dim btnNieuw = Me.FindControl(Of Button)("BtnNieuw")
        btnNieuw.IsVisible = _magWijzigen
        AddHandler btnNieuw.Click, Sub(s, e)
                                       ' Clearing the selection fires SelectionChanged with
                                       ' Nothing first. The Toon call below then shows the blank
                                       ' person, so this order keeps it from being overwritten.
                                       grid.SelectedItem = Nothing
                                       Toon(New Contactpersoon() With {
                                           .RelatieId = _relatieId,
                                           .Taal = If(_talen.FirstOrDefault()?.Waarde, 1)})
                                       Me.FindControl(Of TextBox)("TxtNaam").Focus(NavigationMethod.Unspecified, KeyModifiers.None)
                                   End Sub

        AddHandler Me.FindControl(Of Button)("BtnBewaar").Click, AddressOf BewaarKlik
        AddHandler Me.FindControl(Of Button)("BtnVerwijder").Click, AddressOf VerwijderKlik
    End Sub

    ''' <summary>
    ''' For Nothing, hides the editor and shows the empty text. Every call clears the message line,
    ''' so a message set before it is lost.
    ''' </summary>
    Private Sub Toon(ByVal c As Contactpersoon)
        _huidig = c
        Me.FindControl(Of Border)("Editor").IsVisible = (c IsNot Nothing)
        Me.FindControl(Of TextBlock)("TxtLeeg").IsVisible = (c Is Nothing)
        Me.FindControl(Of TextBlock)("TxtMelding").Text = ""
        If c Is Nothing Then Exit Sub

        ' An unsaved person gets a fixed heading instead of its name, and the delete button stays
        ' hidden for it.
        Me.FindControl(Of TextBlock)("TxtKop").Text = If(c.Volgnr = 0, "Nieuwe contactpersoon", c.Naam)
        Velden.Zet(Me, "TxtNaam", c.Naam)
        Velden.Zet(Me, "TxtTitel", c.Titel)
        Velden.Zet(Me, "TxtFunctie", c.Functie)
        Velden.Zet(Me, "TxtAfdeling", c.Afdeling)
        Velden.Zet(Me, "TxtGsm", c.Gsm)
        Velden.Zet(Me, "TxtTelWerk", c.TelefoonWerk)
        Velden.Zet(Me, "TxtTelPrive", c.TelefoonPrive)
        Velden.Zet(Me, "TxtEmail", c.Email)
        Velden.Zet(Me, "TxtEmailPrive", c.EmailPrive)
        Velden.Zet(Me, "TxtOpmerking", c.Opmerking)
        Velden.Keuzes(Me, "CmbTaal", _talen, c.Taal)

        Me.FindControl(Of Button)("BtnVerwijder").IsVisible = _magWijzigen AndAlso c.Volgnr <> 0
        Me.FindControl(Of Button)("BtnBewaar").IsVisible = _magWijzigen
    End Sub

#Region "Laden en bewaren"

    ''' <summary>
    ''' Selects the person whose Volgnr equals kies, or else the first one. For example, after a
    ''' save that returns Volgnr 7, row 7 is selected; with the default 0, the first row is
    ''' selected.
    ''' </summary>
    Public Async Function LaadAsync(Optional ByVal kies As Integer = 0) As Task
        _lijst = Await _diensten.RelatieDetails.ContactpersonenAsync(_relatieId)
        Dim grid = Me.FindControl(Of DataGrid)("Grid")

        grid.ItemsSource = _lijst
        Me.FindControl(Of TextBlock)("TxtAantal").Text =
            If(_lijst.Count = 0, "Nog geen contactpersonen.", VtF($"{_lijst.Count} contactpersonen"))
        RaiseEvent AantalGewijzigd(_lijst.Count)

        ' Na bewaren de net gemaakte persoon selecteren.
        Dim selectie = _lijst.FirstOrDefault(Function(c) c.Volgnr = kies)
        If selectie Is Nothing Then selectie = _lijst.FirstOrDefault()
        ' Setting SelectedItem fires SelectionChanged, which calls Toon. An empty list has nothing
        ' to select, so Toon(Nothing) is called directly to hide the editor.
        If selectie IsNot Nothing Then grid.SelectedItem = selectie Else Toon(Nothing)
    End Function

    ''' <summary>
    ''' Copies the form into a new object instead of changing _huidig, so the bound grid row is left
    ''' untouched if saving fails.
    ''' </summary>
    Private Async Function BewaarAsync() As Task
        Dim c As Contactpersoon

        c = New Contactpersoon() With {
            .RelatieId = _relatieId,
            .Volgnr = _huidig.Volgnr,
            .GewijzigdOp = _huidig.GewijzigdOp,
            .Naam = Velden.Lees(Me, "TxtNaam"),
            .Titel = Velden.Lees(Me, "TxtTitel"),
            .Functie = Velden.Lees(Me, "TxtFunctie"),
            .Afdeling = Velden.Lees(Me, "TxtAfdeling"),
            .Gsm = Velden.Lees(Me, "TxtGsm"),
            .TelefoonWerk = Velden.Lees(Me, "TxtTelWerk"),
            .TelefoonPrive = Velden.Lees(Me, "TxtTelPrive"),
            .Email = Velden.Lees(Me, "TxtEmail"),
            .EmailPrive = Velden.Lees(Me, "TxtEmailPrive"),
            .Opmerking = Velden.Lees(Me, "TxtOpmerking"),
            .Taal = Velden.Gekozen(Me, "CmbTaal", _huidig.Taal)}

        Try
            Dim res = Await _diensten.RelatieDetails.BewaarContactpersoonAsync(c)
            ' A non-empty Fout is shown and no reload happens, so the typed values stay in the
            ' form.
            If res.Fout <> "" Then Me.FindControl(Of TextBlock)("TxtMelding").Text = res.Fout : Exit Function
            Await LaadAsync(res.Volgnr)
            ' Set after the reload because the Toon call it triggers clears the message line.
            Me.FindControl(Of TextBlock)("TxtMelding").Text = "Bewaard."
        Catch ex As Exception
            Me.FindControl(Of TextBlock)("TxtMelding").Text = Vt("Bewaren lukte niet: ") & ex.Message
        End Try
    End Function

    Private Async Function VerwijderAsync() As Task
        ' There is nothing to delete when no person is shown or the person was never saved.
        If _huidig Is Nothing OrElse _huidig.Volgnr = 0 Then Exit Function

        Dim keuze = Await Dialoog.VraagAsync(Me, VtF($"{_huidig.Naam} verwijderen?"),
            "De contactpersoon verdwijnt uit TALTENIX. Documenten waarop deze persoon al staat, behouden de naam.",
            New String() {"Annuleren", "Verwijderen"})
        ' Only the second button, at index 1, goes ahead; any other result cancels.
        If keuze <> 1 Then Exit Function

        Try
            Await _diensten.RelatieDetails.VerwijderContactpersoonAsync(_relatieId, _huidig.Volgnr)
            ' Called without kies, so the first remaining person is selected.
            Await LaadAsync()
        Catch ex As Exception
            Me.FindControl(Of TextBlock)("TxtMelding").Text = Vt("Verwijderen lukte niet: ") & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' The Finally block resets the flag even if the await throws, so save clicks are not blocked
    ''' for good.
    ''' </summary>
    Private Async Sub BewaarKlik(ByVal s As Object, ByVal e As RoutedEventArgs)
        If _bezig Then Exit Sub
        _bezig = True
        Try
            Await BewaarAsync()
        Finally
            _bezig = False
        End Try
    End Sub

    Private Async Sub VerwijderKlik(ByVal s As Object, ByVal e As RoutedEventArgs)
        Await VerwijderAsync()
    End Sub

#End Region

End Class
