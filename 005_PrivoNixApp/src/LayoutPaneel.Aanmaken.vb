' Builds the fields of the Layout settings tab plus three of its steps. The constructor picks
' which kind of printout to show, works out whether the user may change it, labels the controls
' for that kind, and posts the real loading to the UI thread behind a loading card.
' ToonGegevensAsync chooses the company whose details to show and fills the details text and the
' BIC box. BewaarBicAsync writes a changed BIC back, keyed by IBAN. Both use _laden, which is
' raised while code itself writes control values, and _bicWas, the BIC as last shown or saved,
' which edits are compared against.
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Controls.Primitives
Imports Avalonia.Interactivity
Imports Avalonia.Layout
Imports Avalonia.Media
Imports Avalonia.Threading
Imports PrivoNix.Aankoop
Imports PrivoNix.Aanmelding
Imports PrivoNix.Afdrukken

''' <summary>
''' Het tabblad Layout in instellingen: de afdrukken van één soort
''' bekijken, het briefpapier inladen, de huisstijl instellen en een
''' voorbeeld tonen.
''' </summary>
Partial Public Class LayoutPaneel
    Inherits UserControl

    Private _stijl As New Huisstijl
    ''' <summary>
    ''' Starts True, matching the loading card the constructor puts up before any control holds real
    ''' values.
    ''' </summary>
    Private _laden As Boolean = True

    Private ReadOnly _gebruiken As New CheckBox With {.FontWeight = FontWeight.SemiBold}
    Private ReadOnly _logoBeeld As New Image With {.Height = 44, .MaxWidth = 200, .Stretch = Stretch.Uniform, .HorizontalAlignment = HorizontalAlignment.Left}
    Private ReadOnly _logoGeen As TextBlock = Kaart.CreateTextBlock("Geen logo: de naam van het bedrijf in de kleur.", "Muted")
    Private ReadOnly _logoPositie As New ComboBox With {.ItemsSource = New String() {"Logo links", "Logo rechts"}, .MinWidth = 140}
    ''' <summary>
    ''' Snaps to whole steps between 10 and 45, so the logo height is always an integer in that
    ''' range.
    ''' </summary>
    Private ReadOnly _logoHoogte As New Slider With {.Minimum = 10, .Maximum = 45, .TickFrequency = 1, .IsSnapToTickEnabled = True, .Width = 180}
    Private ReadOnly _kleur As New TextBox With {.Width = 90, .MaxLength = 7}
    Private ReadOnly _staal As New Border With {.Width = 26, .Height = 26, .CornerRadius = New CornerRadius(4)}
    Private ReadOnly _lettertype As New ComboBox With {.ItemsSource = Lettertypes, .MinWidth = 170}
    ''' <summary>
    ''' Each size is formatted with "0.#" plus " pt", so 10 becomes "10 pt" and 10.5 becomes "10.5
    ''' pt" (the decimal separator follows the current culture).
    ''' </summary>
    Private ReadOnly _grootte As New ComboBox With {.ItemsSource = Groottes.Select(Function(g) g.ToString("0.#") & " pt").ToList, .MinWidth = 90}
    Private ReadOnly _qr As New CheckBox With {.Content = "Betaalcode (QR) om met de bank-app te betalen"}
    Private ReadOnly _bedrijf As New CheckBox With {.Content = "Gegevens van het bedrijf onderaan elke pagina (adres, btw, rekening)"}
    Private ReadOnly _totalen As New CheckBox With {.Content = "Totalen onderaan (excl., btw, incl.)"}
    Private ReadOnly _btwTabel As New CheckBox With {.Content = "Btw per tarief bij de totalen"}
    Private ReadOnly _handtekening As New CheckBox With {.Content = "Vak voor naam en handtekening van de klant"}
    Private ReadOnly _uren As New CheckBox With {.Content = "Gewerkte uren en km als tweede tabel"}
    Private ReadOnly _margeBoven As NumericUpDown = Getal(0, 80), _margeRechts As NumericUpDown = Getal(0, 60),
                     _margeOnder As NumericUpDown = Getal(0, 80), _margeLinks As NumericUpDown = Getal(0, 60)
    Private ReadOnly _aanhef As TextBlock = Kaart.CreateTextBlock("", "Muted"), _slot As TextBlock = Kaart.CreateTextBlock("", "Muted")
    Private ReadOnly _voet As New TextBox With {.AcceptsReturn = True, .TextWrapping = TextWrapping.Wrap,
                                                .Height = 54, .Watermark = "bv. Op al onze documenten zijn onze algemene voorwaarden van toepassing (zie www…)."}

    Private ReadOnly _ontwerpen As New List(Of RadioButton)
    Private ReadOnly _briefpapierVak As New StackPanel With {
        .Spacing = 8, .Margin = New Thickness(28, 4, 0, 0)}
    Private ReadOnly _briefpapierBeeld As New Image With {
        .Height = 120, .Stretch = Stretch.Uniform, .HorizontalAlignment = HorizontalAlignment.Left}
    Private ReadOnly _briefpapierGeen As TextBlock = Kaart.CreateTextBlock("Nog geen briefpapier gekozen.", "Muted")
    Private ReadOnly _bpBoven As New Slider With {.Minimum = 10, .Maximum = 120, .TickFrequency = 1,
                                                  .IsSnapToTickEnabled = True, .Width = 180}
    Private ReadOnly _bpOnder As New Slider With {.Minimum = 10, .Maximum = 80, .TickFrequency = 1,
                                                  .IsSnapToTickEnabled = True, .Width = 180}
    Private ReadOnly _bpBovenTekst As TextBlock = Kaart.CreateTextBlock("", "Muted")
    Private ReadOnly _bpOnderTekst As TextBlock = Kaart.CreateTextBlock("", "Muted")
    Private ReadOnly _sjabloonToestand As TextBlock = Kaart.CreateTextBlock("", "Muted")
    Private ReadOnly _melding As TextBlock = Kaart.CreateTextBlock("", "Muted")

    Private _tekstTaal As Integer = 1
    Private ReadOnly _taalKolommen As New ComboBox With {.MinWidth = 130}
    Private ReadOnly _taalTeksten As New ComboBox With {.MinWidth = 130}
    Private ReadOnly _taalUitleg As TextBlock = Kaart.CreateTextBlock("", "Muted")

    Private _kop As New List(Of KolomKeuze)
    Private _kol As New List(Of KolomKeuze)
    Private ReadOnly _kopRijen As New StackPanel With {.Spacing = 2}
    Private ReadOnly _kolRijen As New StackPanel With {.Spacing = 2}

    Private _bedrijven As New List(Of LayoutBedrijfKeuze)
    Private ReadOnly _bedrijfRijen As New StackPanel With {.Spacing = 8}
    Private _hoofd As New Huisstijl
    Private _eigenBedrijven As New HashSet(Of Integer)
    Private ReadOnly _bedrijfKeuze As New ComboBox With {.MinWidth = 260}
    Private ReadOnly _eigenVoorBedrijf As New CheckBox With {.Content = "Eigen lay-out voor dit bedrijf",
                                                        .FontWeight = FontWeight.SemiBold}
    Private ReadOnly _bedrijfUitleg As TextBlock = Kaart.CreateTextBlock("", "Muted")
    Private ReadOnly _bewerkVak As New StackPanel With {.Spacing = 14}

    ' de gegevens van het gekozen bedrijf op het documenten-tabblad, met
    ' de BIC die op elk document staat
    Private ReadOnly _gegevens As TextBlock = Kaart.CreateTextBlock("", "Muted")
    Private ReadOnly _bic As New TextBox With {.Width = 140, .MaxLength = 14, .Watermark = "bv. GEBABEBB"}
    ''' <summary>
    ''' The BIC as it was last filled in or saved; BewaarBicAsync compares the box against it so an
    ''' unchanged BIC is not written again.
    ''' </summary>
    Private _bicWas As String = ""

    Private ReadOnly _voorbeeld As New Image With {.Stretch = Stretch.Uniform,
        .HorizontalAlignment = HorizontalAlignment.Center, .VerticalAlignment = VerticalAlignment.Top}
    Private ReadOnly _voorbeeldToestand As TextBlock = Kaart.CreateTextBlock("", "Muted")
    Private ReadOnly _nummer As New TextBox With {.Width = 120}
    Private ReadOnly _recent As New ComboBox With {.MinWidth = 40, .MaxWidth = 340,
                                                   .PlaceholderText = "recent…"}
    Private _voorbeeldPad As String = ""

    Public Sub New(diensten As Diensten, Optional soort As String = "factuur")
        _diensten = diensten
        ' An unknown soort falls back to the first known layout kind, and the document kind is
        ' always that kind's first document.
        _soort = If(Layoutsoorten.Zoek(soort), Layoutsoorten.Alle(0))
        _docSoort = _soort.Documenten(0)
        ' AndAlso binds tighter than OrElse, so the user may edit with the change right or as a
        ' logged-in administrator.
        _mag = diensten.Mag(21, Toegang.Wijzigen) OrElse diensten.Gebruiker IsNot Nothing AndAlso diensten.Gebruiker.IsAdministrator
        _gebruiken.Content = VertaalFuncties.VtF($"{SoortNaamT()}: afdrukken met deze lay-out (uit = de Crystal-lay-out van TALTENIX, zoals nu)")
        _handtekening.Content = VertaalFuncties.VtF($"Vak voor naam en handtekening van de {RelatieT()}")
        ' Outside French the watermark is the kind's word plus "nr.", for example "factuurnr.".
        _nummer.Watermark = If(Vertaling.IsFrans, "n° " & WoordT(), _soort.Woord & "nr.")
        Me.Content = Kaart.Laden("Lay-out laden…")
        ' Posting defers the load until after the constructor has returned, so the loading card
        ' shows first.
        Dispatcher.UIThread.Post(Async Sub() Await LaadAsync())
    End Sub

    Private Async Function ToonGegevensAsync() As Task
        Dim b As LayoutBedrijfKeuze = Nothing
        ' An explicitly chosen company wins, even if it is not in the list (b then stays Nothing).
        ' A single company is used as is. With no companies the service is asked for company 0,
        ' and a failure counts as no company. With several and none chosen, b stays Nothing.
        If _bedrijfId > 0 Then
            b = _bedrijven.FirstOrDefault(Function(x) x.Id = _bedrijfId)
        ElseIf _bedrijven.Count = 1 Then
            b = _bedrijven(0)
        ElseIf _bedrijven.Count = 0 Then
            Try
                b = Await _diensten.Huisstijlen.BedrijfAsync(0)
            Catch
                b = Nothing
            End Try
        End If
        _gegevensBedrijf = b
        ' The previous flag is kept and restored in Finally, so the early Return below also puts
        ' it back and a caller that was already loading stays loading.
        Dim wasLaden As Boolean = _laden
        _laden = True
        Try
            If b Is Nothing Then
                _gegevens.Text = "Er zijn meerdere facturatiebedrijven: kies bovenaan een bedrijf om zijn gegevens te zien en de BIC in te vullen. Op elk document komen de gegevens van zijn eigen bedrijf."
                _bic.Text = ""
                _bic.IsEnabled = False
                _bicWas = ""
                Return
            End If
            Dim regels As String() = {
                b.Naam,
                b.Adres,
                If(b.Btw <> "", VertaalFuncties.Vt("Btw ") & b.Btw, ""),
                If(b.Kbo <> "", VertaalFuncties.Vt("KBO ") & b.Kbo, ""),
                If(b.Iban <> "", "IBAN " & b.Iban, VertaalFuncties.Vt("Geen rekeningnummer: geen betaalcode.")),
                If(b.Iban2 <> "", "IBAN 2 " & b.Iban2, ""),
                String.Join("  ·  ", New String() {b.Tel, b.Email, b.Website}.Where(Function(s) s <> ""))}
            Dim gevuld As IEnumerable(Of String) = regels.Where(Function(s) s <> "")
            _gegevens.Text = String.Join(vbLf, gevuld) & If(b.Btw = "", vbLf & VertaalFuncties.Vt("Let op: er is geen btw-nummer ingevuld in TALTENIX."), "")
            _bic.Text = b.Bic
            _bicWas = b.Bic
            ' The BIC is only editable when the user may change it and the company has an IBAN,
            ' since the BIC is saved against that IBAN.
            _bic.IsEnabled = _mag AndAlso b.Iban <> ""
        Finally
            _laden = wasLaden
        End Try
    End Function

    ''' <summary>
    ''' Returns (may go on, was saved): (True, False) when there is nothing to save, (False, False)
    ''' with a message when the BIC is invalid, and (True, True) after saving.
    ''' </summary>
    Private Async Function BewaarBicAsync() As Task(Of (Boolean, Boolean))
        Dim bedrijf As LayoutBedrijfKeuze = _gegevensBedrijf
        If bedrijf Is Nothing OrElse bedrijf.Iban = "" Then Return (True, False)
        ' The BIC goes through the same normalisation as an IBAN, so the comparison with _bicWas
        ' and the validity check see the normalised form.
        Dim bic As String = Betaalbestand.NormaalIban(_bic.Text)
        If bic = Betaalbestand.NormaalIban(_bicWas) Then Return (True, False)
        If Not Betaalbestand.BicGeldig(bic) Then
            _melding.Text = "De BIC klopt niet: 8 of 11 tekens (bv. GEBABEBB), of leeg."
            Return (False, False)
        End If
        Await _diensten.Huisstijlen.BewaarBicAsync(bedrijf.Iban, bic)
        Dim iban As String = Betaalbestand.NormaalIban(bedrijf.Iban)
        ' The BIC is stored per IBAN, so every listed company with the same normalised IBAN gets
        ' the new BIC in memory too.
        For Each andere In _bedrijven.Where(Function(x) Betaalbestand.NormaalIban(x.Iban) = iban)
            andere.Bic = bic
        Next
        bedrijf.Bic = bic
        _bicWas = bic
        ' Writing the normalised BIC back into the box happens with _laden raised, so the change
        ' comes from code and not from an edit.
        _laden = True
        _bic.Text = bic
        _laden = False
        Return (True, True)
    End Function
End Class
