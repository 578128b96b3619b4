' SqlKbo implements IKbo on SQL Server through Dapper. Tabellen describes how each KBO CSV file
' becomes a table, and ColumnDefinition turns each CSV field into a typed SQL value.
' OnderbrokenSql checks whether a staging import finished. Voorwaarden turns a KboFilter into a
' WHERE clause over alias p and fills a shared DynamicParameters as it goes. ProspectSql and
' ProspectWaarden upsert follow-up rows into erp_prospect, whose tables OpvolgingTabellen creates.
' When EnkelNieuw is set, RelatiesSql has to run earlier on the same connection, because the
' clause reads its #rel temp table.
Imports PrivoNix.Kbo
Imports Dapper
Imports Microsoft.Data.SqlClient

Namespace Kbo

    Partial Public Class SqlKbo
        Implements PrivoNix.Kbo.IKbo

        ''' <summary>Bedrijfsinstelling: de databank</summary>
        Public Const DatabaseSleutel = "Extensies\Kbo\Database"
        ''' <summary>Bedrijfsinstelling: de aanmeldnaam</summary>
        Public Const LoginSleutel = "Extensies\Kbo\Login"
        ''' <summary>Bedrijfsinstelling: het wachtwoord</summary>
        Public Const WachtwoordSleutel = "Extensies\Kbo\Wachtwoord"
        ''' <summary>Bedrijfsinstelling: het adres van de portal (leeg = <see cref="KboPortaal.Basis"/>)</summary>
        Public Const UrlSleutel = "Extensies\Kbo\Url"

        ''' <summary>
        ''' Supplies the base connection string, which Verbinding reuses with another catalog and
        ''' Bedrijf reads, and the user name behind Wie.
        ''' </summary>
        Private ReadOnly _db As TaltenixDatabase
        Private ReadOnly _instellingen As Erp.Beheer.IBedrijfsinstellingen
        Private _database As String

        Private NotInheritable Class ColumnDefinition
            ''' <summary>
            ''' Bron is the zero-based index of the field in a parsed CSV row. Max caps text length
            ''' in characters, and 0 means no cap.
            ''' </summary>
            Public ReadOnly Naam, SqlType As String, Bron As Integer, Aard As Veldsoort, Max As Integer
            Public Sub New(naam As String, sqlType As String, bron As Integer, aard As Veldsoort, Optional max As Integer = 0)
                Me.Naam = naam : Me.SqlType = sqlType : Me.Bron = bron : Me.Aard = aard : Me.Max = max
            End Sub
            ''' <summary>
            ''' Keeps the CLR type in line with what Waarde returns: tinyint columns give Byte, and
            ''' any other Getal column gives Short.
            ''' </summary>
            Public ReadOnly Property ClrType As Type
                Get
                    Select Case Aard
                        Case Veldsoort.Nummer : Return GetType(Long)
                        Case Veldsoort.Datum : Return GetType(DateTime)
                        Case Veldsoort.Getal : Return If(SqlType = "tinyint", GetType(Byte), GetType(Short))
                        Case Else : Return GetType(String)
                    End Select
                End Get
            End Property

            ''' <summary>
            ''' A row shorter than Bron, an unparsable value and empty text all become DBNull rather
            ''' than raising, so ragged or blank CSV fields load as NULL.
            ''' </summary>
            Public Function Waarde(velden As List(Of String)) As Object
                If Bron >= velden.Count Then Return DBNull.Value
                Dim s = velden(Bron)
                Select Case Aard
                    Case Veldsoort.Nummer : Dim n = KboCsv.Nummer(s) : Return If(n.HasValue, CObj(n.Value), DBNull.Value)
                    Case Veldsoort.Datum : Dim d = KboCsv.Datum(s) : Return If(d.HasValue, CObj(d.Value), DBNull.Value)
                    Case Veldsoort.Getal
                        Dim g = KboCsv.Getal(s) : If Not g.HasValue Then Return DBNull.Value
                        ' Out-of-range numbers become NULL instead of overflowing on conversion.
                        ' For example, 300 in a tinyint column gives DBNull, and 300 in a smallint
                        ' column gives 300.
                        If SqlType = "tinyint" Then Return If(g.Value >= 0 AndAlso g.Value <= 255, CObj(CByte(g.Value)), DBNull.Value)
                        Return If(g.Value >= -32768 AndAlso g.Value <= 32767, CObj(CShort(g.Value)), DBNull.Value)
                    Case Else
                        If s.Length = 0 Then Return DBNull.Value
                        ' Text longer than Max is cut to fit the column. With Max 3, "ABCD" is
                        ' stored as "ABC".
                        Return If(Me.Max > 0 AndAlso s.Length > Me.Max, s.Substring(0, Me.Max), s)
                End Select
            End Function
        End Class

        Private NotInheritable Class Tabel
            ''' <summary>
            ''' Indexen is SQL with a {0} placeholder for the table name. Compressie marks the one
            ''' table whose index uses PAGE compression.
            ''' </summary>
            Public ReadOnly Bestand, Naam, Indexen As String, Kolommen() As ColumnDefinition, Compressie, VoorHetScherm As Boolean
            Public Sub New(bestand As String, naam As String, kolommen() As ColumnDefinition, indexen As String, Optional compressie As Boolean = False, Optional voorHetScherm As Boolean = False)
                Me.Bestand = bestand : Me.Naam = naam : Me.Kolommen = kolommen : Me.Indexen = indexen : Me.Compressie = compressie : Me.VoorHetScherm = voorHetScherm
            End Sub
        End Class

        Public Sub New(db As TaltenixDatabase, instellingen As Erp.Beheer.IBedrijfsinstellingen)
            _db = db : _instellingen = instellingen
        End Sub

        Public Shared Function GeldigeNaam(naam As String) As Boolean
            ' Accepts 1 to 100 characters: a leading letter followed by letters, digits or
            ' underscores. Nothing else passes, including brackets, spaces and dots, and a null
            ' name is tested as an empty string and fails.
            Return Text.RegularExpressions.Regex.IsMatch(If(naam, ""), "^[A-Za-z][A-Za-z0-9_]{0,99}$")
        End Function

        Private Shared Function DatabasePrefix(naam As String) As String
            ' Builds a three-part prefix for cross-database references. For example, "kbo" gives
            ' "[kbo].dbo.".
            Return "[" & naam & "].dbo."
        End Function

        ''' <summary>Verbinding naar de gekozen KBO-databank.</summary>
        Private Function Verbinding(database As String) As SqlConnection
            ' Copies the application's connection settings but points them at the given catalog,
            ' with pooling off and a 30-second connect timeout.
            Dim s As New SqlConnectionStringBuilder(_db.ConnectionString) With {.InitialCatalog = database, .Pooling = False, .ConnectTimeout = 30}
            Return New SqlConnection(s.ConnectionString)
        End Function

        Private Shared Function OnderbrokenSql(prefix As String) As String
            ' COL_LENGTH returns NULL when the table or the column does not exist, so probing each
            ' "_n" table for its first column tests that every staging table exists. For kbo_meta
            ' with prefix "[kbo].dbo." this becomes COL_LENGTH(N'[kbo].dbo.kbo_meta_n',
            ' N'variabele').
            Dim alleBestaan = String.Join(" AND ", Tabellen.Select(Function(t) "COL_LENGTH(N'" & prefix & t.Naam & "_n', N'" & t.Kolommen(0).Naam & "') IS NOT NULL"))
            ' Returns 1 only when every _n table was made and both _n tables below contain at least
            ' one row; otherwise it returns 0.
            Return $"IF {alleBestaan}
    SELECT CASE WHEN EXISTS (SELECT 1 FROM {prefix}kbo_onderneming_n) AND EXISTS (SELECT 1 FROM {prefix}kbo_activiteit_n) THEN 1 ELSE 0 END
ELSE
    SELECT 0"
        End Function

        ''' <summary>
        ''' Every user value goes in as a parameter, except the province postcode bounds, which
        ''' KboProvincies supplies. The parameter names (van, tot, r0..r49, znr, z) must not clash
        ''' with other names already in p.
        ''' </summary>
        Private Shared Function Voorwaarden(f As KboFilter, p As DynamicParameters, Optional zonderPeriode As Boolean = False) As String
            ' The "1 = 1" seed keeps the result a valid condition even when the filter is empty.
            Dim clauses As New List(Of String) From {"1 = 1"}
            ' Only the date part counts, so both period bounds include their whole day.
            If f.Van.HasValue AndAlso Not zonderPeriode Then clauses.Add("p.startdatum >= @van") : p.Add("van", f.Van.Value.Date)
            If f.Tot.HasValue AndAlso Not zonderPeriode Then clauses.Add("p.startdatum <= @tot") : p.Add("tot", f.Tot.Value.Date)
            If f.EnkelRechtspersonen Then clauses.Add("p.soort = 2")
            ' Commas and semicolons both separate entries, and empty entries are dropped. "9000;
            ' Gent" gives two entries.
            Dim regios = If(f.Regio, "").Split({","c, ";"c}, StringSplitOptions.RemoveEmptyEntries Or StringSplitOptions.TrimEntries)
            If regios.Length > 0 Then
                Dim delen As New List(Of String)
                ' At most the first 50 entries are used, which bounds the number of parameters.
                For i = 0 To Math.Min(regios.Length, 50) - 1
                    Dim r = regios(i)
                    ' All-digit entries match the start of a postcode, and other entries match
                    ' anywhere in either municipality name. "9000; Gent" becomes p.postcode LIKE
                    ' '9000%' OR the Dutch or French municipality name containing "Gent".
                    If r.All(AddressOf Char.IsDigit) Then
                        delen.Add($"p.postcode LIKE @r{i}") : p.Add($"r{i}", r & "%")
                    Else
                        delen.Add($"(p.gemeente_nl LIKE @r{i} OR p.gemeente_fr LIKE @r{i})") : p.Add($"r{i}", "%" & r & "%")
                    End If
                Next
                clauses.Add("(" & String.Join(" OR ", delen) & ")")
            End If
            Dim gebieden() = KboProvincies.Gebieden(If(f.Provincie, ""))
            ' TRY_CAST turns non-numeric postcodes into NULL, so they fall outside every range
            ' instead of making the query fail.
            If gebieden.Length > 0 Then clauses.Add("(" & String.Join(" OR ", gebieden.Select(Function(g) $"TRY_CAST(p.postcode AS int) BETWEEN {g.Item1} AND {g.Item2}")) & ")")
            Dim z = If(f.Zoek, "").Trim()
            If z <> "" Then
                Dim nr = New String(z.Where(AddressOf Char.IsDigit).ToArray())
                ' The search counts as an enterprise number when it has at least 4 digits and
                ' nothing else remains once dots, spaces and "BE"/"be" are removed. Mixed-case
                ' "Be" is not removed, so such input falls back to a name search.
                If nr.Length >= 4 AndAlso nr.Length = z.Replace(".", "").Replace(" ", "").Replace("BE", "").Replace("be", "").Length Then
                    ' Leading zeros are trimmed because p.id is a number. "BE 0123.456.789" gives
                    ' the pattern "123456789%", while "Jansen 12" becomes a name search.
                    clauses.Add("CAST(p.id AS varchar(12)) LIKE @znr") : p.Add("znr", nr.TrimStart("0"c) & "%")
                Else
                    clauses.Add("p.naam LIKE @z") : p.Add("z", "%" & z & "%")
                End If
            End If
            ' Depends on #rel from RelatiesSql existing in the same session, and keeps only
            ' enterprises that no relation's VAT number points to.
            If f.EnkelNieuw Then clauses.Add("NOT EXISTS (SELECT 1 FROM #rel AS rl WHERE rl.nr = p.id)")
            Return String.Join(" AND ", clauses)
        End Function

        Private Function ProspectSql(metStatus As Boolean) As String
            ' Upserts on onderneming. On update, wie keeps a non-empty existing value and
            ' relatie_id keeps its old value when @rel is NULL. Without metStatus, status and
            ' opvolgen_op stay unchanged on update, but an insert still uses @status and @op.
            Return $"
