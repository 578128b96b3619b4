' Three dialog-driven layout actions: editing an HTML text with a list of insertable fields,
' putting an earlier saved version back, and resetting the layout to defaults. Restore and reset
' both replace _stijl, call Zet while _laden is True, then set _gewijzigd and call Vernieuw(0).
' Neither writes anything to storage; the message tells the user to press Bewaren. The text editor
' only returns HTML, or Nothing when cancelled.
Imports System.Text.RegularExpressions
Imports Avalonia.Controls
Imports Avalonia.Controls.Primitives
Imports Avalonia.Media
Imports PrivoNix.Afdrukken
Imports PrivoNix.Contract
Imports PrivoNix.Data

Partial Public Class LayoutPaneel
    Inherits UserControl

    ' ============================================================
    ' Velden in teksten plakken: een zoeklijst, geen code op het scherm
    ' ============================================================

    Private Async Function BewerkTekstAsync(titel As String, html As String) As Task(Of String)
        Dim velden As List(Of LayoutVeld)
        Try
            ' If the field lookup throws, the editor still opens, just with no fields to insert.
            velden = Await _diensten.Huisstijlen.VeldenAsync(_docSoort, If(_nummer.Text, "").Trim(), Lees())
        Catch
            velden = New List(Of LayoutVeld)()
        End Try
        ' Only fields in the five listed groups are offered, and fields whose example is "waar" or
        ' "niet waar" are left out. Each field becomes a pair: Naam is the placeholder, so code
        ' klant.naam gives "{{ klant.naam }}". Tekst is the explanation, or the code when there is
        ' none, with the example appended in brackets when present.
        Dim aangeboden = velden.Where(Function(v) {"Document", "Klant", "Leverancier", "Bedrijf", "Totalen"}.Contains(v.Groep) AndAlso
                                               v.Voorbeeld <> "waar" AndAlso v.Voorbeeld <> "niet waar") _
            .Select(Function(v) (Naam:="{{ " & v.Code & " }}",
                                 Tekst:=If(v.Uitleg <> "", Vt(v.Uitleg), v.Code) & If(v.Voorbeeld <> "", VtF($" (hier: {v.Voorbeeld})"), ""))) _
            .ToList()
        Dim editor As New HtmlEditor() With {.Html = SjabloonAfdrukken.AlsHtml(html), .Height = 280, .Velden = aangeboden}
        Dim uitleg = Kaart.CreateTextBlock(VtF($"Opmaak met de knoppen bovenaan; een veld zoals {{{{ klant.naam }}}} voeg je in met 'Veld invoegen…' en wordt op elke {WoordT()} ingevuld."), "Muted")
        uitleg.TextWrapping = TextWrapping.Wrap
        Dim paneel As New StackPanel() With {.Spacing = 8, .Width = 660}
        paneel.Children.Add(uitleg)
        paneel.Children.Add(editor)
        Dim keuze = Await Dialoog.ToonAsync(Me, titel, paneel, 720, New String() {"Annuleren", "Overnemen"})
        ' Any result other than index 1 ("Overnemen"), closing included, returns Nothing, so
        ' callers can tell a cancel apart from an emptied text, which returns "".
        If keuze <> 1 Then Return Nothing
        Dim nieuw = Await editor.HaalHtmlAsync()
        ' Tags, &nbsp; and whitespace are stripped only for this test. If nothing is left, the
        ' text counts as empty and "" is returned instead of leftover editor markup.
        If Regex.Replace(nieuw, "<[^>]+>|&nbsp;|\s", "") = "" Then nieuw = ""
        Return nieuw
    End Function


    ' ============================================================
    ' Vorige versies terugzetten
    ' ============================================================
    Private Async Function VersiesAsync() As Task
        Dim versies As List(Of LayoutVersie)
        Try
            ' History is looked up by HuidigeSleutel(); a failure shows the error text and ends
            ' the action.
            versies = Await _diensten.Huisstijlen.HistoriekAsync(HuidigeSleutel())
        Catch ex As Exception
            _melding.Text = Vt("Vorige versies laden lukte niet: ") & ex.Message
            Return
        End Try
        If versies.Count = 0 Then
            Await Dialoog.VraagAsync(Me, "Vorige versies", "Er zijn nog geen vorige versies: die ontstaan elke keer je iets anders bewaart.", "OK")
            Return
        End If
        Dim lijst As New ListBox() With {.MaxHeight = 360, .SelectionMode = SelectionMode.Single}
        ' Row order follows versies, so lijst.SelectedIndex indexes versies directly in the later
        ' lookups. An empty Door shows as "?".
        lijst.ItemsSource = versies.Select(Function(v) $"{v.Op:dd/MM/yyyy HH:mm}  ·  {If(v.Door <> "", v.Door, "?")}  ·  {v.Samenvatting}").ToList()
        ' The first entry is preselected, so Terugzetten works without a click.
        lijst.SelectedIndex = 0
        Dim inhoud As New StackPanel() With {.Spacing = 8}
        inhoud.Children.Add(Kaart.CreateTextBlock("Zoals het was vóór elke keer bewaren (de recentste bovenaan). Terugzetten zet die versie in het scherm; met Bewaren geldt ze weer.", "Muted"))
        inhoud.Children.Add(lijst)
        Dim keuze = Await Dialoog.ToonAsync(Me, "Vorige versies", inhoud, 720, New String() {"Annuleren", "Terugzetten"})
        If Not (keuze <> 1 OrElse lijst.SelectedIndex < 0) Then
            Dim oud = Await _diensten.Huisstijlen.VersieAsync(versies(lijst.SelectedIndex).Id)
            ' If VersieAsync returns Nothing, the screen stays unchanged and no message is set.
            If oud IsNot Nothing Then
                _laden = True
                _stijl = oud
                ' With a company context (_bedrijfId > 0), PerBedrijf is cleared on the restored
                ' style and _eigenVoorBedrijf is checked before Zet runs.
                If _bedrijfId > 0 Then
                    _stijl.PerBedrijf = Nothing
                    _eigenVoorBedrijf.IsChecked = True
                End If
                Zet()
                ToonContext()
                ' _laden is reset before _gewijzigd is set explicitly, so the restored state
                ' counts as an unsaved change.
                _laden = False
                _gewijzigd = True
                Vernieuw(0)
                _melding.Text = VtF($"De versie van {versies(lijst.SelectedIndex).Op:dd/MM/yyyy HH:mm} staat in het scherm. Druk op Bewaren om ze te gebruiken.")
            End If
        End If
    End Function

    Private Async Function StandaardHerstellenAsync() As Task
        Dim keuze = Await Dialoog.VraagAsync(Me, "Standaard herstellen", "Kop, kolommen, onderdelen, marges, ontwerp, kleur, letters en een eigen sjabloon gaan terug naar de standaard. Logo, briefpapier en teksten blijven. Pas bij Bewaren geldt het.", "Annuleren", "Herstellen")
        If keuze = 1 Then
            ' The current values are read before _stijl is replaced; they supply the properties
            ' that survive the reset.
            Dim oud = Lees()
            ' Only Gebruiken, Logo, the three Briefpapier properties, Aanhef, Slottekst,
            ' Voettekst, Vertalingen and PerBedrijf are carried over. Every other property takes
            ' its Huisstijl default, which matches the list in the confirmation text.
            Dim nieuw = New Huisstijl() With {.Gebruiken = oud.Gebruiken, .Logo = oud.Logo, .Briefpapier = oud.Briefpapier, .BriefpapierBoven = oud.BriefpapierBoven, .BriefpapierOnder = oud.BriefpapierOnder,
                                              .Aanhef = oud.Aanhef, .Slottekst = oud.Slottekst, .Voettekst = oud.Voettekst, .Vertalingen = oud.Vertalingen, .PerBedrijf = oud.PerBedrijf}
            _laden = True
            _stijl = nieuw
            ' Unlike a restored version, a reset does not call ToonContext.
            Zet()
            _laden = False
            _gewijzigd = True
            Vernieuw(0)
            _melding.Text = "De standaard staat in het scherm. Druk op Bewaren om ze te gebruiken."
        End If
    End Function

End Class
