#Region "Afhankelijkheden"
Imports Avalonia.Layout
Imports PrivoNix.Afdrukken
Imports PrivoNix.Data
Imports PrivoNix.Data.Chat
Imports PrivoNix.Data.Documenten
Imports PrivoNix.Data.Eigen
Imports PrivoNix.Data.Taken
Imports PrivoNix.Documenten
Imports PrivoNix.Eigen
Imports PrivoNix.Taken
Imports Avalonia.Controls
Imports Avalonia.Media
Imports System.IO
#End Region

Public Module EigenKnopUitvoeren

#Region "De uitvoerder"

    ''' <summary>Maak een <see cref="KnopUitvoerder"/> met de diensten van de actieve bedrijfs-/gebruikerscontext.</summary>
    ''' <param name="automatisch">Bij <c>True</c> een eigen verbinding en eigen diensten onder de naam «ERP-auto»; bij <c>False</c> gelden de diensten van de actieve gebruiker.</param>
    Public Function MaakKnopUitvoerder(d As Diensten, Optional automatisch As Boolean = False) As KnopUitvoerder
        ' With automatisch the run gets its own connection under the name «ERP-auto», so the
        ' unattended round does not share the active user's connection, and its work is not
        ' recorded under that user.
        Dim basis = If(automatisch, New TaltenixDatabase(d.Database.ConnectionString, "ERP-auto", d.Database.SysteemDatabase), d.Database)
        Dim werkbonnen As IWerkbonnen = d.Werkbonnen
        Dim offertes As IVerkoopoffertes = d.Verkoopoffertes
        Dim taken As ITaken = d.Taken
        If automatisch Then
            ' Records made by the round carry «ERP-auto» as user name. Without these three lines
            ' they would use the active user's services.
            werkbonnen = New SqlWerkbonnen(basis) With {.GebruikerNaam = "ERP-auto"}
            offertes = New SqlVerkoopoffertes(basis) With {.GebruikerNaam = "ERP-auto"}
            taken = New SqlTaken(basis) With {.GebruikerNaam = "ERP-auto"}
        End If
        Return New KnopUitvoerder(New KnopDiensten With {
            .Database = basis,
            .Bedrijf = d.Bedrijfsdatabank,
            .Tabellen = If(automatisch, CType(New SqlEigenTabellen(basis), IEigenTabellen), d.EigenTabellen),
            .Knoppen = If(automatisch, CType(New SqlEigenKnoppen(basis), IEigenKnoppen), d.EigenKnoppen),
            .Taken = taken,
            .Werkbonnen = werkbonnen,
            .Verkoopoffertes = offertes,
            .Projectkoppeling = If(automatisch, CType(New SqlProjectkoppeling(basis), IProjectkoppeling), d.Projectkoppeling),
            .Chat = If(automatisch, New SqlChat(basis), d.Chat),
            .LokaalHttpToegestaan = Instellingen.Huidig.LokaalHttpToegestaan,
            .Mail = AddressOf KnopMail,
            .Excel = AddressOf KnopExcel,
            .Pdf = Function(vraag, pad) EigenPdf.MaakAsync(basis, vraag, pad),
            .NieuweWerkbon = AddressOf KnopWerkbonStandaard})
    End Function

