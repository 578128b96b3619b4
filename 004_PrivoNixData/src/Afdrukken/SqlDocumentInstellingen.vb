' Reads and writes per-document print settings kept in TALTENIX.report, where the documents
' themselves are the entries of code 19 in the code table. LijstAsync gives the overview and
' LijstenAsync the choice lists. HaalAsync loads one setting, or a blank one when the document has
' no row yet, and BewaarAsync writes it back as an insert or an update. Each row stores three
' printer slots as suffixed columns (none, _2, _3), which HaalAsync turns into a three-element
' Printers list and BewaarAsync flattens again. ts_modif, handed out as GewijzigdOp, acts as an
' optimistic lock. LaatsteDocumentAsync finds the newest document number for a few report codes.
Imports PrivoNix.Afdrukken
Imports PrivoNix.Relaties
Imports Dapper

Namespace Afdrukken

Public Class SqlDocumentInstellingen : Implements IDocumentInstellingen

    ''' <summary>
    ''' Dapper target for one row selected with Kolommen; the property names must match the column
    ''' aliases there, or the property stays at its default.
    ''' </summary>
    Private Class Rij
        Public Property report As Integer
        Public Property path As String
        Public Property file As String
        Public Property file_alt As String
        Public Property [alias] As String
        Public Property alias_alternative As String
        Public Property type As Integer
        Public Property language As Integer
        Public Property preview As Boolean
        Public Property copy_locale As Boolean
        Public Property logo_1 As Boolean
        Public Property logo_2 As Boolean
        Public Property logo_3 As Boolean
        Public Property printer_name As String
        Public Property printer_name_2 As String
        Public Property printer_name_3 As String
        Public Property number_of_copies As Integer
        Public Property number_of_copies_2 As Integer
        Public Property number_of_copies_3 As Integer
        Public Property duplex As Integer
        Public Property duplex_2 As Integer
        Public Property duplex_3 As Integer
        Public Property paperbin As Integer
        Public Property paperbin_2 As Integer
        Public Property paperbin_3 As Integer
        Public Property landscape As Boolean
        Public Property landscape_2 As Boolean
        Public Property landscape_3 As Boolean
        Public Property scope_of_pages As Integer
        Public Property scope_of_pages_2 As Integer
        Public Property scope_of_pages_3 As Integer
        Public Property number_of_pages As Integer
        Public Property number_of_pages_2 As Integer
        Public Property number_of_pages_3 As Integer
        ''' <summary>
        ''' Left nullable and not wrapped in ISNULL in Kolommen, so the exact stored value, NULL
        ''' included, can be compared again by the UPDATE in BewaarAsync.
        ''' </summary>
        Public Property ts_modif As Date?
        Public Property user_modif As String
    End Class

    ''' <summary>
    ''' Each nullable column is wrapped in ISNULL so the non-nullable Rij properties never receive
    ''' NULL, and flags are cast to bit so they map to Boolean. type NULL becomes 1, and language
    ''' NULL or 0 becomes 1.
    ''' </summary>
    Private Const Kolommen As String =
"
    report, ISNULL(path, N'') AS path, ISNULL([file], N'') AS [file], ISNULL(file_alt, N'') AS file_alt, ISNULL([alias], N'') AS [alias],
    ISNULL(alias_alternative, N'') AS alias_alternative, ISNULL(type, 1) AS type, ISNULL(NULLIF(language, 0), 1) AS language,
    CAST(ISNULL(preview, 0) AS bit) AS preview, CAST(ISNULL(copy_locale, 0) AS bit) AS copy_locale,
    CAST(ISNULL(logo_1, 0) AS bit) AS logo_1, CAST(ISNULL(logo_2, 0) AS bit) AS logo_2, CAST(ISNULL(logo_3, 0) AS bit) AS logo_3,
    ISNULL(printer_name, N'') AS printer_name, ISNULL(printer_name_2, N'') AS printer_name_2, ISNULL(printer_name_3, N'') AS printer_name_3,
    ISNULL(number_of_copies, 0) AS number_of_copies, ISNULL(number_of_copies_2, 0) AS number_of_copies_2, ISNULL(number_of_copies_3, 0) AS number_of_copies_3,
    ISNULL(duplex, 0) AS duplex, ISNULL(duplex_2, 0) AS duplex_2, ISNULL(duplex_3, 0) AS duplex_3,
    ISNULL(paperbin, 0) AS paperbin, ISNULL(paperbin_2, 0) AS paperbin_2, ISNULL(paperbin_3, 0) AS paperbin_3,
    CAST(ISNULL(landscape, 0) AS bit) AS landscape, CAST(ISNULL(landscape_2, 0) AS bit) AS landscape_2, CAST(ISNULL(landscape_3, 0) AS bit) AS landscape_3,
    ISNULL(scope_of_pages, 0) AS scope_of_pages, ISNULL(scope_of_pages_2, 0) AS scope_of_pages_2, ISNULL(scope_of_pages_3, 0) AS scope_of_pages_3,
    ISNULL(number_of_pages, 0) AS number_of_pages, ISNULL(number_of_pages_2, 0) AS number_of_pages_2, ISNULL(number_of_pages_3, 0) AS number_of_pages_3,
    ts_modif, ISNULL(user_modif, N'') AS user_modif"

    ''' <summary>
    ''' Supplies the connections (OpenAsync), the schema prefix for the code table and the user name
    ''' written to user_crea and user_modif.
    ''' </summary>
    Private ReadOnly _db As TaltenixDatabase

    Public Sub New(db As TaltenixDatabase)
        _db = db
    End Sub

    ''' <summary>
    ''' The LEFT JOIN keeps documents of code 19 that have no report row; they come back with
    ''' Ingesteld false, empty file and printer and 0 copies. Entries with a blank description are
    ''' left out, and the list is sorted by the trimmed name.
    ''' </summary>
    Public Async Function LijstAsync() As Task(Of List(Of DocumentInstellingKort)) Implements IDocumentInstellingen.LijstAsync
        Dim q =
