' Builds the SQL text behind the offers list on TALTENIX.estimate and supplies the list's display
' columns. Basis produces one row per offer, with the customer relation and the code-21 status
' label joined in and an outcome derived by the Uitkomst CASE. FilterSql, ZoekSql and FilterVelden
' all name Basis's column aliases (UitkomstSql, Datum, Opvolgen, Klant, Status) through the alias
' o, so renaming an alias in Basis means changing those conditions too. The injected database
' object supplies the cost-hiding setting, the schema prefix for the code table and the fallback
' user name. The class also holds SQL for creating a conversion table, a table of library sources
' per kind, and private row classes for customer, project and price-header data.
Imports PrivoNix.Offertes
Imports PrivoNix.Data.Lijsten
Imports PrivoNix.Lijsten

Namespace Offertes

  ''' <summary>
  ''' Leest offertes (tabel TALTENIX.estimate) voor het lijstvenster: de lijstkolommen, het zoeken en de selectiefilters.
  ''' </summary>
  Partial Public Class SqlOffertes
    Implements IOffertes, IWeergavebron

    ''' <summary>
    ''' Set once in the constructor and read by every builder: Basis uses its KostprijzenVerborgen
    ''' and SchemaPrefix, Wie its Gebruiker, and WeergaveCatalogus passes it on to
    ''' SqlWeergave.Zichtbaar.
    ''' </summary>
    Private ReadOnly _db As TaltenixDatabase

    ''' <summary>
    ''' Naam van de huidige gebruiker; leeg betekent de gebruiker van de database.
    ''' </summary>
    Public Property GebruikerNaam As String = ""

    ''' <summary>
    ''' Identifies who is acting as name@machine.
    ''' </summary>
    Private ReadOnly Property Wie As String
      Get
        ' An explicitly set GebruikerNaam wins, and an empty one falls back to the database user.
        ' For example, with GebruikerNaam empty, a database user "sa" and a machine "WS01", the
        ' result is "sa@WS01".
        Return $"{If(GebruikerNaam <> "", GebruikerNaam, _db.Gebruiker)}@{Environment.MachineName}"
      End Get
    End Property

    ''' <summary>
    ''' The object has no other state, so the same database object drives every query this class
    ''' builds.
    ''' </summary>
    Public Sub New(db As TaltenixDatabase)
      _db = db
    End Sub

    ''' <summary>
    ''' Gedeelde offerte-basisopbouw voor de lijst. Bron: <c>TALTENIX.estimate</c>, met optioneel
    ''' <c>TALTENIX.relation</c> en de codetabel voor de statuslabel.
    ''' De <c>Uitkomst</c> wordt afgeleid uit de tekst van code 21 met een <c>CASE</c>-uitdrukking die
    ''' woorden voor geannuleerd/verloren/gewonnen herkent.
    ''' </summary>
    Private Function Basis() As String

      ' De kostprijs alleen wanneer die niet verborgen is.
      Dim kost = If(_db.KostprijzenVerborgen, "CAST(0 AS float)", "ISNULL(e.total_costprice, 0)")

      ' Both joins are LEFT joins, so an offer with no relation or an unknown status still
      ' appears, with Klant falling back to e.name and Status to an empty string. Kost is a
      ' literal 0 when costs are hidden, so the value never reaches the client. Opvolgen stays
      ' NULL unless the follow-up flag is set, and a NULL fl_active counts as active. Only the
      ' code table takes _db.SchemaPrefix, while estimate and relation are always read from the
      ' TALTENIX schema.
      Return $"
SELECT e.id AS Id, CAST(e.[date] AS date) AS Datum, ISNULL(e.relation_id, 0) AS KlantId, ISNULL(COALESCE(r.name, e.name), N'') AS Klant,
       ISNULL(e.descr, N'') AS Omschrijving, ISNULL(e.ref_cust, N'') AS ReferentieKlant, ISNULL(e.project_id, N'') AS ProjectId,
       ISNULL(e.status, 0) AS StatusCode, ISNULL(c21.descr_l1, N'') AS Status, ISNULL(e.total_price, 0) AS Totaal, {kost} AS Kost,
       CAST(e.date_expiration AS date) AS GeldigTot, CASE WHEN ISNULL(e.fl_followup, 0) <> 0 THEN CAST(e.date_followup AS date) END AS Opvolgen,
       CAST(ISNULL(e.fl_sent, 0) AS bit) AS Verstuurd, CAST(ISNULL(e.fl_approved, 0) AS bit) AS Goedgekeurd,
       ISNULL(e.user_open, N'') AS InGebruikDoor, CAST(COALESCE(e.ts_modif, e.ts_crea) AS date) AS LaatstGewijzigd,
       CAST(ISNULL(e.fl_active, 1) AS bit) AS Actief,
       {Uitkomst} AS UitkomstSql
