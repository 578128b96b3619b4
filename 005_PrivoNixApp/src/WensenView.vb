' Shows the wish list fetched through Dienst.Wensen as tab pages, or an explanation card when
' loading fails. The constructor builds the fixed header, message line and content host, then
' posts LaadAsync to the UI thread. LaadAsync either calls Bouw or hands a WensenFout to
' ToonUitleg, and in every case completes the Geladen task. Alle and Wie are the shared state that
' every WensenLijst and the tab counters read from. A tab requested before the tabs exist is kept
' in _wilTab and selected at the end of Bouw.
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Layout
Imports Avalonia.Media
Imports Avalonia.Threading
Imports PrivoNix.Aanmelding
Imports PrivoNix.Wensen

''' <summary>De wensen- en ideeënlijst, voor de beheerder en de klanten.</summary>
Public Class WensenView
    Inherits UserControl
    Implements ILaadbaar

    ''' <summary>
    ''' Keys used by ToonTab and stored as Sleutel in _lijsten; TabKlanten never gets an entry there
    ''' and is handled separately.
    ''' </summary>
    Public Const TabAlle = "alle"
    Public Const TabEigen = "eigen"
    Public Const TabBeoordelen = "beoordelen"
    Public Const TabKlanten = "klanten"

    Friend ReadOnly Property Dienst As Diensten
    Friend Property Alle As New List(Of Wens)
    Friend Property Wie As New WensenAanmelding

    ''' <summary>
    ''' LaadAsync completes this in its Finally, so Geladen finishes even when loading fails;
    ''' TrySetResult keeps later loads from the retry button from throwing.
    ''' </summary>
    Private ReadOnly _klaar As New TaskCompletionSource(Of Boolean)()
    Private ReadOnly _inhoud As New ContentControl()
    Private ReadOnly _tabs As New TabControl()
    ''' <summary>
    ''' One entry per list tab, in the order the tabs were added; the counter TextBlock is kept so
    ''' ZetTellers can update it.
    ''' </summary>
    Private ReadOnly _lijsten As New List(Of (Sleutel As String, Tab As TabItem, Lijst As WensenLijst, Teller As TextBlock))
    Private _klantenTab As TabItem
    Private _klanten As WensenKlantenPaneel
    Private ReadOnly _nieuwKnop As New Button With {.Content = "+  Nieuwe wens…", .IsEnabled = False, .VerticalAlignment = VerticalAlignment.Top}
    Private ReadOnly _ondertitel As TextBlock = Kaart.CreateTextBlock("Wat moet de ERP nog kunnen? Dien een wens in, stem op die van andere klanten en volg wat Taltenix ermee doet.", "PageSubtitle")
    Private ReadOnly _melding As TextBlock = Kaart.CreateTextBlock("", "Muted")
    ''' <summary>
    ''' Tab key requested before Bouw has run; an empty string means no request is pending.
    ''' </summary>
    Private _wilTab As String = ""
    ''' <summary>
    ''' Set by the first Bouw; tabs are added only once, and later calls just refill the lists.
    ''' </summary>
    Private _opgebouwd As Boolean

    Public Sub New(diensten As Diensten, Optional ByVal startTab As String = "")
        Dienst = diensten
        _wilTab = startTab

        Dim kop = New StackPanel With {.Spacing = 4}
        kop.Children.Add(Kaart.CreateTextBlock("Wensen en ideeën", "PageTitle"))
        _ondertitel.TextWrapping = TextWrapping.Wrap
        kop.Children.Add(_ondertitel)

        ' De + / Vernieuwen-knoppen naast elkaar, naar rechts.
        _nieuwKnop.Classes.Add("Primary")
        _nieuwKnop.Classes.Add("Nieuw")
        AddHandler _nieuwKnop.Click, Async Sub(s, e) Await NieuwAsync()

        Dim vernieuw As New Button With {.Content = "Vernieuwen", .VerticalAlignment = VerticalAlignment.Top}
        vernieuw.Classes.Add("Secondary")
        AddHandler vernieuw.Click,
            Async Sub(s, e)
                ' Before the first build there are no tabs to refill, so the full load runs
                ' (settings check, user, list); afterwards only the list is fetched again.
                If _opgebouwd Then
                    Await VernieuwAsync()
                Else
                    Await LaadAsync()
                End If
            End Sub

        Dim rij = New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 8}
        rij.Children.Add(vernieuw)
        rij.Children.Add(_nieuwKnop)

        Dim kopGrid = New Grid With {.ColumnDefinitions = New ColumnDefinitions("*,Auto"), .Margin = New Thickness(0, 0, 0, 10)}
        kopGrid.Children.Add(kop)
        Grid.SetColumn(rij, 1)
        kopGrid.Children.Add(rij)

        _melding.TextWrapping = TextWrapping.Wrap
        _melding.IsVisible = False
        _melding.Margin = New Thickness(0, 0, 0, 8)

        Dim root = New Grid With {.RowDefinitions = New RowDefinitions("Auto,Auto,*")}
        root.Children.Add(kopGrid)
        Grid.SetRow(_melding, 1)
        root.Children.Add(_melding)
        Grid.SetRow(_inhoud, 2)
        root.Children.Add(_inhoud)
        Me.Content = root
        AddHandler _tabs.SelectionChanged,
            Sub(s, e)
                ' SelectionChanged also bubbles up from controls inside the tabs, so only changes
                ' made by _tabs itself count; before Bouw adds the customers tab there is nothing
                ' to load.
                If e.Source IsNot _tabs OrElse _klantenTab Is Nothing Then Return
                ' The customers panel is asked to load only when its tab is actually selected, not
                ' when it is built.
                If _tabs.SelectedItem Is _klantenTab Then _klanten.LaadEenKeer()
            End Sub

        ' Posting defers the load until the constructor has returned, so the control tree exists
        ' before the content is swapped.
        Dispatcher.UIThread.Post(Async Sub() Await LaadAsync())
    End Sub

    Public ReadOnly Property Geladen As Task Implements ILaadbaar.Geladen
        Get
            Return _klaar.Task
        End Get
    End Property

    Friend ReadOnly Property Ik As String
        Get
            ' An empty string when there is no signed-in user, so callers can compare without a
            ' null check.
            Return If(Dienst.Gebruiker?.Naam, "")
        End Get
    End Property

    ''' <summary>
    ''' The administrator tabs depend on Wie at the first build, because later calls skip the
    ''' tab-building block; each call refills every list from Alle and recounts.
    ''' </summary>
    Private Sub Bouw()
        _nieuwKnop.IsEnabled = True
        If Not _opgebouwd Then
            _opgebouwd = True
            VoegLijst(TabAlle, "Alle wensen", WensenSoort.Alle)
            VoegLijst(TabEigen, "Onze aanvragen", WensenSoort.Eigen)
            If Wie.Beheerder Then
                VoegLijst(TabBeoordelen, "Te beoordelen", WensenSoort.TeBeoordelen)
                _klanten = New WensenKlantenPaneel(Me)
                _klantenTab = New TabItem With {.Header = "Klanten", .Content = _klanten, .FontSize = 14}
                _tabs.Items.Add(_klantenTab)
                _ondertitel.Text = VtF($"Aangemeld als {Wie.Bedrijf}, de beheerder: je ziet alle wensen, met wie ze vroeg, en beoordeelt ze. Klanten zien enkel wat je publiceert, nooit van wie.")
            End If
            ' The tab control replaces the loading card that LaadAsync put in the content host.
            _inhoud.Content = Ouder.Los(_tabs)
        End If
        For Each l In _lijsten
            l.Lijst.Vul()
        Next
        ZetTellers()
        If _wilTab <> "" Then
            ToonTab(_wilTab)
            _wilTab = ""
        End If
    End Sub

    Private Sub VoegLijst(sleutel As String, kop As String, soort As WensenSoort)
        Dim lijst = New WensenLijst(Me, soort)
        Dim teller = New TextBlock With {.FontSize = 11, .FontWeight = FontWeight.SemiBold, .Foreground = Thema.Borstel("#FFFFFF"),
                                         .HorizontalAlignment = HorizontalAlignment.Center, .VerticalAlignment = VerticalAlignment.Center, .TextAlignment = TextAlignment.Center}
        ' The review tab gets its own capsule colour; the capsule Border is the counter's parent,
        ' which ZetTellers relies on.
        Dim capsule = New Border With {.Background = Thema.Borstel(If(soort = WensenSoort.TeBeoordelen, "#D64545", "#0A72C2")),
                                        .CornerRadius = New CornerRadius(9), .MinWidth = 20, .Height = 18, .Padding = New Thickness(5, 0), .Margin = New Thickness(6, 0, 2, 0),
                                        .Child = teller, .VerticalAlignment = VerticalAlignment.Center}
        Dim kopPaneel = New StackPanel With {.Orientation = Orientation.Horizontal}
        kopPaneel.Children.Add(New TextBlock With {.Text = kop, .VerticalAlignment = VerticalAlignment.Center})
        kopPaneel.Children.Add(capsule)
        Dim tab = New TabItem With {.Header = kopPaneel, .Content = lijst, .FontSize = 14}
        _tabs.Items.Add(tab)
        _lijsten.Add((sleutel, tab, lijst, teller))
    End Sub

    Private Sub ZetTellers()
        For Each l In _lijsten
            ' Counts with the same HoortBij filter the list uses; for example, three wishes
            ' matching Eigen set the counter to "3".
            Dim n = Alle.Where(Function(x) WensenLijst.HoortBij(x, l.Lijst.Soort, Wie.Beheerder)).Count()
            l.Teller.Text = n.ToString()
            ' The capsule is hidden at zero and always on the "Alle" tab; DirectCast depends on
            ' the Border created in VoegLijst.
            DirectCast(l.Teller.Parent, Border).IsVisible = n > 0 AndAlso l.Lijst.Soort <> WensenSoort.Alle
            ' Laat de tabkop opnieuw meten, zodat een bredere teller erin past.
            l.Tab.InvalidateMeasure()
            TryCast(l.Tab.Parent, Control)?.InvalidateMeasure()
        Next
    End Sub

    Friend Function HuidigeLijst() As WensenLijst
        ' Returns Nothing when the customers tab is selected or when no tab is selected, because
        ' neither has an entry in _lijsten.
        Return (From l In _lijsten Where l.Tab Is _tabs.SelectedItem Select l.Lijst).FirstOrDefault()
    End Function

    Public Sub ToonTab(sleutel As String)
        ' Before the first build the key is only stored, and Bouw applies it later.
        If Not _opgebouwd Then
            _wilTab = sleutel
            Return
        End If
        If sleutel = TabKlanten AndAlso _klantenTab IsNot Nothing Then
            _tabs.SelectedItem = _klantenTab
            Return
        End If
        ' With no match FirstOrDefault returns a default tuple whose fields are all Nothing, so an
        ' unknown key (or the review key for a non-administrator) leaves the selection unchanged.
        Dim l = _lijsten.FirstOrDefault(Function(x) x.Sleutel = sleutel)
        If l.Tab IsNot Nothing Then _tabs.SelectedItem = l.Tab
    End Sub

    Friend Sub ToonWens(id As Integer)
        Dim w = Alle.FirstOrDefault(Function(x) x.Id = id)
        If w Is Nothing Then Return
        ' The first tab in this order whose filter includes the wish wins; an id missing from Alle
        ' does nothing.
        For Each k In {TabAlle, TabEigen, TabBeoordelen}
            Dim l = _lijsten.FirstOrDefault(Function(x) x.Sleutel = k)
            If l.Lijst IsNot Nothing AndAlso WensenLijst.HoortBij(w, l.Lijst.Soort, Wie.Beheerder) Then
                _tabs.SelectedItem = l.Tab
                l.Lijst.Kies(id, True)
                Return
            End If
        Next
    End Sub

    Friend Sub Melding(tekst As String)
        _melding.Text = tekst
        ' An empty text hides the message line instead of leaving an empty gap.
        _melding.IsVisible = (tekst <> "")
    End Sub

    Private Async Function LaadAsync() As Task
        _inhoud.Content = Kaart.Laden("Wensen ophalen bij Taltenix…")
        Try
            ' Niet ingesteld: het verduidelijkt zich in het paneel (uitleg + de stappen), niet als een fout.
            If Not Await Dienst.Wensen.IsIngesteldAsync() Then
                ' An empty message with NietIngesteld makes ToonUitleg show the setup steps
                ' instead of an error text.
                ToonUitleg(New WensenFout("", WensenProbleem.NietIngesteld, 0))
                Return
            End If
            Wie = Await Dienst.Wensen.WieAsync(True)
            Alle = Await Dienst.Wensen.LijstAsync()
            Bouw()
        Catch ex As WensenFout
            ToonUitleg(ex)
        Catch ex As Exception
            ' Any other exception becomes an Onbekend problem carrying its message, so the card
            ' shows the generic unreachable title.
            ToonUitleg(New WensenFout(ex.Message, WensenProbleem.Onbekend, 0))
        Finally
            _klaar.TrySetResult(True)
        End Try
    End Function

    ''' <summary>Haalt de lijsten opnieuw op. Bij een netwerkprobleem een melding, de lijst blijft.</summary>
    Friend Async Function VernieuwAsync() As Task
        ' Only WensenFout is caught here; on failure Alle and the lists keep their old contents,
        ' and other exception types reach the awaiting caller.
        Try
            Alle = Await Dienst.Wensen.LijstAsync()
            For Each l In _lijsten
                l.Lijst.Vul()
            Next
            ZetTellers()
            ' A successful refresh clears any earlier message.
            _melding.IsVisible = False
        Catch ex As WensenFout
            Melding(WensenTeksten.Uitleg(ex))
        End Try
    End Function

    Private Async Function NieuwAsync() As Task
        Dim nieuweId = Await WensenDialogen.NieuweWensAsync(Me, "")
        ' Zero is treated as "no wish created", so nothing happens.
        If nieuweId <> 0 Then
            ' The refresh must come first, so the new wish is in Alle and in the list before Kies
            ' selects it.
            Await VernieuwAsync()
            ' The message is set after the refresh because a successful VernieuwAsync hides the
            ' message line.
            Melding(Vt("Bedankt! Taltenix bekijkt je wens. Pas daarna zien andere klanten ze, zonder jullie naam."))
            ToonTab(TabEigen)
            ' The null-conditional covers the default tuple FirstOrDefault returns if no Eigen
            ' entry exists.
            _lijsten.FirstOrDefault(Function(x) x.Sleutel = TabEigen).Lijst?.Kies(nieuweId, True)
        End If
    End Function

    Private Sub ToonUitleg(ex As WensenFout)
        ' While the card is shown no new wish can be started; the next successful Bouw enables the
        ' button again.
        _nieuwKnop.IsEnabled = False
        Dim stack = New StackPanel With {.Spacing = 12, .MaxWidth = 760, .HorizontalAlignment = HorizontalAlignment.Left}
        Dim rij = New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 12}
        Dim hoek = New Border With {.Width = 44, .Height = 44, .CornerRadius = New CornerRadius(22), .Background = Thema.Borstel("#FDF3DC"),
                                    .Child = Iconen.Maak("lamp", 22, "#B7791F")}
        hoek.Child.HorizontalAlignment = HorizontalAlignment.Center
        hoek.Child.VerticalAlignment = VerticalAlignment.Center
        rij.Children.Add(hoek)
        ' Title by problem: NietIngesteld and Geweigerd each have their own title, and every other
        ' problem gets the generic unreachable title.
        Dim titel = Kaart.CreateTextBlock(If(ex.Probleem = WensenProbleem.NietIngesteld, "Wensen en ideeën werkt met een sleutel van Taltenix",
                            If(ex.Probleem = WensenProbleem.Geweigerd, "De sleutel werd geweigerd", "De wensenlijst is nu niet bereikbaar")), "SectionTitle")
        titel.VerticalAlignment = VerticalAlignment.Center
        rij.Children.Add(titel)
        stack.Children.Add(rij)

        ' Only the not-configured case lists setup steps; other problems use the text from
        ' WensenTeksten.Uitleg.
        If ex.Probleem = WensenProbleem.NietIngesteld Then
            For Each regel As String In {"Hier dien je wensen in voor de ERP en zie je wat andere klanten vroegen, en wat Taltenix ermee doet.",
                               VtF($"1.  Vraag een sleutel aan Taltenix ({"support@leverancier.example"})."),
                               "2.  Vul ze één keer in bij Beheer › Bedrijfsinstellingen › Extensies › Wensen en ideeën. Dan heeft iedereen van jullie bedrijf ze."}
                Dim regelTekst = Kaart.CreateTextBlock(regel, "Body")
                regelTekst.TextWrapping = TextWrapping.Wrap
                stack.Children.Add(regelTekst)
            Next
        Else
            Dim tekst = Kaart.CreateTextBlock(WensenTeksten.Uitleg(ex), "Body")
            tekst.TextWrapping = TextWrapping.Wrap
            stack.Children.Add(tekst)
        End If

        Dim knoppen = New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 8}
        ' The settings button is not offered for a Tijdelijk problem, and only when Dienst.Mag
        ' grants read access.
        If ex.Probleem <> WensenProbleem.Tijdelijk AndAlso Dienst.Mag(19, Toegang.Lezen) Then
            Dim naarInstellingen As New Button With {.Content = "Naar Extensies"}
            naarInstellingen.Classes.Add("Primary")
            AddHandler naarInstellingen.Click, Sub(s, e) Dienst.Ga(New BedrijfsinstellingenView(Dienst, "Extensies"))
            knoppen.Children.Add(naarInstellingen)
        End If
        Dim opnieuw As New Button With {.Content = "Opnieuw proberen"}
        opnieuw.Classes.Add("Secondary")
        ' Retry runs the full LaadAsync, which first shows the loading card again.
        AddHandler opnieuw.Click, Async Sub(s, e) Await LaadAsync()
        knoppen.Children.Add(opnieuw)
        stack.Children.Add(knoppen)

        Dim uitlegKaart As New Border With {.Child = stack, .HorizontalAlignment = HorizontalAlignment.Left, .VerticalAlignment = VerticalAlignment.Top, .MaxWidth = 820}
        uitlegKaart.Classes.Add("Card")
        ' The card replaces whatever the host held, including tabs that were already built.
        _inhoud.Content = uitlegKaart
    End Sub

End Class
