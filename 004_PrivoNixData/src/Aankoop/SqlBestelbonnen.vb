' Builds the SQL text for purchase orders and price requests: a header query over
' TALTENIX.[order], a per-order line aggregate, a derived delivery state, and search, filter and
' view-column fragments. Kop and Basis both start from KopKolommen with the same joins. Basis also
' groups order_line once and exposes Waarde, OpenWaarde, Lijnen and LijnenOpen. ToestandSql,
' KeuzeSql, ZoekSql and the Toestand filter read these through alias b, so they only work on an
' outer query aliased b over Basis. KeuzeOpKopSql gives the header-only counterpart, and
' NodigLijnen decides when the aggregate is needed.
Option Strict On

Imports PrivoNix
Imports PrivoNix.Aankoop

Namespace Aankoop
	''' <summary>Sql-implementatie van bestelbonnen en prijsaanvragen.</summary>
	Partial Public Class SqlBestelbonnen
		Implements PrivoNix.Aankoop.IBestelbonnen, PrivoNix.Aankoop.IPrijsaanvragen, Erp.Lijsten.IWeergavebron

		''' <summary>
		''' Supplies the fallback user name and the schema prefix for the code table joins.
		''' </summary>
		Private ReadOnly _db As TaltenixDatabase
		''' <summary>
		''' When non-empty, this overrides the database user in Wie.
		''' </summary>
		Public Property GebruikerNaam As String = ""

		Public Sub New(db As TaltenixDatabase)
			_db = db
		End Sub

		Private ReadOnly Property Wie As String
			Get
				' An empty string means "not set", so the database user is used instead.
				Return If(GebruikerNaam = "", _db.Gebruiker, GebruikerNaam)
			End Get
		End Property

		''' <summary>Gebruikersnaam (max 15 tekens).</summary>
		Private ReadOnly Property Login As String
			Get
				' Appending "" turns Nothing into "" before Trim. The database user wins and Wie
				' is only the fallback. A 20-character name is cut to its first 15 characters.
				Dim n As String = (_db.Gebruiker & "").Trim()
				If n = "" Then n = Wie & ""
				Return If(n.Length <= 15, n, n.Substring(0, 15))
			End Get
		End Property

