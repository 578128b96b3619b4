' Saves a project's budget and books manually entered cost lines into the project's costs,
' returning an empty string on success or a Dutch error message otherwise. BewaarBudgetAsync
' checks the budget with BudgetFout before writing anything. KostStandaardAsync reads the defaults
' and lock state used to prepare new cost lines. KostenIngevenAsync filters and checks the lines,
' then reads the project header inside one transaction. It inserts one followup_cost row per line
' with a freshly numbered id and commits only after every line is written.
Imports PrivoNix.Data.Lijsten
Imports PrivoNix.Lijsten
Imports PrivoNix.Projecten
Imports Dapper
Imports Microsoft.Data.SqlClient

Namespace Projecten
Partial Public Class SqlProjecten
    Implements IProjecten, IWeergavebron

    Public Async Function BewaarBudgetAsync(id As String, b As ProjectBudget) As Task(Of String) Implements IProjecten.BewaarBudgetAsync
        Dim fout = BudgetFout(b)
        ' A non-empty message from BudgetFout stops the save before any connection is opened.
        If fout <> "" Then Return fout
        Using cn = Await _db.OpenAsync()
            Dim aantal = Await cn.ExecuteAsync(
                "
UPDATE TALTENIX.project SET budget_material = @Materiaal, budget_equipment = @Materieel, budget_subcontract = @Onderaanneming, budget_extra_cost = @Diversen,
       budget_surplus = @Overschrijding, budget_order_fl = @OpBestelbonnen, ts_modif = GETDATE(), user_modif = @gebruiker
WHERE id = @id",
                New With {
                    .id = id, .Materiaal = b.Materiaal, .Materieel = b.Materieel, .Onderaanneming = b.Onderaanneming, .Diversen = b.Diversen,
                    .Overschrijding = b.Overschrijding, .OpBestelbonnen = b.OpBestelbonnen, .gebruiker = _db.Gebruiker
                })
            ' ExecuteAsync returns the affected row count, so zero means no project row has this
            ' id.
            Return If(aantal = 0, "Het project bestaat niet meer.", "")
        End Using
    End Function

