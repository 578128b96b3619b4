' Builds the detail panel beside the offer grid for the selected row and replaces the panel's
' content each time it runs. ToonDetail reads the selected OfferteRij and shows a hint when there
' is none. Otherwise it stacks the description box, title or post information, the price
' components, an element's resources, the variant box, the page-break check and, for posts, the
' remark box. Componenten switches to ComponentenZonderKost when GeenKost hides costs. Edits are
' committed only when a box loses focus, through small context objects or rij.ZetComponent, so the
' controls built here are replaced after each commit.
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Controls.Primitives
Imports Avalonia.Interactivity
Imports Avalonia.Media
Imports Avalonia.Layout
Imports Avalonia.Input
Imports PrivoNix.Offertes

Partial Public Class OfferteView
    Inherits UserControl

    ' Het berekeningsoverzicht van de gekozen lijn, editeerbaar waar het kan.
    Private Sub ToonDetail()
        ' TryCast gives Nothing both when nothing is selected and when the item is not an
        ' OfferteRij, and both cases take the hint branch below.
        Dim rij As OfferteRij = TryCast(_grid.SelectedItem, OfferteRij)

        Dim stapel As New StackPanel With {.Spacing = 8}
        If rij Is Nothing Then
            stapel.Children.Add(Kaart.CreateTextBlock("Berekening", "SectionTitle"))
            ' GeenKost picks the hint: with costs hidden it lists only what the user can still
            ' edit.
            Dim uitleg = Kaart.CreateTextBlock(If(GeenKost,
                VertaalFuncties.Vt("Kies een lijn om ze te bewerken: aantal, norm, eenheidsprijs en (bij een element) de middelen. ") _
                    & "Kostprijzen en marges zijn voor jou verborgen (instelling van je gebruiker in TALTENIX).",
                "Kies een lijn om te zien hoe de prijs is opgebouwd: kostprijzen, factoren, uren en (bij een element) de middelen."), "Muted")
            uitleg.TextWrapping = TextWrapping.Wrap
            stapel.Children.Add(uitleg)
            ' The whole content is replaced, so no control from a previously selected line stays
            ' visible.
            _detail.Content = stapel
            Return
        End If

        Dim lijn = rij.Lijn
        ' Soort en code van de lijn, daaronder de omschrijving (bewerkbaar).
        stapel.Children.Add(Kaart.CreateTextBlock($"{rij.Soort}{If(lijn.Code <> "", " · " & lijn.Code, "")}", "SectionTitle"))
        ' The box is kept in the field _omsVak, overwritten on every build; for a row that may not
        ' be edited it is shown disabled.
        _omsVak = New TextBox With {.Text = lijn.Omschrijving, .AcceptsReturn = True,
            .TextWrapping = TextWrapping.Wrap, .MinHeight = 56, .IsEnabled = rij.MagBewerken}
        ' In Avalonia a MaxLength of 0 means no limit, so with the option off the description can
        ' be any length.
        _omsVak.MaxLength = If(OfferteOpties.Lees("DescrMax255"), 255, 0)
        ' One DetailContext is shared by the description handler and the open button, giving them
        ' the line, row and owning view.
        Dim detail As New DetailContext With {.OmschrijvingVak = _omsVak, .Lijn = lijn, .Rij = rij, .Owner = Me}
        ' The description is written back once on leaving the box, not on each keystroke.
        AddHandler _omsVak.LostFocus, AddressOf detail.OnOmschrijvingChanged
        stapel.Children.Add(_omsVak)
        If rij.MagBewerken Then
            Dim uitleg = Kaart.CreateTextBlock("De tekst komt in de lijn zodra je het vak verlaat; Bewaren bovenaan bewaart de offerte.", "Muted")
            uitleg.TextWrapping = TextWrapping.Wrap : uitleg.FontSize = 12
            stapel.Children.Add(uitleg)
        End If

        ' Titles get a summary, posts get the editing controls; a line that is neither gets only
        ' the heading, description and page-break check.
        If lijn.IsTitel Then
            ' De som van de posten eronder; de hoeveelheid ervan telt als factor
            Dim titelTekst = VertaalFuncties.VtF($"Som van de posten eronder: {Fmt.Euro(lijn.Totaal)}. De titelhoeveelheid ({lijn.Aantal:0.###}) vermenigvuldigt ze in het offertetotaal (0 telt als 1).")
            Dim uitleg = Kaart.CreateTextBlock(titelTekst, "Muted")
            uitleg.TextWrapping = TextWrapping.Wrap
            stapel.Children.Add(uitleg)
        ElseIf lijn.IsPost Then
            ' Shown only when the title quantity changes the weight: a factor of 2 reads "Telt 2 ×
            ' mee", and a factor of exactly 1 shows nothing.
            If rij.Titelfactor <> 1 Then
                stapel.Children.Add(Kaart.CreateTextBlock(VertaalFuncties.VtF($"Telt {rij.Titelfactor:0.###} × mee (hoeveelheid van de titel)."), "Muted"))
            End If
            If lijn.Vergrendeld Then
                stapel.Children.Add(Kaart.CreateTextBlock("Prijs vergrendeld in TALTENIX: de eenheidsprijs blijft staan.", "Muted"))
            End If
            Dim openen As New Button With {
                .Content = If(lijn.IsElement, "Openen en middelen bewerken…", "Openen en bewerken…"),
                .HorizontalAlignment = HorizontalAlignment.Stretch}
            ' The Primary style marks an editable row; read-only rows still get the button but in
            ' the Secondary style.
            openen.Classes.Add(If(rij.MagBewerken, "Primary", "Secondary"))
            ToolTip.SetTip(openen, VertaalFuncties.Vt("Of dubbelklik op de lijn.") & If(lijn.IsElement,
                VertaalFuncties.Vt(" De middelen van een element wijzig je enkel in deze offerte."), ""))
            AddHandler openen.Click, AddressOf detail.OnOpenPost
            stapel.Children.Add(openen)
            ' The extra block from OnderbouwVak only appears when the row is editable and its
            ' price is not locked.
            If rij.MagBewerken AndAlso Not lijn.Vergrendeld Then stapel.Children.Add(OnderbouwVak(rij))
            stapel.Children.Add(Componenten(rij))
            ' Only elements have resources, so only they get the resources block.
            If lijn.IsElement Then stapel.Children.Add(Middelen(lijn))
            ' Variant: telt niet mee in het totaal van deze offerte
            Dim variantVak As CheckBox
            variantVak = New CheckBox With {.Content = "Variant (telt niet mee in het totaal)",
                .IsChecked = lijn.IsVariant, .IsEnabled = rij.MagBewerken}
            ' The variant handler reaches the line through the shared DetailContext.
            Dim varianten As New PostContext With {.Checkbox = variantVak, .Parent = detail}
            AddHandler variantVak.IsCheckedChanged, AddressOf varianten.OnVariantChanged
            stapel.Children.Add(variantVak)
        End If
        ' Every selected line gets the page-break check, whatever its kind.
        stapel.Children.Add(PaginaEindeVink(rij))
        If lijn.IsPost Then stapel.Children.Add(OpmerkingVak(rij))
        _detail.Content = stapel
    End Sub

    ' Zonder kost: enkel wat de gebruiker mag zien — de verkoop uit de kost over
    ' de factoren, de aanpasbare norm, en de uitleg.
    Private Function ComponentenZonderKost(rij As OfferteRij) As Control
        ' Costs and factors stay hidden here; each component shows only its selling price per
        ' unit.
        Dim l = rij.Lijn
        Dim stapel As New StackPanel With {.Spacing = 6}
        stapel.Children.Add(Kaart.CreateTextBlock("Verkoop per eenheid", "Muted"))
        For Each t In {("Materiaal", l.KostMateriaal, l.FactorMateriaal),
                       ("Arbeid", l.KostArbeid, l.FactorArbeid),
                       ("Materieel", l.KostMaterieel, l.FactorMaterieel),
                       ("Onderaann.", l.KostOnderaanneming, l.FactorOnderaanneming)}
            ' Selling price is cost × (1 + factor / 100); a cost of 10 with factor 25 shows 12.50.
            stapel.Children.Add(Kaart.Regel(t.Item1, (t.Item2 * (1 + t.Item3 / 100)).ToString("0.00"), Nothing))
        Next
        ' The norm is editable under the same rule as the cost table in Componenten: an editable
        ' row that is neither an element nor locked.
        If rij.MagBewerken AndAlso Not l.IsElement AndAlso Not l.Vergrendeld Then
            Dim rijN As New Grid With {.ColumnDefinitions = New ColumnDefinitions("*,90")}
            Dim nLabel = Kaart.CreateTextBlock("Norm (u)")
            nLabel.VerticalAlignment = VerticalAlignment.Center
            rijN.Children.Add(nLabel)
            Dim normVak = New TextBox With {.Text = l.Norm.ToString("0.####"), .TextAlignment = TextAlignment.Right,
                .Padding = New Thickness(4, 2)}
            ' NormContext carries the box and the line and row to write to when focus leaves it.
            Dim norm As New NormContext With {.Invoer = normVak, .Context = New CostContext With {.Lijn = l, .Rij = rij}}
            AddHandler normVak.LostFocus, AddressOf norm.OnNormInput
            ' Enter moves focus to the grid, which makes the norm box lose focus and commit
            ' through the same LostFocus path.
            AddHandler normVak.KeyDown, Sub(o, e)
                If e.Key = Key.Enter Then _grid.Focus()
            End Sub
            Grid.SetColumn(normVak, 1)
            rijN.Children.Add(normVak)
            stapel.Children.Add(rijN)
        Else
            stapel.Children.Add(Kaart.Regel("Norm (u)", l.Norm.ToString("0.####"), Nothing))
        End If

        stapel.Children.Add(New Border With {.Height = 1, .Background = Thema.Borstel("#E3E7EB")})
        stapel.Children.Add(Kaart.Regel("Eenheidsprijs", Fmt.Prijs(l.Eenheidsprijs), Nothing))
        stapel.Children.Add(Kaart.Regel(VertaalFuncties.Vt("Totaal (× ") & l.Aantal.ToString("0.###") & ")", Fmt.Prijs(l.Totaal), Nothing))
        ' Hours are quantity × norm, so 4 units at a norm of 1.5 give 6.
        stapel.Children.Add(Kaart.Regel("Uren", (l.Aantal * l.Norm).ToString("0.##"), Nothing))
        Dim uitleg = Kaart.CreateTextBlock("Kostprijzen en marges zijn voor jou verborgen (instelling van je gebruiker in TALTENIX).", "Muted")
        uitleg.TextWrapping = TextWrapping.Wrap
        stapel.Children.Add(uitleg)
        Return stapel
    End Function

    ' De componenten van de prijs per eenheid, aanpasbaar voor een niet-element.
    Private Function Componenten(rij As OfferteRij) As Control
        ' With costs hidden the whole cost table is skipped in favour of the reduced view.
        If GeenKost Then Return ComponentenZonderKost(rij)
        Dim r As OfferteLijn = rij.Lijn
        ' aanpasbaar decides for every cell below whether maakCel builds an editable box or plain
        ' text.
        Dim aanpasbaar = rij.MagBewerken AndAlso Not r.IsElement AndAlso Not r.Vergrendeld
        Dim stapel As New StackPanel With {.Spacing = 6}

        ' Kolomkoppen
        Dim tabel As New Grid With {.ColumnDefinitions = New ColumnDefinitions("*,72,52,68")}
        ' Row counter shared with kostRegel: row 0 holds the headers, so the first component lands
        ' on row 1.
        Dim i = 0
        Dim kop = Sub(tekst As String, c As Integer)
                      Dim kopTekst = Kaart.CreateTextBlock(tekst, "Muted")
                      Grid.SetColumn(kopTekst, c)
                      tabel.Children.Add(kopTekst)
                  End Sub
        tabel.RowDefinitions.Add(New RowDefinition(GridLength.Auto))
        kop("per eenheid", 0) : kop("kost", 1) : kop("factor %", 2) : kop("verkoop", 3)

        ' maakCel takes the value, its format, the setter to apply to the line, and the column;
        ' the caller sets the grid row.
        Dim maakCel As Func(Of Double, String, Action(Of OfferteLijn, Double), Integer, Control) =
            Function(x, f, s, c) As Control
                Dim v As Control
                If aanpasbaar Then
                    Dim vak As New TextBox With {.Text = x.ToString(f), .TextAlignment = TextAlignment.Right,
                        .Padding = New Thickness(4, 2)}
                    AddHandler vak.LostFocus, Sub(o, e)
                        Dim waarde As Double
                        ' Empty input or input that does not parse as a number is silently
                        ' ignored and nothing is redrawn; "2.5" reads as 2.5, as "2,5" does. On
                        ' success the setter writes to the line through the row, which recalculates
                        ' it and rebuilds the whole panel, so this text box is replaced.
                        If If(vak.Text, "").Trim <> "" AndAlso OfferteRij.LeesGetal(vak.Text, waarde) Then rij.ZetComponent(Sub(l) s(l, waarde))
                    End Sub
                    v = vak
                Else
                    v = Kaart.CreateTextBlock(x.ToString(f))
                End If
                Grid.SetColumn(v, c) : Return v
            End Function
        ' Each call appends one component row: name, cost cell, factor cell and the computed
        ' selling price.
        Dim kostRegel = Sub(t As String, k As Double, f As Double, zk As Action(Of OfferteLijn, Double), zf As Action(Of OfferteLijn, Double))
                     i += 1
                     tabel.RowDefinitions.Add(New RowDefinition(GridLength.Auto))
                     Dim naam = Kaart.CreateTextBlock(t)
                     Grid.SetRow(naam, i) : tabel.Children.Add(naam)
                     Dim kostCel = maakCel(k, "0.00##", zk, 1)
                     Grid.SetRow(kostCel, i) : tabel.Children.Add(kostCel)
                     Dim factorCel = maakCel(f, "0.##", zf, 2)
                     Grid.SetRow(factorCel, i) : tabel.Children.Add(factorCel)
                     ' The selling price is computed once from the values at build time; it only
                     ' changes when a commit rebuilds the panel.
                     Dim verkoop = Kaart.CreateTextBlock((k * (1 + f / 100)).ToString("0.00"))
                     Grid.SetColumn(verkoop, 3) : Grid.SetRow(verkoop, i) : tabel.Children.Add(verkoop)
                 End Sub
        kostRegel("Materiaal", r.KostMateriaal, r.FactorMateriaal, Sub(x, d) x.KostMateriaal = d, Sub(x, d) x.FactorMateriaal = d)
        ' Labour is entered as a cost per unit but stored as an hourly cost: 60 with a norm of 1.5
        ' sets Uurkost to 40.
        kostRegel("Arbeid", r.KostArbeid, r.FactorArbeid,
            Sub(x, d)
                ' With a norm of 0 the division is skipped and the entered labour cost is dropped
                ' without a message.
                If x.Norm <> 0 Then
                    x.Uurkost = d / x.Norm
                End If
            End Sub,
            Sub(x, d) x.FactorArbeid = d)
        kostRegel("Materieel", r.KostMaterieel, r.FactorMaterieel, Sub(x, d) x.KostMaterieel = d, Sub(x, d) x.FactorMaterieel = d)
        kostRegel("Onderaann.", r.KostOnderaanneming, r.FactorOnderaanneming, Sub(x, d) x.KostOnderaanneming = d, Sub(x, d) x.FactorOnderaanneming = d)

        stapel.Children.Add(tabel)

        ' Norm, uurkost en extra kost
        Dim normRij As New Grid With {.ColumnDefinitions = New ColumnDefinitions("*,72,*,68")}
        Dim lNorm = Kaart.CreateTextBlock("Norm (u)") : lNorm.VerticalAlignment = VerticalAlignment.Center
        normRij.Children.Add(lNorm)
        ' Norm and hourly cost are edited separately here; together they determine the labour cost
        ' shown in the table above.
        Dim norm As Control = maakCel(r.Norm, "0.####", Sub(x, d) x.Norm = d, 1)
        Grid.SetColumn(norm, 1) : normRij.Children.Add(norm)
        Dim lUurkost = Kaart.CreateTextBlock("  Uurkost") : lUurkost.VerticalAlignment = VerticalAlignment.Center
        Grid.SetColumn(lUurkost, 2) : normRij.Children.Add(lUurkost)
        Dim uurkost As Control = maakCel(r.Uurkost, "0.00##", Sub(x, d) x.Uurkost = d, 3)
        Grid.SetColumn(uurkost, 3) : normRij.Children.Add(uurkost)
        stapel.Children.Add(normRij)

        ' Extra cost sits on its own row; the tooltip says a manually changed unit price lands
        ' here as the difference.
        Dim extraRij As New Grid With {.ColumnDefinitions = New ColumnDefinitions("*,68")}
        Dim lExtra = Kaart.CreateTextBlock("Extra kost (diversen)") : lExtra.VerticalAlignment = VerticalAlignment.Center
        extraRij.Children.Add(lExtra)
        Dim extraKost As Control = maakCel(r.ExtraKost, "0.00##", Sub(x, d) x.ExtraKost = d, 1)
        Grid.SetColumn(extraKost, 1) : extraRij.Children.Add(extraKost)
        ToolTip.SetTip(lExtra, "Wijzig je de eenheidsprijs met de hand, dan komt het verschil hier (zoals in TALTENIX).")
        stapel.Children.Add(extraRij)

        stapel.Children.Add(New Border With {.Height = 1, .Background = Thema.Borstel("#E3E7EB")})
        stapel.Children.Add(Kaart.Regel("Eenheidsprijs", Fmt.Prijs(r.Eenheidsprijs), Nothing))
        ' The cost per unit comes from the row, so it is shown even though the line itself has no
        ' such field here.
        stapel.Children.Add(Kaart.Regel("Kost per eenheid",
            Fmt.Prijs(rij.KostEenheid), Nothing))
        stapel.Children.Add(Kaart.Regel(VertaalFuncties.Vt("Totaal (× ") & r.Aantal.ToString("0.###") & ")", Fmt.Prijs(r.Totaal), Nothing))
        ' Hours again as quantity × norm, matching the reduced view.
        stapel.Children.Add(Kaart.Regel("Uren", (r.Aantal * r.Norm).ToString("0.##"), Nothing))

        ' For an element the cells are read-only because aanpasbaar excludes elements; this text
        ' points to the resources instead.
        If r.IsElement Then
            Dim uitleg = Kaart.CreateTextBlock("Element: kostprijzen, norm, uurkost en factoren komen uit de middelen hieronder (zoals TALTENIX ze herrekent). Pas het aantal of de eenheidsprijs aan in de tabel.", "Muted")
            uitleg.TextWrapping = TextWrapping.Wrap
            stapel.Children.Add(uitleg)
        End If

        Return stapel
    End Function
End Class
