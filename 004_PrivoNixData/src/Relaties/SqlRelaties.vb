' Reads and writes relations in the relation table with Dapper, and serves the same table as a
' list view. WeergaveCatalogus defines the list columns: WeergaveKolommen exposes them, and
' WeergaveAsync hands them to SqlWeergave.LaadAsync. Saving runs BewaarAsync, then Opgekuist, then
' ControleerAsync, then VoegToeAsync or WijzigAsync. KenNummersToeAsync assigns any missing
' customer or supplier number inside the save transaction. The only shared state is _db, and every
' public method opens and disposes its own connection. Postcodes are stored with the country code
' in front: HaalAsync strips it off, and saving adds it back through
' RelatieHulp.PostcodeMetLandAsync.
Imports System.Threading
Imports Dapper
Imports Microsoft.Data.SqlClient
Imports PrivoNix.Lijsten
Imports PrivoNix.Relaties
Imports PrivoNix.Data.Lijsten

Namespace Relaties

''' <summary>Implementeert <see cref="IRelaties"/> en <see cref="IWeergavebron"/> op de relatietabel in SQL Server, met Dapper.</summary>
Public Class SqlRelaties : Implements IWeergavebron, IRelaties
    ''' <summary>
    ''' Builds a new list on every call. Each entry pairs a key and caption with a display kind and
    ''' a SQL expression written against the alias r. That alias matches the FROM clause that
    ''' WeergaveAsync passes to SqlWeergave.LaadAsync, so renaming it in one place means renaming it
    ''' in the other.
    ''' </summary>
    Private Function WeergaveCatalogus() As List(Of WeergaveSql)
        ' Most expressions wrap the column in ISNULL, so cells get an empty text, 0 or false
        ' instead of NULL. In the two turnover strings the interpolations {0} and {1} insert the
        ' literal digits 0 and 1. OmzetDitJaar therefore compares against YEAR(GETDATE()) - 0, and
        ' OmzetVorigJaar against the year before. Invoices of type 2 are multiplied by -1 after
        ' ABS, so a 1000 invoice and a 200 type-2 invoice in the same year give 800. Openstaand
        ' sums total_price minus total_paid over invoices whose fl_paid is 0 or NULL.
        Return New List(Of WeergaveSql) From {
            New WeergaveSql("Nummer", "Nummer", WeergaveSoort.Aantal, "r.id", False, 90d, "", False, False),
            New WeergaveSql("Naam", "Naam", WeergaveSoort.Tekst, "ISNULL(r.name, N'')", True, 220d, "", False, False),
            New WeergaveSql("Klantnummer", "Klantnummer", WeergaveSoort.Tekst, "ISNULL(r.ref, N'')", True, 110d, "", False, False),
            New WeergaveSql("Leveranciersnummer", "Leveranciersnummer", WeergaveSoort.Tekst, "ISNULL(r.ref_supp, N'')", False, 130d, "", False, False),
            New WeergaveSql("Klant", "Klant", WeergaveSoort.Aanvinken, "CAST(ISNULL(r.tp_customer, 0) AS bit)", True, 70d, "", False, False),
            New WeergaveSql("Leverancier", "Leverancier", WeergaveSoort.Aanvinken, "CAST(ISNULL(r.tp_supplier, 0) AS bit)", True, 100d, "", False, False),
            New WeergaveSql("Andere", "Andere", WeergaveSoort.Aanvinken, "CAST(ISNULL(r.tp_other, 0) AS bit)", False, 80d, "Zoekcriterium 'Andere' van de relatie in TALTENIX", False, False),
            New WeergaveSql("Opvolgen", "Opvolgen", WeergaveSoort.Aanvinken, "CAST(ISNULL(r.tp_followup, 0) AS bit)", False, 90d, "Zoekcriterium 'Opvolgen' van de relatie in TALTENIX", False, False),
            New WeergaveSql("Facturatieadres", "Facturatieadres", WeergaveSoort.Aanvinken, "CAST(ISNULL(r.tp_invoice_address, 0) AS bit)", False, 120d, "Zoekcriterium 'Facturatieadres' van de relatie in TALTENIX", False, False),
            New WeergaveSql("Onderaannemer", "Onderaannemer", WeergaveSoort.Aanvinken, "CAST(ISNULL(r.tp_subcontract, 0) AS bit)", False, 120d, "Zoekcriterium 'Onderaannemer' van de relatie in TALTENIX", False, False),
            New WeergaveSql("Transporteur", "Transporteur", WeergaveSoort.Aanvinken, "CAST(ISNULL(r.tp_carrier, 0) AS bit)", False, 110d, "Zoekcriterium 'Transporteur' van de relatie in TALTENIX", False, False),
            New WeergaveSql("Prijsafspraak", "Prijsafspraak", WeergaveSoort.Aanvinken, "CAST(ISNULL(r.fl_has_pricing, 0) AS bit)", False, 110d, "Heeft een prijsafspraak (prijszetting van TALTENIX)", False, False),
            New WeergaveSql("Straat", "Straat", WeergaveSoort.Tekst, "ISNULL(r.street, N'')", False, 180d, "", False, False),
            New WeergaveSql("Postcode", "Postcode", WeergaveSoort.Tekst, "ISNULL(r.zipcode, N'')", True, 80d, "", False, False),
            New WeergaveSql("Provincie", "Provincie", WeergaveSoort.Tekst, SqlWeergave.ProvincieSql("r.zipcode"), False, 130d,
                            "Uit de postcode: de provincie in België (Brussel apart), anders het land (Nederland, Frankrijk, Duitsland, Groothertogdom Luxemburg) of Buitenland.", False, False),
            New WeergaveSql("Gemeente", "Gemeente", WeergaveSoort.Tekst, "ISNULL(r.city, N'')", True, 140d, "", False, False),
            New WeergaveSql("Telefoon", "Telefoon", WeergaveSoort.Tekst, "ISNULL(r.tel1, N'')", True, 130d, "", False, False),
            New WeergaveSql("Gsm", "Gsm", WeergaveSoort.Tekst, "ISNULL(r.mobile, N'')", False, 130d, "", False, False),
            New WeergaveSql("Email", "E-mail", WeergaveSoort.Tekst, "ISNULL(r.email, N'')", True, 200d, "", False, False),
            New WeergaveSql("Website", "Website", WeergaveSoort.Tekst, "ISNULL(r.internet, N'')", False, 160d, "", False, False),
            New WeergaveSql("Btwnummer", "Btw-nummer", WeergaveSoort.Tekst, "ISNULL(r.vat, N'')", False, 130d, "", False, False),
            New WeergaveSql("Iban", "IBAN", WeergaveSoort.Tekst, "ISNULL(r.iban1, N'')", False, 170d, "", False, False),
            New WeergaveSql("OmzetDitJaar", "Omzet dit jaar", WeergaveSoort.Bedrag, $"ISNULL((SELECT SUM(CASE WHEN i.type = 2 THEN -1 ELSE 1 END * ABS(ISNULL(i.total_price_vat_excl, 0))) FROM TALTENIX.invoice AS i WHERE i.relation_id = r.id AND YEAR(i.[date]) = YEAR(GETDATE()) - {0}), 0)", False, 120d,
                            "Facturen min creditnota's, excl. btw", False, False),
            New WeergaveSql("OmzetVorigJaar", "Omzet vorig jaar", WeergaveSoort.Bedrag, $"ISNULL((SELECT SUM(CASE WHEN i.type = 2 THEN -1 ELSE 1 END * ABS(ISNULL(i.total_price_vat_excl, 0))) FROM TALTENIX.invoice AS i WHERE i.relation_id = r.id AND YEAR(i.[date]) = YEAR(GETDATE()) - {1}), 0)", False, 120d,
                            "Facturen min creditnota's, excl. btw", False, False),
            New WeergaveSql("Openstaand", "Openstaand", WeergaveSoort.Bedrag, "ISNULL((SELECT SUM(ISNULL(i.total_price, 0) - ISNULL(i.total_paid, 0)) FROM TALTENIX.invoice AS i WHERE i.relation_id = r.id AND ISNULL(i.fl_paid, 0) = 0), 0)", False, 110d,
                            "Nog te betalen op facturen", False, False),
            New WeergaveSql("Geblokkeerd", "Geblokkeerd", WeergaveSoort.Aanvinken, "CAST(ISNULL(r.fl_blocked, 0) AS bit)", False, 100d, "", False, False),
            New WeergaveSql("Gearchiveerd", "Gearchiveerd", WeergaveSoort.Aanvinken, "CAST(ISNULL(r.archive, 0) AS bit)", False, 100d, "", False, False),
            New WeergaveSql("Peppol", "Peppol-facturen", WeergaveSoort.Aanvinken, "CAST(ISNULL(r.fl_receivePeppolInvoice, 0) AS bit)", False, 110d, "", False, False),
            New WeergaveSql("Opmerking", "Opmerking", WeergaveSoort.Tekst, "LEFT(ISNULL(CAST(r.remark AS nvarchar(max)), N''), 300)", False, 200d, "", False, False),
            New WeergaveSql("Datum", "Aangemaakt", WeergaveSoort.Datum, "CAST(COALESCE(r.[date], r.ts_crea) AS date)", False, 100d, "", False, False),
            New WeergaveSql("GewijzigdOp", "Gewijzigd op", WeergaveSoort.Momentopname, "r.ts_modif", False, 140d, "", False, False)
        }
    End Function

    ''' <summary>Lijstkolommen van <see cref="WeergaveCatalogus"/> (zie <see cref="IWeergavebron.WeergaveKolommen"/>).</summary>
    Public Function WeergaveKolommen() As List(Of WeergaveKolom) Implements IWeergavebron.WeergaveKolommen
        ' Rebuilds the catalogue and keeps only each entry's Kolom, in catalogue order.
        Return WeergaveCatalogus.Select(Function(c) c.Kolom).ToList
    End Function

    ''' <summary>
    ''' Set once by the constructor. It supplies connections (OpenAsync), the schema prefix for the
    ''' shared code tables, and the user name written into user_crea and user_modif.
    ''' </summary>
    Private ReadOnly _db As TaltenixDatabase

    Public Sub New(db As TaltenixDatabase)
        _db = db
    End Sub

    ''' <summary>
    ''' Trims the text and turns Nothing into "". It then upper-cases the first character and
    ''' lower-cases the rest, so "  nEDERLANDS " becomes "Nederlands". KeuzelijstenAsync uses it for
    ''' the language names.
    ''' </summary>
    Private Shared Function Hoofdletter(s As String) As String
        s = If(s, "").Trim()
        If s = "" Then Return s
        Return Char.ToUpper(s(0)) & s.Substring(1).ToLower()
    End Function

    ''' <summary>Knipt tekstvelden af op de breedte van hun kolom in de tabel.</summary>
    Private Shared Function Opgekuist(f As RelatieFiche) As RelatieFiche
        ' Returns a new fiche, so the caller's object is never changed by saving. The numbers and
        ' id assigned later live only on this copy, and they reach the caller through
        ' BewaarResultaat. Properties that are not listed here, such as the creator fields, keep
        ' their defaults on the copy; the save path does not use them. A negative Afstand becomes
        ' 0, while a missing one stays Nothing so that the UPDATE keeps the stored distance.
        Return New RelatieFiche With {
            .Id = f.Id,
            .Naam = RelatieHulp.Kort(f.Naam, 100),
            .Titel = RelatieHulp.Kort(f.Titel, 20),
            .IsKlant = f.IsKlant,
            .IsLeverancier = f.IsLeverancier,
            .IsOnderaannemer = f.IsOnderaannemer,
            .IsAndere = f.IsAndere,
            .IsTransporteur = f.IsTransporteur,
            .Klantnummer = RelatieHulp.Kort(f.Klantnummer, 15),
            .Leveranciersnummer = RelatieHulp.Kort(f.Leveranciersnummer, 15),
            .Straat = RelatieHulp.Kort(f.Straat, 255),
            .Postcode = RelatieHulp.Kort(f.Postcode, 12),
            .Gemeente = RelatieHulp.Kort(f.Gemeente, 35),
            .Land = f.Land,
            .Afstand = If(f.Afstand.HasValue, Math.Max(0, f.Afstand.Value), CType(Nothing, Double?)),
            .Telefoon1 = RelatieHulp.Kort(f.Telefoon1, 20),
            .Telefoon2 = RelatieHulp.Kort(f.Telefoon2, 20),
            .Gsm = RelatieHulp.Kort(f.Gsm, 20),
            .Email = RelatieHulp.Kort(f.Email, 50),
            .Website = RelatieHulp.Kort(f.Website, 40),
            .BtwType = f.BtwType,
            .BtwCode = f.BtwCode,
            .Btw = RelatieHulp.Kort(f.Btw, 20).ToUpperInvariant(),
            .Taal = f.Taal,
            .BetalingstermijnKlant = f.BetalingstermijnKlant,
            .BetalingstermijnLeverancier = f.BetalingstermijnLeverancier,
            .Gearchiveerd = f.Gearchiveerd,
            .Geblokkeerd = f.Geblokkeerd,
            .GewijzigdOp = f.GewijzigdOp
        }
    End Function

    ' Parameters voor de UPDATE en de INSERT; Dapper leest ze op naam
    Private Function Velden(f As RelatieFiche, postcodeMetLand As String) As Object
        ' Property names must match the @-parameters of the UPDATE in WijzigAsync and the INSERT
        ' in VoegToeAsync. The zipcode comes from the caller, already carrying the country code,
        ' not from f.Postcode. The archive flag is written as 1 or 0, while the other flags pass
        ' as Booleans. The vorige value is the ts_modif that was read when the fiche was loaded,
        ' and WijzigAsync uses it for its concurrency check.
        Return New With {
            .Id = f.Id,
            .name = f.Naam,
            .title = f.Titel,
            .tp_customer = f.IsKlant,
            .tp_supplier = f.IsLeverancier,
            .tp_subcontract = f.IsOnderaannemer,
            .tp_other = f.IsAndere,
            .tp_carrier = f.IsTransporteur,
            .ref = f.Klantnummer,
            .ref_supp = f.Leveranciersnummer,
            .street = f.Straat,
            .zipcode = postcodeMetLand,
            .city = f.Gemeente,
            .country = f.Land,
            .distance = f.Afstand,
            .tel1 = f.Telefoon1,
            .tel2 = f.Telefoon2,
            .mobile = f.Gsm,
            .email = f.Email,
            .internet = f.Website,
            .vat_type = f.BtwType,
            .vat_code = f.BtwCode,
            .vat = f.Btw,
            .language = f.Taal,
            .payment_term = f.BetalingstermijnKlant,
            .payment_term_supplier = f.BetalingstermijnLeverancier,
            .archive = If(f.Gearchiveerd, 1, 0),
            .fl_blocked = f.Geblokkeerd,
            .gebruiker = _db.Gebruiker,
            .vorige = f.GewijzigdOp
        }
    End Function

    ''' <summary>De standaardwaarden uit de 'system'-rij (zie <see cref="TaltenixDatabase.SchemaPrefix"/>).</summary>
    Private Class Standaard
        ''' <summary>
        ''' Dapper fills these properties through the column aliases in StandaardAsync, so each
        ''' alias there must keep the exact property name. Landcode is not part of the SELECT and is
        ''' filled afterwards.
        ''' </summary>
        Public Property Land As Integer
        Public Property Taal As Integer
        Public Property Munt As Integer
        Public Property BtwCode As Integer
        Public Property BtwType As Integer
        Public Property TermijnKlant As Integer
        Public Property TermijnLeverancier As Integer
        Public Property Prijstype As Integer
        Public Property Kortingsgroep As Integer
        Public Property Chemie As Double

        ''' <summary>De landcode van het standaardland (of leeg).</summary>
        Public Property Landcode As String = ""
    End Class

    ''' <summary>De rij van <see cref="HaalAsync"/>: de <see cref="RelatieFiche"/> met de landcode van haar land.</summary>
    Private Class FicheRij : Inherits RelatieFiche

        ''' <summary>
        ''' Filled from the Landcode alias of the left join in HaalAsync, which carries the country
        ''' code alongside the fiche. The row is then returned as a plain RelatieFiche.
        ''' </summary>
        Public Property Landcode As String = ""

    End Class

    ''' <summary>
    ''' NULLIF followed by ISNULL makes both 0 and NULL fall back to the given value. A payment_term
    ''' of 0 becomes 4, and a NULL country becomes 1. Kortingsgroep and Chemie fall back to 0 only
    ''' when they are NULL. QuerySingleAsync throws when the system table has no row. The
    ''' transaction parameter lets VoegToeAsync run this query inside its insert transaction;
    ''' NieuwAsync passes Nothing.
    ''' </summary>
    Private Async Function StandaardAsync(conn As SqlConnection, tx As SqlTransaction) As Task(Of Standaard)
        Dim s = Await conn.QuerySingleAsync(Of Standaard)(
            $"
SELECT TOP (1)
    ISNULL(NULLIF(s.country, 0), 1)               AS Land,
    ISNULL(NULLIF(s.language, 0), 1)              AS Taal,
    ISNULL(NULLIF(s.currency, 0), 1)              AS Munt,
    ISNULL(NULLIF(s.vat_code, 0), 1)              AS BtwCode,
    ISNULL(NULLIF(s.vat_type, 0), 1)              AS BtwType,
    ISNULL(NULLIF(s.payment_term, 0), 4)          AS TermijnKlant,
    ISNULL(NULLIF(s.payment_term_supplier, 0), 6) AS TermijnLeverancier,
    ISNULL(NULLIF(s.price_type, 0), 1)            AS Prijstype,
    ISNULL(s.reduction_group, 0)                  AS Kortingsgroep,
    ISNULL(s.chemistry_allowance, 0)              AS Chemie
FROM {_db.SchemaPrefix}[system] AS s",
            transaction:=tx)
        ' Looks up the country code of the default country on the same connection. NieuwAsync uses
        ' it as the start of the VAT number.
        s.Landcode = Await RelatieHulp.LandcodeAsync(_db, conn, tx, s.Land)
        Return s
    End Function

    ''' <summary>Nieuwe relatie met de standaardwaarden van de 'system'-rij; het btw-nummer begint met de landcode.</summary>
    Public Async Function NieuwAsync() As Task(Of RelatieFiche) Implements IRelaties.NieuwAsync
        ' Writes nothing to the database. Id stays 0, so a later BewaarAsync routes the fiche to
        ' VoegToeAsync. IsKlant starts as True, so the type check in ControleerAsync passes unless
        ' the user clears it.
        Using conn = Await _db.OpenAsync
            Dim s = Await StandaardAsync(conn, Nothing)
            Return New RelatieFiche With {
                .IsKlant = True,
                .Land = s.Land,
                .Taal = s.Taal,
                .BtwType = s.BtwType,
                .BtwCode = s.BtwCode,
                .Btw = s.Landcode,
                .BetalingstermijnKlant = s.TermijnKlant,
                .BetalingstermijnLeverancier = s.TermijnLeverancier
            }
        End Using
    End Function

    ''' <summary>Bestaande relatie of Nothing als ze ontbreekt. De landcode vooraan de postcode valt weg.</summary>
    Public Async Function HaalAsync(id As Integer) As Task(Of RelatieFiche) Implements IRelaties.HaalAsync
        ' Uses the same NULL handling as the list view, with different fallbacks from
        ' StandaardAsync. Land and Taal fall back to 1, but BtwType, BtwCode and both payment
        ' terms fall back to 0. Any non-zero archive value reads as True. ts_modif is returned
        ' raw, NULL included, because WijzigAsync compares it with the stored value. The left join
        ' on the code table uses the same country fallback, so a relation without a country still
        ' gets the code of country 1.
        Dim sql = $"
SELECT r.id AS Id, ISNULL(r.name, N'') AS Naam, ISNULL(r.title, N'') AS Titel,
       CAST(ISNULL(r.tp_customer, 0) AS bit) AS IsKlant, CAST(ISNULL(r.tp_supplier, 0) AS bit) AS IsLeverancier,
       CAST(ISNULL(r.tp_subcontract, 0) AS bit) AS IsOnderaannemer, CAST(ISNULL(r.tp_other, 0) AS bit) AS IsAndere,
       CAST(ISNULL(r.tp_carrier, 0) AS bit) AS IsTransporteur,
       ISNULL(r.ref, N'') AS Klantnummer, ISNULL(r.ref_supp, N'') AS Leveranciersnummer,
       ISNULL(r.street, N'') AS Straat, ISNULL(r.zipcode, N'') AS Postcode, ISNULL(r.city, N'') AS Gemeente,
       ISNULL(NULLIF(r.country, 0), 1) AS Land, CAST(ISNULL(r.distance, 0) AS float) AS Afstand,
       ISNULL(r.tel1, N'') AS Telefoon1, ISNULL(r.tel2, N'') AS Telefoon2, ISNULL(r.mobile, N'') AS Gsm,
       ISNULL(r.email, N'') AS Email, ISNULL(r.internet, N'') AS Website,
       ISNULL(r.vat_type, 0) AS BtwType, ISNULL(r.vat_code, 0) AS BtwCode, ISNULL(r.vat, N'') AS Btw, ISNULL(NULLIF(r.language, 0), 1) AS Taal,
       ISNULL(r.payment_term, 0) AS BetalingstermijnKlant, ISNULL(r.payment_term_supplier, 0) AS BetalingstermijnLeverancier,
       CAST(CASE WHEN ISNULL(r.archive, 0) <> 0 THEN 1 ELSE 0 END AS bit) AS Gearchiveerd,
       CAST(ISNULL(r.fl_blocked, 0) AS bit) AS Geblokkeerd,
       r.ts_modif AS GewijzigdOp, ISNULL(r.user_modif, N'') AS GewijzigdDoor,
       r.ts_crea AS AangemaaktOp, ISNULL(r.user_crea, N'') AS AangemaaktDoor,
       ISNULL(lc.descr_l1, N'') AS Landcode
FROM TALTENIX.relation AS r
LEFT JOIN {_db.SchemaPrefix}code AS lc ON lc.code = 9 AND lc.value = ISNULL(NULLIF(r.country, 0), 1)
WHERE r.id = @id"
        Using conn = Await _db.OpenAsync
            Dim r = Await conn.QuerySingleOrDefaultAsync(Of FicheRij)(sql, New With {.id = id})
            ' QuerySingleOrDefaultAsync gives Nothing when no row has this id.
            If r Is Nothing Then Return Nothing
            ' The prefix is removed only from the start of the postcode and regardless of case.
            ' With Landcode "XX", a stored "xx1234" comes back as "1234", while a stored "1234" is
            ' left as is. The save path adds the prefix back through PostcodeMetLandAsync.
            Dim prefix = r.Landcode.Trim
            If prefix <> "" AndAlso r.Postcode.StartsWith(prefix, StringComparison.OrdinalIgnoreCase) Then
                r.Postcode = r.Postcode.Substring(prefix.Length)
            End If
            Return r
        End Using
    End Function

    ''' <summary>Het nummer dat volgt op het hoogste klant- of leveranciersnummer.</summary>
    Public Async Function VolgendNummerAsync(leverancier As Boolean) As Task(Of String) Implements IRelaties.VolgendNummerAsync
        ' Runs without a transaction, so nothing is held after the query. The number is only a
        ' preview: KenNummersToeAsync fetches it again inside the save transaction, and that is
        ' the number that gets stored.
        Using conn = Await _db.OpenAsync
            Return Await VolgendNummerAsync(conn, Nothing, leverancier)
        End Using
    End Function

    ' Binnen een transactie houden UPDLOCK en HOLDLOCK het hoogste nummer vast tot de commit
    Private Shared Async Function VolgendNummerAsync(conn As SqlConnection, tx As SqlTransaction, leverancier As Boolean) As Task(Of String)
        ' The column name is interpolated into the SQL, so it may only ever be one of these two
        ' fixed names.
        Dim kolom = If(leverancier, "ref_supp", "ref")
        ' The longest number comes first and then the highest text, so "1000" sorts above "999".
        ' When no relation has a number yet, m is Nothing and an empty string goes to
        ' Klantnummer.Volgende.
        Dim m = Await conn.ExecuteScalarAsync(Of String)(
            $"SELECT TOP (1) {kolom} FROM TALTENIX.relation WITH (UPDLOCK, HOLDLOCK) WHERE ISNULL({kolom}, N'') <> N'' ORDER BY LEN({kolom}) DESC, {kolom} DESC", transaction:=tx)
        ' Callers treat an empty return as "no number to continue from". ControleerAsync refuses
        ' the save in that case.
        Return Klantnummer.Volgende(If(m, "").Trim)
    End Function

    ''' <summary>Postcodes en gemeenten van een land die passen bij de ingegeven postcode of het begin van de gemeente.</summary>
    Public Async Function PostcodesAsync(land As Integer, postcode As String, gemeente As String) As Task(Of List(Of PostcodeGemeente)) Implements IRelaties.PostcodesAsync
        ' The postcode must match exactly. The municipality is used in a LIKE, so its wildcards
        ' are escaped as literal bracket classes, and the "[" replacement must run first so the
        ' brackets added afterwards are not escaped again. For example, "a%b" becomes "a[%]b" and
        ' then matches on "a[%]b%".
        postcode = If(postcode, "").Trim
        gemeente = If(gemeente, "").Trim.Replace("[", "[[]").Replace("%", "[%]").Replace("_", "[_]")
        ' When both fields are empty, the method returns an empty list without opening a
        ' connection.
        If postcode = "" AndAlso gemeente = "" Then Return New List(Of PostcodeGemeente)
        Using conn = Await _db.OpenAsync
            Dim landcode = Await RelatieHulp.LandcodeAsync(_db, conn, Nothing, land)
            ' The zipcode table is filtered on the country code text, not on the numeric country.
            ' A country without a code therefore gives an empty list.
            If landcode = "" Then Return New List(Of PostcodeGemeente)
            ' An empty postcode or municipality turns its condition into "always true" through the
            ' @x = N'' branch. DISTINCT and TOP (50) cap the list, and RTRIM removes padding so
            ' duplicate rows collapse.
            Return (Await conn.QueryAsync(Of PostcodeGemeente)(
                $"SELECT DISTINCT TOP (50) RTRIM(zipcode) AS Postcode, RTRIM(city) AS Gemeente
FROM {_db.SchemaPrefix}zipcode
WHERE country = @landcode AND ISNULL(city, N'') <> N''
  AND (@postcode = N'' OR zipcode = @postcode)
  AND (@gemeente = N'' OR city LIKE @gemeente + N'%')
ORDER BY Gemeente, Postcode",
                New With {.landcode = landcode, .postcode = postcode, .gemeente = gemeente})).ToList
        End Using
    End Function

    ''' <summary>Landen, talen, btw-types, betalingstermijnen en geldige btw-codes, met de standaard btw-code.</summary>
    Public Async Function KeuzelijstenAsync() As Task(Of RelatieKeuzelijsten) Implements IRelaties.KeuzelijstenAsync
        ' Six result sets come back in one batch, and the reads below consume them strictly in
        ' this order. Moving or adding a SELECT means changing the reads to match. Countries with
        ' a value up to 10 are listed first, then the rest alphabetically. Only VAT codes valid
        ' today are returned, with NULL validity dates read as 1900 and 3000, so they count as
        ' open-ended. The last SELECT gives the default VAT code, falling back to 1.
        Dim sql = $"
