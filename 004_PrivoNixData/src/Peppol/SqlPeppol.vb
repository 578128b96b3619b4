' Sends invoices and credit notes to a Peppol web service, queries and stores their delivery
' status, asks a separate endpoint to explain a rejection, releases invoices for resending and
' checks whether a customer can receive Peppol documents. Each public method opens its own
' database connection through Dapper, reads or updates the invoice row, and closes it before any
' HTTP work starts. Calls to the service first fetch a token with TokenAsync and then go through
' VraagAsync, which returns a success flag with the raw body. Answers are unwrapped with Json and
' read with Veld or Tekst. The status text is written back through BewaarStatusAsync so it can
' still be shown when the service cannot be reached.
Imports System.Text
Imports System.Text.Json
Imports PrivoNix.Peppol
Imports Dapper
Imports Microsoft.Data.SqlClient

Namespace Peppol

''' <summary>
''' De Peppol-facturatie: facturen via de Peppol-dienst versturen, hun stand opvragen en bewaren,
''' een verklaring vragen wanneer een factuur geweigerd wordt, facturen terug vrijgeven
''' en nagaan of een klant via Peppol kan ontvangen.
''' </summary>
Public Class SqlPeppol
    Implements IPeppol

    Private ReadOnly _db As TaltenixDatabase
    ''' <summary>
    ''' Called each time settings are needed rather than read once, so changed URLs take effect
    ''' without creating a new instance.
    ''' </summary>
    Private ReadOnly _verbinding As Func(Of PeppolVerbinding)

    ''' <summary>
    ''' Shared by VerstuurAsync, VernieuwAsync and StatusAsync; nulls become empty strings or false
    ''' so the PeppolStatus fields are filled even for invoices never sent. The filter on both id
    ''' and type matters because the same number can exist as invoice and credit note.
    ''' </summary>
    Private Const StatusSql As String = "
SELECT id AS Nummer, type AS Type, CAST(ISNULL(fl_sent_to_peppol, 0) AS bit) AS Verstuurd,
       ISNULL(peppol_invoice_id, N'') AS PeppolId, ISNULL(peppol_status, N'') AS Status
