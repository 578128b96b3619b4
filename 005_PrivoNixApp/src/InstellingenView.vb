' Lets the settings screen test and configure the company's Slack link. The test routine checks
' the bot token, counts the visible channels and sends a webhook test message, then joins every
' outcome into one status line. The notifications routine needs signed-in services. It offers no
' notification, the webhook and each visible channel as the destination for every event, shows
' these choices in a dialog and stores only the events that were assigned a destination. Both
' routines report through the same TxtSlackStaat text block.
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Layout
Imports PrivoNix.Data
Imports PrivoNix.Relaties

Partial Public Class InstellingenView
    Inherits UserControl

    ''' <summary>
    ''' Test de koppeling op dit scherm.
    ''' </summary>
    Private Async Function SlackTestAsync() As Task
        Dim txtStaat = Me.FindControl(Of TextBlock)("TxtSlackStaat")
        Dim slack = Me.SlackVanScherm()
        ' This placeholder stays visible during the awaits below and is replaced only at the end.
        txtStaat.Text = "Testen…"
        Dim berichten = New List(Of String)

        ' Het bot-token praat met Slack zelf.
        If slack.HeeftToken Then
            Dim resultaat = Await slack.TestAsync()
            ' Item2 is the message and is kept whether or not the check succeeded; Item1 is the
            ' success flag.
            berichten.Add(resultaat.Item2)

            If resultaat.Item1 Then

                ' Met geldig token mogen we de kanalen opvragen.
                Try
                    Dim kanalen = Await slack.KanalenAsync()
                    ' For example, 12 channels of which 3 have IsLid set gives "12 kanalen
                    ' zichtbaar, de app zit in 3 ervan."
                    berichten.Add(String.Format("{0} kanalen zichtbaar, de app zit in {1} ervan.", kanalen.Count, kanalen.Where(Function(x) x.IsLid).Count))
                Catch ex As Exception
                    ' A failed channel read is reported but does not stop the webhook test below.
                    berichten.Add("Kanalen lezen lukte niet: " & ex.Message)
                End Try

            End If
        Else
            berichten.Add("Geen bot-token: enkel meldingen via de webhook.")
        End If

        ' De webhook doet zelf niets bevestigen, dus sturen we een testbericht.
        If slack.HeeftWebhook Then
            Dim fout = Await slack.WebhookAsync("Test vanuit PRIVONIX: de webhook werkt.")
            ' An empty result means the message was sent; any other text is shown as the error.
            berichten.Add(If(fout = "", "Webhook: testbericht verstuurd.", "Webhook: " & fout))
        End If

        txtStaat.Text = String.Join(" ", berichten)
    End Function

#Region "Slack-meldingen"

    ''' <summary>
    ''' Opent het scherm om van elke gebeurtenis een Slack-kanaal of de webhook te kiezen.
    ''' Geeft terug wat bewaard is; leeg als er niets bewaard is.
    ''' </summary>
    Private Async Function SlackMeldingenAsync() As Task(Of String)
        Dim txtStaat = Me.FindControl(Of TextBlock)("TxtSlackStaat")
        Dim dienst = Me._venster?.Diensten
        ' Without services there is nowhere to store the choices, so the routine returns an empty
        ' string, the same as a cancel.
        If dienst Is Nothing Then
            txtStaat.Text = "Meld eerst aan: de meldingen worden in de database van het bedrijf bewaard."
            Return ""
        End If

        Dim slack = Me.SlackVanScherm()
        Dim kanalen = New List(Of SlackKanaal)()
        If slack.HeeftToken Then
            Try
                kanalen = Await slack.KanalenAsync()
            Catch ex As Exception
                ' A failed channel read aborts the whole dialog instead of showing a partial list.
                txtStaat.Text = "Kanalen lezen lukte niet: " & ex.Message
                Return ""
            End Try
        End If

        Dim keuzes = New List(Of Keuze)
        keuzes.Add(New Keuze With {.Code = "", .Tekst = "(geen melding)"})
        If slack.HeeftWebhook Then keuzes.Add(New Keuze With {.Code = "webhook", .Tekst = "Via de webhook"})
        keuzes.AddRange(kanalen.Select(Function(k) New Keuze With {.Code = k.Id, .Tekst = k.ToString()}))

        ' Only "(geen melding)" is present when there is neither a webhook nor any channel, so
        ' there is nothing to choose.
        If keuzes.Count = 1 Then
            txtStaat.Text = "Vul eerst een bot-token of een webhook in."
            Return ""
        End If

        Dim huidig = Await dienst.SlackInstellingen.MeldingenAsync()
        ' Column 0 holds the event name, column 1 is a 12-wide gap and column 2 holds the 260-wide
        ' combo box.
        Dim rooster = New Grid With {.ColumnDefinitions = New ColumnDefinitions("*,12,260")}
        Dim keuzelijsten = New Dictionary(Of String, ComboBox)
        Dim rij = 0
        For Each gebeurtenis In SlackGebeurtenis.Alle
            rooster.RowDefinitions.Add(New RowDefinition(GridLength.Auto))

            Dim naam = New TextBlock With {.Text = gebeurtenis.Item2, .VerticalAlignment = VerticalAlignment.Center}
            Grid.SetRow(naam, rij)
            rooster.Children.Add(naam)

            Dim nu As (Code As String, Tekst As String) = Nothing
            ' If the event has no stored entry, nu keeps its default. Its Nothing code equals ""
            ' in VB string comparison, so no extra option is added and the first option is
            ' selected.
            huidig.TryGetValue(gebeurtenis.Item1, nu)

            ' Bleef een kanaal weg, of kreeg de bot het kanaal verlaten? Het moet toch zichtbaar blijven.
            Dim opties = keuzes.ToList()
            ' Each event works on its own copy of the choices, so a stored destination that is no
            ' longer offered appears only in that event's list.
            If nu.Code <> "" AndAlso Not opties.Any(Function(x) x.Code = nu.Code) Then
                opties.Add(New Keuze With {.Code = nu.Code, .Tekst = nu.Tekst & " (niet meer zichtbaar)"})
            End If

            ' Falls back to the first option, "(geen melding)", when no option matches the stored
            ' code.
            Dim lijst = New ComboBox With {.ItemsSource = opties, .SelectedItem = If(opties.FirstOrDefault(Function(x) x.Code = nu.Code), opties(0)), .HorizontalAlignment = HorizontalAlignment.Stretch, .Margin = New Thickness(0, 4)}
            Grid.SetRow(lijst, rij)
            Grid.SetColumn(lijst, 2)
            rooster.Children.Add(lijst)
            ' Keyed by event code so the selections can be mapped back to events after the dialog
            ' closes.
            keuzelijsten(gebeurtenis.Item1) = lijst
            rij = rij + 1
        Next

        Dim gekozen = Await Dialoog.ToonAsync(Me, "Slack-meldingen (voor het hele bedrijf)", rooster, 620, New String() {"Annuleren", "Bewaren"})
        ' Index 1 is "Bewaren"; any other result leaves the database untouched.
        If gekozen <> 1 Then Return ""

        ' Enkel wat echt een kanaal of de webhook toegewezen kreeg gaat in de database.
        Dim toegewezen = New Dictionary(Of String, (Code As String, Tekst As String))()
        For Each paar In keuzelijsten
            Dim bestemming = TryCast(paar.Value.SelectedItem, Keuze)
            ' Events left on "(geen melding)" are omitted instead of being stored with an empty
            ' code.
            If bestemming IsNot Nothing AndAlso bestemming.Code <> "" Then
                ' A marked entry keeps its stored label, without the added suffix.
                toegewezen(paar.Key) = (bestemming.Code, If(keuzes.Any(Function(x) x.Code = bestemming.Code), bestemming.Tekst, huidig(paar.Key).kanaalNaam))
            End If
        Next

        Await dienst.SlackInstellingen.BewaarMeldingenAsync(toegewezen)
        SlackMeldingen.Vergeet()
        ' For example, 3 assigned events out of 8 gives "Meldingen bewaard: 3 van de 8
        ' gebeurtenissen gaan naar Slack."
        txtStaat.Text = String.Format("Meldingen bewaard: {0} van de {1} gebeurtenissen gaan naar Slack.", toegewezen.Count, SlackGebeurtenis.Alle.Count)
        Return txtStaat.Text
    End Function

#End Region

End Class
