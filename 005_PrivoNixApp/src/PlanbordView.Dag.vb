' Builds the day view of the planning board: a header row with hour labels, then one grid row per
' employee with a whole-day pool column and a canvas timeline holding cards. The visible hour
' range is first widened beyond 7–19 where needed to cover every timed item, and UurBreedte is
' rescaled from the current width of _raster before anything is placed. Each employee's timed
' items are packed into stacked lanes so overlapping cards stay apart. One EmployeeRowContext per
' row handles drops and taps on both the pool cell and the timeline, while small helpers turn
' kinds and absence codes into text and decide drag permission.
Imports System.Globalization
Imports Avalonia
Imports Avalonia.Collections
Imports Avalonia.Controls
Imports Avalonia.Controls.Primitives
Imports Avalonia.Controls.Shapes
Imports Avalonia.Input
Imports Avalonia.Layout
Imports Avalonia.Media
Imports PrivoNix.Uren
Imports PrivoNix.Aanmelding

Partial Public Class PlanbordView
    Inherits UserControl

    ''' <summary>
    ''' Pixel height of one lane on a row's timeline; a row with n lanes is n * 50 + 12 high.
    ''' </summary>
    Private Const BaanHoogte As Double = 50

#Region "Dagplanning"

    ''' <summary>De rijen: vaste kolommen + per doel een rij met slepende kaartjes.</summary>
    Private Function TekenDag() As Control
        Dim startUur As Integer
        Dim eindUur As Integer

        Dim dag = _dag.Date
        Dim itemsMetUur = _bord.Items.Where(Function(i) Not i.HeleDag).ToList()
        ' Assumes every item without HeleDag has Van and Tot set, since .Value on an empty
        ' nullable throws.
        Dim minStart = If(itemsMetUur.Count <> 0, CInt(Math.Floor(itemsMetUur.Min(Function(i) i.Van.Value.TotalHours))), 7)
        Dim maxEind = If(itemsMetUur.Count <> 0, CInt(Math.Ceiling(itemsMetUur.Max(Function(i) i.Tot.Value.TotalHours))), 19)
        ' The range never shrinks below 7–19; an item from 6:30 to 20:15 gives Floor 6 and Ceiling
        ' 21, so 15 hours are shown.
        startUur = Math.Min(7, minStart)
        eindUur = Math.Max(19, maxEind)
        Dim aantalUren = eindUur - startUur

        ' Dynamische meegroei: schaal UurBreedte proportioneel aan rasterBreedte
        Dim rasterBreedte = _raster.Bounds.Width
        Dim mogelijkeBreedte = rasterBreedte - NaamBreedte - HeleDagBreedte - 20
        ' Spreads the free width evenly over the hours with a floor of 56 px; 840 px over 12 hours
        ' gives 70. Before layout the width is still 0, so the difference is negative and 84 is
        ' used.
        UurBreedte = If(mogelijkeBreedte > 0, Math.Max(56, mogelijkeBreedte / (aantalUren)), 84)

        Dim breedte = aantalUren * UurBreedte
        Dim planbord As New StackPanel()

        ' kop met uuronderverdeling
        Dim kop As New Grid() With {.ColumnDefinitions = New ColumnDefinitions(String.Format(CultureInfo.InvariantCulture, "{0},{1},{2}", NaamBreedte, HeleDagBreedte, breedte))}
        kop.Children.Add(KopCel("", 0))
        kop.Children.Add(KopCel("Hele dag", 1))
        Dim graduatie As New Canvas() With {.Width = breedte, .Height = 34.0, .Background = Thema.Borstel("#F7F8FA")}

        For uur = 0 To aantalUren - 1
            Dim uurlabel As New TextBlock() With {.Text = $"{startUur + uur:00}:00", .FontSize = 11.5, .FontWeight = FontWeight.SemiBold, .Foreground = Thema.Borstel("#5B6570")}
            Canvas.SetLeft(uurlabel, uur * UurBreedte + 6)
            Canvas.SetTop(uurlabel, 9)
            graduatie.Children.Add(uurlabel)
            Dim scheiding As New Rectangle() With {.Width = 1, .Height = 34.0, .Fill = Thema.Borstel("#E3E7EC")}
            Canvas.SetLeft(scheiding, uur * UurBreedte)
            graduatie.Children.Add(scheiding)
        Next
        Dim tijdkant As New Border() With {.Child = graduatie, .BorderBrush = Thema.Borstel("#E3E7EC"), .BorderThickness = New Thickness(0, 0, 0, 1)}
        Grid.SetColumn(tijdkant, 2)
        kop.Children.Add(tijdkant)
        planbord.Children.Add(kop)

        ' tijdstip voor de "nu"-indicator (alleen bij vandaag)
        Dim nu = Date.Now

        ' één rij per doel
        Dim dagContext As New DayContext(Nothing) With {.Datum = dag, .View = Me}
        For Each mw In Medewerkers()
            Dim medewerker = mw.Item1
            Dim naam = mw.Item2
            Dim acties = _bord.Op(medewerker, dag)
            ' onderverdeel in meerdere horizontale lijntjes om overlap te voorkomen
            Dim zonderHeleDag = acties.Where(Function(i) Not i.HeleDag).ToList()
            Dim heleDag = acties.Where(Function(i) i.HeleDag).ToList()
            Dim itemKolom = zonderHeleDag.OrderBy(Function(i) i.Van.Value).ToList()
            Dim eindBijKolom As New List(Of TimeSpan)
            Dim kolomVanItem As New Dictionary(Of PlanbordItem, Integer)
            ' Greedy lane packing: items are visited by start time and each takes the first lane
            ' whose last end is at or before its start, else a new lane. For 8–10, 9–11 and 10–12
            ' the lanes are 0, 1 and 0, because 10 <= 10.
            For Each item As PlanbordItem In itemKolom
                Dim kolom = eindBijKolom.FindIndex(Function(e) e <= item.Van.Value)
                If kolom < 0 Then
                    eindBijKolom.Add(item.Tot.Value)
                    kolom = eindBijKolom.Count - 1
                Else
                    eindBijKolom(kolom) = item.Tot.Value
                End If
                kolomVanItem(item) = kolom
            Next
            ' Even a row without timed items keeps one lane; two lanes give 2 * 50 + 12 = 112.
            Dim rijHoogte = Math.Max(1, eindBijKolom.Count) * BaanHoogte + 12

            Dim doelRij As New Grid() With {.ColumnDefinitions = New ColumnDefinitions(String.Format(CultureInfo.InvariantCulture, "{0},{1},{2}", NaamBreedte, HeleDagBreedte, breedte))}
            Dim naamKop As Control = NaamCel(naam)
            doelRij.Children.Add(naamKop)
            Dim poolInfo As New StackPanel() With {.Spacing = 4}
            Dim afwezig As String = Nothing
            ' Absence is looked up per (employee, day); when found it adds a badge, tints both the
            ' pool and the timeline, and suppresses the buffer band.
            If _bord.Afwezig.TryGetValue((medewerker, dag), afwezig) Then
                poolInfo.Children.Add(Kaart.Badge(AfwezigTekst(afwezig)))
            End If
            For Each hd In heleDag
                poolInfo.Children.Add(Kaartje(hd, False))
            Next
            Dim poolCel As New Border() With {.Child = poolInfo, .Padding = New Thickness(6), .MinHeight = rijHoogte,
                .BorderBrush = Thema.Borstel("#E3E7EC"), .BorderThickness = New Thickness(0, 0, 1, 1),
                .Background = Thema.Borstel(If(afwezig IsNot Nothing, "#FFFBF2", "#FFFFFF"))}
            ' The row context ties the employee, the pool cell, the first shown hour and the
            ' shared day context together; its Tijdlijn is filled in further down, once the canvas
            ' exists.
            Dim rijContext As New EmployeeRowContext(Nothing) With {.MedewerkerId = medewerker, .Vak = poolCel, .BeginUur = startUur, .Dag = dagContext}
            MaakDoel(poolCel, AddressOf rijContext.ComputeDragEnter)
            AddHandler poolCel.Tapped, AddressOf rijContext.OnBorderTapped
            Grid.SetColumn(poolCel, 1)
            doelRij.Children.Add(poolCel)

            ' tijdlijn met uurlijnen 
            Dim baan As New Canvas() With {.Width = breedte, .Height = rijHoogte, .Background = Thema.Borstel(If(afwezig IsNot Nothing, "#FFFBF2", "#FFFFFF"))}
            For g = 0 To aantalUren
                Dim uurlijn As New Rectangle() With {.Width = 1, .Height = rijHoogte, .Fill = Thema.Borstel(If(g Mod 1 = 0, "#EEF1F4", "#F5F7F9"))}
                Canvas.SetLeft(uurlijn, g * UurBreedte)
                baan.Children.Add(uurlijn)
            Next

            Dim buffer = _bord.DagtaakVan(medewerker, dag)

            ' buffer
            If buffer > 0 AndAlso afwezig Is Nothing Then
                ' The band starts at 8:00 and spans the buffer plus half an hour, capped at the
                ' hours left until eindUur; buffer 8 with eindUur 19 gives 8.5 hours.
                Dim dagtaakBand As New Rectangle() With {.Width = Math.Min(buffer + 0.5, eindUur - 8) * UurBreedte, .Height = rijHoogte, .Fill = Thema.Borstel("#F6FAFD")}
                Canvas.SetLeft(dagtaakBand, (8 - startUur) * UurBreedte)
                ' Inserted at index 0 so it is drawn behind the hour lines and the cards.
                baan.Children.Insert(0, dagtaakBand)
            End If

            ' nu-indicator enkel vandaag, in de rijen
            If dag = Date.Today AndAlso nu.Hour >= startUur AndAlso nu.Hour < eindUur Then
                Dim nuLijn As New Rectangle() With {.Width = 2, .Height = rijHoogte, .Fill = Thema.Borstel("#C53030")}
                Canvas.SetLeft(nuLijn, (nu.TimeOfDay.TotalHours - startUur) * UurBreedte)
                baan.Children.Add(nuLijn)
            End If

            ' kaartjes
            For Each item As PlanbordItem In itemKolom
                Dim kaartje = Me.Kaartje(item, True)
                ' Cards are at least 36 px wide; a 2-hour item at 70 px per hour gets 136, and
                ' together with the +2 offset this leaves a small gap between neighbouring cards.
                kaartje.Width = Math.Max(36, item.Uren * UurBreedte - 4)
                kaartje.Height = 44
                Canvas.SetLeft(kaartje, (item.Van.Value.TotalHours - startUur) * UurBreedte + 2)
                ' Each lane is offset by BaanHoogte; the 44 px card height leaves 6 px between
                ' lanes.
                Canvas.SetTop(kaartje, 6 + kolomVanItem(item) * BaanHoogte)
                baan.Children.Add(kaartje)
            Next
            Dim baanKader As New Border() With {.Child = baan, .BorderBrush = Thema.Borstel("#E3E7EC"), .BorderThickness = New Thickness(0, 0, 0, 1)}
            rijContext.Tijdlijn = baan
            ' The timeline is made a drop target through its border and uses ComputeDragOver,
            ' while the pool cell uses ComputeDragEnter.
            MaakDoel(baanKader, AddressOf rijContext.ComputeDragOver)
            ToolTip.SetTip(baan, "Klik op een leeg uur: nieuwe werkbon of project vanaf dat uur")
            AddHandler baan.Tapped, AddressOf rijContext.OnCanvasTapped
            Grid.SetColumn(baanKader, 2)
            doelRij.Children.Add(baanKader)

            planbord.Children.Add(doelRij)
        Next

        Dim resultaat As Control
        ' Only the header row was added, meaning Medewerkers returned nobody, so an empty-state
        ' card replaces the board.
        If planbord.Children.Count = 1 Then
            resultaat = Kaart.Leeg("Geen techniekers gevonden.", "werknemer")
        Else
            resultaat = New ScrollViewer With {.Content = planbord, .HorizontalScrollBarVisibility = ScrollBarVisibility.Auto}
        End If
        Return resultaat
    End Function

    Private Shared Function KopCel(tekst As String, kolom As Integer) As Control
        Dim cel As New Border() With {.Padding = New Thickness(10, 8), .Background = Thema.Borstel("#F7F8FA"),
            .BorderBrush = Thema.Borstel("#E3E7EC"), .BorderThickness = New Thickness(0, 0, 1, 1),
            .Child = New TextBlock() With {.Text = tekst, .FontSize = 11.5, .FontWeight = FontWeight.SemiBold, .Foreground = Thema.Borstel("#5B6570")}}
        Grid.SetColumn(cel, kolom)
        Return cel
    End Function

    ''' <summary>Mag dit item gesleept worden?</summary>
    Private Function MagSlepen(i As PlanbordItem) As Boolean
        Dim toelaten As Boolean
        ' Work orders need work-order rights and must not be invoiced; TaltenixMobile items are
        ' never draggable; Beurt items depend on the service check; every other kind follows the
        ' project right.
        If i.Soort = "Werkbon" Then
            toelaten = _magWerkbon AndAlso i.Toestand <> "Gefactureerd"
        ElseIf i.Soort = "TaltenixMobile" Then
            toelaten = False ' enkel voor weergave
        ElseIf i.Soort = "Beurt" Then
            toelaten = _diensten.Mag(71, Toegang.WijzigenGegevens)
        Else
            toelaten = _magProject
        End If
        Return toelaten
    End Function

    ''' <summary>De soort van een kaartje in woorden (Werkbon, Project, Onderhoudsbeurt, Afspraak).</summary>
    Private Shared Function SoortTekst(soort As String) As String
        ' Only Beurt and TaltenixMobile are renamed; every other kind is passed through Vt
        ' unchanged.
        Select Case soort
            Case "Beurt" : Return Vt("Onderhoudsbeurt")
            Case "TaltenixMobile" : Return Vt("Afspraak")
            Case Else : Return Vt(soort)
        End Select
    End Function

    ''' <summary>De afwezigheidscode (V, Z, F, A zoals in het maandoverzicht) in woorden.</summary>
    Private Shared Function AfwezigTekst(code As String) As String
        ' Any code other than V, Z or F, including an empty one, falls back to "afwezig".
        Return If(code = "V", "verlof", If(code = "Z", "ziek", If(code = "F", "feestdag", "afwezig")))
    End Function

    ''' <summary>Mag de gebruiker afspraken in de planning van TaltenixMobile bekijken of wijzigen?</summary>
    Private Function MagAfspraak(nodig As Toegang) As Boolean
        ' Checks the requested access level against the Prestaties menu entry.
        Return _diensten.Mag(TaltenixMenu.Prestaties, nodig)
    End Function

#End Region

End Class
