Imports Avalonia
Imports Avalonia.Controls

''' <summary>"Prijzen bijwerken" uit een prijsafspraak (met of zonder nummer): eerst een voorvertoning
''' (diff oude prijs → nieuwe prijs per lijn, met de prijsbron), dan pas echt updaten. False wanneer
''' er niets te doen is of de vraag afgebroken wordt – het scherm blijft dan staan zoals het is.</summary>
Public Module PrijsafspraakBijwerken
    ''' <summary>
    ''' This runs in two passes. The call with False only builds the preview list, and the call
    ''' with True applies it. The result is True only after applying.
    ''' </summary>
    Public Async Function ToonAsync(vanaf As Control, d As Diensten, nummer As String) As Task(Of Boolean)
        Dim wijzigingen = Await d.Prijsafspraken.PrijzenBijwerkenAsync(nummer, False)
        Dim verandert = wijzigingen.Where(Function(w) w.Verandert).ToList()
        ' Lines are sorted by the text prefix of Reden, so these strings must match what
        ' PrijzenBijwerkenAsync writes. What remains after excluding "vaste prijs" and "al
        ' juist" is counted as lines without a price.
        Dim permanent = wijzigingen.Where(Function(w) w.Reden.StartsWith("vaste prijs")).Count()
        Dim onveranderd = wijzigingen.Where(Function(w) Not w.Verandert AndAlso Not w.Reden.StartsWith("vaste prijs") AndAlso w.Reden <> "al juist").ToList()
        ' Maar ook zeggen wat er bewust bij blijft: een vaste prijs overleeft – ook deze knop; en een
        ' artikel zonder prijsbron in de bron heeft straks nog steeds geen prijs.
        Dim bleef = VtF($"{permanent} vaste prijs/prijzen blijven") & If(onveranderd.Count > 0, VtF($"; {onveranderd.Count} artikel(s) zonder prijs of niet meer bestaand blijven ook zoals ze zijn"), "") & "."
        ' With nothing to change, only a message is shown and no update call is made. An empty
        ' list means no articles at all.
        If verandert.Count = 0 Then
            Await Dialoog.VraagAsync(vanaf, "Prijzen bijwerken",
                If(wijzigingen.Count = 0, "Er staan nog geen artikels in een prijsafspraak.", VtF($"Niets te doen: de {wijzigingen.Count} prijzen kloppen al met de artikels. {bleef}")), "Sluiten")
            Return False
        End If
        Dim lijst = New DataGrid With {.AutoGenerateColumns = False, .IsReadOnly = True, .MaxHeight = 420}
        lijst.ItemsSource = verandert
        ' An empty or Nothing nummer covers every agreement, so the agreement number and
        ' customer columns are needed.
        If String.IsNullOrEmpty(nummer) Then
            lijst.Columns.Add(Kolom.Tekst(Vt("Afspraak", "prijsafspraak"), "Nummer", 100, 0, Nothing))
            lijst.Columns.Add(Kolom.Lang("Klant", "Klant", 140, Nothing, 1, False))
        End If
        lijst.Columns.Add(Kolom.Tekst("Code", "Artikelcode", 110, 0, Nothing))
        lijst.Columns.Add(Kolom.Lang("Omschrijving", "Omschrijving", 180, Nothing, 2, False))
        lijst.Columns.Add(Kolom.Tekst("Basis", "Basis", 110, 0, Nothing))
        lijst.Columns.Add(Kolom.Rechts("Nu", "OudePrijs", "{0:#,##0.00##}", 90, False))
        lijst.Columns.Add(Kolom.Rechts("Wordt", "NieuwePrijs", "{0:#,##0.00##}", 90, False))
        ' Positive values get "+", negative ones the Unicode minus, zero shows "0". For
        ' example 12.34 becomes "+12.3 %".
        lijst.Columns.Add(Kolom.Rechts("Verschil", "VerschilPct", "{0:+0.0;−0.0;0} %", 85, False))
        Dim inhoud = New StackPanel With {.Spacing = 8}
        Dim uitleg = Kaart.CreateTextBlock(VtF($"De prijzen komen opnieuw uit de artikels (adviesprijs of verkoopprijs 1–3, min de korting van de lijn of van de kortingsgroep). {bleef}"), "Muted")
        uitleg.TextWrapping = Media.TextWrapping.Wrap
        inhoud.Children.Add(uitleg)
        inhoud.Children.Add(lijst)
        If Await Dialoog.ToonAsync(vanaf, VtF($"Prijzen bijwerken: {verandert.Count} van {wijzigingen.Count} lijnen veranderen"), inhoud, 920, "Annuleren", "Bijwerken") <> 1 Then Return False
        ' Only nummer is passed; the previewed list is not handed to this call.
        Await d.Prijsafspraken.PrijzenBijwerkenAsync(nummer, True)
        Return True
    End Function
End Module
