Imports System.Globalization
Imports PrivoNix.Documenten
Imports Avalonia.Controls
Imports Avalonia.Interactivity
Imports Avalonia.Layout
Imports Avalonia.Media

Partial Public Class WerkbonBron
    Inherits DocumentBron

    ' De werknemer van de aanmelder (zijn voorkeur in het ERP).
    Private Function IsStandaardTechnieker(w As Werknemer) As Boolean
        Return w.Id = _voorkeuren.WerknemerId
    End Function

    ' De eerste technieker op de werkbon.
    Private Function IsEersteGekozen(w As Werknemer) As Boolean
        Return _gekozen.Count > 0 AndAlso w.Id = _gekozen(0)
    End Function

    ' Het contract van de laatste urenlijn.
    Private Function IsLaatsteContract(c As Contract) As Boolean
        Return c.Id = _laatsteContract
    End Function

    ''' <summary>
    ''' Een dialoog om één urenregel te maken of te wijzigen.
    ''' </summary>
    Private Async Function UrenAsync(vanaf As Control, doc As Verkoopdocument, bestaand As DocumentLijn) As Task(Of DocumentLijn)
        Dim toelichting As New TextBox With {.AcceptsReturn = True, .TextWrapping = TextWrapping.Wrap, .MinHeight = 64, .Watermark = "Wat werd er gedaan? (bv. defecte automaat vervangen, kring 3 nagemeten)"}
        Dim opFactuur As New CheckBox With {.Content = "Deze omschrijving ook op de factuur zetten"}
        Dim technieker As New ComboBox With {.ItemsSource = _lijsten.Werknemers, .HorizontalAlignment = HorizontalAlignment.Stretch}
        technieker.SelectedItem = If(_lijsten.Werknemers.FirstOrDefault(AddressOf IsStandaardTechnieker),
            _lijsten.Werknemers.FirstOrDefault(AddressOf IsEersteGekozen))
        Dim dag As New CalendarDatePicker With {.SelectedDate = doc.Datum, .SelectedDateFormat = CalendarDatePickerFormat.Short, .HorizontalAlignment = HorizontalAlignment.Stretch}
        Dim urenVak As New TextBox With {.Text = "1", .HorizontalContentAlignment = HorizontalAlignment.Right}
        Dim arbeidKeuze As New ComboBox With {.ItemsSource = _lijsten.Arbeid, .HorizontalAlignment = HorizontalAlignment.Stretch}
        Dim soortKeuze As New ComboBox With {.ItemsSource = _lijsten.Uursoorten, .HorizontalAlignment = HorizontalAlignment.Stretch}
        Dim contractLijst As New List(Of Object) From {"(geen contract)"}
        contractLijst.AddRange(_lijsten.Contracten)
        Dim contractKeuze As New ComboBox With {.ItemsSource = contractLijst, .HorizontalAlignment = HorizontalAlignment.Stretch}
        contractKeuze.SelectedItem = If(_lijsten.Contracten.FirstOrDefault(AddressOf IsLaatsteContract), contractLijst(0))
        Dim contractOf As ResultFunc(Of Contract) = Function() TryCast(contractKeuze.SelectedItem, Contract)
        soortKeuze.SelectedItem = If(_lijsten.Uursoorten.FirstOrDefault(Function(u As Uursoort) u.Id = 1), _lijsten.Uursoorten.FirstOrDefault())
        Dim melding As TextBlock = Kaart.CreateTextBlock("", {"Muted"})
        Dim vervoerKeuze As New ComboBox With {.ItemsSource = WerkbonRegels.Vervoersoorten.Select(Function(v As (Integer, String)) v.Item2).ToList(), .HorizontalAlignment = HorizontalAlignment.Stretch}
        Dim kmVak As New TextBox With {.Text = Getal(LeesGetal(_km.Text)), .HorizontalContentAlignment = HorizontalAlignment.Right}
        Dim forfaitVak As New TextBox With {.Text = Getal(LeesGetal(_forfait.Text)), .HorizontalContentAlignment = HorizontalAlignment.Right}
        Dim kmFactureren As New CheckBox With {.Content = "Verplaatsing factureren", .IsChecked = _kmFactureren.IsChecked}
        ' van–tot is optioneel; de duur vormt dan het aantal uren
        Dim tijden As List(Of TextBox) = Enumerable.Range(0, 4).Select(Function(j As Integer) New TextBox With {.Width = 64, .Watermark = "uu:mm", .HorizontalContentAlignment = HorizontalAlignment.Center}).ToList()
        Dim leesUur As Func(Of String, TimeSpan?) =
            Function(tekst As String) As TimeSpan?
                Dim tijd As Date
                If Date.TryParseExact(If(tekst, "").Trim().Replace("."c, ":"c), {"H:mm", "H"}, CultureInfo.InvariantCulture, DateTimeStyles.None, tijd) Then Return tijd.TimeOfDay
                Return Nothing
            End Function
        Dim tijdenOf As ResultFunc(Of (TimeSpan?, TimeSpan?, TimeSpan?, TimeSpan?)) =
            Function() (leesUur(tijden(0).Text), leesUur(tijden(1).Text), leesUur(tijden(2).Text), leesUur(tijden(3).Text))
        For Each vak As TextBox In tijden
            AddHandler vak.TextChanged, Sub(s As Object, ev As TextChangedEventArgs)
                                            Dim t As (TimeSpan?, TimeSpan?, TimeSpan?, TimeSpan?) = tijdenOf.Invoke()
                                            Dim duur As Double = 0
                                            If t.Item1.HasValue AndAlso t.Item2.HasValue Then duur += (t.Item2.Value - t.Item1.Value).TotalHours
                                            If t.Item3.HasValue AndAlso t.Item4.HasValue Then duur += (t.Item4.Value - t.Item3.Value).TotalHours
                                            If duur > 0 Then urenVak.Text = Getal(duur)
                                        End Sub
            AddHandler vak.LostFocus, Sub(s As Object, ev As RoutedEventArgs)
                                          Dim tijd As TimeSpan? = leesUur(vak.Text)
                                          If tijd.HasValue Then vak.Text = UurTekst(tijd)
                                      End Sub
        Next
        Dim urenStapel As New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 6}
        urenStapel.Children.Add(tijden(0))
        urenStapel.Children.Add(New TextBlock With {.Text = "–", .VerticalAlignment = VerticalAlignment.Center})
        urenStapel.Children.Add(tijden(1))
        urenStapel.Children.Add(New TextBlock With {.Text = "  en  ", .VerticalAlignment = VerticalAlignment.Center})
        urenStapel.Children.Add(tijden(2))
        urenStapel.Children.Add(New TextBlock With {.Text = "–", .VerticalAlignment = VerticalAlignment.Center})
        urenStapel.Children.Add(tijden(3))
        Dim vervoerOf As ResultFunc(Of Integer) =
            Function() If(vervoerKeuze.SelectedIndex >= 0, WerkbonRegels.Vervoersoorten(vervoerKeuze.SelectedIndex).Item1, 0)
        Dim werknemerOf As ResultFunc(Of Werknemer) = Function() TryCast(technieker.SelectedItem, Werknemer)
        Dim toonPrijs As NoArgAction =
            Sub()
                melding.Text = String.Format("Uurprijs {0:0.00} €", WerkbonRegels.Uurprijs(werknemerOf.Invoke(), TryCast(arbeidKeuze.SelectedItem, Arbeid), TryCast(soortKeuze.SelectedItem, Uursoort), contractOf.Invoke()))
            End Sub
        AddHandler technieker.SelectionChanged, Sub(s As Object, ev As SelectionChangedEventArgs)
                                                    Dim gekozen As Werknemer = werknemerOf.Invoke()
                                                    If gekozen IsNot Nothing Then
                                                        arbeidKeuze.SelectedItem = If(_lijsten.Arbeid.FirstOrDefault(Function(a As Arbeid) a.Id = gekozen.ArbeidId), arbeidKeuze.SelectedItem)
                                                        vervoerKeuze.SelectedIndex = Math.Max(0, Array.FindIndex(WerkbonRegels.Vervoersoorten, Function(v As (Integer, String)) v.Item1 = gekozen.StandaardVervoer))
                                                    End If
                                                    toonPrijs.Invoke()
                                                End Sub
        AddHandler arbeidKeuze.SelectionChanged, Sub(s As Object, ev As SelectionChangedEventArgs) toonPrijs.Invoke()
        AddHandler soortKeuze.SelectionChanged, Sub(s As Object, ev As SelectionChangedEventArgs) toonPrijs.Invoke()
        AddHandler contractKeuze.SelectionChanged, Sub(s As Object, ev As SelectionChangedEventArgs) toonPrijs.Invoke()
        AddHandler vervoerKeuze.SelectionChanged, Sub(s As Object, ev As SelectionChangedEventArgs) toonPrijs.Invoke()
        AddHandler kmFactureren.IsCheckedChanged, Sub(s As Object, ev As RoutedEventArgs) toonPrijs.Invoke()
        For Each vak As TextBox In {urenVak, kmVak, forfaitVak}
            AddHandler vak.TextChanged, Sub(s As Object, ev As TextChangedEventArgs) toonPrijs.Invoke()
        Next
        vervoerKeuze.SelectedIndex = Array.FindIndex(WerkbonRegels.Vervoersoorten, Function(v As (Integer, String)) v.Item1 = 4)
        If technieker.SelectedItem Is Nothing Then
            arbeidKeuze.SelectedItem = _lijsten.Arbeid.FirstOrDefault()
        End If
        If werknemerOf.Invoke() IsNot Nothing Then
            arbeidKeuze.SelectedItem = If(_lijsten.Arbeid.FirstOrDefault(Function(a As Arbeid) a.Id = werknemerOf.Invoke().ArbeidId), _lijsten.Arbeid.FirstOrDefault())
            vervoerKeuze.SelectedIndex = Math.Max(0, Array.FindIndex(WerkbonRegels.Vervoersoorten, Function(v As (Integer, String)) v.Item1 = werknemerOf.Invoke().StandaardVervoer))
        End If

        ' wijzigen: de waarden van de bestaande regel tonen
        If bestaand IsNot Nothing Then
            technieker.SelectedItem = _lijsten.Werknemers.FirstOrDefault(Function(w As Werknemer) w.Id = bestaand.WerknemerId)
            dag.SelectedDate = If(bestaand.Datum, doc.Datum)
            urenVak.Text = bestaand.Aantal.ToString("0.##", CultureInfo.CurrentCulture)
            arbeidKeuze.SelectedItem = If(_lijsten.Arbeid.FirstOrDefault(Function(a As Arbeid) a.Id = bestaand.ArtikelId), arbeidKeuze.SelectedItem)
            soortKeuze.SelectedItem = If(_lijsten.Uursoorten.FirstOrDefault(Function(u As Uursoort) u.Id = bestaand.Uursoort), soortKeuze.SelectedItem)
            contractKeuze.SelectedItem = If(_lijsten.Contracten.FirstOrDefault(Function(c As Contract) c.Id = bestaand.ContractId), contractLijst(0))
            vervoerKeuze.SelectedIndex = Math.Max(0, Array.FindIndex(WerkbonRegels.Vervoersoorten, Function(v As (Integer, String)) v.Item1 = bestaand.Vervoer))
            kmVak.Text = Getal(bestaand.Km)
            forfaitVak.Text = Getal(bestaand.Forfait)
            kmFactureren.IsChecked = bestaand.KmFactureren
            tijden(0).Text = UurTekst(bestaand.Van1)
            tijden(1).Text = UurTekst(bestaand.Tot1)
            tijden(2).Text = UurTekst(bestaand.Van2)
            tijden(3).Text = UurTekst(bestaand.Tot2)
            urenVak.Text = bestaand.Aantal.ToString("0.##", CultureInfo.CurrentCulture)
            toelichting.Text = bestaand.Toelichting
            opFactuur.IsChecked = bestaand.ToelichtingOpFactuur
        End If

        Dim startprijs As Double = WerkbonRegels.Uurprijs(werknemerOf.Invoke(), TryCast(arbeidKeuze.SelectedItem, Arbeid), TryCast(soortKeuze.SelectedItem, Uursoort), contractOf.Invoke())
        toonPrijs.Invoke()

        Dim cel As StackPanel
        Dim kopRaster As New Grid With {.ColumnDefinitions = New ColumnDefinitions("2*,12,*,12,90")}
        kopRaster.Children.Add(Blok("Werknemer", technieker))
        cel = Blok("Dag", dag)
        Grid.SetColumn(cel, 2)
        kopRaster.Children.Add(cel)
        cel = Blok("Uren", urenVak)
        Grid.SetColumn(cel, 4)
        kopRaster.Children.Add(cel)
        Dim metContract As Boolean = _lijsten.Contracten.Count > 0
        Dim soortRaster As New Grid With {.ColumnDefinitions = New ColumnDefinitions(If(metContract, "*,12,*,12,*", "*,12,*"))}
        soortRaster.Children.Add(Blok("Arbeid", arbeidKeuze))
        cel = Blok("Soort uren", soortKeuze)
        Grid.SetColumn(cel, 2)
        soortRaster.Children.Add(cel)
        If metContract Then
            cel = Blok("Contract", contractKeuze)
            Grid.SetColumn(cel, 4)
            soortRaster.Children.Add(cel)
        End If
        Dim vervoerRaster As New Grid With {.ColumnDefinitions = New ColumnDefinitions("2*,12,90,12,90")}
        vervoerRaster.Children.Add(Blok("Vervoer", vervoerKeuze))
        cel = Blok("Km", kmVak)
        Grid.SetColumn(cel, 2)
        vervoerRaster.Children.Add(cel)
        cel = Blok("Forfait €", forfaitVak)
        Grid.SetColumn(cel, 4)
        vervoerRaster.Children.Add(cel)
        Dim fout As TextBlock = Kaart.CreateTextBlock("", {"Muted"})
        fout.Foreground = Thema.Borstel("#B42318")
        Dim paneel As New StackPanel With {.Spacing = 10, .Width = 560}
        paneel.Children.Add(kopRaster)
        paneel.Children.Add(Blok("Van – tot (optioneel; de uren worden dan berekend)", urenStapel))
        paneel.Children.Add(soortRaster)
        paneel.Children.Add(vervoerRaster)
        paneel.Children.Add(kmFactureren)
        paneel.Children.Add(Blok("Omschrijving", toelichting))
        paneel.Children.Add(opFactuur)
        paneel.Children.Add(melding)
        paneel.Children.Add(fout)

        Dim aantal As Double
        Do
            Dim keuze As Integer = Await Dialoog.ToonAsync(vanaf, If(bestaand Is Nothing, "Uren toevoegen", "Uren wijzigen"), paneel, 640, {"Annuleren", If(bestaand Is Nothing, "Toevoegen", "Wijzigen")})
            If keuze <> 1 Then
                Return Nothing
            End If
            Dim wie As Werknemer = werknemerOf.Invoke()
            If wie Is Nothing Then
                fout.Text = "Kies wie de uren presteerde."
            ElseIf Not LijnRij.LeesGetal(urenVak.Text, aantal) OrElse aantal <= 0 OrElse aantal > 24 Then
                fout.Text = "Geef het aantal uren (bv. 1,5)."
            Else
                Dim arb As Arbeid = TryCast(arbeidKeuze.SelectedItem, Arbeid)
                Dim gekozenSoort As Uursoort = TryCast(soortKeuze.SelectedItem, Uursoort)
                Dim soortVervoer As Integer = vervoerOf.Invoke()
                Dim afstand As Double = If(soortVervoer = 4, 0, LeesGetal(kmVak.Text))
                ' de laatst gekozen techniekers bovenaan houden
                VoegTechniekerToe(wie.Id)
                _laatsteContract = If(contractOf.Invoke()?.Id, 0)
                Dim prijs As Double = WerkbonRegels.Uurprijs(wie, arb, gekozenSoort, contractOf.Invoke())
                Dim lijn As DocumentLijn = If(bestaand, New DocumentLijn())
                Dim prijsOngewijzigd As Boolean = bestaand IsNot Nothing AndAlso Math.Abs(prijs - startprijs) < 0.00001
                Dim zelfdeArtikel As Boolean = bestaand IsNot Nothing AndAlso bestaand.ArtikelId = If(arb?.Id, 0) AndAlso bestaand.Uursoort = If(gekozenSoort?.Id, 0)
                Dim omschrijving As String = If(zelfdeArtikel, bestaand.Omschrijving,
                    If(arb?.OmschrijvingIn(doc.Taal), "Uren") & If(gekozenSoort IsNot Nothing AndAlso gekozenSoort.Id <> 1, String.Format(" ({0})", gekozenSoort.Naam.ToLowerInvariant()), ""))
                With lijn
                    .IsUren = True
                    .WerknemerId = wie.Id
                    .WerknemerNaam = wie.Naam
                    .Artikelcode = String.Format("{0:dd/MM} · {1}", If(dag.SelectedDate, doc.Datum), wie.Naam) & If(afstand <> 0, String.Format(" · {0:0.#} km", afstand), "")
                    .ArtikelId = If(arb?.Id, 0)
                    .ArtikelType = 2
                    .Uursoort = If(gekozenSoort?.Id, 0)
                    .Datum = If(dag.SelectedDate, doc.Datum).Date
                    .Aantal = aantal
                    .Eenheid = If(arb IsNot Nothing AndAlso arb.Eenheid <> "", arb.Eenheid, "u")
                    .Eenheidsprijs = If(prijsOngewijzigd, bestaand.Eenheidsprijs, prijs)
                    .BtwCode = If(arb?.BtwCode, 0)
                    .ContractId = If(contractOf.Invoke()?.Id, 0)
                    .Vervoer = soortVervoer
                    .Km = afstand
                    .KmPrijs = WerkbonRegels.KmPrijs(wie, soortVervoer, contractOf.Invoke())
                    .Forfait = LeesGetal(forfaitVak.Text)
                    .KmFactureren = kmFactureren.IsChecked.GetValueOrDefault()
                    .Van1 = tijdenOf.Invoke().Item1
                    .Tot1 = tijdenOf.Invoke().Item2
                    .Van2 = tijdenOf.Invoke().Item3
                    .Tot2 = tijdenOf.Invoke().Item4
                    .Omschrijving = omschrijving
                    .Toelichting = If(toelichting.Text, "").Trim()
                    .ToelichtingOpFactuur = opFactuur.IsChecked.GetValueOrDefault() AndAlso .Toelichting <> ""
                End With
                Return lijn
            End If
            ' het paneel losmaken om het opnieuw te kunnen tonen
            Dim ouder As Panel = TryCast(paneel.Parent, Panel)
            If ouder IsNot Nothing Then
                ouder.Children.Remove(paneel)
            End If
        Loop
    End Function
End Class
