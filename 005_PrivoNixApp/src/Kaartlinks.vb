Imports Avalonia.Controls
Imports Avalonia.Layout

''' <summary>
''' Geeft een adres of een gebeurtenismelding een <b>kaart</b> en een <b>route</b>,
''' als een Google Maps-link (geen API-sleutel nodig): <c>…&amp;origin=<em>van</em>
''' &amp;destination=<em>naar</em></c> geeft de route, met de afstand en de reistijd
''' op de kaart, en opent in de browser.
''' </summary>
Public Module Kaartlinks

    ''' <summary>
    ''' Het <em>vertreklandschap</em> of -adres (uit <c>Extensies\Route\Vertrek</c>),
    ''' waarvan de route start. Valt terug op het bedrijfsadres van de
    ''' <i>Huisstijlen</i> als het niet is ingevuld.
    ''' </summary>
    Public Async Function BedrijfsadresAsync(d As Diensten) As Task(Of String)
        ' The cached address is reused only while the same database is active. Switching
        ' databases fetches it again.
        Dim db = Instellingen.Huidig.Database
        ' A cached empty string is returned as is. A cached Nothing fails this test, so the
        ' lookup runs again.
        If _bedrijf IsNot Nothing AndAlso _bedrijfDb = db Then Return _bedrijf
        Dim adres = ""
        Try
            adres = (Await d.Bedrijfsinstellingen.ErpWaardeAsync("Extensies\Route\Vertrek"))?.Trim
            ' VB string equality treats Nothing as "", so a missing setting also falls back to
            ' the company address.
            If adres = "" Then
                Dim bedrijf = Await d.Huisstijlen.BedrijfAsync(0)
                adres = bedrijf?.Adres
            End If
        Catch
            Return adres
        End Try
        _bedrijf = adres
        _bedrijfDb = db
        Return adres
    End Function

    Private _bedrijf As String
    Private _bedrijfDb As String

    ''' <summary>
    ''' Call this after the departure setting or company address changes, so the next route
    ''' reads it again.
    ''' </summary>
    Public Sub VergeetBedrijfsadres()
        _bedrijf = Nothing
        _bedrijfDb = Nothing
    End Sub

    ''' <summary>
    ''' Een adres tot <em>één regel</em>: straat, postcode + gemeente, en
    ''' het land — met lege onderdelen weg-gelaten.
    ''' Als een volledig opgemaakt adres is ingevuld, geeft dat voorrang.
    ''' </summary>
    Public Function Adresregel(a As Data.Routes.Routeadres) As String
        If a Is Nothing Then Return ""
        If a.Tekst <> "" Then Return a.Tekst
        ' The country code is prefixed to the postcode so the overload below can turn it into
        ' a name. For example, Land "BE" and Postcode "9000" become "BE9000", which gives
        ' "België" and "9000".
        Return Adresregel(a.Straat, If(a.Land <> "", a.Land & a.Postcode, a.Postcode), a.Gemeente)
    End Function

    Public Function Adresregel(straat As String, postcode As String, gemeente As String,
                               Optional landTekst As String = "") As String
        Dim pc As String = (If(postcode, "")).Trim
        Dim land As String = (If(landTekst, "")).Trim
        ' A postcode starting with two letters carries a country code. For example, "NL-1012
        ' AB" gives land "Nederland" and pc "1012 AB".
        If pc.Length > 2 AndAlso Char.IsLetter(pc(0)) AndAlso Char.IsLetter(pc(1)) Then
            Dim naam = LandNaam(pc.Substring(0, 2).ToUpperInvariant)
            If naam <> "" Then land = naam
            ' The prefix is stripped even when LandNaam does not know the code. In that case
            ' landTekst stays the country.
            pc = pc.Substring(2).TrimStart("-"c, " "c)
        End If
        Dim res = {(If(straat, "")).Trim, Trim(pc & " " & (If(gemeente, "")).Trim), land} _
            .Where(Function(x) x <> "").ToList
        ' A country on its own is no usable address, so it yields "" instead of a map query
        ' for a whole country.
        If res.Count = 0 OrElse (res.Count = 1 AndAlso res(0) = land) Then Return ""
        Return String.Join(", ", res)
    End Function

    ''' <summary>De naam, als de tweeletter-sleutel een land is dat we kennen.</summary>
    Private Function LandNaam(code As String) As String
        Select Case code
            Case "BE" : Return "België"
            Case "NL" : Return "Nederland"
            Case "FR" : Return "France"
            Case "DE" : Return "Deutschland"
            Case "LU" : Return "Luxembourg"
            Case Else : Return ""
        End Select
    End Function

    ''' <summary>Enkel het adres op <b>Google Maps</b> (in de browser).</summary>
    Public Function KaartUri(adres As String) As String
        ' Escaping keeps spaces, commas and "&" in the address from breaking the query string.
        Return "https://www.google.com/maps/search/?api=1&query=" & Uri.EscapeDataString(adres)
    End Function

    ''' <summary>De <b>route</b> van <paramref name="van"/> naar <paramref name="naar"/> op Google Maps.</summary>
    Public Function RouteUri(van As String, naar As String) As String
        Return "https://www.google.com/maps/dir/?api=1" &
               If(String.IsNullOrWhiteSpace(van), "", "&origin=" & Uri.EscapeDataString(van)) &
               "&destination=" & Uri.EscapeDataString(naar) & "&travelmode=driving"
    End Function

    ''' <summary>
    ''' De twee knoppen — <b>Kaart</b> en <b>Route</b> — naast een adres, kort.
    ''' Het <em>vertreklandschap</em> (uit de bedrijfsinstellingen), of, als dat
    ''' ontbreekt, het <b>bedrijfsadres</b>, is het
    ''' gemeenschappelijke vertrekadres van de route.
    ''' </summary>
    Public Function Knoppen(d As Diensten, adres As Func(Of String)) As StackPanel
        Dim s As New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 6}
        Dim kaart As New Button With {.Content = "Kaart", .Padding = New Avalonia.Thickness(10, 2)}
        kaart.Classes.Add("Secondary")
        ToolTip.SetTip(kaart, "Het adres in Google Maps bekijken (in je browser)")
        AddHandler kaart.Click,
            Sub(sender, e)
                ' The address is read at click time, so the button follows later edits. A
                ' Nothing result is treated as empty.
                Dim a = If(adres(), "").Trim
                If a <> "" Then ContactLinks.Open(KaartUri(a))
            End Sub
        Dim route As New Button With {.Content = VertaalFuncties.Vt("Route", "kaart"), .Padding = New Avalonia.Thickness(10, 2)}
        route.Classes.Add("Secondary")
        ToolTip.SetTip(route, "De route met de auto vanaf je bedrijf in Google Maps (in je browser), met de afstand en de reistijd")
        AddHandler route.Click,
            Async Sub(sender, e)
                Dim naar = If(adres(), "").Trim
                If naar = "" Then Exit Sub
                ' The first click may wait for the settings lookup. Later clicks use the
                ' cache.
                Dim van As String = Await BedrijfsadresAsync(d)
                ContactLinks.Open(RouteUri(van, naar))
            End Sub
        s.Children.Add(kaart)
        s.Children.Add(route)
        Return s
    End Function

End Module
