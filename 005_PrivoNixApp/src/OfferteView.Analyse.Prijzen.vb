' Builds the price-check section of the analysis window, plus two shared helpers that group quote
' lines. The section has three states, driven by fields set elsewhere: a fetch still running
' (_prijsBezig), no plan yet, or a finished plan (_prijsplan). A finished plan is compared with
' the rows now in _scherm._rijen. Differing posts are listed by the size of their effect on the
' sale and can be applied in one step through _scherm.PasPrijsplanToe. PerTitel sums the counting
' posts per title, and PostSleutels gives every post a key; both depend on the order of the lines
' they get.
Imports Avalonia.Controls
Imports Avalonia.Input
Imports Avalonia.Layout
Imports Avalonia.Media

Partial Public Class OfferteView
    Inherits UserControl

    Partial Private Class Analyse
        Inherits Window

        ' === Per offertepost de kostprijzen naast de bibliotheek van nu ===
        ' De posten blijven die van de offerte; nagekeken worden hun kostprijzen tegen de
        ' bibliotheek-prijs van nu. Wat anders is, in één stap bijwerken — de opslag en
        ' de extra kost blijven. Ophalen draait op de achtergrond; bijwerken is gewoon een
        ' wijziging op het werkblad (Ctrl+Z maakt hem weer los).

        ' Per offertepost het postplan van nu = de bibliotheek van nu.

        Private Function PrijzenVak() As Control
            Dim vak As New StackPanel With {.Spacing = 8}
            ' While a fetch runs, the panel holds only the progress text and a stop button, and
            ' returns early. The stop button works only if _prijsStop has been set.
            If _prijsBezig Then
                _prijsVoortgang = Kaart.CreateTextBlock("Kostprijzen ophalen uit de bibliotheek…", "Muted")
                vak.Children.Add(_prijsVoortgang)
                Dim stopKnop As New Button With {.Content = "Stoppen"}
                stopKnop.Classes.Add("Secondary")
                ' The null check keeps the click harmless when no cancellation source exists.
                AddHandler stopKnop.Click, Sub() If _prijsStop IsNot Nothing Then _prijsStop.Cancel()
                vak.Children.Add(stopKnop)
                Return vak
            End If

            If _prijsMelding <> "" Then vak.Children.Add(Kaart.CreateTextBlock(_prijsMelding, "Muted"))
            If _prijsFout <> Vt("") Then vak.Children.Add(Kaart.CreateTextBlock("Nakijken lukte niet: " & _prijsFout, "Muted"))

            ' One button object serves both states: the no-plan branch returns before it is added
            ' to the button row, so it is never placed twice. Its caption and style switch once a
            ' plan exists.
            Dim nakijkknop As New Button With {.Content = If(_prijsplan Is Nothing, Vt("Nakijken", "actie"), "Opnieuw nakijken")}
            nakijkknop.Classes.Add(If(_prijsplan Is Nothing, "Primary", "Secondary"))
            ToolTip.SetTip(nakijkknop, "Haalt per post de kostprijs van nu uit de bibliotheek (materiaal, arbeid, materieel, onderaanneming, elementen) en legt ze naast die in de offerte. Verandert niets.")
            AddHandler nakijkknop.Click, Sub() Nakijken()

            If _prijsplan Is Nothing Then
                Dim uitlegVooraf As TextBlock = Kaart.CreateTextBlock("Staan er nog oude kostprijzen in de offerte? Laat ze nakijken tegen de bibliotheek van nu: wat duurder werd, kost je marge. Daarna kan je ze in één keer bijwerken (de opslag en de extra kost blijven).", "Muted")
                uitlegVooraf.TextWrapping = TextWrapping.Wrap
                vak.Children.Add(uitlegVooraf)
                vak.Children.Add(nakijkknop)
                Return vak
            End If
            ' Plan entries whose row is no longer on the worksheet are dropped. A difference must
            ' be at least half a cent and, unless the quote cost is zero, at least 0.5 % of it.
            ' Example: a quote cost of 10.00 against a library cost of 10.04 differs by 0.4 % and
            ' is hidden, while 10.06 is shown as +0.6 %. The list is sorted by absolute effect, so
            ' large losses and large gains both come first.
            Dim gekeken = _prijsplan.Where(Function(p) _scherm._rijen.Contains(p.Rij)).
                Select(Function(p)
                           ' KostOfferte is the quote's cost per unit and KostBibliotheek today's (the plan), so Effect, the
                           ' change of the post's total with its title factor, is positive when the
                           ' post got more expensive.
                           Return (Lijn:=p.Rij, Plan:=p, KostOfferte:=p.Rij.KostEenheid, KostBibliotheek:=New OfferteRij(p.Lijn).KostEenheid,
                                   Effect:=(p.Lijn.Totaal - p.Rij.Lijn.Totaal) * p.Rij.Titelfactor)
                       End Function).
                Where(Function(n) Math.Abs(n.KostBibliotheek - n.KostOfferte) >= 0.005 AndAlso
                                  (n.KostOfferte = 0 OrElse Math.Abs(n.KostBibliotheek - n.KostOfferte) / Math.Abs(n.KostOfferte) >= 0.005)).
                OrderByDescending(Function(n) Math.Abs(n.Effect)).ToList()

            ' Van de nagekeken posten staan er intussen af of nieuw toe: daarvan klopt de lijst niet meer.
            If _prijsplan.Any(Function(p) Not _scherm._rijen.Contains(p.Rij)) Then
                vak.Children.Add(Kaart.CreateTextBlock("De offerte veranderde sinds het nakijken (bv. ongedaan gemaakt of opnieuw geladen): kijk opnieuw na voor een volledige lijst.", "Muted"))
            End If

            If gekeken.Count = 0 Then
                vak.Children.Add(Kaart.CreateTextBlock(VtF($"Alle kostprijzen zijn die van de bibliotheek (nagekeken om {_prijsTijd:HH:mm})."), "Muted"))
            Else
                ' The sum is signed, so dearer and cheaper posts offset each other. Example:
                ' effects of +220 and −50 give "+" and 170 euro.
                Dim verschilEuro As Double = gekeken.Sum(Function(x) x.Effect)
                ' Posts that are not dearer are counted as cheaper. Equal costs were already
                ' filtered out.
                Dim duurder = gekeken.Where(Function(x) x.KostBibliotheek > x.KostOfferte).Count()
                Dim uitleg As New TextBlock With {
                    .Text = VtF($"{gekeken.Count} {If(gekeken.Count = 1, Vt("post heeft"), Vt("posten hebben"))} een andere kostprijs dan de bibliotheek nu ({duurder} duurder, {gekeken.Count - duurder} goedkoper). ") +
                            VtF($"Bijwerken verandert de verkoop met {If(verschilEuro >= 0, "+", "−")}{Fmt.Euro(Math.Abs(verschilEuro))} (opslag blijft). Nagekeken om {_prijsTijd:HH:mm}."),
                    .TextWrapping = TextWrapping.Wrap,
                    .FontWeight = FontWeight.SemiBold
                }
                vak.Children.Add(uitleg)

                ' Tabel de gekeken posten: kost per eenheid van de offerte naast die van nu, met het verschil.
                Dim tabel As New Grid With {.ColumnDefinitions = New ColumnDefinitions("80,*,120,120,80,120")}
                ' Each tuple holds the header text, the column index and a flag passed as Cel's
                ' third argument. The value rows below pass the same flag for the same columns.
                For Each kop In {("Pos.", 0, False), ("Omschrijving", 1, False), ("Kost/eenh. offerte", 2, True), ("Bibliotheek nu", 3, True), ("Verschil", 4, True), ("Effect verkoop", 5, True)}
                    tabel.Children.Add(Cel(kop.Item1, kop.Item2, kop.Item3, False, True))
                Next
                vak.Children.Add(tabel)
                ' At most 25 rows are drawn, which are the ones with the largest effect because of
                ' the sort order. The rest are only counted below.
                For Each x In gekeken.Take(25)
                    Dim r As New Grid With {.ColumnDefinitions = New ColumnDefinitions("80,*,120,120,80,120"), .MinHeight = 26, .Background = Brushes.Transparent, .Cursor = New Cursor(StandardCursorType.Hand)}
                    r.Children.Add(Cel(x.Lijn.Positie, 0, False, False, True))
                    r.Children.Add(Cel($"{x.Lijn.Code}  {x.Lijn.Omschrijving}", 1, False, False, False))
                    r.Children.Add(Cel(Fmt.Prijs(x.KostOfferte), 2, True, False, False))
                    r.Children.Add(Cel(Fmt.Prijs(x.KostBibliotheek), 3, True, True, False))
                    ' A zero quote cost has no ratio, so it is shown as +100 %.
                    Dim pct = If(x.KostOfferte <> 0, (x.KostBibliotheek - x.KostOfferte) / x.KostOfferte * 100, 100)
                    Dim verschilCel = Cel($"{If(pct >= 0, "+", "−")}{Math.Abs(pct).ToString("0.0", Globalization.CultureInfo.CurrentCulture)} %", 4, True, False, False)
                    ' Red marks a post that became dearer, and green one that became cheaper.
                    verschilCel.Foreground = Thema.Borstel(If(x.KostBibliotheek > x.KostOfferte, "#C53030", "#2F7D32"))
                    r.Children.Add(verschilCel)
                    r.Children.Add(Cel($"{If(x.Effect >= 0, "+", "−")}{Fmt.Euro(Math.Abs(x.Effect))}", 5, True, False, False))
                    ToolTip.SetTip(r, "Klik: deze post kiezen in de offerte en het werkblad.")
                    ' The row is copied to a local variable so that each handler keeps its own
                    ' row.
                    Dim lijn = x.Lijn
                    AddHandler r.PointerPressed, Sub(s, e) _scherm.GaNaarLijn(lijn)
                    vak.Children.Add(r)
                Next
                If gekeken.Count > 25 Then vak.Children.Add(Kaart.CreateTextBlock(VtF($"… en nog {gekeken.Count - 25}"), "Muted"))
            End If

            ' The names of posts missing from the library are shown up to 20. An ellipsis marks
            ' the rest.
            If _prijsNietGevonden.Count > 0 Then
                Dim nietGevonden = Kaart.CreateTextBlock(VtF($"Niet meer in de bibliotheek ({_prijsNietGevonden.Count}): {String.Join(", ", _prijsNietGevonden.Take(20))}{If(_prijsNietGevonden.Count > 20, "…", "")}"), "Muted")
                nietGevonden.TextWrapping = TextWrapping.Wrap
                vak.Children.Add(nietGevonden)
            End If

            Dim knoppen As New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 8}
            If gekeken.Count > 0 Then
                Dim bijwerken As New Button With {.Content = VtF($"Alle {gekeken.Count} bijwerken")}
                ' The button is disabled while _scherm.KanStappen is false.
                bijwerken.IsEnabled = _scherm.KanStappen
                bijwerken.Classes.Add("Primary")
                ToolTip.SetTip(bijwerken, "De kostprijzen van de bibliotheek op deze posten zetten, in één stap (Ctrl+Z maakt het ongedaan). De opslag en de extra kost blijven. Daarna nog bewaren.")
                ' The handler captures the gekeken list as it was filtered when the panel was
                ' built. Only the plans behind the listed differences are applied, not the whole
                ' _prijsplan.
                AddHandler bijwerken.Click, Sub() _scherm.PasPrijsplanToe(gekeken.Select(Function(x) x.Plan))
                knoppen.Children.Add(bijwerken)
            End If
            knoppen.Children.Add(nakijkknop)
            vak.Children.Add(knoppen)
            Return vak
        End Function

        ''' <summary>Per titel: de som der posten die meetellen.</summary>
        Private Shared Function PerTitel(lijnen As List(Of PrivoNix.Offertes.OfferteLijn)) As List(Of (Sleutel As String, Naam As String, Cijfers As Cijfers))
            ' Werkt per paar (lijn, titelfactor), met de titelfactoren van de offerte.
            Dim titelfactoren = PrivoNix.Offertes.Offerteberekening.Titelfactoren(lijnen)
            Dim resultaat As New List(Of (Sleutel As String, Naam As String, Cijfers As Cijfers))
            ' Posts that come before any title collect under an empty key named "(zonder titel)".
            Dim huidig As (Sleutel As String, Naam As String, Cijfers As Cijfers) = ("", "(zonder titel)", New Cijfers())
            ' actief makes sure the untitled group is added only when a counting post came before
            ' the first title. A title with no counting posts is still added, because the title
            ' itself sets actief.
            Dim actief As Boolean = False
            ' Sleutel: titelnaam + volgnummer — ontdubbelt ook gedupliceerde titels.
            Dim voorkomens As New Dictionary(Of String, Integer)
            For i = 0 To lijnen.Count - 1
                Dim o = lijnen(i)
                If o.IsTitel Then
                    ' Reaching a title closes the group built so far.
                    If actief Then resultaat.Add(huidig)
                    Dim titelSleutel = o.Omschrijving.Trim().ToLowerInvariant()
                    Dim v As Integer = 0
                    voorkomens.TryGetValue(titelSleutel, v)
                    voorkomens(titelSleutel) = v + 1
                    ' The occurrence count makes duplicate titles distinct. Two titles "Ruwbouw"
                    ' give the keys "ruwbouw|0" and "ruwbouw|1", while the name keeps its original
                    ' case.
                    huidig = ($"{titelSleutel}|{v}", o.Omschrijving.Trim(), New Cijfers())
                    actief = True
                ElseIf o.IsPost AndAlso o.TeltMee Then
                    ' titelfactoren was built from this same list, so titelfactoren(i) belongs to lijnen(i). That is why
                    ' this loop walks by index.
                    huidig.Cijfers.Tel(VanPost(o, titelfactoren(i)))
                    actief = True
                End If
            Next
            ' The last group is added here, because no further title triggers its close.
            If actief Then resultaat.Add(huidig)
            Return resultaat
        End Function

        ''' <summary>Elke post een unieke sleutel: titelnaam + code + eigen omschrijving + –als allemaal gelijk– een volgnummer.</summary>
        Private Shared Function PostSleutels(lijnen As List(Of PrivoNix.Offertes.OfferteLijn)) As Dictionary(Of String, (Lijn As PrivoNix.Offertes.OfferteLijn, Titel As String))
            ' The key reuses the last title seen, without an occurrence number. Posts under
            ' duplicate titles therefore share a base key and are told apart only by the counter.
            Dim resultaat As New Dictionary(Of String, (Lijn As PrivoNix.Offertes.OfferteLijn, Titel As String))
            Dim titel As String = ""
            Dim aantalPerSleutel As New Dictionary(Of String, Integer)
            For Each o In lijnen
                If o.IsTitel Then
                    titel = o.Omschrijving.Trim()
                ElseIf o.IsPost Then
                    ' Title, code and description are trimmed and lowercased, so differences in
                    ' case or surrounding spaces give the same key. Non-counting posts are
                    ' included too, unlike in PerTitel.
                    Dim sleutel = $"{titel.ToLowerInvariant()}|{o.Code.Trim().ToLowerInvariant()}|{o.Omschrijving.Trim().ToLowerInvariant()}"
                    Dim n As Integer = 0
                    aantalPerSleutel.TryGetValue(sleutel, n)
                    aantalPerSleutel(sleutel) = n + 1
                    ' The counter follows list order. Two identical posts get "|0" and "|1", and
                    ' moving lines around can swap which post gets which key.
                    resultaat(sleutel & "|" & n) = (o, titel)
                End If
            Next
            Return resultaat
        End Function

    End Class

End Class
