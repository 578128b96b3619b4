' Builds the e-mail that sends a price-request proposal to one supplier, from a key of the form
' number|supplier or number|supplier|contact. It starts from the base message returned by
' VoorstelAsync, then reads the supplier's name, language and addresses, plus those of the
' optional contact. Next it reads the order row into a DocRij and fills in the recipient, subject,
' body, file name and attachment on that base message. Whenever a step finds nothing, it returns
' Nothing. A shared helper reads whether the system flag for multiple invoices is set.
Imports PrivoNix.Afdrukken
Imports PrivoNix.Documenten
Imports Dapper
Imports Microsoft.Data.SqlClient

Namespace Afdrukken

Partial Public Class SqlVersturen
    Implements PrivoNix.Afdrukken.IVersturen

    ' ---- Mail voor prijsaanvraagvoorstellen ----------------------------------

    Private Async Function PrijsaanvraagVoorstelAsync(ByVal sleutel As String) As Task(Of MailBericht)
        ' Verwacht formaat: "nummer|leveranciernummer" of "nummer|leveranciernummer|contactnummer"
        Dim delen = (If(sleutel, "")).Split("|"c)
        ' Without a supplier part there is nothing to address, so a key like "A123" returns
        ' Nothing.
        If delen.Length < 2 Then Return Nothing

        Dim nummer    As String = delen(0).Trim()
        ' An unparsable supplier leaves leverancier at 0, and the query then looks up relation id
        ' 0.
        Dim leverancier As Integer : Integer.TryParse(delen(1), leverancier)
        ' When there is no third part or it does not parse, contact stays 0, and the join's
        ' @contact <> 0 condition returns empty contact fields.
        Dim contact   As Integer : If delen.Length > 2 Then Integer.TryParse(delen(2), contact)

        Dim basis = Await VoorstelAsync(DocumentSoort.Prijsaanvraag, nummer)
        If basis Is Nothing Then Return Nothing

        Using db = Await _db.OpenAsync()
            ' Taal, naam, e-mailadres en contactgegevens van de specifieke leverancier
            Dim info = Await db.QuerySingleOrDefaultAsync(Of (naam As String, taal As Integer, email As String, contactNaam As String, contactEmail As String))(
                "
SELECT ISNULL(r.name, N''), ISNULL(NULLIF(r.language, 0), 1), ISNULL(r.email, N''), ISNULL(c.name, N''), ISNULL(c.email, N'')
FROM TALTENIX.relation AS r LEFT JOIN TALTENIX.relation_contact AS c ON c.relation_id = r.id AND c.seq_nr = @contact AND @contact <> 0
WHERE r.id = @leverancier", New With {Key .leverancier = leverancier, Key .contact = contact})
            ' ISNULL makes naam non-null for any found row, so Nothing here means the default
            ' tuple: no supplier row exists.
            If info.naam Is Nothing Then Return Nothing

            ' The SQL already turns a NULL or 0 language into 1 before it is converted here.
            Dim taal = Documenttaal.OfNederlands(info.taal)

            ' Document in de juiste taal
            Dim doc = Await db.QuerySingleOrDefaultAsync(Of DocRij)(
                "
SELECT id, 1 AS type, @naam AS naam, @leverancier AS relatie, @taal AS taal, @contactNaam AS contact, N'' AS contact_email, [date] AS datum, date_expiration AS verval,
       N'' AS ogm, ISNULL(total_price, 0) AS excl, ISNULL(total_price, 0) AS incl, ISNULL(ref, N'') AS ref, ISNULL(ref_cust, N'') AS ref_cust,
       ISNULL(project_id, N'') AS project_id, ISNULL(project_name, N'') AS project_name, N'' AS termijn, N'' AS straat, N'' AS postcode, N'' AS gemeente,
       N'' AS tel, N'' AS btw, ISNULL(remark1, N'') AS opm1, ISNULL(remark2, N'') AS opm2, ISNULL(resource_1, N'') AS res1, ISNULL(resource_2, N'') AS res2, N'' AS relref
FROM TALTENIX.[order] WHERE id = @nummer", New With {Key .nummer = nummer, Key .naam = info.naam, Key .leverancier = leverancier, Key .taal = taal, Key .contactNaam = info.contactNaam})
            If doc Is Nothing Then Return Nothing

            ' Sjabloon in de documenttaal; val terug op de standaardmail bij ontbreken
            Dim sjabloon = Await SjabloonInTaalAsync(db, DocumentSoort.PrijaanvraagVoorstel, taal, basis.Bedrijf)
            Dim mailsjabloon = sjabloon.Item1
            Dim taalmelding = sjabloon.Item2
            Dim onderwerp = TaltenixTitel(DocumentSoort.PrijaanvraagVoorstel, taal)

            ' Ontvanger: e-mail van de contactpersoon heeft prioriteit boven die van de leverancier
            basis.Aan        = If(info.contactEmail.Trim() <> "", info.contactEmail.Trim(), info.email.Trim())
            basis.Cc         = mailsjabloon.Cc
            basis.Bcc        = mailsjabloon.Bcc
            ' With a blank template subject, the subject becomes the title plus the order id, such
            ' as "title A123".
            basis.Onderwerp  = Velden(If(mailsjabloon.Onderwerp.Trim() = "", $"{onderwerp} {doc.id}", mailsjabloon.Onderwerp.Trim()), doc, False)
            ' A blank template body falls back to the standard mail text, with {titel} replaced
            ' before the fields are filled.
            basis.Html       = If(String.IsNullOrWhiteSpace(mailsjabloon.Html),
                               Velden(Standaardmail(DocumentSoort.PrijaanvraagVoorstel, taal).Item2.Replace("{titel}", onderwerp), doc, True),
                               Velden(mailsjabloon.Html, doc, True))
            basis.Bestandsnaam = Bestandsnaam($"{doc.id}-{onderwerp}-{info.naam}")
            basis.Taal       = taal
            basis.TaalMelding = taalmelding
            ' Attachments inherited from the base message are dropped, so only the
            ' supplier-language setting below can add one.
            basis.ExtraBijlagen.Clear()

            Dim bijlage As String = Await TaltenixInstellingAsync(db, DocumentSoort.PrijaanvraagVoorstel, "Attachment", taal)
            ' Environment variables in the configured path, such as %NAME%, are expanded, and an
            ' empty setting adds nothing.
            If bijlage <> "" Then basis.ExtraBijlagen.Add(Environment.ExpandEnvironmentVariables(bijlage))

            Return basis
        End Using
    End Function

    ' ---- Meerdere facturen per keer bundelen ---------------------------------

    Private Shared Async Function MeerdereBedrijvenAsync(ByVal conn As SqlConnection) As Task(Of Boolean)
        ' TOP (1) reads a single system row, and any nonzero flag counts as enabled.
        Return (Await conn.ExecuteScalarAsync(Of Integer)("SELECT TOP (1) ISNULL(fl_multiple_invoices, 0) FROM TALTENIX.[system]")) <> 0
    End Function

End Class

End Namespace
