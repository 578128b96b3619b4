' Builds the parts of a project fiche: a cumulative cost-versus-invoiced chart, an invoicing
' status card, cost breakdowns, a result table, a searchable list wrapper, a button bar and
' navigation to linked documents. The chart, source card and result table read the shared _fiche
' field. The invoicing card reads the ProjectKort passed in and asks _diensten which modules are
' available. Zoeklijst ties a TextBox to a DataGrid so that each text change filters the rows
' again and refreshes the summary line. OpenDocument hands a factory for the matching document
' view to _diensten, together with this view.
Imports Avalonia.Controls
Imports Avalonia.Interactivity
Partial Public Class ProjectFicheView
    Inherits UserControl

    ''' <summary>Lineair verloop: gefactureerd tegenover uitgegeven kost, met horizontale lijnen voor verwachte omzet en eindkost.</summary>
    Private Function Verloop(p As Erp.Projecten.ProjectKort) As Control
        ' Returning early here matters because Min and Max below need at least one month to work
        ' on.
        If _fiche.Maanden.Count = 0 Then
            Return Kaart.CreateTextBlock("Nog niets geboekt of gefactureerd.", "Muted")
        End If
        Dim vanaf = _fiche.Maanden.Min(Function(m) m.Maand)
        Dim tot = _fiche.Maanden.Max(Function(m) m.Maand)
        Dim maanden As New List(Of String)()
        Dim kostReeks As New List(Of Double)()
        Dim gefReeks As New List(Of Double)()
        Dim kostTotaal = 0.0 : Dim gefTotaal = 0.0
        ' Walks every calendar month from first to last, so a month with no bookings still gets a
        ' point that repeats the running total. Example: January costs 100 and March costs 50, so
        ' the cost series is 100, 100, 150.
        Dim maand = vanaf
        While maand <= tot
            Dim r = _fiche.Maanden.FirstOrDefault(Function(x) x.Maand = maand)
            ' A gap month has no row, so r is Nothing and both totals grow by zero.
            kostTotaal += If(r?.Kost, 0.0) : gefTotaal += If(r?.Gefactureerd, 0.0)
            maanden.Add(Fmt.MaandKort(maand))
            kostReeks.Add(kostTotaal)
            gefReeks.Add(gefTotaal)
            maand = maand.AddMonths(1)
        End While
        ' Horizontal reference lines are added only for a positive target, so a zero sale or end
        ' cost draws no line at zero.
        Dim lijnen As New List(Of (String, String, Double))()
        If p.Verkoop > 0 Then lijnen.Add(("Verwachte omzet", "#0A72C2", p.Verkoop))
        If p.VerwachteEindkost > 0 Then lijnen.Add(("Verwachte eindkost", "#1F2933", p.VerwachteEindkost))
        Return Lijngrafiek.Maak(maanden, New (String, String, IList(Of Double))() {("Kost (cumulatief)", "#E3A21A", kostReeks),
                                          ("Gefactureerd (cumulatief)", "#81C019", gefReeks)},
                                lijnen, AddressOf Fmt.EuroKort, 210)
    End Function

    ''' <summary>De facturatiestatus, duidelijk uitgelegd, met de achterliggende cijfers.</summary>
    Private Function Facturatiekaart(p As Erp.Projecten.ProjectKort) As Control
        Dim paneel As New StackPanel() With {.Spacing = 4}
        ' An empty status means there is nothing to judge. An internal cost centre takes
        ' precedence over a closed project, and otherwise the text says there is no revenue yet.
        If p.Facturatie = "" Then
            paneel.Children.Add(Kaart.CreateTextBlock(If(p.Intern, "Interne kostenplaats: geen facturatie.",
                If(Not p.Actief, "Het project is afgesloten.", "Nog geen omzet om tegen te factureren.")), "Muted"))
        Else
            Dim uitleg = FacturatieUitleg(p)
            Dim badge = Kaart.Badge(p.Facturatie)
            badge.HorizontalAlignment = Avalonia.Layout.HorizontalAlignment.Left
            paneel.Children.Add(badge)
            Dim txt = Kaart.CreateTextBlock(uitleg, "Muted") : txt.TextWrapping = Avalonia.Media.TextWrapping.Wrap
            txt.Margin = New Avalonia.Thickness(0, 4, 0, 8) : paneel.Children.Add(txt)
            paneel.Children.Add(Kaart.Regel("Voortgang", $"{Fmt.Pct(p.Voortgang, 0)} ({Vt(If(p.VoortgangBron = "Projectleider", "volgens de projectleider", "kost tegenover eindkost"))})", Nothing))
            ' Voortgang is a percentage, so it is divided by 100 first. Example: 40 % of a 10,000
            ' sale gives 4,000 earned.
            paneel.Children.Add(Kaart.Regel("Verdiend (voortgang × omzet)", Fmt.Euro(p.Voortgang / 100.0 * p.Verkoop), Nothing))
            ' The invoiced amount is derived rather than read. Example: a 10,000 sale with 7,000
            ' still to invoice gives 3,000.
            paneel.Children.Add(Kaart.Regel("Gefactureerd", Fmt.Euro(p.Verkoop - p.NogTeFactureren), Nothing))
            paneel.Children.Add(Kaart.Regel("Achterstand", Fmt.Euro(p.Achterstand), "Positief: er is meer werk gedaan dan gefactureerd. Negatief: er is vooruit gefactureerd."))
        End If
        ' The claims row appears when the module is available, or when the project already has
        ' claims even without the module.
        If _diensten.HeeftModule(Erp.Aanmelding.TaltenixModule.Vorderingen) OrElse p.Staten > 0 Then
            paneel.Children.Add(Kaart.Regel("Vorderingsstaten",
                (If(p.Staten = 0, Vt("geen"), VtF($"{p.Staten}, laatste {Fmt.Datum(p.LaatsteStaat)}")) &
                (If(p.StatenOpen > 0, VtF($" · {p.StatenOpen} niet gefactureerd ({Fmt.Euro(p.BedragStatenOpen)})"), ""))), Nothing))
        End If
        paneel.Children.Add(Kaart.Regel("Laatste factuur", Fmt.Datum(p.LaatsteFactuur), Nothing))
        paneel.Children.Add(Kaart.Regel("Laatste uur of kost", Fmt.Datum(p.LaatsteActiviteit), Nothing))
        ' The work-in-progress row is left out entirely when GeenKost is set.
        If Not GeenKost Then paneel.Children.Add(Kaart.Regel("Onderhanden werk", Fmt.Euro(p.OnderhandenWerk), "Werkelijke kost min gefactureerd, zolang niet alles gefactureerd is."))
        Return paneel
    End Function

    ''' <summary>
    ''' Maps the status text to an explanation, so the Case strings must match the status exactly.
    ''' Any other value falls to the generic sentence. The day counts in these texts are only
    ''' wording, and this method does not check them.
    ''' </summary>
    Private Shared Function FacturatieUitleg(p As Erp.Projecten.ProjectKort) As String
        Select Case p.Facturatie
            Case "Staat niet gefactureerd"
                Return VtF($"Een vorderingsstaat van meer dan 14 dagen oud ({Fmt.Datum(p.OudsteOpenStaat)}, {Fmt.Euro(p.BedragStatenOpen)} open) is nog niet gefactureerd.")
            Case "Eindfactuur ontbreekt"
                Return VtF($"Al meer dan 90 dagen geen uren of kosten, het werk staat op {Fmt.Pct(p.Voortgang, 0)}, maar er is nog {Fmt.Euro(p.NogTeFactureren)} te factureren.")
            Case "Facturatie loopt achter"
                Return VtF($"Volgens de voortgang is er {Fmt.Euro(p.Achterstand)} meer werk gedaan dan gefactureerd.")
            Case "Geen recente factuur"
                Return "De laatste 45 dagen werd er gewerkt, maar de laatste factuur of staat is ouder dan 60 dagen."
            Case Else
                Return "De facturatie volgt het werk."
        End Select
    End Function

    ''' <summary>Kostpartijen per bron en per soort werk.</summary>
    Private Function Bronkaart() As Control
        Dim paneel As New StackPanel() With {.Spacing = 12}
        ' Groups the cost rows by source, sums the cost of each group and sorts from largest to
        ' smallest. The third item is an empty string for every bar.
        Dim perBron = _fiche.PerBron.GroupBy(Function(b) b.Bron) _
            .Select(Function(g) (g.Key, g.Sum(Function(b) b.Kost), "")).OrderByDescending(Function(b) b.Item2).ToList()
        paneel.Children.Add(Balkenlijst.Maak(perBron, "#E3A21A", AddressOf Fmt.EuroKort, Nothing))
        ' Kinds whose absolute cost is 0.5 or less are dropped. The ring is drawn only when more
        ' than one kind remains, because a single slice would say nothing.
        Dim perSoort = _fiche.PerValidatie.Where(Function(v) Math.Abs(v.Item2) > 0.5).ToList()
        If perSoort.Count > 1 Then
            Dim kleuren = {"#0A72C2", "#81C019", "#E3A21A", "#6B46C1", "#D64545", "#B8C0CA", "#2F855A"}
            paneel.Children.Add(Kaart.CreateTextBlock("Per soort werk", "FieldLabel"))
            ' Colours are picked by position and wrap around the seven entries. Example: the
            ' eighth kind (k = 7) gets the first colour again.
            paneel.Children.Add(Ringgrafiek.Maak(perSoort.Select(Function(v, k) (v.Item1, kleuren(k Mod kleuren.Length), v.Item2)).ToList(), AddressOf Fmt.EuroKort, "kost", Nothing, 120))
        End If
        Return paneel
    End Function

    ''' <summary>Het resultaat als tabel.</summary>
    Private Function Resultaattabel() As Control
        Dim koppen = {"", "Offerte", "Bijkomend", "Projectkost", "Winst", "Winst %"}
        Dim g As New Grid With {.ColumnDefinitions = New ColumnDefinitions("*,Auto,Auto,Auto,Auto,Auto")}
        ' Looping from 0 to Count creates Count + 1 rows: row 0 for the headers and one row for
        ' each result line.
        For i = 0 To _fiche.Resultaat.Count : g.RowDefinitions.Add(New RowDefinition(GridLength.Auto)) : Next
        For k = 0 To koppen.Length - 1
            ' The fourth argument is true for every column except the first, the same as in the
            ' data rows below.
            g.Children.Add(Cel(koppen(k), k, 0, k > 0, False, "#5F6773"))
        Next
        Dim rij = 1
        For Each r In _fiche.Resultaat
            ' Only the line named exactly "Totaal" gets the flag, and it applies to all six of its
            ' cells.
            Dim vet = (r.Soort = "Totaal")
            g.Children.Add(Cel(r.Soort, 0, rij, False, vet, "#1F2933"))
            g.Children.Add(Cel(Fmt.Euro(r.Offerte), 1, rij, True, vet, "#1F2933"))
            g.Children.Add(Cel(Fmt.Euro(r.Bijkomend), 2, rij, True, vet, "#1F2933"))
            g.Children.Add(Cel(Fmt.Euro(r.Kost), 3, rij, True, vet, "#1F2933"))
            ' A negative profit or profit percentage is coloured differently from the rest of the
            ' row.
            g.Children.Add(Cel(Fmt.Euro(r.Winst), 4, rij, True, vet, If(r.Winst < 0, "#C53030", "#1F2933")))
            g.Children.Add(Cel(Fmt.Pct(r.WinstPct, 1), 5, rij, True, vet, If(r.WinstPct < 0, "#C53030", "#1F2933")))
            rij += 1
        Next
        Return g
    End Function

    Private Shared Function Zoeklijst(Of T)(rijen As List(Of T), tekst As Func(Of T, String),
                                           samenvatting As Func(Of List(Of T), String), lijst As DataGrid) As Control
        Dim zoek As New TextBox With {.Watermark = "Zoek…", .MinHeight = 34}
        zoek.Margin = New Avalonia.Thickness(0, 0, 0, 8)
        Dim samenvatter = Kaart.CreateTextBlock("", "Muted")
        samenvatter.Margin = New Avalonia.Thickness(0, 0, 0, 6)
        Dim vullen As NoArgAction =
            Sub()
                ' Text can be Nothing before anything is typed. Lower-casing both sides makes the
                ' Contains match ignore case.
                Dim term = If(zoek.Text, "").ToLower()
                Dim getoond As List(Of T)
                If term = "" Then
                    ' Even without a filter a new list is created, so ItemsSource always receives
                    ' a fresh list of the shown rows.
                    getoond = rijen.ToList()
                Else
                    getoond = rijen.Where(Function(w) tekst(w).ToLower().Contains(term)).ToList()
                End If
                lijst.ItemsSource = getoond
                Dim samen = samenvatting(getoond)
                ' An empty summary hides the line, so it takes up no space above the grid.
                samenvatter.Text = samen : samenvatter.IsVisible = samen <> ""
            End Sub
        AddHandler zoek.TextChanged, Sub() vullen()
        ' Fills the grid once at the start, because TextChanged only fires after the first edit.
        vullen()
        ' Search box, summary and grid stack vertically, and only the grid takes the remaining
        ' height.
        Dim g As New Grid() With {.RowDefinitions = New RowDefinitions("Auto,Auto,*")}
        g.Children.Add(zoek)
        Grid.SetRow(samenvatter, 1) : g.Children.Add(samenvatter)
        Grid.SetRow(lijst, 2) : g.Children.Add(lijst)
        Return g
    End Function

    Private ReadOnly Property MagIngeven As Boolean
        Get
            ' Access is granted when either of the two rights checks passes.
            Return _diensten.Mag(60, Erp.Aanmelding.Toegang.Ingeven) OrElse
                   _diensten.Mag(38, Erp.Aanmelding.Toegang.Lezen)
        End Get
    End Property

    ''' <summary>Balk bovenaan een lijst: melding en knoppen.</summary>
    Private Shared Function Balk(melding As TextBlock, ParamArray knoppen As Button()) As Control
        Dim paneel As New StackPanel() With {.Orientation = Avalonia.Layout.Orientation.Horizontal,
                                             .Spacing = 8, .Margin = New Avalonia.Thickness(0, 0, 0, 8)}
        ' Buttons come first in the order they were given. The message follows them, and its
        ' alignment and margin are changed on the TextBlock passed in.
        For Each knop In knoppen : paneel.Children.Add(knop) : Next
        melding.VerticalAlignment = Avalonia.Layout.VerticalAlignment.Center
        melding.Margin = New Avalonia.Thickness(8, 0, 0, 0)
        paneel.Children.Add(melding)
        Return paneel
    End Function

    ''' <summary>Een document opent in het venster dat erbij hoort: een factuur, een bestelbon, …</summary>
    Private Sub OpenDocument(d As Erp.Projecten.ProjectDocument)
        ' With no document selected, the method does nothing.
        If d Is Nothing Then Return
        Dim ga As Func(Of Control) = Nothing
        ' A Soort not listed here leaves ga as Nothing, so nothing opens.
        Select Case d.Soort
            Case "Factuur" : ga = Function() VerkoopdocumentView.Factuur(_diensten, d.Nummer)
            Case "Creditnota" : ga = Function() VerkoopdocumentView.Factuur(_diensten, d.Nummer, Documenten.FactuurSoort.Creditnota)
            Case "Leveringsbon" : ga = Function() VerkoopdocumentView.Leveringsbon(_diensten, d.Nummer)
            Case "Werkbon" : ga = Function() VerkoopdocumentView.Werkbon(_diensten, d.Nummer)
            Case "Verkoopofferte" : ga = Function() VerkoopdocumentView.Offerte(_diensten, d.Nummer)
            ' Both offer kinds open the same view, with the third argument set to False.
            Case "Offerte", "Offerte meerwerk" : ga = Function() New OfferteView(_diensten, d.Nummer, False)
            Case "Bestelbon" : ga = Function() New BestelbonView(_diensten, d.Nummer)
            Case "Orderbevestiging" : ga = Function() VerkoopdocumentView.Orderbevestiging(_diensten, d.Nummer)
            Case "Werkvoorbereiding" : ga = Function() VerkoopdocumentView.Werkvoorbereiding(_diensten, d.Nummer)
        End Select
        ' A factory is passed instead of a ready control, and Me goes along as the view to come
        ' back to.
        If ga IsNot Nothing Then _diensten.GaMetTerug(ga, Me)
    End Sub

End Class
