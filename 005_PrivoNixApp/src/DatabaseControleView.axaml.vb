' Shows a database maintenance page. When the control is created, and on each press of the recheck
' button, LaadAsync asks the database check service for a report. Toon then rebuilds the shared
' list panel with a summary line, one card per check from Regel and, when present, one card per
' index suggestion from IndexRegel. Each card's badge comes from Label, which takes its colours
' and text from Kleur. Fix and create-index buttons ask for confirmation, call the service, show
' the outcome in a dialog and then reload. The load counter used by LaadAsync stops an older,
' slower load from overwriting a newer one.
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Media
Imports PrivoNix.Beheer

Public Class DatabaseControleView
    Inherits UserControl

    ''' <summary>Nakijken en oplossen van veelvuldige foutjes, voor TALTENIX zowel als ERP.</summary>

    Private ReadOnly _diensten As Diensten

    ''' <summary>
    ''' Holds all report content. Toon and LaadAsync both clear it before adding, so output from
    ''' earlier loads does not pile up.
    ''' </summary>
    Private ReadOnly _lijst As New StackPanel With {.Spacing = 8}
    ''' <summary>
    ''' Stays empty until a report arrives; LaadAsync then fills it with the server, the version and
    ''' the database names.
    ''' </summary>
    Private ReadOnly _kopTekst As TextBlock = Kaart.CreateTextBlock("", "PageSubtitle")
    Private ReadOnly _opnieuw As New Button With {.Content = "Opnieuw controleren", .VerticalAlignment = Avalonia.Layout.VerticalAlignment.Top}
    ''' <summary>
    ''' Counts started loads. Each LaadAsync run keeps its own value and compares it after every
    ''' await to tell whether it is still the newest.
    ''' </summary>
    Private _laadNummer As Integer

    Public Sub New(ByVal diensten As Diensten)
        _diensten = diensten

        _opnieuw.Classes.Add("Secondary")
        ' Every press starts a new load, even while one is running; the counter in LaadAsync
        ' decides which result is shown.
        AddHandler _opnieuw.Click, Async Sub()
                                       Await LaadAsync()
                                   End Sub

        Dim kop As New StackPanel With {.Spacing = 4}
        kop.Children.Add(Kaart.CreateTextBlock("Database-onderhoud", "PageTitle"))
        _kopTekst.TextWrapping = TextWrapping.Wrap
        kop.Children.Add(_kopTekst)
        ' The title block takes the remaining width, and the recheck button sits in the Auto
        ' column on the right.
        Dim kopRij As New Grid With {.ColumnDefinitions = New ColumnDefinitions("*,Auto"), .Margin = New Thickness(0, 0, 0, 14)}
        kopRij.Children.Add(kop)
        Grid.SetColumn(_opnieuw, 1)
        kopRij.Children.Add(_opnieuw)
        Dim stapel As New DockPanel()
        ' The header is docked to the top, so the last child, the scroll viewer, fills the rest
        ' and only the list scrolls.
        DockPanel.SetDock(kopRij, Dock.Top)
        stapel.Children.Add(kopRij)
        stapel.Children.Add(New ScrollViewer With {.Content = _lijst})
        Content = stapel

        ' Posting to the UI thread queues the first load instead of starting it inside the
        ' constructor, so the control is fully built before the list is filled.
        Avalonia.Threading.Dispatcher.UIThread.Post(Async Sub()
                                                        Await LaadAsync()
                                                    End Sub)
    End Sub

    ''' <summary>
    ''' Returns the foreground colour, the background colour and the badge text for a severity. Case
    ''' Else covers Onbekend and any other value, giving a grey "Onbekend" badge.
    ''' </summary>
    Private Shared Function Kleur(ByVal e As ControleErnst) As (kleur As String, achtergrond As String, naam As String)
        Select Case e
            Case ControleErnst.Goed : Return ("#2F855A", "#E6F4EA", "In orde")
            Case ControleErnst.Info : Return ("#0A72C2", "#E6F0FA", "Ter info")
            Case ControleErnst.Waarschuwen : Return ("#B7791F", "#FDF3DC", "Let op")
            Case ControleErnst.Probleem : Return ("#C53030", "#FDE8E8", "Probleem")
            Case Else : Return ("#5F6773", "#F0F2F4", "Onbekend")
        End Select
    End Function

    Private Sub Toon(ByVal r As DatabaseRapport)
        _lijst.Children.Clear()

        ' Counts the checks of one severity. Info checks are never counted in the summary below.
        Dim per = New EventFunc(Of ControleErnst, Integer)(Function(ernst) r.Controles.Where(Function(c) c.Ernst = ernst).Count())
        ' With 2 Probleem, 1 Waarschuwen, 5 Goed and 0 Onbekend checks, this gives "2 problemen ·
        ' 1 om op te letten · 5 in orde". The Onbekend part is appended only when its count is
        ' above zero.
        _lijst.Children.Add(Kaart.CreateTextBlock(VtF($"{per.Invoke(ControleErnst.Probleem)} problemen · {per.Invoke(ControleErnst.Waarschuwen)} om op te letten · {per.Invoke(ControleErnst.Goed)} in orde") &
            If(per.Invoke(ControleErnst.Onbekend) > 0, VtF($" · {per.Invoke(ControleErnst.Onbekend)} niet na te kijken"), ""),
            "SectionTitle"))

        For Each controle In r.Controles
            _lijst.Children.Add(Regel(controle))
        Next

        ' The index section, with its spacer, heading and explanation, appears only when the
        ' report has at least one suggestion.
        If r.Indexen.Count > 0 Then
            _lijst.Children.Add(New Border With {.Height = 12})
            _lijst.Children.Add(Kaart.CreateTextBlock("Voorgestelde indexen (volgens SQL Server)", "SectionTitle"))
            Dim uitleg = Kaart.CreateTextBlock("Hoe vaak een zoekopdracht de index had kunnen gebruiken en hoeveel sneller ze dan was, sinds de laatste herstart van de server. Maak enkel indexen met veel gebruik én belang, en kijk na een week of ze nog voorgesteld worden. De naam begint met IX_ERP_.", "Muted")
            uitleg.TextWrapping = TextWrapping.Wrap
            _lijst.Children.Add(uitleg)
            For Each v In r.Indexen
                _lijst.Children.Add(IndexRegel(v))
            Next
        End If
    End Sub

    Private Shared Function Label(ByVal e As ControleErnst) As Border
        Dim k = Kleur(e)
        Return New Border With {.Background = Thema.Borstel(k.achtergrond), .CornerRadius = New CornerRadius(11),
            .Padding = New Thickness(9, 3), .VerticalAlignment = Avalonia.Layout.VerticalAlignment.Top, .Width = 90,
            .Child = New TextBlock With {.Text = k.naam, .Foreground = Thema.Borstel(k.kleur), .FontSize = 11, .FontWeight = FontWeight.SemiBold,
                .HorizontalAlignment = Avalonia.Layout.HorizontalAlignment.Center}}
    End Function

    Private Function Regel(ByVal c As DbControle) As Control
        Dim raster = New Grid With {.ColumnDefinitions = New ColumnDefinitions("100,*,Auto")}
        raster.Children.Add(Label(c.Ernst))
        Dim midden = New StackPanel With {.Spacing = 2}
        ' The database name is appended to the title only when it is not empty.
        midden.Children.Add(New TextBlock With {.Text = Vt(c.Titel) & If(c.Database <> "", " · " & c.Database, ""), .FontWeight = FontWeight.SemiBold})
        midden.Children.Add(New TextBlock With {.Text = c.Waarde, .TextWrapping = TextWrapping.Wrap})
        Dim uitleg = Kaart.CreateTextBlock(c.Uitleg, "Muted")
        uitleg.TextWrapping = TextWrapping.Wrap
        midden.Children.Add(uitleg)
        Grid.SetColumn(midden, 1)
        raster.Children.Add(midden)
        ' A fix button exists only for checks that carry a fix text. It is styled Primary for
        ' Probleem checks and Secondary for all others.
        If c.Oplossing <> "" Then
            Dim knop = New Button With {.Content = c.Oplossing, .VerticalAlignment = Avalonia.Layout.VerticalAlignment.Top, .Margin = New Thickness(12, 0, 0, 0)}
            knop.Classes.Add(If(c.Ernst = ControleErnst.Probleem, "Primary", "Secondary"))
            AddHandler knop.Click, Async Sub()
                                       Dim bevestigd = Await Dialoog.VraagAsync(Me, Vt(c.Oplossing) & "?",
                                         VtF($"{Vt(c.Oplossing)} op {c.Database}. Dit wijzigt de database op de server en geldt ook voor TALTENIX."),
                                         "Annuleren", c.Oplossing)
                                       ' Any dialog result other than 1 counts as cancelling, and
                                       ' nothing changes on the server.
                                       If bevestigd <> 1 Then Exit Sub
                                       ' The button is never turned back on here. The reload at
                                       ' the end clears the list and builds new cards.
                                       knop.IsEnabled = False
                                       knop.Content = "Bezig…"
                                       Dim titel = c.Titel
                                       Dim boodschap As String
                                       Try
                                           boodschap = Await _diensten.DatabaseControle.OplossenAsync(c)
                                       Catch ex As Exception
                                           titel = "Niet gelukt"
                                           ' On failure the title becomes "Niet gelukt". When the
                                           ' error text contains "permission" or "toestemming", in
                                           ' any letter case, a note about missing server rights
                                           ' is appended.
                                           boodschap = ex.Message & If(ex.Message.Contains("permission", StringComparison.OrdinalIgnoreCase) OrElse ex.Message.Contains("toestemming", StringComparison.OrdinalIgnoreCase), Vt(" (de aanmelding heeft daarvoor niet genoeg rechten op de server)"), "")
                                       End Try
                                       Await Dialoog.VraagAsync(Me, titel, boodschap, "Sluiten")
                                       ' Reloading after success or failure shows the database's
                                       ' new state rather than the old report.
                                       Await LaadAsync()
                                   End Sub
            Grid.SetColumn(knop, 2)
            raster.Children.Add(knop)
        End If

        Dim kaartRand = New Border With {.Child = raster, .Padding = New Thickness(14, 10)}
        kaartRand.Classes.Add("Card")
        Return kaartRand
    End Function

    Private Function IndexRegel(ByVal v As IndexVoorstel) As Control
        Dim raster = New Grid With {.ColumnDefinitions = New ColumnDefinitions("100,*,Auto")}
        ' The threshold is 10000. Belang 12,500 gets the Waarschuwen colours and "Veel belang",
        ' while 9,999 gets the Info colours and "Weinig belang".
        Dim daarnaast = Label(If(v.Belang >= 10000, ControleErnst.Waarschuwen, ControleErnst.Info))
        ' Label builds its child as a TextBlock, so this cast holds. It replaces the severity name
        ' with the importance text.
        CType(daarnaast.Child, TextBlock).Text = If(v.Belang >= 10000, "Veel belang", "Weinig belang")
        raster.Children.Add(daarnaast)

        Dim midden = New StackPanel With {.Spacing = 2}
        ' Shows only the last dot-separated part of the table name, with its brackets removed:
        ' "[dbo].[Klanten]" becomes "Klanten".
        midden.Children.Add(New TextBlock With {.Text = v.Tabel.Split("."c).Last().Trim("["c, "]"c) & " · " & v.Database, .FontWeight = FontWeight.SemiBold})
        ' WinstPct is rounded to whole numbers, so 37.6 shows as 38. Gebruik and Belang get
        ' thousands separators.
        midden.Children.Add(New TextBlock With {.Text = VtF($"{v.Gebruik:#,##0} keer had hij geholpen · gemiddeld {v.WinstPct:0} % sneller · belang {v.Belang:#,##0}"), .TextWrapping = TextWrapping.Wrap})
        midden.Children.Add(New SelectableTextBlock With {.Text = v.Opdracht, .FontFamily = New Avalonia.Media.FontFamily("Consolas"), .FontSize = 11, .TextWrapping = TextWrapping.Wrap, .Foreground = Thema.Borstel("#4A5560")})
        Grid.SetColumn(midden, 1)
        raster.Children.Add(midden)

        Dim knop = New Button With {.Content = "Index maken", .VerticalAlignment = Avalonia.Layout.VerticalAlignment.Top, .Margin = New Thickness(12, 0, 0, 0)}
        knop.Classes.Add("Secondary")
        AddHandler knop.Click, Async Sub()
                                   ' The confirmation shows the exact index statement that will be
                                   ' run.
                                   Dim bevestigd = Await Dialoog.VraagAsync(Me, "Index maken?",
                                        v.Opdracht & vbLf & vbLf & Vt("Op een grote tabel kan dit even duren en de tabel kort blokkeren: liefst buiten de werkuren. Een index maakt zoeken sneller en bewaren iets trager. Verwijderen kan later met DROP INDEX."),
                                        "Annuleren", "Index maken")
                                   If bevestigd <> 1 Then Exit Sub
                                   knop.IsEnabled = False
                                   knop.Content = "Bezig…"
                                   Dim boodschap As String
                                   Try
                                       ' Errors are shown after "Niet gelukt: " but keep the
                                       ' dialog title "Index".
                                       boodschap = Await _diensten.DatabaseControle.IndexMakenAsync(v)
                                   Catch ex As Exception
                                       boodschap = Vt("Niet gelukt: ") & ex.Message
                                   End Try
                                   Await Dialoog.VraagAsync(Me, "Index", boodschap, "Sluiten")
                                   Await LaadAsync()
                               End Sub
        Grid.SetColumn(knop, 2)
        raster.Children.Add(knop)

        Dim kaartRand = New Border With {.Child = raster, .Padding = New Thickness(14, 10)}
        kaartRand.Classes.Add("Card")
        Return kaartRand
    End Function

    Private Async Function LaadAsync() As Task
        ' Kept disabled during a load so two checks cannot fill the list at the same time. Only the
        ' newest load fills the list, and its Finally turns the button back on, even when the check fails.
        _laadNummer += 1
        Dim nummer = _laadNummer
        _opnieuw.IsEnabled = False
        _lijst.Children.Clear()
        _lijst.Children.Add(Kaart.Laden("Database nakijken… (de controle van de indexen kan bij een grote database even duren)"))
        Try
            Dim r = Await _diensten.DatabaseControle.ControleerAsync()
            ' A newer load has started meanwhile. If loads 1 and 2 run and load 1 finishes last, 1
            ' ≠ 2, so its report is dropped.
            If nummer <> _laadNummer Then Return
            ' The database name shown is read from the connection string's InitialCatalog, next to
            ' the system database.
            _kopTekst.Text = VtF($"{r.Server} · {r.Versie} · {New Microsoft.Data.SqlClient.SqlConnectionStringBuilder(_diensten.Database.ConnectionString).InitialCatalog} en {_diensten.Database.SysteemDatabase}. ") &
                Vt("Nakijken is enkel lezen; oplossen gebeurt pas na je bevestiging en geldt ook voor TALTENIX.")
            Toon(r)
        Catch ex As Exception
            ' A failure from an outdated load is ignored as well, so it cannot replace a newer
            ' list.
            If nummer <> _laadNummer Then Return
            _lijst.Children.Clear()
            _lijst.Children.Add(Kaart.CreateTextBlock(Vt("Nakijken mislukt: ") & ex.Message, "Muted"))
        Finally
            ' Only the newest load re-enables the button. An older load ending early leaves it off
            ' while the newer one is still running.
            If nummer = _laadNummer Then _opnieuw.IsEnabled = True
        End Try
    End Function
End Class
