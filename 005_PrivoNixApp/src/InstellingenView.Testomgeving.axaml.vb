Imports System.IO
Imports Avalonia.Controls
Imports Avalonia.Interactivity
Imports Avalonia.Media
Imports PrivoNix.Data.Beheer
Imports Dapper
Imports Microsoft.Data.SqlClient

Partial Public Class InstellingenView
    Inherits UserControl

    Private Async Function TestomgevingAsync() As Task
        Dim i = Ingevuld()
        Dim resultaat = FindControl(Of TextBlock)("TxtResultaat")
        If String.IsNullOrWhiteSpace(i.Server) OrElse
           String.IsNullOrWhiteSpace(i.Database) Then
            resultaat.Text = Vt("Vul eerst de server en de database in.")
            Return
        End If
        Dim live = i.Database.Trim()
        ' Is Live zelf al een testomgeving (een kloon), dan geldt de
        ' oorspronkelijke database als de echte en is Live de testomgeving.
        ' Anders is Live de echte database.
        Dim kloon = Testomgeving.EchteNaam(live)
        ' When the entered database is already a test copy, its source counts as the real one, so
        ' a fresh copy made from inside the test environment gets the same test name again.
        Dim echt = If(kloon <> "", kloon, live)
        Dim test = Testomgeving.TestNaam(echt)

        ' Gaan we terug naar de echte, of maken we de testomgeving opnieuw
        ' vers? Klare keuze: het uitgangspunt is duidelijk in plaats van een
        ' toggle waarvan de uitkomst niet vanzelfsprekend is.
        Dim meekopie = True
        If kloon <> "" Then
            Dim keuze = Await Dialoog.VraagAsync(Me, "Testomgeving",
                VtF($"Je werkt nu in de testomgeving {live}. Terug naar de echte database {echt}? Of de testomgeving opnieuw vers kopiëren van {echt} (wat je erin testte, ben je dan kwijt)?"),
                "Annuleren", "Opnieuw kopiëren", VtF($"Terug naar {echt}"))
            ' 2 means back to the real database and 1 means copy again; 0 or closing the dialog
            ' cancels.
            Select Case keuze
                Case 2
                    Await OverschakelenAsync(echt)
                    Return
                Case 1
                    ' opnieuw kopiëren: hieronder verder
                Case Else
                    Return
            End Select
        Else
            Dim tekst = Kaart.CreateTextBlock(VtF($"Maakt een kopie van {echt} en {echt}SYSTEM op dezelfde server, als {test} en {test}SYSTEM. Daarin kan je veilig testen: de echte gegevens blijven onaangeroerd. Bestaat de testomgeving al, dan wordt ze vervangen door een verse kopie (wat je erin testte, ben je dan kwijt). Bij een grote database duurt dit enkele minuten."), "Muted")
            tekst.TextWrapping = TextWrapping.Wrap
            Dim uitleg = Kaart.CreateTextBlock(Vt("De testomgeving opent met een eigen profiel, zonder Peppol, Slack, TALTENIX Mobile en HubSpot, en de boekhoudkoppelingen staan er op proef: daar wordt niets echt verstuurd. Dit venster blijft op de echte database."), "Muted")
            uitleg.TextWrapping = TextWrapping.Wrap
            Dim iconen As New CheckBox With {
                .Content = VtF($"Twee iconen op het bureaublad: ‘PRIVONIX - {echt}’ (de echte) en ‘PRIVONIX - {test}’ (de test)"),
                .IsChecked = True
            }
            Dim inhoud As New StackPanel With {
                .Spacing = 10
            }
            inhoud.Children.Add(tekst)
            inhoud.Children.Add(uitleg)
            inhoud.Children.Add(iconen)
            If Await Dialoog.ToonAsync(Me, Vt("Testomgeving maken"), inhoud, 600, "Annuleren", "Maken") <> 1 Then Return
            ' An unset check state counts as unchecked, so no desktop icons are made.
            meekopie = iconen.IsChecked.GetValueOrDefault
        End If
        Dim knop = FindControl(Of Button)("BtnTestomgeving")
        resultaat.Text = Vt("Rechten nakijken…")
        Dim rechten As TestomgevingRechten
        Try
            ' The system database is passed only when starting from the real database; from inside
            ' a test copy an empty name is passed.
            rechten = Await Testomgeving.RechtenAsync(i.ConnectionString(), echt,
                If(kloon = "", i.SysteemDatabase, ""))
        Catch ex As Exception
            resultaat.Text = Vt("Niet gelukt: ") & ex.Message
            Return
        End Try
        If Not rechten.InOrde Then
            resultaat.Text = ""
            ' Laat de rechten regelen in een dialoog.
            Dim gelukt = Await Testomgevingdialoog.ToonRechtenAsync(Me, rechten, i.ConnectionString())
            ' Houd het wachtwoord van de beheerder niet vast.
            Testomgevingdialoog.VergeetBeheerder()
            If Not gelukt Then Return
            ' Kijk opnieuw na of de rechten nu in orde zijn.
            Try
                rechten = Await Testomgeving.RechtenAsync(i.ConnectionString(), echt,
                    If(kloon = "", i.SysteemDatabase, ""))
            Catch ex As Exception
                resultaat.Text = Vt("Niet gelukt: ") & ex.Message
                Return
            End Try
            ' Rights are checked only once more after the dialog; if they are still lacking, this
            ' stops without another attempt.
            If Not rechten.InOrde Then
                resultaat.Text = Vt("De rechten zijn nog niet in orde.")
                Return
            End If
        End If
        ' The Finally block re-enables the button on every exit, including the early return after
        ' a failed copy.
        knop.IsEnabled = False
        Try
            Dim fout = Await Testomgeving.MaakAsync(i.ConnectionString(), echt,
                New Progress(Of String)(Sub(stand) resultaat.Text = stand), , If(kloon = "", i.SysteemDatabase, ""))
            If fout <> "" Then
                resultaat.Text = Vt("Testomgeving maken lukte niet: ") & fout
                Return
            End If
            resultaat.Text = VtF($"✓ Testomgeving {test} klaar.")
            ' De verbindingen naar de oude (weggegooide) testdatabase verlopen;
            ' geef ze vrij zodat de nieuwe database zonder open verbindingen te
            ' vervangen is.
            SqlConnection.ClearAllPools()

            ' Maak ook meteen een eigen profiel voor de testomgeving en, als
            ' gevraagd, snelkoppelingen op het bureaublad: de echte database met
            ' het huidige profiel, de testomgeving met het testprofiel.
            If kloon = "" Then
                ' The profile and shortcuts are made only when starting from the real database;
                ' copying again from inside a test copy reuses the profile saved the first time.
                Dim profielTest = TestProfiel(echt)
                Dim t = i.Kopie()
                t.Database = test
                ' The system database is cleared rather than copied from the current settings.
                t.SysteemDatabase = ""
                t.ZonderKoppelingen()
                Instellingen.BewaarProfiel(profielTest, t)

                Dim bureaublad As New List(Of String)
                If meekopie Then
                    ' Without a current profile, the real shortcut gets no arguments and opens
                    ' with the default profile.
                    Dim profielEcht = If(Instellingen.Profiel <> "",
                        $"--profiel {Instellingen.Profiel}", "")
                    If Snelkoppeling.OpBureaublad($"PRIVONIX - {echt}", profielEcht,
                           VtF($"PRIVONIX op de echte database {echt}"), "") <> "" Then bureaublad.Add($"PRIVONIX - {echt}")
                    If Snelkoppeling.OpBureaublad($"PRIVONIX - {test}", $"--profiel {profielTest}",
                           VtF($"PRIVONIX op de testomgeving {test} (een kopie: niets echt versturen)"), IO.Path.Combine(AppContext.BaseDirectory, "app-test.ico")) <> "" Then bureaublad.Add($"PRIVONIX - {test}")
                End If
                ' With two icons the text reads "Op het bureaublad: ‘PRIVONIX - X’ en ‘PRIVONIX -
                ' Y’." The failure note appears only when icons were asked for; otherwise that
                ' part is empty.
                Dim boodschap = VtF($"De testomgeving {test} is klaar.") & " " &
                    If(bureaublad.Count > 0, VtF($"Op het bureaublad: {String.Join(" en ", bureaublad.Select(Function(g) "‘" & g & "’"))}."),
                       If(meekopie, Vt("De iconen op het bureaublad maken lukte niet."), "")) & " " &
                    Vt("Nu openen?")
                If Await Dialoog.VraagAsync(Me, Vt("Testomgeving klaar"), boodschap, "Later", "Openen") = 1 Then
                    Try
                        ' This starts the same executable with the test profile as a separate
                        ' process, so this window stays on the real database.
                        Global.System.Diagnostics.Process.Start(New Global.System.Diagnostics.ProcessStartInfo(
                            Environment.ProcessPath, $"--profiel {profielTest}") With {.UseShellExecute = False})
                    Catch ex As Exception
                        resultaat.Text = Vt("Openen lukte niet: ") & ex.Message
                    End Try
                End If
            End If
        Finally
            knop.IsEnabled = True
        End Try
    End Function

    ' Zet de instellingen over op een andere database: eerst de verbinding
    ' testen, dan bewaren en het venster herstarten.
    Private Async Function OverschakelenAsync(database As String) As Task
        ' The text box is filled first because TestAsync and Ingevuld read the database name from
        ' the controls.
        FindControl(Of TextBox)("TxtDatabase").Text = database
        ' Enkel als de verbinding met de nieuwe database lukt, wordt er
        ' bewaard en overgeschakeld.
        If Await TestAsync() Then
            ' Ingevuld reads the controls on each call, so the saved settings and the current
            ' settings are two separate reads of the same fields.
            Ingevuld().Bewaar()
            Instellingen.Huidig = Ingevuld()
            _venster?.Herstart()
        End If
    End Function

    Private Async Function TestAsync() As Task(Of Boolean)
        Dim resultaat = FindControl(Of TextBlock)("TxtResultaat")
        resultaat.Text = "Verbinden…"
        Try
            Using verbinding As New SqlConnection(Ingevuld().ConnectionString())
                Await verbinding.OpenAsync()
                ' Loopt ook de bedrijfstabel na, dan is het zeker geen lege of
                ' vreemde database.
                Dim aantal = Await verbinding.ExecuteScalarAsync(Of Integer)(
                    "IF OBJECT_ID(N'TALTENIX.relation') IS NULL SELECT -1 ELSE SELECT COUNT(*) FROM TALTENIX.relation")
                ' COUNT(*) is never negative, so -1 can only mean the table is missing.
                If aantal < 0 Then
                    resultaat.Text = "Verbonden, maar dit is geen TALTENIX-bedrijfsdatabase (geen tabel TALTENIX.relation)."
                    Return False
                End If
                resultaat.Text = $"✓ Verbonden: {aantal:N0} relaties."
                Return True
            End Using
        Catch ex As Exception
            resultaat.Text = "Niet gelukt: " & ex.Message
            Return False
        End Try
    End Function

End Class