#Region "Poorten voor de uitvoerder"

    ''' <summary>Mail openen of meteen versturen, met bijlagen.</summary>
    ''' <returns>De foutmelding, of leeg bij succes.</returns>
    Private Function KnopMail(m As MailBericht, bijlagen As IReadOnlyList(Of String), tonen As Boolean) As String
        Try
            If tonen Then
                Mailprogramma.Open(m, bijlagen)
            ElseIf Not Mailprogramma.KanDirectVersturen() Then
                Return "Op deze pc kan het ERP niet zelf mailen (Outlook)."
            Else
                Mailprogramma.Verstuur(m, bijlagen)
            End If
            Return ""
        Catch uw As Exception
            ' Errors come back as text, so a mail failure is reported by the run and does not
            ' abort it.
            Return uw.Message
        End Try
    End Function

    ''' <summary>Excel schrijven: een blad «Rijen» met de titels als kop en daaronder de rijen.</summary>
    Private Sub KnopExcel(pad As String, titels As IList(Of String), rijen As IList(Of Object()))
        Dim bestand As New ExcelBestand
        With bestand.NieuwBlad("Rijen")
            ' The header row goes first, so the data rows start on the second row.
            .Rijen.Add(titels.Select(Function(tt) CObj(tt)).ToArray) ' Kop: de titels.
            .Rijen.AddRange(rijen)
            ' Column width is the title length plus 4, kept within 10 to 40. For example, "Klant"
            ' (5) gives 10, "Omschrijving" (12) gives 16, and a 50-character title gives 40.
            .Breedtes.AddRange(titels.Select(Function(tt) Math.Max(10.0, Math.Min(40.0, tt.Length + 4.0))))
        End With
        bestand.Bewaar(pad)
    End Sub

    ''' <summary>Standaard-invulling van een nieuwe werkbon volgens de werkbon-opties.</summary>
    Private Sub KnopWerkbonStandaard(w As Werkbon)
        Try
            Dim facturen = Documentopties.Lees(WerkbonBron.WerkbonOpties, "StandardInvoice")
            ' Factureren: de kilometers volgen dezelfde standaard.
            w.StandaardFactureren = facturen
            w.KmFactureren = facturen
            w.NaarCloud = Documentopties.Lees(WerkbonBron.WerkbonOpties, "StandardFlSent")
        Catch
            ' De standaard-invulling is comfort: een fout hier breekt geen knop.
        End Try
    End Sub

    ''' <summary>De uitvoerende gebruiker als <see cref="KnopWie"/>.</summary>
    Private Function Wie(d As Diensten) As KnopWie
        ' Without an active user this gives an empty name and login and Id 0, and does not throw.
        Return New KnopWie With {.Naam = If(d.Gebruiker?.Naam, ""), .Login = If(d.Gebruiker?.Login, ""), .Id = If(d.Gebruiker?.Id, 0)}
    End Function

#End Region

#End Region

    ''' <summary>Leesbare tekst voor de uitkomst van een logregel.</summary>
    Public Function UitkomstTekst(u As String) As String
        Select Case u
            Case "gedaan" : Return "Gedaan"
            Case "proef" : Return "Proefmodus"
            Case "fout" : Return "Fout"
            ' Every other value, including an empty one, shows as «Overgeslagen».
            Case Else : Return "Overgeslagen"
        End Select
    End Function

    ''' <summary>Bestand openen met het standaard-programma. Fouten worden genegeerd.</summary>
    Public Sub OpenBestand(pad As String)
        Try
            ' UseShellExecute must be True so the file opens with its associated program. Errors
            ' such as a missing file or no associated program are ignored silently.
            Process.Start(New ProcessStartInfo(pad) With {.UseShellExecute = True})
        Catch
        End Try
    End Sub

#Region "De uitkomst van een knop"

    ''' <summary>Toont de uitkomst van een knop: de samenvatting, wat er per regel gebeurde, en een knop per aangemaakt bestand.</summary>
    Public Async Function ToonUitkomstAsync(vanaf As Control, titel As String, u As KnopUitkomst) As Task
        Dim inhoud As New StackPanel With {.Spacing = 6}
        Dim kop = Kaart.CreateTextBlock(If(u.Fouten > 0, "Niet alles lukte: ", "Klaar: ") & u.Samenvatting & ".", "Body")
        kop.TextWrapping = TextWrapping.Wrap
        inhoud.Children.Add(kop)
        ' At most 60 lines are shown. The rest is counted below with a pointer to the logbook.
        For Each r In u.Regels.Take(60)
            Dim rij As New Grid With {.ColumnDefinitions = New ColumnDefinitions("110,*")}
            Dim sta = Kaart.Badge(UitkomstTekst(r.Uitkomst))
            sta.VerticalAlignment = VerticalAlignment.Top
            sta.HorizontalAlignment = HorizontalAlignment.Left
            rij.Children.Add(sta)
            ' The melding is added only when it is non-empty and differs from the stap, so the
            ' same text never appears twice.
            Dim t As String = If(r.RijId IsNot Nothing, VertaalFuncties.VtF($"Rij {r.RijId}: "), "") & r.Stap &
                              If(r.Melding <> "" AndAlso r.Melding <> r.Stap, " — " & r.Melding, "")
            Dim rt = Kaart.CreateTextBlock(t, "Body") : rt.TextWrapping = TextWrapping.Wrap : Grid.SetColumn(rt, 1) : rij.Children.Add(rt)
            inhoud.Children.Add(rij)
        Next
        If u.Regels.Count > 60 Then inhoud.Children.Add(Kaart.CreateTextBlock(VertaalFuncties.VtF($"… en nog {u.Regels.Count - 60} regel(s): zie het logboek (Beheer › Eigen tabellen)."), "Muted"))
        ' Distinct gives one button per file, even when the run reports the same path more than
        ' once.
        For Each bron As String In u.Bestanden.Distinct
            Dim d = bron
            Dim h As New Button With {.Content = VertaalFuncties.Vt("Openen: ") & Path.GetFileName(d), .HorizontalAlignment = HorizontalAlignment.Left}
            h.Classes.Add("Secondary") : ToolTip.SetTip(h, d)
            AddHandler h.Click, Sub(_As, _Ae) OpenBestand(d)
            inhoud.Children.Add(h)
        Next
        Await Dialoog.ToonAsync(vanaf, titel, New ScrollViewer With {.Content = inhoud, .MaxHeight = 520}, 720, "Sluiten")
    End Function

    ''' <summary>Vult het vak met de actieve, klikbare knoppen van de tabel: 1 tot 3 knoppen elk als eigen knop, anders (of bij <paramref name="altijdMenu"/>) één knop «Acties ▾» met een menu. Een knop loopt op de gekozen rijen; na een geslaagde run volgt <paramref name="gedaan"/>.</summary>
    Public Async Function KnoppenbalkAsync(vak As Panel, vanaf As Control, d As Diensten, t As EigenTabel, rijen As Func(Of Task(Of IList(Of EigenRij))), gedaan As Func(Of Task), Optional altijdMenu As Boolean = False) As Task
        ' Clearing first lets the bar be filled again without stacking old buttons.
        vak.Children.Clear()
        Dim knoppen As List(Of EigenKnop)
        ' If loading fails the bar stays empty and no error is shown. Only active knoppen marked
        ' as clickable appear.
        Try : knoppen = (Await d.EigenKnoppen.KnoppenAsync(t.Id)).Where(Function(x) x.Actief AndAlso x.Klik).ToList : Catch : Return : End Try
        If knoppen.Count = 0 Then Return
        Dim klik = Async Function(kn As EigenKnop) As Task
                       Dim gekozen = Await rijen()
                       ' Nothing from rijen() cancels quietly, with no message.
                       If gekozen Is Nothing Then Return
                       ' gedaan runs only after the knop actually ran, not after a cancel or an
                       ' empty selection.
                       If (Await KlikAsync(vanaf, d, t, kn, gekozen)) AndAlso gedaan IsNot Nothing Then Await gedaan()
                   End Function
        If knoppen.Count <= 3 AndAlso Not altijdMenu Then
            ' 1-3 knoppen: elk een eigen knop.
            For Each k In knoppen
                Dim kn = k
                Dim b As New Button With {.Content = kn.Naam, .VerticalAlignment = VerticalAlignment.Top}
                b.Classes.Add("Secondary") : ToolTip.SetTip(b, PrivoNix.Eigen.KnopRegels.Zin(kn, t))
                AddHandler b.Click, Async Sub(_s, _e)
                                        ' The button stays disabled during the run, so a second
                                        ' click cannot start a parallel run on the same rows.
                                        ' Finally re-enables it even when the run throws.
                                        b.IsEnabled = False
                                        Try
                                            Await klik(kn)
                                        Finally
                                            b.IsEnabled = True
                                        End Try
                                    End Sub
                vak.Children.Add(b)
            Next
        Else
            ' Meer knoppen, of altijd een menu gevraagd: één knop «Acties ▾» met een keuzemenu.
            Dim menuBtn As New Button With {.Content = "Acties ▾", .VerticalAlignment = VerticalAlignment.Top}
            menuBtn.Classes.Add("Secondary") : ToolTip.SetTip(menuBtn, "De knoppen van deze tabel, voor de gekozen rijen.")
            AddHandler menuBtn.Click, Sub(_s, _e)
                                          ' The menu is built fresh on each click, but from the
                                          ' list loaded when the bar was filled. Changed knoppen
                                          ' appear only after the bar is filled again.
                                          Dim menu As New MenuFlyout
                                          For Each k In knoppen
                                              Dim kn = k
                                              Dim i As New MenuItem With {.Header = kn.Naam}
                                              ToolTip.SetTip(i, PrivoNix.Eigen.KnopRegels.Zin(kn, t))
                                              AddHandler i.Click, Async Sub(__s, __e) Await klik(kn)
                                              menu.Items.Add(i)
                                          Next
                                          menu.ShowAt(menuBtn)
                                      End Sub
            vak.Children.Add(menuBtn)
        End If
    End Function

    ''' <summary>Voert een eigen knop uit op de gekozen rijen. Bij meer dan één rij wordt eerst bevestiging gevraagd. Geeft True als de knop gedraaid heeft.</summary>
    Public Async Function KlikAsync(vanaf As Control, d As Diensten, t As EigenTabel, k As EigenKnop, rijen As IList(Of EigenRij)) As Task(Of Boolean)
        If rijen.Count = 0 Then
            Await Dialoog.VraagAsync(vanaf, k.Naam, "Kies eerst een of meer rijen in de lijst (met Ctrl of Shift kies je er meerdere).", "OK")
            Return False
        End If
        If rijen.Count > 1 Then
            ' VraagAsync gives the index of the chosen button, and 1 is «Uitvoeren». Closing the
            ' dialog or choosing «Annuleren» stops the run.
            If Await Dialoog.VraagAsync(vanaf, k.Naam, VertaalFuncties.VtF($"De knop '{k.Naam}' loopt voor {rijen.Count} {t.Naam.ToLower(System.Globalization.CultureInfo.CurrentCulture)}. Doorgaan?"), "Annuleren", "Uitvoeren") <> 1 Then Return False
        End If
        Dim u As KnopUitkomst = Nothing, fout = ""
        Try : u = Await MaakKnopUitvoerder(d).VoerUitAsync(t, k, rijen, "klik", Wie(d)) : Catch ex As Exception : fout = ex.Message : End Try
        If u Is Nothing Then
            Await Dialoog.VraagAsync(vanaf, k.Naam, VertaalFuncties.Vt("De knop lukte niet: ") & fout, "OK") : Return False
        End If
        ' Eén aangemaakte PDF gaat meteen open; alle bestanden staan ook als knop in de uitkomst.
        Dim pdfs = u.Bestanden.Where(Function(pp) pp.EndsWith(".pdf", StringComparison.OrdinalIgnoreCase)).ToList
        ' Only a single PDF opens automatically. With several, none opens, and all of them remain
        ' buttons in the result.
        If pdfs.Count = 1 Then OpenBestand(pdfs(0))
        Await ToonUitkomstAsync(vanaf, k.Naam, u)
        ' True also when some rows failed (u.Fouten > 0). Only an exception in the run gives
        ' False.
        Return True
    End Function

    ''' <summary>Voert de knoppen uit die na het bewaren van een rij lopen. De uitkomst verschijnt alleen bij fouten.</summary>
    Public Async Function NaBewarenAsync(vanaf As Control, d As Diensten, t As EigenTabel, oud As EigenRij, nieuw As EigenRij) As Task
        ' There is nothing to run when no new row exists or the knoppen service is absent.
        If nieuw Is Nothing OrElse d.EigenKnoppen Is Nothing Then Return
        Dim u As KnopUitkomst = Nothing, fout = ""
        Try : u = Await MaakKnopUitvoerder(d).NaBewarenAsync(t, oud, nieuw, Wie(d)) : Catch ex As Exception : fout = ex.Message : End Try
        If u Is Nothing Then
            Await Dialoog.VraagAsync(vanaf, "Na het bewaren", VertaalFuncties.Vt("De knoppen bij het bewaren lukten niet: ") & fout, "OK") : Return
        End If
        ' A run without errors stays silent.
        If u.Fouten > 0 Then Await ToonUitkomstAsync(vanaf, "Na het bewaren", u)
    End Function

    ''' <summary>De automatische ronde: voert de bedrijfsknoppen uit met de automatische uitvoerder. Geeft een korte samenvatting, of leeg als er niets gebeurde.</summary>
    Public Async Function RondeAsync(d As Diensten) As Task(Of String)
        ' The round needs a database. Without one (or without d) the result is empty, meaning
        ' nothing happened.
        If d?.Database Is Nothing Then Return "" ' geen database: geen ronde om te doen.
        Try
            Dim u = Await MaakKnopUitvoerder(d, automatisch:=True).RondeAsync(Nothing)
            ' Empty only when there are no lines and no melding, so the caller can treat "" as
            ' "nothing happened".
            Return If(u.Regels.Count = 0 AndAlso u.Melding = "", "", "knoppen: " & u.Samenvatting)
        Catch ex As Exception
            ' The round never throws. Errors come back as part of the summary text.
            Return "knoppen: fout: " & ex.Message
        End Try
    End Function

#End Region

End Module