#Region "Sql"

		' Alleen kopkolommen; leesbaar gehouden omdat ze meerdere keren nodig zijn.
		Private Const KopKolommen As String =
			vbLf & "SELECT o.id AS Nummer, CAST(o.[date] AS date) AS Datum, ISNULL(o.relation_id, 0) AS LeverancierId, ISNULL(COALESCE(r.name, o.name), N'') AS Leverancier," &
			vbLf & "       ISNULL(o.project_id, N'') AS ProjectId, ISNULL(o.ref, N'') AS Referentie, ISNULL(c22.descr_l1, N'') AS Status," &
			vbLf & "       CASE WHEN o.delivery_date > '19000101' THEN CAST(o.delivery_date AS date) END AS Leverdatum," &
			vbLf & "       CAST(ISNULL(o.fl_transfered, 0) AS bit) AS Doorgeboekt, CAST(ISNULL(o.fl_active, 1) AS bit) AS Actief"

		Private Function Kop() As String
			' Header-only query with no line aggregate. The LEFT JOINs keep orders that have no
			' supplier record or an unknown status. The supplier name falls back to o.name, and
			' the status text comes from code table 22.
			Return KopKolommen & vbLf & "FROM TALTENIX.[order] AS o" & vbLf & "LEFT JOIN TALTENIX.relation AS r ON r.id = o.relation_id" & vbLf & "LEFT JOIN " & _db.SchemaPrefix & "code AS c22 ON c22.code = 22 AND c22.value = o.status"
		End Function

		''' <summary>
		''' Lines that are not yet transferred count their full quantity, while transferred lines
		''' count only the backorder. Example: quantity 10, backorder 4, cost price 2.5 gives 25
		''' when untransferred and 10 when transferred.
		''' </summary>
		Private Const OpenBedrag As String = "CASE WHEN ISNULL(ol.transfer_id, N'') = N'' THEN ISNULL(ol.quantity, 0) ELSE ISNULL(ol.backorder, 0) END * ISNULL(ol.costprice, 0)"
		''' <summary>
		''' AND binds tighter than OR. A line is open when its quantity is nonzero and either it has
		''' no transfer_id with transfer_type 0, or it still has a backorder.
		''' </summary>
		Private Const OpenLijn As String = "ISNULL(ol.quantity, 0) <> 0 AND (ISNULL(ol.transfer_id, N'') = N'' AND ISNULL(ol.transfer_type, 0) = 0 OR ISNULL(ol.backorder, 0) <> 0)"

		' Lijnaggregaat samengevat: totaal, nog open, aantal lijnen en aantal nog open lijnen per bon.
		Private Const LijnSommen As String =
			"SUM(ISNULL(ol.quantity, 0) * ISNULL(ol.costprice, 0)) AS Waarde, SUM(" & OpenBedrag & ") AS OpenWaarde, COUNT(*) AS Lijnen, " &
			"SUM(CASE WHEN " & OpenLijn & " THEN 1 ELSE 0 END) AS LijnenOpen"
		''' <summary>
		''' The ISNULLs cover orders with no lines, which get no row from the grouped subquery.
		''' Their LijnenOpen becomes 0, so ToestandSql reports them as Geleverd.
		''' </summary>
		Private Const LijnKolommen As String =
			"ISNULL(t.Waarde, 0) AS Waarde, ISNULL(t.OpenWaarde, 0) AS OpenWaarde, ISNULL(t.Lijnen, 0) AS Lijnen, ISNULL(t.LijnenOpen, 0) AS LijnenOpen"

		''' <summary>
		''' The WHENs are tested in order and the first match wins. Example: 5 lines, 2 open,
		''' OpenWaarde 100 and a past Leverdatum gives the late text; the same order with a future
		''' date gives Deels geleverd. A null Leverdatum never counts as late.
		''' </summary>
		Private Const ToestandSql As String =
			"CASE WHEN b.LijnenOpen = 0 THEN N'Geleverd' WHEN b.OpenWaarde <> 0 AND b.Leverdatum < CAST(GETDATE() AS date) THEN N'Te laat, nog niet geleverd' WHEN b.LijnenOpen < b.Lijnen THEN N'Deels geleverd' ELSE N'Open' END"

		Private Const ZoekSql As String =
			vbLf & "  AND (@zoek = N'' OR b.Nummer LIKE @like OR b.Leverancier LIKE @like OR b.ProjectId LIKE @like OR b.Referentie LIKE @like OR b.Status LIKE @like" &
			vbLf & "       OR EXISTS (SELECT 1 FROM TALTENIX.order_line AS z WHERE z.invoice_id = b.Nummer AND (z.call_id LIKE @like OR z.descr LIKE @like)))"

		''' <summary>
		''' Uses alias o, so it works directly on the header table. Only article lines (art_id
		''' nonzero) count. The 0.0001 margin keeps rounding leftovers from marking an order as
		''' still open.
		''' </summary>
		Private Const BonOpen As String =
			"EXISTS (SELECT 1 FROM TALTENIX.order_line AS l WHERE l.invoice_id = o.id AND ISNULL(l.art_id, 0) <> 0 AND ISNULL(l.quantity, 0) - ISNULL(l.quantity_delivered, 0) > 0.0001)"

		''' <summary>
		''' Lookups ignore case. {p} stands for the IN list the caller fills in. Toestand needs the
		''' line columns from Basis on b.
		''' </summary>
		Private Shared ReadOnly FilterVelden As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
			{"Toestand", ToestandSql & " IN {p}"},
			{"Status", "b.Status IN {p}"},
			{"Leverancier", "b.Leverancier IN {p}"},
			{"Project", "b.ProjectId IN {p}"}
		}

		' Basis: kop met gesommeerde lijnen (1 keer de lijntabel groeperen) en leverancier.
		Private Function Basis() As String
			' Groups the whole order_line table once and joins on invoice_id, instead of summing
			' per order.
			Return KopKolommen & ", " & LijnKolommen & vbLf & "FROM TALTENIX.[order] AS o" & vbLf & "LEFT JOIN TALTENIX.relation AS r ON r.id = o.relation_id" &
				vbLf & "LEFT JOIN " & _db.SchemaPrefix & "code AS c22 ON c22.code = 22 AND c22.value = o.status" &
				vbLf & "-- Eén keer alle lijnen groeperen (snel) in plaats van per bestelbon apart op te tellen (bijna 1 s op ZQR)." &
				vbLf & "LEFT JOIN (SELECT ol.invoice_id, " & LijnSommen & " FROM TALTENIX.order_line AS ol GROUP BY ol.invoice_id) AS t ON t.invoice_id = o.id"
		End Function

		Private Shared Function KeuzeOpKopSql(filter As BestelbonFilter) As String
			' Header-only variant of KeuzeSql: it tests open lines with EXISTS and OpenLijn rather
			' than reading LijnenOpen, while still using the b aliases of the header columns.
			Dim openLine As String = "EXISTS (SELECT 1 FROM TALTENIX.order_line AS ol WHERE ol.invoice_id = b.Nummer AND " & OpenLijn & ")"
			Select Case filter
				' Overdue means the delivery date is before today and the order is at most 3 years
				' old. A null Leverdatum fails the comparison and is left out.
				Case BestelbonFilter.TeLaat : Return openLine & " AND b.Leverdatum < CAST(GETDATE() AS date) AND b.Datum >= DATEADD(year, -3, CAST(GETDATE() AS date))"
				Case BestelbonFilter.OpenBonnen : Return openLine
				' Any other filter value adds no restriction.
				Case Else : Return "1 = 1"
			End Select
		End Function

		''' <summary>Lijntabel alleen nodig als een filter er iets van gebruikt (Toestand/bedrag).</summary>
		Private Shared Function NodigLijnen(extra As Erp.Lijsten.Lijstfilter) As Boolean
			' A Nothing filter yields False. Otherwise the result is True only when Toestand is
			' included or excluded, or an amount bound is set.
			Return extra IsNot Nothing AndAlso (extra.Enkel.ContainsKey("Toestand") OrElse extra.Zonder.ContainsKey("Toestand") OrElse
				extra.BedragVan.HasValue OrElse extra.BedragTot.HasValue)
		End Function

		' Vooraf gekozen filterset: open bestelbonnen, laattijdige (max 3 jaar oud) of alle.
		Private Shared Function KeuzeSql(filter As BestelbonFilter) As String
			Select Case filter
				' Same choices as KeuzeOpKopSql, but it relies on LijnenOpen, so it needs the
				' columns from Basis.
				Case BestelbonFilter.TeLaat : Return "b.LijnenOpen > 0 AND b.Leverdatum < CAST(GETDATE() AS date) AND b.Datum >= DATEADD(year, -3, CAST(GETDATE() AS date))"
				Case BestelbonFilter.OpenBonnen : Return "b.LijnenOpen > 0"
				Case Else : Return "1 = 1"
			End Select
		End Function

		' Adrestekst normaliseren: regeleinden naar CrLf, trailing spaties weg, lege regels op het einde weg.
		Private Shared Function Adres(tekst As String) As String
			' Nothing gives an empty list and so "". CrLf is replaced before a lone Cr, so a CrLf
			' does not become two breaks. Example: "a " CrLf "b" CrLf CrLf gives "a" CrLf "b".
			Dim regels As List(Of String) = If(tekst Is Nothing,
				New List(Of String)(),
				tekst.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf).Split(vbLf, StringSplitOptions.None).Select(Function(x) x.TrimEnd()).ToList())
			' Only trailing empty lines are dropped; leading and inner empty lines stay.
			While regels.Count > 0 AndAlso regels(regels.Count - 1) = ""
				regels.RemoveAt(regels.Count - 1)
			End While
			Return String.Join(vbCrLf, regels)
		End Function

		Private Shared Function LaatsteDagVanMaand(d As Date) As Date
			' Takes the first of the month, adds one month, then steps back a day. For February
			' this gives the 29th in leap years and the 28th otherwise.
			Dim eerste As New Date(d.Year, d.Month, 1)
			Return eerste.AddMonths(1).AddDays(-1)
		End Function

		Private Function WeergaveCatalogus() As List(Of Data.Lijsten.WeergaveSql)
			' Each entry pairs a key and caption with a display kind and the SQL expression it
			' reads, using aliases o, c22 and k. The Toestand column here checks BonOpen per order
			' and returns texts that differ from ToestandSql. The returned list is whatever
			' SqlWeergave.Zichtbaar returns for this list and _db.
			Return Data.Lijsten.SqlWeergave.Zichtbaar(New List(Of Data.Lijsten.WeergaveSql) From {
				New Data.Lijsten.WeergaveSql("Nummer", "Nummer", Erp.Lijsten.WeergaveSoort.Tekst, "o.id", True, 110, "", False, False),
				New Data.Lijsten.WeergaveSql("Datum", "Datum", Erp.Lijsten.WeergaveSoort.Datum, "CAST(o.[date] AS date)", True, 100, "", False, False),
				New Data.Lijsten.WeergaveSql("Leverancier", "Leverancier", Erp.Lijsten.WeergaveSoort.Tekst, "ISNULL(o.name, N'')", True, 200, "", False, False),
				New Data.Lijsten.WeergaveSql("Leverdatum", "Leverdatum", Erp.Lijsten.WeergaveSoort.Datum, "CAST(o.delivery_date AS date)", True, 100, "", False, False),
				New Data.Lijsten.WeergaveSql("Project", "Project", Erp.Lijsten.WeergaveSoort.Tekst, "ISNULL(o.project_id, N'')", True, 100, "", False, False),
				New Data.Lijsten.WeergaveSql("Projectnaam", "Projectnaam", Erp.Lijsten.WeergaveSoort.Tekst, "ISNULL(o.project_name, N'')", False, 180, "", False, False),
				New Data.Lijsten.WeergaveSql("Klant", "Klant", Erp.Lijsten.WeergaveSoort.Tekst, "ISNULL(k.name, N'')", False, 180, "", False, False),
				New Data.Lijsten.WeergaveSql("Werkbon", "Werkbon", Erp.Lijsten.WeergaveSoort.Tekst, "ISNULL(o.workdoc_id, N'')", False, 110, "", False, False),
				New Data.Lijsten.WeergaveSql("Herkomst", "Herkomst", Erp.Lijsten.WeergaveSoort.Tekst, "ISNULL(o.origin, N'')", False, 200, "", False, False),
				New Data.Lijsten.WeergaveSql("Ref", "Referentie", Erp.Lijsten.WeergaveSoort.Tekst, "ISNULL(o.ref, N'')", True, 150, "", False, False),
				New Data.Lijsten.WeergaveSql("Status", "Status", Erp.Lijsten.WeergaveSoort.Tekst, "ISNULL(c22.descr_l1, N'')", True, 120, "", False, False),
				New Data.Lijsten.WeergaveSql("Toestand", "Toestand", Erp.Lijsten.WeergaveSoort.Tekst, "CASE WHEN NOT " & BonOpen & " THEN N'Geleverd' WHEN o.delivery_date > '19000101' AND CAST(o.delivery_date AS date) < CAST(GETDATE() AS date) THEN N'Te laat' ELSE N'Open' END", True, 100, "", False, False),
				New Data.Lijsten.WeergaveSql("Totaal", "Totaal", Erp.Lijsten.WeergaveSoort.Getal, "ISNULL(o.total_price, 0)", True, 110, "", False, True),
				New Data.Lijsten.WeergaveSql("Goedgekeurd", "Goedgekeurd", Erp.Lijsten.WeergaveSoort.Keuze, "CAST(ISNULL(o.fl_approved, 0) AS bit)", False, 100, "", False, False),
				New Data.Lijsten.WeergaveSql("Verstuurd", "Verstuurd", Erp.Lijsten.WeergaveSoort.Keuze, "CAST(ISNULL(o.fl_sent, 0) AS bit)", False, 90, "", False, False),
				New Data.Lijsten.WeergaveSql("Afgewerkt", "Afgewerkt", Erp.Lijsten.WeergaveSoort.Keuze, "CAST(ISNULL(o.fl_finished, 0) AS bit)", False, 90, "", False, False),
				New Data.Lijsten.WeergaveSql("Projectleider", "Projectleider", Erp.Lijsten.WeergaveSoort.Tekst, "ISNULL(o.project_manager, N'')", False, 130, "", False, False),
				New Data.Lijsten.WeergaveSql("Werfleider", "Werfleider", Erp.Lijsten.WeergaveSoort.Tekst, "ISNULL(o.yard_manager, N'')", False, 130, "", False, False),
				New Data.Lijsten.WeergaveSql("Contact", "Contactpersoon", Erp.Lijsten.WeergaveSoort.Tekst, "ISNULL(o.contact_name, N'')", False, 150, "", False, False),
				New Data.Lijsten.WeergaveSql("Gemeente", "Gemeente leverancier", Erp.Lijsten.WeergaveSoort.Tekst, "ISNULL(o.city, N'')", False, 140, "", False, False),
				New Data.Lijsten.WeergaveSql("Opgemaakt", "Opgemaakt door", Erp.Lijsten.WeergaveSoort.Tekst, "ISNULL(o.resource_1, N'')", False, 140, "", False, False),
				New Data.Lijsten.WeergaveSql("GemaaktOp", "Gemaakt op", Erp.Lijsten.WeergaveSoort.Datumtijd, "o.ts_crea", False, 140, "", False, False),
				New Data.Lijsten.WeergaveSql("GewijzigdOp", "Gewijzigd op", Erp.Lijsten.WeergaveSoort.Datumtijd, "o.ts_modif", False, 140, "", False, False)
			}, _db)
		End Function

		Public Function WeergaveKolommen() As List(Of Erp.Lijsten.WeergaveKolom) Implements Erp.Lijsten.IWeergavebron.WeergaveKolommen
			' Exposes only the Kolom part of each catalog entry, so callers never see the SQL
			' expressions.
			Return WeergaveCatalogus().Select(Function(c) c.Kolom).ToList()
		End Function

