' Lets the user move selected lines from one work order to another open work order through a
' single dialog. The work order is fetched again by number, and each early return hands back a
' message with no view. Each line gets a checkbox that is disabled when the line is posted
' elsewhere or reserved. The targets come from the service and fill a list box that a text filter
' narrows. The dialog repeats until the user cancels or the service move succeeds, and success
' returns a message plus a view of either the target or this work order.
Imports Avalonia.Controls
Imports Avalonia.Media
Imports PrivoNix.Documenten

Public Module WerkbonVerplaatsen

''' <summary>
''' Belgian Dutch formatting for quantities, so 2.5 with "0.##" shows as "2,5" and 3.00 as "3".
''' </summary>
Private ReadOnly Be As Globalization.CultureInfo = Globalization.CultureInfo.GetCultureInfo("nl-BE")

''' <summary>
''' Verplaatst gekozen lijnen van deze werkbon naar een andere open werkbon:
''' een dialoog met checkboxes per (verplaatsbare) lijn en het doelwerkbon-
''' keuzevenster. Geeft (gebruikersmelding, bij succes de view op de doelwerkbon
''' of op deze werkbon) terug; een lege melding wil zeggen: geannuleerd,
''' niets te melden.
''' </summary>
Public Async Function VerplaatsAsync(vanaf As Control, diensten As Diensten, doc As Verkoopdocument) As Task(Of (String, Control))
    ' The work order is looked up again, so a deleted or locked work order is caught before
    ' anything is shown.
    Dim werkbon = Await diensten.Werkbonnen.HaalAsync(doc.Nummer)
    If werkbon Is Nothing Then Return ("De werkbon bestaat niet meer.", Nothing)
    If werkbon.IsGeblokkeerd Then Return ("De werkbon is vergrendeld.", Nothing)

    ' Only lines with a sequence number above zero are offered, because the move works by those
    ' numbers.
    Dim lijnen = werkbon.Lijnen.Where(Function(l) l.Volgnr > 0).ToList
    If lijnen.Count = 0 Then Return ("Deze werkbon heeft geen lijnen.", Nothing)

    ' de andere open werkbonnen, die van dezelfde klant eerst
    Dim doelen = Await diensten.Werkbonnen.VerplaatsDoelenAsync(doc.Nummer)
    If doelen.Count = 0 Then Return ("Er is geen andere open werkbon om naar te verplaatsen.", Nothing)

    Dim checks As New List(Of (DocumentLijn, CheckBox))
    Dim lijst As New StackPanel With {.Spacing = 2}
    For Each l As DocumentLijn In lijnen
        ' reeds doorgeboekt op een leveringsbon/factuur/project: blijft staan
        ' gereserveerd: blijft staan; de reservatie hangt aan deze werkbon
        Dim blokkade = If(l.IsDoorgeboekt, "doorgeboekt", If(l.IsGereserveerd, "gereserveerd", ""))
        Dim omsch = If(l.IsUren,
            VtF($"Uren · {Fmt.Datum(l.Datum)} · {l.WerknemerNaam} · {l.Aantal.ToString("0.##", be)} u") +
            If(l.Toelichting <> "", $" · {l.Toelichting}", ""),
            If(l.IsTekstlijn, l.Omschrijving,
               $"{l.Aantal.ToString("0.##", be)} × {If(l.Artikelcode <> "", l.Artikelcode & " ", "")}{l.Omschrijving}"))
        Dim tekst = omsch & If(blokkade <> "", VtF($"  ({Vt(blokkade)}: kan niet mee)"), "")
        ' A blocked line gets a disabled checkbox, so it can never end up in the selection that is
        ' sent to the service.
        Dim cb As New CheckBox With {.Content = New TextBlock With {.Text = tekst, .TextTrimming = TextTrimming.CharacterEllipsis},
                                     .IsEnabled = blokkade = ""}
        If blokkade = "gereserveerd" Then ToolTip.SetTip(cb, "De reservatie hangt aan deze werkbon. Haal ze eerst weg met de knop Voorraad….")
        If blokkade = "doorgeboekt" Then ToolTip.SetTip(cb, "Deze lijn staat al op een leveringsbon, factuur of project. Verwijder eerst de doorboeking (⚙).")
        lijst.Children.Add(cb)
        ' Each line is paired with its checkbox, so the checked boxes can be mapped back to their
        ' lines after the dialog closes.
        checks.Add((l, cb))
    Next

    Dim filter As New TextBox With {.Watermark = "Zoek op nummer, klant, gemeente of omschrijving"}
    Dim keuze As New ListBox With {.MaxHeight = 220}
    ' Rebuilds the target list on every call, matching the trimmed filter case-insensitively
    ' anywhere in number, client, municipality and description, and showing at most 100 entries;
    ' an empty filter shows them all.
    Dim vul = Sub()
        Dim zoekterm = If(filter.Text, "").Trim
        keuze.ItemsSource = doelen.Where(Function(x) zoekterm = "" OrElse
            (x.Nummer & " " & x.Klant & " " & x.Gemeente & " " & x.Beschrijving).IndexOf(zoekterm, StringComparison.OrdinalIgnoreCase) >= 0).
            Select(Function(x) New ListBoxItem With {.Tag = x.Nummer,
                .Content = New TextBlock With {.Text =
                    $"{x.Nummer} · {Fmt.Datum(x.Datum)} · {x.Klant}" &
                    If(x.Gemeente <> "", $", {x.Gemeente}", "") &
                    If(x.Beschrijving <> "", $" · {x.Beschrijving.Replace(vbCr, " ").Replace(vbLf, " ")}", "") &
                    If(x.IsAfgewerkt, Vt(" (afgewerkt)"), ""), .TextTrimming = TextTrimming.CharacterEllipsis}}).
            Take(100).ToList
    End Sub
    AddHandler filter.TextChanged, Sub(s, e) vul()
    ' The first fill runs here because the TextChanged handler only fires on later edits.
    vul()

    Dim inhoud As New StackPanel With {.Spacing = 8}
    inhoud.Children.Add(Kaart.CreateTextBlock("Welke lijnen?", "FieldLabel"))
    inhoud.Children.Add(New ScrollViewer With {.Content = lijst, .MaxHeight = 220})
    inhoud.Children.Add(Kaart.CreateTextBlock("Naar welke werkbon? (die van dezelfde klant staan bovenaan)", "FieldLabel"))
    inhoud.Children.Add(filter)
    inhoud.Children.Add(keuze)
    Dim uitleg = Kaart.CreateTextBlock("De lijnen krijgen de btw en ‘factureren’ van die werkbon. Het totaal van beide werkbonnen wordt herrekend.", "Muted")
    uitleg.TextWrapping = TextWrapping.Wrap
    inhoud.Children.Add(uitleg)

    ' The same controls are shown again on each pass, so after an error the user's ticks and
    ' choice are still there.
    While True
        ' Any result other than 1 counts as a cancel and returns an empty message.
        If Await Dialoog.ToonAsync(vanaf, VtF($"Lijnen van werkbon {doc.Nummer} naar een andere werkbon"), inhoud, 760, "Annuleren", "Verplaatsen") <> 1 Then Return ("", Nothing)

        Dim geselecteerd = checks.Where(Function(x) x.Item2.IsChecked.GetValueOrDefault).Select(Function(x) x.Item1).ToList
        Dim doelNr = TryCast(TryCast(keuze.SelectedItem, ListBoxItem)?.Tag, String)
        ' An empty message means all checks passed; otherwise it holds the reason the move stops.
        Dim [stop] As String = If(geselecteerd.Count = 0, "Vink eerst de lijnen aan die mee moeten.",
                 If(doelNr Is Nothing, "Kies de werkbon waar ze naartoe gaan.", ""))
        If [stop] = "" Then
            ' Hour lines and other lines are sent as separate lists of sequence numbers; an empty
            ' returned string is treated as success.
            [stop] = Await diensten.Werkbonnen.VerplaatsLijnenAsync(doc.Nummer, doelNr,
                geselecteerd.Where(Function(l) Not l.IsUren).Select(Function(l) l.Volgnr),
                geselecteerd.Where(Function(l) l.IsUren).Select(Function(l) l.Volgnr))
        End If
        If [stop] = "" Then
            Dim keer = Await Dialoog.VraagAsync(vanaf, "Verplaatst",
                VtF($"{geselecteerd.Count} lijn{VerkoopTaal.PluralSuffix(geselecteerd.Count, "en")} staan nu op werkbon {doelNr}."),
                "Hier blijven", VtF($"Werkbon {doelNr} openen"))
            ' A result of 1 (open the target) returns a view of the target work order; otherwise
            ' the view shows this work order.
            Return (VtF($"{geselecteerd.Count} lijn{VerkoopTaal.PluralSuffix(geselecteerd.Count, "en")} verplaatst naar werkbon {doelNr}."),
                    VerkoopdocumentView.Werkbon(diensten, If(keer = 1, doelNr, doc.Nummer)))
        End If
        ' The failure is shown, and the loop then reopens the move dialog.
        Await Dialoog.VraagAsync(vanaf, "Niet verplaatst", [stop], "OK")
    End While
End Function

End Module