MERGE TALTENIX.erp_prospect AS t USING (VALUES (@id)) AS v (id) ON t.onderneming = v.id
WHEN MATCHED THEN UPDATE SET naam = @naam, gemeente = @gemeente, telefoon = @telefoon,
    {If(metStatus, "status = @status, opvolgen_op = @op,", "")} wie = COALESCE(NULLIF(t.wie, N''), @ik),
    relatie_id = COALESCE(@rel, t.relatie_id), ts_modif = GETDATE(), user_modif = @ik
WHEN NOT MATCHED THEN INSERT (onderneming, naam, gemeente, telefoon, status, wie, opvolgen_op, relatie_id, ts_crea, user_crea, ts_modif, user_modif)
    VALUES (@id, @naam, @gemeente, @telefoon, @status, @ik, @op, @rel, GETDATE(), @ik, GETDATE(), @ik);"
        End Function

        Private Function ProspectWaarden(o As KboOnderneming, status As String, opvolgenOp As Date?, relatieId As Integer?) As DynamicParameters
            Dim p As New DynamicParameters()
            ' Lengths follow the erp_prospect columns. gemeente joins postcode and municipality,
            ' so "9000" and "Gent" become "9000 Gent", and a missing half leaves no stray space.
            p.Add("id", o.Id) : p.Add("naam", Kort(If(o.Naam, ""), 400)) : p.Add("gemeente", Kort(((o.Postcode & " " & o.Gemeente).Trim()), 200))
            p.Add("telefoon", Kort(If(o.Telefoon, ""), 100)) : p.Add("status", Kort(If(status, KboOpvolging.Statussen(0)), 30))
            ' A missing date or a relation id of 0 or less becomes a typed NULL, so the MERGE
            ' keeps the stored relatie_id.
            p.Add("op", If(opvolgenOp.HasValue, CType(opvolgenOp.Value.Date, Object), Nothing), DbType.Date) : p.Add("rel", If(relatieId.HasValue AndAlso relatieId.Value > 0, CType(relatieId.Value, Object), Nothing), DbType.Int32) : p.Add("ik", Wie)
            Return p
        End Function

        ''' <summary>
        ''' Null becomes empty, and the text is trimmed before it is cut. "  abc " with n = 2 gives
        ''' "ab".
        ''' </summary>
        Private Shared Function Kort(s As String, n As Integer) As String
            s = If(s, "").Trim()
            Return If(s.Length <= n, s, s.Substring(0, n))
        End Function

        Private ReadOnly Property Bedrijf As String
            Get
                ' The catalog of the application's own connection, as opposed to the KBO databank
                ' used by Verbinding.
                Return New SqlConnectionStringBuilder(_db.ConnectionString).InitialCatalog
            End Get
        End Property

        Private ReadOnly Property Wie As String
            Get
                ' Capped at 50 characters to fit the wie and user_* columns.
                Return Left(If(_db.Gebruiker, ""), 50)
            End Get
        End Property

        Partial Private NotInheritable Class ProspectRow
            ''' <summary>
            ''' Soort is Byte? to match the nullable tinyint soort column of kbo_onderneming, and
            ''' other nullable types allow NULL columns.
            ''' </summary>
            Public Property Id As Long
            Public Property Naam As String
            Public Property Soort As Byte?
            Public Property Rechtsvorm As String
            Public Property Startdatum As Date?
            Public Property Straat As String
            Public Property Huisnr As String
            Public Property Bus As String
            Public Property Postcode As String
            Public Property Gemeente As String
            Public Property Website As String
            Public Property Email As String
            Public Property Tel As String
            Public Property Hoofd As String
            Public Property RelatieId As Integer?
        End Class

        ''' <summary>
        ''' Each entry maps a CSV file to a table. Bron follows the column's position in the CSV
        ''' row. The first column of each entry is the one OnderbrokenSql probes. Only meta and code
        ''' are flagged VoorHetScherm.
        ''' </summary>
        Private Shared ReadOnly Tabellen() As Tabel = {
    New Tabel("meta.csv", "kbo_meta", {New ColumnDefinition("variabele", "nvarchar(100)", 0, Veldsoort.Tekst, 100), New ColumnDefinition("waarde", "nvarchar(400)", 1, Veldsoort.Tekst, 400)}, "", voorHetScherm:=True),
    New Tabel("code.csv", "kbo_code", {New ColumnDefinition("categorie", "varchar(40)", 0, Veldsoort.Tekst, 40), New ColumnDefinition("code", "varchar(20)", 1, Veldsoort.Tekst, 20), New ColumnDefinition("taal", "varchar(2)", 2, Veldsoort.Tekst, 2), New ColumnDefinition("omschrijving", "nvarchar(1000)", 3, Veldsoort.Tekst, 1000)}, "CREATE CLUSTERED INDEX cx ON dbo.{0} (categorie, code, taal);", voorHetScherm:=True),
    New Tabel("enterprise.csv", "kbo_onderneming", {New ColumnDefinition("id", "bigint", 0, Veldsoort.Nummer), New ColumnDefinition("status", "varchar(2)", 1, Veldsoort.Tekst, 2), New ColumnDefinition("situatie", "varchar(3)", 2, Veldsoort.Tekst, 3), New ColumnDefinition("soort", "tinyint", 3, Veldsoort.Getal), New ColumnDefinition("rechtsvorm", "varchar(3)", 4, Veldsoort.Tekst, 3), New ColumnDefinition("rechtsvorm_cac", "varchar(3)", 5, Veldsoort.Tekst, 3), New ColumnDefinition("startdatum", "date", 6, Veldsoort.Datum)}, "CREATE CLUSTERED INDEX cx ON dbo.{0} (id);"),
    New Tabel("establishment.csv", "kbo_vestiging", {New ColumnDefinition("id", "bigint", 0, Veldsoort.Nummer), New ColumnDefinition("startdatum", "date", 1, Veldsoort.Datum), New ColumnDefinition("onderneming", "bigint", 2, Veldsoort.Nummer)}, "CREATE CLUSTERED INDEX cx ON dbo.{0} (id); CREATE INDEX ix_ond ON dbo.{0} (onderneming);"),
    New Tabel("branch.csv", "kbo_bijkantoor", {New ColumnDefinition("id", "bigint", 0, Veldsoort.Nummer), New ColumnDefinition("startdatum", "date", 1, Veldsoort.Datum), New ColumnDefinition("onderneming", "bigint", 2, Veldsoort.Nummer)}, "CREATE CLUSTERED INDEX cx ON dbo.{0} (id);"),
    New Tabel("denomination.csv", "kbo_naam", {New ColumnDefinition("entiteit", "bigint", 0, Veldsoort.Nummer), New ColumnDefinition("taal", "tinyint", 1, Veldsoort.Getal), New ColumnDefinition("soort", "varchar(3)", 2, Veldsoort.Tekst, 3), New ColumnDefinition("naam", "nvarchar(1000)", 3, Veldsoort.Tekst, 1000)}, "CREATE CLUSTERED INDEX cx ON dbo.{0} (entiteit);"),
    New Tabel("address.csv", "kbo_adres", {New ColumnDefinition("entiteit", "bigint", 0, Veldsoort.Nummer), New ColumnDefinition("soort", "varchar(4)", 1, Veldsoort.Tekst, 4), New ColumnDefinition("land_nl", "nvarchar(100)", 2, Veldsoort.Tekst, 100), New ColumnDefinition("land_fr", "nvarchar(100)", 3, Veldsoort.Tekst, 100), New ColumnDefinition("postcode", "nvarchar(20)", 4, Veldsoort.Tekst, 20), New ColumnDefinition("gemeente_nl", "nvarchar(200)", 5, Veldsoort.Tekst, 200), New ColumnDefinition("gemeente_fr", "nvarchar(200)", 6, Veldsoort.Tekst, 200), New ColumnDefinition("straat_nl", "nvarchar(300)", 7, Veldsoort.Tekst, 300), New ColumnDefinition("straat_fr", "nvarchar(300)", 8, Veldsoort.Tekst, 300), New ColumnDefinition("huisnr", "nvarchar(40)", 9, Veldsoort.Tekst, 40), New ColumnDefinition("bus", "nvarchar(40)", 10, Veldsoort.Tekst, 40), New ColumnDefinition("extra", "nvarchar(500)", 11, Veldsoort.Tekst, 500), New ColumnDefinition("doorgehaald", "date", 12, Veldsoort.Datum)}, "CREATE CLUSTERED INDEX cx ON dbo.{0} (entiteit);"),
    New Tabel("contact.csv", "kbo_contact", {New ColumnDefinition("entiteit", "bigint", 0, Veldsoort.Nummer), New ColumnDefinition("entiteitsoort", "varchar(3)", 1, Veldsoort.Tekst, 3), New ColumnDefinition("soort", "varchar(5)", 2, Veldsoort.Tekst, 5), New ColumnDefinition("waarde", "nvarchar(500)", 3, Veldsoort.Tekst, 500)}, "CREATE CLUSTERED INDEX cx ON dbo.{0} (entiteit);"),
    New Tabel("activity.csv", "kbo_activiteit", {New ColumnDefinition("entiteit", "bigint", 0, Veldsoort.Nummer), New ColumnDefinition("groep", "varchar(3)", 1, Veldsoort.Tekst, 3), New ColumnDefinition("versie", "smallint", 2, Veldsoort.Getal), New ColumnDefinition("nace", "varchar(7)", 3, Veldsoort.Tekst, 7), New ColumnDefinition("soort", "varchar(4)", 4, Veldsoort.Tekst, 4)}, "CREATE CLUSTERED INDEX cx ON dbo.{0} (entiteit) WITH (DATA_COMPRESSION = PAGE);", compressie:=True)}

        ''' <summary>
        ''' These names are tables built from the imported ones. TellingSql reads kbo_ond_act and
        ''' kbo_prospect to build kbo_telling, so kbo_telling comes after the other two.
        ''' </summary>
        Private Shared ReadOnly Afgeleid() As String = {"kbo_ond_act", "kbo_prospect", "kbo_telling"}

        ''' <summary>
        ''' {0} is a table-name suffix. #oc records, for each enterprise and each 2- to 5-character
        ''' NACE prefix from version 2025, whether any matching activity is main. GROUP BY removes
        ''' duplicate prefixes from short codes: "62" gives "62" four times but one row. Each code
        ''' is then counted four ways, where hoofd 1 counts only enterprises with a main activity
        ''' and rp 1 counts only soort 2. Only enterprises found in kbo_prospect are counted.
        ''' </summary>
        Public Const TellingSql As String = "
