' Reads and saves the contact persons and delivery addresses of a relation in the TALTENIX tables
' with Dapper, truncating every text to its column length first. Saving an existing row uses
' optimistic concurrency: the UPDATE only matches while ts_modif still equals the timestamp read
' earlier, and IntussenAsync turns a miss into a message. New rows get their seq_nr inside
' Nummering.VoegToeMetMaxPlusEenAsync, which hands a connection, transaction and number to an
' insert callback. For a delivery address, a change to its name, street, postcode, city or extra
' first counts the documents that use the address. If there are any, the save returns a question
' instead of saving, and a second call can rewrite their address text in the same transaction.
Imports PrivoNix.Relaties
Imports Dapper
Imports Microsoft.Data.SqlClient

Namespace Relaties
Public Class SqlRelatieDetails
    Implements IRelatieDetails

    ''' <summary>
    ''' Supplies the connections, the user name written to user_crea/user_modif and the schema
    ''' prefix for the code table.
    ''' </summary>
    Private ReadOnly _db As TaltenixDatabase

    Public Sub New(db As TaltenixDatabase)
        _db = db
    End Sub

#Region "Parameter-makers (delen door insert & update)"

    ''' <summary>
    ''' Anonymous property names must match the @-parameters of both the INSERT and UPDATE on
    ''' relation_contact. The .vorige property carries the timestamp read with the row, so the
    ''' UPDATE only matches an unchanged row; the INSERT ignores it.
    ''' </summary>
    Private Function ContactVelden(c As Contactpersoon) As Object
        Return New With {
            .relatie = c.RelatieId,
            .volgnr = c.Volgnr,
            .name = RelatieHulp.Kort(c.Naam, 35),
            .title = RelatieHulp.Kort(c.Titel, 20),
            .functie = RelatieHulp.Kort(c.Functie, 20),
            .department = RelatieHulp.Kort(c.Afdeling, 20),
            .telbusiness = RelatieHulp.Kort(c.TelefoonWerk, 20),
            .telprivate = RelatieHulp.Kort(c.TelefoonPrive, 20),
            .mobile = RelatieHulp.Kort(c.Gsm, 20),
            .email = RelatieHulp.Kort(c.Email, 200),
            .emailprivate = RelatieHulp.Kort(c.EmailPrive, 200),
            .language = c.Taal,
            .remark = RelatieHulp.Kort(c.Opmerking, 255),
            .gebruiker = _db.Gebruiker,
            .vorige = c.GewijzigdOp
        }
    End Function

    ''' <summary>
    ''' The postcode is passed in already converted because building it needs a database lookup on
    ''' the caller's connection/transaction. A negative distance is clamped to 0 (for example -3.5
    ''' becomes 0). A missing distance stays NULL, so the UPDATE keeps the stored value and the
    ''' INSERT writes 0.
    ''' </summary>
    Private Function AdresVelden(a As Leveringsadres, postcodeMetLand As String) As Object
        Return New With {
            .relatie = a.RelatieId,
            .volgnr = a.Volgnr,
            .name = RelatieHulp.Kort(a.Naam, 100),
            .title = RelatieHulp.Kort(a.Titel, 20),
            .street = RelatieHulp.Kort(a.Straat, 255),
            .extra = RelatieHulp.Kort(a.Extra, 255),
            .zipcode = postcodeMetLand, ' incl. afk. land vooraan
            .city = RelatieHulp.Kort(a.Gemeente, 35),
            .country = a.Land,
            .distance = If(a.Afstand.HasValue, Math.Max(0, a.Afstand.Value), CType(Nothing, Double?)),
            .tel = RelatieHulp.Kort(a.Telefoon, 20),
            .email = RelatieHulp.Kort(a.Email, 50),
            .language = a.Taal,
            .remark = RelatieHulp.Kort(a.Opmerking, 100),
            .fl_default = a.IsStandaard,
            .fl_active = a.IsActief,
            .fl_blocked = a.Geblokkeerd,
            .gebruiker = _db.Gebruiker,
            .vorige = a.GewijzigdOp
        }
    End Function

#End Region

#Region "Documenten = aantal projecten/orders/. met dit adres"

    ' Herbruikbare subquery per documenttabel voor het tellen van een adres.
    ' Gebruikt zowel in de detail-query (AantalDocumenten) als in BewaarLeveringsadresAsync
    ' als vangnet vóór de update.
    Private Shared ReadOnly DocumentTabellen As String() = {"estimate", "invoice", "[order]",
                                                             "delivery", "order_customer", "sales_estimate",
                                                             "ticket", "workdoc", "project"}

    Private Shared Function TelDocumentenSql(relatie As String, volgnr As String) As String
        Dim delen As List(Of String) =
            DocumentTabellen.Select(Function(t) $"(SELECT COUNT(*) FROM TALTENIX.{t} WHERE relation_id = {relatie} " &
                                                $"AND project_address_seq_nr = {volgnr})").ToList()
        delen.Add($"(SELECT COUNT(*) FROM TALTENIX.maintenance WHERE rel_id = {relatie} AND prj_address_seq_nr = {volgnr})")
        Return String.Join(" + ", delen)
    End Function

#End Region

#Region "Leveringsadres bewaren (met alle bijhorende documenten)"

    Public Async Function BewaarLeveringsadresAsync(a As Leveringsadres, documenten As AdresOpDocumenten) As Task(Of DetailResultaat) Implements IRelatieDetails.BewaarLeveringsadresAsync
        ' The check uses the name after truncation, matching what would be stored; the result
        ' keeps Volgnr so the caller can tell which address failed.
        If RelatieHulp.Kort(a.Naam, 100) = "" Then Return New DetailResultaat With {.Volgnr = a.Volgnr, .Fout = "Geef een naam (bv. de naam van de werf of het bedrijf)."}

        ' An address needs a saved relation id; no Volgnr is returned because nothing was stored.
        If a.RelatieId = 0 Then Return New DetailResultaat With {.Fout = "Bewaar eerst de relatie."}

        ' NieuwAdres stores the data as a new row even when Volgnr is set, because
        ' VoegAdresToeAsync overwrites a.Volgnr with a fresh number and the existing row stays
        ' untouched.
        If a.Volgnr = 0 OrElse documenten = AdresOpDocumenten.NieuwAdres Then
            Return Await VoegAdresToeAsync(a)
        End If

        ' The postcode is converted before the comparison because the stored zipcode carries the
        ' country prefix; comparing the raw input would always look like a change.
        Using conn = Await _db.OpenAsync
            ' Huidig adres opzoeken om te zien of naam, straat, postcode, gemeente of extra verandert
            Dim postcodeMetLand As String = Await RelatieHulp.PostcodeMetLandAsync(_db, conn, Nothing, a.Land, RelatieHulp.Kort(a.Postcode, 12))
            ' ISNULL makes NULL columns compare as empty strings. If the row no longer exists, the
            ' default tuple holds Nothing, the comparison sees a change, and the UPDATE below then
            ' matches nothing and reports the deletion.
            Dim huidig = Await conn.QuerySingleOrDefaultAsync(Of (Naam As String, Straat As String, Postcode As String, Gemeente As String, Extra As String)) _
                            (
                                "SELECT ISNULL(name, N''), ISNULL(street, N''), ISNULL(zipcode, N''), ISNULL(city, N''), ISNULL(extra, N'')
                     FROM TALTENIX.relation_delivery WHERE relation_id = @relatie AND seq_nr = @volgnr",
                                New With {.relatie = a.RelatieId, .volgnr = a.Volgnr}
                            )

            Dim veranderd As Boolean = huidig.Naam <> RelatieHulp.Kort(a.Naam, 100) OrElse huidig.Straat <> RelatieHulp.Kort(a.Straat, 255) OrElse
                                       huidig.Postcode <> postcodeMetLand OrElse
                                       huidig.Gemeente <> RelatieHulp.Kort(a.Gemeente, 35) OrElse huidig.Extra <> RelatieHulp.Kort(a.Extra, 255)

            ' Vóór de update: tel hoeveel documenten naar dit adres verwijzen (in de database)
            Dim aantalDocumenten As Integer = 0
            ' Only the fields that appear in the document address text trigger the count; changes
            ' to phone, flags or remarks never touch documents.
            If veranderd Then
                aantalDocumenten = Await conn.ExecuteScalarAsync(Of Integer)("SELECT " & TelDocumentenSql("@relatie", "@volgnr"),
                                                                    New With {.relatie = a.RelatieId, .volgnr = a.Volgnr})

                ' Er bestaan documenten dus vraag of ze ook aangepast moeten worden
                If aantalDocumenten > 0 AndAlso documenten = AdresOpDocumenten.Niets Then
                    ' Returns without saving anything, so the caller can ask the user and call
                    ' again with MeeWijzigen or another choice. The count is read outside the
                    ' transaction, before the update.
                    Return New DetailResultaat With {.Volgnr = a.Volgnr, .VraagDocumenten = True, .AantalDocumenten = aantalDocumenten}
                End If
            End If

            ' The address update and the document rewrite commit or roll back together.
            Using tx = conn.BeginTransaction
                ' Adres updaten en optioneel de tekst in de bijhorende documenten aanpassen

                Dim kanUpdate As Integer =
            Await conn.ExecuteAsync(
                "
UPDATE TALTENIX.relation_delivery SET
    name = @name, title = @title, street = @street, extra = @extra, zipcode = @zipcode, city = @city, country = @country,
    distance = ISNULL(@distance, distance),
    tel = @tel, email = @email, language = @language, delivery_remark = @remark,
    fl_default = @fl_default, fl_active = @fl_active, fl_blocked = @fl_blocked,
    ts_modif = GETDATE(), user_modif = @gebruiker
WHERE relation_id = @relatie AND seq_nr = @volgnr
  AND (ts_modif = @vorige OR (ts_modif IS NULL AND @vorige IS NULL))",
                AdresVelden(a, postcodeMetLand),
                transaction:=tx
            )

                ' Zero rows means ts_modif no longer matches (someone else saved) or the row is
                ' gone. The rollback happens before IntussenAsync reads the current row without
                ' the transaction.
                If kanUpdate <> 1 Then
                    tx.Rollback()
                    Return New DetailResultaat With {.Volgnr = a.Volgnr, .Fout = Await IntussenAsync(conn, "relation_delivery", a.RelatieId, a.Volgnr, "leveringsadres")}
                End If

                Dim melding As String = ""
                ' The number reported is the count of txt rows updated by PasDocumentenAanAsync,
                ' which can differ from aantalDocumenten counted earlier.
                If veranderd AndAlso aantalDocumenten > 0 AndAlso documenten = AdresOpDocumenten.MeeWijzigen Then
                    Dim doc As Integer = Await PasDocumentenAanAsync(conn, tx, a.RelatieId, a.Volgnr)
                    melding = $"Het adres werd ook aangepast op {doc} document(en)."
                End If

                tx.Commit()
                Return New DetailResultaat With {.Volgnr = a.Volgnr, .Melding = melding}
            End Using
        End Using
    End Function

    Private Async Function VoegAdresToeAsync(a As Leveringsadres) As Task(Of DetailResultaat)
        Dim nieuwNummer = Await Nummering.VoegToeMetMaxPlusEenAsync(_db, "TALTENIX.relation_delivery", "seq_nr", 1, "relation_id = @relatie",
            New With {.relatie = a.RelatieId},
            Async Function(conn, tx, nummer)
                a.Volgnr = nummer
                Dim postcodeMetLand As String = Await RelatieHulp.PostcodeMetLandAsync(_db, conn, tx, a.Land, RelatieHulp.Kort(a.Postcode, 12))
                Await conn.ExecuteAsync("
INSERT INTO TALTENIX.relation_delivery (
    relation_id, seq_nr, name, title, street, extra, zipcode, zipcode_extension, city, country, language,
    tel, fax, email, distance, contact_id, invoice_id, delivery_remark, invoice_name, fix_transport, vat_type, vat_code,
    fl_attest6_sent, fl_attest6_received, fl_blocked, fl_active, fl_default, entry_date, [year],
    ts_crea, user_crea, ts_modif, user_modif)
VALUES (
    @relatie, @volgnr, @name, @title, @street, @extra, @zipcode, N'', @city, @country, @language,
    @tel, N'', @email, ISNULL(@distance, 0), 0, 0, @remark, N'', 0,
    ISNULL((SELECT vat_type FROM TALTENIX.relation WHERE id = @relatie), 0), ISNULL((SELECT vat_code FROM TALTENIX.relation WHERE id = @relatie), 0),
    0, 0, @fl_blocked, 1, @fl_default, GETDATE(), N'0',
    GETDATE(), @gebruiker, GETDATE(), @gebruiker)",
                 AdresVelden(a, postcodeMetLand), tx)
            End Function)

        Return New DetailResultaat With {.Volgnr = nieuwNummer}
    End Function

    ''' <summary>
    ''' The query row adds Landcode from the code-table join, which is needed to strip the country
    ''' prefix from the postcode; callers only ever see it as Leveringsadres.
    ''' </summary>
    Private Class AdresRij
        Inherits Leveringsadres

        Public Property Landcode As String = ""
    End Class

    ''' <summary>
    ''' Rereads the address inside the transaction, so it sees the values just written. It then
    ''' overwrites the linked txt row of every document for this address. The first two characters
    ''' of zipcode are dropped as the prefix and the rest is trimmed, with the extension appended:
    ''' "AB1234" plus extension "5" becomes "1234 5"; a zipcode of two characters or fewer gives "".
    ''' </summary>
    Private Async Function PasDocumentenAanAsync(conn As SqlConnection, tx As SqlTransaction, relatie As Integer, volgnr As Integer) As Task(Of Integer)
        Dim r = Await conn.QuerySingleAsync(Of (Naam As String, Straat As String, Postcode As String, PostcodeExt As String, Gemeente As String, Extra As String)) _
                                            ("SELECT ISNULL(name, N''), ISNULL(street, N''), ISNULL(zipcode, N''), ISNULL(zipcode_extension, N''), ISNULL(city, N''), ISNULL(extra, N'')
                 FROM TALTENIX.relation_delivery WHERE relation_id = @relatie AND seq_nr = @volgnr",
                 New With {.relatie = relatie, .volgnr = volgnr}, tx)
        Dim postcode As String = (If(r.Postcode.Length > 2, r.Postcode.Substring(2), "")).Trim & If(r.PostcodeExt <> "", " " & r.PostcodeExt, "")
        ' Five CRLF-terminated lines: name, street, "postcode city", extra, and a final empty line
        ' break, for example "Werf\r\nStraat 1\r\n1234 Stad\r\n\r\n".
        Dim adresTekst As String = r.Naam & vbCrLf & r.Straat & vbCrLf & postcode & " " & r.Gemeente & vbCrLf & r.Extra & vbCrLf

        Dim aantal As Integer = 0
        ' Each document table links its address text through project_address = txt.txt_id. The
        ' rows affected are summed, so a document without a txt row adds nothing.
        For Each tabel In DocumentTabellen
            aantal += Await conn.ExecuteAsync($"UPDATE t SET t.txt = @tekst FROM TALTENIX.{tabel} AS e INNER JOIN TALTENIX.txt AS t ON e.project_address = t.txt_id
                      WHERE e.relation_id = @relatie AND e.project_address_seq_nr = @volgnr",
                  New With {.tekst = adresTekst, .relatie = relatie, .volgnr = volgnr}, tx)
        Next
        ' maintenance uses rel_id, prj_address and prj_address_seq_nr instead of the column names
        ' shared by DocumentTabellen.
        aantal += Await conn.ExecuteAsync("UPDATE t SET t.txt = @tekst FROM TALTENIX.maintenance AS e INNER JOIN TALTENIX.txt AS t ON e.prj_address = t.txt_id
                 WHERE e.rel_id = @relatie AND e.prj_address_seq_nr = @volgnr",
              New With {.tekst = adresTekst, .relatie = relatie, .volgnr = volgnr}, tx)
        Return aantal
    End Function

    ''' <summary>
    ''' The table name is interpolated into the SQL, so only the fixed names used in this class may
    ''' be passed. ISNULL on user_modif makes Gebruiker non-Nothing for any existing row, so Nothing
    ''' can only mean no row was found. A NULL ts_modif formats as an empty time in the message.
    ''' </summary>
    Private Shared Async Function IntussenAsync(conn As SqlConnection, tabel As String, relatie As Integer, volgnr As Integer, wat As String) As Task(Of String)
        Dim wijziging = Await conn.QueryFirstOrDefaultAsync(Of (Gebruiker As String, GewijzigdOp As Date?)) _
                            ($"SELECT ISNULL(user_modif, N''), ts_modif FROM TALTENIX.{tabel} WHERE relation_id = @relatie AND seq_nr = @volgnr",
                             New With {.relatie = relatie, .volgnr = volgnr})
        If wijziging.Gebruiker Is Nothing Then Return $"Deze {wat} bestaat niet meer (verwijderd in TALTENIX?)."
        Return $"Deze {wat} werd intussen gewijzigd door {wijziging.Gebruiker} om {wijziging.GewijzigdOp:dd/MM/yyyy HH:mm}. Open de relatie opnieuw."
    End Function

