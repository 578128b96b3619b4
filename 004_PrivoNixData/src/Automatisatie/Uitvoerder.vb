' Runs one automation round: it gathers value changes and scheduled time events from
' IAutomatisatie, matches each against the active rules with Past, and carries out every matching
' rule's actions, filling @-fields in their texts through Veld. Outcomes become AutoLogRegel
' entries in one list and are counted in an AutoRonde as done, proof or error. That list is handed
' to LogAsync once, at the end of the round, also after a failure caught inside it. Mail, HTML
' conversion and the optional services are injected, and an hourly run count per rule and document
' stops rules from re-triggering each other endlessly.
Imports PrivoNix.Automatisatie
Imports PrivoNix.Documenten

Namespace Automatisatie

''' <summary>De bewegende kant: pakt wijzigingen, bepaalt welke regels erbij passen, voert uit — en
''' logt alles.</summary>
''' <remarks>
''' `RondeAsync` is de hele ronde. Een actie kan @-velden (soort, nummer, klant, omschrijving,
''' status, toestand, door, en @vorigestatus voor de waarde ervoor) in de tekst zetten; ze worden
''' per document ingevuld. Liep een regel het laatste uur al te vaak op hetzelfde document, dan
''' slaat de uitvoerder hem over en zegt het logboek dat er mogelijk een lus tussen regels is.
''' </remarks>
Public Class Uitvoerder

    ''' <summary>
    ''' Recorded as the author of every change the automation makes; the task action also compares
    ''' against it to recognise documents last edited by a rule.
    ''' </summary>
    Public Const Door = "ERP-auto"

    ''' <summary>
    ''' Limit on runs of one rule on one document in the last hour: once KerenAsync reports 3 or
    ''' more, the rule is skipped for that document.
    ''' </summary>
    Private Const MaxPerUur = 3


    Private ReadOnly _automatisatie As IAutomatisatie
    ''' <summary>
    ''' Sends a mail and returns an error text; an empty result counts as success.
    ''' </summary>
    Private ReadOnly _mail As Func(Of Global.PrivoNix.Afdrukken.MailBericht, String)
    Private ReadOnly _naarHtml As Func(Of String, String)
    Private ReadOnly _diensten As AutoDiensten


    ''' <summary>
    ''' Without diensten a default AutoDiensten is created, so the order, work order and Slack
    ''' actions rely on what that default provides; a missing Slack service is reported as an error
    ''' per action rather than failing the round.
    ''' </summary>
    Public Sub New(a As IAutomatisatie, mail As Func(Of Global.PrivoNix.Afdrukken.MailBericht, String), naarHtml As Func(Of String, String), Optional diensten As AutoDiensten = Nothing)
        _automatisatie = a
        _mail = mail
        _naarHtml = naarHtml
        _diensten = If(diensten, New AutoDiensten())
    End Sub


    ''' <summary>De tekst met de @-velden ingevuld, voor het document dat de regel net raakte.</summary>
    Private Shared Function Veld(t As String, doc As AutoDocument, soortNaam As String, vorige As String) As String
        ' A null template becomes empty text. Replacements are ordinal and case-sensitive, so
        ' "@Klant" stays as written; @vorigestatus receives the label computed by the caller, not
        ' a raw number.
        Return If(t, "") _
            .Replace("@soort", soortNaam).Replace("@nummer", doc.Id).Replace("@klant", doc.Klant) _
            .Replace("@omschrijving", doc.Omschrijving).Replace("@vorigestatus", vorige) _
            .Replace("@status", doc.Status).Replace("@toestand", doc.Toestand).Replace("@door", doc.Door)
    End Function

    ''' <summary>Of deze regel op deze ene wijziging past. Een tijd-regel past alleen op zijn eigen
    ''' tijd-gebeurtenis; een andere regel op een wijziging van zijn soort naar zijn doel. Blijft de
    ''' waarde gelijk, dan past hij niet.</summary>
    Public Shared Function Past(r As AutoRegel, g As AutoGebeurtenis) As Boolean
        ' Time events and time rules only match each other, and only when the event was produced
        ' for that exact rule id, so a time rule never fires on an ordinary change.
        If g.IsTijd OrElse r.Trigger = "tijd" Then
            Return g.IsTijd AndAlso r.Trigger = "tijd" AndAlso g.RegelId = r.Id
        End If
        ' The document kind is compared case-insensitively; all later checks only run for the
        ' rule's own kind.
        If Not String.Equals(r.Soort, g.Soort, StringComparison.OrdinalIgnoreCase) Then Return False

        If r.Veld = "toestand" Then
            ' Een toestand-wijziging: kijk naar de toestand voor en na de stap.
            If Not String.Equals(g.NaarToestand, r.Naar, StringComparison.OrdinalIgnoreCase) Then Return False
            ' A newly created document has no previous state to compare, so the rule's OokNieuw
            ' flag alone decides.
            If g.IsNieuw Then Return r.OokNieuw
            ' A step that leaves the state unchanged never matches, even when the target equals
            ' the current state.
            If String.Equals(g.VanToestand, g.NaarToestand, StringComparison.OrdinalIgnoreCase) Then Return False
            ' An empty Van means "from any state"; otherwise the previous state must match,
            ' ignoring case.
            Return r.Van = "" OrElse String.Equals(g.VanToestand, r.Van, StringComparison.OrdinalIgnoreCase)
        End If

        Dim naar = 0
        ' Status rules store their target as text; a value that does not parse as an integer never
        ' matches. Example: Naar "3" matches an event ending at status 3, Naar "x" matches
        ' nothing.
        If Not Integer.TryParse(r.Naar, naar) OrElse g.NaarStatus <> naar Then Return False
        If g.IsNieuw Then Return r.OokNieuw
        ' Not new, so the previous status is read; a step such as 3 → 3 is not a change and is
        ' rejected.
        If g.VanStatus.Value = g.NaarStatus Then Return False
        Dim van = 0
        ' Example: rule Van "1", Naar "3": a 1 → 3 event matches, 2 → 3 does not; with Van "" both
        ' match.
        Return r.Van = "" OrElse (Integer.TryParse(r.Van, van) AndAlso g.VanStatus.Value = van)
    End Function


    ''' <summary>Eén ronde: wat is veranderd, wat past er, wat gebeurt er.</summary>
    Public Async Function RondeAsync() As Task(Of AutoRonde)
        Dim resultaat As New AutoRonde
        Dim log As New List(Of AutoLogRegel)

        Try
            ' Inactive rules are dropped here, so they neither request changes nor take part in
            ' matching.
            Dim regels = (Await _automatisatie.RegelsAsync()).Where(Function(r) r.Actief).ToList()
            ' This return happens inside the Try, so the logbook step at the end is not reached;
            ' nothing is written for a round without active rules.
            If regels.Count = 0 Then
                resultaat.Melding = "Geen actieve regels."
                Return resultaat
            End If

            ' De soorten, één keer aan het begin van de ronde: naam en status-namen bij het logboek.
            Dim soorten = Await _automatisatie.SoortenAsync()
            ' Display name of a document kind, falling back to the key itself when the kind is
            ' unknown.
            Dim soortNaam As Func(Of String, String) = Function(s) If(soorten.FirstOrDefault(Function(x) x.Sleutel = s)?.Naam, s)
            Dim statusLabel As Func(Of String, Integer?, String) =
                Function(s, v)
                    ' A missing value means the document is new, shown as "(nieuw)" rather than a
                    ' number.
                    If Not v.HasValue Then Return "(nieuw)"

                    ' Het label van de stap voor in 't logboek; onbekende stap → het getal zelf.
                    Dim soort As AutoSoort = soorten.FirstOrDefault(Function(x) x.Sleutel = s)
                    Dim naam = If(soort Is Nothing, Nothing, soort.Statussen.FirstOrDefault(Function(x) x.Item1 = v.Value).Item2)
                    ' Example: status 4 with no label defined for that kind is shown as "4".
                    Return If(String.IsNullOrEmpty(naam), CStr(v.Value), naam)
                End Function

            ' Eerst de wijzigingen van de gewone regels, daarna de gebeurtenissen van elke tijd-regel.
            Dim gebeurtenissen As List(Of AutoGebeurtenis) = Await _automatisatie.WijzigingenAsync(
                regels.Where(Function(r) r.Trigger <> "tijd").Select(Function(r) r.Soort))
            ' Each time rule asks for its own events; they are appended after the ordinary
            ' changes, so time events are processed last.
            For Each regel In regels.Where(Function(x) x.Trigger = "tijd")
                gebeurtenissen.AddRange(Await _automatisatie.TijdAsync(regel))
            Next
            ' Counts ordinary changes and time events together, before any matching; events that
            ' match no rule still count.
            resultaat.Wijzigingen = gebeurtenissen.Count

            Dim datumLabel As Func(Of String, String, String) =
                Function(s, k)
                    ' Wat de datumrij van 't document heet; onbekend → de kolomnaam zelf.
                    Dim soort As AutoSoort = soorten.FirstOrDefault(Function(x) x.Sleutel = s)
                    Dim naam = If(soort Is Nothing, Nothing, soort.Datums.FirstOrDefault(Function(x) x.Item1 = k).Item2)
                    ' Unlike the status label, only a missing name falls back to the column name;
                    ' an empty name is kept.
                    Return If(naam, k)
                End Function

            ' Per wijziging alle passende regels, per regel alle acties.
            For Each g In gebeurtenissen
                For Each regel In regels.Where(Function(r) Past(r, g))
                    ' Describes the trigger for the log. Example for a time rule with Dagen -5: "5
                    ' dag(en) voor <date label> (dd/MM/yyyy)"; a positive value gives "na".
                    Dim wijziging = If(g.IsTijd, $"{Math.Abs(regel.Dagen)} dag(en) {If(regel.Dagen < 0, "voor", "na")} {datumLabel(regel.Soort, regel.Datum)} ({g.Datum:dd/MM/yyyy})",
                        If(regel.Veld = "toestand", $"toestand {If(g.IsNieuw, "(nieuw)", g.VanToestand)} → {g.NaarToestand}",
                           $"status {statusLabel(g.Soort, g.VanStatus)} → {statusLabel(g.Soort, g.NaarStatus)}"))
                    ' Taken once per event and rule, so every log line of this pair carries the
                    ' same timestamp.
                    Dim tijd = Date.Now
                    ' De logregel voor deze wijziging en deze regel:
                    Dim logRegel As Func(Of String, String, String, AutoLogRegel) =
                        Function(actie, uitkomst, melding) New AutoLogRegel With {.Tijd = tijd, .RegelId = regel.Id, .Regel = regel.Naam, .Soort = g.Soort,
                            .Id = g.Id, .Wijziging = wijziging, .Actie = actie, .Uitkomst = uitkomst, .Melding = melding, .Pc = Environment.MachineName}

                    ' Liep deze regel het laatste uur al te vaak op dit document, dan slaan we hem over.
                    If Await _automatisatie.KerenAsync(regel.Id, g.Soort, g.Id) >= MaxPerUur Then
                        ' The skip is logged but not counted in the round's totals, and none of
                        ' this rule's actions run for this event.
                        log.Add(logRegel("", "overgeslagen", $"Deze regel liep het laatste uur al {MaxPerUur} keer op dit document: mogelijk een lus tussen regels."))
                        Continue For
                    End If

                    ' Het document erbij voor de @-velden (van een weggelopen document: minimaal).
                    Dim doc = Await _automatisatie.DocumentAsync(g.Soort, g.Id)
                    ' A document that can no longer be found still gets kind and id, so @soort and
                    ' @nummer are filled while the other @-fields take whatever the empty document
                    ' holds.
                    If doc Is Nothing Then doc = New AutoDocument With {.Soort = g.Soort, .Id = g.Id}
                    ' Computed once per event and rule and shared by every action's @vorigestatus.
                    Dim vorige = statusLabel(g.Soort, g.VanStatus)

                    For Each a In regel.Acties
                        ' Starts as the action kind, so an exception thrown before the description
                        ' is built is still logged under that kind.
                        Dim actie = a.Soort
                        ' Each action has its own Try, so one failing action is logged as an error
                        ' and the remaining actions of the rule still run.
                        Try
                            Select Case a.Soort
                                Case "status"
                                    ' Het document waar 't heen moet; 'zelf' is het document van de wijziging.
                                    Dim doel = If(a.Doel = "zelf", g.Soort, a.Doel)
                                    ' Any other target is looked up as a document related to the
                                    ' triggering one.
                                    Dim id = If(a.Doel = "zelf", g.Id, Await _automatisatie.VerwantAsync(g.Soort, g.Id, a.Doel))
                                    actie = $"{soortNaam(doel)} {id} → status {statusLabel(doel, a.Status)}"
                                    ' In Visual Basic a Nothing string also equals "", so a
                                    ' missing relation is skipped too; Continue For moves on to
                                    ' the next action, and the skip is not counted.
                                    If id = "" Then
                                        log.Add(logRegel($"status {soortNaam(doel)} → {statusLabel(doel, a.Status)}", "overgeslagen", $"Geen {soortNaam(doel).ToLowerInvariant()} gekoppeld aan {g.Id}."))
                                        Continue For
                                    End If

                                    ' In proof mode nothing is changed; the intended step is only
                                    ' logged and counted as proof.
                                    If regel.Proef Then
                                        log.Add(logRegel(actie, "proef", "Zou de status zetten."))
                                        resultaat.Proef += 1
                                    ElseIf Await _automatisatie.ZetStatusAsync(doel, id, a.Status, Door) Then
                                        log.Add(logRegel(actie, "gedaan", ""))
                                        resultaat.Gedaan += 1
                                    Else
                                        log.Add(logRegel(actie, "fout", "Document niet gevonden."))
                                        resultaat.Fouten += 1
                                    End If

                                Case "mail"
                                    Dim onderwerp = Veld(a.Onderwerp, doc, soortNaam(g.Soort), vorige)
                                    Dim tekst = Veld(a.Tekst, doc, soortNaam(g.Soort), vorige)
                                    actie = $"mail aan {a.Aan}: {onderwerp}"
                                    If regel.Proef Then
                                        ' In proof mode the filled-in body is stored as the log
                                        ' message, so it can be checked without sending.
                                        log.Add(logRegel(actie, "proef", tekst))
                                        resultaat.Proef += 1
                                    Else
                                        Dim fout = _mail(New Global.PrivoNix.Afdrukken.MailBericht With {
                                            .Aan = a.Aan, .Onderwerp = onderwerp, .Html = _naarHtml(tekst)})
                                        If fout = "" Then
                                            log.Add(logRegel(actie, "gedaan", ""))
                                            resultaat.Gedaan += 1
                                        Else
                                            log.Add(logRegel(actie, "fout", fout))
                                            resultaat.Fouten += 1
                                        End If
                                    End If

                                Case "slack"
                                    Dim tekst = Veld(a.Tekst, doc, soortNaam(g.Soort), vorige)
                                    actie = $"Slack {If(a.Aan <> "", a.Aan, "(webhook)")}: {tekst}"
                                    ' Checked before proof mode, so a rule in proof mode still
                                    ' reports a missing Slack service as an error.
                                    If _diensten.Slack Is Nothing Then
                                        log.Add(logRegel(actie, "fout", "Slack staat niet aan (Instellingen › Extensies)."))
                                        resultaat.Fouten += 1
                                    ElseIf regel.Proef Then
                                        log.Add(logRegel(actie, "proef", "Zou het bericht posten."))
                                        resultaat.Proef += 1
                                    Else
                                        ' The target is trimmed before posting; an empty target is
                                        ' shown as "(webhook)" in the log.
                                        Dim fout = Await _diensten.Slack.Invoke(a.Aan.Trim(), tekst)
                                        log.Add(logRegel(actie, If(fout = "", "gedaan", "fout"), fout))
                                        If fout = "" Then resultaat.Gedaan += 1 Else resultaat.Fouten += 1
                                    End If

                                Case "opvolgen"
                                    ' Counted from today, not from the event's date. Example:
                                    ' Dagen 7 on a run today gives a follow-up date one week
                                    ' ahead.
                                    Dim datum = Date.Today.AddDays(a.Dagen)
                                    actie = $"opvolgdatum {soortNaam(g.Soort).ToLowerInvariant()} {g.Id} → {datum:dd/MM/yyyy}"
                                    If regel.Proef Then
                                        log.Add(logRegel(actie, "proef", "Zou de opvolgdatum zetten."))
                                        resultaat.Proef += 1
                                    ElseIf Await _automatisatie.ZetOpvolgdatumAsync(g.Soort, g.Id, datum, Door) Then
                                        log.Add(logRegel(actie, "gedaan", ""))
                                        resultaat.Gedaan += 1
                                    Else
                                        log.Add(logRegel(actie, "fout", "Document niet gevonden of geen opvolgdatum."))
                                        resultaat.Fouten += 1
                                    End If

                                Case "order"
                                    ' De orderbevestiging uit 't document dat de regel net raakte; bij een
                                    ' orderbevestiging: de werkvoorbereiding.
                                    Dim maak = If(g.Soort = "orderbevestiging", "werkvoorbereiding", "orderbevestiging")
                                    actie = $"{maak} maken uit {soortNaam(g.Soort).ToLowerInvariant()} {g.Id}"
                                    If regel.Proef Then
                                        ' The action's Dagen field is reused as a flag here: 1
                                        ' asks for a project along with the order confirmation.
                                        log.Add(logRegel(actie, "proef", $"Zou een {maak} maken{If(a.Dagen = 1 AndAlso g.Soort = "offerte", " (met project)", "")}."))
                                        resultaat.Proef += 1
                                    Else
                                        ' Mét dossier en goedgekeurd; een project alleen als de actie het vraagt.
                                        Dim opties As New DoorboekOpties With {.DossierMaken = True, .ProjectMaken = (a.Dagen = 1), .Goedkeuren = True}
                                        Dim res As OrderResultaat
                                        ' Quotes and sales quotes produce an order confirmation;
                                        ' any other kind is handed to the work-order builder as an
                                        ' order confirmation.
                                        Select Case g.Soort
                                            Case "offerte"
                                                res = Await _diensten.Orderbevestigingen.UitOfferteAsync(g.Id, opties)
                                            Case "verkoopofferte"
                                                res = Await _diensten.Orderbevestigingen.UitVerkoopofferteAsync(g.Id, opties)
                                            Case Else
                                                res = Await _diensten.Werkvoorbereidingen.UitOrderbevestigingAsync(g.Id)
                                        End Select

                                        ' Success needs both no error and a number; an empty
                                        ' number without an error is logged as "Er werd niets
                                        ' gemaakt."
                                        If res.Fout = "" AndAlso res.Nummer <> "" Then
                                            log.Add(logRegel($"{actie}: {res.Nummer}", "gedaan", String.Join(" ", res.Meldingen)))
                                            resultaat.Gedaan += 1
                                        Else
                                            log.Add(logRegel(actie, "fout", If(res.Fout <> "", res.Fout, "Er werd niets gemaakt.")))
                                            resultaat.Fouten += 1
                                        End If
                                    End If

                                Case "werkbon"
                                    ' De beurt is de datum van de gebeurtenis, anders vandaag.
                                    Dim beurt = If(g.Datum, Date.Today)
                                    actie = $"werkbon voor contract {g.Id}, beurt {beurt:dd/MM/yyyy}"
                                    If regel.Proef Then
                                        log.Add(logRegel(actie, "proef", "Zou de werkbon maken."))
                                        resultaat.Proef += 1
                                    Else
                                        Dim maak = Await _diensten.Onderhoud.WerkbonMakenAsync(g.Id, g.Datum, beurt, Enumerable.Empty(Of Integer)(), Nothing, Nothing)
                                        If maak.Fout = "" Then
                                            ' On success the work order number joins the action
                                            ' text and the line count becomes the message.
                                            log.Add(logRegel($"{actie}: {maak.werkbonNummer}", "gedaan", $"{maak.Lijnen} lijn(en)"))
                                            resultaat.Gedaan += 1
                                        Else
                                            log.Add(logRegel(actie, "fout", maak.Fout))
                                            resultaat.Fouten += 1
                                        End If
                                    End If

                                Case "taak"
                                    ' De taak is voor wie in de actie staat, anders voor wie het document laatst
                                    ' wijzigde; nooit voor de uitvoerder zelf.
                                    Dim voor = If(a.Aan.Trim() <> "", a.Aan.Trim(), doc.Door)
                                    Dim tekst = Veld(a.Tekst, doc, soortNaam(g.Soort), vorige)
                                    actie = $"taak voor {voor}: {tekst}"
                                    ' Skipped when nobody is named or when the document was last
                                    ' edited by the automation itself, which keeps rules from
                                    ' handing tasks to ERP-auto; the skip is not counted.
                                    If voor = "" OrElse voor = Door Then
                                        log.Add(logRegel(actie, "overgeslagen", "Niemand om de taak aan te geven (het document werd laatst door een regel gewijzigd)."))
                                        Continue For
                                    ElseIf regel.Proef Then
                                        log.Add(logRegel(actie, "proef", "Zou de taak maken."))
                                        resultaat.Proef += 1
                                    Else
                                        ' The call returns nothing to check; only an exception
                                        ' turns this into an error through the action's Catch.
                                        Await _automatisatie.TaakMakenAsync(New ErpTaak With {
                                            .Voor = voor, .Tekst = tekst, .Soort = g.Soort, .DocumentId = g.Id, .Regel = regel.Naam})
                                        log.Add(logRegel(actie, "gedaan", ""))
                                        resultaat.Gedaan += 1
                                    End If
                            End Select
                        Catch ex As Exception
                            ' Logs the description reached so far, so a failure after the
                            ' description was built shows the full action text.
                            log.Add(logRegel(actie, "fout", ex.Message))
                            resultaat.Fouten += 1
                        End Try
                    Next
                Next
            Next

            ' A summary built from the counters; skipped entries and action kinds matched by no
            ' Case add nothing to it.
            resultaat.Melding = $"{resultaat.Wijzigingen} wijziging(en), {resultaat.Gedaan} actie(s) uitgevoerd, {resultaat.Proef} in proefmodus, {resultaat.Fouten} fout(en)."
        Catch ex As Exception
            ' Any failure outside the per-action handling, such as loading rules, events, run
            ' counts or the document, ends the round; entries already collected are still written
            ' below.
            resultaat.Melding = "De ronde lukte niet: " & ex.Message
            resultaat.Fouten += 1
        End Try

        Try
            Await _automatisatie.LogAsync(log) ' ook een mislukte ronde tekent 't logboek
        Catch ex As Exception
            ' A failed save is appended to the summary instead of thrown, so the caller still
            ' receives the round's result.
            resultaat.Melding &= " Logboek bewaren lukte niet: " & ex.Message
        End Try

        Return resultaat
    End Function

End Class

End Namespace
