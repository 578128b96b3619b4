' Builds Crystal print jobs for two project statement documents, both keyed by a statement number.
' Each public step looks up the statement header (returning Nothing when none is found) and then
' calls BasisAsync. BasisAsync resolves the layout file, database credentials, company header
' formulas and optional logo. The caller then adds the PDF path, record selection and
' language-specific label formulas. TotaalAlleAsync must first rebuild the project's rows in
' rpt_state_general_total before it picks and fills the report, because the chosen layout reads
' that table.
Imports System.Data.Common
Imports System.IO
Imports PrivoNix.Contract
Imports Dapper
Imports Microsoft.Data.SqlClient

Partial Public Class CrystalAfdrukken
  Implements IAfdrukken

#Region "Fiches"

#Region "Vorderingstaten"

  Private Async Function TotaalAlleAsync(conn As SqlConnection, nummer As String, soort As Integer) As Task(Of CrystalOpdracht)

    ' Any soort outside 1..3 falls back to 1, so 0 or 4 behaves like 1. Soort 1 uses the B
    ' columns, 2 the M columns and 3 the E columns below.
    soort = If(soort >= 1 AndAlso soort <= 3, soort, 1)

    Dim Vordering = Await VorderingKopAsync(conn, nummer, soort)

    If Vordering Is Nothing Then Return Nothing

    Dim taal As Integer = Vordering.Taal

    'bereken alle_herzieningen en alle_vast
    Dim Tabel As String = If(soort = 3, "", Herzieningstabel(Vordering.Formule))

    ' Soort 3 has only the ETotalNow total, so its non-revisable part is the literal 0.
    Dim veldTeHerzien = If(soort = 1, "ISNULL(sp.BTotalNowRev, 0)", If(soort = 2, "ISNULL(sp.MTotalNowRev, 0)", "ISNULL(sp.ETotalNow, 0)"))
    Dim veldNietTeHerzien = If(soort = 1, "ISNULL(sp.BTotalNowNoRev, 0)", If(soort = 2, "ISNULL(sp.MTotalNowNoRev, 0)", "0"))
    ' When Tabel is empty, the revision amount is the literal 0 and the LEFT JOIN on h is left out
    ' as well, so h is only referenced when it is joined. Otherwise a row gets its revision amount
    ' only when its revision flag is nonzero.
    Dim bedragHerz = If(Tabel = "", "0",
                        $"CASE WHEN ISNULL(sp.revision, 0) <> 0 THEN ISNULL(h.{If(soort = 1, "HBedragB", "HBedragM")}, 0) ELSE 0 END")
    ' The deduction column matches the soort; for example, soort 2 reads m_reduction.
    Dim VeldAftrek = If(soort = 1, "b_reduction", If(soort = 2, "m_reduction", "e_reduction"))
    ' The report reads rpt_state_general_total, so this project's rows are emptied and refilled
    ' with its statements numbered up to Nr. The deduction percentage comes from the first
    ' matching state row, or 0 if there is none.
    Await conn.ExecuteAsync($"
DELETE FROM TALTENIX.rpt_state_general_total WHERE project_id = @ProjectId;
INSERT INTO TALTENIX.rpt_state_general_total (project_id, relation_id, state_id, te_herzien, niet_te_herzien, herzienings_bedrag, aftrek_perc, btw_code, startdate, enddate, rma, rmb)
SELECT sp.project_id, p.relation_id, sp.state_id, {veldTeHerzien}, {veldNietTeHerzien}, {bedragHerz},
       ISNULL((SELECT TOP (1) {VeldAftrek} FROM TALTENIX.state WHERE project_id = sp.project_id), 0), ISNULL(p.vat_code, 0), sp.startdate, sp.enddate, 0, 0
FROM TALTENIX.state_project AS sp
JOIN TALTENIX.project AS p ON p.id = sp.project_id
{If(Tabel = "", "", $"LEFT JOIN TALTENIX.{Tabel} AS h ON h.project_id = sp.project_id AND h.state_id = sp.state_id")}
WHERE sp.project_id = @ProjectId AND sp.state_id <= @Nr;",
                         New With {.ProjectId = Vordering.ProjectId, .Nr = Vordering.Nr})

    'bepaal of het report RptTotaalAlleNietHerzien moet geprint worden
    Dim HeeftNietTeHerzien = (Await conn.ExecuteScalarAsync(Of Integer)(
"SELECT COUNT(*) FROM TALTENIX.state_project WHERE project_id = @ProjectId AND (ISNULL(BTotalNowNoRev, 0) <> 0 OR ISNULL(MTotalNowNoRev, 0) <> 0)",
New With {.ProjectId = Vordering.ProjectId})) > 0

    ' The alternative layout is used when any state row of the project has a nonzero non-revisable
    ' B or M total. This count ignores both Nr and soort, so rows after Nr also count.
    Dim Opdracht = Await BasisAsync(conn, If(HeeftNietTeHerzien, RptTotaalAlleNietHerzien, RptTotaalAlle), taal)

    ' The file name combines the project id, localized texts in taal, the statement number and the
    ' name of the soort.
    Opdracht.Pdf = PdfPad($"{Vordering.ProjectId} - {TaltenixTeksten.Tekst(1239, taal)} {Vordering.Nr} - {TaltenixTeksten.Tekst(2640, taal)}-{SoortNaam(soort, taal)}")
    Opdracht.Sortering = "{rpt_state_general_total.state_id}"
    ' Single quotes in the project id are doubled so the id stays one string literal inside the
    ' Crystal selection formula.
    Opdracht.Selectie = $"{{rpt_state_general_total.project_id}}='{Vordering.ProjectId.Replace("'", "''")}'"

    AlgemeneFormules(Opdracht, taal, Vordering.Munt)

    Dim fx = Opdracht.Formules

    fx("Currency") = Tekst(Await MuntTekstAsync(conn, Vordering.Munt))
    ' This is the clamped value, so a requested soort of 7 prints as 1.
    fx("Type") = Tekst(soort.ToString)

    ' Each pair maps a report formula name to a text number. The loop below stores that text in
    ' taal, and a repeated name would keep only its last text.
    Dim labels = {
      ("lblTitel", 2423),
      ("lblType", 1204),
      ("lblNr", 2706),
      ("lblTotZonder", 2425),
      ("lblHerzBedrag", 2426),
      ("lblAftrekj", 1671),
      ("lblBedragExcl", 815),
      ("lblBTW", 118),
      ("lblBedragIncl", 2427),
      ("lblTotals", 1525),
      ("lblTotTeVord", 1196),
      ("lblProjectDescr", 2399),
      ("lblProject", 1119),
      ("lblWaarborg", 2414),
      ("lblStartDate", 821),
      ("lblEndDate", 916),
      ("lblRev", 1669),
      ("lblNoRev", 1670)
      }

    For Each Couple In labels
      fx(Couple.Item1) = Label(Couple.Item2, taal)
    Next

    Return Opdracht

  End Function

  ''' <summary>
  ''' The header is always looked up with soort 1.
  ''' </summary>
  Private Async Function VerletstaatAsync(conn As SqlConnection, nummer As String) As Task(Of CrystalOpdracht)

    'vraag het documentnr
    Dim Vordering = Await VorderingKopAsync(conn, nummer, 1)

    If Vordering Is Nothing Then Return Nothing

    Dim taal As Integer = Vordering.Taal

    'druk het report
    Dim Opdracht = Await BasisAsync(conn, RptVerletstaat, taal)

    Opdracht.Pdf = PdfPad($"{Vordering.ProjectId} - {TaltenixTeksten.Tekst(1239, taal)} {Vordering.Nr} - {TaltenixTeksten.Tekst(1643, taal)}")
    ' Selection is on state_project by project only; the statement number reaches the report
    ' through the StateId formula.
    Opdracht.Selectie = $"{{state_project.project_id}}='{Vordering.ProjectId.Replace("'", "''")}'"

    AlgemeneFormules(Opdracht, taal, Vordering.Munt)

    Dim fx = Opdracht.Formules

    fx("Currency") = Tekst(Await MuntTekstAsync(conn, Vordering.Munt))
    fx("Project") = Tekst(Vordering.ProjectId.Trim)
    fx("StateId") = Tekst(Vordering.Nr.ToString)

    Dim labels = {
      ("lblTitle", 2428),
      ("lblState", 1238),
      ("lblStartdate", 1217),
      ("lblEnddate", 1174),
      ("lblWorkdays", 1247),
      ("lblFeastdays", 2429),
      ("lblHollidays", 1228),
      ("lblDivers", 142),
      ("lblSuspension", 1139),
      ("lblBadWeather", 1246),
      ("lblTotalDays", 2430),
      ("lblProject", 1119),
      ("lblStateNr", 1239),
      ("lblPeriod", 1422),
      ("lblTerm", 311),
      ("lblTotals", 1525)
      }

    For Each Couple In labels
      fx(Couple.Item1) = Label(Couple.Item2, taal)
    Next

    Return Opdracht

  End Function

#End Region

#End Region

#Region "Basis - voorbereiding opdrachten"

  ''' <summary>
  ''' Bereid een CrystalOpdracht voor op basis van de configuratiegegevens in TALTENIX.
  ''' De voorbereiding gebeurt aan de hand van de gegevens uit de SQL-tabel 'report'. Daaruit
  ''' wordt volgende informatie opgevraagd:
  ''' * rpt: pad en naam van het te printen report
  ''' * Server, Database en User met wachtwoord
  ''' * Subformules "Header.rpt"
  ''' * lijst van systeemtabellen
  ''' * logo
  ''' </summary>
  Private Async Function BasisAsync(conn As SqlConnection, report As Integer, taal As Integer) As Task(Of CrystalOpdracht)

    'vraag report
    Dim rapport = Await conn.QueryFirstOrDefaultAsync(Of ReportRij)(
"
SELECT TOP (1) ISNULL(path, N'') AS path, ISNULL([file], N'') AS [file] FROM TALTENIX.report
WHERE report = @report AND ([language] = @taal OR [language] = 1)
ORDER BY CASE WHEN [language] = @taal AND ISNULL([default], 0) <> 0 THEN 0 WHEN [language] = @taal THEN 1
              WHEN ISNULL([default], 0) <> 0 THEN 2 ELSE 3 END",
New With {.report = report, .taal = taal})

    ' The query's ordering prefers a default row in taal, then any row in taal, then a default row
    ' in language 1, then any language 1 row. For example, taal 2 with only language 1 rows picks
    ' the default language 1 row; with no row at all, the job cannot be built.
    If rapport Is Nothing Then Throw New InvalidOperationException("Er is in TALTENIX geen lay-out ingesteld voor dit document (tabel report).")

    ' A nonempty LayoutMap overrides the stored path. Otherwise, environment variables such as
    ' %NAME% in the path are expanded.
    Dim layoutPad As String = If(LayoutMap <> "", LayoutMap, Environment.ExpandEnvironmentVariables(rapport.path))

    ' Server, database and credentials come from _db.ConnectionString, not from the open conn
    ' passed in.
    Dim SqlBuilder As New SqlConnectionStringBuilder(_db.ConnectionString)

    Dim Opdracht As New CrystalOpdracht With {
      .Rpt = Path.Combine(layoutPad, rapport.file),
      .Server = SqlBuilder.DataSource,
      .Database = SqlBuilder.InitialCatalog,
      .SysteemDatabase = _db.SysteemDatabase
      }

    ' With integrated security, user and password are left empty.
    Opdracht.Gebruiker = If(SqlBuilder.IntegratedSecurity, "", SqlBuilder.UserID)
    Opdracht.Wachtwoord = If(SqlBuilder.IntegratedSecurity, "", SqlBuilder.Password)
    Opdracht.Systeemtabellen = Systeemtabellen.ToList

    'subformules
    Dim systeem As IDictionary(Of String, Object) = CType(Await conn.QueryFirstOrDefaultAsync("SELECT TOP (1) * FROM TALTENIX.[system]"), IDictionary(Of String, Object))
    ' Returns an empty string when the system row is missing, the column does not exist or its
    ' value is null.
    Dim txt = Function(veld As String)
                Dim waarde As Object = Nothing
                If systeem IsNot Nothing AndAlso systeem.TryGetValue(veld, waarde) AndAlso waarde IsNot Nothing Then Return waarde.ToString
                Return ""
              End Function
    ' The same dictionary instance serves as the Header.rpt subreport formulas and as the source
    ' for the main report formulas below.
    Dim txtHDR As New Dictionary(Of String, String) From {
      {"HDRCompany", Tekst(txt("header_name"), True)},
      {"HDRActivity", Tekst(txt("header_activity"), True)},
      {"HDRAddress", Tekst(txt("header_address"), True)},
      {"HDRExtra1", Tekst(txt("header_extra1"), True)},
      {"HDRExtra2", Tekst(txt("header_extra2"), True)},
      {"HDRExtra3", Tekst(txt("header_extra3"), True)},
      {"HDRExtra4", Tekst(txt("header_extra4"), True)},
      {"VatCompany", Tekst(txt("vat"), True)},
      {"RegistrationNr", Tekst(txt("registrationnr"), True)},
      {"Bank1", Tekst(txt("bankrelation1"), True)},
      {"Name", Tekst(txt("name"), True)}
    }

    Opdracht.Subformules("Header.rpt") = txtHDR

    'formules
    For Each Paar In txtHDR
      Opdracht.Formules(Paar.Key) = Paar.Value
    Next

    'logo
    Dim LogoRpt As String = System.IO.Path.Combine(layoutPad, "logo.rpt")
    ' LogoRpt is only set when logo.rpt exists in the resolved layout folder; otherwise it is left
    ' unset.
    If File.Exists(LogoRpt) Then Opdracht.LogoRpt = LogoRpt

    Return Opdracht

  End Function

#End Region

End Class 'CrystalAfdrukken
