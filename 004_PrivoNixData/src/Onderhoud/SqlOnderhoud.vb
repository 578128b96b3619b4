' Defines a grid of maintenance contracts and helpers for reading them from the TALTENIX schema. A
' catalogue pairs each grid column with a SQL expression over the contract row aliased m, and
' WeergaveKolommen hands only the column definitions to the grid. Shared helpers turn placeholder
' dates into nulls and back, compute an indexed invoice amount together with a readable
' explanation, pick a word by customer language and cut strings to a length. Fixed SELECT texts
' load one contract header by @id and its component lines, and Samen merges component lines that
' share element, child and type.
Option Explicit On
Option Strict On

Imports PrivoNix.Data.Lijsten
Imports PrivoNix.Lijsten
Imports PrivoNix.Onderhoud

Namespace Onderhoud

Partial Public Class SqlOnderhoud
    Implements IWeergavebron, IOnderhoud

    ''' <summary>
    ''' Database handle given to the constructor; Wie reads the current user from it.
    ''' </summary>
    Private ReadOnly _db As TaltenixDatabase
    ''' <summary>
    ''' Starts as an empty string, so GebruikerNaam returns "" until something assigns it.
    ''' </summary>
    Private _GebruikerNaam As String = ""

    ''' <summary>
    ''' Yields date_canceled only when it lies after 1900-01-01 and the contract either has a cancel
    ''' reason or is inactive, otherwise NULL. Both the Toestand and the Opgezegd column embed it,
    ''' so the displayed cancel date and the 'Opgezegd' state always agree.
    ''' </summary>
    Private Const OpgezegdSql As String =
        "CASE WHEN m.date_canceled > '19000101' AND (ISNULL(m.cancel_reason, N'') <> N'' OR ISNULL(m.fl_active, 0) = 0) THEN m.date_canceled END"

    ''' <summary>
    ''' Placeholder written when no date is given; EchteDatum treats any year up to 1900 as no date,
    ''' so this value reads back as Nothing.
    ''' </summary>
    Private Shared ReadOnly GeenDatum As DateTime = New DateTime(1899, 12, 30)

    '-------------------- Opbouw van de grid-kaart (kaartkolommen) --------------------
    Private Function WeergaveCatalogus() As List(Of WeergaveSql)
        ' List order is the grid's column order. Toestand tests its cases in order: an inactive
        ' contract is 'Passief' even when cancelled or blocked, and a blocked one is 'Geblokkeerd'
        ' even when invoices are due. 'Te factureren' means an untransferred invoice is dated
        ' today or earlier. 'Geen planning' means invoices per year is above zero but no
        ' untransferred invoice exists. VolgendeFactuur can therefore show a past date, whereas
        ' VolgendeBeurt only considers services from today on that have no work document yet.
        Return New List(Of WeergaveSql) From {
            New WeergaveSql("Nummer", "Nummer", WeergaveSoort.Text, "m.id", True, 110, "", False, False),
            New WeergaveSql("Klant", "Klant", WeergaveSoort.Text, "ISNULL(m.rel_name, N'')", True, 200, "", False, False),
            New WeergaveSql("Gemeente", "Gemeente", WeergaveSoort.Text, "ISNULL(m.rel_city, N'')", True, 130, "", False, False),
            New WeergaveSql("Klantnummer", "Klantnummer", WeergaveSoort.Text, "ISNULL(m.rel_ref, N'')", False, 120, "", False, False),
            New WeergaveSql("Type", "Type", WeergaveSoort.Text, "ISNULL(t.descr_l1, N'')", True, 130, "", False, False),
            New WeergaveSql("Omschrijving", "Omschrijving", WeergaveSoort.Text, "ISNULL(m.invoice_descr, N'')", True, 220, "", False, False),
            New WeergaveSql("Bedrag", "Bedrag", WeergaveSoort.Currency, "ISNULL(m.invoice_amount, 0)", True, 110, "", False, False),
            New WeergaveSql("FacturenPerJaar", "Facturen per jaar", WeergaveSoort.Number, "ISNULL(m.invoices, 0)", False, 110, "", False, False),
            New WeergaveSql("BeurtenPerJaar", "Beurten per jaar", WeergaveSoort.Number, "ISNULL(m.times_a_year, 0)", False, 110, "", False, False),
            New WeergaveSql("VolgendeFactuur", "Volgende factuur", WeergaveSoort.Date, "(SELECT MIN(i.[date]) FROM TALTENIX.maintenance_invoices AS i WHERE i.contract_id = m.id AND ISNULL(i.fl_transfered, 0) = 0)", True, 120, "", False, False),
            New WeergaveSql("VolgendeBeurt", "Volgende beurt", WeergaveSoort.Date, "(SELECT MIN(s.[date]) FROM TALTENIX.maintenance_services AS s WHERE s.contract_id = m.id AND ISNULL(s.workdoc_id, N'') = N'' AND s.[date] >= CAST(GETDATE() AS date))", False, 120, "", False, False),
            New WeergaveSql("Actief", "Actief", WeergaveSoort.Boolean, "CAST(ISNULL(m.fl_active, 0) AS bit)", True, 80, "", False, False),
            New WeergaveSql("Toestand", "Toestand", WeergaveSoort.Text, $"CASE WHEN ISNULL(m.fl_active, 0) = 0 THEN N'Passief' WHEN {OpgezegdSql} IS NOT NULL THEN N'Opgezegd' " &
                "WHEN ISNULL(m.fl_blocked, 0) <> 0 THEN N'Geblokkeerd' " &
                "WHEN EXISTS (SELECT 1 FROM TALTENIX.maintenance_invoices AS i WHERE i.contract_id = m.id AND ISNULL(i.fl_transfered, 0) = 0 AND i.[date] <= CAST(GETDATE() AS date)) THEN N'Te factureren' " &
                "WHEN ISNULL(m.invoices, 0) > 0 AND NOT EXISTS (SELECT 1 FROM TALTENIX.maintenance_invoices AS i WHERE i.contract_id = m.id AND ISNULL(i.fl_transfered, 0) = 0) THEN N'Geen planning' " &
                "ELSE N'Lopend' END", False, 120, "", False, False),
            New WeergaveSql("Componenten", "Componenten", WeergaveSoort.Text, "ISNULL(STUFF((SELECT DISTINCT N', ' + x.c FROM (SELECT LTRIM(RTRIM(mc.call_id_element)) AS c FROM TALTENIX.maintenance_content AS mc WHERE mc.contract_id = m.id UNION SELECT LTRIM(RTRIM(mc.call_id_child)) FROM TALTENIX.maintenance_content AS mc WHERE mc.contract_id = m.id) AS x WHERE ISNULL(x.c, N'') <> N'' FOR XML PATH(''), TYPE).value('.', 'nvarchar(max)'), 1, 2, N''), N'')", False, 220, "", False, False),
            New WeergaveSql("Geblokkeerd", "Geblokkeerd", WeergaveSoort.Boolean, "CAST(ISNULL(m.fl_blocked, 0) AS bit)", False, 100, "", False, False),
            New WeergaveSql("Indexeren", "Indexeren", WeergaveSoort.Boolean, "CAST(ISNULL(m.fl_index, 0) AS bit)", False, 90, "", False, False),
            New WeergaveSql("Opgezegd", "Opgezegd op", WeergaveSoort.Date, OpgezegdSql, False, 110, "", False, False),
            New WeergaveSql("Reden", "Reden opzeg", WeergaveSoort.Text, "ISNULL(m.cancel_reason, N'')", False, 160, "", False, False),
            New WeergaveSql("Datum", "Datum contract", WeergaveSoort.Date, "CAST(m.[date] AS date)", False, 110, "", False, False),
            New WeergaveSql("Start", "Start", WeergaveSoort.Date, "CAST(m.date_start AS date)", False, 100, "", False, False),
            New WeergaveSql("Project", "Project", WeergaveSoort.Text, "ISNULL(m.prj_id, N'')", False, 100, "", False, False),
            New WeergaveSql("Werfgemeente", "Gemeente werf", WeergaveSoort.Text, "ISNULL(m.prj_city, N'')", False, 130, "", False, False),
            New WeergaveSql("Route", "Route", WeergaveSoort.Text, "ISNULL(rc.descr_l1, N'')", False, 110, "", False, False),
            New WeergaveSql("Contact", "Contactpersoon", WeergaveSoort.Text, "COALESCE(NULLIF(m.contact_name, N''), m.rel_contactname, N'')", False, 150, "", False, False),
            New WeergaveSql("Telefoon", "Telefoon", WeergaveSoort.Text, "ISNULL(m.rel_tel, N'')", False, 120, "", False, False),
            New WeergaveSql("Email", "E-mail", WeergaveSoort.Text, "COALESCE(NULLIF(m.contact_email, N''), m.rel_contactemail, N'')", False, 180, "", False, False),
            New WeergaveSql("Dossier", "Dossier", WeergaveSoort.Text, "ISNULL(m.dossier_id, N'')", False, 100, "", False, False),
            New WeergaveSql("GemaaktOp", "Gemaakt op", WeergaveSoort.Timestamp, "m.ts_crea", False, 140, "", False, False),
            New WeergaveSql("GewijzigdOp", "Gewijzigd op", WeergaveSoort.Timestamp, "m.ts_modif", False, 140, "", False, False)
        }
    End Function

    Public Function WeergaveKolommen() As List(Of WeergaveKolom) Implements IWeergavebron.WeergaveKolommen
        ' Builds a fresh catalogue on each call and keeps only the column part, so the SQL
        ' expressions are not exposed through the interface.
        Return WeergaveCatalogus().Select(Function(k) k.Kolom).ToList()
    End Function

    Public Sub New(db As TaltenixDatabase)
        ' Stores the database handle for later calls to Wie.
        _db = db
    End Sub

    ''' <summary>
    ''' Plain stored value. Wie does not use it; Wie reads the user name from the database object.
    ''' </summary>
    Public Property GebruikerNaam As String
        Get
            Return _GebruikerNaam
        End Get
        Set(ByVal value As String)
            _GebruikerNaam = value
        End Set
    End Property

    Private ReadOnly Property Wie As String
        Get
            ' A null user name becomes "" so the length check below cannot fail.
            Dim g As String = If(_db.Gebruiker, "")
            ' Limits the name to 15 characters, e.g. a 20-character name keeps its first 15.
            If g.Length > 15 Then Return g.Substring(0, 15)
            Return g
        End Get
    End Property

    '-------------------- Hulpmethoden --------------------

    Private Shared Function EchteDatum(d As DateTime?) As DateTime?
        ' Null, the 1899-12-30 placeholder and 1900-01-01 all return Nothing; a date in 1901 is
        ' returned unchanged.
        If Not d.HasValue OrElse d.Value.Year <= 1900 Then Return Nothing
        Return d
    End Function

    Private Shared Function DbDatum(d As DateTime?) As DateTime
        ' Nothing becomes the 1899-12-30 placeholder, the inverse of EchteDatum.
        If Not d.HasValue Then Return GeenDatum
        ' Drops the time of day.
        Return d.Value.Date
    End Function

    ''' <summary>
    ''' Returns the amount together with a note. A null amount always comes with a note saying which
    ''' input is missing. The checks run in order, so the first missing piece is the one reported.
    ''' </summary>
    Private Shared Function Bedrag(po As Double, indexeren As Boolean, contractDatum As DateTime?, factuurDatum As DateTime,
                                   coef As (a As Double, b As Double), s As Dictionary(Of Date, Double)) As (Waarde As Double?, Toelichting As String)
        ' Without indexation the base amount is returned unchanged with an empty note.
        If Not indexeren Then Return (CType(po, Double?), "")
        ' Both coefficients zero is treated as not configured.
        If coef.a = 0 AndAlso coef.b = 0 Then Return (CType(Nothing, Double?), "geen coëfficiënten a en b (Onderhoud › Coëfficiënten)")
        If Not contractDatum.HasValue Then Return (CType(Nothing, Double?), "geen contractdatum (basismaand)")
        ' Item1 is the base month and Item2 the current month. Both serve as keys into s, so s
        ' must hold an entry for each exact month value returned here.
        Dim mnd = OnderhoudIndexatie.Maanden(contractDatum.Value, factuurDatum)
        Dim sBasis As Double
        If Not s.TryGetValue(mnd.Item1, sBasis) Then Return (CType(Nothing, Double?), $"geen loonindex s voor {mnd.Item1:MM/yyyy} (basis)")
        Dim sAct As Double
        If Not s.TryGetValue(mnd.Item2, sAct) Then Return (CType(Nothing, Double?), $"geen loonindex s voor {mnd.Item2:MM/yyyy}")
        ' With po 100, a 0.8, b 0.2, sBasis 100 and sAct 110, the note reads 100.00 × (0.8 ×
        ' 110/100 + 0.2), with number formatting following the current culture.
        Dim b = OnderhoudIndexatie.Bereken(po, coef.a, coef.b, sBasis, sAct)
        Return (CType(b, Double?), $"geïndexeerd: {po:0.00} × ({coef.a:0.###} × {sAct:0.###}/{sBasis:0.###} + {coef.b:0.###})")
    End Function

    Private Shared Function Woord(taal As Integer, nl As String, fr As String, en As String, de As String) As String
        ' Language 2, 3 and 4 select French, English and German; 1, 0 and any other value give
        ' Dutch. This matches KopSelect, which maps a null or zero rel_language to 1.
        Select Case taal
            Case 2 : Return fr
            Case 3 : Return en
            Case 4 : Return de
            Case Else : Return nl
        End Select
    End Function

    Private Shared Function Kort(s As String, n As Integer) As String
        ' Null becomes "", so the result is never Nothing.
        s = If(s, "")
        ' n must not be negative: a negative n with a longer string reaches Substring with a
        ' negative length and throws.
        If s.Length <= n Then Return s
        Return s.Substring(0, n)
    End Function

    '-------------------- Kaart --------------------

    Partial Private Class KopRij
        ''' <summary>
        ''' Property names equal column aliases in KopSelect. The class holds only a subset of the
        ''' columns that query returns; contact_email, dates, amounts and flags have no property
        ''' here.
        ''' </summary>
        Public Property id As String
        Public Property id_cloud As String
        Public Property contract_type As Integer
        Public Property contract_kind As Integer
        Public Property status As Integer
        Public Property prj_id As String
        Public Property dossier_id As String
        Public Property rel_id As Integer
        Public Property rel_ref As String
        Public Property rel_name As String
        Public Property rel_street As String
        Public Property rel_zipcode As String
        Public Property rel_city As String
        Public Property rel_country As Integer
        Public Property rel_tel As String
        Public Property rel_language As Integer
        Public Property vat As String
        Public Property vat_code As Integer
        Public Property vat_type As Integer
        Public Property prj_address As Integer
        Public Property prj_address_seq_nr As Integer
        Public Property contact_name As String
    End Class

    Private Const KopSelect As String =
        "
SELECT id, ISNULL(id_cloud, N'') AS id_cloud, ISNULL(contract_type, 0) AS contract_type, ISNULL(contract_kind, 0) AS contract_kind, ISNULL(status, 0) AS status,
       ISNULL(prj_id, N'') AS prj_id, ISNULL(dossier_id, N'') AS dossier_id, ISNULL(rel_id, 0) AS rel_id, ISNULL(rel_ref, N'') AS rel_ref,
       ISNULL(rel_name, N'') AS rel_name, ISNULL(rel_street, N'') AS rel_street, ISNULL(rel_zipcode, N'') AS rel_zipcode, ISNULL(rel_city, N'') AS rel_city,
       ISNULL(rel_country, 0) AS rel_country, ISNULL(rel_tel, N'') AS rel_tel, ISNULL(NULLIF(rel_language, 0), 1) AS rel_language,
       ISNULL(vat, N'') AS vat, ISNULL(vat_code, 5) AS vat_code, ISNULL(vat_type, 2) AS vat_type,
       ISNULL(prj_address, 0) AS prj_address, ISNULL(prj_address_seq_nr, 0) AS prj_address_seq_nr,
       ISNULL(contact_name, N'') AS contact_name, ISNULL(contact_email, N'') AS contact_email, ISNULL(contact_mobile, N'') AS contact_mobile,
       [date], date_start, ISNULL(duration, 0) AS duration, ISNULL(times_a_year, 0) AS times_a_year, ISNULL(route, 0) AS route, ISNULL(distance, 0) AS distance,
       date_invoice, ISNULL(invoices, 0) AS invoices, ISNULL(invoice_amount, 0) AS invoice_amount, ISNULL(invoice_descr, N'') AS invoice_descr,
       ISNULL(unit, N'') AS unit, ISNULL(account, N'') AS account,
       CAST(ISNULL(fl_contractid, 0) AS bit) AS fl_contractid, CAST(ISNULL(fl_contractdate, 0) AS bit) AS fl_contractdate, CAST(ISNULL(fl_period, 0) AS bit) AS fl_period,
       CAST(ISNULL(fl_index, 0) AS bit) AS fl_index, CAST(ISNULL(fl_active, 0) AS bit) AS fl_active, CAST(ISNULL(fl_blocked, 0) AS bit) AS fl_blocked,
       CAST(ISNULL(fl_statistic, 0) AS bit) AS fl_statistic, date_canceled, ISNULL(cancel_reason, N'') AS cancel_reason,
       ISNULL(resource_1, N'') AS resource_1, ISNULL(resource_2, N'') AS resource_2, ISNULL(memo, 0) AS memo, ISNULL(workdescr, 0) AS workdescr,
       ISNULL(user_crea, N'') AS user_crea, ts_modif
FROM TALTENIX.maintenance WHERE id = @id"

    '-------------------- Componenten --------------------

    Private Const ComponentSelect As String =
        "
SELECT seqnr AS Volgnr, element_id AS ElementId, LTRIM(RTRIM(ISNULL(call_id_element, N''))) AS ElementCode, ISNULL(descr_element, N'') AS ElementOmschrijving,
       child_id AS ChildId, type AS Type, LTRIM(RTRIM(ISNULL(call_id_child, N''))) AS Code, ISNULL(descr_child, N'') AS Omschrijving,
       ISNULL(ordernr, 0) AS Volgorde, ISNULL(quantity, 0) AS Aantal, ISNULL(costprice, 0) AS Kostprijs, ISNULL(salesprice, 0) AS Verkoopprijs,
       ISNULL(vat_code, 5) AS BtwCode, ISNULL(vat_type, 2) AS BtwType, date_purchase AS Aankoopdatum, date_check AS Nazicht, replace_date AS VervangenOp,
       ISNULL(replace_frequency, 0) AS Frequentie, ISNULL(replace_buffer, 0) AS Buffer, ISNULL(guarantee, 0) AS Garantie,
       ISNULL(serial_number, N'') AS Serienummer, ISNULL(identification, N'') AS Erkenningsnummer, ISNULL(remark, N'') AS Opmerking,
       CAST(ISNULL(workdoc, 0) AS bit) AS Werkbon, CAST(ISNULL(fl_component, 0) AS bit) AS Wisselstuk
FROM TALTENIX.maintenance_content"

    Private Shared Function Samen(lijnen As IEnumerable(Of NaarContractLijn)) As List(Of NaarContractLijn)
        ' Lines with the same element, child and type form one group. Groups come out in order of
        ' first appearance, and an empty input gives an empty list.
        Return lijnen.GroupBy(Function(l) (l.ElementId, l.ChildId, l.Type)).
            Select(Function(g)
                       ' The first line of a group supplies every field except Aantal.
                       Dim x = g.First()
                       ' Aantal becomes the group total, e.g. two matching lines with 2 and 3 give
                       ' one line with 5.
                       x.Aantal = g.Sum(Function(m) m.Aantal)
                       Return x
                   End Function).ToList()
    End Function

End Class

End Namespace
