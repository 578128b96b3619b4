' Supplies the SQL Server side of the workdoc (werkbon) list and of the transfer of a workdoc to a
' project, behind IWerkbonnen, using the TaltenixDatabase passed to the constructor. For the list
' it builds reusable SQL fragments: a state expression, a free-text search clause driven by
' @tekst, named filters whose {p} placeholder takes a value list, fixed list filters, and a column
' catalogue. For the transfer it holds the line-selection criteria for material and labor, the
' header types that are read, and WaaromNiet, which turns a header into the reason a transfer is
' refused.
Imports PrivoNix.Documenten
Imports PrivoNix.Lijsten
Imports PrivoNix.Data.Lijsten
Imports Microsoft.Data.SqlClient
Imports System.Data.Common

Namespace Documenten

  Partial Public Class SqlWerkbonnen
    Implements IWerkbonnen

    Private Const ExtraVeldenDocument As Integer = 81
    Private Const BronWerkbon As Integer = 7

    ''' <summary>
    ''' The WHEN order sets precedence: a row with fl_canceled = 1 and fl_invoice = 1 yields
    ''' Geannuleerd, and fl_transfered alone also counts as Gefactureerd. The Toestand entry in
    ''' FilterVelden repeats this CASE text literally, so the two must change together.
    ''' </summary>
    Friend Const ToestandSql As String = "CASE WHEN ISNULL(w.fl_canceled, 0) <> 0 THEN N'Geannuleerd' WHEN ISNULL(w.fl_invoice, 0) <> 0 OR ISNULL(w.fl_transfered, 0) <> 0 THEN N'Gefactureerd' WHEN ISNULL(w.fl_finished, 0) <> 0 THEN N'Afgewerkt' ELSE N'Open' END"

    Private Const TekstSql As String = "
  AND (@tekst = N'' OR w.id LIKE @tekst + N'%' OR w.name LIKE N'%' + @tekst + N'%' OR w.city LIKE @tekst + N'%'
       OR w.ref_cust LIKE N'%' + @tekst + N'%' OR w.relation_ref = @tekst OR CAST(t.txt AS nvarchar(max)) LIKE N'%' + @tekst + N'%'
       OR s.descr_l1 = @tekst
       OR EXISTS (SELECT 1 FROM TALTENIX.workdoc_employee AS we INNER JOIN TALTENIX.employee AS e ON e.id = we.employee_id WHERE we.workdoc_id = w.id AND e.name LIKE N'%' + @tekst + N'%')
       OR EXISTS (SELECT 1 FROM TALTENIX.workdoc_labor AS wl INNER JOIN TALTENIX.employee AS e ON e.id = wl.employee_id WHERE wl.workdoc_id = w.id AND e.name LIKE N'%' + @tekst + N'%'))"

    ''' <summary>
    ''' {0} is the alias of the joined text row. CR becomes a space and LF is dropped, so "a" CRLF
    ''' "b" becomes "a b". Null text becomes empty, and the result is cut to 400 characters.
    ''' </summary>
    Private Const Tekstveld As String = "LEFT(REPLACE(REPLACE(ISNULL(CAST({0}.txt AS nvarchar(max)), N''), CHAR(13), N' '), CHAR(10), N''), 400)"

    ''' <summary>
    ''' Holds the values of one existing line; the property names follow the column names used in
    ''' the SQL.
    ''' </summary>
    Private Class BestaandeLijn
      Public Property seq_nr As Integer
      Public Property transfer_type As Integer
      Public Property stock As Integer
      Public Property gereserveerd As Boolean
      Public Property art_id As Integer
      Public Property art_type As Integer
      Public Property quantity As Double
      Public Property location_id As Integer
      Public Property position As String = ""
      Public Property costprice As Double
    End Class

    ''' <summary>
    ''' Nothing becomes an empty string, and the value is not trimmed, unlike KortVoorProject.
    ''' </summary>
    Private Shared Function Afgekapt(s As String, n As Integer) As String
      s = If(s, "")
      ' Text of length n or shorter comes back unchanged. A negative n reaches Substring and
      ' throws. Example: Afgekapt("  abc", 3) gives "  a", whereas KortVoorProject gives "abc".
      If s.Length <= n Then Return s
      Return s.Substring(0, n)
    End Function

    '' Aan de hand van een `KopNaarProject` een menselijke uitleg als waarom transfereren niet lukt.
    Private Shared Function WaaromNiet(k As KopNaarProject) As String
      ' The checks run in this fixed order and the first failing one is the only reason returned.
      ' An empty string means nothing blocks the transfer.
      If k Is Nothing Then Return "De werkbon bestaat niet."
      If k.Geannuleerd Then Return "De werkbon is geannuleerd."
      ' ProjectId must not be Nothing here, because Trim is called on it; whitespace alone counts
      ' as no project.
      If k.ProjectId.Trim = "" Then Return "Kies eerst een project op de werkbon."
      If Not k.Bestaat Then Return $"Project {k.ProjectId} bestaat niet."
      If k.Vergrendeld Then Return $"Project {k.ProjectId} is vergrendeld: er kan niets meer op geboekt worden."
      If k.KlantGeblokkeerd Then Return "De klant is geblokkeerd: geen doorboeking mogelijk."
      Return ""
    End Function

    '' Beperkt `s` tot de eerste `n` tekens (voor de projectomschrijving).
    Private Shared Function KortVoorProject(s As String, n As Integer) As String
      ' Trimming before measuring keeps leading or trailing spaces from using up the n characters.
      s = If(s, "").Trim
      If s.Length <= n Then Return s
      Return s.Substring(0, n)
    End Function

    Private ReadOnly _db As TaltenixDatabase
    Public Property GebruikerNaam As String = ""

    Public Sub New(db As TaltenixDatabase)
      _db = db
    End Sub

    ''' <summary>
    ''' Keys match case-insensitively. Each {p} is where the list of chosen values goes. ISNULL lets
    ''' an empty chosen value match NULL columns. The technician subquery uses the aliases fwe and
    ''' fe so it cannot collide with we and e in TekstSql.
    ''' </summary>
    Private Shared ReadOnly FilterVelden As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
      {"Status", "ISNULL(s.descr_l1, N'') IN {p}"},
      {"Toestand", "CASE WHEN ISNULL(w.fl_canceled, 0) <> 0 THEN N'Geannuleerd' WHEN ISNULL(w.fl_invoice, 0) <> 0 OR ISNULL(w.fl_transfered, 0) <> 0 " &
    "THEN N'Gefactureerd' WHEN ISNULL(w.fl_finished, 0) <> 0 THEN N'Afgewerkt' ELSE N'Open' END IN {p}"},
      {"Technieker", "EXISTS (SELECT 1 FROM TALTENIX.workdoc_employee AS fwe INNER JOIN TALTENIX.employee AS fe ON fe.id = fwe.employee_id " &
    "WHERE fwe.workdoc_id = w.id AND fe.name IN {p})"},
      {"Klant", "ISNULL(w.name, N'') IN {p}"},
      {"Gemeente", "ISNULL(w.city, N'') IN {p}"}
    }


    ''' <summary>
    ''' Every result is a condition that can be joined with AND. Openstaand needs all four flags
    ''' zero, Afgewerkt needs fl_finished exactly 1 with the other three zero, and any other filter
    ''' gives "1 = 1", which keeps every row.
    ''' </summary>
    Private Shared Function FilterSql(filter As WerkbonFilter) As String
      Select Case filter
        Case WerkbonFilter.Openstaand
          Return "ISNULL(w.fl_finished, 0) = 0 AND ISNULL(w.fl_canceled, 0) = 0 AND ISNULL(w.fl_invoice, 0) = 0 AND ISNULL(w.fl_transfered, 0) = 0"
        Case WerkbonFilter.Afgewerkt
          Return "ISNULL(w.fl_finished, 0) = 1 AND ISNULL(w.fl_canceled, 0) = 0 AND ISNULL(w.fl_invoice, 0) = 0 AND ISNULL(w.fl_transfered, 0) = 0"
        Case Else
          Return "1 = 1"
      End Select
    End Function

    '' Een DATETIME waarvan enkel de tijd ingevuld is (`1899-12-30` + uren) wordt
    '' een `TimeSpan`: een kale datum krijgt `Nothing` (bv. `timestart` van een
    '' lijst-DataRow, of een afspraak zonder tijd). Het omgekeerde is
    '' `AlsUur`.

    Private Shared Function Uur(d As Date?) As TimeSpan?
      ' Midnight counts as no time, so an appointment at exactly 00:00 cannot be told apart from a
      ' bare date. Example: 2024-05-03 14:30 gives 14:30:00.
      If Not d.HasValue OrElse d.Value.TimeOfDay = TimeSpan.Zero Then Return Nothing
      Return d.Value.TimeOfDay
    End Function

    Private Shared Function AlsUur(t As TimeSpan?) As Date?
      If Not t.HasValue Then Return Nothing
      ' Only hours and minutes are kept: days, seconds and fractions are dropped. Example: 1 day
      ' 08:15:45 becomes 1899-12-30 08:15.
      Dim basis As New Date(1899, 12, 30)
      Return basis.Add(New TimeSpan(t.Value.Hours, t.Value.Minutes, 0))
    End Function

    '' De weergave-kolommendefinities. Elke kolom bepaalt zijn weergavenaam,
    '' sorteerexpressie, standaard-breedte en -zicht.

    Private Function WeergaveCatalogus() As List(Of WeergaveSql)
      ' The expressions refer to the aliases w, s, t and o, so the list query must join rows under
      ' those names. Techniekers, Uren, Materiaal and Kostprijs run a correlated subquery for each
      ' row, and the sums fall back to 0 when there are no lines. Only the result of
      ' SqlWeergave.Zichtbaar for this list and _db is returned.
      Return SqlWeergave.Zichtbaar(New List(Of WeergaveSql) From {
        New WeergaveSql("Nummer", "Nummer", WeergaveSoort.Tekst, "w.id", True, 110, "", False, False),
        New WeergaveSql("Datum", "Datum", WeergaveSoort.Datum, "CAST(w.[date] AS date)", True, 100, "", False, False),
        New WeergaveSql("Klant", "Klant", WeergaveSoort.Tekst, "ISNULL(w.name, N'')", True, 200, "", False, False),
        New WeergaveSql("Klantnummer", "Klantnummer", WeergaveSoort.Tekst, "ISNULL(w.relation_ref, N'')", False, 100, "", False, False),
        New WeergaveSql("Straat", "Straat", WeergaveSoort.Tekst, "ISNULL(w.street, N'')", False, 180, "", False, False),
        New WeergaveSql("Postcode", "Postcode", WeergaveSoort.Tekst, "ISNULL(w.zipcode, N'')", False, 80, "", False, False),
        New WeergaveSql("Provincie", "Provincie", WeergaveSoort.Tekst, SqlWeergave.ProvincieSql("w.zipcode"), False, 130,
                        "Uit de postcode: de provincie in België (Brussel apart), anders het land (Nederland, Frankrijk, Duitsland, Groothertogdom Luxemburg) of Buitenland.", False, False),
        New WeergaveSql("Gemeente", "Gemeente", WeergaveSoort.Tekst, "ISNULL(w.city, N'')", True, 130, "", False, False),
        New WeergaveSql("Wat", "Wat moet er gebeuren", WeergaveSoort.Tekst, String.Format(Tekstveld, "t"), True, 280, "", False, False),
        New WeergaveSql("Techniekers", "Techniekers", WeergaveSoort.Tekst, "ISNULL((SELECT STRING_AGG(e.name, N', ') FROM TALTENIX.workdoc_employee AS we " &
            "INNER JOIN TALTENIX.employee AS e ON e.id = we.employee_id WHERE we.workdoc_id = w.id), N'')", True, 160, "", False, False),
        New WeergaveSql("Status", "Status", WeergaveSoort.Tekst, "ISNULL(s.descr_l1, N'')", True, 120, "", False, False),
        New WeergaveSql("Toestand", "Toestand", WeergaveSoort.Tekst, ToestandSql, True, 110, "", False, False),
        New WeergaveSql("Totaal", "Excl. btw", WeergaveSoort.Bedrag, "ISNULL(w.total_price, 0)", True, 110, "", False, False),
        New WeergaveSql("Uren", "Uren", WeergaveSoort.Aantal, "ISNULL((SELECT SUM(l.hours) FROM TALTENIX.workdoc_labor AS l WHERE l.workdoc_id = w.id), 0)", False, 80, "Som van de gepresteerde uren", False, False),
        New WeergaveSql("Materiaal", "Materiaal (verkoop)", WeergaveSoort.Bedrag, "ISNULL((SELECT SUM(ISNULL(m.quantity, 0) * ISNULL(m.unit_price, 0)) " &
            "FROM TALTENIX.workdoc_material AS m WHERE m.workdoc_id = w.id), 0)", False, 120, "", False, False),
        New WeergaveSql("Kostprijs", "Materiaal (kost)", WeergaveSoort.Bedrag, "ISNULL((SELECT SUM(ISNULL(m.quantity, 0) * ISNULL(m.costprice, 0)) " &
            "FROM TALTENIX.workdoc_material AS m WHERE m.workdoc_id = w.id), 0)", False, 120, "", True, False),
        New WeergaveSql("Project", "Project", WeergaveSoort.Tekst, "ISNULL(w.project_id, N'')", False, 100, "", False, False),
        New WeergaveSql("Projectnaam", "Projectnaam", WeergaveSoort.Tekst, "ISNULL(w.project_name, N'')", False, 180, "", False, False),
        New WeergaveSql("RefKlant", "Referentie klant", WeergaveSoort.Tekst, "ISNULL(w.ref_cust, N'')", False, 140, "", False, False),
        New WeergaveSql("Ref", "Referentie", WeergaveSoort.Tekst, "ISNULL(w.ref, N'')", False, 140, "", False, False),
        New WeergaveSql("Afspraak", "Afspraak", WeergaveSoort.Tijd, "w.appointment_time", False, 140, "", False, False),
        New WeergaveSql("Einddatum", "Einddatum", WeergaveSoort.Datum, "CAST(w.date_end AS date)", False, 100, "", False, False),
        New WeergaveSql("Opvolgen", "Opvolgen op", WeergaveSoort.Datum, "CAST(w.date_followup AS date)", False, 100, "", False, False),
        New WeergaveSql("Contact", "Contactpersoon", WeergaveSoort.Tekst, "ISNULL(w.contact_name, N'')", False, 150, "", False, False),
        New WeergaveSql("Telefoon", "Telefoon", WeergaveSoort.Tekst, "ISNULL(w.tel, N'')", False, 120, "", False, False),
        New WeergaveSql("Gsm", "Gsm", WeergaveSoort.Tekst, "COALESCE(NULLIF(w.contact_mobile, N''), w.mobile, N'')", False, 120, "", False, False),
        New WeergaveSql("Email", "E-mail", WeergaveSoort.Tekst, "ISNULL(w.contact_email, N'')", False, 180, "", False, False),
        New WeergaveSql("Opmerking", "Opmerking", WeergaveSoort.Tekst, String.Format(Tekstveld, "o"), False, 220, "", False, False),
        New WeergaveSql("Offerte", "Offerte", WeergaveSoort.Tekst, "ISNULL(w.estimate_id, N'')", False, 100, "", False, False),
        New WeergaveSql("Onderhoud", "Onderhoudscontract", WeergaveSoort.Tekst, "ISNULL(w.maintenance_id, N'')", False, 130, "", False, False),
        New WeergaveSql("Dossier", "Dossier", WeergaveSoort.Tekst, "ISNULL(w.dossier_id, N'')", False, 100, "", False, False),
        New WeergaveSql("Afgewerkt", "Afgewerkt", WeergaveSoort.Vlag, "CAST(ISNULL(w.fl_finished, 0) AS bit)", False, 90, "", False, False),
        New WeergaveSql("Gefactureerd", "Gefactureerd", WeergaveSoort.Vlag, "CAST(CASE WHEN ISNULL(w.fl_invoice, 0) <> 0 OR ISNULL(w.fl_transfered, 0) <> 0 THEN 1 ELSE 0 END AS bit)", False, 100, "", False, False),
        New WeergaveSql("Gepland", "Gepland", WeergaveSoort.Vlag, "CAST(ISNULL(w.fl_planned, 0) AS bit)", False, 80, "", False, False),
        New WeergaveSql("Verstuurd", "Verstuurd", WeergaveSoort.Vlag, "CAST(ISNULL(w.fl_sent, 0) AS bit)", False, 90, "", False, False),
        New WeergaveSql("Afgedrukt", "Afgedrukt", WeergaveSoort.Vlag, "CAST(ISNULL(w.fl_printed, 0) AS bit)", False, 90, "", False, False),
        New WeergaveSql("Opgemaakt", "Opgemaakt door", WeergaveSoort.Tekst, "ISNULL(w.resource_1, N'')", False, 140, "", False, False),
        New WeergaveSql("GemaaktOp", "Gemaakt op", WeergaveSoort.Tijd, "w.ts_crea", False, 140, "", False, False),
        New WeergaveSql("GewijzigdOp", "Gewijzigd op", WeergaveSoort.Tijd, "w.ts_modif", False, 140, "", False, False),
        New WeergaveSql("GewijzigdDoor", "Gewijzigd door", WeergaveSoort.Tekst, "ISNULL(w.user_modif, N'')", False, 120, "", False, False)}, _db)
    End Function
    ''' <summary>
    ''' The catalogue is rebuilt on every call and only the Kolom of each entry is handed out.
    ''' </summary>
    Public Function WeergaveKolommen() As List(Of WeergaveKolom) Implements IWerkbonnen.WeergaveKolommen
      Return WeergaveCatalogus().Select(Function(c) c.Kolom).ToList
    End Function

#Region "Materiaal"
    Private Const NaarProjectType As Integer = 5
    Private Const FactuurType As Integer = 3

    '' Criteria van de te boeken materiaallijnen.
    Private Const MateriaalNaarProject As String = "
l.workdoc_id = @wb AND ISNULL(l.art_type, 1) <> 2 AND ISNULL(l.transfer_type, 0) IN (0, 3)
AND ((ISNULL(l.quantity, 0) > 0 AND ISNULL(l.quantity, 0) - ISNULL(l.quantity_delivered, 0) - ISNULL(l.backorder, 0) > 0)
  OR (ISNULL(l.quantity, 0) < 0 AND ISNULL(l.quantity, 0) - ISNULL(l.quantity_delivered, 0) - ISNULL(l.backorder, 0) < 0))"

#End Region
#Region "Uren kopieren"

    ''' <summary>
    ''' A labor line needs an employee and at least one nonzero amount among hours, distance and
    ''' fixed transport. For example, 0 hours with a distance of 12 still qualifies, while a line
    ''' with no employee never does.
    ''' </summary>
    Private Const UrenNaarProject As String = "