SELECT l.value AS Waarde, l.descr_l1 AS Tekst, ISNULL(lc.descr_l1, N'') AS Code
FROM {_db.SchemaPrefix}code AS l
LEFT JOIN {_db.SchemaPrefix}code AS lc ON lc.code = 9 AND lc.value = l.value
WHERE l.code = 6 AND ISNULL(l.descr_l1, N'') <> N''
ORDER BY CASE WHEN l.value <= 10 THEN 0 ELSE 1 END, l.descr_l1;
SELECT value AS Waarde, descr_l1 AS Tekst FROM {_db.SchemaPrefix}code WHERE code = 4 AND ISNULL(descr_l1, N'') <> N'' ORDER BY value;
SELECT id AS Waarde, descr_l1 AS Tekst FROM {_db.SchemaPrefix}vat_type WHERE ISNULL(descr_l1, N'') <> N'' ORDER BY id;
SELECT value AS Waarde, descr_l1 AS Tekst FROM {_db.SchemaPrefix}code WHERE code = 23 AND ISNULL(descr_l1, N'') <> N'' ORDER BY value;
SELECT id AS Waarde, ISNULL(country, 0) AS Land, ISNULL(percentage, 0) AS Percentage FROM {_db.SchemaPrefix}vat_code
WHERE CAST(GETDATE() AS date) BETWEEN ISNULL(date_valid_from, '19000101') AND ISNULL(date_valid_until, '30000101') ORDER BY country, percentage, id;
SELECT TOP (1) ISNULL(NULLIF(vat_code, 0), 1) FROM {_db.SchemaPrefix}[system];"
        Using conn = Await _db.OpenAsync
            Using groep = Await conn.QueryMultipleAsync(sql)

                Dim k As New RelatieKeuzelijsten
                k.Landen = (Await groep.ReadAsync(Of Keuze)).ToList
                k.Talen = (Await groep.ReadAsync(Of Keuze)).ToList
                k.BtwTypes = (Await groep.ReadAsync(Of Keuze)).ToList
                k.Betalingstermijnen = (Await groep.ReadAsync(Of Keuze)).ToList
                k.BtwCodes = (Await groep.ReadAsync(Of BtwCodeKeuze)).ToList
                ' ReadSingleAsync throws when the system table returns no row.
                k.StandaardBtwCode = Await groep.ReadSingleAsync(Of Integer)

                ' The display text is built from the percentage with at most two decimals, using
                ' the current culture. 21 becomes "21 %", and 5.5 becomes "5.5 %" or "5,5 %".
                For Each b In k.BtwCodes
                    b.Tekst = $"{b.Percentage:0.##} %"
                Next
                For Each t In k.Talen
                    t.Tekst = Hoofdletter(t.Tekst)
                Next

                Return k
            End Using
        End Using

    End Function

    ' Eerst de controle, dan WijzigAsync of, voor een nieuwe relatie, VoegToeAsync
    Public Async Function BewaarAsync(fiche As RelatieFiche) As Task(Of BewaarResultaat) Implements IRelaties.BewaarAsync
        ' Everything after this line works on the copy, not on the caller's fiche. A validation
        ' message comes back as Fout with the unchanged id. An Id of 0 means a new relation.
        Dim f = Opgekuist(fiche)
        Dim resultaat = Await ControleerAsync(f)
        If resultaat <> "" Then Return New BewaarResultaat With {.Id = f.Id, .Fout = resultaat}
        If f.Id = 0 Then Return Await VoegToeAsync(f)
        Return Await WijzigAsync(f)
    End Function

    ' Naam en type verplicht, btw-gegevens geldig, en klant- en leveranciersnummer toe te kennen en niet elders in gebruik
    Private Async Function ControleerAsync(f As RelatieFiche) As Task(Of String)
        ' In Visual Basic a Nothing string is equal to "", so a missing name is caught here too.
        If f.Naam = "" Then Return "Geef een naam."
        ' At least one of the five type flags must be set, so that every relation has a role.
        If Not f.IsKlant AndAlso Not f.IsLeverancier AndAlso Not f.IsOnderaannemer AndAlso Not f.IsAndere AndAlso Not f.IsTransporteur Then Return "Duid aan of het een klant, leverancier, onderaannemer, transporteur of andere relatie is."

        ' The connection opens only after the two checks that need no database.
        Using conn = Await _db.OpenAsync
            Dim landcode = Await RelatieHulp.LandcodeAsync(_db, conn, Nothing, f.Land)
            Dim btwFout = RelatieRegels.BtwFout(f.BtwType, f.Btw, f.Land, landcode, False)
            If btwFout <> "" Then Return btwFout

            ' A VAT code of 0 skips the combination check. It matches the UPDATE, which then keeps
            ' the stored vat_code, and the INSERT, which then uses the system default. Each scalar
            ' subquery returns NULL for an unknown id, and RelatieRegels.BtwCombinatieFout
            ' receives those Nothing values.
            If f.BtwCode <> 0 Then
                Dim m = Await conn.QuerySingleOrDefaultAsync(Of (Double?, String)) _
                    ($"SELECT (SELECT percentage FROM {_db.SchemaPrefix}vat_code WHERE id = @code), (SELECT descr_l1 FROM {_db.SchemaPrefix}vat_type WHERE id = @type)",
                        New With {.code = f.BtwCode, .type = f.BtwType})
                Dim combinatieFout = RelatieRegels.BtwCombinatieFout(f.BtwType, m.Item2, m.Item1)
                If combinatieFout <> "" Then Return combinatieFout
            End If

            ' An empty number is allowed because it is assigned later during the save. Saving is
            ' refused only when no existing number exists to continue from.
            If f.IsKlant AndAlso f.Klantnummer = "" Then
                If (Await VolgendNummerAsync(conn, Nothing, False)) = "" Then Return "Geef een klantnummer: er is nog geen enkel klantnummer om op verder te tellen."
            End If
            If f.IsLeverancier AndAlso f.Leveranciersnummer = "" Then
                If (Await VolgendNummerAsync(conn, Nothing, True)) = "" Then Return "Geef een leveranciersnummer: er is nog geen enkel leveranciersnummer om op verder te tellen."
            End If

            ' For each number that is filled in, looks for another relation with the same value in
            ' the same column. A new relation has Id 0, so every existing row counts as another
            ' relation. The first name found goes into the message. Veld comes only from this
            ' fixed list, which keeps the interpolated column name to the two known names.
            For Each wiens In New (Veld As String, Nummer As String, Naam As String)() {("ref", f.Klantnummer, "klantnummer"), ("ref_supp", f.Leveranciersnummer, "leveranciersnummer")}
                If wiens.Nummer = "" Then Continue For
                Dim andereRelatie As String = Await conn.QueryFirstOrDefaultAsync(Of String) _
                    ($"SELECT TOP (1) name FROM TALTENIX.relation WHERE {wiens.Veld} = @nr AND id <> @id", New With {.nr = wiens.Nummer, .Id = f.Id})
                If andereRelatie IsNot Nothing Then Return $"Het {wiens.Naam} {wiens.Nummer} is al in gebruik bij {andereRelatie}."
            Next
        End Using

        ' An empty string tells BewaarAsync that every check passed.
        Return ""
    End Function

    ''' <summary>Kent een ontbrekend klant- of leveranciersnummer toe binnen de transactie en meldt welke.</summary>
    Private Shared Async Function KenNummersToeAsync(conn As SqlConnection, tx As SqlTransaction, f As RelatieFiche) As Task(Of String)
        ' Changes f itself and returns a message for the caller. Both parts are joined and
        ' trimmed, so assigning both gives "Klantnummer 1001 toegekend. Leveranciersnummer 2001
        ' toegekend.", and assigning only the supplier number gives no leading space. Because tx
        ' is passed on, the locking hints in VolgendNummerAsync hold the highest row until the
        ' transaction ends.
        Dim onderdeel = ""
        If f.IsKlant AndAlso f.Klantnummer = "" Then
            f.Klantnummer = Await VolgendNummerAsync(conn, tx, False)
            If f.Klantnummer <> "" Then onderdeel = $"Klantnummer {f.Klantnummer} toegekend."
        End If
        If f.IsLeverancier AndAlso f.Leveranciersnummer = "" Then
            f.Leveranciersnummer = Await VolgendNummerAsync(conn, tx, True)
            If f.Leveranciersnummer <> "" Then onderdeel = (onderdeel & $" Leveranciersnummer {f.Leveranciersnummer} toegekend.").Trim
        End If
        Return onderdeel
    End Function

    ''' <summary>
    ''' The postcode with its country code is built before the transaction, on the same connection.
    ''' Numbers are assigned inside the transaction, so a rollback also discards them. In the
    ''' UPDATE, a NULL distance keeps the stored distance and a VAT code of 0 keeps the stored code.
    ''' </summary>
    Private Async Function WijzigAsync(f As RelatieFiche) As Task(Of BewaarResultaat)
        Using conn = Await _db.OpenAsync
            Dim postcodeMetLand = Await RelatieHulp.PostcodeMetLandAsync(_db, conn, Nothing, f.Land, f.Postcode)
            Dim nummers = ""
            Dim aantal As Integer
            ' Disposing an uncommitted SqlTransaction rolls it back, so an exception from the
            ' UPDATE leaves no assigned numbers behind.
            Dim tx = conn.BeginTransaction

            Using tx
                nummers = Await KenNummersToeAsync(conn, tx, f)

                ' Enkel als niemand de relatie intussen wijzigde
                aantal = Await conn.ExecuteAsync("
UPDATE TALTENIX.relation SET
    name = @name, title = @title,
    tp_customer = @tp_customer, tp_supplier = @tp_supplier, tp_subcontract = @tp_subcontract, tp_other = @tp_other, tp_carrier = @tp_carrier,
    ref = @ref, ref_supp = @ref_supp,
    street = @street, zipcode = @zipcode, city = @city, country = @country, distance = ISNULL(@distance, distance),
    tel1 = @tel1, tel2 = @tel2, mobile = @mobile, email = @email, internet = @internet,
    vat_type = @vat_type, vat_code = CASE WHEN @vat_code = 0 THEN vat_code ELSE @vat_code END, vat = @vat, language = @language,
    payment_term = @payment_term, payment_term_supplier = @payment_term_supplier,
    archive = @archive, fl_blocked = @fl_blocked,
    ts_modif = GETDATE(), user_modif = @gebruiker
WHERE id = @Id
  AND (ts_modif = @vorige OR (ts_modif IS NULL AND @vorige IS NULL))",
                    Velden(f, postcodeMetLand),
                    transaction:=tx)
                ' The UPDATE affects 0 rows when the relation is gone or when ts_modif no longer
                ' equals the value read at load time. Only exactly one row is committed.
                If aantal = 1 Then tx.Commit() Else tx.Rollback()
            End Using

            ' The UPDATE sets ts_modif to GETDATE(), but the caller's fiche keeps its old
            ' GewijzigdOp. Saving that fiche again without reloading it through HaalAsync would
            ' fail the concurrency check.
            If aantal = 1 Then Return New BewaarResultaat With {.Id = f.Id, .Melding = nummers}

            ' When no row exists, the tuple keeps its default: both fields are Nothing. An
            ' existing row always has a non-Nothing GewijzigdDoor because of the ISNULL. That
            ' difference separates a deleted relation from one changed by someone else.
            Dim wijziging = Await conn.QueryFirstOrDefaultAsync(Of (GewijzigdDoor As String, GewijzigdOp As Date?)) _
                ("SELECT ISNULL(user_modif, N''), ts_modif FROM TALTENIX.relation WHERE id = @Id", New With {.id = f.Id})
            If Not wijziging.GewijzigdOp.HasValue AndAlso wijziging.GewijzigdDoor Is Nothing Then Return New BewaarResultaat With {.Id = f.Id, .Fout = "Deze relatie bestaat niet meer (verwijderd in TALTENIX?)."}
            ' The message gives the user and the time of the other change as dd/MM/yyyy HH:mm.
            Return New BewaarResultaat With {
                .Id = f.Id,
                .Fout = $"Deze relatie werd intussen gewijzigd door {wijziging.GewijzigdDoor} om {wijziging.GewijzigdOp:dd/MM/yyyy HH:mm}. Open ze opnieuw en breng je wijziging dan aan."
            }
        End Using
    End Function

    ''' <summary>
    ''' Nummering.VoegToeMetMaxPlusEenAsync calls the callback with a connection, a transaction and
    ''' a number, and that number becomes the relation's id. The closure sets melding, so its value
    ''' is only known after the helper returns.
    ''' </summary>
    Private Async Function VoegToeAsync(f As RelatieFiche) As Task(Of BewaarResultaat)
        Dim melding = ""
        Dim id = Await Nummering.VoegToeMetMaxPlusEenAsync(_db, "TALTENIX.relation", "id", 100,
            Async Function(c, t, nr)
                ' The defaults are read again inside the transaction. They supply the values the
                ' fiche does not carry: currency, supplier VAT code, discount group, price type
                ' and chemistry amount.
                Dim opmeting = Await StandaardAsync(c, t)
                ' The numbers are assigned inside the same transaction as the INSERT, so they are
                ' stored together or not at all.
                melding = Await KenNummersToeAsync(c, t, f)
                f.Id = nr
                ' Starts from the same named values as the UPDATE and adds the extra insert
                ' parameters. The postcode prefix is also built within the transaction.
                Dim parameters As New DynamicParameters(Velden(f, Await RelatieHulp.PostcodeMetLandAsync(_db, c, t, f.Land, f.Postcode)))
                ' The relation's VAT code is the fiche's code when that code is non-zero,
                ' otherwise the system default. vat_code_supplier always gets the system default.
                parameters.AddDynamicParams(New With {
                    .munt = opmeting.Munt,
                    .btwcode = opmeting.BtwCode,
                    .btwklant = If(f.BtwCode <> 0, f.BtwCode, opmeting.BtwCode),
                    .kortingsgroep = opmeting.Kortingsgroep,
                    .prijstype = opmeting.Prijstype,
                    .chemie = opmeting.Chemie
                })
                ' Names every column and fills the columns the fiche does not hold with 0 or an
                ' empty text. The language is also written into language_subcontract, a NULL
                ' distance becomes 0, and [date] gets today's date. ts_modif is set to GETDATE(),
                ' so the new relation must be reloaded before it can pass the concurrency check in
                ' WijzigAsync.
                Await c.ExecuteAsync(
                    "
INSERT INTO TALTENIX.relation (
    id, name, title, tp_customer, tp_supplier, tp_subcontract, tp_other, tp_invoice_address, tp_followup, tp_carrier,
    ref, ref_supp, street, zipcode, zipcode_extension, city, country, distance, language, language_subcontract, currency,
    tel1, tel2, fax, mobile, email, internet, fl_outlook, login_id, password, remark,
    vat, vat_type, vat_code, vat_code_supplier, commer_register,
    bank1, account1, account1_remark, bank2, account2, account2_remark, bic1, bic2, iban1, iban2,
    payment_term, payment_term_supplier, param1, param2, param3, param4, param5,
    [date], archive, reduction_group, price_type, fl_credit_restriction, credit_restriction, cash_discount,
    fl_blocked, franco_supp_amount, fl_chemistry_allowance, chemistry_allowance_amount,
    fl_noinvoicepdf, fl_noinvoiceubl, fl_approved, ventcode, fl_receivePeppolInvoice, fl_ref_is_ponr, glnnr,
    account_central, account_customer, account_supplier, account_supplier_6, companyweb_last_update, resource_2,
    ts_crea, user_crea, ts_modif, user_modif)
VALUES (
    @Id, @name, @title, @tp_customer, @tp_supplier, @tp_subcontract, @tp_other, 0, 0, @tp_carrier,
    @ref, @ref_supp, @street, @zipcode, N'', @city, @country, ISNULL(@distance, 0), @language, @language, @munt,
    @tel1, @tel2, N'', @mobile, @email, @internet, 0, N'', N'', N'',
    @vat, @vat_type, @btwklant, @btwcode, N'',
    0, N'', N'', 0, N'', N'', N'', N'', N'', N'',
    @payment_term, @payment_term_supplier, N'', N'', N'', N'', N'',
    CAST(GETDATE() AS date), @archive, @kortingsgroep, @prijstype, 0, 0, 0,
    @fl_blocked, 0, 0, @chemie,
    0, 0, 0, 0, 0, 0, N'',
    N'', N'', N'', N'', N'', N'',
    GETDATE(), @gebruiker, GETDATE(), @gebruiker)",
                    parameters, t)
            End Function
        )
        ' Returns the id chosen by the numbering helper together with any message about assigned
        ' numbers.
        Return New BewaarResultaat With {.Id = id, .Melding = melding}
    End Function

    ''' <summary>
    ''' Passes the catalogue and the requested column keys on, together with the id as text, the
    ''' relation table under alias r, a condition that excludes nameless rows, the creation date
    ''' COALESCE(r.[date], r.ts_crea) that the Datum column also uses, and r.name.
    ''' </summary>
    Public Async Function WeergaveAsync(kolommen As IList(Of String), vanaf As Date?, maximum As Integer, Optional annuleer As CancellationToken = Nothing) As Task(Of WeergaveData) Implements IWeergavebron.WeergaveAsync
        Using conn = Await _db.OpenAsync(annuleer)
            Return Await SqlWeergave.LaadAsync(conn, WeergaveCatalogus(), kolommen, "CAST(r.id AS nvarchar(20))", "FROM TALTENIX.relation AS r", "ISNULL(r.name, N'') <> N''", "COALESCE(r.[date], r.ts_crea)", "r.name", vanaf, maximum, annuleer)
        End Using
    End Function

    ''' <summary>Relaties die aan <paramref name="filter"/> en <paramref name="tekst"/> voldoen; elk woord van de zoektekst wordt gezocht in naam, adres, contactgegevens, btw, nummers, contactpersonen en werven. Hoogstens <paramref name="maximum"/> rijen.</summary>
    Public Async Function ZoekAsync(tekst As String, filter As RelatieFilter, inclusiefArchief As Boolean, maximum As Integer, Optional annuleer As CancellationToken = Nothing) As Task(Of List(Of RelatieKort)) Implements IRelaties.ZoekAsync
        ' Splits on spaces, drops empty parts and keeps at most six words. For example, "jan
        ' gent" gives "jan" and "gent", and a seventh word is ignored.
        Dim woorden = If(tekst, "").Trim.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries).Take(6).ToList
        ' Each word becomes one group of ORs over the relation's columns, its contacts and its
        ' delivery sites. The groups are joined with AND, so every word must match somewhere. The
        ' id is compared exactly through @x{i}. The parameter names @w0 to @w5 are filled in the
        ' loop below.
        Dim zoekfilter = String.Join(" AND ", woorden.Select(Function(w, i) $"(r.name LIKE @w{i} OR r.city LIKE @w{i} OR r.street LIKE @w{i} OR r.zipcode LIKE @w{i} OR r.email LIKE @w{i}
       OR r.tel1 LIKE @w{i} OR r.mobile LIKE @w{i} OR r.vat LIKE @w{i} OR r.ref LIKE @w{i} OR r.ref_supp LIKE @w{i} OR CAST(r.id AS nvarchar(12)) = @x{i}
       OR EXISTS (SELECT 1 FROM TALTENIX.relation_contact AS c WHERE c.relation_id = r.id AND (c.name LIKE @w{i} OR c.email LIKE @w{i} OR c.mobile LIKE @w{i}))
       OR EXISTS (SELECT 1 FROM TALTENIX.relation_delivery AS d WHERE d.relation_id = r.id AND (d.name LIKE @w{i} OR d.street LIKE @w{i} OR d.city LIKE @w{i})))"))

        ' With an empty text, the word conditions are skipped and the rows are ordered by
        ' ts_modif, newest first. With a text, that first CASE is NULL for every row, and the
        ' ranking applies: an exact number or id scores 0, a name that starts with the text 1, a
        ' name that contains it 2, and anything else 3, then the rows sort by name. A filter of 1
        ' keeps customers, 2 keeps suppliers, 0 keeps everything, and any other value matches
        ' nothing. RECOMPILE builds a new plan for each call.
        Dim sql = "
SELECT TOP (@maximum)
    r.id                                            AS Id,
    ISNULL(r.ref, N'')                              AS Klantnummer,
    ISNULL(r.ref_supp, N'')                         AS Leveranciersnummer,
    ISNULL(r.name, N'')                             AS Naam,
    ISNULL(r.city, N'')                             AS Gemeente,
    COALESCE(NULLIF(r.tel1, N''), NULLIF(r.mobile, N''), N'') AS Telefoon,
    ISNULL(r.email, N'')                            AS Email,
    ISNULL(r.vat, N'')                              AS Btw,
    CAST(ISNULL(r.tp_customer, 0) AS bit)           AS IsKlant,
    CAST(ISNULL(r.tp_supplier, 0) AS bit)           AS IsLeverancier,
    CAST(ISNULL(r.tp_subcontract, 0) AS bit)        AS IsOnderaannemer,
    CAST(CASE WHEN ISNULL(r.archive, 0) <> 0 THEN 1 ELSE 0 END AS bit) AS Gearchiveerd
FROM TALTENIX.relation AS r
WHERE (@tekst = N'' OR " & If(zoekfilter = "", "1 = 1", zoekfilter) & ")
  AND (@filter = 0 OR (@filter = 1 AND ISNULL(r.tp_customer, 0) <> 0) OR (@filter = 2 AND ISNULL(r.tp_supplier, 0) <> 0))
  AND (@archief = 1 OR ISNULL(r.archive, 0) = 0)
ORDER BY CASE WHEN @tekst = N'' THEN r.ts_modif END DESC,
         CASE WHEN r.ref = @tekst OR r.ref_supp = @tekst OR CAST(r.id AS nvarchar(12)) = @tekst THEN 0 WHEN r.name LIKE @begin THEN 1 WHEN r.name LIKE @patroon THEN 2 ELSE 3 END, r.name
OPTION (RECOMPILE)"

        ' The whole trimmed text drives the exact-number test and the ranking patterns, while the
        ' single words drive the filter.
        Dim zoektekst = If(tekst, "").Trim
        Dim parameters As New DynamicParameters(New With {
            .maximum = maximum,
            .tekst = zoektekst,
            .patroon = "%" & zoektekst & "%",
            .begin = zoektekst & "%",
            .filter = CInt(filter),
            .archief = If(inclusiefArchief, 1, 0)
        })
        ' A word has its outer % signs removed and is then wrapped in %, so "%gent" is searched as
        ' "%gent%". The raw word is used for the exact id comparison.
        For i = 0 To woorden.Count - 1
            parameters.Add($"w{i}", "%" & woorden(i).Trim("%"c) & "%")
            parameters.Add($"x{i}", woorden(i))
        Next
        ' Buffered reads the rows into memory before the connection is disposed. The token can
        ' cancel both opening the connection and running the query.
        Using conn = Await _db.OpenAsync(annuleer)
            Dim cmd As New CommandDefinition(sql,
                parameters,
                flags:=CommandFlags.Buffered,
                cancellationToken:=annuleer
            )
            Return (Await conn.QueryAsync(Of RelatieKort)(cmd)).ToList
        End Using
    End Function

    ''' <summary>Relaties, contactpersonen en werven waarvan een telefoonnummer eindigt op de laatste (hoogstens negen) cijfers van <paramref name="nummer"/>.</summary>
    Public Async Function MetTelefoonAsync(nummer As String) As Task(Of List(Of Beller)) Implements IRelaties.MetTelefoonAsync
        ' Keeps only the digits: "+12 (0)3 456 78 90" becomes "12034567890".
        Dim item = New String(If(nummer, "").Where(AddressOf Char.IsDigit).ToArray)
        ' Fewer than eight digits returns an empty list without a query.
        If item.Length < 8 Then Return New List(Of Beller)
        ' Keeps at most the last nine digits. In the example above, "12034567890" becomes
        ' "034567890".
        Dim einde = If(item.Length > 9, item.Substring(item.Length - 9), item)
        ' For a column, removes spaces and the characters . / - + ( ) and keeps the last @n
        ' characters. A stored "03/456.78.90" becomes "034567890" and matches the example.
        Dim telefoon = Function(kolom As String) $"RIGHT(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(ISNULL({kolom}, N''), N' ', N''), N'.', N''), N'/', N''), N'-', N''), N'+', N''), N'(', N''), N')', N''), @n)"
        ' Combines matches on the relation's own phones (order 0), its contacts with their names
        ' (order 1) and its delivery sites prefixed with "werf " (order 2). Active relations come
        ' first. TOP (10) is applied before the duplicates are removed.
        Dim sql = $"