#End Region

		''' <summary>
		''' Supplier data row; string properties start as "" so they are never Nothing.
		''' </summary>
		Private Class LeverancierRij
			Public Property Naam As String = ""
			Public Property Titel As String = ""
			Public Property Straat As String = ""
			Public Property Postcode As String = ""
			Public Property PostcodeExtra As String = ""
			Public Property Gemeente As String = ""
			Public Property Land As Integer
			Public Property Landcode As String = ""
			Public Property Munt As Integer
			Public Property Btw As String = ""
			Public Property BtwType As Integer
			Public Property BtwCode As Integer
			Public Property Tel As String = ""
			Public Property Fax As String = ""
			Public Property Termijn As Integer
			Public Property TermijnTekst As String = ""
			Public Property Rekening As String = ""
			Public Property Korting As Double
			Public Property Taal As Integer
			Public Property Ref As String = ""
		End Class

		Private Class StandaardRij
			''' <summary>
			''' These defaults apply whenever no stored value overwrites them.
			''' </summary>
			Public Property Validatie As Integer = 3
			Public Property Materialen As Boolean = True
			Public Property Uren As Boolean = True
			Public Property Fase As Integer
			Public Property Prijstype As Integer = 1
		End Class

		Partial Private Class LijnRij
			''' <summary>
			''' One order line. Besteld, Geleverd and Backorder are quantities held as Double.
			''' </summary>
			Public Property SeqNr As Integer
			Public Property ArtType As Integer
			Public Property ArtId As Integer
			Public Property Code As String = ""
			Public Property Omschrijving As String = ""
			Public Property Eenheid As String = ""
			Public Property Besteld As Double
			Public Property Geleverd As Double
			Public Property Backorder As Double
			Public Property Kostprijs As Double
			Public Property Verkoopprijs As Double
			Public Property Prijstype As Integer
			Public Property ProjectId As String = ""
			Public Property Fase As Integer
			Public Property Doorrekenen As Boolean
			Public Property Btw As Integer
			Public Property BtwType As Integer
			Public Property Validatie As Integer
		End Class

	End Class

End Namespace