FROM TALTENIX.invoice WHERE id = @nummer AND type = @type"

    ''' <summary>
    ''' One client shared by all instances and reused for every request; a call that takes longer
    ''' than 60 seconds fails with an exception, which the callers report as the service being
    ''' unreachable.
    ''' </summary>
    Private Shared ReadOnly Http As New Net.Http.HttpClient() With {
        .Timeout = TimeSpan.FromSeconds(60)
    }

    ''' <summary>
    ''' Row for the recipient check: the relation's flag and GLN, plus the GLN and flag of the
    ''' chosen delivery address, which take precedence when present.
    ''' </summary>
    Private Class FactuurRij
        Public Property Relatie As Integer
        Public Property Bedrijf As Integer
        Public Property Taal As Integer

        Public Property Ontvanger As Boolean
        Public Property Gln As String = ""

        Public Property LeverGln As String = ""
        Public Property LeverOntvanger As Boolean
    End Class

    Public Sub New(db As TaltenixDatabase, verbinding As Func(Of PeppolVerbinding))
        _db = db
        _verbinding = verbinding
    End Sub

    ''' <summary>De factuur klaarzetten en versturen.</summary>
    Public Async Function VerstuurAsync(nummer As String, type As Integer, pdfPad As String) As Task(Of PeppolResultaat) Implements IPeppol.VerstuurAsync
        ' Only VerstuurAsync fills and returns this object on success; the early exits build new
        ' results through fout or directly.
        Dim resultaat As New PeppolResultaat
        Dim fout = Function(t As String) New PeppolResultaat() With {.Fout = t}
        Dim bedrijfId As String
        Dim ubl As String

        Using conn = Await _db.OpenAsync()
            Dim status = Await conn.QuerySingleOrDefaultAsync(Of PeppolStatus)(StatusSql,
                New With {.nummer = nummer, .type = type})
            resultaat.Status = status

            If status Is Nothing Then Return fout("Deze factuur bestaat niet (meer).")
            ' A send that ended in an error is excluded here and refused by the next check, which
            ' asks for a release first.
            If status.Verstuurd AndAlso status.Toestand <> PeppolToestand.Fout Then Return fout("Deze factuur is al via Peppol verstuurd.")
            If status.Toestand = PeppolToestand.Fout Then Return fout("Deze factuur gaf een Peppol-fout. Geef ze eerst terug vrij (na het verbeteren).")

            '--- de ontvanger
            Dim rij = Await conn.QuerySingleAsync(Of FactuurRij)("
SELECT ISNULL(i.relation_id, 0) AS Relatie, ISNULL(i.invoice_company, 0) AS Bedrijf, ISNULL(NULLIF(i.language, 0), 1) AS Taal,
       CAST(ISNULL(r.fl_receivePeppolInvoice, 0) AS bit) AS Ontvanger, ISNULL(r.glnnr, N'') AS Gln,
       ISNULL(d.glnnr, N'') AS LeverGln, CAST(ISNULL(d.fl_gln_receivePeppolInvoice, 0) AS bit) AS LeverOntvanger
FROM TALTENIX.invoice AS i LEFT JOIN TALTENIX.relation AS r ON r.id = i.relation_id
LEFT JOIN TALTENIX.relation_delivery AS d ON d.relation_id = i.relation_id AND d.seq_nr = i.project_address_seq_nr AND ISNULL(i.project_address_seq_nr, 0) <> 0
WHERE i.id = @nummer AND i.type = @type",
                New With {.nummer = nummer, .type = type})
            ' The delivery address only joins when project_address_seq_nr is non-zero, and the
            ' language falls back to 1 when it is null or 0. If the delivery GLN is non-blank, its
            ' own flag decides; otherwise the relation's flag decides. Example: LeverGln "  "
            ' trims to empty, so a relation with Ontvanger False is refused even if LeverOntvanger
            ' is True.
            If If(rij.LeverGln.Trim() <> "", Not rij.LeverOntvanger, Not rij.Ontvanger) Then
                Return New PeppolResultaat() With {.GeenOntvanger = True, .Status = resultaat.Status,
                    .Fout = "Deze klant staat niet als Peppol-ontvanger."}
            End If

            ' Resolved before validation so a missing registration is reported without building
            ' the UBL.
            bedrijfId = Await BedrijfIdAsync(conn, rij.Bedrijf)
            If bedrijfId = "" Then Return fout("Het bedrijf is nog niet geregistreerd bij Peppol. Doe dat in TALTENIX (Facturen, Acties, Peppol-instellingen).")

            ' Any non-empty text from the check is a list of problems and stops the send before
            ' the document is built.
            Dim res = Await UblFactuur.ControleerAsync(conn, _db.SchemaPrefix, nummer, type, rij.Taal, True)
            If res <> "" Then Return fout("De factuur is nog niet klaar voor Peppol: " & res)

            ' The UBL is built and post-processed while the connection is still open; the
            ' connection closes before the HTTP calls below.
            ubl = UblFactuur.VervangTekens(Await UblFactuur.MaakAsync(conn, _db.SchemaPrefix, nummer, type, pdfPad, False))
        End Using

        '--- aanmelden en versturen
        If String.IsNullOrWhiteSpace(_verbinding().TokenUrl) Then
            ' Checked here so the user gets a setup message; TokenAsync would otherwise throw and
            ' the message would say the service is unreachable.
            Return fout("De aanmelding bij de Peppol-dienst van TALTENIX is nog niet ingevuld (Instellingen, Peppol).")
        End If

        Dim peppolId As String
        Try
            Dim token = Await TokenAsync()
            ' Type 2 goes to the credit-note endpoint, every other type to the invoice endpoint.
            ' Example: nummer " F123 " with type 2 gives
            ' "creditnote?supplierId=…&fileName=F123.XML", with both values URL-escaped.
            Dim pad = If(type = 2, "creditnote", "invoice") &
                      $"?supplierId={Uri.EscapeDataString(bedrijfId)}&fileName={Uri.EscapeDataString(nummer.Trim() & ".XML")}"
            Dim antwoord = Await VraagAsync(Net.Http.HttpMethod.Post, pad, token, ubl)
            resultaat.Antwoord = antwoord.Item2
            ' A non-success HTTP status is reported with the body cut to 300 characters; nothing
            ' is written to the database in that case.
            If Not antwoord.Item1 Then
                Return New PeppolResultaat() With {.Fout = "Peppol weigerde de factuur: " & Kort(antwoord.Item2),
                    .Antwoord = antwoord.Item2, .Status = resultaat.Status}
            End If
            ' Veld returns "" when the body is not JSON or has no "id", which the check below
            ' turns into an error.
            peppolId = Veld(antwoord.Item2, "id")
        Catch ex As Exception
            Return New PeppolResultaat() With {.Fout = "De Peppol-dienst is niet bereikbaar: " & ex.Message, .Status = resultaat.Status}
        End Try

        If peppolId = "" Then Return New PeppolResultaat() With {.Fout = "Peppol gaf geen nummer terug: " & Kort(resultaat.Antwoord),
            .Antwoord = resultaat.Antwoord, .Status = resultaat.Status}

        '--- het nummer en de status bewaren
        Using conn2 = Await _db.OpenAsync()
            ' The invoice counts as sent from here: Peppol id stored, status "created", the
            ' general sent flag set and the send date set to the server's current date without
            ' time.
            Await conn2.ExecuteAsync("
UPDATE TALTENIX.invoice SET peppol_invoice_id = @peppolId, fl_sent_to_peppol = 1, peppol_status = N'created', fl_sent = 1, date_sent = CAST(GETDATE() AS date)
WHERE id = @nummer AND type = @type", New With {.nummer = nummer, .type = type, .peppolId = peppolId})
            ' Reread on a new connection so the caller sees the values as stored rather than those
            ' built in memory.
            resultaat.Status = Await conn2.QuerySingleOrDefaultAsync(Of PeppolStatus)(StatusSql, New With {.nummer = nummer, .type = type})
        End Using

        Return resultaat
    End Function

    ''' <summary>De stand van de factuur bij Peppol vragen, de status bewaren en de stand teruggeven.</summary>
    Public Async Function VernieuwAsync(nummer As String, type As Integer) As Task(Of PeppolResultaat) Implements IPeppol.VernieuwAsync
        Dim status As PeppolStatus
        Dim bedrijf As Integer
        Using conn = Await _db.OpenAsync()
            status = Await conn.QuerySingleOrDefaultAsync(Of PeppolStatus)(StatusSql,
                New With {.nummer = nummer, .type = type})
            If status Is Nothing Then Return New PeppolResultaat() With {.Fout = "Deze factuur bestaat niet (meer)."}

            ' The billing company decides which supplier id is used in the status query.
            bedrijf = Await conn.ExecuteScalarAsync(Of Integer)(
                "SELECT ISNULL(invoice_company, 0) FROM TALTENIX.invoice WHERE id = @nummer AND type = @type",
                New With {.nummer = nummer, .type = type})
        End Using

        ' No stored Peppol id: an error only if the invoice is flagged as sent, otherwise an empty
        ' error because it was simply never sent.
        If status.PeppolId.Trim() = "" Then Return New PeppolResultaat() With {.Status = status, .Fout = If(status.Verstuurd, "Er is geen Peppol-nummer bewaard bij deze factuur.", "")}

        ' Only the status text comes from the service; the identity fields are copied back from
        ' the stored row.
        Dim resultaat = Await OpvragenAsync(nummer, type, status.PeppolId, bedrijf)
        resultaat.Status.Nummer = status.Nummer
        resultaat.Status.Type = status.Type
        resultaat.Status.Verstuurd = status.Verstuurd
        resultaat.Status.PeppolId = status.PeppolId

        '--- de status bewaren, behalve wanneer de dienst niet bereikbaar was
        If resultaat.Fout = "" OrElse resultaat.Status.Status <> "" Then
            Await BewaarStatusAsync(nummer, type, resultaat.Status.Status)
        End If

        Return resultaat
    End Function

    ''' <summary>De stand van de factuur bij Peppol opvragen en in de status zetten.</summary>
    Private Async Function OpvragenAsync(nummer As String, type As Integer, peppolId As String, bedrijf As Integer) As Task(Of PeppolResultaat)
        ' Callers read Status.Status to tell a service answer (filled) from an unreachable service
        ' (left empty with Fout set).
        Dim resultaat As New PeppolResultaat()
        Try
            Dim bedrijfId As String
            Using conn = Await _db.OpenAsync()
                bedrijfId = Await BedrijfIdAsync(conn, bedrijf)
            End Using
            Dim token = Await TokenAsync()
            ' Same endpoint choice as sending, but as a GET with the stored Peppol id instead of a
            ' file name.
            Dim pad = If(type = 2, "creditnote", "invoice") & $"?supplierId={Uri.EscapeDataString(bedrijfId)}&invoiceId={Uri.EscapeDataString(peppolId.Trim())}"
            Dim antwoord = Await VraagAsync(Net.Http.HttpMethod.Get, pad, token, Nothing)
            resultaat.Antwoord = antwoord.Item2

            If Not antwoord.Item1 Then
                ' Any non-success answer is treated as a send error; a body mentioning
                ' "documentNotFound" gets a message advising release and resend.
                resultaat.Status.Status = "send-error"
                '--- Peppol kent de factuur soms niet meer: dan is het versturen nooit gelukt
                resultaat.Fout = If(antwoord.Item2.Contains("documentNotFound"),
                    "Peppol kent deze factuur niet (meer): het versturen is waarschijnlijk nooit gelukt. Geef ze terug vrij en verstuur ze opnieuw.",
                    "Peppol: " & Kort(antwoord.Item2))
                Return resultaat
            End If

            ' The body may arrive as a JSON string wrapping the real object, so it is unwrapped
            ' before parsing; a parse error falls into the catch below.
            Using doc = JsonDocument.Parse(Json(antwoord.Item2))
                Dim toestand = Tekst(doc.RootElement, "status")
                If toestand = "send-error" Then
                    Dim redenen As New List(Of String)
                    Dim fouten As JsonElement
                    If doc.RootElement.TryGetProperty("errors", fouten) AndAlso fouten.ValueKind = JsonValueKind.Array Then
                        For Each fout In fouten.EnumerateArray()
                            Dim reden = Tekst(fout, "code")
                            If reden <> "" Then redenen.Add(reden)
                        Next
                    End If
                    ' Only the last non-empty error code is kept. Example: errors
                    ' [{"code":"A"},{"code":"B"}] gives "send-error - B".
                    If redenen.Count > 0 Then toestand = toestand & " - " & redenen.Last()
                End If
                resultaat.Status.Status = toestand
            End Using
        Catch ex As Exception
            resultaat.Fout = "De Peppol-dienst is niet bereikbaar: " & ex.Message
        End Try

        Return resultaat
    End Function

    ''' <summary>
    ''' De status van de factuur bewaren, zodat ze overblijft wanneer Peppol ontoegankelijk is.
    ''' </summary>
    Private Async Function BewaarStatusAsync(nummer As String, type As Integer, status As String) As Task
        Dim s = If(status, "")
        ' Any status starting with "error", in any case, is stored as "send-error". Example:
        ' "ERROR_timeout" becomes "send-error".
        If s.StartsWith("error", StringComparison.OrdinalIgnoreCase) Then s = "send-error"

        Using conn = Await _db.OpenAsync()
            ' The extra condition skips the write when the stored value already matches; Kort
            ' limits the text to 200 characters plus an ellipsis.
            Await conn.ExecuteAsync(
                "UPDATE TALTENIX.invoice SET peppol_status = @s WHERE id = @nummer AND type = @type AND ISNULL(peppol_status, N'') <> @s",
                New With {.nummer = nummer, .type = type, .s = Kort(s, 200)})
        End Using
    End Function

    ''' <summary>De stand van alle verstuurde facturen die nog ter verwerking staan vernieuwen. Geeft (aantal, aantal met fout) terug.</summary>
    Public Async Function VernieuwAllesAsync(Optional annuleer As Threading.CancellationToken = Nothing) As Task(Of (Integer, Integer)) Implements IPeppol.VernieuwAllesAsync
        Dim teVernieuwen As List(Of (String, Integer, String, Integer))
        Using conn = Await _db.OpenAsync(annuleer)
            Dim rijen = Await conn.QueryAsync(Of (String, Integer, String, Integer))(
                New CommandDefinition("
SELECT id, type, ISNULL(peppol_invoice_id, N''), ISNULL(invoice_company, 0) FROM TALTENIX.invoice
WHERE ISNULL(fl_sent_to_peppol, 0) <> 0 AND UPPER(ISNULL(peppol_status, N'')) <> N'SENT'
  AND ISNULL(fl_active, 0) <> 0 AND ISNULL(fl_paid, 0) = 0 AND ISNULL(peppol_invoice_id, N'') <> N''",
                    flags:=CommandFlags.Buffered, cancellationToken:=annuleer))
            ' Copied into a list so the connection can close before the per-invoice HTTP calls.
            teVernieuwen = rijen.Select(Function(x) (x.Item1, x.Item2, x.Item3, x.Item4)).ToList()
        End Using

        Dim fout As Integer = 0
        For Each r In teVernieuwen
            ' Cancellation is checked between invoices; statuses already saved stay saved.
            annuleer.ThrowIfCancellationRequested()
            Dim resultaat = Await OpvragenAsync(r.Item1, r.Item2, r.Item3, r.Item4)
            ' A failure without a status text stops the whole run with an exception instead of
            ' blanking statuses one by one.
            If resultaat.Fout <> "" AndAlso resultaat.Status.Status = "" Then Throw New InvalidOperationException(resultaat.Fout)
            Await BewaarStatusAsync(r.Item1, r.Item2, resultaat.Status.Status)
            ' Counted as an error when PeppolRegels.Toestand classifies the new status as Fout.
            If PeppolRegels.Toestand(True, r.Item3, resultaat.Status.Status) = PeppolToestand.Fout Then fout += 1
        Next

        ' Example: 5 pending invoices of which 2 now have an error give (5, 2).
        Return (teVernieuwen.Count, fout)
    End Function

    ''' <summary>Een verklaring vragen voor de reden waarom Peppol de factuur geweigerd heeft.</summary>
    Public Async Function UitlegAsync(nummer As String, type As Integer, taal As Integer) As Task(Of String) Implements IPeppol.UitlegAsync
        Dim status = Await StatusAsync(nummer, type)
        ' An empty result means there is nothing to explain: no such invoice or no Peppol id.
        If status Is Nothing OrElse status.PeppolId.Trim() = "" Then Return ""

        Dim bedrijf As Integer
        Dim ubl As String
        Using conn = Await _db.OpenAsync()
            bedrijf = Await conn.ExecuteScalarAsync(Of Integer)(
                "SELECT ISNULL(invoice_company, 0) FROM TALTENIX.invoice WHERE id = @nummer AND type = @type",
                New With {.nummer = nummer, .type = type})
            ' The UBL is built here with an empty PDF path and without VervangTekens, unlike when
            ' sending.
            ubl = Await UblFactuur.MaakAsync(conn, _db.SchemaPrefix, nummer, type, "", True)
        End Using

        Dim resultaat = Await OpvragenAsync(nummer, type, status.PeppolId, bedrijf)
        ' An empty answer, as after an exception in OpvragenAsync, gives no explanation.
        If resultaat.Antwoord = "" Then Return ""

        Dim xml = "<?xml version=""1.0"" encoding=""UTF-8""?>" & vbCrLf &
                  "<request>" & vbCrLf &
                  "<errortext><![CDATA[" & Json(resultaat.Antwoord).Replace("]]>", "]]]]><![CDATA[>") & "]]></errortext>" & vbCrLf &
                  "<language>" & If(taal = 2, "FR", "NL") & "</language>" & vbCrLf &
                  "<ubl>" & ubl & "</ubl>" & vbCrLf &
                  "</request>"

        Dim token = Await TokenAsync()
        ' Sent to FoutUrl, not the base URL used by VraagAsync, but with the same token header.
        Using aanvraag As New Net.Http.HttpRequestMessage(Net.Http.HttpMethod.Post, _verbinding().FoutUrl)
            aanvraag.Headers.TryAddWithoutValidation("cftoken", token)
            aanvraag.Content = New Net.Http.StringContent(xml, New UTF8Encoding(False), "application/xml")

            Using antwoord = Await Http.SendAsync(aanvraag)
                Dim inhoud = Await antwoord.Content.ReadAsStringAsync()
                ' A failed status or a body of "false" in any case is treated as no explanation.
                If Not antwoord.IsSuccessStatusCode OrElse inhoud.Trim().Equals("false", StringComparison.OrdinalIgnoreCase) Then Return ""
                Return Json(inhoud)
            End Using
        End Using
    End Function

    ''' <summary>De factuur terug vrijgeven, zodat ze opnieuw verstuurd kan worden.</summary>
    Public Async Function VrijgevenAsync(nummer As String, type As Integer) As Task Implements IPeppol.VrijgevenAsync
        Using conn = Await _db.OpenAsync()
            ' Clears the sent flags and the Peppol id so VerstuurAsync accepts the invoice again;
            ' peppol_status is left unchanged.
            Await conn.ExecuteAsync(
                "UPDATE TALTENIX.invoice SET fl_sent_to_peppol = 0, peppol_invoice_id = N'', fl_sent = 0 WHERE id = @nummer AND type = @type",
                New With {.nummer = nummer, .type = type})
        End Using
    End Function

    ''' <summary>
    ''' Een token ophalen bij de aanmeldings-URL van de Peppol-dienst.
    ''' </summary>
    Private Async Function TokenAsync() As Task(Of String)
        Dim verbinding = _verbinding()
        ' Throws instead of returning a message; callers catch it and report the service as
        ' unreachable.
        If String.IsNullOrWhiteSpace(verbinding.TokenUrl) Then Throw New InvalidOperationException("De aanmelding bij de Peppol-dienst is niet ingevuld.")

        Using antwoord = Await Http.GetAsync(verbinding.TokenUrl)
            ' The whole trimmed body is the token; it is sent as the "cftoken" header on later
            ' requests.
            Dim token = (Await antwoord.Content.ReadAsStringAsync()).Trim()
            If Not antwoord.IsSuccessStatusCode OrElse token = "" Then Throw New InvalidOperationException($"aanmelden mislukt ({CInt(antwoord.StatusCode)})")
            Return token
        End Using
    End Function

    ''' <summary>Een aanvraag sturen naar de Peppol-dienst.</summary>
    Private Async Function VraagAsync(methode As Net.Http.HttpMethod, pad As String, token As String, xml As String) As Task(Of (Boolean, String))
        ' A trailing slash on the base URL is removed so exactly one slash joins it to the path.
        Using aanvraag As New Net.Http.HttpRequestMessage(methode, _verbinding().Url.TrimEnd("/"c) & "/" & pad)
            aanvraag.Headers.TryAddWithoutValidation("cftoken", token)
            If xml IsNot Nothing Then
                aanvraag.Content = New Net.Http.StringContent(xml, New UTF8Encoding(False), "application/xml")
            End If

            Using antwoord = Await Http.SendAsync(aanvraag)
                ' HTTP error statuses are returned as false with their body instead of throwing;
                ' only transport failures and timeouts raise exceptions.
                Dim gelukt = antwoord.IsSuccessStatusCode
                Dim inhoud = Await antwoord.Content.ReadAsStringAsync()
                Return (gelukt, inhoud)
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Het Peppol-nummer waarmee het bedrijf beschouwd moet worden.
    ''' Wanneer met meerdere bedrijven gewerkt wordt, staat het per bedrijf geregistreerd.
    ''' </summary>
    Private Shared Async Function BedrijfIdAsync(conn As SqlConnection, facturatiebedrijf As Integer) As Task(Of String)
        ' Boolean? lets a missing system row read as False through GetValueOrDefault.
        Dim veelvoudig = Await conn.ExecuteScalarAsync(Of Boolean?)("SELECT TOP (1) CAST(ISNULL(fl_multiple_invoices, 0) AS bit) FROM TALTENIX.[system]")
        ' The per-company id is only used when the multiple-companies flag is on and a billing
        ' company is given; a company row without an id returns "".
        If veelvoudig.GetValueOrDefault() AndAlso facturatiebedrijf <> 0 Then
            Return If(Await conn.ExecuteScalarAsync(Of String)("SELECT peppol_companyID FROM TALTENIX.invoice_companies WHERE id = @facturatiebedrijf",
                New With {.facturatiebedrijf = facturatiebedrijf}), "").Trim()
        End If

        ' Otherwise the single id from the system table; null or missing becomes "", which callers
        ' treat as not registered.
        Return If(Await conn.ExecuteScalarAsync(Of String)("SELECT TOP (1) peppol_companyID FROM TALTENIX.[system]"), "").Trim()
    End Function

    ''' <summary>
    ''' Wanneer de Peppol-aanmelding of de registratie van het bedrijf nog ontbreekt, verwijst dit naar de instellingen.
    ''' </summary>
    Public Async Function KlaarAsync(Optional facturatiebedrijf As Integer = 0) As Task(Of String) Implements IPeppol.KlaarAsync
        ' Returns "" when both the login URL and the company registration are present, otherwise
        ' the first missing item as a message.
        If String.IsNullOrWhiteSpace(_verbinding().TokenUrl) Then Return "De aanmelding bij de Peppol-dienst van TALTENIX is nog niet ingevuld (Instellingen, Peppol)."
        Using conn = Await _db.OpenAsync()
            If Await BedrijfIdAsync(conn, facturatiebedrijf) = "" Then Return "Het bedrijf is nog niet geregistreerd bij Peppol. Doe dat in TALTENIX (Facturen, Acties, Peppol-instellingen)."
        End Using
        Return ""
    End Function

    ''' <summary>De bewaarde Peppol-status van de factuur.</summary>
    Public Async Function StatusAsync(nummer As String, type As Integer) As Task(Of PeppolStatus) Implements IPeppol.StatusAsync
        Using conn = Await _db.OpenAsync()
            Return Await conn.QuerySingleOrDefaultAsync(Of PeppolStatus)(StatusSql, New With {.nummer = nummer, .type = type})
        End Using
    End Function

    ''' <summary>Nagaan of een klant bij Peppol bereikbaar is en facturen kan ontvangen.</summary>
    Public Async Function OntvangerAsync(relatieId As Integer) As Task(Of PeppolOntvanger) Implements IPeppol.OntvangerAsync
        Dim identificaties As List(Of String)
        Dim klant As (String, String, Integer)
        Using conn = Await _db.OpenAsync()
            ' When the relation does not exist, the tuple holds default values, so the candidate
            ' list is built from empty strings and country 0.
            klant = Await conn.QuerySingleOrDefaultAsync(Of (String, String, Integer))(
                "SELECT ISNULL(vat, N''), ISNULL(glnnr, N''), ISNULL(country, 1) FROM TALTENIX.relation WHERE id = @relatieId",
                New With {.relatieId = relatieId})
        End Using
        identificaties = PeppolRegels.Referenties(klant.Item1, klant.Item2, klant.Item3)
        If identificaties.Count = 0 Then Return New PeppolOntvanger() With {.Fout = "De klant heeft geen btw-nummer of GLN-nummer."}

        Dim ontvanger As New PeppolOntvanger()
        Try
            Dim token = Await TokenAsync()
            For Each identificatie In identificaties
                ' Set before each attempt, so it ends as the identifier that worked, or the last
                ' one tried when none did.
                ontvanger.Referentie = identificatie
                Dim antwoord = Await VraagAsync(Net.Http.HttpMethod.Get,
                    $"getcustomersupportedformat?customerReference={Uri.EscapeDataString(identificatie)}", token, Nothing)
                ' Reachable only when the call succeeds and the body mentions Invoice 2.1 or
                ' CreditNote 2.1; the first identifier that qualifies ends the loop.
                If antwoord.Item1 AndAlso (antwoord.Item2.Contains("Invoice 2.1") OrElse antwoord.Item2.Contains("CreditNote 2.1")) Then
                    ontvanger.Bereikbaar = True
                    Exit For
                End If
            Next
        Catch ex As Exception
            ontvanger.Fout = "De Peppol-dienst is niet bereikbaar: " & ex.Message
            Return ontvanger
        End Try

        If ontvanger.Bereikbaar Then
            Using conn = Await _db.OpenAsync()
                ' The receive flag is only ever set here, never cleared when the customer is not
                ' reachable.
                Await conn.ExecuteAsync("UPDATE TALTENIX.relation SET fl_receivePeppolInvoice = 1 WHERE id = @relatieId", New With {.relatieId = relatieId})
            End Using
        End If

        Return ontvanger
    End Function

#Region "Hulpfuncties"

    ''' <summary>Een antwoord dat als JSON-tekst tussen aanhalingstekens komt, wordt uitgepakt.</summary>
    Private Shared Function Json(tekst As String) As String
        Dim ruw = If(tekst, "").Trim()
        ' Example: the body "\"{\\\"id\\\":\\\"x\\\"}\"" becomes {"id":"x"}; if deserializing
        ' fails, the outer quotes are just trimmed.
        If ruw.StartsWith("""") Then
            Try
                Return If(JsonSerializer.Deserialize(Of String)(ruw), "")
            Catch
                Return ruw.Trim(""""c)
            End Try
        End If
        Return ruw
    End Function

    ''' <summary>Een veld uit het antwoord van de Peppol-dienst.</summary>
    Private Shared Function Veld(inhoud As String, naam As String) As String
        Try
            ' Any parse failure gives "", so callers need no exception handling for odd bodies.
            Using doc = JsonDocument.Parse(Json(inhoud))
                Return Tekst(doc.RootElement, naam)
            End Using
        Catch
            Return ""
        End Try
    End Function

    Private Shared Function Tekst(e As JsonElement, naam As String) As String
        Dim waarde As JsonElement
        ' Non-string values come back as their JSON text, e.g. the number 42 as "42"; a missing
        ' field or a root that is not an object gives "".
        Return If(e.ValueKind = JsonValueKind.Object AndAlso e.TryGetProperty(naam, waarde),
                 If(waarde.ValueKind = JsonValueKind.String, waarde.GetString(), waarde.ToString()), "")
    End Function

    Private Shared Function Kort(s As String, Optional n As Integer = 300) As String
        s = If(s, "").Trim()
        ' Example: a 350-character text with n = 300 returns the first 300 characters followed by
        ' "…".
        Return If(s.Length <= n, s, s.Substring(0, n) & "…")
    End Function

#End Region
End Class

End Namespace
