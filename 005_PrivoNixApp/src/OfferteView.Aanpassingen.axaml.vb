' Partial view logic for a quote's lines (posts). It covers undo/redo buttons and shortcuts,
' cleanup of newly added posts, and propagation of an edit to identical posts. It also applies
' batch price plans, and applies or previews a percentage-point markup on cost factors. Price
' propagation depends on the per-row snapshot dictionary _vorige: ZelfdeArtikelsAanpassen compares
' against it. OnthoudStand and PasPrijsplanToe reset it after bulk changes so those changes are
' not propagated again. Remaining helpers build text, document-path and change-list controls and
' round values in three modes.
Imports System.Collections.ObjectModel
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Controls.Primitives
Imports Avalonia.Data
Imports Avalonia.Input
Imports Avalonia.Interactivity
Imports Avalonia.Layout
Imports Avalonia.Media
Imports Avalonia.Threading
Imports PrivoNix.Data
Imports PrivoNix.Offertes

Partial Public Class OfferteView
    Inherits UserControl
    Implements IHerkenbaar, ILaadbaar

    ' rest van de toestand

#Region "Ongedaan maken / opnieuw"

    'De stand van relevante eigenschappen vóór de wijziging, per rij, voor zelfde aanpassen.

    'Ondertussen actief... zodat de zelfde-post-aanpassingen niet opnieuw starten.

    'Knoppen maken
    Private Function StapKnoppen() As Control
        ' Both buttons start disabled; their actual enabled state is set by WerkStapknoppenBij,
        ' which runs only after both fields have been assigned.
        _knopOngedaan = New Button With {.Content = "↶", .FontSize = 17, .MinWidth = 40, .IsEnabled = False}
        _knopOngedaan.Classes.Add("Secondary")
        AddHandler _knopOngedaan.Click, Sub()
                                            OngedaanMaken()
                                        End Sub
        _knopOpnieuw = New Button With {.Content = "↷", .FontSize = 17, .MinWidth = 40, .IsEnabled = False}
        _knopOpnieuw.Classes.Add("Secondary")
        ToolTip.SetTip(_knopOpnieuw, "Opnieuw (Ctrl+Y)")
        AddHandler _knopOpnieuw.Click, Sub()
                                           Opnieuw()
                                       End Sub
        ' The two buttons are laid out side by side with 6 pixels between them.
        Dim paneel As New StackPanel With {
            .Orientation = Orientation.Horizontal,
            .Spacing = 6
        }
        paneel.Children.Add(_knopOngedaan)
        paneel.Children.Add(_knopOpnieuw)
        WerkStapknoppenBij()
        Return paneel
    End Function

    'Sneltoetsen voor stapsgewijs herstellen, zoals in Word of Excel:
    '   ctrl+z - Ongedaan maken
    '   ctrl+y - Opnieuw  (ctrl+shift+Z)
    Private Function StapToets(e As KeyEventArgs) As Boolean
        ' Returns True only when the key combination was handled here, so the caller can tell
        ' whether to pass it on. Keys coming from a TextBox are left alone so its own undo/redo
        ' keeps working.
        If e.KeyModifiers.HasFlag(KeyModifiers.Control) AndAlso TypeOf e.Source IsNot TextBox Then
            'Tekstvakken gebruiken deze toetsen zelf
            If e.Key = Key.Z AndAlso Not e.KeyModifiers.HasFlag(KeyModifiers.Shift) Then
                OngedaanMaken() : Return True
            ElseIf e.Key = Key.Y OrElse (e.Key = Key.Z AndAlso e.KeyModifiers.HasFlag(KeyModifiers.Shift)) Then
                Opnieuw() : Return True
            End If
        End If
        Return False
    End Function