IF OBJECT_ID(N'tempdb..#oc') IS NOT NULL DROP TABLE #oc;
SELECT a.onderneming, c.code, MAX(CAST(a.hoofd AS int)) AS h
INTO #oc
FROM dbo.kbo_ond_act{0} AS a
CROSS APPLY (VALUES (LEFT(a.nace, 2)), (LEFT(a.nace, 3)), (LEFT(a.nace, 4)), (LEFT(a.nace, 5))) AS c(code)
WHERE a.versie = 2025
GROUP BY a.onderneming, c.code;
IF OBJECT_ID(N'dbo.kbo_telling{0}') IS NOT NULL DROP TABLE dbo.kbo_telling{0};
SELECT CAST(2025 AS smallint) AS versie, oc.code, h.hoofd, r.rp, COUNT(*) AS n
INTO dbo.kbo_telling{0}
FROM #oc AS oc INNER JOIN dbo.kbo_prospect{0} AS p ON p.id = oc.onderneming
CROSS JOIN (VALUES (0), (1)) AS h(hoofd) CROSS JOIN (VALUES (0), (1)) AS r(rp)
WHERE (h.hoofd = 0 OR oc.h = 1) AND (r.rp = 0 OR p.soort = 2)
GROUP BY oc.code, h.hoofd, r.rp;
CREATE CLUSTERED INDEX cx ON dbo.kbo_telling{0} (versie, hoofd, rp, code);
DROP TABLE #oc;"

        ''' <summary>
        ''' Normalises VAT numbers by removing dots, spaces, dashes and slashes and upper-casing
        ''' what remains. "be 0123.456.789" becomes "BE0123456789", and its digits after "BE" give
        ''' 123456789. Values that do not convert become NULL and are deleted, and the index on nr
        ''' speeds the NOT EXISTS lookup in Voorwaarden.
        ''' </summary>
        Private Const RelatiesSql As String = "
