Imports Avalonia.Controls
Imports Avalonia.Controls.Primitives
Imports Avalonia.Layout
Imports Avalonia.Media
Imports PrivoNix.Eigen
Imports PrivoNix.Relaties
Imports PrivoNix.Aankoop

''' <summary>Bouwt de invoercontrole voor één eigen veld van het actieve bestand.</summary>
''' <remarks>
''' Welk soort control wordt gekozen volgt de metadata in <see cref="EigenVeld.Soort"/>. Een <c>keuze</c>-veld
''' wordt een combo op de lijst, een <c>klant</c>- of een <c>project</c>-veld een <see cref="ZoekVak"/> dat via
''' de diensten zoekt. <see cref="Lees"/> en <see cref="Stand"/>/<see cref="ZetStand"/> geven toegang tot de
''' opgebouwde waarde.
'''
''' De datumcontrole ontleedt de opmaak <c>yyyy-MM-dd</c>; een anders opgemaakte waarde toont een lege datum.
''' </remarks>
Public Class EigenVeldInvoer

    ''' <summary>Vaste nl-BE-cultuur voor de weergave van getallen.</summary>
    Private Shared ReadOnly Nl As Globalization.CultureInfo = Globalization.CultureInfo.GetCultureInfo("nl-BE")

    ''' <summary>Het veld dat deze invoer bedient.</summary>
    Public ReadOnly Property Veld As EigenVeld

    ''' <summary>De opgebouwde invoercontrole.</summary>
    Public ReadOnly Property Vak As Control

    ''' <summary>
    ''' Het echte invoerelement: het zoekvak bij een verwijzing, anders het vak zelf. Het bewaren leest de
    ''' stand via <see cref="Stand"/>/<see cref="Lees"/>, ook bij een verwijzing achter een samengesteld vak.
    ''' </summary>
    Public ReadOnly Property Invoer As Control

    ''' <summary>Aangeroepen na een verandering van deze invoer, dus ook na het wissen ervan.</summary>
    ''' <remarks>
    ''' Enkel bij een verandering door de gebruiker, niet bij het zetten van de stand via <see cref="ZetStand"/>.
    ''' </remarks>
    Public Property NaKeuze As Action

    ''' <summary>De ingevoerde waarde, zoals die in het bestand terechtkomt.</summary>
    Private ReadOnly _lees As Func(Of String)

    ''' <summary>De stand van de keuze: de id bij een verwijzing.</summary>
    Private ReadOnly _keuzeStand As Func(Of String)

    ''' <summary>Zet de stand van de keuze: de id bij een verwijzing.</summary>
    Private ReadOnly _zetKeuze As Action(Of String)

    Public Sub New(diensten As Diensten, v As EigenVeld, r As EigenRij, magWijzigen As Boolean)
        _Veld = v
        Dim waarde As String = r.Waarde(v.Sleutel)

        Select Case v.Soort
            Case "lang"
                Dim t As New TextBox With {.Text = waarde, .AcceptsReturn = True, .TextWrapping = TextWrapping.Wrap, .Height = 96, .IsReadOnly = Not magWijzigen}
                _Vak = t
                _lees = Function() t.Text

            Case "getal", "bedrag"
                'De bewaarde waarde staat in invariante opmaak; het vak toont ze in nl-BE-opmaak, naar de soort afgerond.
                Dim maxDec As Decimal
                ' A parseable stored value is shown in nl-BE form, e.g. "1234.5" becomes "1234,50"
                ' for an amount and "1234,5" for a number; anything unparseable is shown as
                ' stored.
                Dim anders As String = If(Decimal.TryParse(waarde, Globalization.NumberStyles.Number, Globalization.CultureInfo.InvariantCulture, maxDec), maxDec.ToString(If(v.Soort = "bedrag", "0.00", "0.####"), Nl), waarde)
                Dim p As New TextBox With {.Text = anders, .MaxWidth = 220, .HorizontalAlignment = HorizontalAlignment.Left, .Watermark = If(v.Soort = "bedrag", "0,00", "0"), .IsReadOnly = Not magWijzigen}
                _Vak = p
                _lees = Function() p.Text

            Case "datum"
                Dim d As New CalendarDatePicker With {.SelectedDateFormat = CalendarDatePickerFormat.Short, .Width = 180, .HorizontalAlignment = HorizontalAlignment.Left, .IsEnabled = magWijzigen}
                Dim dt As DateTime
                If DateTime.TryParseExact(waarde, "yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, dt) Then d.SelectedDate = dt
                _Vak = d
                _lees = Function() If(d.SelectedDate.HasValue, d.SelectedDate.Value.ToString("yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture), "")

            Case "janee"
                Dim k As New CheckBox With {.IsChecked = (waarde = "1"), .IsEnabled = magWijzigen}
                _Vak = k
                _lees = Function() If(k.IsChecked, "1", "0")

            Case "keuze"
                'Enkel de waarden van de lijst. Staat de bewaarde waarde niet op de lijst, dan tonen we ze
                'toch, zodat ze niet ongemerkt verloren gaat.
                Dim items As New List(Of String) From {""}
                items.AddRange(v.KeuzeLijst)
                ' Compared case-insensitively, so a stored value that differs from a list entry
                ' only in case is not added twice.
                If waarde <> "" AndAlso Not items.Contains(waarde, StringComparer.OrdinalIgnoreCase) Then
                    items.Add(waarde)
                End If
                Dim cb As New ComboBox With {.ItemsSource = items, .MinWidth = 220, .IsEnabled = magWijzigen}
                ' This selects the list's own spelling of the value; an empty stored value selects
                ' the leading empty entry.
                cb.SelectedItem = items.FirstOrDefault(Function(k) k.Equals(waarde, StringComparison.OrdinalIgnoreCase))
                _Vak = cb
                ' No selection reads back as an empty string.
                _lees = Function() If(TryCast(cb.SelectedItem, String), "")

            Case "klant"
                Dim bewaardeKlant As String = waarde, klantNaam As String = Nothing
                Dim zoek As New ZoekVak With {.Watermark = "Zoek een klant of leverancier", .IsEnabled = magWijzigen}
                zoek.Tekst = If(r.Namen.TryGetValue(v.Sleutel, klantNaam), klantNaam, "")
                ' Maps each id to the text shown for it. Setting the state back to an earlier id
                ' then restores its name without a search, and the "" entry makes setting "" empty
                ' the box.
                Dim nogTeVinden As New Dictionary(Of String, String) From {{"", ""}}
                nogTeVinden(bewaardeKlant) = zoek.Tekst
                zoek.Snel = Async Function(t, annuleer)
                                Return Await diensten.Relaties.ZoekAsync(t, RelatieFilter.Alle, False, 30, annuleer)
                            End Function
                zoek.Weergave = Function(o) Kaart.CreateTextBlock(DirectCast(o, RelatieKort).Naam & If(DirectCast(o, RelatieKort).Gemeente <> "", "  ·  " & DirectCast(o, RelatieKort).Gemeente, ""), New String() {"Body"})
                AddHandler zoek.Gekozen, Sub(o)
                                             ' The id is kept in invariant form so the stored
                                             ' value does not depend on the user's culture.
                                             bewaardeKlant = DirectCast(o, RelatieKort).Id.ToString(Globalization.CultureInfo.InvariantCulture)
                                             zoek.Tekst = DirectCast(o, RelatieKort).Naam
                                             nogTeVinden(bewaardeKlant) = zoek.Tekst
                                             NaKeuze?.Invoke()
                                         End Sub
                _Vak = MetWissen(zoek, Sub()
                                           ' The id is reset before NaKeuze runs, so the callback
                                           ' already sees no choice.
                                           bewaardeKlant = ""
                                           zoek.Leeg()
                                           NaKeuze?.Invoke()
                                       End Sub, magWijzigen)
                _Invoer = zoek
                'Een leeg zoekvak telt als geen keuze.
                _lees = Function() If(String.IsNullOrWhiteSpace(zoek.Tekst), "", bewaardeKlant)
                _keuzeStand = Function() bewaardeKlant
                _zetKeuze = Sub(nieuw)
                                bewaardeKlant = nieuw
                                Dim naam As String = Nothing
                                ' An id never shown in this input gets an empty box. It then reads
                                ' back as "" through Lees, while Stand still returns the id.
                                zoek.Tekst = If(nogTeVinden.TryGetValue(nieuw, naam), naam, "")
                            End Sub

            Case "project"
                Dim bewaardeProject As String = waarde, projectNaam As String = Nothing
                Dim zoek As New ZoekVak With {.Watermark = "Zoek een project", .IsEnabled = magWijzigen}
                ' Unlike a customer, a project without a known name shows its stored id, so the
                ' box is not empty and the id still reads back.
                zoek.Tekst = If(r.Namen.TryGetValue(v.Sleutel, projectNaam), projectNaam, waarde)
                Dim nogTeVinden As New Dictionary(Of String, String) From {{"", ""}}
                nogTeVinden(bewaardeProject) = zoek.Tekst
                zoek.Snel = Async Function(t, annuleer)
                                Return Await diensten.Bestelbonnen.ZoekProjectenAsync(t, 30, annuleer)
                            End Function
                zoek.Weergave = Function(o) Kaart.CreateTextBlock(DirectCast(o, BestelProject).Id & "  " & DirectCast(o, BestelProject).Omschrijving, New String() {"Body"})
                AddHandler zoek.Gekozen, Sub(o)
                                             bewaardeProject = DirectCast(o, BestelProject).Id
                                             zoek.Tekst = DirectCast(o, BestelProject).Id & " " & DirectCast(o, BestelProject).Omschrijving
                                             nogTeVinden(bewaardeProject) = zoek.Tekst
                                             NaKeuze?.Invoke()
                                         End Sub
                _Vak = MetWissen(zoek, Sub()
                                           bewaardeProject = ""
                                           zoek.Leeg()
                                           NaKeuze?.Invoke()
                                       End Sub, magWijzigen)
                _Invoer = zoek
                _lees = Function() If(String.IsNullOrWhiteSpace(zoek.Tekst), "", bewaardeProject)
                _keuzeStand = Function() bewaardeProject
                _zetKeuze = Sub(nieuw)
                                bewaardeProject = nieuw
                                Dim naam As String = Nothing
                                ' An unknown project id is shown as the id itself.
                                zoek.Tekst = If(nogTeVinden.TryGetValue(nieuw, naam), naam, nieuw)
                            End Sub

            ' Any unrecognised kind gets a plain one-line text box.
            Case Else
                Dim t As New TextBox With {.Text = waarde, .IsReadOnly = Not magWijzigen}
                _Vak = t
                _lees = Function() t.Text

        End Select

        ' For every kind except the lookups, the control itself is the input element.
        If Invoer Is Nothing Then _Invoer = Vak

    End Sub

    ''' <summary>De ingevoerde waarde, zoals die bewaard wordt.</summary>
    Public Function Lees() As String
        ' A null text counts as empty, and surrounding spaces are never stored.
        Return If(_lees(), "").Trim()
    End Function

    ''' <summary>De bewaarde stand: de id bij een verwijzing, anders de zichtbare waarde.</summary>
    Public Function Stand() As String
        ' Without a lookup, the state is the visible value of the input element.
        If _keuzeStand Is Nothing Then Return Stappen.Waarde(Invoer)
        Return _keuzeStand()
    End Function

    ''' <summary>Zet de bewaarde stand, de id bij een verwijzing, opnieuw (bv. bij een kopie).</summary>
    Public Sub ZetStand(w As String)
        ' For a lookup only the id and its remembered text change, and NaKeuze is not called.
        If _zetKeuze IsNot Nothing Then _zetKeuze(w) : Exit Sub
        Stappen.ZetWaarde(Invoer, w)
    End Sub

    ''' <summary>Naast het vak een kleine knop die het leegmaakt; enkel zichtbaar op schrijfbare velden.</summary>
    Public Shared Function MetWissen(vak As Control, wis As Action, zichtbaar As Boolean) As Control
        ' The button is hidden rather than left out, so read-only fields keep the same layout and
        ' width.
        Dim wisKnop As New Button With {.Content = "×", .Padding = New Avalonia.Thickness(10, 4), .Margin = New Avalonia.Thickness(4, 0, 0, 0), .VerticalAlignment = VerticalAlignment.Stretch, .IsVisible = zichtbaar}
        wisKnop.Classes.Add("Secondary")
        ToolTip.SetTip(wisKnop, "Leegmaken")
        ' Only the caller's action decides what clearing resets. The button itself only invokes
        ' it.
        AddHandler wisKnop.Click, Sub(s, e) wis.Invoke()
        Dim raster As New Grid With {.ColumnDefinitions = New ColumnDefinitions("*,Auto"), .Width = 460, .HorizontalAlignment = HorizontalAlignment.Left}
        raster.Children.Add(vak)
        Grid.SetColumn(wisKnop, 1)
        raster.Children.Add(wisKnop)
        Return raster
    End Function

End Class
