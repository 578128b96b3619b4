Imports Avalonia.Controls
Imports Avalonia.Interactivity
Imports Avalonia.Threading
Imports PrivoNix.Data.Routes

''' <summary>
''' Berekent met OpenRouteService het aantal km (enkele rit) van het bedrijfsadres naar
''' een adres.
'''
''' Afstandberekening.VanzelfBerekenen(d, naar, relatieId, volgnr, vorige,
''' Sub(km, bericht) ...) berekent en bewaart de km vanzelf;
''' Afstandberekening.Uitleg(route) geeft de tekst bij een berekende route;
''' Afstandberekening.Knop(d, adres, kmVak, meldingVak) geeft de "Berekenen"-knop.
''' </summary>
Public NotInheritable Class Afstandberekening

    ' Het vertrekpunt (het bedrijfsadres) wordt bewaard, samen met de sleutel
    ' (database en adres) waarvoor het gezocht werd.
    Private Shared _vertrek As Plaats
    Private Shared _vertrekSleutel As String

    ''' <summary>
    ''' Private constructor: the class only has shared members.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary> Na een wissel van bedrijf: het bedrijfsadres opnieuw zoeken. </summary>
    Public Shared Sub Vergeet()
        ' Both fields are cleared together, so a stale start point can never match a key.
        _vertrek = Nothing
        _vertrekSleutel = Nothing
        Kaartlinks.VergeetBedrijfsadres()
    End Sub

    ''' <summary>
    ''' Berekent het enkele-rit-aantal naar `naar`, en bewaart het indien vanzelf
    ''' berekenen ingeschakeld is. Fouten worden via `klaar` gemeld. `vorige` is het
    ''' huidige aantal km: enkel een verandering wordt bewaard.
    ''' </summary>
    Public Shared Sub VanzelfBerekenen(d As Diensten, naar As Routeadres,
                                       relatieId As Integer, volgnr As Integer,
                                       vorige As Double,
                                       klaar As Action(Of Double?, String))
        ' When there is no service container or relatieId is zero, this returns without calling
        ' klaar.
        If d Is Nothing OrElse relatieId = 0 Then Return

        VanzelfBerekenen(d, naar, vorige,
                         Function(km) New SqlAfstanden(d.Database).ZetVanzelfAsync(relatieId, volgnr, km, vorige),
                         klaar)
    End Sub

    ''' <summary>Zoals de voorgaande, voor eender welke relatie: `bewaar` slaat `km` op.</summary>
    Public Shared Sub VanzelfBerekenen(d As Diensten, naar As Routeadres, vorige As Double,
                                       bewaar As Func(Of Double, Task(Of Boolean)),
                                       klaar As Action(Of Double?, String))
        ' A missing or empty address posts nothing and never calls klaar.
        If d Is Nothing OrElse naar Is Nothing OrElse naar.IsLeeg Then Return

        ' Pas later uitvoeren, op de UI-thread.
        Dispatcher.UIThread.Post(Async Sub()
                                     Try
                                         ' Vanzelf berekenen niet ingeschakeld = geen herberekening (en geen foutmelding).
                                         If Not Await RouteInstellingen.VanzelfAsync(d.Bedrijfsinstellingen) Then Return

                                         Dim route = Await BerekenAsync(d, naar)
                                         ' A match on only the neighbourhood or municipality is
                                         ' never saved automatically. The user gets a message
                                         ' asking them to check the address.
                                         If route.Naar.IsBenaderend Then
                                             klaar(Nothing,
                                                   Vt("Km niet vanzelf bewaard: enkel de buurt of de gemeente werd gevonden. Kijk het adres na en klik op Berekenen."))
                                             Return
                                         End If
                                         ' An unchanged distance is neither saved nor reported, so
                                         ' klaar is not called.
                                         If route.Km = vorige Then Return
                                         If Await bewaar(route.Km) Then klaar(route.Km, Uitleg(route) & " " & Vt("Vanzelf berekend en bewaard."))
                                     Catch fout As RouteFout
                                         klaar(Nothing, Vt("Km niet vanzelf berekend: ") & fout.Message)
                                     Catch
                                         ' Onverwachte fout: de gebruiker werkt gewoon verder.
                                     End Try
                                 End Sub)
    End Sub

    ''' <summary>De uitleg bij een berekende route.</summary>
    Public Shared Function Uitleg(r As Route, Optional vorige As Double? = Nothing) As String
        Uitleg = VtF($"{r.Km:0} km · {r.Minuten} min met de auto, enkele rit, naar {r.Naar.Label}.")
        If r.Naar.IsBenaderend Then Uitleg &= " " & Vt("Let op: het precieze adres werd niet gevonden, enkel de buurt of de gemeente.")
        ' The old value is mentioned only when it is non-zero and differs. For example, a previous
        ' 12.46 km with a new 14 km gives "Was 12.5 km.".
        If vorige.HasValue AndAlso vorige.Value <> 0 AndAlso vorige.Value <> r.Km Then Uitleg &= " " & VtF($"Was {vorige.Value:0.#} km.")
    End Function

    ''' <summary>
    ''' De "Berekenen"-knop die bij een adres hoort. Na een geslaagde berekening komt het
    ''' enkele-rit-aantal in het meegegeven vak (`km`) — enkel in het vak, pas bewaard
    ''' bij een klik op Bewaren — en wordt het gemeld in `melding`.
    ''' </summary>
    Public Shared Function Knop(d As Diensten, adres As Func(Of Routeadres), km As TextBox, melding As TextBlock) As Button
        Dim b As New Button With {.Content = "Berekenen", .Padding = New Avalonia.Thickness(10, 2)}
        b.Classes.Add("Secondary")
        ToolTip.SetTip(b, "Het aantal km met de auto van je bedrijf naar dit adres (enkele rit), met de wegen van OpenStreetMap. Het komt in het vak; bewaard wordt het pas met Bewaren.")
        AddHandler b.Click, Async Sub(sender As Object, e As RoutedEventArgs)
                                 ' The button stays disabled while the route is awaited, so a
                                 ' second click cannot start a parallel calculation.
                                 If Not b.IsEnabled Then Return
                                 b.IsEnabled = False
                                 melding.Text = Vt("Even rekenen…")
                                 melding.IsVisible = True

                                 Try
                                     Dim vorigeKm As Double
                                     ' The old field value is used only for the "Was … km" note in
                                     ' the message. Unreadable text gives no note.
                                     Dim heeftVorige = Fichevelden.LeesGetal(km.Text, vorigeKm)

                                     Dim route = Await BerekenAsync(d, adres())
                                     ' The field gets whole kilometres in the current culture, so
                                     ' 12.6 becomes "13".
                                     km.Text = route.Km.ToString("0", Globalization.CultureInfo.CurrentCulture)
                                     melding.Text = Uitleg(route, If(heeftVorige, New Double?(vorigeKm), Nothing)) & " " & Vt("Nog niet bewaard.")
                                 Catch fout As RouteFout
                                     melding.Text = fout.Message
                                 Catch ex As Exception
                                     melding.Text = Vt("Berekenen lukte niet: ") & ex.Message
                                 Finally
                                     b.IsEnabled = True
                                 End Try
                             End Sub
        Return b
    End Function

    ''' <summary>De rit berekenen van het bedrijfsadres naar het meegegeven adres.</summary>
    Public Shared Async Function BerekenAsync(d As Diensten, naar As Routeadres) As Task(Of Route)
        ' The address check runs before the key check, so an empty address is always reported
        ' first.
        If naar Is Nothing OrElse naar.IsLeeg Then Throw New RouteFout(Vt("Vul eerst het adres in (minstens de postcode of de gemeente)."), 0)
        If Not Await RouteInstellingen.HeeftSleutelAsync(d.Bedrijfsinstellingen) Then Throw New RouteFout(Vt("Er is nog geen sleutel van OpenRouteService. Vul ze in bij Beheer › Bedrijfsinstellingen › Extensies (gratis)."), 0)

        Dim ors = Await RouteInstellingen.DienstAsync(d.Bedrijfsinstellingen)
        Dim vertrek = Await VertrekAsync(d, ors)
        Dim bestemming = Await ors.ZoekAsync(naar)
        Return Await ors.RouteAsync(vertrek, bestemming)
    End Function

    ' Het vertrekpunt: het bedrijfsadres, bewaard per database en adres.
    Public Shared Async Function VertrekAsync(d As Diensten, ors As OpenRouteService) As Task(Of Plaats)
        Dim tekst = Await Kaartlinks.BedrijfsadresAsync(d)
        If tekst = "" Then Throw New RouteFout(Vt("Het vertrekadres is niet gekend: vul het adres van je bedrijf in TALTENIX in (Bedrijfsgegevens), of een vertrekadres bij Beheer › Bedrijfsinstellingen › Extensies."), 0)
        Dim sleutel = Instellingen.Huidig.Database & "|" & tekst

        ' The cached start point is reused only while both the database and the company address
        ' text are unchanged. Changing either one triggers a new lookup.
        If _vertrek IsNot Nothing AndAlso _vertrekSleutel = sleutel Then Return _vertrek

        ' The key is stored only after the lookup succeeds. If ZoekAsync throws, the key no longer
        ' matches, so the next call searches again.
        _vertrek = Await ors.ZoekAsync(Routeadres.VanTekst(tekst))
        _vertrekSleutel = sleutel
        Return _vertrek
    End Function

End Class
