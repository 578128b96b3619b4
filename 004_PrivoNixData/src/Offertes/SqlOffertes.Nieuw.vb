' Reads the data needed to add an item to a quote, and creates new quotes. NieuweMiddelenAsync
' picks one of five queries by item kind and reads the item. For a composed element it also reads
' the element's components, and then translates units into the requested language over the same
' connection. NieuwAsync opens a connection and transaction per attempt and lets
' NieuwInTransactieAsync do the work. NieuwInTransactieAsync reads the client, locks and derives
' the next quote number, and inserts the header, its calculation row and a first item. A key
' conflict rolls back and retries with a fresh number.
Imports System.Data.Common
Imports System.Runtime.CompilerServices
Imports Microsoft.Data.SqlClient
Imports PrivoNix.Basis
Imports PrivoNix.Data.Basis
Imports PrivoNix.Data.Documenten
Imports PrivoNix.Documenten
Imports PrivoNix.Facturatie
Imports PrivoNix.Offertes
Imports PrivoNix.Organisaties
Imports PrivoNix.Projecten
Imports Dapper

Namespace Offertes

    Partial Public Class SqlOffertes

        ''' <summary>
        ''' Geeft de samenstellende elementen van een materiaal, arbeid, materieel, onderaanneming of ander element,
        ''' inclusief kostprijs, norm en uurkost en (voor een element) de samenstelling.
        ''' </summary>
        Public Async Function NieuweMiddelenAsync(ByVal type As Integer, ByVal id As Integer, ByVal taal As Integer) As Task(Of List(Of ElementMiddel)) Implements IOffertes.NieuweMiddelenAsync
            ' The language is clamped to 1..4 before it becomes part of a column name, so it can
            ' never inject arbitrary text: taal 0 gives descr_l1, taal 2 gives descr_l2 and taal 9
            ' gives descr_l4.
            Dim taalkolom As String = String.Format("descr_l{0}", Math.Max(1, Math.Min(4, taal)))
            ' Prefixes the language column with a table alias for the joined query, e.g. "m." with
            ' taal 2 gives m.descr_l2; an empty prefix gives the bare column.
            Dim omschrijvingKolom = Function(prefix As String) prefix & taalkolom
            ' Builds a margin column as a percentage over cost, with the division guarded against
            ' a null or zero cost. For cost 80 and price 100: (100 - 80) / 80 * 100 = 25; for cost
            ' 0 the column is 0 and a missing price counts as 0.
            Dim marge = Function(k As String, prijs As String, kost As String) String.Format("CASE WHEN ISNULL({0}, 0) <> 0 THEN (ISNULL({1}, 0) - {2}) / {3} * 100 ELSE 0 END AS {4}", kost, prijs, kost, kost, k)
            Dim sql As String
            ' The item kind chooses the table: 1 material, 2 labor, 3 equipment, 4 subcontract, 5
            ' element with its composition; all queries alias columns to ElementMiddel property
            ' names for Dapper.
            Select Case type
                Case 1
                    sql = String.Format("SELECT 1 AS ArtType, id AS ArtId, ISNULL(call_id, N'') AS Code, {0} AS Omschrijving, ISNULL(CAST(unit AS nvarchar(20)), N'') AS Eenheid," & vbLf & _
                          "       costprice AS KostMateriaal, ISNULL(norm, 0) AS Norm, ISNULL(labor_c_price, 0) AS Uurkost, ISNULL(labor_id, 0) AS ArbeidId," & vbLf & _
                          "       {1}, {2}, {3}" & vbLf & _
                          "FROM TALTENIX.material WHERE id = @id",
                          omschrijvingKolom(""), marge("FctMateriaal1", "sales_price_1", "costprice"), marge("FctMateriaal2", "sales_price_2", "costprice"), marge("FctMateriaal3", "sales_price_3", "costprice"))
                ' Labor carries no cost price or sales-price margins, only its norm and hourly
                ' cost.
                Case 2
                    sql = String.Format("SELECT 2 AS ArtType, id AS ArtId, ISNULL(call_id, N'') AS Code, {0} AS Omschrijving, ISNULL(CAST(unit AS nvarchar(20)), N'') AS Eenheid," & vbLf & _
                          "       ISNULL(norm, 0) AS Norm, ISNULL(labor_c_price, 0) AS Uurkost FROM TALTENIX.labor WHERE id = @id",
                          omschrijvingKolom(""))
                ' Equipment has no norm column, so Norm is returned as a constant 0 typed as float
                ' to match the other kinds.
                Case 3
                    sql = String.Format("SELECT 3 AS ArtType, id AS ArtId, ISNULL(call_id, N'') AS Code, {0} AS Omschrijving, ISNULL(CAST(unit AS nvarchar(20)), N'') AS Eenheid," & vbLf & _
                          "       costprice AS KostMaterieel, CAST(0 AS float) AS Norm, {1}, {2}," & vbLf & _
                          "       {3} FROM TALTENIX.equipment WHERE id = @id",
                          omschrijvingKolom(""), marge("FctMaterieel1", "sales_price_1", "costprice"), marge("FctMaterieel2", "sales_price_2", "costprice"), marge("FctMaterieel3", "sales_price_3", "costprice"))
                Case 4
                    sql = String.Format("SELECT 4 AS ArtType, id AS ArtId, ISNULL(call_id, N'') AS Code, {0} AS Omschrijving, ISNULL(CAST(unit AS nvarchar(20)), N'') AS Eenheid," & vbLf & _
                          "       costprice AS KostOnderaanneming, ISNULL(norm, 0) AS Norm, ISNULL(labor_c_price, 0) AS Uurkost, ISNULL(labor_id, 0) AS ArbeidId," & vbLf & _
                          "       {1}, {2}, {3}" & vbLf & _
                          "FROM TALTENIX.subcontract WHERE id = @id",
                          omschrijvingKolom(""), marge("FctOnderaanneming1", "sales_price_1", "costprice"), marge("FctOnderaanneming2", "sales_price_2", "costprice"), marge("FctOnderaanneming3", "sales_price_3", "costprice"))
                ' Two result sets. The first is the element itself. The second is its composition,
                ' where every child row is left-joined to all five tables but each join is limited
                ' to its own type. So only one alias is non-null and COALESCE picks that child's
                ' code, description and unit. Factors come from the tree row rather than being
                ' computed from sales prices.
                Case 5
                    sql = String.Format("SELECT 5 AS ArtType, id AS ArtId, ISNULL(call_id, N'') AS Code, {0} AS Omschrijving, ISNULL(CAST(unit AS nvarchar(20)), N'') AS Eenheid," & vbLf & _
                          "       costprice_material AS KostMateriaal, costprice_equipment AS KostMaterieel, costprice_subcontract AS KostOnderaanneming," & vbLf & _
                          "       ISNULL(norm, 0) AS Norm, ISNULL(labor_c_price, 0) AS Uurkost FROM TALTENIX.element WHERE id = @id;" & vbLf & _
                          "-- De samenstelling (CElement.RetrieveChildren): kostprijs van het artikel zelf, norm en uurkost uit de samenstelling." & vbLf & _
                          "SELECT t.type AS ArtType, t.child_id AS ArtId, COALESCE(m.call_id, l.call_id, e.call_id, s.call_id, x.call_id, N'') AS Code," & vbLf & _
                          "       COALESCE({1}, {2}, {3}, {4}, {5}, N'') AS Omschrijving," & vbLf & _
                          "       COALESCE(CAST(m.unit AS nvarchar(20)), CAST(l.unit AS nvarchar(20)), CAST(e.unit AS nvarchar(20)), CAST(s.unit AS nvarchar(20)), CAST(x.unit AS nvarchar(20)), N'') AS Eenheid, t.quantity AS Aantal, ISNULL(t.child_norm, 0) AS Norm," & vbLf & _
                          "       ISNULL(t.labor_c_price, 0) AS Uurkost, CAST(ISNULL(t.fl_fixed_quantity, 0) AS bit) AS Vast," & vbLf & _
                          "       CASE WHEN t.type = 1 THEN m.costprice WHEN t.type = 5 THEN x.costprice_material END AS KostMateriaal," & vbLf & _
                          "       CASE WHEN t.type = 3 THEN e.costprice WHEN t.type = 5 THEN x.costprice_equipment END AS KostMaterieel," & vbLf & _
                          "       CASE WHEN t.type = 4 THEN s.costprice WHEN t.type = 5 THEN x.costprice_subcontract END AS KostOnderaanneming," & vbLf & _
                          "       ISNULL(t.fct_material1, 0) AS FctMateriaal1, ISNULL(t.fct_material2, 0) AS FctMateriaal2, ISNULL(t.fct_material3, 0) AS FctMateriaal3," & vbLf & _
                          "       ISNULL(t.fct_equipment1, 0) AS FctMaterieel1, ISNULL(t.fct_equipment2, 0) AS FctMaterieel2, ISNULL(t.fct_equipment3, 0) AS FctMaterieel3," & vbLf & _
                          "       ISNULL(t.fct_subcontract1, 0) AS FctOnderaanneming1, ISNULL(t.fct_subcontract2, 0) AS FctOnderaanneming2, ISNULL(t.fct_subcontract3, 0) AS FctOnderaanneming3," & vbLf & _
                          "       ISNULL(COALESCE(m.labor_id, s.labor_id), 0) AS ArbeidId" & vbLf & _
                          "FROM TALTENIX.element_tree AS t" & vbLf & _
                          "LEFT JOIN TALTENIX.material AS m ON t.type = 1 AND m.id = t.child_id" & vbLf & _
                          "LEFT JOIN TALTENIX.labor AS l ON t.type = 2 AND l.id = t.child_id" & vbLf & _
                          "LEFT JOIN TALTENIX.equipment AS e ON t.type = 3 AND e.id = t.child_id" & vbLf & _
                          "LEFT JOIN TALTENIX.subcontract AS s ON t.type = 4 AND s.id = t.child_id" & vbLf & _
                          "LEFT JOIN TALTENIX.element AS x ON t.type = 5 AND x.id = t.child_id" & vbLf & _
                          "WHERE t.element_id = @id" & vbLf & _
                          "ORDER BY t.ts_crea, t.child_id",
                          omschrijvingKolom(""), omschrijvingKolom("m."), omschrijvingKolom("l."), omschrijvingKolom("e."), omschrijvingKolom("s."), omschrijvingKolom("x."))
                ' An unknown kind yields an empty list without opening a connection.
                Case Else
                    Return New List(Of ElementMiddel)
            End Select

            ' The connection stays open after the grid reader is disposed so the unit translation
            ' below can reuse it.
            Using dbc As SqlConnection = Await _db.OpenAsync()
                Dim l As New List(Of ElementMiddel)
                Using gr As SqlMapper.GridReader = Await dbc.QueryMultipleAsync(sql,
                                                                                New With {.id = id})
                    ' A missing item returns an empty list, and for kind 5 its composition is then
                    ' not read either.
                    Dim e As ElementMiddel = Await gr.ReadFirstOrDefaultAsync(Of ElementMiddel)()
                    If e Is Nothing Then Return l
                    ' The selected item is the top level of the result and always counts once; its
                    ' components follow as level 2.
                    e.Niveau = 1
                    e.Aantal = 1
                    e.IsNieuw = True
                    l.Add(e)
                    ' Only the kind 5 query returns a second result set, so the grid is read
                    ' further only then.
                    If type = 5 Then
                        ' Component quantities come from the tree row and are kept, unlike the top
                        ' item whose Aantal is forced to 1.
                        For Each kind As ElementMiddel In Await gr.ReadAsync(Of ElementMiddel)()
                            kind.Niveau = 2
                            kind.IsNieuw = True
                            l.Add(kind)
                        Next
                    End If
                End Using

                ' Eenheden vertalen naar de taal van de elementen (zie SqlArtikelen.EenhedenAsync)
                If Documenttaal.OfNederlands(taal) = 1 Then Return l
                ' The translation table is loaded once and applied to every row, converting each
                ' unit from language 1 to the requested language.
                Dim eenheden As List(Of Eenheidvertaling) = Await Documenten.SqlArtikelen.EenhedenAsync(dbc, _db.Sys, Nothing)
                For Each e As ElementMiddel In l
                    e.Eenheid = Documenttaal.VertaalEenheid(e.Eenheid, 1, taal, eenheden)
                Next
                Return l
            End Using
        End Function

        ''' <summary>
        ''' Maakt een nieuwe offerte aan voor de gegeven klant. Alles gebeurt in een transactie; bij een
        ''' sleutelconflict wordt het geheel herhaald.
        ''' </summary>
        Public Async Function NieuwAsync(klantId As Integer, omschrijving As String, opties As NieuweOfferteOpties) As Task(Of String) Implements IOffertes.NieuwAsync
            ' Missing options fall back to a default instance so later property reads need no null
            ' checks.
            opties = If(opties, New NieuweOfferteOpties)
            ' Up to five attempts, each with its own connection and transaction, so a rolled-back
            ' attempt leaves nothing behind for the next.
            For poging As Integer = 1 To 5
                Using dbc As SqlConnection = Await _db.OpenAsync()
                    Using trn As SqlTransaction = dbc.BeginTransaction()
                        Try
                            ' A null description becomes an empty string and surrounding spaces
                            ' are removed before storing.
                            Dim nummer As String = Await NieuwInTransactieAsync(dbc, trn, klantId, If(omschrijving, "").Trim(), opties)
                            ' Commit happens only after all three inserts succeed; the number is
                            ' returned only after the commit.
                            trn.Commit()
                            Return nummer
                        Catch ex As Exception When Nummering.IsSleutelconflict(ex) AndAlso poging < 5
                            trn.Rollback()
                        End Try
                    End Using
                End Using
            Next
            Throw New InvalidOperationException("Geen vrij offertenummer gevonden; probeer opnieuw.")
        End Function

        ''' <summary>
        ''' Maakt binnen de transactie een nieuwe offerte aan met de gegevens van de klant en de
        ''' gekozen prijsopties, haar rekengegevens en een eerste titel, en geeft het nummer terug: het volgende na het hoogste, of het jaar
        ''' gevolgd door 000001 voor de eerste.
        ''' </summary>
        Private Async Function NieuwInTransactieAsync(conn As SqlConnection, tr As SqlTransaction, klantId As Integer, omschrijving As String, opties As NieuweOfferteOpties) As Task(Of String)
            ' The client row is read inside the transaction. Nulls become empty strings or 0, and
            ' a null or 0 language becomes 1, so every insert parameter has a value.
            Dim k = Await conn.QuerySingleOrDefaultAsync(Of KlantRij)("
SELECT ISNULL(ref, N'') AS Ref, ISNULL(name, N'') AS Naam, ISNULL(title, N'') AS Titel, ISNULL(street, N'') AS Straat, ISNULL(zipcode, N'') AS Postcode,
       ISNULL(city, N'') AS Gemeente, ISNULL(currency, 0) AS Munt, ISNULL(vat, N'') AS Btw, ISNULL(tel1, N'') AS Tel, ISNULL(fax, N'') AS Fax,
       ISNULL(vat_type, 0) AS BtwType, ISNULL(vat_code, 0) AS BtwCode, ISNULL(NULLIF([language], 0), 1) AS Taal
FROM TALTENIX.relation WHERE id = @klantId", New With {klantId}, tr)
            If k Is Nothing Then Throw New InvalidOperationException("De klant bestaat niet (meer).")
            ' UPDLOCK with HOLDLOCK holds the key range until the commit, so a second new quote waits for this number.
            Dim vorige = Await conn.ExecuteScalarAsync(Of String)("SELECT MAX(id) FROM TALTENIX.estimate WITH (UPDLOCK, HOLDLOCK)", transaction:=tr)
            ' An empty quote table starts at the current four-digit year followed by 000001;
            ' otherwise the number is derived from the trimmed highest existing id.
            Dim id = If(String.IsNullOrWhiteSpace(vorige), Date.Today.ToString("yyyy") & "000001", DocumentNummer.Volgende(vorige.Trim(), Date.MinValue))
            ' One batch inserts the quote header (status 0, active), an empty calculation row with
            ' hourly cost 0 and labor 0, and a first item with sequence 0 and title T. That item
            ' carries the client's VAT code.
            Await conn.ExecuteAsync("
INSERT INTO TALTENIX.estimate (id, [date], descr, relation_id, relation_ref, name, title, street, zipcode, city, currency, vat, tel, fax, vat_type, vat_code, [language],
    status, fl_active, fl_apply_salesprice, standard_salesprice, fl_apply_pricetype_relation, fl_lock_price, fl_print_pics, ts_crea, user_crea, ts_modif, user_modif)
VALUES (@id, CAST(GETDATE() AS date), @descr, @klantId, @Ref, @Naam, @Titel, @Straat, @Postcode, @Gemeente, @Munt, @Btw, @Tel, @Fax, @BtwType, @BtwCode, @Taal,
    0, 1, @verkoopprijs, @standaard, @prijstype, @vergrendelen, @fotos, GETDATE(), @wie, GETDATE(), @wie);
INSERT INTO TALTENIX.estimate_calculation (estimate_id, labor_c_price, labor_id, ts_crea, user_crea) VALUES (@id, 0, 0, GETDATE(), @wie);
INSERT INTO TALTENIX.estimate_item (estimate_id, seq_nr, title, descr, quantity, fl_approved, fl_print, vat_code, ts_crea, user_crea) VALUES (@id, 0, N'T', N'', 1, 1, 1, @BtwCode, GETDATE(), @wie)",
                New With {id, .descr = Kort(omschrijving, 100), klantId, k.Ref, k.Naam, k.Titel, k.Straat, k.Postcode, k.Gemeente, k.Munt, k.Btw, k.Tel, k.Fax,
                          k.BtwType, k.BtwCode, k.Taal, .verkoopprijs = opties.Verkoopprijs <> 0, .standaard = opties.Verkoopprijs, .prijstype = opties.PrijstypeKlant,
                          .vergrendelen = opties.PrijsVergrendelen, .fotos = opties.FotosAfdrukken, .wie = Kort(If(GebruikerNaam <> "", GebruikerNaam, _db.Gebruiker), 30)}, tr)
            ' The number is returned uncommitted; NieuwAsync commits or rolls back around it.
            Return id
        End Function

    End Class

End Namespace