FROM TALTENIX.estimate AS e
LEFT JOIN TALTENIX.relation AS r ON r.id = e.relation_id
LEFT JOIN {_db.SchemaPrefix}code AS c21 ON c21.code = 21 AND c21.value = e.status"
    End Function

    ''' <summary>
    ''' De <c>WHERE</c>-voorwaarde voor een snelfilter van de lijst.
    ''' </summary>
    Private Shared Function FilterSql(f As OffertesFilter) As String
      ' Returns only a condition, without the WHERE keyword. It depends on the caller having
      ' aliased Basis's result as o.
      Dim sql As String
      Select Case f
        ' An open offer counts only if it is at most six calendar months old, measured from
        ' today's date without the time part. An open offer dated seven months ago therefore drops
        ' out of this filter even though its outcome is still Lopend.
        Case OffertesFilter.Lopend
          sql = "o.UitkomstSql = N'Lopend' AND o.Datum >= DATEADD(month, -6, CAST(GETDATE() AS date))"
        ' The window has no lower bound, so overdue follow-ups are included along with those due
        ' within the next seven days. Offers without the follow-up flag have a NULL Opvolgen and
        ' are excluded.
        Case OffertesFilter.Opvolgen
          sql = "o.UitkomstSql = N'Lopend' AND o.Opvolgen IS NOT NULL AND o.Opvolgen <= DATEADD(day, 7, CAST(GETDATE() AS date))"
        Case OffertesFilter.Gewonnen
          sql = "o.UitkomstSql = N'Gewonnen'"
        ' Cancelled offers are grouped with lost ones here, although Uitkomst keeps them as a
        ' separate value.
        Case OffertesFilter.Verloren
          sql = "o.UitkomstSql IN (N'Verloren', N'Geannuleerd')"
        ' Any other filter value gives a condition that is always true, so the caller can append
        ' the result unconditionally and get every row.
        Case Else
          sql = "1 = 1"
      End Select
      Return sql
    End Function

    ''' <summary>
    ''' Truncates to at most n characters and turns Nothing into "". For example, Kort("abcdef", 3)
    ''' gives "abc", and Kort("ab", 3) returns "ab" unchanged.
    ''' </summary>
    Private Shared Function Kort(s As String, n As Integer) As String
      s = If(s, "")
      If s.Length <= n Then Return s
      Return s.Substring(0, n)
    End Function

    ''' <summary>
    ''' True selects the closing-text table and False the opening-text table of an offer.
    ''' </summary>
    Private Shared Function TekstTabel(eind As Boolean) As String
      Return If(eind, "TALTENIX.estimate_text_end", "TALTENIX.estimate_text_start")
    End Function

    ' ============================== Weergavekolommen ==============================

    ''' <summary>
    ''' Benoemde SQL-fragmenten voor de weergavekolommen en zoekvelden: elk fragment een enkele kolom,
    ''' de uitdrukking verwijst naar de basistabel (<c>e.</c>) en de statuscode (<c>c21.</c>).
    ''' </summary>
    Private Function WeergaveCatalogus() As List(Of WeergaveSql)
      ' Each entry pairs a key and caption with a kind, a single SQL expression over e and c21, a
      ' default-visible flag, a width and an optional tooltip. The final list is whatever
      ' SqlWeergave.Zichtbaar returns for these entries and _db. The Klant entry reads e.name
      ' only, unlike Basis, which prefers the relation's name. The Uitkomst entry reuses the same
      ' constant as Basis, so the column shows exactly the values that the outcome filters compare
      ' against.
      Return SqlWeergave.Zichtbaar(New List(Of WeergaveSql) From {
        New WeergaveSql("Nummer", "Nummer", WeergaveSoort.Tekst, "e.id", True, 110, "", False, False),
        New WeergaveSql("Datum", "Datum", WeergaveSoort.Datum, "CAST(e.[date] AS date)", True, 100, "", False, False),
        New WeergaveSql("Klant", "Klant", WeergaveSoort.Tekst, "ISNULL(e.name, N'')", True, 200, "", False, False),
        New WeergaveSql("Omschrijving", "Omschrijving", WeergaveSoort.Tekst, "ISNULL(e.descr, N'')", True, 220, "", False, False),
        New WeergaveSql("Onderwerp", "Onderwerp", WeergaveSoort.Tekst, "ISNULL(e.subject, N'')", False, 220, "", False, False),
        New WeergaveSql("Klantnummer", "Klantnummer", WeergaveSoort.Tekst, "ISNULL(e.relation_ref, N'')", False, 120, "", False, False),
        New WeergaveSql("Gemeente", "Gemeente", WeergaveSoort.Tekst, "ISNULL(e.city, N'')", False, 120, "", False, False),
        New WeergaveSql("Postcode", "Postcode", WeergaveSoort.Tekst, "ISNULL(e.zipcode, N'')", False, 80, "", False, False),
        New WeergaveSql("Provincie", "Provincie", WeergaveSoort.Tekst, SqlWeergave.ProvincieSql("e.zipcode"), False, 130, "Uit de postcode: de provincie in België (Brussel apart), anders het land (Nederland, Frankrijk, Duitsland, Groothertogdom Luxemburg) of Buitenland.", False, False),
        New WeergaveSql("RefKlant", "Referentie klant", WeergaveSoort.Tekst, "ISNULL(e.ref_cust, N'')", False, 150, "", False, False),
        New WeergaveSql("Ref", "Referentie", WeergaveSoort.Tekst, "ISNULL(e.ref, N'')", False, 120, "", False, False),
        New WeergaveSql("Project", "Project", WeergaveSoort.Tekst, "ISNULL(e.project_id, N'')", False, 100, "", False, False),
        New WeergaveSql("Dossier", "Dossier", WeergaveSoort.Tekst, "ISNULL(e.dossier_id, N'')", False, 100, "", False, False),
        New WeergaveSql("Status", "Status", WeergaveSoort.Tekst, "ISNULL(c21.descr_l1, N'')", True, 130, "", False, False),
        New WeergaveSql("Uitkomst", "Uitkomst", WeergaveSoort.Tekst, Uitkomst, True, 110, "Gewonnen, verloren, geannuleerd of nog open", False, False),
        New WeergaveSql("Totaal", "Verkoop excl. btw", WeergaveSoort.Geld, "ISNULL(e.total_price, 0)", True, 130, "", False, False),
        New WeergaveSql("Kost", "Kostprijs", WeergaveSoort.Geld, "ISNULL(e.total_costprice, 0)", False, 120, "", True, False),
        New WeergaveSql("Marge", "Marge", WeergaveSoort.Geld, "ISNULL(e.total_price, 0) - ISNULL(e.total_costprice, 0)", False, 110, "", True, False),
        New WeergaveSql("GeldigTot", "Geldig tot", WeergaveSoort.Datum, "CAST(e.date_expiration AS date)", False, 100, "", False, False),
        New WeergaveSql("Opvolgen", "Opvolgen op", WeergaveSoort.Datum, "CASE WHEN ISNULL(e.fl_followup, 0) <> 0 THEN CAST(e.date_followup AS date) END", False, 100, "", False, False),
        New WeergaveSql("Goedgekeurd", "Goedgekeurd", WeergaveSoort.Ja_Neen, "CAST(ISNULL(e.fl_approved, 0) AS bit)", False, 100, "", False, False),
        New WeergaveSql("GoedgekeurdOp", "Goedgekeurd op", WeergaveSoort.Datum, "CAST(e.date_approved AS date)", False, 110, "", False, False),
        New WeergaveSql("Verstuurd", "Verstuurd", WeergaveSoort.Ja_Neen, "CAST(ISNULL(e.fl_sent, 0) AS bit)", False, 90, "", False, False),
        New WeergaveSql("VerstuurdOp", "Verstuurd op", WeergaveSoort.Datum, "CAST(e.date_sent AS date)", False, 100, "", False, False),
        New WeergaveSql("Architect", "Architect", WeergaveSoort.Tekst, "ISNULL(e.architect, N'')", False, 150, "", False, False),
        New WeergaveSql("Bouwheer", "Bouwheer", WeergaveSoort.Tekst, "ISNULL(e.building_principal, N'')", False, 150, "", False, False),
        New WeergaveSql("Contact", "Contactpersoon", WeergaveSoort.Tekst, "ISNULL(e.contact_name, N'')", False, 150, "", False, False),
        New WeergaveSql("Email", "E-mail", WeergaveSoort.Tekst, "COALESCE(NULLIF(e.contact_email, N''), e.email, N'')", False, 180, "", False, False),
        New WeergaveSql("InGebruik", "In gebruik door", WeergaveSoort.Tekst, "ISNULL(e.user_open, N'')", False, 120, "", False, False),
        New WeergaveSql("Opgemaakt", "Opgemaakt door", WeergaveSoort.Tekst, "ISNULL(e.resource_1, N'')", False, 140, "", False, False),
        New WeergaveSql("GemaaktOp", "Gemaakt op", WeergaveSoort.Tijdstip, "e.ts_crea", False, 140, "", False, False),
        New WeergaveSql("GewijzigdOp", "Gewijzigd op", WeergaveSoort.Tijdstip, "e.ts_modif", False, 140, "", False, False)
      }, _db)
    End Function

    Public Function WeergaveKolommen() As List(Of WeergaveKolom) _
                  Implements IWeergavebron.WeergaveKolommen
      ' Projects each catalogue entry to its column definition in catalogue order, so the list
      ' window sees the same set and order that WeergaveCatalogus returns.
      Return WeergaveCatalogus().Select(Function(c) c.Kolom).ToList
    End Function

    ''' <summary>
    ''' De <c>Uitkomst</c> in SQL, afgeleid uit de statustekst van code 21.
    ''' </summary>
    Private Const Uitkomst As String = "
CASE WHEN LOWER(ISNULL(c21.descr_l1, N'')) LIKE N'%cancel%' OR LOWER(ISNULL(c21.descr_l1, N'')) LIKE N'%annul%' THEN N'Geannuleerd'
     WHEN LOWER(ISNULL(c21.descr_l1, N'')) LIKE N'%verloren%' OR LOWER(ISNULL(c21.descr_l1, N'')) LIKE N'%perdu%' OR LOWER(ISNULL(c21.descr_l1, N'')) LIKE N'%lost%'
       OR LOWER(ISNULL(c21.descr_l1, N'')) LIKE N'%niet goedgekeurd%' OR LOWER(ISNULL(c21.descr_l1, N'')) LIKE N'%afgewezen%'
       OR LOWER(ISNULL(c21.descr_l1, N'')) LIKE N'%refus%' OR LOWER(ISNULL(c21.descr_l1, N'')) LIKE N'%rejected%' THEN N'Verloren'
     WHEN LOWER(ISNULL(c21.descr_l1, N'')) LIKE N'%won%' OR LOWER(ISNULL(c21.descr_l1, N'')) LIKE N'%gewonnen%' OR LOWER(ISNULL(c21.descr_l1, N'')) LIKE N'%gagn%'
       OR LOWER(ISNULL(c21.descr_l1, N'')) LIKE N'%besteld%' OR LOWER(ISNULL(c21.descr_l1, N'')) LIKE N'%order%' OR LOWER(ISNULL(c21.descr_l1, N'')) LIKE N'%goedgekeurd%'
       OR LOWER(ISNULL(c21.descr_l1, N'')) LIKE N'%akkoord%' OR LOWER(ISNULL(c21.descr_l1, N'')) LIKE N'%approuv%' OR LOWER(ISNULL(c21.descr_l1, N'')) LIKE N'%accept%' THEN N'Gewonnen'
     ELSE N'Lopend' END"

    ''' <summary>
    ''' Vrij-tekst-zoeken over de lijst.
    ''' </summary>
    Private Const ZoekSql As String =
      vbLf & "  AND (@zoek = N'' OR o.Id LIKE @like OR o.Klant LIKE @like" &
      " OR o.Omschrijving LIKE @like OR o.ReferentieKlant LIKE @like OR o.ProjectId LIKE @like" &
      " OR o.Status LIKE @like)"

    ''' <summary>
    ''' Beschikbare selectiefilters met de bijbehorende <c>WHERE</c>-voorwaarde,
    ''' waarin <c>{p}</c> voor de parameternaam staat.
    ''' </summary>
    Private Shared ReadOnly FilterVelden As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
      {"Uitkomst", "o.UitkomstSql IN {p}"},
      {"Status", "o.Status IN {p}"},
      {"Klant", "o.Klant IN {p}"},
      {"Project", "o.ProjectId IN {p}"}
    }

    ''' <summary>
    ''' Maakt de tabel <c>TALTENIX.erp_omzetting</c> aan als die nog niet bestaat.
    ''' </summary>
    Private Const MaakOmzettingTabel As String =
      vbLf & "IF OBJECT_ID(N'TALTENIX.erp_omzetting', N'U') IS NULL" &
      vbLf & "CREATE TABLE TALTENIX.erp_omzetting (" &
      vbLf & "    id int IDENTITY(1, 1) NOT NULL CONSTRAINT PK_erp_omzetting PRIMARY KEY," &
      vbLf & "    naam nvarchar(150) NOT NULL CONSTRAINT UQ_erp_omzetting_naam UNIQUE," &
      vbLf & "    zoek nvarchar(200) NOT NULL, vervang nvarchar(200) NOT NULL," &
      vbLf & "    paren nvarchar(max) NOT NULL, aantal_paren int NOT NULL," &
      vbLf & "    ts_crea datetime NULL, user_crea nvarchar(30) NULL, ts_modif datetime NULL, user_modif nvarchar(30) NULL);"

    ''' <summary>
    ''' Bibliotheektabellen per soort (1 materiaal tot 5 element), met de kolommen voor leverancier,
    ''' verkoper en catalogus (leeg = niet gebruikt) en de uitdrukking voor de kostprijs.
    ''' </summary>
    Private Shared ReadOnly Bibliotheektabellen As (soort As Integer, tabel As String, kol_suppl As String, kol_brand As String, kol_base As String, kol_price As String)() = {
      (1, "material",   "x.supplier_id",   "x.vendor_id",   "x.catalog_id", "ISNULL(x.costprice, 0)"),
      (2, "labor", "", "", "", "ISNULL(x.labor_c_price, 0)"),
      (3, "equipment",  "x.supplier_id", "", "", "ISNULL(x.costprice, 0)"),
      (4, "subcontract", "x.supplier_id", "", "", "ISNULL(x.costprice, 0)"),
      (5, "element", "", "", "", "ISNULL(x.costprice_material, 0) + ISNULL(x.costprice_equipment, 0) + ISNULL(x.costprice_subcontract, 0) + ISNULL(x.norm, 0) * ISNULL(x.labor_c_price, 0)")}

    ''' <summary>
    ''' Klantgegevens zoals ze uit de relatie worden gelezen.
    ''' </summary>
    Private Class KlantRij
      ''' <summary>
      ''' The string properties start as "" rather than Nothing, so a customer row that is never
      ''' filled still yields empty text.
      ''' </summary>
      Public Property Ref As String = ""
      Public Property Naam As String = ""
      Public Property Titel As String = ""
      Public Property Straat As String = ""
      Public Property Postcode As String = ""
      Public Property Gemeente As String = ""
      ''' <summary>
      ''' Land, Munt and the VAT and language codes are integers that default to 0 when they are not
      ''' set.
      ''' </summary>
      Public Property Land As Integer
      Public Property Munt As Integer
      Public Property Btw As String = ""
      Public Property Tel As String = ""
      Public Property Gsm As String = ""
      Public Property Email As String = ""
      Public Property Fax As String = ""
      Public Property BtwType As Integer
      Public Property BtwCode As Integer
      Public Property Taal As Integer
    End Class

    ''' <summary>
    ''' Gegevens van een offerte die voor een project worden overgenomen.
    ''' </summary>
    Private Class OfferteVoorProject
      ''' <summary>
      ''' ProjectId and the other text fields default to "", so a partly filled record still gives
      ''' empty text instead of Nothing.
      ''' </summary>
      Public Property ProjectId As String = ""
      Public Property Omschrijving As String = ""
      Public Property Naam As String = ""
      ''' <summary>
      ''' Bedrijf, RelatieId and Werfadres are integer keys that remain 0 until they are assigned.
      ''' </summary>
      Public Property Bedrijf As Integer
      Public Property RelatieId As Integer
      Public Property Contact As String = ""
      Public Property Werfadres As Integer
      Public Property Bezet As String = ""
    End Class

    ''' <summary>
    ''' Prijsinstellingen van een offerte-kop.
    ''' </summary>
    Private Class PrijsKop
      ''' <summary>
      ''' Taal, Standaard, KlantPrijstype, Kortinggroep and ArbeidId are integer codes that default
      ''' to 0.
      ''' </summary>
      Public Property Taal As Integer
      ''' <summary>
      ''' Verkoopprijs, PrijstypeKlant and PrijsVergrendelen default to False when not set.
      ''' </summary>
      Public Property Verkoopprijs As Boolean
      Public Property Standaard As Integer
      Public Property PrijstypeKlant As Boolean
      Public Property PrijsVergrendelen As Boolean
      Public Property KlantPrijstype As Integer
      Public Property Kortinggroep As Integer
      ''' <summary>
      ''' Uurkost is the only floating-point value in the price header, and it defaults to 0.
      ''' </summary>
      Public Property Uurkost As Double
      Public Property ArbeidId As Integer
    End Class

  End Class

End Namespace
