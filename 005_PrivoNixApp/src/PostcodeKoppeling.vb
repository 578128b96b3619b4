Imports Avalonia.Controls
Imports Avalonia.Threading
Imports PrivoNix.Relaties

''' <summary>
''' Koppelt het postcodeveld en het gemeenteveld van een scherm aan elkaar.
''' Het gemeenteveld stelt gemeenten voor terwijl je tikt. Een ingevulde postcode vult
''' de gemeente ernaast aan. Een gekozen of ingetikte gemeente vult de postcode aan.
''' </summary>
Public Class PostcodeKoppeling
    Private ReadOnly _relaties As IRelaties
    Private ReadOnly _postcode As TextBox
    Private ReadOnly _gemeente As AutoCompleteBox

    Private ReadOnly _land As ComboBox

    Private _zelf As Boolean
    Private _bijFocus As String = ""

    ''' <summary>
    ''' Koppelt de postcode-, gemeente- en landvelden van het scherm. De velden worden
    ''' op hun naam gezocht. Zonder relaties wordt er niets gekoppeld.
    ''' </summary>
    Public Shared Function Koppel(relaties As IRelaties, scherm As Control,
                                  Optional postcode As String = "TxtPostcode",
                                  Optional gemeente As String = "TxtGemeente",
                                  Optional land As String = "CmbLand") As PostcodeKoppeling
        ' When relaties is given, all three fields must exist on the screen under these names,
        ' because the constructor uses them right away.
        Return New PostcodeKoppeling(relaties, scherm.FindControl(Of TextBox)(postcode), scherm.FindControl(Of AutoCompleteBox)(gemeente), scherm.FindControl(Of ComboBox)(land))
    End Function

    Private Sub New(relaties As IRelaties, postcode As TextBox, gemeente As AutoCompleteBox, land As ComboBox)
        _relaties = relaties
        _postcode = postcode
        _gemeente = gemeente
        _land = land

        ' Without relaties the fields are stored but no handlers are attached, so the fields
        ' behave like plain inputs.
        If _relaties Is Nothing Then Exit Sub

        _gemeente.MinimumPrefixLength = 2

        ' Minder vragen aan de databank per getik in het vrije veld: wacht heel even
        ' tot er een korte reeks getikt is voor we zoeken.
        _gemeente.MinimumPopulateDelay = TimeSpan.FromMilliseconds(120)

        ' De AutoCompleteBox filtert zelf niet; de lijst komt uit de provider.
        _gemeente.FilterMode = AutoCompleteFilterMode.None
        _gemeente.MaxDropDownHeight = 320

        _gemeente.AsyncPopulator = AddressOf ZoekGemeentenAsync
        ' The field shows the chosen entry's municipality name and falls back to the typed text
        ' for anything else.
        _gemeente.ItemSelector = Function(zoek, item) If(TryCast(item, PostcodeGemeente)?.Gemeente, zoek)
        AddHandler _gemeente.SelectionChanged, Sub(s, e)
                                                   Dim pg As PostcodeGemeente
                                                   pg = TryCast(_gemeente.SelectedItem, PostcodeGemeente)
                                                   ' Skipped while this class writes the fields itself,
                                                   ' so filling in a field does not set off another
                                                   ' fill.
                                                   If pg IsNot Nothing AndAlso Not _zelf Then
                                                       Zelf(Sub() _postcode.Text = pg.Postcode)
                                                   End If
                                               End Sub

        ' Verliest zijn focus -> postcode ernaast bijvullen?
        AddHandler _gemeente.LostFocus, Async Sub(s, e) Await PostcodeBijGemeenteAsync()

        ' Postcode gewijzigd? Gemeente ernaast bijvullen; tijdens het tikken gebeurt dat
        ' enkel automatisch bij een Belgische postcode van vier cijfers.
        AddHandler _postcode.GotFocus, Sub(s, e) _bijFocus = If(_postcode.Text, "").Trim()
        AddHandler _postcode.LostFocus, Async Sub(s, e) Await GemeenteBijPostcodeAsync()
        AddHandler _postcode.TextChanged, Async Sub(s, e)
                                              If Not _zelf AndAlso _postcode.IsFocused Then
                                                  Dim pc As String = If(_postcode.Text, "").Trim()
                                                  ' Only a complete Belgian postcode triggers a lookup
                                                  ' while typing, e.g. "9000" with country code "BE".
                                                  ' Shorter or non-numeric codes wait until focus is
                                                  ' lost.
                                                  If pc.Length = 4 AndAlso pc.All(AddressOf Char.IsDigit) AndAlso LandCode() = "BE" Then Await GemeenteBijPostcodeAsync()
                                              End If
                                          End Sub
    End Sub

    Private Function Land() As Integer
        Return If(TryCast(_land.SelectedItem, Keuze)?.Waarde, 0)
    End Function

    Private Function LandCode() As String
        ' Trimmed and upper-cased, so a code stored as " be" still counts as "BE".
        Return If(TryCast(_land.SelectedItem, Keuze)?.Code, "").Trim().ToUpperInvariant()
    End Function

    ''' <summary>
    ''' Finally clears the flag even when the action throws; otherwise every later event would be
    ''' ignored.
    ''' </summary>
    Private Sub Zelf(actie As Action)
        _zelf = True
        Try
            actie()
        Finally
            _zelf = False
        End Try
    End Sub

    ''' <summary>
    ''' Zoekt de gemeenten bij de ingetikte tekst voor de keuzelijst van het gemeenteveld.
    ''' </summary>
    Private Async Function ZoekGemeentenAsync(tekst As String, annuleer As System.Threading.CancellationToken) As Task(Of IEnumerable(Of Object))
        ' A country value of 0 means no country is chosen, so no suggestions are offered.
        If _zelf OrElse Land() = 0 Then Return Array.Empty(Of Object)()

        Try
            Dim alle As List(Of PostcodeGemeente)
            alle = Await _relaties.PostcodesAsync(Land(), "", tekst)
            Return alle.Cast(Of Object)().ToList()
        Catch
            Return Array.Empty(Of Object)()
        End Try
    End Function

    Private Async Function GemeenteBijPostcodeAsync() As Task
        ' Niet opnieuw zoeken als de postcode sinds het krijgen van de focus niet veranderd is.
        Dim postcode As String
        postcode = If(_postcode.Text, "").Trim()
        If postcode = "" OrElse postcode = _bijFocus OrElse Land() = 0 OrElse Not _postcode.IsEnabled OrElse _postcode.IsReadOnly Then Exit Function
        ' Recorded before the await, so the LostFocus that follows a lookup started while typing
        ' skips the same postcode.
        _bijFocus = postcode

        Dim gemeenten As List(Of PostcodeGemeente)
        Try
            gemeenten = Await _relaties.PostcodesAsync(Land(), postcode, "")
        Catch
            Exit Function
        End Try

        If If(_postcode.Text, "").Trim() <> postcode Then Exit Function
        If gemeenten.Count <> 0 Then
            Dim huidig As String = If(_gemeente.Text, "").Trim()
            ' A municipality already matching one of the results is kept as typed.
            If Not gemeenten.Any(Function(x) String.Equals(x.Gemeente, huidig, StringComparison.OrdinalIgnoreCase)) Then
                If gemeenten.Count = 1 Then
                    Zelf(Sub() _gemeente.Text = gemeenten(0).Gemeente)
                Else
                    ' With several matches the field is cleared and the list is opened, so the
                    ' user must pick one.
                    Zelf(Sub()
                             _gemeente.Text = ""
                             _gemeente.ItemsSource = gemeenten
                         End Sub)
                    _gemeente.Focus()
                    _gemeente.IsDropDownOpen = True
                End If
            End If
        End If
    End Function

    Private Async Function PostcodeBijGemeenteAsync() As Task
        Dim gemeente As String = If(_gemeente.Text, "").Trim()
        ' An existing postcode is never overwritten.
        If gemeente = "" OrElse If(_postcode.Text, "").Trim() <> "" OrElse Land() = 0 OrElse Not _gemeente.IsEnabled Then Exit Function

        Dim gemeenten As List(Of PostcodeGemeente)
        Try
            gemeenten = Await _relaties.PostcodesAsync(Land(), "", gemeente)
        Catch
            Exit Function
        End Try

        If If(_postcode.Text, "").Trim() <> "" Then Exit Function
        ' Only an exact, case-insensitive name counts. With exactly one hit the stored spelling
        ' replaces the typed one, e.g. "gent" becomes "Gent".
        Dim gevonden = gemeenten.Where(Function(x) String.Equals(x.Gemeente, gemeente, StringComparison.OrdinalIgnoreCase)).ToList()
        If gevonden.Count = 1 Then
            Zelf(Sub()
                     _postcode.Text = gevonden(0).Postcode
                     _gemeente.Text = gevonden(0).Gemeente
                 End Sub)
        End If
    End Function
End Class