$"
SELECT c.value AS Report, LTRIM(RTRIM(c.descr_l1)) AS Naam, ISNULL(r.[file], N'') AS Bestand, ISNULL(r.printer_name, N'') AS Printer,
       ISNULL(r.number_of_copies, 0) AS Kopies, CAST(CASE WHEN r.report IS NULL THEN 0 ELSE 1 END AS bit) AS Ingesteld
FROM {_db.SchemaPrefix}code AS c
LEFT JOIN TALTENIX.report AS r ON r.report = c.value
WHERE c.code = 19 AND ISNULL(c.descr_l1, N'') <> N''
ORDER BY LTRIM(RTRIM(c.descr_l1))"

        Using dbc = Await _db.OpenAsync()
            Return (Await dbc.QueryAsync(Of DocumentInstellingKort)(q)).ToList
        End Using
    End Function

    ''' <summary>
    ''' Four result sets in one round trip. The ReadAsync calls below must stay in the same order as
    ''' the SELECTs: code 18 gives Types, code 4 gives Talen, then the printer names, then the
    ''' code-19 documents that have no report row yet.
    ''' </summary>
    Public Async Function LijstenAsync() As Task(Of DocumentInstellingLijsten) Implements IDocumentInstellingen.LijstenAsync
        Dim q =
$"
SELECT value AS Waarde, LTRIM(RTRIM(descr_l1)) AS Tekst FROM {_db.SchemaPrefix}code WHERE code = 18 ORDER BY value;
SELECT value AS Waarde, LTRIM(RTRIM(descr_l1)) AS Tekst FROM {_db.SchemaPrefix}code WHERE code = 4 ORDER BY value;
SELECT DISTINCT p FROM (SELECT printer_name AS p FROM TALTENIX.report UNION SELECT printer_name_2 FROM TALTENIX.report UNION SELECT printer_name_3 FROM TALTENIX.report) AS x
WHERE ISNULL(p, N'') <> N'' ORDER BY p;
SELECT c.value AS Waarde, LTRIM(RTRIM(c.descr_l1)) AS Tekst FROM {_db.SchemaPrefix}code AS c
WHERE c.code = 19 AND NOT EXISTS (SELECT 1 FROM TALTENIX.report AS r WHERE r.report = c.value) ORDER BY 2;"

        Using dbc = Await _db.OpenAsync()
            Using m = Await dbc.QueryMultipleAsync(q)
                Return New DocumentInstellingLijsten With {
                    .Types = (Await m.ReadAsync(Of Keuze)()).ToList,
                    .Talen = (Await m.ReadAsync(Of Keuze)()).ToList,
                    .Printers = (Await m.ReadAsync(Of String)()).ToList,
                    .ZonderInstelling = (Await m.ReadAsync(Of Keuze)()).ToList
                }
            End Using
        End Using
    End Function

    Public Async Function HaalAsync(report As Integer) As Task(Of DocumentInstelling) Implements IDocumentInstellingen.HaalAsync
        Using dbc = Await _db.OpenAsync()

            ' ExecuteScalarAsync yields Nothing both when no code-19 entry exists and when its
            ' description is NULL, so both cases get the fallback name, e.g. "Document 12".
            Dim naam As String =
                Await dbc.ExecuteScalarAsync(Of String)($"SELECT LTRIM(RTRIM(descr_l1)) FROM {_db.SchemaPrefix}code WHERE code = 19 AND value = @report", New With {.report = report})

            naam = If(naam, $"Document {report}")

            ' QuerySingleOrDefaultAsync gives Nothing when the document has no row and throws if
            ' more than one row has this report value.
            Dim r = Await dbc.QuerySingleOrDefaultAsync(Of Rij)($"SELECT {Kolommen} FROM TALTENIX.report WHERE report = @report", New With {.report = report})
            If r Is Nothing Then
                ' Suggests a folder for a new setting: the non-empty path used by most existing
                ' rows. If 5 rows use A and 2 use B, A is chosen; with no rows the folder is
                ' empty.
                Dim pad = Await dbc.ExecuteScalarAsync(Of String)("SELECT TOP (1) path FROM TALTENIX.report WHERE ISNULL(path, N'') <> N'' GROUP BY path ORDER BY COUNT(*) DESC")
                pad = If(pad, "")
                ' IsNieuw True makes BewaarAsync insert instead of update. The first slot keeps
                ' all PrinterInstelling defaults, while slots 2 and 3 have Kopies set to 0.
                Return New DocumentInstelling With {
                    .Report = report,
                    .Naam = naam,
                    .IsNieuw = True,
                    .Map = pad,
                    .Printers = New List(Of PrinterInstelling) From {
                        New PrinterInstelling,
                        New PrinterInstelling With {.Kopies = 0},
                        New PrinterInstelling With {.Kopies = 0}
                    }}
            Else
                ' GewijzigdOp carries ts_modif unchanged so BewaarAsync can detect a change made
                ' after this read. The three Printers entries follow the column suffixes in order:
                ' none, _2, _3.
                Return New DocumentInstelling With {
                    .Report = r.report, .Naam = naam, .Map = r.path, .Bestand = r.file, .BestandAlternatief = r.file_alt,
                    .AliasNaam = r.[alias], .AliasAlternatief = r.alias_alternative, .Type = r.type, .Taal = r.language, .Voorbeeld = r.preview,
                    .KopieNaarTijdelijkeMap = r.copy_locale, .Logo1 = r.logo_1, .Logo2 = r.logo_2, .Logo3 = r.logo_3, .GewijzigdOp = r.ts_modif, .GewijzigdDoor = r.user_modif,
                    .Printers = New List(Of PrinterInstelling) From {
                        New PrinterInstelling With {.Printer = r.printer_name, .Kopies = r.number_of_copies, .Duplex = r.duplex, .Lade = r.paperbin, .Liggend = r.landscape, .Bereik = r.scope_of_pages, .AantalPaginas = r.number_of_pages},
                        New PrinterInstelling With {.Printer = r.printer_name_2, .Kopies = r.number_of_copies_2, .Duplex = r.duplex_2, .Lade = r.paperbin_2, .Liggend = r.landscape_2, .Bereik = r.scope_of_pages_2, .AantalPaginas = r.number_of_pages_2},
                        New PrinterInstelling With {.Printer = r.printer_name_3, .Kopies = r.number_of_copies_3, .Duplex = r.duplex_3, .Lade = r.paperbin_3, .Liggend = r.landscape_3, .Bereik = r.scope_of_pages_3, .AantalPaginas = r.number_of_pages_3}
                    }}
            End If
        End Using
    End Function

    ''' <summary>
    ''' Returns an empty string on success and otherwise a message for the user. The three checks
    ''' run before any database access.
    ''' </summary>
    Public Async Function BewaarAsync(d As DocumentInstelling) As Task(Of String) Implements IDocumentInstellingen.BewaarAsync

        If d.Report = 0 Then Return "Kies een document."
        If String.IsNullOrWhiteSpace(d.Bestand) Then Return "Geef de bestandsnaam van de lay-out (bv. INVOICE.RPT)."
        If String.IsNullOrWhiteSpace(d.Map) Then Return "Geef de map waar de lay-outs staan."

        ' Forces exactly three slots: one entry gets two default PrinterInstelling appended, and
        ' five entries are cut to the first three. The repeated instance is only read, never
        ' changed.
        Dim printers = d.Printers.Concat(Enumerable.Repeat(New PrinterInstelling, 3)).Take(3).ToList

        ' The folder is trimmed and gets a trailing backslash, so "C:\Lay " is stored as
        ' "C:\Lay\".
        Dim pad = d.Map.Trim
        If Not pad.EndsWith("\") Then pad = pad & "\"

        ' Property names must match the @ placeholders of both statements below. Strings pass
        ' through Kort with 255 for path and printer names and 100 for file and alias names.
        ' vorige holds the ts_modif read by HaalAsync.
        Dim p = New With {
                 .Report = d.Report,
                 .path = Relaties.RelatieHulp.Kort(pad, 255),
                 .file = Relaties.RelatieHulp.Kort(d.Bestand.Trim, 100),
                 .file_alt = Relaties.RelatieHulp.Kort((If(d.BestandAlternatief, "")).Trim, 100),
                 .[alias] = Relaties.RelatieHulp.Kort((If(d.AliasNaam, "")).Trim, 100),
                 .alias_alternative = Relaties.RelatieHulp.Kort((If(d.AliasAlternatief, "")).Trim, 100),
                 .Type = d.Type, .language = d.Taal, .preview = d.Voorbeeld, .copy_locale = d.KopieNaarTijdelijkeMap, .logo_1 = d.Logo1, .logo_2 = d.Logo2, .logo_3 = d.Logo3,
                 .p1 = Relaties.RelatieHulp.Kort(printers(0).Printer, 255), .p2 = Relaties.RelatieHulp.Kort(printers(1).Printer, 255), .p3 = Relaties.RelatieHulp.Kort(printers(2).Printer, 255),
                 .c1 = printers(0).Kopies, .c2 = printers(1).Kopies, .c3 = printers(2).Kopies,
                 .d1 = printers(0).Duplex, .d2 = printers(1).Duplex, .d3 = printers(2).Duplex,
                 .b1 = printers(0).Lade, .b2 = printers(1).Lade, .b3 = printers(2).Lade,
                 .l1 = printers(0).Liggend, .l2 = printers(1).Liggend, .l3 = printers(2).Liggend,
                 .s1 = printers(0).Bereik, .s2 = printers(1).Bereik, .s3 = printers(2).Bereik,
                 .n1 = printers(0).AantalPaginas, .n2 = printers(1).AantalPaginas, .n3 = printers(2).AantalPaginas,
                 .gebruiker = _db.Gebruiker, .vorige = d.GewijzigdOp}

        Using dbc = Await _db.OpenAsync()
            ' INSERT ... SELECT ... WHERE NOT EXISTS adds nothing if a row for this report
            ' appeared since HaalAsync; ExecuteAsync then returns 0 and the user gets a message
            ' instead of a duplicate row. The insert also sets [default] to 1, fl_blockupdate to 0
            ' and both timestamps to GETDATE().
            If d.IsNieuw Then
                Dim aant =
                    Await dbc.ExecuteAsync("
INSERT INTO TALTENIX.report (report, path, [file], file_alt, [alias], alias_alternative, type, language, [default], preview, copy_locale, fl_blockupdate,
    logo_1, logo_2, logo_3, printer_name, printer_name_2, printer_name_3, number_of_copies, number_of_copies_2, number_of_copies_3,
    duplex, duplex_2, duplex_3, paperbin, paperbin_2, paperbin_3, landscape, landscape_2, landscape_3,
    scope_of_pages, scope_of_pages_2, scope_of_pages_3, number_of_pages, number_of_pages_2, number_of_pages_3, ts_crea, user_crea, ts_modif, user_modif)
SELECT @Report, @path, @file, @file_alt, @alias, @alias_alternative, @Type, @language, 1, @preview, @copy_locale, 0,
    @logo_1, @logo_2, @logo_3, @p1, @p2, @p3, @c1, @c2, @c3, @d1, @d2, @d3, @b1, @b2, @b3, @l1, @l2, @l3,
    @s1, @s2, @s3, @n1, @n2, @n3, GETDATE(), @gebruiker, GETDATE(), @gebruiker
WHERE NOT EXISTS (SELECT 1 FROM TALTENIX.report WHERE report = @Report)", p)
                If aant = 0 Then Return "Dit document heeft intussen al een instelling (in TALTENIX?). Open het opnieuw."
            Else
                ' Updates only while ts_modif still equals the value read. The explicit IS NULL
                ' branch is needed because = never matches NULL. Setting ts_modif to GETDATE()
                ' makes any other editor holding the old value fail in turn.
                Dim aant =
                    Await dbc.ExecuteAsync("
UPDATE TALTENIX.report SET path = @path, [file] = @file, file_alt = @file_alt, [alias] = @alias, alias_alternative = @alias_alternative,
    type = @Type, language = @language, [default] = 1, preview = @preview, copy_locale = @copy_locale,
    logo_1 = @logo_1, logo_2 = @logo_2, logo_3 = @logo_3,
    printer_name = @p1, printer_name_2 = @p2, printer_name_3 = @p3, number_of_copies = @c1, number_of_copies_2 = @c2, number_of_copies_3 = @c3,
    duplex = @d1, duplex_2 = @d2, duplex_3 = @d3, paperbin = @b1, paperbin_2 = @b2, paperbin_3 = @b3,
    landscape = @l1, landscape_2 = @l2, landscape_3 = @l3, scope_of_pages = @s1, scope_of_pages_2 = @s2, scope_of_pages_3 = @s3,
    number_of_pages = @n1, number_of_pages_2 = @n2, number_of_pages_3 = @n3, ts_modif = GETDATE(), user_modif = @gebruiker
WHERE report = @Report AND (ts_modif = @vorige OR (ts_modif IS NULL AND @vorige IS NULL))", p)
                ' 0 rows means the row was changed or deleted since it was read. The current
                ' user_modif and ts_modif are then read for the message; for a deleted row the
                ' tuple stays at its default, so the name and time come out empty.
                If aant <> 1 Then
                    Dim laatste = Await dbc.QueryFirstOrDefaultAsync(Of (gewijzigd_door As String, gewijzigd_op As Date?))(
                        "SELECT ISNULL(user_modif, N''), ts_modif FROM TALTENIX.report WHERE report = @Report", New With {.report = d.Report})
                    Return VertaalFuncties.VtF($"Deze instelling werd intussen gewijzigd door {laatste.gewijzigd_door} om {laatste.gewijzigd_op:dd/MM/yyyy HH:mm}. Open ze opnieuw.")
                End If
            End If
        End Using

        ' Success is signalled by the empty string.
        Return ""
    End Function

    ''' <summary>
    ''' Maps a report code to one table (1 invoice, 7 delivery, 34 sales_estimate, 8 order, 67
    ''' workdoc) and returns the id of its most recently created row with the matching
    ''' DocumentSoort. With no rows, or for any other code, the result is ("", Nothing).
    ''' </summary>
    Public Async Function LaatsteDocumentAsync(report As Integer) As Task(Of (String, DocumentSoort?)) Implements IDocumentInstellingen.LaatsteDocumentAsync
        Using dbc = Await _db.OpenAsync()
            Select Case report
                Case 1
                    ' With no row the tuple is its default, so nummer is Nothing. type 2 gives
                    ' CreditNota, and any other value gives Factuur.
                    Dim r = Await dbc.QueryFirstOrDefaultAsync(Of (nummer As String, soort As Integer))("SELECT TOP (1) id, type FROM TALTENIX.invoice ORDER BY ts_crea DESC")
                    If r.nummer Is Nothing Then Return ("", Nothing)
                    Return (r.nummer, If(r.soort = 2, DocumentSoort.CreditNota, DocumentSoort.Factuur))

                Case 7
                    Dim nr = Await dbc.ExecuteScalarAsync(Of String)("SELECT TOP (1) id FROM TALTENIX.delivery ORDER BY ts_crea DESC")
                    ' The soort is only filled when an id was found, so callers can test the
                    ' second item for Nothing.
                    Return (If(nr, ""), If(nr IsNot Nothing, DocumentSoort.Leveringsbon, CType(Nothing, DocumentSoort?)))

                Case 34
                    Dim nr = Await dbc.ExecuteScalarAsync(Of String)("SELECT TOP (1) id FROM TALTENIX.sales_estimate ORDER BY ts_crea DESC")
                    Return (If(nr, ""), If(nr IsNot Nothing, DocumentSoort.Verkoopofferte, CType(Nothing, DocumentSoort?)))

                Case 8
                    Dim nr = Await dbc.ExecuteScalarAsync(Of String)("SELECT TOP (1) id FROM TALTENIX.[order] ORDER BY ts_crea DESC")
                    Return (If(nr, ""), If(nr IsNot Nothing, DocumentSoort.Bestelbon, CType(Nothing, DocumentSoort?)))

                Case 67
                    ' Rows named 'xxx' are skipped, while rows with a NULL name are kept because
                    ' of ISNULL.
                    Dim nr = Await dbc.ExecuteScalarAsync(Of String)("SELECT TOP (1) id FROM TALTENIX.workdoc WHERE ISNULL(name, N'') <> N'xxx' ORDER BY ts_crea DESC")
                    Return (If(nr, ""), If(nr IsNot Nothing, DocumentSoort.WerkDocument, CType(Nothing, DocumentSoort?)))

                Case Else
                    Return ("", Nothing)
            End Select
        End Using
    End Function

End Class

End Namespace
