Option Strict On
Option Explicit On

Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Interactivity
Imports Avalonia.Layout
Imports Avalonia.Media
Imports System.Globalization
Imports PrivoNix.Aanmelding

#Region "Namespace PrivoNix.App"

''' <summary>
''' De knoppen en vinkjes die materiaal van een leveringsbon, werkbon of factuur van of
''' terug naar de voorraad boeken: de bevestiging, de vertaalde antwoord-tekst, en de
''' vinkjes die bij het bewaren afboeken.
''' </summary>
Public Module Voorraadactie

    ''' <summary>
    ''' De instelling (bestand en sectie) waarin een document z'n vinkje bewaart. Werkbon
    ''' staat bij de werkbonnen, de andere documenten bij de leveringen.
    ''' </summary>
    Private Function Instelling(document As Documenten.VoorraadDocument) As (Bestand As String, Sectie As String)
        ' Each document kind keeps its own choice under the key "BookStock". Only the work order
        ' has its own file.
        If document = Documenten.VoorraadDocument.Werkbon Then Return ("WorkdocSettings.xml", "FWorkDoc")
        Return ("DeliverySettings.xml", "FInvoice")
    End Function

    ''' <summary>
    ''' Het vinkje dat bij elk bewaren het materiaal dat nog niet van de voorraad komt
    ''' afboekt. De keuze wordt in de gebruikersinstellingen onthouden.
    ''' </summary>
    Public Function AutomatischVinkje(diensten As Diensten, document As Documenten.VoorraadDocument) As CheckBox
        Return Vinkje(diensten, Instelling(document), "Voorraad afboeken bij bewaren",
            "Aan: bij elk bewaren gaat het materiaal dat nog niet van de voorraad komt er " &
            "meteen af (een retour-leveringsbon boekt bij). Een ander aantal op een " &
            "afgeboekte lijn boekt het verschil. Je keuze wordt onthouden, ook voor TALTENIX.")
    End Function

    ''' <summary>
    ''' Het vinkje in een factuur: bij een creditnota haalt het terug in de voorraad wat de
    ''' gecrediteerde factuur afboekte, anders boekt het bij elk bewaren het materiaal van
    ''' de voorraad af. Zonder een van de rechten verdwijnt het vinkje van het scherm.
    ''' </summary>
    Public Function FactuurVinkje(diensten As Diensten, soort As Documenten.FactuurSoort) As CheckBox
        Const Instelling As String = "InvoiceSettings.xml"
        Const Sectie As String = "FInvoice"
        Dim creditnota As Boolean = soort = Documenten.FactuurSoort.Creditnota
        ' Invoices and credit notes read and write the same file, section and key, so turning the
        ' box on for one turns it on for the other.
        Return Vinkje(diensten, (Instelling, Sectie),
            If(creditnota, "Voorraad terugboeken bij bewaren",
               "Voorraad afboeken bij bewaren (rechtstreekse verkoop)"),
            If(creditnota,
               "Aan: wat de gecrediteerde factuur van de voorraad haalde, komt terug in de " &
               "voorraad. Een creditnota voor een prijscorrectie raakt de voorraad niet.",
               "Aan: materiaal op deze factuur gaat van de voorraad, behalve artikels die " &
               "uit een leveringsbon of werkbon kwamen (die zijn daar al afgeboekt). Een " &
               "ander aantal of een verwijderde lijn wordt altijd verrekend. Je keuze wordt " &
               "onthouden."))
    End Function

    ''' <summary>Bouwt een zelf-bewarend afboek-vinkje; <paramref name="i"/> is de instelling.</summary>
    Private Function Vinkje(
        diensten As Diensten,
        i As (Bestand As String, Sectie As String),
        tekst As String,
        uitleg As String) As CheckBox

        ' With no stored choice the box starts unchecked. It only shows with right 54 or 55 at
        ' Wijzigen level.
        Dim vak = New CheckBox() With {
            .Content = tekst,
            .IsChecked = TaltenixGebruikersinstellingen.Lees(i.Bestand, i.Sectie, "BookStock", False, "UserSettings"),
            .IsVisible = diensten.Mag(54, Toegang.Wijzigen) OrElse
                diensten.Mag(55, Toegang.Wijzigen)
        }
        ToolTip.SetTip(vak, uitleg)
        ' Elke wijziging meteen in de instellingen bewaren.
        AddHandler vak.IsCheckedChanged, Sub(s, e)
            ' A failed write of the setting is ignored. The checkbox keeps its new state for this
            ' session, but it reverts next time.
            Try
                TaltenixGebruikersinstellingen.Zet(i.Bestand, i.Sectie, "BookStock", vak.IsChecked.GetValueOrDefault())
            Catch
            End Try
        End Sub
        Return vak
    End Function

    ''' <summary>De knop “Restant naar voorraad…” voor een verkoopdocument.</summary>
    Public Function RestantActie(
        diensten As Diensten,
        document As Documenten.VoorraadDocument,
        opnieuw As Func(Of String, Control)) As Bronactie

        ' After success the screen is rebuilt through opnieuw with this document's number.
        Return New Bronactie With {
            .Tekst = "Restant naar voorraad…",
            .Uitleg = "Wat van een materiaallijn niet doorgeboekt (gefactureerd) is, gaat " &
                "terug naar de voorraad: naar de plaats waar het vandaan kwam, anders naar " &
                "de standaardlocatie van het artikel. Zoals Restant naar voorraad in " &
                "TALTENIX.",
            .Actie = Function(vanaf As Control, doc As Documenten.Verkoopdocument) _
                RestantAsync(vanaf, diensten, document, doc.Nummer, Function() opnieuw(doc.Nummer))}
    End Function

    ''' <summary>
    ''' Na het bewaren: staat het vinkje aan, dan dit document van de voorraad afboeken.
    ''' Retourneert een bevinding voor de balk — het bewaren zelf is dan al wel gelukt.
    ''' </summary>
    Public Async Function NaBewarenAsync(
        diensten As Diensten,
        vinkje As CheckBox,
        document As Documenten.VoorraadDocument,
        nummer As String) As Task(Of String)

        ' A hidden checkbox means the user has neither stock right, so nothing is booked even if
        ' the stored setting is on. Without a number there is no saved document to book.
        If vinkje Is Nothing OrElse Not vinkje.IsVisible OrElse
           Not vinkje.IsChecked.GetValueOrDefault() OrElse nummer = "" Then Return ""
        Try
            Dim voorstel = Await diensten.Voorraad.VoorstelAsync(document, nummer)
            ' With nothing to book, no booking call is made and no message is returned.
            If voorstel.Count = 0 Then Return ""
            Dim afboeking = Await diensten.Voorraad.AfboekenAsync(document, nummer)
            ' Item2 carries the error text, and an empty string means success. The save has
            ' already gone through, so a failure only becomes a message for the bar.
            If afboeking.Item2 <> "" Then Return VtF($" Voorraad afboeken lukte niet: {afboeking.Item2}.")
            Dim nietVanVoorraad = voorstel.Where(Function(l) l.LocatieId = 0).ToList()
            ' This is counted from the proposal before booking. For example, 5 lying, 2 reserved
            ' and 4 needed gives 3 < 4, so the line counts as short. Lines without a location are
            ' left out because they are not booked.
            Dim tekort = voorstel.Where(Function(l) l.LocatieId <> 0 AndAlso
                l.Beschikbaar - l.Gereserveerd < l.Aantal).Count()
            ' Item1 is the number of booked lines. Zero or less adds no text.
            Dim betaling = If(afboeking.Item1 <= 0, "",
                VtF($" {afboeking.Item1} materiaallijn(en) van de voorraad afgeboekt") &
                If(tekort > 0, VtF($" (bij {tekort} lag er te weinig: die voorraad staat nu negatief)"), "") & ".")
            ' At most five lines are named, by article code or by description when the code is
            ' empty, and " …" marks that more exist.
            Dim resterend = If(nietVanVoorraad.Count <= 0, "",
                VtF($" Niet van de voorraad (ligt nergens in voorraad): {String.Join(", ", nietVanVoorraad.Select(Function(l) If(l.Artikelcode <> "", l.Artikelcode, l.Omschrijving)).Take(5))}") &
                If(nietVanVoorraad.Count > 5, " …", "") & ".")
            Return betaling & resterend
        Catch ex As Exception
            ' Any exception becomes a message rather than escaping, because the save it follows
            ' has already succeeded. Every message starts with a space so it can be appended to
            ' the save message.
            Return Vt(" Voorraad afboeken lukte niet: ") & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' De knop “Voorraad afboeken…” op een leveringsbon of werkbon: bevestig (een werkbon
    ''' kan ook reserveren), voer uit en rapporteer. Gereserveerde stukken komen op de
    ''' picklijst en gaan pas bij het picken van de voorraad.
    ''' </summary>
    Public Async Function AfboekenAsync(
        vanaf As Control,
        diensten As Diensten,
        document As Documenten.VoorraadDocument,
        nummer As String,
        opnieuw As Func(Of Control)) As Task(Of (Bevinding As String, Naartoe As Control))

        ' When there is nothing to book, no dialog opens.
        Dim voorstel = Await diensten.Voorraad.VoorstelAsync(document, nummer)
        If voorstel.Count = 0 Then
            Return ("Er is geen materiaal meer af te boeken: alles komt al van de voorraad (of er " &
                    "staat geen materiaal op).", Nothing)
        End If
        Dim lijst = New StackPanel With {.Spacing = 4}
        For Each l In voorstel
            Dim rij = New Grid With {
                .ColumnDefinitions = New ColumnDefinitions("*,Auto,Auto")}
            ' Twee regels voor het artikel: wat en waar.
            Dim circleInfo = New StackPanel()
            circleInfo.Children.Add(New TextBlock With {
                .Text = l.Omschrijving, .TextTrimming = Media.TextTrimming.CharacterEllipsis,
                .FontWeight = FontWeight.SemiBold})
            circleInfo.Children.Add(New TextBlock With {
                .Text = l.Artikelcode & "  ·  " &
                    If(l.LocatieId = 0,
                        Vt("ligt nergens in voorraad: blijft staan"),
                        l.Locatie & If(l.Positie <> "", " " & l.Positie, "")),
                .FontSize = 11, .Foreground = Thema.Borstel("#5F6773")})
            rij.Children.Add(circleInfo)
            ' Het aantal dat van de voorraad gaat.
            Dim aantal = New TextBlock With {
                .Text = l.Aantal.ToString("0.##", CultureInfo.CurrentCulture),
                .FontWeight = FontWeight.SemiBold,
                .Margin = New Thickness(12, 0), .VerticalAlignment = VerticalAlignment.Center}
            Grid.SetColumn(aantal, 1)
            rij.Children.Add(aantal)
            ' Wat vrij is, en wat er ligt als een deel al gereserveerd is.
            Dim vrij = New TextBlock With {
                .Text = VtF($"vrij: {l.Vrij.ToString("0.##", CultureInfo.CurrentCulture)}") &
                    If(l.Gereserveerd > 0, VtF($" (ligt {l.Beschikbaar.ToString("0.##", CultureInfo.CurrentCulture)})"), ""),
                .Width = 140, .VerticalAlignment = VerticalAlignment.Center, .FontSize = 12,
                .Foreground = Thema.Borstel(If(l.Tekort, "#B42318", "#5B6470"))}
            Grid.SetColumn(vrij, 2)
            rij.Children.Add(vrij)
            lijst.Children.Add(rij)
        Next
        ' Shortage here comes from the line's Tekort flag. Lines without a location are not
        ' booked, so they are not counted.
        Dim tekort = voorstel.Where(Function(l) l.LocatieId <> 0 AndAlso l.Tekort).Count()
        Dim uitleg = Kaart.CreateTextBlock(
            String.Concat(VtF($"{voorstel.Where(Function(l) l.LocatieId <> 0).Count()} lijn(en) gaan van de voorraad: van de locatie hierboven (de bestelwagen van de technieker, de voorkeurslocatie, of waar er het meest ligt). "),
                If(voorstel.Any(Function(l) l.LocatieId = 0), Vt("Wat nergens in voorraad ligt, blijft staan. "), ""),
                If(tekort > 0, VtF($"Bij {tekort} lijn(en) is er te weinig vrij (vrij = wat er ligt min wat al gereserveerd is). "), ""),
                If(document = Documenten.VoorraadDocument.Werkbon,
                    Vt("Reserveren: de stukken liggen apart voor deze werkbon en komen op " &
                    "de picklijst (tabblad Picken bij de werkbonnen); van de voorraad " &
                    "gaan ze pas bij het picken. "), ""),
                Vt("Verwijder je later een lijn, dan gaat de voorraad of de reservatie terug.")),
            "Muted")
        uitleg.TextWrapping = Media.TextWrapping.Wrap
        Dim inhoud = New StackPanel With {.Spacing = 10, .Width = 600}
        inhoud.Children.Add(New ScrollViewer With {.Content = lijst, .MaxHeight = 380})
        inhoud.Children.Add(uitleg)
        ' Een werkbon kan ook reserveren; in alle andere documenten is er enkel afboeken.
        Dim knoppen() As String = If(document = Documenten.VoorraadDocument.Werkbon,
            {"Annuleren", "Reserveren", "Afboeken"}, {"Annuleren", "Afboeken"})
        ' The result is an index into knoppen. 0 (Annuleren) or anything below it returns without
        ' change.
        Dim keuze = Await Dialoog.ToonAsync(vanaf, "Voorraad", inhoud, 700, knoppen)
        If keuze <= 0 Then Return ("", Nothing)

        ' Index 1 means Reserveren only on a work order. On every other document index 1 is
        ' Afboeken, so the document check is required.
        Dim reserveren = (document = Documenten.VoorraadDocument.Werkbon AndAlso keuze = 1)
        ' Both calls return (number of lines, error text).
        Dim uitkomst = If(reserveren,
            Await diensten.Voorraad.ReserverenAsync(nummer),
            Await diensten.Voorraad.AfboekenAsync(document, nummer))
        If uitkomst.Item2 <> "" Then
            Return (Vt(If(reserveren, "Niet gereserveerd: ", "Niet afgeboekt: ")) & uitkomst.Item2 & ".",
                    Nothing)
        End If
        Await Dialoog.VraagAsync(vanaf,
            If(reserveren, "Gereserveerd", "Afgeboekt"),
            If(reserveren,
               VtF($"{uitkomst.Item1} lijn(en) gereserveerd. Ze staan nu op de picklijst."),
               VtF($"{uitkomst.Item1} lijn(en) van de voorraad afgeboekt.")),
            {"Sluiten"})
        ' Only on success is a fresh screen returned. On failure Nothing keeps the current one.
        Return ("", opnieuw())
    End Function

    ''' <summary>
    ''' De knop “Restant naar voorraad…”: bevestig met wat en waarheen (per lijn), zet het
    ''' door en herlaad dit scherm. Het al-gefactureerde deel van een lijn blijft; het
    ''' niet-gefactureerde deel gaat terug naar de plaats waar het vandaan kwam.
    ''' </summary>
    Public Async Function RestantAsync(
        vanaf As Control,
        diensten As Diensten,
        document As Documenten.VoorraadDocument,
        nummer As String,
        opnieuw As Func(Of Control)) As Task(Of (Bevinding As String, Naartoe As Control))

        ' This action checks the stock rights itself and refuses without either one.
        If Not diensten.Mag(54, Toegang.Wijzigen) AndAlso
           Not diensten.Mag(55, Toegang.Wijzigen) Then
            Return ("Je hebt geen recht om de voorraad te wijzigen.", Nothing)
        End If
        Dim voorstel = Await diensten.Voorraad.RestantVoorstelAsync(document, nummer)
        If voorstel.Count = 0 Then
            Return ("Er is geen restant: elk materiaal is volledig doorgeboekt (gefactureerd), " &
                    "of wacht nog op een levering of reservatie.", Nothing)
        End If
        ' Up to two decimals in the user's culture. For example, 3 becomes "3", and 1.256 becomes
        ' "1.26" or "1,26".
        Dim q As ValueReader(Of Double, String) = Function(v As Double) v.ToString("0.##", CultureInfo.CurrentCulture)
        Dim lijst = New StackPanel With {.Spacing = 4}
        For Each l In voorstel
            Dim rij = New Grid With {.ColumnDefinitions = New ColumnDefinitions("*,Auto")}
            ' Meteen zichtbaar hoe het deels gefactureerd is én waarheen het restant gaat; een
            ' lijn zonder voorraadlocatie valt op (rood).
            Dim circleInfo = New StackPanel()
            circleInfo.Children.Add(New TextBlock With {.Text = l.Omschrijving,
                .TextTrimming = Media.TextTrimming.CharacterEllipsis, .FontWeight = FontWeight.SemiBold})
            ' A line that is already invoiced keeps its quantity. Otherwise the line quantity
            ' drops to what was invoiced, often 0.
            Dim deel = If(l.IsDoorgeboekt,
                VtF($"{q(l.Doorgeboekt)} van {q(l.Aantal)} doorgeboekt; de lijn blijft zo"),
                VtF($"niet doorgeboekt: de lijn gaat van {q(l.Aantal)} naar {q(l.Doorgeboekt)}"))
            ' A line without a stock location is flagged here and coloured red below.
            Dim waar = If(l.LocatieId = 0, Vt("geen voorraadlocatie!"),
                Vt(If(l.VanVoorraad, "terug naar ", "naar ")) & l.Locatie &
                If(l.Positie <> "", " " & l.Positie, ""))
            circleInfo.Children.Add(New TextBlock With {
                .Text = $"{l.Artikelcode}  ·  {deel}  ·  {waar}",
                .FontSize = 11, .TextWrapping = Media.TextWrapping.Wrap,
                .Foreground = Thema.Borstel(If(l.LocatieId = 0, "#B42318", "#5F6773"))})
            rij.Children.Add(circleInfo)
            ' The plus sign marks the remainder as coming into stock.
            Dim restant = New TextBlock With {.Text = "+" & q(l.Restant), .FontWeight = FontWeight.SemiBold,
                .Margin = New Thickness(12, 0, 0, 0), .VerticalAlignment = VerticalAlignment.Center}
            Grid.SetColumn(restant, 1)
            rij.Children.Add(restant)
            lijst.Children.Add(rij)
        Next
        Dim uitleg = Kaart.CreateTextBlock(
            String.Concat(VtF($"{voorstel.Count} lijn(en): het restant (rechts) komt in de voorraad, met deze {Vt(If(document = Documenten.VoorraadDocument.Werkbon, "werkbon", "leveringsbon"), "aantal")} als document. "),
            Vt("Een lijn die al (deels) gefactureerd is, blijft zoals ze is; er komt daarna niets " &
               "meer van. Een lijn die nog niet gefactureerd is, houdt enkel wat al doorgeboekt " &
               "was (meestal 0): wat er staat, komt dus terug.")),
            "Muted")
        uitleg.TextWrapping = Media.TextWrapping.Wrap
        Dim inhoud = New StackPanel With {.Spacing = 10, .Width = 600}
        inhoud.Children.Add(New ScrollViewer With {.Content = lijst, .MaxHeight = 380})
        inhoud.Children.Add(uitleg)
        Dim keuze = Await Dialoog.ToonAsync(vanaf, "Restant naar voorraad", inhoud, 700,
            {"Annuleren", "Naar de voorraad"})
        ' Only an explicit "Naar de voorraad" (index 1) goes on. Any other result cancels.
        If keuze <> 1 Then Return ("", Nothing)
        Dim uitkomst = Await diensten.Voorraad.RestantNaarVoorraadAsync(document, nummer)
        If uitkomst.Item2 <> "" Then
            Return (Vt("Niet naar de voorraad: ") & uitkomst.Item2 & ".", Nothing)
        End If
        Await Dialoog.VraagAsync(vanaf, "Naar de voorraad",
            VtF($"Het restant van {uitkomst.Item1} lijn(en) staat terug in de voorraad."),
            {"Sluiten"})
        ' The reloaded screen shows the reduced lines.
        Return ("", opnieuw())
    End Function

End Module

#End Region
