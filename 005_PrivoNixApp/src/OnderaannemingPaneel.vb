Option Explicit On

Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Layout
Imports Avalonia.Media
Imports Avalonia.Threading
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Globalization
Imports PrivoNix.Projecten
Imports PrivoNix.Relaties

''' <summary>
''' Onderaanneming op een project: per onderaannemer de bestelbonnen (basis, meerwerk, extra)
''' en per vordering wat uitgevoerd is. De kost zelf komt via de bestelbon of de aankoopfactuur
''' in de nacalculatie.
''' </summary>
Public Class OnderaannemingPaneel
    Inherits UserControl

    ''' <summary>Project ▸ Onderaanneming.</summary>
    Public Const MenuOnderaanneming As Integer = 96

    Private ReadOnly _diensten As Diensten
    Private ReadOnly _projectId As String
    Private ReadOnly _melding As TextBlock = Kaart.CreateTextBlock("", "Muted")
    Private _statussen As New List(Of Keuze)

    Public Sub New(diensten As Diensten, projectId As String)
        _diensten = diensten : _projectId = projectId
        _melding.TextWrapping = TextWrapping.Wrap
        Content = Kaart.Laden("Onderaanneming laden…")
        Dispatcher.UIThread.Post(Async Sub() Await LaadAsync())
    End Sub

    Private ReadOnly Property MagWijzigen As Boolean
        Get
            Return _diensten.Mag(MenuOnderaanneming, Aanmelding.Toegang.Wijzigen)
        End Get
    End Property

    Private Sub Melding(t As String)
        _melding.Text = t
        _melding.Margin = If(t = "", New Thickness(0), New Thickness(0, 0, 0, 10))
    End Sub

    Private Shared Function Knop(tekst As String, tip As String, Optional primair As Boolean = False) As Button
        Dim b As New Button With {.Content = tekst}
        b.Classes.Add(If(primair, "Primary", "Secondary"))
        ToolTip.SetTip(b, tip)
        Return b
    End Function

    Private Shared ReadOnly Be As CultureInfo = CultureInfo.GetCultureInfo("nl-BE")

    Private Shared Function Bedrag(t As String) As Double
        t = (If(t, "")).Replace("€", "").Replace("%", "").Replace(" ", "").Trim()
        Dim d As Double
        ' A dot that starts no group of three digits is a decimal point ("12.50"), which nl-BE
        ' would read as thousands; "1.250" stays Belgian.
        If (t.Contains(",") OrElse t.Split("."c).Skip(1).All(Function(g) g.Length = 3)) AndAlso Double.TryParse(t, NumberStyles.Number, Be, d) Then Return d
        If Double.TryParse(t, NumberStyles.Number, CultureInfo.InvariantCulture, d) Then Return d
        Return 0
    End Function

    Private Async Function LaadAsync() As Task
        Try
            If _statussen.Count = 0 Then _statussen = Await _diensten.Onderaanneming.StatussenAsync()
            Dim dossiers = Await _diensten.Onderaanneming.DossiersAsync(_projectId)

            Dim rij As New StackPanel With {.Spacing = 0, .Margin = New Thickness(0, 0, 14, 0)}
            rij.Children.Add(Ouder.Los(_melding))
            Dim acties As New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 8,
                                               .Margin = New Thickness(0, 0, 0, 12)}
            Dim nieuw = Knop("+ Onderaannemer…", "Een dossier voor een leverancier die een bestelbon heeft op dit project (de onderaannemer).")
            nieuw.IsEnabled = MagWijzigen
            AddHandler nieuw.Click, Async Sub(s, e) Await NieuwDossierAsync()
            acties.Children.Add(nieuw)
            Dim uitleg = Kaart.CreateTextBlock("Zoals Vorderingen onderaanneming in TALTENIX: per onderaannemer zijn bestelbonnen als basis, meerwerk of extra, en per vordering wat uitgevoerd is. De kost zelf komt via de bestelbon of de aankoopfactuur in de nacalculatie.", "Muted")
            uitleg.TextWrapping = TextWrapping.Wrap
            uitleg.VerticalAlignment = VerticalAlignment.Center
            uitleg.MaxWidth = 900
            acties.Children.Add(uitleg)
            rij.Children.Add(acties)

            If dossiers.Count = 0 Then rij.Children.Add(Kaart.CreateTextBlock("Nog geen onderaannemers op dit project.", "Muted"))
            For Each d In dossiers
                rij.Children.Add(Await DossierKaartAsync(d))
            Next
            Content = New ScrollViewer With {.Content = rij}
        Catch ex As Exception
            Content = Kaart.CreateTextBlock(Vt("Laden mislukt: ") & ex.Message, "Muted")
        End Try
    End Function

    ''' <summary>Nieuw dossier voor een leverancier die een bestelbon heeft op dit project
    ''' (en nog geen dossier).</summary>
    Private Async Function NieuwDossierAsync() As Task
        Dim kandidaten = Await _diensten.Onderaanneming.KandidatenAsync(_projectId)
        If kandidaten.Count = 0 Then
            Melding("Geen leveranciers met een bestelbon op dit project zonder dossier. Maak eerst een bestelbon voor de onderaannemer (met dit project).")
            Return
        End If
        Dim keuze As New ComboBox With {.ItemsSource = kandidaten.Select(Function(kand) kand.Item2).ToList(),
                                        .SelectedIndex = 0, .MinWidth = 320}
        Dim rij As New StackPanel With {.Spacing = 8}
        rij.Children.Add(Kaart.CreateTextBlock("Leveranciers met een bestelbon op dit project:", "Muted"))
        rij.Children.Add(keuze)
        If Await Dialoog.ToonAsync(Me, "Onderaannemer toevoegen", rij, 460,
                                   "Annuleren", "Toevoegen") <> 1 Then Return
        Dim gekozen = kandidaten(Math.Max(0, keuze.SelectedIndex))
        Dim fout = Await _diensten.Onderaanneming.NieuwDossierAsync(_projectId, gekozen.Item1)
        Melding(If(fout <> "", Vt(fout),
                   VtF($"{gekozen.Item2} toegevoegd. Koppel nu zijn bestelbonnen.")))
        Await LaadAsync()
    End Function

    Private Async Function DossierKaartAsync(d As OnderaannemingDossier) As Task(Of Control)
        Dim geheel As New StackPanel With {.Spacing = 10}
        geheel.Children.Add(Kaart.CreateTextBlock(d.Naam, "SectionTitle"))

        ' ---- aftrek per soort werk op het dossier
        Dim aftrek As New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 8}
        aftrek.Children.Add(New TextBlock With {.Text = "Aftrek %:", .VerticalAlignment = VerticalAlignment.Center,
                                                .Foreground = Thema.Borstel("#5F6773")})
        Dim veld = Function(label As String, waarde As Double) As TextBox
                       aftrek.Children.Add(New TextBlock With {.Text = label, .VerticalAlignment = VerticalAlignment.Center})
                       Dim v As New TextBox With {.Text = waarde.ToString("0.##", Be), .Width = 70, .HorizontalContentAlignment = HorizontalAlignment.Right,
                                                  .IsEnabled = MagWijzigen}
                       aftrek.Children.Add(v)
                       Return v
                   End Function
        Dim aftrekBasis = veld("basis", d.AftrekBasis)
        Dim aftrekMeerwerk = veld("meerwerk", d.AftrekMeerwerk)
        Dim aftrekExtra = veld("extra", d.AftrekExtra)
        Dim bewaarAftrek = Knop("Bewaren", "De aftrek per soort bewaren (geldt voor de volgende keer dat je een vordering bewaart).")
        bewaarAftrek.IsEnabled = MagWijzigen
        AddHandler bewaarAftrek.Click, Async Sub(s2, e)
                                           d.AftrekBasis = Bedrag(aftrekBasis.Text)
                                           d.AftrekMeerwerk = Bedrag(aftrekMeerwerk.Text)
                                           d.AftrekExtra = Bedrag(aftrekExtra.Text)
                                           Dim fout = Await _diensten.Onderaanneming.BewaarDossierAsync(d)
                                           Melding(If(fout = "", VtF($"Aftrek van {d.Naam} bewaard."), Vt(fout)))
                                       End Sub
        aftrek.Children.Add(bewaarAftrek)
        geheel.Children.Add(aftrek)

        ' ---- bestelbonnen van deze leverancier, met hun soort
        geheel.Children.Add(Kaart.CreateTextBlock("Bestelbonnen", "Muted"))
        Dim bonnen = Await _diensten.Onderaanneming.BestelbonnenAsync(_projectId, d.RelatieId)
        If bonnen.Count = 0 Then geheel.Children.Add(Kaart.CreateTextBlock("Geen bestelbonnen van deze leverancier op dit project.", "Muted"))
        ' soorten: index 0 = niet gekoppeld
        Dim soortKeuzes As New List(Of String) From {"niet gekoppeld", "basis", "meerwerk", "extra"}
        For Each b In bonnen
            Dim lijn As New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 10}
            lijn.Children.Add(New TextBlock With {.Text = $"{b.Nummer}  ·  {If(b.Datum.HasValue, b.Datum.Value.ToString("dd/MM/yyyy"), "")}  ·  {b.Omschrijving}  ·  {Fmt.Prijs(b.Bedrag)}",
                                                  .VerticalAlignment = VerticalAlignment.Center, .MinWidth = 520})
            Dim soort As New ComboBox With {.ItemsSource = soortKeuzes, .SelectedIndex = b.Soort,
                                            .MinWidth = 150, .IsEnabled = MagWijzigen}
            Dim nummer = b.Nummer, oud = b.Soort
            AddHandler soort.SelectionChanged, Async Sub(s2, e)
                                                   If soort.SelectedIndex = oud OrElse soort.SelectedIndex < 0 Then Return
                                                   Dim fout = If(soort.SelectedIndex = 0,
                                                       Await _diensten.Onderaanneming.OntkoppelBestelbonAsync(_projectId, d.RelatieId, nummer),
                                                       Await _diensten.Onderaanneming.KoppelBestelbonAsync(_projectId, d.RelatieId, nummer, soort.SelectedIndex))
                                                   Melding(If(fout = "", VtF($"Bestelbon {nummer}: {Vt(soortKeuzes(soort.SelectedIndex))}."), Vt(fout)))
                                                   Await LaadAsync()
                                               End Sub
            lijn.Children.Add(soort)
            geheel.Children.Add(lijn)
        Next

        ' ---- vorderingen en hun toestand
        geheel.Children.Add(Kaart.CreateTextBlock("Vorderingen", "Muted"))
        Dim rooster As New DataGrid With {.ItemsSource = d.Vorderingen.Select(Function(v) New VorderingRegel(v)).ToList(),
                                          .AutoGenerateColumns = False, .IsReadOnly = True,
                                          .HeadersVisibility = DataGridHeadersVisibility.Column, .MaxHeight = 260, .MinHeight = 60}
        rooster.Classes.Add("EigenBreedte")
        rooster.Columns.Add(Kolom.Tekst("Nr", "Nr", 60, 0, Nothing))
        rooster.Columns.Add(Kolom.Tekst("Periode", "Periode", 220, 0, Nothing))
        rooster.Columns.Add(Kolom.Rechts("Te betalen (excl.)", "Totaal", "", 160, False))
        rooster.Columns.Add(Kolom.Tekst("Status", "Status", 170, 0, Nothing))
        rooster.Columns.Add(Kolom.Tekst("", "Toestand", 0, 160, Nothing))
        AddHandler rooster.DoubleTapped, Async Sub(s2, e)
                                             Dim reg = TryCast(rooster.SelectedItem, VorderingRegel)
                                             If reg IsNot Nothing Then Await OpenVorderingAsync(d, reg.V.Nr)
                                         End Sub
        geheel.Children.Add(rooster)
        Dim actieRij As New WrapPanel With {.ItemSpacing = 8, .LineSpacing = 8}
        Dim nieuwVorderingKnop = Knop("Nieuwe vordering", "Een nieuwe vordering met de lijnen van de gekoppelde bestelbonnen; wat al gevorderd is, staat als vorig. De vorige vordering wordt afgesloten.", True)
        nieuwVorderingKnop.IsEnabled = MagWijzigen
        AddHandler nieuwVorderingKnop.Click, Async Sub(s2, e)
                                                 Dim v = Await _diensten.Onderaanneming.NieuweVorderingAsync(_projectId, d.RelatieId)
                                                 If v.Item2 <> "" Then
                                                     Melding(v.Item2)
                                                     Return
                                                 End If
                                                 Await LaadAsync()
                                                 Await OpenVorderingAsync(d, v.Item1)
                                             End Sub
        Dim openKnop = Knop("Openen…", "De gekozen vordering openen (of dubbelklik).")
        AddHandler openKnop.Click, Async Sub(s2, e)
                                       Dim reg = TryCast(rooster.SelectedItem, VorderingRegel)
                                       If reg Is Nothing AndAlso d.Vorderingen.Count > 0 Then reg = New VorderingRegel(d.Vorderingen.Last())
                                       If reg Is Nothing Then Return
                                       Await OpenVorderingAsync(d, reg.V.Nr)
                                   End Sub
        Dim verwijderKnop = Knop("Laatste verwijderen", "Enkel de laatste vordering kan weg; de vorige gaat weer open.")
        verwijderKnop.IsEnabled = MagWijzigen AndAlso d.Vorderingen.Count > 0
        AddHandler verwijderKnop.Click, Async Sub(s2, e)
                                            Dim laatste = d.Vorderingen.Last().Nr
                                            If Await Dialoog.VraagAsync(Me, VtF($"Vordering {laatste} verwijderen?"),
                                                   VtF($"Vordering {laatste} van {d.Naam} verwijderen? De vorige gaat weer open."),
                                                   "Annuleren", "Verwijderen") <> 1 Then Return
                                            Dim fout = Await _diensten.Onderaanneming.VerwijderLaatsteAsync(_projectId, d.RelatieId)
                                            Melding(If(fout = "", VtF($"Vordering {laatste} van {d.Naam} verwijderd."), Vt(fout)))
                                            Await LaadAsync()
                                        End Sub
        actieRij.Children.Add(nieuwVorderingKnop)
        actieRij.Children.Add(openKnop)
        actieRij.Children.Add(verwijderKnop)
        geheel.Children.Add(actieRij)

        ' ---- wat al gevorderd is, naast de aankoopfacturen
        Dim reedsGevorderd = d.Vorderingen.Sum(Function(v) v.Totaal)
        Dim reedsGoedgekeurd = d.Vorderingen.Where(Function(v) v.Goedgekeurd).Sum(Function(v) v.Totaal)
        Dim aankoopTotaal = d.Aankoopfacturen.Sum(Function(a) a.Excl)
        Dim opm = Kaart.CreateTextBlock(VtF($"Gevorderd: {Fmt.Prijs(reedsGevorderd)} (goedgekeurd {Fmt.Prijs(reedsGoedgekeurd)}) · aankoopfacturen van {d.Naam} op dit project: {Fmt.Prijs(aankoopTotaal)}") &
                          If(d.Aankoopfacturen.Count > 0, $" ({String.Join(", ", d.Aankoopfacturen.Select(Function(a) $"{a.Nummer} {Fmt.Prijs(a.Excl)}"))})", "") &
                          If(Math.Abs(aankoopTotaal - reedsGoedgekeurd) > 0.01 AndAlso aankoopTotaal <> 0, VtF($" · verschil {Fmt.Prijs(aankoopTotaal - reedsGoedgekeurd)}"), ""),
                          "Muted")
        opm.TextWrapping = TextWrapping.Wrap
        geheel.Children.Add(opm)

        Dim kaartRand As New Border With {.Child = geheel, .Margin = New Thickness(0, 0, 0, 14)}
        kaartRand.Classes.Add("Card")
        Return kaartRand
    End Function

    ''' <summary>Opent een vordering in een dialoog; enkel de laatste (niet afgesloten) vordering
    ''' kan je wijzigen.</summary>
    Private Async Function OpenVorderingAsync(d As OnderaannemingDossier, nr As Integer) As Task
        Dim v = Await _diensten.Onderaanneming.VorderingAsync(_projectId, d.RelatieId, nr)
        If v Is Nothing Then
            Melding(VtF($"Vordering {nr} bestaat niet (meer)."))
            Return
        End If
        Dim magUitvoering = MagWijzigen AndAlso Not v.Afgesloten
        Dim lijnen As New ObservableCollection(Of LijnRegel)(v.Lijnen.Select(Function(l) New LijnRegel(l)))

        Dim werk As New StackPanel With {.Spacing = 10}

        Dim kop As New WrapPanel With {.ItemSpacing = 12, .LineSpacing = 8}
        Dim veld = Function(label As String, datum As Date?) As TextBox
                       Dim c = kop.Children
                       c.Add(New TextBlock With {.Text = label, .VerticalAlignment = VerticalAlignment.Center})
                       Dim vak As New TextBox With {.Text = If(datum.HasValue, datum.Value.ToString("dd/MM/yyyy", Be), ""), .Width = 110, .IsEnabled = magUitvoering}
                       kop.Children.Add(vak)
                       Return vak
                   End Function
        Dim vanVakje = veld("Van", v.Van)
        Dim totVakje = veld("tot", v.Tot)
        kop.Children.Add(New TextBlock With {.Text = "Status", .VerticalAlignment = VerticalAlignment.Center})
        Dim statusKeuze As New ComboBox With {.ItemsSource = _statussen.Select(Function(k) k.Tekst).ToList(),
                                              .MinWidth = 170, .IsEnabled = magUitvoering,
                                              .SelectedIndex = _statussen.FindIndex(Function(k) k.Waarde = v.Status)}
        kop.Children.Add(statusKeuze)
        Dim goed As New CheckBox With {.Content = "Goedgekeurd", .IsChecked = v.Goedgekeurd, .IsEnabled = magUitvoering}
        Dim eindstaat As New CheckBox With {.Content = "Eindstaat", .IsChecked = v.Eindstaat, .IsEnabled = magUitvoering}
        kop.Children.Add(goed)
        kop.Children.Add(eindstaat)
        Dim opmKop As New TextBox With {.Text = v.Opmerking, .Width = 240, .MaxLength = 30, .Watermark = "Opmerking (30 tekens)",
                                        .IsEnabled = magUitvoering}
        kop.Children.Add(opmKop)
        werk.Children.Add(kop)
        If v.Afgesloten Then werk.Children.Add(Kaart.CreateTextBlock("Afgesloten: er is al een volgende vordering. Enkel de laatste kan je wijzigen.", "Muted"))

        Dim rooster As New DataGrid With {.ItemsSource = lijnen, .AutoGenerateColumns = False, .IsReadOnly = Not magUitvoering,
                                          .CanUserSortColumns = False, .HeadersVisibility = DataGridHeadersVisibility.Column, .Height = 420}
        rooster.Classes.Add("EigenBreedte")
        For Each k In {Kolom.Tekst("Soort", "SoortTekst", 85, 0, Nothing), Kolom.Tekst("Bestelbon", "Bestelbon", 95, 0, Nothing), Kolom.Tekst("Omschrijving", "Omschrijving", 0, 220, Nothing)}
            k.IsReadOnly = True : rooster.Columns.Add(k)
        Next
        For Each k In {Kolom.Rechts("Hoev.", "HoeveelheidTekst", "", 80, False), Kolom.Rechts("Prijs", "PrijsTekst", "", 95, False), Kolom.Rechts("Vorig", "VorigTekst", "", 75, False)}
            k.IsReadOnly = True : rooster.Columns.Add(k)
        Next
        rooster.Columns.Add(Kolom.Bewerkbaar("Uitgevoerd", "UitgevoerdTekst", 95, True, 0))
        rooster.Columns.Add(Kolom.Bewerkbaar("% lev.", "PctTekst", 70, True, 0))
        For Each k In {Kolom.Rechts(Vt("Nu", "vordering"), "NuTekst", "", 70, False), Kolom.Rechts("Bedrag", "BedragTekst", "", 110, False)}
            k.IsReadOnly = True : rooster.Columns.Add(k)
        Next
        werk.Children.Add(rooster)

        ' Onderaan het werkveld: totaal te betalen, bijgewerkt bij elke wijziging van een lijn,
        ' met per soort werk het bedrag nu en de aftrek.
        Dim teBetalen = Kaart.CreateTextBlock("", "SectionTitle")
        teBetalen.TextWrapping = TextWrapping.Wrap
        Dim toon = Sub()
                       Dim delen As New List(Of String)
                       For Each soort In {WerkSoort.Basis, WerkSoort.Meerwerk, WerkSoort.Extra}
                           Dim nu = v.Nu(soort)
                           If nu <> 0 Then
                               Dim soortAftrek = d.Aftrek(soort)
                               Dim naam As String
                               Select Case soort
                                   Case WerkSoort.Meerwerk : naam = "meerwerk"
                                   Case WerkSoort.Basis : naam = "basis"
                                   Case Else : naam = "extra"
                               End Select
                               delen.Add($"{Vt(naam)} {Fmt.Prijs(nu)}" & If(soortAftrek <> 0, $" − {soortAftrek:0.##} %", ""))
                           End If
                       Next
                       teBetalen.Text = VtF($"Te betalen (excl. btw): {Fmt.Prijs(v.Totaal(d))}") &
                           If(delen.Count > 0, $"  ({String.Join(" · ", delen)})", "")
                   End Sub
        For Each l In lijnen
            AddHandler l.PropertyChanged, Sub(s2, e) toon()
        Next
        toon()
        werk.Children.Add(teBetalen)

        Dim knoppen = If(Not magUitvoering, {"Sluiten"}, {"Annuleren", "Bewaren"})
        Dim r = Await Dialoog.ToonAsync(Me, VtF($"{d.Naam} – vordering {v.Nr}"), werk, 1240, knoppen)
        If Not magUitvoering OrElse r <> 1 Then Return

        ' ---- bewaren
        rooster.CommitEdit()
        Dim leesDatum = Function(t As String) As Date?
                            Dim x As Date
                            If Not Date.TryParse(t, Be, DateTimeStyles.None, x) Then Return Nothing
                            Return x.Date
                        End Function
        v.Van = leesDatum(vanVakje.Text)
        v.Tot = leesDatum(totVakje.Text)
        If statusKeuze.SelectedIndex >= 0 Then v.Status = _statussen(statusKeuze.SelectedIndex).Waarde
        v.Goedgekeurd = goed.IsChecked.GetValueOrDefault()
        v.Eindstaat = eindstaat.IsChecked.GetValueOrDefault()
        v.Opmerking = If(opmKop.Text, "")
        Dim fout = Await _diensten.Onderaanneming.BewaarVorderingAsync(v)
        Melding(If(fout <> "", Vt(fout), VtF($"Vordering {v.Nr} van {d.Naam} bewaard: te betalen {Fmt.Prijs(v.Totaal(d))} excl. btw.")))
        Await LaadAsync()
    End Function

    ''' <summary>Een regel in het rooster van de vorderingen van een onderaannemer.</summary>
    Private NotInheritable Class VorderingRegel
        Public ReadOnly V As OnderaannemingVorderingKort
        Public Sub New(x As OnderaannemingVorderingKort)
            V = x
        End Sub
        Public ReadOnly Property Nr As Integer
            Get
                Return V.Nr
            End Get
        End Property
        Public ReadOnly Property Periode As String
            Get
                Return $"{If(V.Van.HasValue, V.Van.Value.ToString("dd/MM/yyyy"), "?")} – {If(V.Tot.HasValue, V.Tot.Value.ToString("dd/MM/yyyy"), "?")}"
            End Get
        End Property
        Public ReadOnly Property Totaal As String
            Get
                Return Fmt.Prijs(V.Totaal)
            End Get
        End Property
        Public ReadOnly Property Status As String
            Get
                Return V.StatusTekst
            End Get
        End Property
        Public ReadOnly Property Toestand As String
            Get
                Return String.Join(" · ", {If(V.Goedgekeurd, Vt("goedgekeurd", "vordering"), ""),
                                           Vt(If(V.Afgesloten, "afgesloten", "open"), "vordering")}.Where(Function(t) t <> ""))
            End Get
        End Property
    End Class

    ''' <summary>Een lijn van een vordering in het bewerkbare rooster: Uitgevoerd en % lev. naast elkaar.</summary>
    Private NotInheritable Class LijnRegel
        Implements INotifyPropertyChanged

        Public ReadOnly L As OnderaannemingLijn

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        Public Sub New(x As OnderaannemingLijn)
            L = x
        End Sub

        Private Sub Meld()
            For Each n In {"UitgevoerdTekst", "PctTekst", "NuTekst", "BedragTekst"}
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(n))
            Next
        End Sub

        Public ReadOnly Property SoortTekst As String
            Get
                Return Vt(If(L.Soort = WerkSoort.Basis, "basis", If(L.Soort = WerkSoort.Meerwerk, "meerwerk", "extra")))
            End Get
        End Property
        Public ReadOnly Property Bestelbon As String
            Get
                Return L.Bestelbon
            End Get
        End Property
        Public ReadOnly Property Omschrijving As String
            Get
                Return If(L.Code <> "", L.Code & " ", "") & L.Omschrijving
            End Get
        End Property
        Public ReadOnly Property HoeveelheidTekst As String
            Get
                Return L.Hoeveelheid.ToString("0.##", Be) & If(L.Eenheid <> "", " " & L.Eenheid, "")
            End Get
        End Property
        Public ReadOnly Property PrijsTekst As String
            Get
                Return Fmt.Prijs(L.Eenheidsprijs)
            End Get
        End Property
        Public ReadOnly Property VorigTekst As String
            Get
                Return L.Vorig.ToString("0.##", Be)
            End Get
        End Property
        Public Property UitgevoerdTekst As String
            Get
                Return L.Uitgevoerd.ToString("0.##", Be)
            End Get
            Set(v As String)
                L.Uitgevoerd = Bedrag(v) : Meld()
            End Set
        End Property
        Public Property PctTekst As String
            Get
                Return If(L.PercLeveringNu <> 0, L.PercLeveringNu.ToString(Be), "")
            End Get
            Set(v As String)
                L.PercLeveringNu = CInt(Math.Max(0, Math.Min(100, Math.Round(Bedrag(v)))))
                Meld()
            End Set
        End Property
        Public ReadOnly Property NuTekst As String
            Get
                Return L.Nu.ToString("0.##", Be)
            End Get
        End Property
        Public ReadOnly Property BedragTekst As String
            Get
                Return Fmt.Prijs(L.Bedrag)
            End Get
        End Property
    End Class

End Class