#End Region

#Region "Contactpersonen"

    ''' <summary>
    ''' Maps NULL text to "" and language 0 or NULL to 1, ordered by seq_nr. ts_modif is kept as
    ''' read so a later save can detect concurrent edits.
    ''' </summary>
    Public Async Function ContactpersonenAsync(relatieId As Integer) As Task(Of List(Of Contactpersoon)) Implements IRelatieDetails.ContactpersonenAsync
        Using conn = Await _db.OpenAsync
            Dim lijst = Await conn.QueryAsync(Of Contactpersoon)(
"
SELECT relation_id AS RelatieId, seq_nr AS Volgnr, ISNULL(name, N'') AS Naam, ISNULL(title, N'') AS Titel,
       ISNULL([function], N'') AS Functie, ISNULL(department, N'') AS Afdeling,
       ISNULL(telbusiness, N'') AS TelefoonWerk, ISNULL(telprivate, N'') AS TelefoonPrive, ISNULL(mobile, N'') AS Gsm,
       ISNULL(email, N'') AS Email, ISNULL(emailprivate, N'') AS EmailPrive, ISNULL(NULLIF(language, 0), 1) AS Taal,
       ISNULL(remark, N'') AS Opmerking, ts_modif AS GewijzigdOp
FROM TALTENIX.relation_contact
WHERE relation_id = @relatieId
ORDER BY seq_nr",
    New With {.relatieId = relatieId})
            Return lijst.ToList
        End Using
    End Function

    Public Async Function BewaarContactpersoonAsync(c As Contactpersoon) As Task(Of DetailResultaat) Implements IRelatieDetails.BewaarContactpersoonAsync
        Dim data = c
        If RelatieHulp.Kort(data.Naam, 35) = "" Then Return New DetailResultaat With {.Volgnr = data.Volgnr, .Fout = "Geef een naam."}

        If data.RelatieId = 0 Then Return New DetailResultaat With {.Fout = "Bewaar eerst de relatie."}

        ' Volgnr 0 marks a new contact; the number is set on data inside the callback so that
        ' ContactVelden sends it as @volgnr.
        If data.Volgnr = 0 Then
            Dim nieuwNummer = Await Nummering.VoegToeMetMaxPlusEenAsync(_db, "TALTENIX.relation_contact", "seq_nr", 1, "relation_id = @relatie",
            New With {.relatie = data.RelatieId},
            Async Function(conn, tx, nummer)
                data.Volgnr = nummer
                Await conn.ExecuteAsync("
INSERT INTO TALTENIX.relation_contact (
    relation_id, seq_nr, name, title, [function], department, telbusiness, telprivate, mobile, fax,
    email, emailprivate, homepage, language, remark, rijksregisternr, limosa, login_id, password,
    date_creation, fl_outlook, fl_optin, fl_optout, ts_crea, user_crea, ts_modif, user_modif)
VALUES (
    @relatie, @volgnr, @name, @title, @functie, @department, @telbusiness, @telprivate, @mobile, N'',
    @email, @emailprivate, N'', @language, @remark, N'', N'', N'', N'',
    CAST(GETDATE() AS date), 0, 0, 0, GETDATE(), @gebruiker, GETDATE(), @gebruiker)",
                 ContactVelden(data), tx)
            End Function)
            ' Returns the number the numbering helper reports, which the caller must keep to edit
            ' this contact later.
            Return New DetailResultaat With {.Volgnr = nieuwNummer}
        End If

        Using conn = Await _db.OpenAsync
            ' Same optimistic check as for addresses, but without an explicit transaction because
            ' only one row is written.
            Dim kanUpdate As Integer = Await conn.ExecuteAsync(
    "
UPDATE TALTENIX.relation_contact SET
    name = @name, title = @title, [function] = @functie, department = @department,
    telbusiness = @telbusiness, telprivate = @telprivate, mobile = @mobile,
    email = @email, emailprivate = @emailprivate, language = @language, remark = @remark,
    ts_modif = GETDATE(), user_modif = @gebruiker
WHERE relation_id = @relatie AND seq_nr = @volgnr
  AND (ts_modif = @vorige OR (ts_modif IS NULL AND @vorige IS NULL))",
                ContactVelden(data))

            If kanUpdate = 1 Then Return New DetailResultaat With {.Volgnr = data.Volgnr}
            ' Zero rows: report who changed the contact and when, or that it no longer exists.
            Return New DetailResultaat With {.Volgnr = data.Volgnr, .Fout = Await IntussenAsync(conn, "relation_contact", data.RelatieId, data.Volgnr, "contactpersoon")}
        End Using
    End Function

    ''' <summary>
    ''' Deletes by key without a timestamp check; the result carries the volgnr and no error whether
    ''' or not a row matched.
    ''' </summary>
    Public Async Function VerwijderContactpersoonAsync(relatieId As Integer, volgnr As Integer) As Task(Of DetailResultaat) Implements IRelatieDetails.VerwijderContactpersoonAsync
        Using conn = Await _db.OpenAsync
            Await conn.ExecuteAsync("DELETE FROM TALTENIX.relation_contact WHERE relation_id = @relatieId AND seq_nr = @volgnr",
                                    New With {.relatieId = relatieId, .volgnr = volgnr})
        End Using
        Return New DetailResultaat With {.Volgnr = volgnr}
    End Function