SELECT TOP (10) r.id AS Id, ISNULL(r.name, N'') AS Naam, COALESCE(NULLIF(r.ref, N''), NULLIF(r.ref_supp, N''), N'') AS Nummer, ISNULL(r.city, N'') AS Gemeente,
       ISNULL(t.Wie, N'') AS Wie, CAST(ISNULL(r.tp_customer, 0) AS bit) AS IsKlant, CAST(ISNULL(r.tp_supplier, 0) AS bit) AS IsLeverancier,
       CAST(CASE WHEN ISNULL(r.archive, 0) <> 0 THEN 1 ELSE 0 END AS bit) AS Gearchiveerd
FROM (
    SELECT id AS Rel, CAST(N'' AS nvarchar(200)) AS Wie, 0 AS Volgorde FROM TALTENIX.relation
    WHERE {telefoon("tel1")} = @einde OR {telefoon("tel2")} = @einde OR {telefoon("mobile")} = @einde OR {telefoon("fax")} = @einde
    UNION ALL
    SELECT relation_id, ISNULL(name, N''), 1 FROM TALTENIX.relation_contact
    WHERE {telefoon("mobile")} = @einde OR {telefoon("telbusiness")} = @einde OR {telefoon("telprivate")} = @einde
    UNION ALL
    SELECT relation_id, N'werf ' + ISNULL(name, N''), 2 FROM TALTENIX.relation_delivery WHERE {telefoon("tel")} = @einde
) AS t
JOIN TALTENIX.relation AS r ON r.id = t.Rel
ORDER BY CASE WHEN ISNULL(r.archive, 0) = 0 THEN 0 ELSE 1 END, t.Volgorde, r.id"

        Using conn = Await _db.OpenAsync
            ' GroupBy keeps the first row per relation in SQL order. A match on the relation's own
            ' phone therefore wins over a contact, and the result can be shorter than ten.
            Return (Await conn.QueryAsync(Of Beller)(sql,
                New With {.einde = einde, .n = einde.Length}
            )).ToList.GroupBy(Function(b) b.Id).Select(Function(g) g.First).ToList
        End Using
    End Function

    ''' <summary>Relaties met dit btw-nummer, met of zonder landcode en voorloopnul, ongeacht punten, spaties, streepjes en schuine strepen.</summary>
    Public Async Function MetBtwAsync(btw As String) As Task(Of List(Of RelatieKort)) Implements IRelaties.MetBtwAsync
        ' Returns nothing for fewer than four characters.
        Dim b = RelatieRegels.NormaalBtw(btw)
        If b.Length < 4 Then Return New List(Of RelatieKort)
        ' For "BE0123456789" this gives "0123456789" without the country, "BE123456789" without
        ' the leading zero, and "123456789" without both. Input that does not start with "BE"
        ' keeps all four variants equal. The SQL normalises the stored VAT the same way, removing
        ' . space - / and upper-casing, then compares it with the four variants.
        Dim zonderLand = If(b.StartsWith("BE"), b.Substring(2), b)
        Dim kort = If(b.StartsWith("BE0"), "BE" & b.Substring(3), b)
        Dim kaal = If(b.StartsWith("BE0"), b.Substring(3), zonderLand)

        Using conn = Await _db.OpenAsync
            Return (Await conn.QueryAsync(Of RelatieKort)("
SELECT r.id AS Id, ISNULL(r.ref, N'') AS Klantnummer, ISNULL(r.ref_supp, N'') AS Leveranciersnummer, ISNULL(r.name, N'') AS Naam,
       ISNULL(r.city, N'') AS Gemeente, COALESCE(NULLIF(r.tel1, N''), NULLIF(r.mobile, N''), N'') AS Telefoon, ISNULL(r.email, N'') AS Email,
       ISNULL(r.vat, N'') AS Btw, CAST(ISNULL(r.tp_customer, 0) AS bit) AS IsKlant, CAST(ISNULL(r.tp_supplier, 0) AS bit) AS IsLeverancier,
       CAST(ISNULL(r.tp_subcontract, 0) AS bit) AS IsOnderaannemer, CAST(CASE WHEN ISNULL(r.archive, 0) <> 0 THEN 1 ELSE 0 END AS bit) AS Gearchiveerd
FROM TALTENIX.relation AS r
CROSS APPLY (SELECT UPPER(REPLACE(REPLACE(REPLACE(REPLACE(ISNULL(r.vat, N''), N'.', N''), N' ', N''), N'-', N''), N'/', N'')) AS v) AS x
WHERE x.v IN (@n, @zonderLand, @kort, @kaal)
ORDER BY CASE WHEN ISNULL(r.archive, 0) = 0 THEN 0 ELSE 1 END, r.id",
                New With {.n = b, .zonderLand = zonderLand, .kort = kort, .kaal = kaal}
            )).ToList
        End Using
    End Function

End Class

End Namespace
