' Shows the leave balances of all employees for one year and books, previews or deletes absence
' through dialogs. The constructor builds a fixed layout and posts the first LaadAsync. LaadAsync
' fetches the processing rules into _regels and the year data into _data, then calls Toon, which
' rebuilds the whole table from those two fields without calling any service. Every dialog method
' returns early while _data is still Nothing. After a dialog calls a Verlof service method, it
' runs LaadAsync again, so the table always reflects the stored state. A load counter makes sure
' that only the newest of several overlapping loads updates the screen.
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Controls.Primitives
Imports Avalonia.Input
Imports Avalonia.Layout
Imports Avalonia.Media
Imports Avalonia.Threading
Imports PrivoNix.Uren

''' <summary>Verlof en afwezigheid: verlofsaldo per medewerker en afwezigheid over een periode boeken.</summary>
Public Class VerlofView
    Inherits UserControl

    ''' <summary>
    ''' Service hub used for navigation (NeemTerug, Ga) and for every data call: Uren, Verlof and
    ''' UrenVerwerking.
    ''' </summary>
    Private ReadOnly _diensten As Diensten
    ''' <summary>
    ''' Control taken once from the services at construction. When it is present, the back button
    ''' returns to it; otherwise a fresh UrenView is created.
    ''' </summary>
    Private ReadOnly _terugNaar As Control
    ''' <summary>
    ''' Year on screen. It starts at the current calendar year and is changed only by the arrow
    ''' buttons, and each change triggers a full reload.
    ''' </summary>
    Private _jaar As Integer = Date.Today.Year
    ''' <summary>
    ''' Data from the last successful load. It stays Nothing until the first load succeeds, and a
    ''' failed load leaves the previous contents in place.
    ''' </summary>
    Private _data As VerlofJaar
    ''' <summary>
    ''' Rules that supply the leave, sick and holiday pay codes. Toon and the dialogs read them to
    ''' classify absence lines, so they are loaded together with _data.
    ''' </summary>
    Private _regels As VerwerkRegels
    ''' <summary>
    ''' Load counter. Each LaadAsync call increments it and remembers its own number, and a load
    ''' whose number is no longer current discards its result.
    ''' </summary>
    Private _laadNr As Integer
    Private ReadOnly _jaarTekst As TextBlock = Kaart.CreateTextBlock("", "SectionTitle")
    Private ReadOnly _zoek As New TextBox With {.Watermark = "naam zoeken…", .Width = 180}
    ''' <summary>
    ''' Placeholder whose content Toon replaces with a newly built page on every render.
    ''' </summary>
    Private ReadOnly _inhoud As New ContentControl
    Private ReadOnly _melding As TextBlock = Kaart.CreateTextBlock("", "Muted")
    ''' <summary>
    ''' Belgian Dutch culture, which uses a decimal comma. The parse paths in this class first
    ''' replace "." with "," so that both "7.6" and "7,6" read as 7.6.
    ''' </summary>
    Private Shared ReadOnly Be As Globalization.CultureInfo = Globalization.CultureInfo.GetCultureInfo("nl-BE")

    ''' <summary>
    ''' Builds the header, the year and search row, and the content area, then schedules the first
    ''' load. The constructor itself reads no data.
    ''' </summary>
    Public Sub New(diensten As Diensten)
        _diensten = diensten
        ' NeemTerug is called only here. Its result sets both the back button label and where the
        ' button navigates to.
        _terugNaar = diensten.NeemTerug()

        Dim terug As New Button With {
            .Content = If(_terugNaar IsNot Nothing, "← Terug", "← Uren"),
            .VerticalAlignment = VerticalAlignment.Top,
            .Margin = New Thickness(0, 0, 12, 0)
        }
        terug.Classes.Add("Terug")
        ' If(_terugNaar, …) picks the stored control when there is one; otherwise it creates a new
        ' UrenView with Nothing as its return target.
        AddHandler terug.Click, Sub(s, e) _diensten.Ga(If(_terugNaar, New UrenView(_diensten, Nothing)))

        Dim kop As New StackPanel With {.Spacing = 4}
        kop.Children.Add(Kaart.CreateTextBlock("Verlof en afwezigheden", "PageTitle"))
        Dim uitleg As TextBlock = Kaart.CreateTextBlock("Verlofsaldo per medewerker, en afwezigheid over een periode in één keer boeken: " &
                                          "per werkdag de dagtaak uit het uurrooster, zonder dubbels.", "PageSubtitle")
        uitleg.TextWrapping = TextWrapping.Wrap
        kop.Children.Add(uitleg)

        Dim invoeren As New Button With {.Content = "Afwezigheid invoeren…"}
        invoeren.Classes.Add("Primary")
        ToolTip.SetTip(invoeren, "Verlof, ziekte… voor een periode, voor één of meer medewerkers (ook collectieve sluiting).")
        ' Passing Nothing means no employee is preselected, so the user picks people in the
        ' dialog.
        AddHandler invoeren.Click, Async Sub(s, e) Await InvoerenAsync(Nothing)
        Dim feestdagen As New Button With {.Content = "Feestdagen boeken…"}
        feestdagen.Classes.Add("Secondary")
        ToolTip.SetTip(feestdagen, "De wettelijke feestdagen van het jaar voor alle medewerkers boeken met de looncode feestdag.")
        AddHandler feestdagen.Click, Async Sub(s, e) Await FeestdagenAsync()
        Dim wissen As New Button With {.Content = "Wissen…"}
        wissen.Classes.Add("Secondary")
        ToolTip.SetTip(wissen, "Ingevoerde afwezigheid in een periode weer weghalen (bv. verlof dat niet doorgaat).")
        AddHandler wissen.Click, Async Sub(s, e) Await WissenAsync()
        Dim soorten As New Button With {.Content = "Verlofsoorten…"}
        soorten.Classes.Add("Secondary")
        ToolTip.SetTip(soorten, "Welke looncodes een saldo hebben (wettelijk verlof, ADV…) en het standaard jaarrecht.")
        AddHandler soorten.Click, Async Sub(s, e) Await SoortenAsync()

        Dim knoppenrij As New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 8, .VerticalAlignment = VerticalAlignment.Top}

        For Each btn As Button In {invoeren, feestdagen, wissen, soorten}
            knoppenrij.Children.Add(btn)
        Next

        ' Three columns: the back button at its natural width, the title taking the remaining
        ' space, and the action buttons at their natural width on the right.
        Dim rij As New Grid With {.ColumnDefinitions = New ColumnDefinitions("Auto,*,Auto"), .Margin = New Thickness(0, 0, 0, 10)}
        rij.Children.Add(terug)
        Grid.SetColumn(kop, 1)
        rij.Children.Add(kop)
        Grid.SetColumn(knoppenrij, 2)
        rij.Children.Add(knoppenrij)
        Dim vorig As New Button With {.Content = "◀"}
        vorig.Classes.Add("Secondary")
        ' The year changes before the reload starts. Rapid clicks therefore start overlapping
        ' loads, and the _laadNr check keeps only the last one.
        AddHandler vorig.Click, Async Sub(s, e)
                                    _jaar -= 1
                                    Await LaadAsync()
                                End Sub
        Dim volgend As New Button With {.Content = "▶"}
        volgend.Classes.Add("Secondary")
        AddHandler volgend.Click, Async Sub(s, e)
                                      _jaar += 1
                                      Await LaadAsync()
                                  End Sub
        Dim kies As New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 8, .Margin = New Thickness(0, 0, 0, 10)}
        _jaarTekst.MinWidth = 60

        ' The year arrows, the year label, the search box and the status message share one row and
        ' are centred vertically.
        For Each c As Control In {vorig, _jaarTekst, volgend, _zoek, _melding}
            c.VerticalAlignment = VerticalAlignment.Center
            kies.Children.Add(c)
        Next

        ' Typing in the search box re-renders from the cached _data and does not reload anything.
        AddHandler _zoek.TextChanged, Sub(s, e) Toon()
        ' Rows: header, year row, then the content, which takes all the remaining height.
        Dim indeling As New Grid With {.RowDefinitions = New RowDefinitions("Auto,Auto,*")}
        indeling.Children.Add(rij)
        Grid.SetRow(kies, 1)
        indeling.Children.Add(kies)
        Grid.SetRow(_inhoud, 2)
        indeling.Children.Add(_inhoud)
        Content = indeling
        ' A constructor cannot await, so the first load is posted to the UI dispatcher and runs
        ' after construction returns.
        Dispatcher.UIThread.Post(Async Sub() Await LaadAsync())
    End Sub

    ''' <summary>Aantal wérkdagen voor een aantal uren (bv. ADV in uren → dagen); leeg als het niet te bepalen is.</summary>
    Private Function Dagen(uren As Double) As String
        ' Divides the hours by the day length from the data. With a day length of 7.6, 15.2 h
        ' gives "2 d" and 11.4 h gives "1,5 d". The guard avoids dividing by zero or by a negative
        ' day length.
        If _data Is Nothing OrElse _data.Dagtaak <= 0 Then Return ""
        Return (uren / _data.Dagtaak).ToString("0.#", Be) & VertaalFuncties.Vt(" d")
    End Function

    ''' <summary>
    ''' Builds one table cell as a bordered text block. The defaults are a light background, dark
    ''' text, normal weight and right alignment, and a tooltip is attached only when tip is not
    ''' Nothing.
    ''' </summary>
    Private Shared Function Vak(tekst As String, Optional achter As String = "#FFFFFF", Optional voor As String = "#1F2937",
                                Optional vet As Boolean = False, Optional rechts As Boolean = True, Optional tip As String = Nothing) As Border
        Dim v As New Border With {.Background = Thema.Borstel(achter), .Margin = New Thickness(1), .Padding = New Thickness(6, 5), .MinHeight = 28}
        v.Child = New TextBlock With {.Text = tekst, .FontSize = 12.5, .Foreground = Thema.Borstel(voor),
                                      .FontWeight = If(vet, FontWeight.SemiBold, FontWeight.Normal),
                                      .VerticalAlignment = VerticalAlignment.Center,
                                      .HorizontalAlignment = If(rechts, HorizontalAlignment.Right, HorizontalAlignment.Left)}

        If tip IsNot Nothing Then ToolTip.SetTip(v, tip)
        Return v
    End Function

    ''' <summary>
    ''' Header cell. rij is 1-based and becomes grid row rij − 1, so group headers go on grid row 0
    ''' and sub-headers on row 1. Text is right-aligned only for single-column headers past column
    ''' 0, which keeps group headers and "Medewerker" left-aligned.
    ''' </summary>
    Private Shared Sub KopVak(t As Grid, tekst As String, kolom As Integer, Optional span As Integer = 1, Optional rij As Integer = 1, Optional tip As String = Nothing)
        Dim v As Border = Vak(tekst, "#F3F5F8", "#4B5563", True, span = 1 AndAlso kolom > 0, tip)
        Grid.SetColumn(v, kolom)
        Grid.SetColumnSpan(v, span)
        Grid.SetRow(v, rij - 1)
        t.Children.Add(v)
    End Sub

    ''' <summary>
    ''' Renders the KPI cards and the balance grid from _data and _regels, filtered by the search
    ''' text. It runs after each load and on each keystroke in the search box.
    ''' </summary>
    Private Sub Toon()
        If _data Is Nothing Then Return
        ' The search is a case-insensitive substring match on the name (Item2). An empty or blank
        ' term keeps every employee.
        Dim zoekterm As String = If(_zoek.Text, "").Trim()
        Dim mensen = _data.Medewerkers.Where(Function(m) zoekterm = "" OrElse
                                                              m.Item2.IndexOf(zoekterm, StringComparison.OrdinalIgnoreCase) >= 0).ToList()
        Dim pagina As New StackPanel With {.Spacing = 10}
        ' The set of visible employee ids limits both the balances and the sick-hours total, so
        ' the KPI cards follow the search filter.
        Dim mensenset = mensen.Select(Function(m) m.Item1).ToHashSet()
        Dim saldi = _data.Saldi.Where(Function(s) mensenset.Contains(s.MedewerkerId)).ToList()
        ' Absence entries are tuples of (employee id, pay code, hours). This sums the hours of
        ' visible employees that carry the sick pay code.
        Dim ziek As Double = _data.Afwezig.Where(Function(a) mensenset.Contains(a.Item1) AndAlso
                                                         a.Item2 = _regels.LooncodeZiek).Sum(Function(a) a.Item3)
        ' Samenvatting bovenaan
        Dim kpis As New Primitives.UniformGrid With {.Columns = 4, .Margin = New Thickness(0, 0, -12, 0)}
        ' Entitlement is shown without decimals ("#,##0"); the other KPI values keep one decimal.
        kpis.Children.Add(Kaart.KpiCard("Recht", saldi.Sum(Function(s) s.Recht).ToString("#,##0", Be) & VertaalFuncties.Vt(" u"),
                                        Dagen(saldi.Sum(Function(s) s.Recht)) & VertaalFuncties.VtF($" · {mensen.Count} medewerkers"),
                                        "Som van het jaarrecht van de getoonde medewerkers, alle verlofsoorten samen.", "#5F6773", "#0A72C2"))
        kpis.Children.Add(Kaart.KpiCard("Opgenomen", saldi.Sum(Function(s) s.Opgenomen).ToString("#,##0.#", Be) & VertaalFuncties.Vt(" u"),
                     Dagen(saldi.Sum(Function(s) s.Opgenomen)),
                     "Verlof tot en met vandaag.", "#5F6773", "#81C019"))
        kpis.Children.Add(Kaart.KpiCard("Gepland", saldi.Sum(Function(s) s.Gepland).ToString("#,##0.#", Be) & VertaalFuncties.Vt(" u"),
                     Dagen(saldi.Sum(Function(s) s.Gepland)),
                     "Verlof na vandaag dat al ingevoerd is.", "#5F6773", "#B8C0CA"))
        kpis.Children.Add(Kaart.KpiCard("Ziek", ziek.ToString("#,##0.#", Be) & VertaalFuncties.Vt(" u"), Dagen(ziek),
                     "Uren met de looncode ziek in dit jaar.", "#5F6773", "#D64545"))
        pagina.Children.Add(kpis)
        ' Rooster: per medewerker één rij, per verlofsoort vier vakken tegen elkaar (Recht (aanpasbaar) | Opgenomen | Gepland | Rest)
        Dim tabel As New Grid
        ' Column widths: 210 for names, four columns per leave type, then three for other absence.
        ' With two leave types that gives 1 + 8 + 3 = 12 columns.
        Dim kolommen As New List(Of String) From {"210"}

        For Each s In _data.Soorten
            kolommen.AddRange({"78", "78", "70", "78"})
        Next

        kolommen.AddRange({"70", "70", "70"})
        tabel.ColumnDefinitions = New ColumnDefinitions(String.Join(",", kolommen))
        ' Two automatic-height header rows: group names on the first and column names on the
        ' second.
        tabel.RowDefinitions.Add(New RowDefinition(GridLength.Auto))
        tabel.RowDefinitions.Add(New RowDefinition(GridLength.Auto))
        KopVak(tabel, "Medewerker", 0, 1, 2)
        ' k is the first column of the current leave-type group. It starts at 1, after the name
        ' column, and advances by 4 per type.
        Dim k As Integer = 1

        For Each s In _data.Soorten
            ' The group header spans the type's four columns, and its tooltip shows the type's
            ' standard annual entitlement in hours and days.
            KopVak(tabel, s.Naam & " (" & s.Looncode & ")", k, 4, 1, VertaalFuncties.VtF($"Standaard jaarrecht {s.JaarRecht:0.#} u ({Dagen(s.JaarRecht)})"))
            KopVak(tabel, "Recht", k, 1, 2, "Klik op een recht om het voor deze medewerker aan te passen.")
            KopVak(tabel, "Opgenomen", k + 1, 1, 2)
            KopVak(tabel, "Gepland", k + 2, 1, 2)
            KopVak(tabel, "Rest", k + 3, 1, 2)
            k += 4
        Next

        ' The "Andere" group spans the last three columns, which start at the k value left over
        ' after the leave-type loop.
        KopVak(tabel, "Andere", k, 3)
        KopVak(tabel, "Ziek", k, 1, 2)
        KopVak(tabel, "Feestdag", k + 1, 1, 2)
        KopVak(tabel, "Overige", k + 2, 1, 2, "Andere afwezigheden (TALTENIX's lijst afwezigheden, looncodes met kostfactor −100%).")
        ' Employee rows start at grid row 2, below the two header rows.
        Dim rijNr As Integer = 2

        For Each m In mensen
            tabel.RowDefinitions.Add(New RowDefinition(GridLength.Auto))
            ' A local copy of the id, so each row's click handlers refer to that row's employee.
            Dim mNr As Integer = m.Item1
            Dim naamKnop As New Button With {.Content = m.Item2, .HorizontalAlignment = HorizontalAlignment.Stretch,
                                             .HorizontalContentAlignment = HorizontalAlignment.Left, .Padding = New Thickness(6, 2),
                                             .Margin = New Thickness(0, 1, 4, 1)}
            naamKnop.Classes.Add("Secondary")
            ToolTip.SetTip(naamKnop, "Afwezigheid invoeren voor deze medewerker")
            AddHandler naamKnop.Click, Async Sub(s, e) Await InvoerenAsync(mNr)
            Grid.SetRow(naamKnop, rijNr)
            tabel.Children.Add(naamKnop)
            Dim kolom As Integer = 1

            For Each s In _data.Soorten
                ' If there is no stored balance for this employee and type, a default balance is
                ' used whose entitlement is the type's standard. Its EigenRecht is unset, so the
                ' cell is drawn as a standard entitlement.
                Dim huidig As VerlofSaldo = _data.Saldo(mNr, s.Looncode)
                If huidig Is Nothing Then huidig = New VerlofSaldo With {.Recht = s.JaarRecht}
                Dim recht As Border = Vak(huidig.Recht.ToString("0.#", Be), If(huidig.EigenRecht, "#FFF7E0", "#FFFFFF"),
                                          tip:=VertaalFuncties.Vt(If(huidig.EigenRecht, "Eigen recht voor deze medewerker. Klik om aan te passen.", "Standaardrecht. Klik om voor deze medewerker aan te passen.")) & " (" & Dagen(huidig.Recht) & ")")
                recht.Cursor = New Cursor(StandardCursorType.Hand)
                ' The pay code and the balance are captured per cell, so clicking opens the editor
                ' with the values that were on screen at render time.
                Dim soort As Integer = s.Looncode
                Dim ri = huidig
                AddHandler recht.PointerPressed, Async Sub(o, e) Await RechtAsync(mNr, m.Item2, soort, ri)
                ' Rest colouring: a negative rest gets a warning colour and an extra tooltip note.
                ' A rest above half the entitlement from October onward, in the current year only,
                ' gets a highlight. For example, an entitlement of 152 with a rest of 90 in
                ' November gives 90 > 76, so the cell is highlighted.
                Dim rest As Double = huidig.Rest
                ' Cells in column order: entitlement (clickable), taken, planned, rest. Taken and
                ' planned are left empty when they are zero, while rest always shows a number.
                Dim vakken = {recht,
                              Vak(If(huidig.Opgenomen <> 0, huidig.Opgenomen.ToString("0.#", Be), ""), tip:=Dagen(huidig.Opgenomen)),
                              Vak(If(huidig.Gepland <> 0, huidig.Gepland.ToString("0.#", Be), ""), voor:="#6B7280", tip:=Dagen(huidig.Gepland)),
                              Vak(rest.ToString("0.#", Be),
                                  If(rest < 0, "#FCE3E3", If(rest > huidig.Recht * 0.5 AndAlso Date.Today.Month >= 10 AndAlso _jaar = Date.Today.Year, "#FFF7E0", "#F3F5F8")),
                                  If(rest < 0, "#9B2C2C", "#1F2937"), True, tip:=Dagen(rest) &
                                  If(rest < 0, VertaalFuncties.Vt(" — meer opgenomen dan het recht"), ""))}

                For i As Integer = 0 To 3
                    Grid.SetRow(vakken(i), rijNr)
                    Grid.SetColumn(vakken(i), kolom + i)
                    tabel.Children.Add(vakken(i))
                Next

                kolom += 4
            Next

            ' All absence entries of this employee, split below into sick hours, holiday hours and
            ' everything else.
            Dim afwezig = _data.Afwezig.Where(Function(a) a.Item1 = mNr).ToList()
            ' Pay codes that have their own leave-type columns. Absence with these codes is left
            ' out of "Overige" so it is not counted twice.
            Dim soortSet = _data.Soorten.Select(Function(s) s.Looncode).ToHashSet()
            Dim ziekU As Double = afwezig.Where(Function(a) a.Item2 = _regels.LooncodeZiek).Sum(Function(a) a.Item3)
            Dim feestU As Double = afwezig.Where(Function(a) a.Item2 = _regels.LooncodeFeestdag).Sum(Function(a) a.Item3)
            ' "Overige" covers every absence line whose code is not sick, not holiday and not a
            ' leave type.
            Dim overige = afwezig.Where(Function(a) a.Item2 <> _regels.LooncodeZiek AndAlso a.Item2 <> _regels.LooncodeFeestdag AndAlso Not soortSet.Contains(a.Item2)).ToList()
            ' Zero totals show an empty cell. The "Overige" tooltip lists each entry with its pay
            ' code name and hours, one per line.
            Dim kopvakken = {Vak(If(ziekU = 0, "", ziekU.ToString("0.#", Be)), tip:=Dagen(ziekU)),
                             Vak(If(feestU = 0, "", feestU.ToString("0.#", Be)), tip:=Dagen(feestU)),
                             Vak(If(overige.Count = 0, "", overige.Sum(Function(o) o.Item3).ToString("0.#", Be)),
                                 tip:=String.Join(Environment.NewLine, overige.Select(Function(a) VertaalFuncties.VtF($"{_data.LooncodeNaam(a.Item2)}: {a.Item3:0.#} u"))))}

            For i As Integer = 0 To 2
                Grid.SetRow(kopvakken(i), rijNr)
                Grid.SetColumn(kopvakken(i), kolom + i)
                tabel.Children.Add(kopvakken(i))
            Next

            rijNr += 1
        Next

        ' The table scrolls horizontally because its width grows with the number of leave types.
        Dim inhoud As New ScrollViewer With {.Content = tabel, .HorizontalScrollBarVisibility = Primitives.ScrollBarVisibility.Auto}
        Dim kaartRand As New Border With {.Child = inhoud, .Padding = New Thickness(8)}
        kaartRand.Classes.Add("Card")
        pagina.Children.Add(kaartRand)
        ' The footnote states the day length used for every hours-to-days conversion on the page.
        pagina.Children.Add(Kaart.CreateTextBlock(VertaalFuncties.VtF($"Uren; een dag = {_data.Dagtaak.ToString("0.##", Be)} u (dagtaak van maandag in het standaardrooster). Gepland = verlof na vandaag dat al ingevoerd is. Klik op een naam om afwezigheid in te voeren, op een recht om het aan te passen."), "Muted"))
        ' The whole page is replaced on each render, so no controls or handlers from a previous
        ' render stay in the view.
        _inhoud.Content = New ScrollViewer With {.Content = pagina}
    End Sub

    ''' <summary>
    ''' Puts a field label above the given control, for the dialog forms.
    ''' </summary>
    Private Shared Function Veld(label As String, c As Control) As Control
        Dim p As New StackPanel With {.Spacing = 3}
        p.Children.Add(Kaart.CreateTextBlock(label, "FieldLabel"))
        p.Children.Add(c)
        Return p
    End Function

    ''' <summary>
    ''' Orders the pay codes for the dialog combo boxes. The general leave code comes first, then
    ''' the leave-type codes in their stored order, then sick and holiday, and every other code
    ''' follows sorted by id (1000 + id). If a code appears twice in the priority list, IndexOf uses
    ''' its first position.
    ''' </summary>
    Private Function Codes() As List(Of Looncode)
        Dim voorop As New List(Of Integer) From {_regels.LooncodeVerlof}
        voorop.AddRange(_data.Soorten.Select(Function(s) s.Looncode))
        voorop.AddRange({_regels.LooncodeZiek, _regels.LooncodeFeestdag})
        ' Code 0 is left out. The dialogs use 0 as the fallback pay code when nothing is selected.
        Return _data.Looncodes.Where(Function(l) l.Id <> 0).OrderBy(Function(l) If(voorop.Contains(l.Id), voorop.IndexOf(l.Id), 1000 + l.Id)).ToList()
    End Function

    ''' <summary>Medewerkers kiezen met vinkjes: iedereen (collectieve sluiting), een ploeg of losse namen.</summary>
    Private Function MensenKeuze(k As UrenKeuzes, gekozen As Integer?, ByRef mensen As List(Of CheckBox)) As Control
        ' Each checkbox stores the employee id in Tag, and the box is checked only when it matches
        ' the preselected id. The list is returned through ByRef so the caller can read the checks
        ' after the dialog closes.
        Dim vinkjes As List(Of CheckBox) = k.Medewerkers.Select(Function(m)
                                                                    Dim vink As New CheckBox With {.Content = m.Naam, .Tag = m.Id, .Margin = New Thickness(0, 0, 12, 0), .MinWidth = 210,
                                                                                                   .IsChecked = (gekozen.HasValue AndAlso m.Id = gekozen.Value)}
                                                                    Return vink
                                                                End Function).ToList()
        mensen = vinkjes

        Dim doorvink As New WrapPanel()

        For Each vink As CheckBox In vinkjes
            doorvink.Children.Add(vink)
        Next

        ' Quick-pick index 0 is a placeholder that changes nothing, 1 checks everyone, 2 clears
        ' everyone, and 3 and up select team (index − 3).
        Dim keuzes As New List(Of String) From {"(kies)", "Iedereen (collectief)", "Niemand"}
        keuzes.AddRange(k.Ploegen.Select(Function(pl) VertaalFuncties.Vt("Ploeg ") & pl.Naam))
        Dim snelkeuze As New ComboBox With {.ItemsSource = keuzes, .SelectedIndex = 0}
        AddHandler snelkeuze.SelectionChanged, Sub(s, e)

                                                   Select Case snelkeuze.SelectedIndex

                                                       ' For indexes 1 and 2, every box gets the value
                                                       ' SelectedIndex = 1, which is True for "everyone"
                                                       ' and False for "nobody".
                                                       Case 1, 2

                                                           For Each vink As CheckBox In vinkjes

                                                               vink.IsChecked = snelkeuze.SelectedIndex = 1
                                                           Next

                                                       ' Picking a team replaces the current selection:
                                                       ' team members are checked and every other box is
                                                       ' unchecked.
                                                       Case Is > 2
                                                           Dim tot As List(Of Integer) = k.Ploegen(snelkeuze.SelectedIndex - 3).Medewerkers

                                                           For Each vink As CheckBox In vinkjes

                                                               vink.IsChecked = tot.Contains(CInt(vink.Tag))
                                                           Next

                                                   End Select
                                               End Sub
        Dim snelRij As New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 8}
        snelRij.Children.Add(Kaart.CreateTextBlock("Medewerkers", "FieldLabel"))
        snelRij.Children.Add(snelkeuze)
        Dim blok As New StackPanel With {.Spacing = 4}
        blok.Children.Add(snelRij)
        blok.Children.Add(New ScrollViewer With {.Content = doorvink, .MaxHeight = 190})
        Return blok
    End Function

    ''' <summary>
    ''' Writes a booking result into the given panel, replacing what was there. If there is an
    ''' error, only the error is shown; otherwise a singular or plural summary is shown, followed by
    ''' one line per non-weekend day.
    ''' </summary>
    Private Shared Sub ToonResultaat(doel As StackPanel, r As AfwezigheidResultaat, proef As Boolean)
        doel.Children.Clear()

        If r.Fout <> "" Then
            Dim l As TextBlock = Kaart.CreateTextBlock(r.Fout, "Muted")
            l.Foreground = Thema.Borstel("#C53030")
            l.TextWrapping = TextWrapping.Wrap
            doel.Children.Add(l)
            Return
        End If

        Dim prefix As String = VertaalFuncties.Vt(If(proef, "Te boeken", "Geboekt"))
        Dim samenvatting As TextBlock = Kaart.CreateTextBlock(If(r.Aantal <> 1,
                                                                 VertaalFuncties.VtF($"{prefix}: {r.Aantal} dagen, {r.Uren.ToString("0.##", Be)} u"),
                                                                 VertaalFuncties.VtF($"{prefix}: {r.Aantal} dag, {r.Uren.ToString("0.##", Be)} u")), "FieldLabel")
        doel.Children.Add(samenvatting)
        ' Names are put in front of the lines only when the result covers more than one employee.
        Dim meerdere As Boolean = r.Dagen.Select(Function(d) d.MedewerkerId).Distinct().Count() > 1

        For Each d In r.Dagen.Where(Function(x) x.Reden <> "weekend")
            Dim t As TextBlock = Kaart.CreateTextBlock(String.Format("{0}{1}  {2}",
                                                             If(meerdere, d.Naam & " · ", ""), d.Datum.ToString("ddd dd/MM", UrenTaal.Datumcultuur()),
                                                             If(d.Geboekt, d.Uren.ToString("0.##", Be) & VertaalFuncties.Vt(" u"), VertaalFuncties.Vt("niet: ") & VertaalFuncties.Vt(d.Reden))),
                                         "Muted")

            ' A day that was not booked shows "niet: " plus its reason, in a separate colour.
            If Not d.Geboekt Then t.Foreground = Thema.Borstel("#9B5B00")
            doel.Children.Add(t)
        Next
    End Sub

    Private Async Function LaadAsync() As Task
        ' The counter is incremented before any await, so a load started later always has a higher
        ' number than the ones still in flight.
        _laadNr += 1
        Dim nr As Integer = _laadNr
        ' The year label and "Laden…" update at once, before the data arrives.
        _jaarTekst.Text = _jaar.ToString
        _melding.Text = "Laden…"

        Try
            _regels = Await _diensten.UrenVerwerking.VerwerkRegelsAsync()
            Dim data As VerlofJaar = Await _diensten.Verlof.VerlofJaarAsync(_jaar)
            ' If a newer load started while this one was waiting, for example load 3 finishing
            ' after a click started load 4, this result is dropped and load 4 updates the screen
            ' instead.
            If nr <> _laadNr Then Return
            _data = data
            _melding.Text = ""
            Toon()
        Catch ex As Exception
            ' An error from a superseded load is also ignored. Only the newest load shows the
            ' failure text, and _data keeps its previous contents.
            If nr <> _laadNr Then Return
            _melding.Text = VertaalFuncties.Vt("Laden lukte niet: ") & ex.Message
        End Try
    End Function

    ''' <summary>Saldo aanpassen: jaarrecht opgeven of wissen (standaard jaarrecht uit de verlofsoort).</summary>
    Private Async Function RechtAsync(mw As Integer, naam As String, looncode As Integer, huidig As VerlofSaldo) As Task
        ' The editor starts with the entitlement currently shown, formatted with up to two
        ' decimals.
        Dim invoer As New TextBox With {.Text = huidig.Recht.ToString("0.##", Be), .Width = 120}
        Dim formulier As New StackPanel With {.Spacing = 8}
        formulier.Children.Add(Kaart.CreateTextBlock(VertaalFuncties.VtF($"Jaarrecht {_jaar} in uren voor {naam} ({_data.LooncodeNaam(looncode)}). Bv. deeltijds, in- of uitdienst tijdens het jaar, anciënniteit."), "Muted"))
        formulier.Children.Add(invoer)
        ' The code treats the result as the index of the pressed button in the order given: 0
        ' cancels, 1 is "Standaard" and 2 is "Bewaren".
        Dim keuze As Integer = Await Dialoog.ToonAsync(Me, "Verlofrecht", formulier, 460, "Annuleren", "Standaard", "Bewaren")
        If keuze = 0 Then Return
        ' uren stays Nothing when "Standaard" is pressed, so Nothing is what BewaarRechtAsync
        ' receives for that choice.
        Dim uren As Double? = Nothing

        If keuze = 2 Then
            Dim getal As Double

            ' Zero is accepted here. Input that does not parse or is negative shows a message and
            ' saves nothing.
            If Double.TryParse(If(invoer.Text, "").Replace(".", ","), Globalization.NumberStyles.Float, Be, getal) AndAlso getal >= 0 Then
                uren = getal
            Else
                _melding.Text = "Geef een aantal uren."
                Return
            End If
        End If

        Await _diensten.Verlof.BewaarRechtAsync(_jaar, mw, looncode, uren)
        Await LaadAsync()
    End Function

    ''' <summary>Afwezigheid voor een periode invoeren (medewerker voorgekozen als die van een naam in de tabel komt, anders mensen kiezen).</summary>
    Private Async Function InvoerenAsync(medewerker As Integer?) As Task
        ' Builds the absence form, lets the user preview it with "Nakijken", and books it with
        ' "Boeken". If the service reports an error, the dialog reopens with the user's input
        ' kept.
        If _data Is Nothing Then Return
        Dim k As UrenKeuzes = Await _diensten.Uren.KeuzesAsync()
        Dim vinkjes As List(Of CheckBox) = Nothing
        Dim lijst As Control = MensenKeuze(k, medewerker, vinkjes)
        Dim codeLijst As List(Of Looncode) = Codes()
        Dim codekeuze As New ComboBox With {.ItemsSource = codeLijst, .SelectedIndex = 0, .HorizontalAlignment = HorizontalAlignment.Stretch}
        Dim vanaf As New CalendarDatePicker With {.SelectedDate = Date.Today, .SelectedDateFormat = CalendarDatePickerFormat.Custom,
                                                  .CustomDateFormatString = If(Vertaling.IsFrans, "dd/MM/yyyy", "ddd dd/MM/yyyy"),
                                                  .HorizontalAlignment = HorizontalAlignment.Stretch}
        Dim tot As New CalendarDatePicker With {.SelectedDate = Date.Today, .SelectedDateFormat = CalendarDatePickerFormat.Custom,
                                                .CustomDateFormatString = If(Vertaling.IsFrans, "dd/MM/yyyy", "ddd dd/MM/yyyy"),
                                                .HorizontalAlignment = HorizontalAlignment.Stretch}
        ' When "Van" moves past "Tot en met", or "Tot en met" is empty, "Tot en met" follows it. A
        ' later end date is left as it is.
        AddHandler vanaf.SelectedDateChanged, Sub(s, e)
                                                  If vanaf.SelectedDate Is Nothing Then Return

                                                  If tot.SelectedDate Is Nothing OrElse tot.SelectedDate.Value < vanaf.SelectedDate.Value Then
                                                      tot.SelectedDate = vanaf.SelectedDate
                                                  End If
                                              End Sub
        Dim halve As New CheckBox With {.Content = "Halve dagen"}
        Dim uurInvoer As New TextBox With {.Watermark = "uit het rooster", .Width = 120}
        Dim omschrijving As New TextBox With {.Watermark = "bv. bouwverlof, huwelijk…"}
        Dim cellen As New Grid With {.ColumnDefinitions = New ColumnDefinitions("*,12,*,12,Auto,12,Auto")}
        cellen.Children.Add(Veld("Van", vanaf))
        Dim totVeld As Control = Veld("Tot en met", tot)
        Grid.SetColumn(totVeld, 2)
        cellen.Children.Add(totVeld)
        Dim uurVeld As Control = Veld("Uren per dag", uurInvoer)
        Grid.SetColumn(uurVeld, 4)
        cellen.Children.Add(uurVeld)
        halve.VerticalAlignment = VerticalAlignment.Bottom
        Grid.SetColumn(halve, 6)
        cellen.Children.Add(halve)
        Dim overzicht As New StackPanel With {.Spacing = 2}

        Dim nakijk As New Button With {.Content = VertaalFuncties.Vt("Nakijken", "knop")}
        nakijk.Classes.Add("Secondary")
        ToolTip.SetTip(nakijk, "Toont per dag wat er geboekt zou worden, zonder iets te boeken.")

        ' Reads the form state each time it is called, so the preview and the final booking use
        ' the same rules. Hours that are zero, negative or unparseable become Nothing, matching
        ' the "uit het rooster" watermark. Cleared dates fall back to today, and a missing pay
        ' code becomes 0.
        Dim invoerBouwer = Function() As AfwezigheidInvoer
                               Dim uren As Double?
                               Dim getal As Double

                               If Double.TryParse(If(uurInvoer.Text, "").Replace(".", ","), Globalization.NumberStyles.Float, Be, getal) AndAlso getal > 0 Then
                                   uren = getal
                               Else
                                   uren = Nothing
                               End If

                               Return New AfwezigheidInvoer With {
                                   .Medewerkers = vinkjes.Where(Function(m) m.IsChecked.GetValueOrDefault()).Select(Function(m) CInt(m.Tag)).ToList(),
                                   .Van = If(vanaf.SelectedDate, Date.Today).Date, .Tot = If(tot.SelectedDate, Date.Today).Date,
                                   .Looncode = If(TryCast(codekeuze.SelectedItem, Looncode)?.Id, 0), .HalveDag = halve.IsChecked.GetValueOrDefault,
                                   .UrenPerDag = uren, .Omschrijving = If(omschrijving.Text, "")}
                           End Function

        ' The preview passes True as the second argument and shows the result as "Te boeken"
        ' without closing the dialog.
        AddHandler nakijk.Click, Async Sub(s, e)
                                     Dim r As AfwezigheidResultaat = Await _diensten.Verlof.AfwezigheidAsync(invoerBouwer(), True)
                                     ToonResultaat(overzicht, r, True)
                                 End Sub
        Dim formulier As New StackPanel With {.Spacing = 10}
        formulier.Children.Add(lijst)
        formulier.Children.Add(Veld("Looncode", codekeuze))
        formulier.Children.Add(cellen)
        formulier.Children.Add(Veld("Omschrijving", omschrijving))
        formulier.Children.Add(nakijk)
        formulier.Children.Add(New ScrollViewer With {.Content = overzicht, .MaxHeight = 200})

        ' The same form object is shown again on each pass, so checks, dates and the preview panel
        ' keep their state when a booking error reopens the dialog.
        Do
            Dim beurt As Integer = Await Dialoog.ToonAsync(Me, "Afwezigheid invoeren", formulier, 780, "Annuleren", "Boeken")
            If beurt <> 1 Then Return
            ' The booking call passes False as the second argument. Any error text from the
            ' service goes into the preview panel, and the loop shows the dialog again.
            Dim r As AfwezigheidResultaat = Await _diensten.Verlof.AfwezigheidAsync(invoerBouwer(), False)

            If r.Fout <> "" Then
                ToonResultaat(overzicht, r, proef:=False)
                Continue Do
            End If

            Await LaadAsync()
            ' Summary such as "5 dagen geboekt (38 u), 2 overgeslagen." Skipped days are counted
            ' only when the reason is not "weekend".
            _melding.Text = If(r.Aantal <> 1,
                               VertaalFuncties.VtF($"{r.Aantal} dagen geboekt ({r.Uren.ToString("0.##", Be)} u)"),
                               VertaalFuncties.VtF($"{r.Aantal} dag geboekt ({r.Uren.ToString("0.##", Be)} u)")) &
                            If(r.Dagen.Any(Function(x) Not x.Geboekt AndAlso x.Reden <> "weekend"),
                               VertaalFuncties.VtF($", {r.Dagen.Where(Function(x) Not x.Geboekt AndAlso x.Reden <> "weekend").Count()} overgeslagen"), "") & "."

            ' The detail dialog opens only if some non-weekend day was not booked, so the user
            ' sees the reason for each one.
            If r.Dagen.Any(Function(x) Not x.Geboekt AndAlso x.Reden <> "weekend") Then
                Dim detail As New StackPanel With {.Spacing = 2}
                ToonResultaat(detail, r, proef:=False)
                Await Dialoog.ToonAsync(Me, "Afwezigheid geboekt", New ScrollViewer With {.Content = detail, .MaxHeight = 400}, 640, "OK")
            End If
            Return
        Loop
    End Function

    ''' <summary>Alle wettelijke feestdagen van het jaar boeken met de feestdagcode, voor de hele werkplaats;
    ''' al geboekte dagen worden overgeslagen.</summary>
    Private Async Function FeestdagenAsync() As Task
        ' Gets the holiday dates and names for the shown year, runs a preview for everyone in
        ' _data.Medewerkers (the full list, not the search result), asks for confirmation, then
        ' books with the same input.
        If _data Is Nothing Then Return
        Dim feestdagen As Dictionary(Of Date, String) = PrivoNix.Uren.VoorstelBouwer.Feestdagen(_jaar)
        Dim k As UrenKeuzes = Await _diensten.Uren.KeuzesAsync()
        ' The dates are passed as an explicit day list rather than a range, and OokFeestdagen is
        ' set to True.
        Dim invoer As New AfwezigheidInvoer With {
            .Medewerkers = _data.Medewerkers.Select(Function(m) m.Item1).ToList(),
            .Dagen = feestdagen.Keys.ToList(), .Looncode = _regels.LooncodeFeestdag, .OokFeestdagen = True}
        ' The first call passes True; the confirmation button label uses the day count it returns.
        Dim r As AfwezigheidResultaat = Await _diensten.Verlof.AfwezigheidAsync(invoer, True)

        Dim overzicht As New StackPanel With {.Spacing = 4}
        Dim tekst As TextBlock = Kaart.CreateTextBlock(VertaalFuncties.VtF($"Looncode {_data.LooncodeNaam(_regels.LooncodeFeestdag)} ({_regels.LooncodeFeestdag}) voor {invoer.Medewerkers.Count} medewerkers; per dag de dagtaak uit het uurrooster. ") &
                                         VertaalFuncties.Vt("Dagen die al uren of een afwezigheid hebben, worden overgeslagen. " &
                                         "Feestdagen in het weekend tellen niet (een vervangdag voer je in met 'Afwezigheid invoeren')."), "Muted")
        tekst.TextWrapping = TextWrapping.Wrap
        overzicht.Children.Add(tekst)

        For Each f In feestdagen.OrderBy(Function(x) x.Key)
            ' Counts the booked entries in the preview for this holiday. That number is shown as
            ' the employee count, and zero shows "niets te boeken".
            Dim best = r.Dagen.Where(Function(d) d.Datum = f.Key AndAlso d.Geboekt).ToList()
            overzicht.Children.Add(Kaart.CreateTextBlock(String.Format("{0}  {1}: {2}", f.Key.ToString("ddd dd/MM", UrenTaal.Datumcultuur()), VertaalFuncties.Vt(f.Value),
                                                         If(best.Count = 0, VertaalFuncties.Vt("niets te boeken"), VertaalFuncties.VtF($"{best.Count} medewerkers"))), "Muted"))
        Next

        Dim beurt As Integer = Await Dialoog.ToonAsync(Me, VertaalFuncties.VtF($"Feestdagen {_jaar} boeken"), overzicht, 620, "Annuleren",
                                                      VertaalFuncties.VtF($"{r.Aantal} dagen boeken"))
        If beurt <> 1 Then Return

        Dim resultaat As AfwezigheidResultaat = Await _diensten.Verlof.AfwezigheidAsync(invoer, False)
        ' The reload clears the message, so the message is set after it.
        Await LaadAsync()
        ' An error text from the service replaces the success message.
        _melding.Text = If(resultaat.Fout <> "", resultaat.Fout, VertaalFuncties.VtF($"{resultaat.Aantal} feestdagen geboekt."))
    End Function

    ''' <summary>Afwezigheid wissen: de invoer voor een periode terug weghalen, voor een medewerker, de ploeg of de hele werkplaats.</summary>
    Private Async Function WissenAsync() As Task
        ' Builds a deletion form for employees, pay code and date range, then calls
        ' WisAfwezigheidAsync. The result holds a line count (Item1) and an error text (Item2),
        ' and an empty Item2 counts as success.
        If _data Is Nothing Then Return
        Dim k As UrenKeuzes = Await _diensten.Uren.KeuzesAsync()
        Dim vinkjes As List(Of CheckBox) = Nothing
        Dim lijst As Control = MensenKeuze(k, Nothing, vinkjes)
        ' Uses the same pay-code order as the booking dialog. No date format is set on the pickers
        ' here, so they use the control's default format.
        Dim codekeuze As New ComboBox With {.ItemsSource = Codes(), .SelectedIndex = 0, .HorizontalAlignment = HorizontalAlignment.Stretch}
        Dim vanaf As New CalendarDatePicker With {.SelectedDate = Date.Today, .HorizontalAlignment = HorizontalAlignment.Stretch}
        Dim tot As New CalendarDatePicker With {.SelectedDate = Date.Today, .HorizontalAlignment = HorizontalAlignment.Stretch}
        Dim cellen As New Grid With {.ColumnDefinitions = New ColumnDefinitions("*,12,*")}
        cellen.Children.Add(Veld("Van", vanaf))
        Dim totVeld As Control = Veld("Tot en met", tot)
        Grid.SetColumn(totVeld, 2)
        cellen.Children.Add(totVeld)
        Dim formulier As New StackPanel With {.Spacing = 10}
        Dim uitleg As TextBlock = Kaart.CreateTextBlock("Haalt de lijnen zonder project met deze looncode weg in de periode. " &
                                          "Werkbonnen, gefactureerde uren en afgesloten weken blijven staan.", "Muted")
        uitleg.TextWrapping = TextWrapping.Wrap
        formulier.Children.Add(uitleg)
        formulier.Children.Add(lijst)
        formulier.Children.Add(Veld("Looncode", codekeuze))
        formulier.Children.Add(cellen)
        Dim beurt As Integer = Await Dialoog.ToonAsync(Me, "Afwezigheid wissen", formulier, 760, "Annuleren", "Wissen")
        If beurt <> 1 Then Return
        ' Only checked employees are passed. Cleared dates fall back to today, and a missing pay
        ' code becomes 0.
        Dim r = Await _diensten.Verlof.WisAfwezigheidAsync(
        vinkjes.Where(Function(m) m.IsChecked.GetValueOrDefault).Select(Function(m) CInt(m.Tag)),
        If(vanaf.SelectedDate, Date.Today).Date,
        If(tot.SelectedDate, Date.Today).Date,
        If(TryCast(codekeuze.SelectedItem, Looncode)?.Id, 0))
        Await LaadAsync()
        _melding.Text = If(r.Item2 <> "", r.Item2, VertaalFuncties.VtF($"{r.Item1} lijnen gewist."))
    End Function

    ''' <summary>Verlofsoorten beheren: welke looncodes een saldo hebben en hoeveel jaarrecht (in uren) elke medewerker standaard krijgt.</summary>
    Private Async Function SoortenAsync() As Task
        ' Builds one row per pay code except id 0. Rows that are already leave types start checked
        ' with their hours, and the list is sorted with checked rows first, then by code.
        If _data Is Nothing Then Return
        Dim rijen As List(Of SoortRij) = _data.Looncodes.Where(Function(l) l.Id <> 0).
                Select(Function(l)
                           Dim s As VerlofSoort = _data.Soorten.FirstOrDefault(Function(x) x.Looncode = l.Id)
                           Return New SoortRij With {
                               .Gekozen = s IsNot Nothing, .Looncode = l.Id, .Naam = l.Naam,
                               .Uren = If(s Is Nothing, "", s.JaarRecht.ToString("0.##", Be))}
                       End Function).OrderByDescending(Function(r) r.Gekozen).ThenBy(Function(r) r.Looncode).ToList()

        ' Sorting is turned off so the grid keeps the checked-first order built above.
        Dim raster As New DataGrid With {.AutoGenerateColumns = False, .ItemsSource = rijen, .MaxHeight = 420}
        raster.CanUserSortColumns = False
        raster.Columns.Add(Kolom.Vink("Saldo", "Gekozen", Sub()
                                                          End Sub, 60))
        raster.Columns.Add(Kolom.Tekst("Code", "Looncode", 60, 0, Nothing))
        raster.Columns.Add(Kolom.Lang("Looncode", "Naam", 200, Nothing, 1, True))
        raster.Columns.Add(Kolom.Bewerkbaar("Jaarrecht (u)", "Uren", 110, True, 0))
        Dim inhoud As New StackPanel With {.Spacing = 8}
        Dim uitleg As TextBlock = Kaart.CreateTextBlock(VertaalFuncties.VtF($"Vink de looncodes aan waarvan je een saldo wil bijhouden, met het standaard jaarrecht in uren voor een voltijdse medewerker (bv. 20 dagen × {_data.Dagtaak.ToString("0.##", Be)} u = {(20 * _data.Dagtaak).ToString("0.#", Be)} u). Per medewerker kan je het recht nog aanpassen."), "Muted")
        uitleg.TextWrapping = TextWrapping.Wrap
        inhoud.Children.Add(uitleg)
        inhoud.Children.Add(raster)
        Dim keuze As Integer = Await Dialoog.ToonAsync(Me, "Verlofsoorten", inhoud, 600, "Annuleren", "Bewaren")
        If keuze <> 1 Then Return
        Dim soorten As New List(Of VerlofSoort)

        ' Only checked rows become leave types, and the whole list is passed to
        ' BewaarVerlofSoortenAsync in one call.
        For Each r In rijen.Where(Function(x) x.Gekozen)
            Dim uren As Double
            ' The TryParse result is ignored. Hours that cannot be parsed become 0, because the
            ' out value is set to 0 on failure.
            Double.TryParse(If(r.Uren, "").Replace(".", ","), Globalization.NumberStyles.Float, Be, uren)
            soorten.Add(New VerlofSoort With {.Looncode = r.Looncode, .JaarRecht = uren})
        Next

        Await _diensten.Verlof.BewaarVerlofSoortenAsync(soorten)
        Await LaadAsync()
    End Function

    ''' <summary>Rij voor de soortenlijst (de setters zijn voor de DataGrid-binding).</summary>
    Public Class SoortRij
        ''' <summary>
        ''' The property names are the binding paths used by the DataGrid columns ("Gekozen",
        ''' "Looncode", "Naam", "Uren"), so renaming a property breaks its column.
        ''' </summary>
        Public Property Gekozen As Boolean
        Public Property Looncode As Integer
        Public Property Naam As String = ""
        ''' <summary>
        ''' The hours are kept as text so the editable column accepts any input. The text is parsed
        ''' only on save, with "." treated as ",".
        ''' </summary>
        Public Property Uren As String = ""
    End Class
End Class