SELECT r.id, LEFT(ISNULL(r.name, N''), 200) AS naam, CAST(ISNULL(r.tp_customer, 0) AS int) AS klant, CAST(ISNULL(r.tp_supplier, 0) AS int) AS lev,
       CASE WHEN x.v LIKE 'BE[0-9]%' THEN TRY_CAST(SUBSTRING(x.v, 3, 12) AS bigint)
            WHEN x.v LIKE '[0-9]%' AND LEN(x.v) BETWEEN 9 AND 10 THEN TRY_CAST(x.v AS bigint) END AS nr
INTO #rel
FROM TALTENIX.relation AS r
CROSS APPLY (SELECT UPPER(REPLACE(REPLACE(REPLACE(REPLACE(ISNULL(r.vat, N''), N'.', N''), N' ', N''), N'-', N''), N'/', N'')) AS v) AS x
WHERE ISNULL(r.vat, N'') <> N'';
DELETE FROM #rel WHERE nr IS NULL;
CREATE INDEX ix ON #rel (nr);"

        ''' <summary>
        ''' Creates each table only when it is missing, so running this again does nothing. Column
        ''' sizes match the limits in ProspectWaarden, and the onderneming primary key gives the
        ''' MERGE in ProspectSql a unique match.
        ''' </summary>
        Private Const OpvolgingTabellen As String = "
IF OBJECT_ID(N'TALTENIX.erp_prospect', N'U') IS NULL
    CREATE TABLE TALTENIX.erp_prospect (
        onderneming bigint NOT NULL CONSTRAINT pk_erp_prospect PRIMARY KEY,
        naam nvarchar(400) NOT NULL, gemeente nvarchar(200) NULL, telefoon nvarchar(100) NULL,
        status nvarchar(30) NOT NULL, wie nvarchar(50) NULL, opvolgen_op date NULL, relatie_id int NULL,
        ts_crea datetime NOT NULL, user_crea nvarchar(50) NULL, ts_modif datetime NULL, user_modif nvarchar(50) NULL);
IF OBJECT_ID(N'TALTENIX.erp_prospect_contact', N'U') IS NULL
BEGIN
    CREATE TABLE TALTENIX.erp_prospect_contact (
        id int IDENTITY(1, 1) NOT NULL CONSTRAINT pk_erp_prospect_contact PRIMARY KEY,
        onderneming bigint NOT NULL, datum datetime NOT NULL, wie nvarchar(50) NOT NULL,
        kanaal nvarchar(20) NOT NULL, uitkomst nvarchar(30) NOT NULL, notitie nvarchar(2000) NULL, terugbellen_op date NULL,
        ts_crea datetime NOT NULL);
    CREATE INDEX ix_erp_prospect_contact ON TALTENIX.erp_prospect_contact (onderneming, datum);
END"

        Private _portaal As KboPortaal

    End Class

End Namespace
