' Adds two interactions to the sales-document view: checking the VAT of the document lines, and
' choosing a number for a document that has none yet. BtwNakijkenAsync asks the invoice service
' for a VAT check. Depending on the flags and the check, it either shows the VAT bar or opens the
' review dialog; a confirmed review reloads the document and refills the view. NummerKiezenAsync
' reads the numbering state and keeps reopening one dialog until the user cancels, takes the next
' number or types a number that passes the check. MagWeggaanAsync offers to save unsaved changes
' before leaving. All three work on the shared fields _bon, _bron, _diensten and _magBewaren.
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Controls.Primitives
Imports Avalonia.Interactivity
Imports Avalonia.Layout
Imports Avalonia.Media
Imports Avalonia.Threading
Imports PrivoNix.Afdrukken
Imports PrivoNix.Data.Documenten
Imports PrivoNix.Data.Prijzen
Imports PrivoNix.Data.Solopact
Imports PrivoNix.Data.Verkoop
Imports PrivoNix.Documenten
Imports PrivoNix.Facturen.Peppol
Imports PrivoNix.Prijzen

Partial Public Class VerkoopdocumentView
    Inherits UserControl
    Implements IHerkenbaar

    ''' <summary>Controleert de btw van de documentlijnen en toont de btw-balk of het btw-nazicht.
    ''' bijOpenen: enkel de balk tonen, tenzij de controle net gemaakt is. altijd: het nazicht altijd tonen.</summary>
    Private Async Function BtwNakijkenAsync(bijOpenen As Boolean, Optional altijd As Boolean = False) As Task
        Dim kaart As Border = Me.FindControl(Of Border)("KaartBtw")
        Dim factuurBron = TryCast(_bron, FactuurBron)
        ' The card is hidden first, so every early exit below leaves it hidden.
        kaart.IsVisible = False
        ' The check needs a stored number and an invoice source, so unnumbered drafts and other
        ' document kinds get no VAT card.
        If factuurBron Is Nothing OrElse _bon Is Nothing OrElse _bon.Nummer = "" Then Exit Function
        If Not _magBewaren Then Exit Function 'geen (vernieuwde) controle als je niets mag wijzigen
        Dim controle As BtwControle
        Try
            ' A failing check is only reported when it was asked for explicitly. Otherwise the screen
            ' simply opens without the VAT card.
            controle = Await CType(_diensten.Facturen, IBtwNazicht).BtwControleAsync(_bon.Nummer, factuurBron.SoortFactuur)
        Catch ex As Exception
            If altijd Then Melding(Vt("De btw-controle lukte niet: ") & ex.Message)
            Exit Function 'geen controle beschikbaar
        End Try
        ' Without deviations nothing is shown, even when altijd asks for the review.
        If controle Is Nothing OrElse controle.Afwijkingen.Count = 0 Then Exit Function
        'bij het openen: toon enkel de balk
        If Not altijd AndAlso bijOpenen AndAlso Not controle.NetGemaakt Then
            ToonBtwBalk(controle)
            Exit Function
        End If
        'anders: het nazicht tonen
        If Await BtwNazicht.ToonAsync(Me, _diensten, _bon.Nummer, factuurBron.SoortFactuur, altijd, controle) Then
            ' A confirmed review changed the lines in storage, so the document is read again by
            ' its number and the view refilled before the message.
            _bon = Await _bron.HaalAsync(_bon.Nummer)
            Await VulAsync()
            Melding("Btw van de lijnen aangepast; de totalen zijn herrekend.")
            ' The bar is rebuilt from a new check; if that check fails, the error is dropped and
            ' the card stays hidden.
            Try : ToonBtwBalk(Await CType(_diensten.Facturen, IBtwNazicht).BtwControleAsync(_bon.Nummer, factuurBron.SoortFactuur)) : Catch : End Try
        Else
            ' Declining the review still shows the deviations that were found as a bar.
            ToonBtwBalk(controle)
        End If
    End Function

    'Vraagt "bewaren?" als er niet-bewaarde wijzigingen zijn; geeft True als je mag weggaan.
    Private Async Function MagWeggaanAsync() As Task(Of Boolean)
        ' With nothing changed, or nothing that may be saved, leaving needs no question.
        If Not _gewijzigd OrElse Not _magBewaren Then Return True
        Dim keuze = Await Dialoog.VraagAsync(Me, "Wijzigingen bewaren?", VtF($"Deze {_bron.NaamTaal} heeft wijzigingen die nog niet bewaard zijn."),
                                             "Annuleren", "Niet bewaren", "Bewaren")
        ' 0 is Annuleren and lower values also keep the document open; 1 ("Niet bewaren") falls
        ' through and drops the changes.
        If keuze <= 0 Then Return False
        If keuze = 2 AndAlso Not Await BewaarAsync() Then Return False 'lukt het bewaren niet, dan blijft het geopend
        Return True
    End Function

    ''' <summary>Klik op het nummer-blokje: voor een document zonder nummer het volgende of een eigen nummer kiezen,
    ''' met controle op gebruik.</summary>
    Private Async Function NummerKiezenAsync() As Task
        If _bon Is Nothing OrElse _bon.Nummer <> "" OrElse Not _magBewaren OrElse Not MagNummerKiezen() Then Exit Function
        Dim reeks = MijnReeks()
        ' Only invoices and credit notes count as gapless series and get the warning block below.
        Dim doorlopend = reeks = Nummerreeks.Factuur OrElse reeks = Nummerreeks.CreditNota
        'Een factuur moet op het (facturatie)bedrijf staan dat haar uitgereikt heeft
        Dim bedrijf = If(TypeOf _bon Is Documenten.Factuur, DirectCast(Ingevuld(), Documenten.Factuur).Facturatiebedrijf, 0)
        Dim huidige As NummerControle
        Try
            ' An empty candidate number is passed, and the result is used only for its Volgende
            ' and Hoogste values.
            huidige = Await PrivoNix.Data.Documenten.Documentnummers.ControleerAsync(_diensten.Database, reeks, "", bedrijf)
        Catch ex As Exception
            Melding(Vt("De nummering lezen lukte niet: ") & ex.Message)
            Exit Function
        End Try
        Dim inhoud As New StackPanel With {.Spacing = 8}
        ' For example, with Volgende "F-0012" and Hoogste "F-0011" it reads "Het volgende nummer
        ' is F-0012 (het hoogste nu: F-0011). Typ …"; an empty Hoogste ends the first sentence
        ' with a plain period.
        Dim info = Kaart.CreateTextBlock(VtF($"Het volgende nummer is {huidige.Volgende}") & If(huidige.Hoogste <> "", VtF($" (het hoogste nu: {huidige.Hoogste})."), ".") &
                                  Vt(" Typ het nummer dat dit document moet krijgen: letters, cijfers, - en _. Het mag nog niet bestaan."))
        info.TextWrapping = TextWrapping.Wrap
        inhoud.Children.Add(info)
        If doorlopend Then
            Dim uitleg = Kaart.CreateTextBlock("Facturen en creditnota's moeten doorlopend genummerd zijn, zonder gaten. " &
                                 "Kies hier enkel een ander nummer om een nieuwe reeks te beginnen (bv. een nieuw jaar). " &
                                 "Het nummer moet hoger zijn dan het laatste; daarna gaat de nummering vanaf dat nummer verder.")
            uitleg.TextWrapping = TextWrapping.Wrap
            uitleg.FontWeight = FontWeight.SemiBold
            Dim kader As New Border With {.Child = uitleg, .Padding = New Thickness(10, 8), .CornerRadius = New CornerRadius(6)}
            kader.Classes.Add("Uitleg")
            kader.Classes.Add("Fout")
            inhoud.Children.Add(kader)
        End If
        Dim eigenVeld As TextBox
        ' Prefilled with an earlier choice, otherwise with the next number.
        eigenVeld = New TextBox With {.Text = If(_bon.GekozenNummer <> "", _bon.GekozenNummer, huidige.Volgende),
                                      .MaxLength = 30, .Width = 240, .HorizontalAlignment = HorizontalAlignment.Left}
        inhoud.Children.Add(eigenVeld)
        Dim fout As New TextBlock With {.TextWrapping = TextWrapping.Wrap, .Foreground = Thema.Borstel("#C53030"), .IsVisible = False}
        inhoud.Children.Add(fout)
        ' Queued at background priority so the select-all runs once the dialog has opened; a later
        ' pass through the loop does not select again.
        Dispatcher.UIThread.Post(Sub() eigenVeld.SelectAll(), DispatcherPriority.Background)
        ' The same panel is shown on every pass, so after a rejected number the dialog reopens
        ' with the typed text and the error.
        Do
            Dim keuze = Await Dialoog.ToonAsync(Me, VtF($"Nummer van deze {_bron.NaamTaal}"), inhoud, 560, "Annuleren",
                                                "Het volgende nummer", "Dit nummer")
            If keuze = 1 Then 'het volgende nummer, later wordt het bij het bewaren echt gereserveerd
                _bon.GekozenNummer = ""
                Me.FindControl(Of TextBlock)("TxtOnder").Text = "Het nummer volgt bij het eerste bewaren."
                ToonNummerknop()
                Melding(VtF($"Deze {_bron.NaamTaal} krijgt bij het eerste bewaren het volgende nummer."))
                Exit Function
            ElseIf keuze <> 2 Then
                Exit Function
            End If
            Dim controle As NummerControle
            Try
                controle = Await PrivoNix.Data.Documenten.Documentnummers.ControleerAsync(_diensten.Database, reeks, If(eigenVeld.Text, ""), bedrijf)
                ' An empty number from the check is treated as an error, so the dialog opens
                ' again.
                If controle.Nummer = "" Then controle.Fout = "Typ een nummer."
            Catch ex As Exception
                ' A failing check becomes an error text in the dialog instead of ending the
                ' choice.
                controle = New NummerControle With {.Fout = ex.Message}
            End Try
            If controle.Fout <> "" Then
                fout.Text = controle.Fout
                fout.IsVisible = True
            Else
                ' Typing the next number itself (for example "F-0012" when Volgende is "F-0012")
                ' stores an empty choice, so the document simply takes the next number.
                _bon.GekozenNummer = If(controle.Nummer = controle.Volgende, "", controle.Nummer)
                ToonNummerknop()
                Gewijzigd()
                If _bon.GekozenNummer = "" Then
                    Melding(VtF($"Dat is het volgende nummer: deze {_bron.NaamTaal} krijgt het gewoon bij het eerste bewaren."))
                Else
                    ' WordtHoogste decides which number the series continues with after this one.
                    Melding(VtF($"Bij het eerste bewaren krijgt deze {_bron.NaamTaal} nummer {controle.Nummer}. ") &
                            If(controle.WordtHoogste, VtF($"Daarna gaat de nummering verder met {controle.DaarnaVolgt}."),
                               VtF($"De nummering gaat daarna gewoon verder met {controle.Volgende}.")))
                End If
                Exit Function
            End If
        Loop
    End Function

End Class
