' Saves estimate element rows of levels 1 and 2 and estimate formulas to SQL Server through
' Dapper. BewaarMiddelenAsync works on the caller's connection and transaction. It copies the
' current rows into the temp table #oudm, deletes them, and then writes each element back. Where a
' matching old row exists it copies that row with some columns replaced; otherwise it builds a new
' row from defaults. Column lists come from sys.columns, so the statements cover whatever columns
' the table has at run time. BewaarFormuleAsync opens its own connection, updates a formula by Id,
' and otherwise inserts it under the next free Id.
Imports PrivoNix.Offertes
Imports PrivoNix.Planning
Imports PrivoNix.Lijsten
Imports PrivoNix.Data.Lijsten
Imports Microsoft.Data.SqlClient
Imports UglyToad.PdfPig
Imports Dapper

Namespace Offertes
Partial Public Class SqlOffertes
    Implements IOffertes, IWeergavebron

    ''' <summary>
    ''' conn and tr must belong together for every statement, because #oudm is a session temp table
    ''' that exists only on this connection, and the delete and reinserts must commit or roll back
    ''' as one unit.
    ''' </summary>
    Private Async Function BewaarMiddelenAsync(conn As SqlConnection, tr As SqlTransaction, id As String,
                                         compositie As Integer, middelen As List(Of ElementMiddel)) As Task
        ' update/insert offerte elementen naar database

        ' kolomnamen ophalen van de estimate_elements tabel, om fouten te voorkomen
        ' nuttig wanneer aan de tabel kolommen toegevoegd worden
        Dim kolomnamen = Await conn.QueryAsync(Of String)(
            "SELECT name FROM sys.columns WHERE object_id = OBJECT_ID('TALTENIX.estimate_element_tree') ORDER BY column_id",
            Nothing, tr)
        ' Columns are ordered by column_id and bron, updB and insB are all built from this one
        ' list, so the INSERT column list and the SELECT values line up by position.
        Dim kolommen = kolomnamen.ToList

        ' update
        Dim updmap As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
            {"estimate_id", "@Id"}, {"composition_id", "@CompositionId"}, {"level_nr", "@Niveau"},
            {"parent_seqnr", "@ParentSeqNr"}, {"seq_nr", "@SeqNr"}, {"art_type", "@ArtType"}, {"art_id", "@ArtId"},
            {"call_id", "@Code"}, {"descr", "@Omschrijving"}, {"unit", "@Eenheid"}, {"quantity", "@Aantal"},
            {"norm", "@Norm"}, {"labor_c_price", "@Uurkost"}, {"costprice_material", "@KostMateriaal"},
            {"costprice_equipment", "@KostMaterieel"}, {"costprice_subcontract", "@KostOnderaanneming"},
            {"fl_fixed_quantity", "@Vast"}, {"ts_modif", "GETDATE()"}, {"user_modif", "@wie"}
        }

        ' insert
        Dim insmap As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
            {"fl_print", "1"}, {"catalog_id", "0"}, {"group_id", "0"}, {"labor_id", "@ArbeidId"},
            {"project_stage", "0"}, {"supplier_id", "0"}, {"sales_price_1", "0"}, {"sales_price_2", "0"},
            {"sales_price_3", "0"}, {"fct_labor1", "0"}, {"fct_labor2", "0"}, {"fct_labor3", "0"},
            {"fct_material1", "@FctMateriaal1"}, {"fct_material2", "@FctMateriaal2"}, {"fct_material3", "@FctMateriaal3"},
            {"fct_equipment1", "@FctMaterieel1"}, {"fct_equipment2", "@FctMaterieel2"}, {"fct_equipment3", "@FctMaterieel3"},
            {"fct_subcontract1", "@FctOnderaanneming1"}, {"fct_subcontract2", "@FctOnderaanneming2"},
            {"fct_subcontract3", "@FctOnderaanneming3"}, {"remark", "N''"}, {"ref", "N''"},
            {"vendor", "N''"}, {"supplier", "N''"}, {"url", "N''"}, {"costprice_labor", "@Norm * @Uurkost"},
            {"ts_crea", "GETDATE()"}, {"user_crea", "@wie"}
        }
        Dim bron = String.Join(", ", kolommen.Select(Function(k) $"[{k}]"))
        ' Columns found in updmap take the new parameter value; every other column keeps the old
        ' row's value. For example descr becomes @Omschrijving, while remark becomes o.[remark].
        Dim updB = String.Join(", ", kolommen.Select(Function(k) If(updmap.ContainsKey(k), updmap(k), $"o.[{k}]")))
        ' updmap is checked first, then insmap defaults, and any column in neither map gets NULL.
        ' For example costprice_labor becomes @Norm * @Uurkost. ts_crea appears only here, so a
        ' reused old row keeps its original creation stamp.
        Dim insB = String.Join(", ", kolommen.Select(Function(k) If(updmap.ContainsKey(k), updmap(k), If(insmap.ContainsKey(k), insmap(k), "NULL"))))

        ' WHERE 1 = 0 copies only the table's structure, so the SELECT * in the next statement
        ' fits exactly. An #oudm left behind by an earlier failed call is dropped first.
        Await conn.ExecuteAsync("IF OBJECT_ID('tempdb..#oudm') IS NOT NULL DROP TABLE #oudm; SELECT * INTO #oudm FROM TALTENIX.estimate_element_tree WHERE 1 = 0;",
                                        Nothing, tr)

        ' Old rows survive only in #oudm after this delete, and a rollback of tr restores them in
        ' the table.
        Await conn.ExecuteAsync(
            "
INSERT INTO #oudm SELECT * FROM TALTENIX.estimate_element_tree WHERE estimate_id = @id AND composition_id = @compositie AND level_nr IN (1, 2);
DELETE FROM TALTENIX.estimate_element_tree WHERE estimate_id = @id AND composition_id = @compositie AND level_nr IN (1, 2);",
            New With {id, compositie}, tr)

        Dim wie = If(GebruikerNaam <> "", GebruikerNaam, _db.Gebruiker)
        ' Level-2 items whose parent is a level-1 item with ArtType 5 are skipped by the loop
        ' below, so they are not written again after the delete.
        Dim elementSeqNrs = (From m In middelen Where m.Niveau = 1 AndAlso m.ArtType = 5).Select(Function(m) m.SeqNr).ToHashSet

        ' Level 1 comes first, then level 2 ordered by parent and sequence number.
        For Each i In middelen.Where(Function(m) m.Niveau = 1 OrElse (m.Niveau = 2 AndAlso Not elementSeqNrs.Contains(m.ParentSeqNr))).OrderBy(Function(x) x.Niveau).ThenBy(Function(x) x.ParentSeqNr).ThenBy(Function(x) x.SeqNr)
            Dim prms As New DynamicParameters
            Dim param As New With {i.CompositionId, .Niveau = i.Niveau, i.SeqNr, i.ArtType, i.ArtId, i.Aantal, i.Vast, i.ArbeidId,
                       i.FctMateriaal1, i.FctMateriaal2, i.FctMateriaal3, i.FctMaterieel1, i.FctMaterieel2,
                       i.FctMaterieel3, i.FctOnderaanneming1, i.FctOnderaanneming2, i.FctOnderaanneming3
                      }

            prms.AddDynamicParams(param)
            prms.Add("Id", id)
            prms.Add("wie", Kort(wie, 25))
            prms.Add("Code", Kort(i.Code, 50))
            prms.Add("Omschrijving", Kort(i.Omschrijving, 255))
            prms.Add("Eenheid", Kort(i.Eenheid, 10))
            ' Level 1 always gets parent 0. This matches ISNULL(o.parent_seqnr, 0) in the lookup,
            ' so old rows with a NULL parent are still found.
            prms.Add("ParentSeqNr", If(i.Niveau = 1, 0, i.ParentSeqNr))
            prms.Add("Uurkost", Offerteberekening.R(i.Uurkost, 4))
            ' A missing cost stays NULL in the database rather than becoming 0.
            prms.Add("KostMateriaal", If(Not i.KostMateriaal.HasValue, CType(Nothing, Double?), Offerteberekening.R(i.KostMateriaal.Value, 4)))
            prms.Add("KostMaterieel", If(Not i.KostMaterieel.HasValue, CType(Nothing, Double?), Offerteberekening.R(i.KostMaterieel.Value, 4)))
            prms.Add("KostOnderaanneming", If(Not i.KostOnderaanneming.HasValue, CType(Nothing, Double?), Offerteberekening.R(i.KostOnderaanneming.Value, 4)))
            ' A missing norm becomes 0, so a fresh row gets costprice_labor = 0 * @Uurkost = 0.
            prms.Add("Norm", i.Norm.GetValueOrDefault)

            If Not i.IsNieuw Then
                ' Poging om "oude" data te hergebruiken, zodat verwijzingen in de templates
                ' niet verbroken worden.
                Dim nNew = Await conn.ExecuteAsync(
                    $"INSERT INTO TALTENIX.estimate_element_tree ({bron}) SELECT TOP (1) {updB} FROM #oudm AS o
WHERE o.level_nr = @Niveau AND ISNULL(o.parent_seqnr, 0) = @ParentSeqNr AND o.seq_nr = @SeqNr", prms, tr)

                ' TOP (1) caps the copy at one row. A result of 0 means no old row had this level,
                ' parent and sequence number, so a fresh row is inserted instead.
                If nNew = 1 Then Continue For
            End If

            Await conn.ExecuteAsync($"INSERT INTO TALTENIX.estimate_element_tree ({bron}) SELECT {insB}", prms, tr)

        Next

        ' This line is not reached if an earlier statement throws, which is why the create step
        ' drops any existing #oudm first.
        Await conn.ExecuteAsync("DROP TABLE #oudm;", Nothing, tr)
    End Function

    ''' <summary>
    ''' Als <see cref="f.Id"/> 0, maak een nieuwe formule, en stel Id = het nieuwe Id (Uit de databank)
    ''' </summary>
    ''' <param name="f"></param>
    ''' <returns></returns>
    Public Async Function BewaarFormuleAsync(f As OfferteFormule) As Task(Of Integer) Implements IOffertes.BewaarFormuleAsync
        ' wie
        Dim wie As String = If(GebruikerNaam <> "", GebruikerNaam, _db.Gebruiker)
        ' The limit here is 30 characters; the element rows use 25.
        wie = Kort(wie, 30)

        Using conn = Await _db.OpenAsync

            ' With Id 0 the update is skipped. A nonzero Id that matches no row also falls
            ' through, and the formula is inserted under a newly generated Id rather than the
            ' given one.
            If f.Id <> 0 Then
                Dim nModified As Integer = Await conn.ExecuteAsync("UPDATE TALTENIX.estimate_formulas SET [formula] = @Formule, ts_modif = GETDATE(), user_modif = @wie " &
                                                        "WHERE [ID] = @Id", New With {f.Formule, f.Id, wie})

                If nModified = 1 Then Return f.Id

            End If

            ' UPDLOCK and HOLDLOCK keep concurrent callers from reading the same MAX, and
            ' XACT_ABORT rolls back the transaction on any error. For example, with a current
            ' maximum of 41 the new Id is 42, and an empty table gives 1. The returned value is
            ' the new Id.
            Return Await conn.ExecuteScalarAsync(Of Integer)("
SET XACT_ABORT ON;
BEGIN TRANSACTION;
DECLARE @nieuw int = (SELECT ISNULL(MAX([ID]), 0) + 1 FROM TALTENIX.estimate_formulas WITH (UPDLOCK, HOLDLOCK));
INSERT INTO TALTENIX.estimate_formulas ([ID], [formula], ts_crea, user_crea, ts_modif, user_modif) VALUES (@nieuw, @Formule, GETDATE(), @wie, GETDATE(), @wie);
COMMIT TRANSACTION;
SELECT @nieuw;", New With {f.Formule, wie})
        End Using

    End Function


End Class
End Namespace
