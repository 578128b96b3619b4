Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Controls.Primitives
Imports Avalonia.Interactivity
Imports Avalonia.Layout
Imports Avalonia.Media

''' <summary>De instellingen waar <i>alleen dit document</i> last van heeft, als
''' een tandwiel bovenaan het document — en de instellingen waar
''' "iedereen van het bedrijf" last van heeft, via <see cref="Bedrijfsinstellingen"/>.</summary>
Public Module Documentopties

    ''' <summary>De afdrukopties van zo'n document: prijzen verbergen bij leveringen
    ''' en bij orders. Een andere soort geeft <c>Nothing</c>.</summary>
    Public Function Afdrukopties(soort As Afdrukken.DocumentSoort) As Afdrukken.AfdrukOpties
        ' Only deliveries and orders have print options. Deliveries read a per-user settings file
        ' and default to False when the value is absent.
        Select Case soort
            Case Afdrukken.DocumentSoort.Delivery
                Return New Afdrukken.AfdrukOpties With {
                    .PrijzenVerbergen = TaltenixGebruikersinstellingen.Lees("DeliverySettings.xml",
                                                                         "FInvoice", "HidePriceOnPrintDel", False, "UserSettings")}
            ' Customer and supplier orders share one register option, so changing it hides prices
            ' on both.
            Case Afdrukken.DocumentSoort.OrderKlant, Afdrukken.DocumentSoort.OrderLeverancier
                Return New Afdrukken.AfdrukOpties With {
                    .PrijzenVerbergen = (New Documentoptie With {.Register = True,
                                                                 .Naam = "HidePriceOnPrintOrdCust"}).Lees()}
            ' Callers must handle Nothing for every other document kind.
            Case Else
                Return Nothing
        End Select
    End Function

    ''' <summary>Leest de waarde van de optie <paramref name="naam"/> uit zo'n
    ''' ingebouwde lijst.</summary>
    Public Function Lees(opties As IEnumerable(Of Documentoptie), naam As String) As Boolean
        ' If no option has this name, the result is False. If several share it, only the first
        ' counts.
        Dim optie = opties.FirstOrDefault(Function(x) x.Naam = naam)
        Return optie IsNot Nothing AndAlso optie.Lees()
    End Function

    ''' <summary>Het tandwiel bovenaan zo'n document: een tandwiel-knop die een
    ''' pop-up opent met checkboxen, zoals het menu Opties van TALTENIX.
    ''' In grijs met "≠ ERP" erbij: werkt alleen in TALTENIX; de tooltip zegt hoe het verschilt.
    ''' <paramref name="magBedrijf"/>: waar een instelling het bedrijf raakt, is ze
    ''' uitgeschakeld voor wie geen rechten heeft.</summary>
    Public Function Tandwiel(diensten As Diensten, opties As IList(Of Documentoptie),
                             acties As IList(Of Documentactie), magBedrijf As Boolean) As Button
        Dim inhoud As New StackPanel With {.Spacing = 4, .Margin = New Thickness(6), .MaxWidth = 560}
        Dim fout = Kaart.CreateTextBlock("", "Muted")
        fout.TextWrapping = TextWrapping.Wrap
        Dim knop As New Button With {.Content = Iconen.Maak("instellingen", 16, ""), .MinWidth = 36}
        knop.Flyout = New Flyout With {.Content = inhoud, .Placement = PlacementMode.BottomEdgeAlignedRight}
        knop.Classes.Add("Secondary")
        ToolTip.SetTip(knop, "Opties: zoals het menu Opties van dit document in TALTENIX.")
        ' The pop-up is filled on every click, not when the button is created, so each opening
        ' shows freshly read values.
        AddHandler knop.Click, Async Sub(s, e)
                                   Await VulAsync(diensten, inhoud, fout, opties, acties, magBedrijf, knop)
                               End Sub
        Return knop
    End Function

    ''' <summary>Vult de pop-up met de checkboxen: eerst de instellingen van dit
    ''' document zelf, dan — als er instellingen van het bedrijf zijn — de
    ''' instellingen van het bedrijf voor iedereen, en tot slot de knoppen van
    ''' <paramref name="acties"/> (bv. "Nieuwe groep"). <paramref name="knop"/> is
    ''' het tandwiel; zijn pop-up sluit zodra een actie start.</summary>
    Private Async Function VulAsync(diensten As Diensten, inhoud As StackPanel, fout As TextBlock,
                                    opties As IList(Of Documentoptie), acties As IList(Of Documentactie),
                                    magBedrijf As Boolean, knop As Button) As Task
        ' The same panel is reused on each opening, so it must be emptied first or checkboxes
        ' would pile up.
        Dim beurt As New Object()
        inhoud.Tag = beurt
        inhoud.Children.Clear()
        fout.Text = ""
        inhoud.Children.Add(Kaart.CreateTextBlock("Opties", "SectionTitle"))
        Dim uitleg = Kaart.CreateTextBlock("Zoals het menu Opties in TALTENIX. Wat voor jou geldt, geldt op deze pc, ook in TALTENIX. " &
                             "Grijs met ≠ ERP = werkt enkel in TALTENIX: de ERP wijkt daar af (de tooltip zegt hoe).", "Muted")
        uitleg.TextWrapping = TextWrapping.Wrap
        inhoud.Children.Add(uitleg)

        ' De instellingen van het bedrijf eerst ophalen.
        Dim bedrijf As Dictionary(Of String, String) = Nothing
        ' The company settings are fetched only when at least one option is company-wide. If the
        ' read fails, bedrijf stays Nothing and the company section is left out.
        If opties.Any(Function(o) o.BedrijfId <> "") Then
            Try
                bedrijf = Await diensten.Bedrijfsinstellingen.LeesAsync()
            Catch ex As Exception
                fout.Text = VertaalFuncties.Vt("De opties van het bedrijf lezen lukte niet: ") & ex.Message
            End Try
        End If
        ' A later opening has taken over this panel; only that one fills it.
        If inhoud.Tag IsNot beurt Then Return

        ' Maakt de checkbox van een optie; een optie die niet in de ERP werkt,
        ' krijgt "≠ ERP" erbij en een tooltip die het verschil uitlegt.
        Dim maakCheckbox = Function(o As Documentoptie, aan As Boolean, mag As Boolean) As CheckBox
                              ' For personal options mag is always True. For company options it is
                              ' magBedrijf, so users without rights see the value but cannot
                              ' change it.
                              Dim cb As New CheckBox With {.Content = o.Tekst, .IsChecked = aan, .IsEnabled = mag}
                              If o.InErp Then
                                  ToolTip.SetTip(cb, o.Uitleg)
                              Else
                                  Dim regel As New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 8}
                                  regel.Children.Add(New TextBlock With {.Text = o.Tekst, .Foreground = Thema.Borstel("#5F6773"), .VerticalAlignment = VerticalAlignment.Center})
                                  regel.Children.Add(New Border With {.CornerRadius = New CornerRadius(4), .Padding = New Thickness(5, 0), .Background = Thema.Borstel("#FEF3E2"), .VerticalAlignment = VerticalAlignment.Center, .Child = New TextBlock With {.Text = "≠ ERP", .FontSize = 10.5, .FontWeight = FontWeight.SemiBold, .Foreground = Thema.Borstel("#B7791F")}})
                                  cb.Content = regel
                                  Dim Tip As New StackPanel With {.Spacing = 4, .MaxWidth = 380}
                                  Tip.Children.Add(New TextBlock With {.Text = "Werkt enkel in TALTENIX: de ERP wijkt hier af.", .FontWeight = FontWeight.SemiBold, .TextWrapping = TextWrapping.Wrap})
                                  Tip.Children.Add(New TextBlock With {.Text = o.Uitleg, .TextWrapping = TextWrapping.Wrap})
                                  ToolTip.SetTip(cb, Tip)
                              End If
                              Return cb
                          End Function

        ' Eerst de instellingen van dit document zelf.
        For Each optie In opties.Where(Function(x) x.BedrijfId = "")
            ' Each click handler captures its own copy of the option.
            Dim Optie1 = optie
            Dim cb = maakCheckbox(Optie1, Optie1.Lees(), True)
            AddHandler cb.Click, Sub(s, e)
                                     Try
                                         Optie1.Zet(cb.IsChecked.GetValueOrDefault())
                                         ' NaWijziging runs only after Zet returned without
                                         ' throwing.
                                         Optie1.NaWijziging?.Invoke()
                                     Catch ex As Exception
                                         fout.Text = VertaalFuncties.Vt("Bewaren lukte niet: ") & ex.Message
                                     End Try
                                 End Sub
            inhoud.Children.Add(cb)
        Next

        ' Daarna van het bedrijf, voor iedereen, gestapeld onder dezelfde pop-up.
        Dim bedrijfsopties = opties.Where(Function(x) x.BedrijfId <> "").ToList()
        ' The company section appears only when there are company options and the read succeeded.
        If bedrijfsopties.Count > 0 AndAlso bedrijf IsNot Nothing Then
            inhoud.Children.Add(New Border With {.Height = 1, .Background = Thema.Borstel("#E3E7EB"), .Margin = New Thickness(0, 4)})
            inhoud.Children.Add(Kaart.CreateTextBlock("Voor iedereen van het bedrijf", "FieldLabel"))
            For Each optie In bedrijfsopties
                Dim Optie1 = optie
                Dim waarde As String = Nothing
                ' The box is checked only when the stored value is exactly "1". A missing key or
                ' any other value shows as unchecked.
                Dim cb = maakCheckbox(Optie1, bedrijf.TryGetValue(Optie1.BedrijfId, waarde) AndAlso waarde = "1", magBedrijf)
                AddHandler cb.Click, Async Sub(s, e)
                                         ' The new state is taken before the await, because the
                                         ' checkbox may change while the save runs.
                                         Dim nieuw = cb.IsChecked.GetValueOrDefault()
                                         Try
                                             Await diensten.Bedrijfsinstellingen.BewaarAsync(
                                                 New Dictionary(Of String, String) From {{Optie1.BedrijfId, If(nieuw, "1", "0")}})
                                         Catch ex As Exception
                                             fout.Text = VertaalFuncties.Vt("Bewaren lukte niet: ") & ex.Message
                                             ' When the save fails, the box is set back so it
                                             ' shows what is still stored.
                                             cb.IsChecked = Not nieuw
                                         End Try
                                     End Sub
                inhoud.Children.Add(cb)
            Next
        End If

        ' acties may be Nothing or empty. In that case no separator or buttons are added.
        If acties IsNot Nothing AndAlso acties.Count > 0 Then
            inhoud.Children.Add(New Border With {.Height = 1, .Background = Thema.Borstel("#E3E7EB"), .Margin = New Thickness(0, 4)})
            For Each actie As Documentactie In acties
                Dim Actie1 = actie
                Dim actieKnop = New Button With {.Content = Actie1.Tekst, .HorizontalAlignment = HorizontalAlignment.Left}
                actieKnop.Classes.Add("Secondary")
                ToolTip.SetTip(actieKnop, Actie1.Uitleg)
                AddHandler actieKnop.Click, Async Sub(s, e)
                                          ' The pop-up is closed before the action is awaited, so
                                          ' it does not stay open while the action runs.
                                          knop.Flyout?.Hide()
                                          Await Actie1.Actie.Invoke()
                                      End Sub
                inhoud.Children.Add(actieKnop)
            Next
        End If
        ' The error line is added last so it always sits at the bottom. It was removed by the
        ' Clear above.
        inhoud.Children.Add(fout)
    End Function

End Module