#Region "Kosten ingeven"

    ''' <summary>standaardzetting voor nieuwe kostinvoerlijnen + of het project aanpasbaar is</summary>
    Public Async Function KostStandaardAsync(id As String) As Task(Of ProjectKostStandaard) Implements IProjecten.KostStandaardAsync
        Using cn = Await _db.OpenAsync()
            ' The LEFT JOIN keeps projects that have no standard-values row; every such field then
            ' comes back as 0 or false. A missing project gives the default value instead.
            Return Await cn.QueryFirstOrDefaultAsync(Of ProjectKostStandaard)(
                "
SELECT ISNULL(p.relation_id, 0) AS RelatieId, CAST(ISNULL(p.fl_locked, 0) AS bit) AS Vergrendeld,
       CAST(ISNULL(s.invoice_materials, 0) AS bit) AS Doorrekenen, ISNULL(s.validationtype, 0) AS Validatie,
       CAST(ISNULL(s.addition_cp, 0) AS bit) AS Toeslag, ISNULL(s.addition_factor_material, 0) AS FactorMateriaal,
       ISNULL(s.addition_factor_equipment, 0) AS FactorMaterieel, ISNULL(s.addition_factor_subcontract, 0) AS FactorOnderaanneming
FROM TALTENIX.project AS p LEFT JOIN TALTENIX.followup_cost_standardvalues AS s ON s.project_id = p.id WHERE p.id = @id", New With {.id = id})
        End Using
    End Function

    ''' <summary>boek de kostinvoerlijnen in de kosten van het project (in followup_cost). Lege omschrijving → foutmelding</summary>
    ''' <returns>foutboodschap, of "" als alles goed is</returns>
    Public Async Function KostenIngevenAsync(id As String, lijnen As IList(Of ProjectKostInvoer)) As Task(Of String) Implements IProjecten.KostenIngevenAsync
        ' enkel de lijnen met een aantal tellen
        Dim teBoeken = If(lijnen, New List(Of ProjectKostInvoer)()).Where(Function(x) x.Aantal <> 0).ToList()
        ' A null list counts as empty, and lines with quantity 0 were already dropped, so this
        ' also rejects lists made only of zero-quantity lines.
        If teBoeken.Count = 0 Then Return "Geef minstens één lijn met een aantal."
        If teBoeken.FirstOrDefault(Function(x) String.IsNullOrWhiteSpace(x.Omschrijving)) IsNot Nothing _
            Then Return "Elke lijn heeft een omschrijving nodig."
        ' Lines with ArtType 2 are hours and are refused here, as the message says.
        If teBoeken.Any(Function(x) x.ArtType = 2) Then Return "Uren geef je in via Uren ingeven (die tellen in de urenopvolging, niet bij de kosten)."

        Using cn = Await _db.OpenAsync()
            ' The counter calls and inserts share this transaction. An early return or exception
            ' leaves the Using without Commit, and disposing an uncommitted SqlTransaction rolls
            ' it back.
            Using tx = cn.BeginTransaction()

                ' kop
                Dim kop = Await cn.QueryFirstOrDefaultAsync(Of (Aanwezig As Integer, Vergrendeld As Boolean, BtwTarief As Integer, BtwType As Integer, RelatieId As Integer, RelatieNaam As String))(
                    "
SELECT 1, CAST(ISNULL(p.fl_locked, 0) AS bit), ISNULL(p.vat_code, 0), ISNULL(p.vat_type, 0), ISNULL(p.relation_id, 0), ISNULL(r.name, N'')
FROM TALTENIX.project AS p LEFT JOIN TALTENIX.relation AS r ON r.id = p.relation_id WHERE p.id = @id", New With {.id = id}, tx)

                ' The query selects a constant 1, so a missing project yields the default tuple
                ' with Aanwezig 0 rather than an exception.
                If kop.Aanwezig = 0 Then Return $"Project {id} bestaat niet."
                If kop.Vergrendeld Then Return $"Project {id} is vergrendeld: er kan niets meer op geboekt worden."

                ' de lijnen
                For Each lijn In teBoeken
                    ' A new id is drawn per line on the same connection and transaction, so a
                    ' rollback also covers the numbering.
                    Dim kostId = Await Nummering.VolgendeTellerAsync(cn, tx, "followup_cost", _db.Gebruiker)
                    ' Selecting from a one-row derived table with a LEFT JOIN always inserts
                    ' exactly one row. Material data fills in only for ArtType 1 with a nonzero
                    ' ArtId. An empty code or unit falls back to the material's value, then to an
                    ' empty string. Totals are price times quantity rounded to 4 decimals: cost
                    ' 2.5 × quantity 3 gives 7.5. Texts are cut to column length, relation 0
                    ' becomes NULL, and VAT comes from the project header.
                    Await cn.ExecuteAsync(
                        "
INSERT INTO TALTENIX.followup_cost (id, project_id, art_id, art_type, call_id, descr, quantity, costprice, total_costprice, salesprice, price_type, total_salesprice,
    unit, vat_code, vat_type, account, [date], document_date, document_id, invoice, project_date, project_stage, source, supplier_id, location_id, stock_booked,
    relation_id, name, recupel, recupel_excl, auvibel, bebat, validation_type, ts_crea, user_crea, ts_modif, user_modif)
SELECT @kostId, @id, @artId, @artType, LEFT(COALESCE(NULLIF(@code, N''), m.call_id, N''), 50), LEFT(@omschrijving, 255), @aantal, @kost, ROUND(@kost * @aantal, 4),
    @verkoop, 0, ROUND(@verkoop * @aantal, 4),
    LEFT(COALESCE(NULLIF(@eenheid, N''), m.unit, N''), 10), @btw, @btwType, LEFT(ISNULL(m.account_purchase, N''), 50), @datum, @datum, LEFT(@bon, 30), @doorrekenen,
    CAST(@datum AS date), ISNULL(m.project_stage, 0), @bron, 0, 0, 0,
    NULLIF(@relatie, 0), LEFT(@naam, 100), ISNULL(m.recupel, N''), ISNULL(m.recupel_excl, 0), ISNULL(m.auvibel, 0), ISNULL(m.bebat, 0), @validatie,
    GETDATE(), @wie, GETDATE(), @wie
FROM (SELECT 1 AS x) AS een LEFT JOIN TALTENIX.material AS m ON m.id = @artId AND @artId <> 0 AND @artType = 1",
                        New _
                        With {.kostId = kostId, .id = id, .artId = lijn.ArtId, .artType = lijn.ArtType, .code = If(lijn.Code, ""), .omschrijving = lijn.Omschrijving.Trim(), .aantal = lijn.Aantal,
                              .kost = lijn.Kostprijs, .verkoop = lijn.Verkoopprijs, .eenheid = If(lijn.Eenheid, ""), .btw = kop.BtwTarief, .btwType = kop.BtwType, .datum = lijn.Datum.Date,
                              .bon = If(lijn.Bonnummer, ""), .doorrekenen = If(lijn.Doorrekenen, 1, 0), .bron = Global.PrivoNix.Voorraad.VoorraadBron.Handmatig, .relatie = kop.RelatieId, .naam = kop.RelatieNaam,
                              .validatie = lijn.Validatie, .wie = _db.Gebruiker}, tx)
                Next

                ' Committing only after the loop means either all lines are booked or none are.
                tx.Commit()
                Return ""
            End Using
        End Using
    End Function

#End Region

End Class

End Namespace
