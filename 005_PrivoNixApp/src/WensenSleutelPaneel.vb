' Shows, tests, saves and erases the access key and server address for the wishes service, which
' live as company-wide ERP settings. The constructor builds the controls, disables editing when
' the rights check fails, wires the three buttons and queues LaadAsync on the UI thread. TestAsync
' checks a connection made of the typed values layered over the stored ones, without writing
' anything. BewaarAsync validates, encrypts the key and writes both settings, and WisAsync blanks
' the key after confirmation. Both then call LaadAsync, which rereads the settings and updates the
' status text, the address box and the erase button.
Imports Avalonia.Controls
Imports Avalonia.Input
Imports Avalonia.Interactivity
Imports Avalonia.Layout
Imports Avalonia.Media
Imports Avalonia.Threading
Imports PrivoNix.Aanmelding
Imports PrivoNix.Data
Imports PrivoNix.Data.Beheer
Imports PrivoNix.Data.Wensen
Imports PrivoNix.Wensen

''' <summary>
''' Paneel om de sleutel voor het wensenportaal bij te houden (Beheer >
''' Instellingen). Met de sleutel van Taltenix dien je wensen in voor de ERP
''' (Hulp › Wensen en ideeën). Bewaard in de database van het bedrijf,
''' versleuteld met de sleutel van het bedrijf, net als de eigen
''' wachtwoorden en sleutels.
''' </summary>
Public Class WensenSleutelPaneel
    Inherits UserControl

    Private ReadOnly _diensten As Diensten
    ''' <summary>
    ''' Result of the rights check. It gates both text boxes, the erase button and the save button,
    ''' but the test button is never disabled, so a read-only user can still test.
    ''' </summary>
    Private ReadOnly _mag As Boolean
    Private ReadOnly _sleutel As TextBox
    Private ReadOnly _adres As TextBox
    Private ReadOnly _staat As TextBlock
    Private ReadOnly _melding As TextBlock
    Private ReadOnly _wis As Button
    ''' <summary>
    ''' Set only by LaadAsync from the decrypted stored key, and decides whether the erase button is
    ''' visible.
    ''' </summary>
    Private _heeftSleutel As Boolean

    Public Sub New(diensten As Diensten)
        ' The key is masked and never filled in from storage. An empty box means "keep the stored
        ' key", both in VerbindingAsync and in BewaarAsync.
        _sleutel = New TextBox With {.PasswordChar = "●"c, .Watermark = "1A2B-3C4D-… (leeg = ongewijzigd)", .Width = 480, .HorizontalAlignment = HorizontalAlignment.Left, .FontFamily = New FontFamily("Consolas, Cascadia Mono, monospace")}
        ' The watermark shows the default URL, because a blank address falls back to it when
        ' testing and is stored as an empty value.
        _adres = New TextBox With {.Watermark = HttpWensen.StandaardUrl, .Width = 480, .HorizontalAlignment = HorizontalAlignment.Left}
        _staat = Kaart.CreateTextBlock("", "Muted")
        _melding = Kaart.CreateTextBlock("", "Muted")
        _wis = New Button With {.Content = "Sleutel wissen", .IsVisible = False}

        _diensten = diensten
        _mag = diensten.Mag(19, Toegang.Volledig)

        ' The CType gives the array literal the common type InputElement so TextBoxes and a Button
        ' fit in it. The test button is left out of this loop on purpose.
        For Each c In {CType(_sleutel, InputElement), _adres, _wis}
            c.IsEnabled = _mag
        Next
        _wis.Classes.Add("Secondary")
        Dim bewaar = New Button With {.Content = "Bewaren", .IsEnabled = _mag}
        bewaar.Classes.Add("Primary")
        Dim test = New Button With {.Content = "Testen"}
        test.Classes.Add("Secondary")
        ' Each awaited method catches its own failures and reports them in _melding or _staat.
        AddHandler bewaar.Click, Async Sub(s, e) Await BewaarAsync()
        AddHandler test.Click, Async Sub(s, e) Await TestAsync()
        AddHandler _wis.Click, Async Sub(s, e) Await WisAsync()

        Dim uitleg = Kaart.CreateTextBlock("Met de sleutel van Taltenix dien je in Hulp › Wensen en ideeën wensen in voor de ERP, stem je op de wensen van andere klanten en zie je wat Taltenix ermee doet. De sleutel wordt versleuteld bewaard in de database van dit bedrijf: zo heeft elke collega ze meteen. Nog geen sleutel? Vraag er een aan Taltenix (support@wensenportaal.example).", "Muted")
        uitleg.TextWrapping = TextWrapping.Wrap
        _staat.TextWrapping = TextWrapping.Wrap
        _melding.TextWrapping = TextWrapping.Wrap
        Dim rij As New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 10}
        rij.Children.Add(bewaar)
        rij.Children.Add(test)
        rij.Children.Add(_wis)
        _melding.VerticalAlignment = VerticalAlignment.Center
        rij.Children.Add(_melding)

        Dim paneel As New StackPanel With {.Spacing = 8}
        paneel.Children.Add(uitleg)
        paneel.Children.Add(Kaart.CreateTextBlock("Sleutel", "FieldLabel"))
        paneel.Children.Add(_sleutel)
        paneel.Children.Add(Kaart.CreateTextBlock("Adres (leeg = de server van Taltenix)", "FieldLabel"))
        paneel.Children.Add(_adres)
        paneel.Children.Add(_staat)
        paneel.Children.Add(rij)
        ' Shown only in read-only mode; any later test message overwrites it.
        If Not _mag Then _melding.Text = "Enkel bekijken: je hebt in TALTENIX geen recht om de instellingen te wijzigen."
        Content = paneel

        ' Loading is posted rather than awaited, so it runs after the constructor has returned and
        ' the controls exist.
        Dispatcher.UIThread.Post(Async Sub() Await LaadAsync())
    End Sub

    ''' <summary>De gevraagde verbinding: het ingevulde, anders wat bewaard is (niet naar de databank geschreven).</summary>
    Private Async Function VerbindingAsync() As Task(Of WensenVerbinding)
        ' Starts from the stored connection. A typed key replaces the stored one only when it is
        ' not blank after trimming. The address is always replaced, so a blank box gives
        ' StandaardUrl even if another URL is stored.
        Dim v = Await WensenInstellingen.VerbindingAsync(_diensten.Bedrijfsinstellingen)
        If (_sleutel.Text IsNot Nothing AndAlso _sleutel.Text.Trim() <> "") Then v.Sleutel = _sleutel.Text.Trim()
        v.Url = If(String.IsNullOrWhiteSpace(_adres.Text), HttpWensen.StandaardUrl, _adres.Text.Trim())
        Return v
    End Function

    Private Async Function TestAsync() As Task
        _melding.Text = VertaalFuncties.Vt("Even kijken bij Taltenix…")
        Try
            Dim p = Await VerbindingAsync()
            ' The factory always hands back this one prepared connection, so the test uses unsaved
            ' values.
            Dim a = Await New HttpWensen(Function() Task.FromResult(p)).WieAsync(False)
            _melding.Text = If(a.Beheerder, VertaalFuncties.VtF($"In orde: verbonden als {a.Bedrijf} (beheerder: Taltenix)."), VertaalFuncties.VtF($"In orde: verbonden als {a.Bedrijf}."))
        Catch ex As WensenFout
            _melding.Text = WensenTeksten.Uitleg(ex)
        Catch ex As Exception
            _melding.Text = VertaalFuncties.Vt("Testen lukte niet: ") & ex.Message
        End Try
    End Function

    Private Async Function BewaarAsync() As Task
        Dim sleutel = If(_sleutel.Text, "").Trim()
        Dim adres = If(_adres.Text, "").Trim()
        ' NormaleSleutel returning an empty string marks the key as invalid. An empty box skips
        ' this check, because it means no key change.
        If sleutel <> "" AndAlso WensStatussen.NormaleSleutel(sleutel) = "" Then
            _melding.Text = "Dit is geen geldige sleutel: 32 tekens (0-9 en A-F), in groepjes van 4."
            Return
        End If
        If adres <> "" AndAlso Not HttpWensen.IsVeiligAdres(adres) Then
            _melding.Text = "Het adres moet met https:// beginnen."
            Return
        End If
        Try
            ' The key is normalised before it is encrypted. The URL is always written, and typing
            ' exactly StandaardUrl stores "", the same as leaving the box blank.
            If sleutel <> "" Then Await _diensten.Bedrijfsinstellingen.BewaarErpWaardeAsync("Extensies\Wensen\Sleutel", Bedrijfsgeheim.Versleutel(WensStatussen.NormaleSleutel(sleutel)))
            Await _diensten.Bedrijfsinstellingen.BewaarErpWaardeAsync("Extensies\Wensen\Url", If(adres = HttpWensen.StandaardUrl, "", adres))
        Catch ex As Exception
            _melding.Text = VertaalFuncties.Vt("Niet bewaard: ") & ex.Message
            Return
        End Try
        ' Clearing the box returns the field to its "empty = unchanged" state before the reload
        ' refreshes the status.
        _sleutel.Text = ""
        _melding.Text = "Bewaard. Hulp › Wensen en ideeën gebruikt nu deze sleutel."
        Await LaadAsync()
    End Function

    Private Async Function WisAsync() As Task
        ' Continues only when VraagAsync returns 1. Only the key is blanked; the stored URL stays.
        If Await Dialoog.VraagAsync(Me, "Sleutel wissen?", "Zonder sleutel kan niemand van dit bedrijf nog wensen indienen of bekijken. De sleutel zelf blijft geldig bij Taltenix.", "Annuleren", "Wissen") <> 1 Then Return
        Try
            Await _diensten.Bedrijfsinstellingen.BewaarErpWaardeAsync("Extensies\Wensen\Sleutel", "")
            _melding.Text = "De sleutel is gewist."
        Catch ex As Exception
            _melding.Text = VertaalFuncties.Vt("Niet gewist: ") & ex.Message
        End Try
        ' The reload runs whether or not the erase succeeded, so the status reflects what is
        ' actually stored.
        Await LaadAsync()
    End Function

    Private Async Function LaadAsync() As Task
        Try
            ' A key counts as present only if it decrypts to a non-empty string. If reading or
            ' decrypting throws, _heeftSleutel keeps its previous value.
            _heeftSleutel = Bedrijfsgeheim.Ontsleutel(Await _diensten.Bedrijfsinstellingen.ErpWaardeAsync("Extensies\Wensen\Sleutel")) <> ""
            ' An address stored as empty leaves the box blank, so the default URL shows as the
            ' watermark.
            _adres.Text = Await _diensten.Bedrijfsinstellingen.ErpWaardeAsync("Extensies\Wensen\Url")
            _staat.Text = If(_heeftSleutel, "Er is een sleutel ingevuld voor dit bedrijf.", "Nog geen sleutel voor dit bedrijf.")
            _wis.IsVisible = _heeftSleutel
        Catch ex As Exception
            _staat.Text = VertaalFuncties.Vt("Laden lukte niet: ") & ex.Message
        End Try
    End Function
End Class
