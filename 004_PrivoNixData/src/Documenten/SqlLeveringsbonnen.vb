' Serves delivery notes from the TALTENIX tables through Dapper queries on SQL Server connections
' taken from a TaltenixDatabase. It lists the open notes of one customer, reads a customer
' relation with fallback values inside a caller's transaction, and describes the list-view columns
' and filters as SQL fragments. The fragments share table aliases: d for the delivery and s for
' the status. Parameters produces the @tekst, @begin, @patroon and @filter values that WaarSql
' expects. ToestandSql is used both as a display column and as a filter expression, so the shown
' state and the filtered state always agree.
Imports Microsoft.Data.SqlClient
Imports PrivoNix.Documenten
Imports PrivoNix.Toestanden
Imports PrivoNix.Lijsten
Imports Dapper
Imports UglyToad.PdfPig

Namespace Documenten

    Partial Public Class SqlLeveringsbonnen
        Implements PrivoNix.Documenten.ILeveringsbonnen
        Implements PrivoNix.Lijsten.IWeergavebron

        ''' <summary>
        ''' Source of connections; each query method here opens its own connection and closes it
        ''' again.
        ''' </summary>
        Private ReadOnly _db As TaltenixDatabase

        Public Property GebruikerNaam As String = ""

        Public Sub New(db As TaltenixDatabase)
            _db = db
        End Sub

        ''' <summary>
        ''' Builds the parameter set for WaarSql. A null text becomes empty, and the text is trimmed
        ''' before the patterns are built. For example, " 123 " gives tekst "123", begin "123%" and
        ''' patroon "%123%". An empty text leaves tekst as N'', which WaarSql reads as "no text
        ''' search". The filter enum is passed as an integer so it can be compared with 0 to 3 in
        ''' SQL.
        ''' </summary>
        Private Shared Function Parameters(tekst As String, filter As BonFilter) As DynamicParameters
            Dim trimmed = (If(tekst, "")).Trim()
            Return New DynamicParameters(New With {
                .tekst = trimmed,
                .begin = trimmed & "%",
                .patroon = "%" & trimmed & "%",
                .filter = CInt(filter)
            })
        End Function

        Private Const BonNaarProject As String = "
l.invoice_id = @nummer
AND ((ISNULL(l.quantity, 0) > 0 AND ISNULL(l.quantity, 0) - ISNULL(l.quantity_delivered, 0) - ISNULL(l.backorder, 0) > 0)
  OR (ISNULL(l.quantity, 0) < 0 AND ISNULL(l.quantity, 0) - ISNULL(l.quantity_delivered, 0) - ISNULL(l.backorder, 0) < 0))"

        ''' <summary>
        ''' Adds a country code to the delivery note type, so a header query can map one extra
        ''' column onto the same object.
        ''' </summary>
        Private Class DeliveryNoteHeaderRow
            Inherits PrivoNix.Documenten.Leveringsbon

            Public Property Landcode As String = ""
        End Class

        ''' <summary>
        ''' Property names match the SQL aliases in LeesRelatieAsync exactly, because Dapper maps
        ''' columns to properties by name.
        ''' </summary>
        Friend Class RelatieRij
            Public Property ref As String
            Public Property name As String
            Public Property title As String
            Public Property street As String
            Public Property zipcode As String
            Public Property city As String
            Public Property country As Integer
            Public Property currency As Integer
            Public Property vat As String
            Public Property tel1 As String
            Public Property fax As String
            Public Property vat_type As Integer
            Public Property vat_code As Integer
            Public Property language As Integer
            Public Property payment_term As Integer
            Public Property cash_discount As Double
            Public Property resource_2 As String
            Public Property price_type As Integer
        End Class

        ''' <summary>
        ''' Row shape for existing document lines; position starts as an empty string rather than
        ''' Nothing.
        ''' </summary>
        Private Class BestaandeLijn
            Public Property seq_nr As Integer
            Public Property transfer_type As Integer
            Public Property stock As Integer
            Public Property art_id As Integer
            Public Property quantity As Double
            Public Property location_id As Integer
            Public Property position As String = ""
            Public Property costprice As Double
        End Class

        ''' <summary>
        ''' Runs on the caller's connection and transaction, so the read sees uncommitted changes of
        ''' that same unit of work. It returns Nothing when no relation has this id. Text columns
        ''' come back as '' instead of NULL. Country, currency and language fall back to 1, and the
        ''' other numbers fall back to 0.
        ''' </summary>
        Friend Shared Function LeesRelatieAsync(conn As SqlConnection, tx As SqlTransaction, relatieId As Integer) As Task(Of RelatieRij)
            ' NULLIF(…, 0) dek de NOT NULL DEFAULT 0-kolommen als "niet ingevuld" af,
            ' zodat ze met ISNULL alleen de ingestelde programma-standaardwaarde (1) opleveren.
            Return conn.QuerySingleOrDefaultAsync(Of RelatieRij)(
                "SELECT ISNULL(ref, N'') AS ref, ISNULL(name, N'') AS name, ISNULL(title, N'') AS title, ISNULL(street, N'') AS street,
                        ISNULL(zipcode, N'') AS zipcode, ISNULL(city, N'') AS city, ISNULL(NULLIF(country, 0), 1) AS country,
                        ISNULL(NULLIF(currency, 0), 1) AS currency, ISNULL(vat, N'') AS vat, ISNULL(tel1, N'') AS tel1, ISNULL(fax, N'') AS fax,
                        ISNULL(vat_type, 0) AS vat_type, ISNULL(vat_code, 0) AS vat_code, ISNULL(NULLIF(language, 0), 1) AS language,
                        ISNULL(payment_term, 0) AS payment_term, ISNULL(cash_discount, 0) AS cash_discount, ISNULL(resource_2, N'') AS resource_2, ISNULL(price_type, 0) AS price_type
                 FROM TALTENIX.relation WHERE id = @relatieId",
                New With {.relatieId = relatieId}, tx)
        End Function

        Public Async Function OpenVoorKlantAsync(relatieId As Integer) As Task(Of List(Of LeveringsbonKort)) _
            Implements PrivoNix.Documenten.ILeveringsbonnen.OpenVoorKlantAsync
            ' At most 50 notes for the relation that are neither invoiced nor cancelled, newest
            ' first, with id breaking ties on the same date. Finished notes are still included and
            ' carry IsAfgewerkt. Referentie takes the first non-empty value of ref_cust, ref and
            ' project_name. For example, ref_cust '' and ref 'A1' give 'A1', and all three empty
            ' give ''.
            Dim sql As String = "
SELECT TOP (50) d.id AS Nummer, CAST(d.[date] AS date) AS Datum, ISNULL(d.name, N'') AS Klant,
    COALESCE(NULLIF(d.ref_cust, N''), NULLIF(d.ref, N''), NULLIF(d.project_name, N''), N'') AS Referentie,
    ISNULL(d.total_price_vat_excl, 0) AS Totaal, CAST(ISNULL(d.fl_finished, 0) AS bit) AS IsAfgewerkt
FROM TALTENIX.delivery AS d
WHERE d.relation_id = @relatieId AND ISNULL(d.fl_transfered, 0) = 0 AND ISNULL(d.fl_cancelled, 0) = 0
ORDER BY d.[date] DESC, d.id DESC"
            Using conn = Await _db.OpenAsync()
                ' The rows are turned into a list inside the Using block, before the connection is
                ' closed.
                Dim rijen = Await conn.QueryAsync(Of LeveringsbonKort)(sql, New With {.relatieId = relatieId})
                Return rijen.ToList()
            End Using
        End Function

#Region "Lijstweergave"

        ''' <summary>
        ''' The checks run in priority order: cancelled, then invoiced, then finished, then open. A
        ''' note that is both finished and invoiced therefore shows Gefactureerd, and a cancelled
        ''' note shows Geannuleerd whatever its other flags are.
        ''' </summary>
        Private Const ToestandSql As String =
            "CASE WHEN ISNULL(d.fl_cancelled, 0) <> 0 THEN N'Geannuleerd' WHEN ISNULL(d.fl_transfered, 0) <> 0 THEN N'Gefactureerd' WHEN ISNULL(d.fl_finished, 0) <> 0 THEN N'Afgewerkt' ELSE N'Open' END"

        ''' <summary>
        ''' Uses the parameter names from Parameters. Number and project match on a prefix, while
        ''' name, customer reference and project name match anywhere in the text. Filter 1 keeps
        ''' notes that are not invoiced and not cancelled. Filter 2 keeps notes that are finished
        ''' but not invoiced. Filter 3 keeps invoiced notes. Filter 0 applies no state filter, and
        ''' any other value matches no rows.
        ''' </summary>
        Private Const WaarSql As String = "
WHERE (@tekst = N'' OR d.id LIKE @begin OR d.name LIKE @patroon OR d.ref_cust LIKE @patroon
       OR d.project_id LIKE @begin OR d.project_name LIKE @patroon)
  AND (@filter = 0
       OR (@filter = 1 AND ISNULL(d.fl_transfered, 0) = 0 AND ISNULL(d.fl_cancelled, 0) = 0)
       OR (@filter = 2 AND ISNULL(d.fl_finished, 0) <> 0 AND ISNULL(d.fl_transfered, 0) = 0)
       OR (@filter = 3 AND ISNULL(d.fl_transfered, 0) <> 0))"

        ''' <summary>
        ''' Maps a column key, case-insensitively, to the SQL condition used when the list is
        ''' filtered on chosen values; {p} marks where the value list goes. The Status entry refers
        ''' to alias s, so the query that uses it must join the status table under that name.
        ''' Toestand and Status reuse the exact expressions of their catalog columns.
        ''' </summary>
        Private Shared ReadOnly FilterVelden As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
            {"Toestand", ToestandSql & " IN {p}"},
            {"Status", "ISNULL(s.descr_l1, N'') IN {p}"},
            {"Klant", "ISNULL(d.name, N'') IN {p}"}
        }

        ' Enkel lees-kolommen: het document wordt altijd in de detailweergave aangepast.
        Public Function WeergaveKolommen() As System.Collections.Generic.List(Of PrivoNix.Lijsten.WeergaveKolom) _
            Implements PrivoNix.Lijsten.IWeergavebron.WeergaveKolommen
            ' The column order follows the catalog order.
            Return WeergaveCatalogus().Select(Function(c) c.Kolom).ToList()
        End Function

        ' Enkel lees-kolommen: het document wordt enkel in detailvenster aangepast
        Private Function WeergaveCatalogus() As System.Collections.Generic.List(Of PrivoNix.Data.Lijsten.WeergaveSql)
            ' A new list is built on each call. Every entry pairs a key and header with a display
            ' kind and the SQL expression that yields its value. Text and number expressions are
            ' wrapped in ISNULL so they never return NULL, and the yes/no columns cast their flag
            ' to bit to match the JaNee kind.
            Return New System.Collections.Generic.List(Of PrivoNix.Data.Lijsten.WeergaveSql) From {
                New PrivoNix.Data.Lijsten.WeergaveSql("Nummer", "Nummer", PrivoNix.Lijsten.WeergaveSoort.Tekst, "d.id", True, 110, "", False, False),
                New PrivoNix.Data.Lijsten.WeergaveSql("Datum", "Datum", PrivoNix.Lijsten.WeergaveSoort.Datum, "CAST(d.[date] AS date)", True, 100, "", False, False),
                New PrivoNix.Data.Lijsten.WeergaveSql("Klant", "Klant", PrivoNix.Lijsten.WeergaveSoort.Tekst, "ISNULL(d.name, N'')", True, 200, "", False, False),
                New PrivoNix.Data.Lijsten.WeergaveSql("Klantnummer", "Klantnummer", PrivoNix.Lijsten.WeergaveSoort.Tekst, "ISNULL(d.relation_ref, N'')", False, 120, "", False, False),
                New PrivoNix.Data.Lijsten.WeergaveSql("Gemeente", "Gemeente", PrivoNix.Lijsten.WeergaveSoort.Tekst, "ISNULL(d.city, N'')", False, 120, "", False, False),
                New PrivoNix.Data.Lijsten.WeergaveSql("Postcode", "Postcode", PrivoNix.Lijsten.WeergaveSoort.Tekst, "ISNULL(d.zipcode, N'')", False, 80, "", False, False),
                New PrivoNix.Data.Lijsten.WeergaveSql("Provincie", "Provincie", PrivoNix.Lijsten.WeergaveSoort.Tekst, PrivoNix.Data.Lijsten.SqlWeergave.ProvincieSql("d.zipcode"), False, 130,
                    "Uit de postcode: de provincie in België (Brussel apart), anders het land (Nederland, Frankrijk, Duitsland, Groothertogdom Luxemburg) of Buitenland.", False, False),
                New PrivoNix.Data.Lijsten.WeergaveSql("Straat", "Straat", PrivoNix.Lijsten.WeergaveSoort.Tekst, "ISNULL(d.street, N'')", False, 180, "", False, False),
                New PrivoNix.Data.Lijsten.WeergaveSql("RefKlant", "Referentie klant", PrivoNix.Lijsten.WeergaveSoort.Tekst, "ISNULL(d.ref_cust, N'')", True, 150, "", False, False),
                New PrivoNix.Data.Lijsten.WeergaveSql("Ref", "Referentie", PrivoNix.Lijsten.WeergaveSoort.Tekst, "ISNULL(d.ref, N'')", False, 120, "", False, False),
                New PrivoNix.Data.Lijsten.WeergaveSql("Project", "Project", PrivoNix.Lijsten.WeergaveSoort.Tekst, "ISNULL(d.project_id, N'')", True, 100, "", False, False),
                New PrivoNix.Data.Lijsten.WeergaveSql("Projectnaam", "Projectnaam", PrivoNix.Lijsten.WeergaveSoort.Tekst, "ISNULL(d.project_name, N'')", False, 180, "", False, False),
                New PrivoNix.Data.Lijsten.WeergaveSql("Dossier", "Dossier", PrivoNix.Lijsten.WeergaveSoort.Tekst, "ISNULL(d.dossier_id, N'')", False, 100, "", False, False),
                New PrivoNix.Data.Lijsten.WeergaveSql("Status", "Status", PrivoNix.Lijsten.WeergaveSoort.Tekst, "ISNULL(s.descr_l1, N'')", True, 120, "", False, False),
                New PrivoNix.Data.Lijsten.WeergaveSql("Toestand", "Toestand", PrivoNix.Lijsten.WeergaveSoort.Tekst, ToestandSql, True, 110, "", False, False),
                New PrivoNix.Data.Lijsten.WeergaveSql("Excl", "Excl. btw", PrivoNix.Lijsten.WeergaveSoort.Geld, "ISNULL(d.total_price_vat_excl, 0)", True, 110, "", False, False),
                New PrivoNix.Data.Lijsten.WeergaveSql("Incl", "Incl. btw", PrivoNix.Lijsten.WeergaveSoort.Geld, "ISNULL(d.total_price, 0)", False, 110, "", False, False),
                New PrivoNix.Data.Lijsten.WeergaveSql("Retour", "Retourbon", PrivoNix.Lijsten.WeergaveSoort.JaNee, "CAST(ISNULL(d.fl_returnmentDoc, 0) AS bit)", False, 90, "", False, False),
                New PrivoNix.Data.Lijsten.WeergaveSql("Afgewerkt", "Afgewerkt", PrivoNix.Lijsten.WeergaveSoort.JaNee, "CAST(ISNULL(d.fl_finished, 0) AS bit)", False, 90, "", False, False),
                New PrivoNix.Data.Lijsten.WeergaveSql("Gefactureerd", "Gefactureerd", PrivoNix.Lijsten.WeergaveSoort.JaNee, "CAST(ISNULL(d.fl_transfered, 0) AS bit)", False, 100, "", False, False),
                New PrivoNix.Data.Lijsten.WeergaveSql("Factuur", "Factuur", PrivoNix.Lijsten.WeergaveSoort.Tekst, "ISNULL(d.transfer_id, N'')", False, 110, "", False, False),
                New PrivoNix.Data.Lijsten.WeergaveSql("Verstuurd", "Verstuurd", PrivoNix.Lijsten.WeergaveSoort.JaNee, "CAST(ISNULL(d.fl_sent, 0) AS bit)", False, 90, "", False, False),
                New PrivoNix.Data.Lijsten.WeergaveSql("Contact", "Contactpersoon", PrivoNix.Lijsten.WeergaveSoort.Tekst, "ISNULL(d.contact_name, N'')", False, 150, "", False, False),
                New PrivoNix.Data.Lijsten.WeergaveSql("Email", "E-mail", PrivoNix.Lijsten.WeergaveSoort.Tekst, "ISNULL(d.contact_email, N'')", False, 180, "", False, False),
                New PrivoNix.Data.Lijsten.WeergaveSql("Opgemaakt", "Opgemaakt door", PrivoNix.Lijsten.WeergaveSoort.Tekst, "ISNULL(d.resource_1, N'')", False, 140, "", False, False),
                New PrivoNix.Data.Lijsten.WeergaveSql("GemaaktOp", "Gemaakt op", PrivoNix.Lijsten.WeergaveSoort.Tijdstip, "d.ts_crea", False, 140, "", False, False),
                New PrivoNix.Data.Lijsten.WeergaveSql("GewijzigdOp", "Gewijzigd op", PrivoNix.Lijsten.WeergaveSoort.Tijdstip, "d.ts_modif", False, 140, "", False, False)
            }
        End Function

#End Region

    End Class

End Namespace
