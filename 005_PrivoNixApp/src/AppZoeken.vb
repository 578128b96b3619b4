Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Input
Imports Avalonia.Layout
Imports PrivoNix.Favorieten

''' <summary>
''' De zoekbalk bovenaan (Ctrl+K): zoekt in relaties, documenten, offertes en dossiers, en in de
''' modules en acties ("Nieuwe factuur", …) die de gebruiker mag. Een gekozen resultaat opent zoals
''' een favoriet; in het hoofdvenster opent Ctrl+Enter of Ctrl+klik het in een nieuw venster.
''' </summary>
Public NotInheritable Class AppZoeken

    ''' <summary>
    ''' Every member is Shared, and the private constructor keeps the class from being instantiated.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Each of the ten record searches asks for at most this many hits, so a search can add up to
    ''' 50 records after the matching modules and actions.
    ''' </summary>
    Private Const PerSoort As Integer = 5

    ''' <summary>De acties: naam en de module waarin ze een nieuw exemplaar maken.</summary>
    Private Shared ReadOnly Acties As (Naam As String, [Module] As String)() = {
        ("Nieuwe relatie", "Relaties"), ("Nieuwe factuur", "Facturen"), ("Nieuwe leveringsbon", "Leveringsbonnen"),
        ("Nieuwe werkbon", "Werkbonnen"), ("Nieuwe verkoopofferte", "Verkoopoffertes"),
        ("Nieuwe orderbevestiging", "Orderbevestigingen"), ("Nieuwe offerte", "Offertes"), ("Nieuw dossier", "Dossiers"),
        ("Nieuwe bestelbon", "Bestelbonnen"), ("Nieuwe aankoopfactuur", "Aankoopfacturen"),
        ("Nieuw project", "Projecten"), ("Nieuw onderhoudscontract", "Onderhoud"), ("Nieuwe taak", "Taken")}

    ''' <summary>De acties waarvan de gebruiker de module heeft: naam, icoon en groep.</summary>
    Public Shared Function BeschikbareActies(d As Diensten) As List(Of (Naam As String, Icoon As String, Onder As String))
        ' A missing Diensten or Modules delegate gives an empty module list, so no action is
        ' available and nothing throws.
        Dim modules = If(d?.Modules?.Invoke(), Enumerable.Empty(Of IModule)()).ToList()
        ' Actions keep the order of the Acties table. One is kept only when a module's Sleutel
        ' equals its module name exactly, and its icon and group come from the first such module.
        Return (From a In Acties
                Let m = modules.FirstOrDefault(Function(x) x.Sleutel = a.Module)
                Where m IsNot Nothing
                Select (a.Naam, m.Icoon, m.Groep)).ToList()
    End Function

    Public Shared Function ActieBestaat(d As Diensten, naam As String) As Boolean
        Return BeschikbareActies(d).Any(Function(a) a.Naam = naam)
    End Function

    ''' <summary>Voert de actie uit: de module openen met een nieuw exemplaar. False als het niet mag.</summary>
    Public Shared Function DoeActie(d As Diensten, naam As String) As Boolean
        ' Availability is checked first, so a module the user lacks returns False before NieuwIn
        ' runs. A Nothing Diensten also ends here.
        If Not ActieBestaat(d, naam) Then Return False
        ' First cannot fail here, because ActieBestaat just found this name among a subset of
        ' Acties.
        d.NieuwIn(Acties.First(Function(a) a.Naam = naam).Module)
        Return True
    End Function

    ''' <summary>Maakt van het zoekvak de zoekbalk van deze diensten.</summary>
    ''' <param name="hoofdvenster">In het hoofdvenster opent Ctrl+Enter of Ctrl+klik in een nieuw venster.</param>
    Public Shared Sub Koppel(vak As ZoekVak, d As Diensten, hoofdvenster As Boolean)
        vak.Watermark = "Zoeken… (Ctrl+K)"
        ' Snel is replaced on every call, so the search always uses the Diensten passed to the
        ' latest Koppel.
        vak.Snel = Function(tekst, annuleer) ZoekAsync(d, tekst, annuleer)
        vak.Weergave = AddressOf Weergave
        ' Koppel runs again at each sign-in: the choice is handled once per box, with the Diensten of the last Koppel.
        Dim gekoppeld = vak.Tag IsNot Nothing
        ' Tag is written before the early return, so an existing handler picks up the newest
        ' Diensten.
        vak.Tag = d
        ' Without this return, a repeated Koppel would add a second Gekozen handler and open each
        ' choice twice.
        If gekoppeld Then Return
        AddHandler vak.Gekozen,
            Sub(item As Object)
                Dim f = TryCast(item, Favoriet)
                ' Only Favoriet items are acted on; anything else is ignored.
                If f Is Nothing Then Return
                ' The captured d belongs to the first Koppel, so it is replaced by the Diensten
                ' stored in Tag.
                d = DirectCast(vak.Tag, Diensten)
                vak.Leeg()
                ' Control opens a new window only in the main window. Elsewhere a Ctrl choice
                ' opens like a normal one.
                If hoofdvenster AndAlso vak.LaatsteToetsen.HasFlag(KeyModifiers.Control) Then
                    d.NieuwVenster(Sub() Favorietenlijst.Openen(d, f))
                Else
                    Favorietenlijst.Openen(d, f)
                End If
            End Sub
    End Sub

    Private Shared Function Weergave(item As Object) As Control
        ' This assumes every item is a Favoriet, as ZoekAsync produces them.
        Dim f = DirectCast(item, Favoriet)
        Dim rij As New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 10}
        rij.Children.Add(Iconen.Maak(f.Icoon, 16, ""))
        rij.Children.Add(New TextBlock With {.Text = f.Titel, .VerticalAlignment = VerticalAlignment.Center})
        ' In VB, Nothing compares equal to "", so a missing Onder also gets no muted second text.
        If f.Onder <> "" Then
            Dim onder = Kaart.CreateTextBlock(f.Onder, "Muted")
            onder.VerticalAlignment = VerticalAlignment.Center
            rij.Children.Add(onder)
        End If
        Return rij
    End Function

    Private Shared Async Function ZoekAsync(d As Diensten, tekst As String, annuleer As Global.System.Threading.CancellationToken) As Task(Of IList)
        Dim resultaat As New List(Of Object)
        tekst = If(tekst, "").Trim()
        ' Blank or Nothing text returns an empty list without any query.
        If tekst = "" Then Return resultaat
        Dim modules = If(d.Modules?.Invoke(), Enumerable.Empty(Of IModule)()).ToList()
        ' Modules and actions whose name holds the text come first.
        resultaat.AddRange(modules.Where(Function(m) Bevat(m.Titel, tekst)).Select(
            Function(m) New Favoriet With {.Sleutel = "module:" & m.Sleutel, .Titel = m.Titel, .Icoon = m.Icoon, .Onder = m.Groep, .Soort = "Scherm"}))
        resultaat.AddRange(BeschikbareActies(d).Where(Function(a) Bevat(a.Naam, tekst)).Select(
            Function(a) New Favoriet With {.Sleutel = "actie:" & a.Naam, .Titel = a.Naam, .Icoon = a.Icoon, .Onder = a.Onder, .Soort = "Actie"}))
        ' A single character matches only modules and actions. Record searches need at least two
        ' characters and a Zoekbalk.
        If tekst.Length < 2 OrElse d.Zoekbalk Is Nothing Then Return resultaat

        Dim z = d.Zoekbalk
        ' All ten searches start before any is awaited, so they run together and share one
        ' cancellation token. WhenAll faults if any search fails.
        Dim relaties = z.RelatiesAsync(tekst, PerSoort, annuleer)
        Dim facturen = z.FacturenAsync(tekst, PerSoort, annuleer)
        Dim werkbonnen = z.WerkbonnenAsync(tekst, PerSoort, annuleer)
        Dim leveringsbonnen = z.LeveringsbonnenAsync(tekst, PerSoort, annuleer)
        Dim orders = z.OrderbevestigingenAsync(tekst, PerSoort, annuleer)
        Dim verkoopoffertes = z.VerkoopoffertesAsync(tekst, PerSoort, annuleer)
        Dim offertes = z.GroteOffertesAsync(tekst, PerSoort, annuleer)
        Dim dossiers = z.DossiersAsync(tekst, PerSoort, annuleer)
        Dim bestelbonnen = z.BestelbonnenAsync(tekst, PerSoort, annuleer)
        Dim aankoopfacturen = z.AankoopfacturenAsync(tekst, PerSoort, annuleer)
        Await Task.WhenAll(relaties, facturen, werkbonnen, leveringsbonnen, orders, verkoopoffertes, offertes, dossiers, bestelbonnen, aankoopfacturen)

        ' The icon comes from the module named by icoonVan and is "" when the user lacks that
        ' module. Mag then drops entries the user may not open.
        Dim voeg = Sub(sleutel As String, titel As String, onder As String, icoonVan As String)
                       Dim f As New Favoriet With {.Sleutel = sleutel, .Titel = titel, .Onder = onder,
                                                   .Icoon = If(modules.FirstOrDefault(Function(m) m.Sleutel = icoonVan)?.Icoon, "")}
                       ' Only what the user may open is shown.
                       If Favorietenlijst.Mag(d, f) Then resultaat.Add(f)
                   End Sub
        ' Records are appended per kind in this fixed order, after the modules and actions, so
        ' relations always come before invoices.
        For Each r In relaties.Result : voeg($"relatie:{r.Id}", r.Naam, r.Soort & " " & r.Nummer, "Relaties") : Next
        ' The invoice kind goes into the key as a number, so kind 2 with number 15 gives
        ' "factuur:2:15" and equal numbers of different kinds stay apart.
        For Each f In facturen.Result : voeg($"factuur:{CInt(f.Soort)}:{f.Nummer}", Vt("Factuur") & " " & f.Nummer, f.Klant, "Facturen") : Next
        For Each w In werkbonnen.Result : voeg($"werkbon:{w.Nummer}", Vt("Werkbon") & " " & w.Nummer, w.Klant, "Werkbonnen") : Next
        For Each l In leveringsbonnen.Result : voeg($"leveringsbon:{l.Nummer}", Vt("Leveringsbon") & " " & l.Nummer, l.Klant, "Leveringsbonnen") : Next
        For Each o In orders.Result : voeg($"order:{o.Nummer}", Vt("Orderbevestiging") & " " & o.Nummer, o.Klant, "Orderbevestigingen") : Next
        For Each o In verkoopoffertes.Result : voeg($"offerte:{o.Nummer}", Vt("Verkoopofferte") & " " & o.Nummer, o.Klant, "Verkoopoffertes") : Next
        For Each o In offertes.Result : voeg($"groteofferte:{o.Id}", Vt("Offerte") & " " & o.Id, o.Klant & " · " & o.Omschrijving, "Offertes") : Next
        For Each o In dossiers.Result : voeg($"dossier:{o.Id}", Vt("Dossier") & " " & o.Id, o.Omschrijving, "Dossiers") : Next
        For Each b In bestelbonnen.Result : voeg($"bestelbon:{b.Nummer}", Vt("Bestelbon") & " " & b.Nummer, b.Leverancier, "Bestelbonnen") : Next
        ' The key uses the purchase invoice's Id, while the title shows its Factuurnummer.
        For Each a In aankoopfacturen.Result : voeg($"aankoopfactuur:{a.Id}", Vt("Aankoopfactuur") & " " & a.Factuurnummer, a.Leverancier, "Aankoopfacturen") : Next
        Return resultaat
    End Function

    Private Shared Function Bevat(naam As String, tekst As String) As Boolean
        ' A name matches when either the name itself or Vt of it contains the text, ignoring case
        ' by the current culture, so "nieuwe" finds "Nieuwe factuur".
        Return naam.Contains(tekst, StringComparison.CurrentCultureIgnoreCase) OrElse
               Vt(naam).Contains(tekst, StringComparison.CurrentCultureIgnoreCase)
    End Function

End Class
