' Prepares the sales document screen and swaps in a new customer. LaadAsync first loads the lookup
' lists. It then either starts a new document, through the customer picker or a preset customer,
' or fetches an existing one by number, sets the save permission and fills the screen.
' KlantGekozenAsync builds a fresh document for the chosen customer and carries over the current
' lines, reference, chosen number and a hand-set language. It can then offer HerrekenLijnenAsync
' to reprice article lines under the new pricing rule. Failures end up as messages, not
' exceptions.
Imports Avalonia.Controls
Imports Avalonia.Layout
Imports Avalonia.Media
Imports PrivoNix.Aanmelding
Imports PrivoNix.Documenten
Imports PrivoNix.Relaties

Partial Public Class VerkoopdocumentView
    Inherits UserControl
    Implements IHerkenbaar

    Private Async Function LaadAsync() As Task
        Try
            Await _bron.LaadLijstenAsync()
            _lijstenGeladen = True
            ' The status list puts a "(geen)" entry with value 0 in front of the loaded statuses,
            ' so it can only be built after LaadLijstenAsync.
            Me.FindControl(Of ComboBox)("CmbStatus").ItemsSource = (New List(Of Relaties.Keuze) From {New Relaties.Keuze With {.Waarde = 0, .Tekst = "(geen)"}}).Concat(_bron.Statussen).ToList

            ' An empty number means a new document that has not been saved yet.
            If _nummer = "" Then
                _magBewaren = _diensten.Mag(_bron.MenuId, Toegang.Toevoegen)
                Me.FindControl(Of Grid)("Inhoud").IsVisible = True
                Me.FindControl(Of TextBlock)("TxtTitel").Text = Vt("Nieuwe " & _bron.Naam)
                Me.FindControl(Of TextBlock)("TxtOnder").Text = "Kies de klant; het nummer volgt bij het eerste bewaren."
                ToonBegeleiding()
                ' A preset customer skips the picker and goes through the normal customer path, so
                ' PasKopieToe runs only once that document exists.
                If VoorKlant > 0 Then
                    Me.FindControl(Of TextBlock)("TxtOnder").Text = "Het nummer volgt bij het eerste bewaren."
                    Await KlantGekozenAsync(New RelatieKort With {.Id = VoorKlant})
                    PasKopieToe()
                Else
                    KiesKlant()
                End If
            Else
                _bon = Await _bron.HaalAsync(_nummer)

                If _bon Is Nothing Then
                    Melding(VtF($"{_bron.TitelTaal} {_nummer} bestaat niet (meer)."))
                    ' Leaves without showing the content grid.
                    Exit Try
                End If
                Versiegeschiedenis.VastleggenAsync(_diensten, Versiegeschiedenis.VersieSoort(_bron.ProjectSoort(_bon)), _nummer, "TALTENIX")
                ' Saving needs the change right and an empty lock field.
                _magBewaren = _diensten.Mag(_bron.MenuId, Toegang.Wijzigen) AndAlso _bon.Vergrendeld = ""
                Await VulAsync()
                Me.FindControl(Of Grid)("Inhoud").IsVisible = True
                Await BtwNakijkenAsync(True, False)
            End If
        Catch ex As Exception
            Melding(Vt("Laden lukte niet: ") & ex.Message)
        End Try
    End Function

    ''' <summary> De klant staat vast: hij wordt de nieuwe bon, wat er in typen en regelen al staat blijft gewoon. </summary>
    Private Async Function KlantGekozenAsync(r As RelatieKort) As Task
        Dim nieuwBon As Verkoopdocument = Await _bron.NieuwAsync(r.Id)
        If nieuwBon Is Nothing Then Exit Function
        Dim oudeTaal As Integer = If(_bon Is Nothing, 0, _bon.Taal)
        Dim taal As Integer = nieuwBon.Taal

        If _bon IsNot Nothing Then
            nieuwBon.Lijnen = _lijnen.Select(Function(l) l.Lijn).ToList
            ' If the VAT type implies a fixed percentage, the first code with that percentage goes
            ' on every unposted line. If no code matches, only the VAT type changes.
            Dim vastPercentage = RelatieRegels.VastPercentage(nieuwBon.BtwType)
            Dim vastCode As BtwCode = If(vastPercentage.HasValue, _bron.BtwCodes.FirstOrDefault(Function(b) b.Percentage = vastPercentage.Value), Nothing)
            For Each lijn As DocumentLijn In nieuwBon.Lijnen.Where(Function(x) Not x.IsDoorgeboekt)
                lijn.BtwType = nieuwBon.BtwType
                If vastCode IsNot Nothing Then
                    lijn.BtwCode = vastCode.Code
                End If
            Next
            If Not vastPercentage.HasValue Then
                ' With no fixed percentage, zero-VAT lines are only counted and a warning is
                ' queued, for example "2 lijnen staan".
                Dim nulLijnen As Integer = nieuwBon.Lijnen.Where(AddressOf IsNulBtwLijn).Count
                If nulLijnen > 0 Then
                    _naKlantMelding = VtF($"De klant is ‘{BtwTypeNaam(nieuwBon.BtwType)}’, maar {nulLijnen} {Vt(If(nulLijnen = 1, "lijn staat", "lijnen staan"))} nog op 0 % btw: kijk het tarief na.")
                End If
            End If
            nieuwBon.ReferentieKlant = Velden.Lees(Me, "TxtReferentie")
            nieuwBon.GekozenNummer = _bon.GekozenNummer
            ' The language is kept only if it was chosen by hand and is still valid.
            If _taalMetDeHand AndAlso Documenttaal.IsGeldig(_bon.Taal) Then
                nieuwBon.Taal = _bon.Taal
            End If
        End If

        'De prijsbepaling van de klant. Een andere dan nu nog in de bon?
        Dim herrekenen As Boolean =
                _bon IsNot Nothing AndAlso (
                    _bon.Prijsbepaling.Omschrijving <> nieuwBon.Prijsbepaling.Omschrijving OrElse
                    (_bon.Prijsbepaling.AfspraakGeldt AndAlso _bon.Prijsbepaling.Afspraak <> nieuwBon.Prijsbepaling.Afspraak)) AndAlso
            _lijnen.Any(Function(x) x.Lijn.ArtikelType = 1 AndAlso x.Lijn.ArtikelId <> 0)
        ' herrekenen is decided before _bon is replaced, because it compares the old pricing with
        ' the new one. It also needs at least one type-1 article line.
        _bon = nieuwBon
        Await VulAsync()
        Gewijzigd()

        ' The queued warning is shown after the screen is refilled, then cleared so it is not
        ' repeated.
        If _naKlantMelding <> "" Then
            Melding(_naKlantMelding)
            _naKlantMelding = ""
        End If

        Await NaKlantTaalAsync(oudeTaal, taal)

        ' Answer index 1 is "Herrekenen". Index 0 or a closed dialog leaves the prices as they
        ' are.
        If herrekenen AndAlso Await Dialoog.VraagAsync(Me, "Prijsbepaling",
                VtF($"Deze klant krijgt {VerkoopTaal.PrijsbepalingTekst(nieuwBon.Prijsbepaling).ToLowerInvariant}. De prijzen van alle lijnen daarmee herrekenen?"),
                {"Nee", "Herrekenen"}) = 1 Then Await HerrekenLijnenAsync()
        Me.FindControl(Of ZoekVak)("ArtikelZoeker").Focus2()
    End Function

    ''' <summary> Rekent alle artikellijnen opnieuw door via de prijsbepaling op de huidige bon; nog niet doorgeboekt en nog niet bewaard. </summary>
    Private Async Function HerrekenLijnenAsync() As Task
        If _bon Is Nothing Then Exit Function
        ' Hour lines, posted lines, lines without an article and non-type-1 articles are never
        ' repriced.
        Dim regels As List(Of LijnRij) = _lijnen.Where(
            Function(r) Not r.Lijn.IsUren AndAlso Not r.Lijn.IsDoorgeboekt AndAlso r.Lijn.ArtikelId <> 0 AndAlso r.Lijn.ArtikelType = 1).ToList
        If regels.Count = 0 Then
            Melding("Er zijn geen artikellijnen om te herrekenen.")
            Exit Function
        End If
        Try
            Dim bepaling As Prijsbepaling = _bon.Prijsbepaling
            Dim prijzen As Dictionary(Of Integer, ArtikelPrijzen) = Await _diensten.Artikelen.PrijzenAsync(
                regels.Select(Function(r) r.Lijn.ArtikelId), If(bepaling.AfspraakGeldt, bepaling.Afspraak, ""))
            Dim aantalAnders As Integer = 0
            For Each r As LijnRij In regels
                Dim p As ArtikelPrijzen = Nothing
                If Not prijzen.TryGetValue(r.Lijn.ArtikelId, p) Then Continue For
                Dim uitkomst As Prijsregels.Uitkomst = Prijsregels.Bereken(bepaling, p)
                ' Differences of 0.00005 or less are not counted. For example, 10.00 against
                ' 10.00004 counts as unchanged, but the new price is still written.
                If Math.Abs(uitkomst.Prijs - r.Lijn.Eenheidsprijs) > 0.00005 Then aantalAnders += 1
                r.Lijn.Eenheidsprijs = uitkomst.Prijs
                r.Lijn.Standaardprijs = uitkomst.Standaardprijs
                r.Lijn.Korting = uitkomst.Korting
                ' Price type and discount group are set only under annual discount. With any other
                ' method they are reset to 0.
                r.Lijn.Prijstype = If(bepaling.Wijze = PrijsWijze.Jaarkorting, bepaling.Prijstype, 0)
                r.Lijn.Kortingsgroep = If(bepaling.Wijze = PrijsWijze.Jaarkorting, bepaling.Kortingsgroep, 0)
                r.Lijn.Catalogusprijs = p.Catalogusprijs
                r.Lijn.Kostprijs = p.Kostprijs
                r.Prijsbron = uitkomst.Uitleg
                r.Ververs()
            Next
            Melding(VtF($"{regels.Count} lijnen herrekend volgens {VerkoopTaal.PrijsbepalingTekst(bepaling).ToLowerInvariant}: {aantalAnders} kregen een andere prijs. Nog niet bewaard."))
        Catch ex As Exception
            Melding(Vt("Herrekenen lukte niet: ") & ex.Message)
        End Try
    End Function

End Class