#End Region

#Region "Leveringsadressen"

    Public Async Function LeveringsadressenAsync(relatieId As Integer, inclusiefNietActief As Boolean) As Task(Of List(Of Leveringsadres)) Implements IRelatieDetails.LeveringsadressenAsync
        Dim adressen As List(Of AdresRij)

        Dim sql As String = $"
SELECT d.relation_id AS RelatieId, d.seq_nr AS Volgnr, ISNULL(d.name, N'') AS Naam, ISNULL(d.title, N'') AS Titel,
       ISNULL(d.street, N'') AS Straat, ISNULL(d.extra, N'') AS Extra, ISNULL(d.zipcode, N'') AS Postcode, ISNULL(d.city, N'') AS Gemeente,
       ISNULL(NULLIF(d.country, 0), 1) AS Land, CAST(ISNULL(d.distance, 0) AS float) AS Afstand, ISNULL(d.tel, N'') AS Telefoon, ISNULL(d.email, N'') AS Email,
       ISNULL(NULLIF(d.language, 0), 1) AS Taal, ISNULL(d.delivery_remark, N'') AS Opmerking,
       CAST(ISNULL(d.fl_default, 0) AS bit) AS IsStandaard, CAST(ISNULL(d.fl_active, 0) AS bit) AS IsActief,
       CAST(ISNULL(d.fl_blocked, 0) AS bit) AS Geblokkeerd, d.ts_modif AS GewijzigdOp,
       {TelDocumentenSql("d.relation_id", "d.seq_nr")} AS AantalDocumenten,
       ISNULL(lc.descr_l1, N'') AS Landcode
FROM TALTENIX.relation_delivery AS d
LEFT JOIN {_db.SchemaPrefix}code AS lc ON lc.code = 9 AND lc.value = ISNULL(NULLIF(d.country, 0), 1)
WHERE d.relation_id = @relatieId AND (@alle = 1 OR ISNULL(d.fl_active, 0) <> 0)
ORDER BY CASE WHEN ISNULL(d.fl_active, 0) <> 0 THEN 0 ELSE 1 END, d.seq_nr"

        Using conn = Await _db.OpenAsync
            Dim lijst = Await conn.QueryAsync(Of AdresRij)(sql, New With {.relatieId = relatieId, .alle = If(inclusiefNietActief, 1, 0)})
            adressen = lijst.ToList
        End Using

        ' The prefix is stripped after the connection is closed, using the Landcode joined in the
        ' query; BewaarLeveringsadresAsync adds it back through PostcodeMetLandAsync when saving.
        For Each adres In adressen
            adres.Postcode = RelatieHulp.PostcodeZonderLand(adres.Postcode, adres.Landcode)
        Next

        Return adressen.Cast(Of Leveringsadres).ToList
    End Function

#End Region

End Class
End Namespace
