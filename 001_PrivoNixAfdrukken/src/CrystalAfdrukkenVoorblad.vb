' Builds the Crystal report job for the cover sheet of a project state. VoorbladAsync first loads
' the state header through VorderingKopAsync, because that header supplies the language, project
' id, number and currency used by every later step. It then reads the project's architect through
' ArchitectAsync and the first row of the system table, starts a job from BasisAsync, and fills
' its formulas with these address fields and with translated labels. Every SQL column is wrapped
' in ISNULL, so a returned row carries empty strings rather than NULL.
Imports PrivoNix.Contract
Imports Dapper
Imports Microsoft.Data.SqlClient

Partial Public Class CrystalAfdrukken
  Implements IAfdrukken


  ''' <summary>
  ''' When the project has no architect (architect_id NULL or 0) or no row matches, the default
  ''' tuple comes back with every field Nothing. VoorbladAsync covers this with If(x, "").
  ''' </summary>
  Private Shared Async Function ArchitectAsync(conn As SqlConnection, projectId As String) As Task(Of (Naam As String, Straat As String, Postcode As String, Woonplaats As String, Telefoon As String, Fax As String, Email As String))

    Dim Sql As String = "
SELECT ISNULL(r.name, N''), ISNULL(r.street, N''), ISNULL(r.zipcode, N''), ISNULL(r.city, N''), ISNULL(r.tel1, N''), ISNULL(r.fax, N''), ISNULL(r.email, N'')
FROM TALTENIX.project AS p JOIN TALTENIX.relation AS r ON r.id = p.architect_id
WHERE p.id = @projectId AND ISNULL(p.architect_id, 0) <> 0"
    Dim param = New With {.ProjectId = projectId}
    ' The columns are unnamed, so Dapper fills the tuple by position. The SELECT order must
    ' therefore match the tuple's field order.
    Return Await conn.QuerySingleOrDefaultAsync(Of (String, String, String, String, String, String, String))(Sql, param)

  End Function

  ''' <summary>
  ''' Voorblad van een voorcalculatie / calculatie / realisatie historie
  ''' </summary>
  Private Async Function VoorbladAsync(conn As SqlConnection, nummer As String, soort As Int32) As Task(Of CrystalOpdracht)

    Dim Opdracht As CrystalOpdracht = Nothing
    ' A kind outside 1 to 3 falls back to 1, so 0 or 5 becomes 1 before it reaches SoortNaam and
    ' the EstimateType formula.
    soort = If(soort >= 1 AndAlso soort <= 3, soort, 1)

    Dim vordering = Await VorderingKopAsync(conn, nummer, soort)
    ' With no state header there is nothing to print, so the caller receives Nothing instead of a
    ' job.
    If vordering Is Nothing Then Return Opdracht
    Dim Taal = vordering.Taal

    Dim Architect = Await ArchitectAsync(conn, vordering.ProjectId)
    ' A tuple with nine elements nests the eighth and ninth in Rest, hence comp.Rest.Item1 and
    ' Item2 below. An empty system table yields the default tuple, whose Nothing fields fall back
    ' to "".
    Dim comp = Await conn.QuerySingleOrDefaultAsync(Of (String, String, String, String, String, String, String, String, String))(
      "SELECT TOP (1) ISNULL(name, N''), ISNULL(city, N''), ISNULL(street, N''), ISNULL(zipcode, N''), ISNULL(tel, N''), ISNULL(fax, N''), ISNULL(email, N''), ISNULL(VAT, N''), ISNULL(registrationnr, N'') FROM TALTENIX.[system]")

    Opdracht = Await BasisAsync(conn, RptVoorblad, Taal)
    ' The file name combines the project id, text 1239 with the state number, text 1507 and the
    ' kind name, all in the header's language.
    Opdracht.Pdf = PdfPad($"{vordering.ProjectId} - {TaltenixTeksten.Tekst(1239, Taal)} {vordering.Nr} - {TaltenixTeksten.Tekst(1507, Taal)}-{SoortNaam(soort, Taal)}")
    Opdracht.Sortering = "{state_project.state_id}"

    AlgemeneFormules(Opdracht, Taal, vordering.Munt)
    With Opdracht.Formules
      .Item("Currency") = Tekst(Await MuntTekstAsync(conn, vordering.Munt), False)
      .Item("Project") = Tekst(vordering.ProjectId, False)
      .Item("StateId") = Tekst(vordering.Nr.ToString, False)
      .Item("ArName") = Tekst(If(Architect.Naam, ""), False)
      .Item("ArStreet") = Tekst(If(Architect.Straat, ""), False)
      .Item("ArZipCode") = Tekst(If(Architect.Postcode, ""), False)
      .Item("ArCity") = Tekst(If(Architect.Woonplaats, ""), False)
      .Item("ArTel1") = Tekst(If(Architect.Telefoon, ""), False)
      .Item("ArFax") = Tekst(If(Architect.Fax, ""), False)
      .Item("ArEmail") = Tekst(If(Architect.Email, ""), False)
      .Item("CompName") = Tekst(If(comp.Item1, ""), False)
      .Item("CompCity") = Tekst(If(comp.Item2, ""), False)
      .Item("CompStreet") = Tekst(If(comp.Item3, ""), False)
      .Item("CompZipcode") = Tekst(If(comp.Item4, ""), False)
      .Item("CompTel") = Tekst(If(comp.Item5, ""), False)
      .Item("CompFax") = Tekst(If(comp.Item6, ""), False)
      .Item("CompEmail") = Tekst(If(comp.Item7, ""), False)
      .Item("CompVAT") = Tekst(If(comp.Rest.Item1, ""), False)
      .Item("CompReg") = Tekst(If(comp.Rest.Item2, ""), False)
      .Item("EstimateType") = Tekst(soort.ToString, False)

      ' Each pair maps a report formula name to a text number. The loop fills every formula with
      ' that text in the header's language, so a new label needs only a new pair.
      Dim labels As (String, Integer)() = { _
        ("lblTitel", 2398), ("lblProject", 1119), ("lblState", 1239), ("lblPeriod", 1422), ("lblProjectDescr", 2399), _
        ("lblYourRef", 326), ("lblOurRef", 263), ("lblFileNr", 904), ("lblProjectAdress", 284), ("lblCompany", 2396), _
        ("lblBuildMaster", 113), ("lblDesign", 1496), ("lblRef", 2397), _
        ("lblDateDecision", 885), ("lblDateEnd", 883), ("lblDateStart", 889), ("lblDateStartPlanned", 882), _
        ("lblDateTender", 881), ("lblExecutionDuration", 767), ("lblExecutionDurationProlongationMax", 1171), ("lblVatRate", 120), ("lblVatType", 121), _
        ("lblTel", 1728), ("lblFax", 936), ("lblEmail", 153), ("lblVAT", 2848), ("lblRegNr", 2400)}
      For Each lbl In labels
        .Item(lbl.Item1) = Label(lbl.Item2, Taal)
      Next

    End With

    Return Opdracht

  End Function


End Class