#End Region


    ''' <summary>
    ''' Cleans up a post that was just added from an existing one, according to the quote options.
    ''' Clearing happens before truncation, so with CopyDescriptions off the 255 check sees an empty
    ''' description.
    ''' </summary>
    Private Shared Sub PasNieuwePostAan(l As OfferteLijn)
        ' alleen als optie is ingesteld...
        If Not OfferteOpties.Lees("CopyDescriptions") Then
            l.Omschrijving = "" : l.Eenheid = ""
        End If
        If OfferteOpties.Lees("DescrMax255") AndAlso l.Omschrijving.Length > 255 Then
            l.Omschrijving = l.Omschrijving.Substring(0, 255)
        End If
        If Not OfferteOpties.Lees("CopyPics") Then
            ' An id of 0 means the new post carries no picture.
            l.AfbeeldingId = 0
        End If
    End Sub

    '------------------------------------------------------------------
    'Huidige prijscomponenten van een post
    '------------------------------------------------------------------
    Private Shared Function Stand(l As OfferteLijn) As (materiaal As Double, materieel As Double, onderaanneming As Double, uurkost As Double, norm As Double, aantal As Double)
        ' Snapshot of the six values whose change is compared in ZelfdeArtikelsAanpassen.
        Return (l.KostMateriaal, l.KostMaterieel, l.KostOnderaanneming, l.Uurkost, l.Norm, l.Aantal)
    End Function

    'Na een poststap: het resultaat onthouden in ons geheugen, als "voorheen".
    Private Sub OnthoudStand()
        ' Rebuilt from scratch, so rows that no longer exist drop out of the snapshot and every
        ' current row compares against its present values.
        _vorige.Clear()
        For Each rij In _rijen
            _vorige(rij) = Stand(rij.Lijn)
        Next
    End Sub

    'Bij een aanpassing: "zelfde" posten met eenzelfde artikel mee aanpassen.
    Private Sub ZelfdeArtikelsAanpassen(rij As OfferteRij)
        ' Snapshot of the row before this edit, if there was one; without it (heeftKost False)
        ' nothing is propagated.
        Dim vorig As (materiaal As Double, materieel As Double, onderaanneming As Double, uurkost As Double, norm As Double, aantal As Double) = Nothing
        Dim heeftKost = _vorige.TryGetValue(rij, vorig)
        ' The snapshot is refreshed before the reentrancy check, so nested calls made while
        ' propagating still keep _vorige up to date.
        _vorige(rij) = Stand(rij.Lijn)
        'Enkel gedurende de rechtstreekse ombouw van een rij, vermijden dat een zelfde-post-aanpassing zélf weer "zelfde" posten gaat opzoeken!
        If _zelfdeBezig Then Exit Sub
        ' Only plain posts (not elements) whose previous state is known are propagated, and only
        ' with the ChangeSameArticles option on.
        If heeftKost AndAlso rij.Lijn.IsPost AndAlso Not rij.Lijn.IsElement AndAlso OfferteOpties.Lees("ChangeSameArticles") Then
            'Bewaar lijn (van "rij") en wat er veranderd is
            Dim lijn = rij.Lijn, kostverschil = TaltenixGebruikersinstellingen.Lees(AfdrukBestand, "FEstimate", "ChangeSameArticlesCPMMO", False, "UserSettings") AndAlso (vorig.materiaal <> lijn.KostMateriaal OrElse vorig.materieel <> lijn.KostMaterieel OrElse vorig.onderaanneming <> lijn.KostOnderaanneming)
            Dim uurverschil = TaltenixGebruikersinstellingen.Lees(AfdrukBestand, "FEstimate", "ChangeSameArticlesCPLabor", False, "UserSettings") AndAlso (vorig.uurkost <> lijn.Uurkost)
            Dim normverschil = TaltenixGebruikersinstellingen.Lees(AfdrukBestand, "FEstimate", "ChangeSameArticlesNorm", False, "UserSettings") AndAlso (vorig.norm <> lijn.Norm)
            Dim hoeveelverschil = TaltenixGebruikersinstellingen.Lees(AfdrukBestand, "FEstimate", "ChangeSameArticlesQty", False, "UserSettings") AndAlso (vorig.aantal <> lijn.Aantal)
            'Start proces
            If kostverschil OrElse uurverschil OrElse normverschil OrElse hoeveelverschil Then
                ' A candidate must be another post with the same description and unit. Components
                ' that changed need not match, but every unchanged component must equal the edited
                ' line's current value. Example: with only kostverschil True, a post whose labour
                ' cost differs is not touched.
                Dim isZelfde As ItemFunc(Of OfferteLijn, Boolean) = Function(n As OfferteLijn) n IsNot lijn AndAlso n.IsPost AndAlso n.Omschrijving = lijn.Omschrijving AndAlso n.Eenheid = lijn.Eenheid _
                                                                               AndAlso (kostverschil OrElse (n.KostMateriaal = lijn.KostMateriaal AndAlso n.KostMaterieel = lijn.KostMaterieel AndAlso n.KostOnderaanneming = lijn.KostOnderaanneming)) _
                                                                               AndAlso (uurverschil OrElse n.Uurkost = lijn.Uurkost) _
                                                                               AndAlso (normverschil OrElse n.Norm = lijn.Norm) _
                                                                               AndAlso (hoeveelverschil OrElse n.Aantal = lijn.Aantal)
                'Aanpassen via .ZetComponent (zie OfferteRij.ZetComponent).
                Dim zelfde = _rijen.Where(Function(kandidaat) isZelfde(kandidaat.Lijn)).ToList()
                ' Count is converted to Boolean here, so the block runs only for a non-empty list.
                If zelfde.Count Then
                    ' Set for the whole loop so ZetComponent-triggered edits on the targets do not
                    ' start their own propagation.
                    _zelfdeBezig = True
                    Try
                        For Each r As OfferteRij In zelfde
                            r.ZetComponent(Sub(n)
                                               ' The three cost components are copied together as
                                               ' one group, matching how kostverschil was
                                               ' determined.
                                               If kostverschil Then n.KostMaterieel = lijn.KostMaterieel : n.KostOnderaanneming = lijn.KostOnderaanneming : n.KostMateriaal = lijn.KostMateriaal
                                               If uurverschil Then n.Uurkost = lijn.Uurkost
                                               If normverschil Then n.Norm = lijn.Norm
                                               ' A zero or negative quantity on the edited line is
                                               ' never copied to the others.
                                               If hoeveelverschil AndAlso lijn.Aantal > 0 Then
                                                   n.Aantal = lijn.Aantal
                                               End If
                                           End Sub)
                            ' The target's snapshot is updated so its next edit is compared with
                            ' the propagated values.
                            _vorige(r) = Stand(r.Lijn)
                        Next
                    Finally
                        ' Cleared in Finally so an exception in ZetComponent cannot leave
                        ' propagation permanently switched off.
                        _zelfdeBezig = False
                    End Try
                    ' The message reports how many other posts changed and uses the singular form
                    ' when that count is 1.
                    _melding.Text = VertaalFuncties.VtF($"Ook aangepast bij {zelfde.Count} andere {If(zelfde.Count = 1, VertaalFuncties.Vt("post"), VertaalFuncties.Vt("posten"))} met hetzelfde artikel (optie). Niet bewaard.")
                End If
            End If
        End If
    End Sub

#Region "Aanpassingen en samenvoegingen in > 1 stap"

    '+++++++++++++++++++++++++++++++++++++++++++++++++++++
    'Hulpfuncties in aanpassingen in blok, per stap
    '+++++++++++++++++++++++++++++++++++++++++++++++++++++

    'Geselecteerde rijen waarvan de lijn een post is.
    'Bevat de selectie geen posten, dan alle posten van de offerte (alles = True).
    Private Function ActiePosten() As (posten As List(Of OfferteRij), alles As Boolean)
        ' Only posts from the selected block are taken; other selected rows are ignored.
        Dim posten As List(Of OfferteRij) = GekozenBlok().Where(Function(rij) rij.Lijn.IsPost).ToList()
        If posten.Count > 0 Then
            Return (posten, False)
        Else
            ' The True flag tells callers the action applies to the whole quote rather than to a
            ' selection.
            Return (_rijen.Where(Function(rij) rij.Lijn.IsPost).ToList(), True)
        End If
    End Function

    'Ondiepe kopie van een lijn
    Private Shared Function Kloon(l As OfferteLijn) As OfferteLijn
        ' Calls the protected MemberwiseClone through reflection, so reference-type fields are
        ' shared between the original and the clone.
        Return CType(GetType(OfferteLijn).GetMethod("MemberwiseClone", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(l, Nothing), OfferteLijn)
    End Function

    'Maakt een scroll-paneeltje met het procentuele wijzigingsverschil van meerdere posten.
    Private Shared Function Wijzigingslijst(regels As IEnumerable(Of (omsch As String, eenheid As String, oud As Double, nieuw As Double))) As Control
        ' Lists each change as description, unit, old price, new price and a percentage.
        Dim paneeltje As New StackPanel With {.Spacing = 2}
        'Max. 300 regels, grootste verschillen eerst!
        For Each regel As (omsch As String, eenheid As String, oud As Double, nieuw As Double) In regels.OrderByDescending(Function(x) Math.Abs(x.nieuw - x.oud)).Take(300)
            ' The percentage is relative to the old price. Example: old 100, new 112.5 gives "
            ' (+12.5 %)". An old price of 0 gives no percentage, avoiding a division by zero.
            Dim percentage = If(regel.oud <> 0, $" ({(regel.nieuw - regel.oud) / regel.oud * 100:+0.#;-0.#;0} %)", "")
            paneeltje.Children.Add(New TextBlock() With {.Text = $"{regel.omsch}  {regel.eenheid}:  {Fmt.Prijs(regel.oud)} → {Fmt.Prijs(regel.nieuw)}{percentage}", .FontSize = 12})
        Next
        ' Height is capped at 300 so long lists scroll instead of growing the dialog.
        Return New ScrollViewer() With {.Content = paneeltje, .MaxHeight = 300}
    End Function

    'De voorgestelde nieuwe prijzen toepassen. Onthoud daarna de nieuwe stand als "voorheen".
    Private Sub PasPrijsplanToe(plan As IEnumerable(Of (rij As OfferteRij, lijn As OfferteLijn, middelen As List(Of ElementMiddel))))
        'Kijk ook of de rij nog aanwezig is.
        For Each voorstel In plan
            'Indien niet meer, verder voor de rest uitvoeren...
            If _rijen.Contains(voorstel.rij) Then
                ' The plan's line only supplies values; the row's existing line object is kept and
                ' updated in place.
                Dim nieuweLijn As OfferteLijn = voorstel.lijn
                Dim vorige = voorstel.rij.Lijn

                'Vervangen eventuele EM
                If voorstel.middelen IsNot Nothing Then
                    'Eerst de oude adhv. CompositionId verwijderen
                    _offerte.Middelen.RemoveAll(Function(middel) middel.CompositionId = vorige.CompositionId)
                    'Dan de geplande toevoegen
                    _offerte.Middelen.AddRange(voorstel.middelen)
                    ' The composition id is recorded as changed; the lookup in _middelen is then
                    ' rebuilt so it reflects the replaced resources.
                    _offerte.GewijzigdeElementen.Add(vorige.CompositionId)
                    'EM-Lookup hermaken
                    _middelen = _offerte.Middelen.ToLookup(Function(m) m.CompositionId)
                End If

                'Enkel de prijsvelden individueel vervangen (om bvb. de ProjectlineId niet te verliezen).
                vorige.KostMateriaal = nieuweLijn.KostMateriaal
                ' Only price and factor fields are copied; all other fields of the existing line
                ' stay as they were.
                vorige.KostMaterieel = nieuweLijn.KostMaterieel
                vorige.KostOnderaanneming = nieuweLijn.KostOnderaanneming
                vorige.Norm = nieuweLijn.Norm
                vorige.Uurkost = nieuweLijn.Uurkost
                vorige.ExtraKost = nieuweLijn.ExtraKost
                vorige.FactorMateriaal = nieuweLijn.FactorMateriaal
                vorige.FactorArbeid = nieuweLijn.FactorArbeid
                vorige.FactorMaterieel = nieuweLijn.FactorMaterieel
                vorige.FactorOnderaanneming = nieuweLijn.FactorOnderaanneming
                'Totalen herrekenen.
                Reken(vorige)
            End If
        Next
        'Maak de nieuwe waarden "oud", zodat "zelfde" aanpassen niets bijzonder doet.
        OnthoudStand()
        ' Marks the quote as modified, then redraws the list and the detail pane with the new
        ' values.
        _gewijzigd = True
        Herteken()
        ToonDetail()
    End Sub

#End Region

    'Waarde `waarde` afronden op `decimalen` cijfers na de komma, in methode...:
    '   0 = normaal
    '   1 = boven
    '   2 = onder
    Public Shared Function Afronden(waarde As Double, decimalen As Integer, wijze As Integer) As Double
        ' Example: decimalen 2 gives scaling 100.
        Dim scaling = 10 ^ decimalen
        Select Case wijze
            Case 1
                ' Rounding the scaled value to 6 decimals first absorbs floating-point noise.
                ' Example: 1.1 * 100 is slightly above 110, which would otherwise ceil to 111;
                ' here it rounds to 110, giving 1.10. Likewise 2.341 rounds up to 2.35.
                Return Math.Ceiling(Math.Round(waarde * scaling, 6)) / scaling
            Case 2
                ' Same noise guard as rounding up. Example: 2.349 with 2 decimals becomes 234.9,
                ' floored to 234, giving 2.34.
                Return Math.Floor(Math.Round(waarde * scaling, 6)) / scaling
            Case Else
                'indien gelijk, van nul af, naar boven.
                Return Math.Round(waarde, decimalen, MidpointRounding.AwayFromZero)
        End Select
    End Function

    'Vertaalde taalnaam, met hoofdletter
    Private Shared Function TaalKeuze(naam As String) As String
        ' Translates the name in the "taal" context. Empty or null results are returned unchanged
        ' because there is no first character to capitalise.
        Dim tekst = VertaalFuncties.Vt(naam, "taal")
        If Not String.IsNullOrEmpty(tekst) Then
            Return Char.ToUpper(tekst(0)) & tekst.Substring(1)
        End If
        Return tekst
    End Function

    Private Shared Function TekstVak(tekst As String, bewerk As Boolean) As TextBox
        ' Multi-line, wrapping box with a fixed height of 150; it is only editable when bewerk is
        ' True.
        Dim vak As New TextBox With {
            .Text = tekst,
            .AcceptsReturn = True,
            .TextWrapping = TextWrapping.Wrap,
            .Height = 150,
            .IsReadOnly = Not bewerk,
            .VerticalContentAlignment = VerticalAlignment.Top
        }
        Return vak
    End Function

    Private Function TekstBlok(titel As String, vak As TextBox, eind As Boolean, bewerk As Boolean) As Control
        ' The loader holds the text box and handles the button click, so choosing a standard text
        ' writes into this box.
        Dim lader As New StandaardtekstLoader With {.Owner = Me, .TekstVak = vak, .Eind = eind}
        Dim kop As New DockPanel With {.Margin = New Thickness(0, 6, 0, 0)}
        ' The standard-text button follows bewerk, like the text box itself.
        Dim knop As New Button With {.Content = "Standaardtekst…", .IsEnabled = bewerk}
        knop.Classes.Add("Secondary")
        ToolTip.SetTip(knop, "Een standaardtekst kiezen (vervangt deze tekst), of de standaardteksten beheren, zoals in TALTENIX.")
        AddHandler knop.Click, AddressOf lader.OnLoadStandaardtekstClicked
        ' The button is docked right and the title fills the remaining header space.
        DockPanel.SetDock(knop, Dock.Right)
        kop.Children.Add(knop)
        Dim titelBlok = Kaart.CreateTextBlock(titel, New String() {"FieldLabel"})
        titelBlok.VerticalAlignment = VerticalAlignment.Center
        kop.Children.Add(titelBlok)
        Dim paneel As New StackPanel With {.Spacing = 4}
        paneel.Children.Add(kop)
        paneel.Children.Add(lader.TekstVak)
        Return paneel
    End Function

    Private Function WordRij(label As String, vak As TextBox, bewerk As Boolean) As Control
        ' The picker owns the path box; the pick and open buttons both act through it.
        Dim kiezer As New DocumentPathPicker With {.Owner = Me, .PathBox = vak}
        ' Columns: a 60-pixel label, the path box stretching over the remaining width, then the
        ' pick and open buttons at their natural size.
        Dim rooster As New Grid With {.ColumnDefinitions = New ColumnDefinitions("60,*,Auto,Auto")}
        Dim labelBlok = Kaart.CreateTextBlock(label, New String() {})
        labelBlok.VerticalAlignment = VerticalAlignment.Center
        rooster.Children.Add(labelBlok)
        Grid.SetColumn(kiezer.PathBox, 1)
        rooster.Children.Add(kiezer.PathBox)
        Dim kiesKnop As New Button With {.Content = "…", .IsEnabled = bewerk, .Margin = New Thickness(6, 0, 0, 0)}
        kiesKnop.Classes.Add("Secondary")
        AddHandler kiesKnop.Click, AddressOf kiezer.OnPickDocumentClicked
        Grid.SetColumn(kiesKnop, 2)
        rooster.Children.Add(kiesKnop)
        ' The open button is always enabled, unlike the pick button, so documents can be opened
        ' without edit rights.
        Dim openKnop As New Button With {.Content = "Openen", .Margin = New Thickness(6, 0, 0, 0)}
        openKnop.Classes.Add("Secondary")
        AddHandler openKnop.Click, AddressOf kiezer.OnOpenDocumentClicked
        Grid.SetColumn(openKnop, 3)
        rooster.Children.Add(openKnop)
        Return rooster
    End Function

    'Opslag (in procentpunten) toepassen op de factoren van de posten:
    '   d(0) = materiaal, d(1) = arbeid, d(2) = materieel, d(3) = onderaanneming
    'Geeft het aantal aangepaste posten terug.
    Private Shared Function PasOpslagToe(d As Double(), lijnen As IList(Of OfferteLijn), middelen As List(Of ElementMiddel), gewijzigd As HashSet(Of Integer)) As Integer
        ' Resources are grouped per composition id, so each element finds its own resources.
        Dim perElement = middelen.ToLookup(Function(m) m.CompositionId)
        Dim gedaan As New HashSet(Of Integer)
        ' A zero markup leaves the factor untouched. Otherwise it is added and rounded to 4
        ' decimals, with a floor of -99.99. Example: 10 + 5 gives 15; -98 + -5 gives -99.99.
        Dim pas As PairFunc(Of Double, Double, Double) = Function(f As Double, x As Double) If(x = 0, f, Math.Max(-99.99, Math.Round(f + x, 4)))
        Dim aantal = 0
        For Each lijn In lijnen
            ' Locked lines and non-posts are skipped and not counted.
            If lijn.IsPost AndAlso Not lijn.Vergrendeld Then
                Dim metMiddelen = lijn.IsElement AndAlso perElement(lijn.CompositionId).Any()
                ' Elements with resources and a non-zero price type get their material, equipment
                ' and subcontracting markup on the resources. Labour stays on the line. With price
                ' type 0 they fall to the Else branch.
                If metMiddelen AndAlso lijn.Prijstype <> 0 Then
                    'Elk element maar één keer aanpassen
                    If gedaan.Add(lijn.CompositionId) Then
                        For Each middel In perElement(lijn.CompositionId)
                            ' The price type selects which of the three resource factor sets is
                            ' changed; any value other than 1 or 2 uses set 3.
                            Select Case lijn.Prijstype
                                Case 1
                                    middel.FctMateriaal1 = pas(middel.FctMateriaal1, d(0))
                                    middel.FctMaterieel1 = pas(middel.FctMaterieel1, d(2))
                                    middel.FctOnderaanneming1 = pas(middel.FctOnderaanneming1, d(3))
                                Case 2
                                    middel.FctMateriaal2 = pas(middel.FctMateriaal2, d(0))
                                    middel.FctMaterieel2 = pas(middel.FctMaterieel2, d(2))
                                    middel.FctOnderaanneming2 = pas(middel.FctOnderaanneming2, d(3))
                                Case Else
                                    middel.FctMateriaal3 = pas(middel.FctMateriaal3, d(0))
                                    middel.FctMaterieel3 = pas(middel.FctMaterieel3, d(2))
                                    middel.FctOnderaanneming3 = pas(middel.FctOnderaanneming3, d(3))
                            End Select
                        Next
                        ' Records the composition id so the caller knows which elements' resources
                        ' changed.
                        gewijzigd.Add(lijn.CompositionId)
                    End If
                    lijn.FactorArbeid = pas(lijn.FactorArbeid, d(1))
                Else
                    lijn.FactorMateriaal = pas(lijn.FactorMateriaal, d(0))
                    lijn.FactorArbeid = pas(lijn.FactorArbeid, d(1))
                    lijn.FactorMaterieel = pas(lijn.FactorMaterieel, d(2))
                    lijn.FactorOnderaanneming = pas(lijn.FactorOnderaanneming, d(3))
                End If
                ' Elements with resources are recomputed from those resources and plain posts with
                ' BerekenPost; elements without resources get new factors but no recomputation
                ' here.
                If metMiddelen Then
                    Offerteberekening.HerrekenElement(lijn, perElement(lijn.CompositionId))
                ElseIf Not lijn.IsElement Then
                    Offerteberekening.BerekenPost(lijn)
                End If
                ' Counts every processed post, including those whose markup was all zeros.
                aantal += 1
            End If
        Next
        Return aantal
    End Function

    'Totalen van de offerte als de opslag zou toegepast worden, op kopieën.
    Private Function OpslagVoorbeeld(d As Double()) As OfferteTotalen
        ' Works on copies of the lines and resources, so the live quote remains unchanged while
        ' previewing.
        Dim lijnen = _rijen.Select(Function(x) x.Lijn.Kopie()).ToList()
        Dim middelen = _offerte.Middelen.Select(Function(m) m.Kopie()).ToList()
        ' With all four markups at zero the copies are totalled as they are; the HashSet of
        ' changed ids is thrown away.
        If d.Any(Function(x) x <> 0) Then
            PasOpslagToe(d, lijnen, middelen, New HashSet(Of Integer))
        End If
        Return Offerteberekening.Totalen(lijnen)
    End Function

End Class
