' Reads the logged-in user's ordering rights from the user table and checks a purchase order
' against the user's order budget and the project's order budget. BudgetAsync takes the
' BestelRechten that RechtenAsync produces and can run on the caller's connection and transaction,
' so it sees order lines not yet committed. BudgetAsync returns an empty string when there is
' nothing to object to. Otherwise it returns a user-facing message naming the exceeded budget.
Imports System.Net.Mail
Imports PrivoNix.Aankoop
Imports PrivoNix.Lijsten
Imports PrivoNix.Zelf
Imports PrivoNix.Verkoop
Imports PrivoNix.Personen
Imports PrivoNix.Gereedschap
Imports Dapper
Imports Microsoft.Data.SqlClient

Namespace Aankoop

Partial Public Class SqlBestelbonnen
    Implements IBestelbonnen
    Implements IPrijsaanvragen
    Implements IWeergavebron

    ''' <summary>
    ''' Opens its own connection and runs the query without a transaction, for callers outside a
    ''' save.
    ''' </summary>
    Public Async Function RechtenAsync() As Task(Of BestelRechten) Implements IBestelbonnen.RechtenAsync

        Using conn = Await _db.OpenAsync
            Return Await RechtenAsync(conn, Nothing)
        End Using

    End Function

    ''' <summary>
    ''' If no user row matches the login, the default tuple is used: budget 0, no approval needed,
    ''' approval rights false, prices visible.
    ''' </summary>
    Private Async Function RechtenAsync(conn As SqlConnection, tx As SqlTransaction) As Task(Of BestelRechten)

        ' gebruikersprofiel ophalen
        Dim profiel = Await conn.QueryFirstOrDefaultAsync(Of (budget As Double, fl_needpermissionorder As Boolean,
                                              amount_deliveryorder As Double, fl_givepermissionorder As Boolean,
                                              teller As Integer, aankoopprijs As Boolean
                                              ))($"
SELECT TOP (1) ISNULL(budget_order, 0), CAST(ISNULL(fl_needpermissionorder, 0) AS bit), ISNULL(amount_order, 0), CAST(ISNULL(fl_givepermissionorder, 0) AS bit), 1,
       CAST(ISNULL(costprice_docs, 0) AS bit)
FROM {_db.Sys}[user] WHERE [login] = @login", New With {.login = _db.Gebruiker}, tx)

        ' GoedkeuringVanaf is Nothing when the user needs no approval; otherwise it holds the
        ' amount from which approval is required.
        Return New BestelRechten With {.Budget = profiel.budget,
                                       .GoedkeuringVanaf = If(profiel.fl_needpermissionorder, profiel.amount_deliveryorder, CType(Nothing, Double?)),
                                       .MagGoedkeuren = profiel.fl_givepermissionorder,
                                       .PrijzenVerborgen = profiel.aankoopprijs}

    End Function

    ''' <summary>
    ''' oudTotaal is the order's total before the change; the budget checks run only when the new
    ''' lines raise that total.
    ''' </summary>
    Private Async Function BudgetAsync(conn As SqlConnection, tx As SqlTransaction, nummer As String, projectId As String, oudTotaal As Double, rechten As BestelRechten) As Task(Of String)

        ' per lijn designatie en bedrag in aanmerking nemen
        Dim lijnen = (Await conn.QueryAsync(Of (artType As Integer, bedrag As Double)) ("
SELECT CASE WHEN l.art_type IN (1, 5) THEN 1 WHEN l.art_type = 3 THEN 3 WHEN l.art_type = 4 THEN 4 WHEN l.art_type = 2 THEN 2 ELSE 0 END,
       SUM(ISNULL(l.quantity, 0) * ISNULL(l.costprice, 0))
FROM TALTENIX.order_line AS l WHERE l.invoice_id = @nummer
GROUP BY CASE WHEN l.art_type IN (1, 5) THEN 1 WHEN l.art_type = 3 THEN 3 WHEN l.art_type = 4 THEN 4 WHEN l.art_type = 2 THEN 2 ELSE 0 END", New With {.nummer = nummer}, tx)).ToList

        ' A half-cent tolerance absorbs floating-point rounding, so an unchanged or lower total
        ' passes without any budget check.
        If lijnen.Sum(Function(x) x.bedrag) <= oudTotaal + 0.005 Then Return ""

        ' budget controleren
        Dim nieuwTotaal = lijnen.Where(Function(x) x.artType <> 2).Sum(Function(x) x.bedrag)
        ' A budget of 0 means no user limit. Lines of article type 2 do not count toward it, and
        ' reaching the budget exactly already fails.
        If rechten.Budget > 0 AndAlso nieuwTotaal >= rechten.Budget Then Return $"je bestelbudget is ontoereikend: deze bestelbon komt op {nieuwTotaal:N2} €, je budget is {rechten.Budget:N2} € (gebruiker in TALTENIX)"
        ' An order without a project, or a project that has no row (default inBestelling false),
        ' skips the project check.
        If projectId = "" Then Return ""

        ' gegevens ophalen
        Dim projectbudget = Await conn.QueryFirstOrDefaultAsync(Of (inBestelling As Boolean, mat As Double, mtr As Double, ond As Double, eko As Double, marge As Double)) ("
SELECT CAST(ISNULL(budget_order_fl, 0) AS bit), ISNULL(budget_material, 0), ISNULL(budget_equipment, 0), ISNULL(budget_subcontract, 0),
       ISNULL(budget_extra_cost, 0), ISNULL(budget_surplus, 0)
FROM TALTENIX.project WHERE id = @projectId", New With {.projectId = projectId}, tx)

        ' enkel controleren als inkoopbudget voor dit project bepaald is
        If Not projectbudget.inBestelling Then Return ""

        ' bestelde totalen per bestemming over alle bestelbonnen van het project
        Dim tabelTotaal = (Await conn.QueryAsync(Of (bestemming As Integer, bedrag As Double)) ("
SELECT CASE WHEN l.art_type IN (1, 5) THEN 1 WHEN l.art_type = 3 THEN 3 WHEN l.art_type = 4 THEN 4 WHEN l.art_type = 2 THEN 2 ELSE 0 END,
       SUM(ISNULL(l.quantity, 0) * ISNULL(l.costprice, 0))
FROM TALTENIX.[order] AS o INNER JOIN TALTENIX.order_line AS l ON l.invoice_id = o.id
WHERE o.project_id = @projectId
GROUP BY CASE WHEN l.art_type IN (1, 5) THEN 1 WHEN l.art_type = 3 THEN 3 WHEN l.art_type = 4 THEN 4 WHEN l.art_type = 2 THEN 2 ELSE 0 END", New With {.projectId = projectId}, tx)).ToDictionary(Function(x) x.bestemming, Function(x) x.bedrag)

        ' budget per hoofdrubriek, marge naar verhouding verdeeld
        Dim totaal = projectbudget.mat + projectbudget.mtr + projectbudget.ond + projectbudget.eko

        ' Category codes match the SQL CASE: types 1 and 5 map to material, 3 to equipment, 4 to
        ' subcontracting, and anything else to 0. Type 2 is not checked against the project
        ' budget.
        For Each item In {(bestemming:=1, tekst:="materiaal", brutobudget:=projectbudget.mat),
                          (bestemming:=3, tekst:="materieel", brutobudget:=projectbudget.mtr),
                          (bestemming:=4, tekst:="onderaanneming", brutobudget:=projectbudget.ond),
                          (bestemming:=0, tekst:="andere kosten", brutobudget:=projectbudget.eko)}

            ' Totals come from all orders of the project, this one included. A category with
            ' nothing ordered yields 0 and is never reported.
            Dim gebruikt = tabelTotaal.GetValueOrDefault(item.bestemming)
            ' The margin is shared in proportion to each gross budget, e.g. mat 1000, total 2000,
            ' margin 200 gives 1000 + 200/2000*1000 = 1100.
            Dim budget = item.brutobudget + If(totaal > 0, projectbudget.marge / totaal * item.brutobudget, 0)
            If gebruikt > 0 AndAlso gebruikt >= budget Then Return $"het bestelbudget van project {projectId} voor {item.tekst} is overschreden: besteld {gebruikt:N2} €, budget {budget:N2} € (marge inbegrepen)"

        Next

        ' All categories are within budget.
        Return ""

    End Function


End Class

End Namespace