l.workdoc_id = @wb AND ISNULL(l.transfer_type, 0) IN (0, 3) AND ISNULL(l.employee_id, 0) <> 0
AND (ISNULL(l.hours, 0) <> 0 OR ISNULL(l.distance, 0) <> 0 OR ISNULL(l.fixtransport, 0) <> 0)"

#End Region

    ''' <summary>
    ''' Holds the workdoc header values read for a transfer. WaaromNiet decides from ProjectId,
    ''' Bestaat, Vergrendeld, KlantGeblokkeerd and Geannuleerd whether the transfer may go ahead.
    ''' </summary>
    Private Class KopNaarProject
      Public Property ProjectId As String
      Public Property Project As String
      Public Property Bestaat As Boolean
      Public Property Vergrendeld As Boolean
      Public Property KlantGeblokkeerd As Boolean
      Public Property Geannuleerd As Boolean
      Public Property Identiteit As Integer
      Public Property Datum As Date?
      Public Property Klant As String
      Public Property RelatieId As Integer
      Public Property Validatie As Integer
      Public Property Offerte As String
      Public Property Factureren As Boolean
      Public Property PriceType As Integer
      Public Property ReductionGroup As Integer
    End Class

    ''' <summary>
    ''' Extends Werkbon with values read alongside the header: a country code that defaults to
    ''' empty, three integer text references and an optional Van/Tot pair.
    ''' </summary>
    Private Class KopRij
      Inherits Werkbon
      Public Sub New()
      End Sub

      Public Property Landcode As String = ""
      Public Property WerkTxt As Integer
      Public Property OpmerkingTxt As Integer
      Public Property InternTxt As Integer
      Public Property Van As Date?
      Public Property Tot As Date?
    End Class
  End Class
End Namespace
