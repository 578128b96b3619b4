' Fills a relation form from a VAT number and shows a one-line HubSpot follow-up summary on the
' form. SnelAsync starts from a button click or the Enter key in the VAT box. It first looks for
' relations that already have that number and offers to open one. Only when none exist does it
' query the company register and copy country, VAT type, name, address and language into the
' form's controls. OpvolgingAsync builds a summary for the loaded relation and leaves it hidden
' when data is missing or the call fails.
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Input
Imports Avalonia.Interactivity
Imports PrivoNix.Relaties

Partial Public Class RelatieFicheView
    Inherits UserControl

    ''' <summary>Zoekt in het btw-register en vult alles in wat kan.</summary>
    Private Async Function SnelAsync() As Task
        Dim txtBtw = Me.FindControl(Of TextBox)("TxtSnelBtw")
        Dim btn = Me.FindControl(Of Button)("BtnSnelBtw")
        Dim uitleg = Me.FindControl(Of TextBlock)("TxtSnelUitleg")
        Dim knopOpen = Me.FindControl(Of Button)("BtnSnelOpen")
        ' The open button is hidden at the start of each run so that a match from an earlier
        ' lookup is not left on offer.
        knopOpen.IsVisible = False
        Dim btw = RelatieRegels.NormaalBtw(txtBtw.Text)
        ' A normalized number shorter than four characters stops here with a hint, before the
        ' button is disabled or any service is called.
        If btw.Length < 4 Then
            uitleg.Text = "Geef eerst een btw-nummer, bv. BE0123456749."
            Return
        End If
        ' The button stays disabled during the lookups so a second click or Enter cannot start an
        ' overlapping run; Finally restores it on every exit inside Try, including the early
        ' returns.
        btn.IsEnabled = False
        btn.Content = "Ophalen…"
        Try
            ' wie bestaat er al? (incl. gearchiveerd) — dan gewoon openen, geen tweede maken
            Dim bestaande = Await _diensten.Relaties.MetBtwAsync(btw)
            ' With three matches, the first is shown, the text adds "en nog 2 andere", and its Id
            ' goes into the open button's Tag. Returning here stops the register from filling the
            ' form for a duplicate.
            If bestaande.Count > 0 Then
                Dim gevonden = bestaande(0)
                uitleg.Text = VtF($"Dit btw-nummer staat al in TALTENIX bij {gevonden.Naam}") _
                    & If(gevonden.Klantnummer <> "", VtF($" (klant {gevonden.Klantnummer})"), "") _
                    & If(gevonden.Gearchiveerd, Vt(", gearchiveerd"), "") _
                    & If(bestaande.Count > 1, VtF($" en nog {bestaande.Count - 1} andere"), "") & "."
                knopOpen.Content = VtF($"{gevonden.Naam} openen")
                knopOpen.Tag = gevonden.Id
                knopOpen.IsVisible = True
                Return
            End If
            Dim gegevens = Await _diensten.Bedrijfsgegevens.ZoekOpBtwAsync(btw)
            ' An invalid result shows the service's error text and leaves the form untouched.
            If Not gegevens.Geldig Then
                uitleg.Text = gegevens.Fout
                Return
            End If
            ' Land en btw-type komen uit het nummer
            Dim land = _lijsten.Landen.FirstOrDefault(Function(k) k.Code.Trim() = gegevens.Landcode)
            ' The country is matched on the trimmed list code; when nothing matches, the country
            ' combo keeps its value.
            If land IsNot Nothing Then Kies("CmbLand", land.Waarde)
            Tekst("TxtBtw", gegevens.Btw)
            Kies("CmbBtwType", If(gegevens.Landcode = "BE", 2, 5))
            ' Naam en adres
            If gegevens.Naam <> "" Then
                Tekst("TxtNaam", gegevens.Naam)
                Tekst("TxtTitel2", gegevens.Rechtsvorm)
                Tekst("TxtStraat", gegevens.Straat)
                Tekst("TxtPostcode", gegevens.Postcode)
                Tekst("TxtGemeente", gegevens.Gemeente)
            End If
            ' de taal volgt uit het land
            Dim taal = If(gegevens.Landcode = "BE", RelatieRegels.TaalVolgensPostcode(gegevens.Postcode),
                    If(gegevens.Landcode = "FR" OrElse gegevens.Landcode = "LU", 2,
                    If(gegevens.Landcode = "DE" OrElse gegevens.Landcode = "AT", 4,
                    If(gegevens.Landcode = "NL", 1, 3))))
            If taal.HasValue Then Kies("CmbTaal", taal.Value)
            ' geen type gevinkt? dan klant
            If Not (Gevinkt("ChkKlant") OrElse Gevinkt("ChkLeverancier") OrElse Gevinkt("ChkOnderaannemer") OrElse
                    Gevinkt("ChkAndere") OrElse Gevinkt("ChkTransporteur")) Then
                Vink("ChkKlant", True)
            End If
            ControleerBtw()
            ' Legal form and name are joined with empty parts skipped. When the postcode gives no
            ' language, the text asks the user to choose one.
            uitleg.Text = If(gegevens.Naam <> "",
                VtF($"Ingevuld uit {gegevens.Bron}: {String.Join(" ", {gegevens.Rechtsvorm, gegevens.Naam}.Where(Function(x) x <> ""))}, {gegevens.Straat}, {gegevens.Postcode} {gegevens.Gemeente}.") _
                & If(gegevens.Landcode = "BE" AndAlso Not RelatieRegels.TaalVolgensPostcode(gegevens.Postcode).HasValue, Vt(" Brussel: kies zelf de taal."), "") _
                & Vt(" Vul nog telefoon en e-mail aan (die staan niet in het btw-register) en bewaar."),
                Vt(gegevens.Fout) & Vt(" Vul naam en adres zelf in."))
            ' Focus moves to the first phone field because the register does not supply phone or
            ' email.
            Me.FindControl(Of TextBox)("TxtTel1").Focus()
        Catch ex As Exception
            ' Exceptions from the lookups become a message instead of escaping the handler.
            uitleg.Text = Vt("Ophalen lukte niet: ") & ex.Message
        Finally
            btn.IsEnabled = True
            btn.Content = "Gegevens ophalen"
        End Try
    End Function

    ''' <summary>De laatste opvolging uit HubSpot voor deze relatie (open taken,
    ''' volgende actie) — en als er een bedrijfslink is, een knop om dit bedrijf in HubSpot te openen.
    ''' Even wachten, dus strikt op de achtergrond na het laden.</summary>
    Private Async Function OpvolgingAsync() As Task
        Dim plek = Me.FindControl(Of ContentControl)("PlekOpvolging")
        ' A relation with Id 0 has not been saved, so there is nothing to look up.
        If _fiche Is Nothing OrElse _fiche.Id = 0 OrElse plek Is Nothing Then Return
        Dim opvolging As HubspotOpvolging
        Try
            ' Errors from this call are swallowed and the placeholder stays hidden.
            opvolging = Await _diensten.Hubspot.OpvolgingAsync(_fiche.Id, _fiche.Btw)
        Catch
            ' eerder een open spijker dan een gebroken fiche
            Return
        End Try
        If opvolging Is Nothing OrElse opvolging.Melding <> "" Then Return
        Dim grijs = Thema.Borstel("#5F6773")
        Dim lijn As New WrapPanel()
        ' Each part is appended as its own text block to the wrap panel, so the parts flow onto
        ' new lines when space is narrow.
        Dim deel = Sub(tekst As String, kleur As Avalonia.Media.IBrush, dik As Boolean)
                       lijn.Children.Add(New TextBlock With {.Text = tekst,
                           .Foreground = kleur, .FontSize = Thema.Lettergroottes.Klein, .FontWeight = If(dik, Avalonia.Media.FontWeight.SemiBold, Avalonia.Media.FontWeight.Normal)})
                   End Sub
        deel("Opvolging (HubSpot): ", grijs, False)
        If opvolging.Eigenaar <> "" Then deel(opvolging.Eigenaar, Thema.Borstel("#1F2933"), True) Else deel("nog niemand", Thema.Borstel("#C05621"), True)
        If opvolging.VolgendeActie.HasValue Then
            ' Days are counted between calendar dates, so the time of day does not matter.
            Dim dagen = (opvolging.VolgendeActie.Value.Date - Date.Today).Days
            Dim wanneer As String
            Select Case dagen
                Case 1
                    wanneer = Vt("morgen")
                Case 0
                    wanneer = Vt("vandaag")
                ' Cases 1 and 0 are tested first, so this arm only gets negative counts. A date
                ' two days ago gives -2 and "2 dagen te laat".
                Case Is <= 1
                    wanneer = VtF($"{-dagen} dagen te laat")
                Case Else
                    wanneer = VtF($"over {dagen} dagen")
            End Select
            deel("  ·  volgende actie ", grijs, False)
            ' Overdue dates get a different colour and semibold weight.
            deel($"{opvolging.VolgendeActie.Value.ToString("ddd dd/MM/yyyy", UrenTaal.Datumcultuur)} ({wanneer})", Thema.Borstel(If(dagen < 0, "#C53030", "#1F2933")), dagen < 0)
        Else
            deel("  ·  geen volgende actie gepland", grijs, False)
        End If
        ' Zero open tasks adds nothing; one and more get singular and plural texts.
        If opvolging.OpenTaken > 0 Then deel(If(opvolging.OpenTaken = 1, VtF($"  ·  {opvolging.OpenTaken} open taak"), VtF($"  ·  {opvolging.OpenTaken} open taken")), grijs, False)
        If opvolging.LaatsteContact.HasValue Then deel(VtF($"  ·  laatste contact {opvolging.LaatsteContact.Value:dd/MM/yyyy}"), grijs, False)
        If opvolging.BedrijfUrl <> "" Then
            ' With a company link, the whole line becomes the content of a transparent, borderless
            ' button.
            Dim knop As New Button() With {.Content = lijn, .Padding = New Thickness(0, 1), .Background = Avalonia.Media.Brushes.Transparent, .BorderThickness = New Thickness(0)}
            ToolTip.SetTip(knop, "Het bedrijf openen in HubSpot (eigenaar, taken en activiteiten)")
            ' UseShellExecute lets the system open the URL with its default handler.
            AddHandler knop.Click, Sub(s, e) System.Diagnostics.Process.Start(New System.Diagnostics.ProcessStartInfo(opvolging.BedrijfUrl) With {.UseShellExecute = True})
            plek.Content = knop
        Else
            plek.Content = lijn
        End If
        ' The placeholder becomes visible only after its content is set.
        plek.IsVisible = True
    End Function

    ''' <summary>
    ''' Event handlers must be Async Sub, so the work sits in the awaitable SnelAsync.
    ''' </summary>
    Private Async Sub SnelAanklikken(sender As Object, e As RoutedEventArgs)
        Await SnelAsync()
    End Sub

    Private Async Sub SnelEnter(sender As Object, e As KeyEventArgs)
        If e.Key = Key.Enter Then
            ' Handled is set before awaiting so the Enter key is not passed on to other handlers.
            e.Handled = True
            Await SnelAsync()
        End If
    End Sub

    Private Async Sub BewaarAanklikken(sender As Object, e As RoutedEventArgs)
        Await BewaarAsync()
    End Sub

End Class
