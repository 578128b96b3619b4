Imports System.Threading
Imports PrivoNix.Beheer
Imports PrivoNix.Relaties
Imports Dapper

Namespace Beheer
  Partial Public Class SqlBeheer
    Implements IBeheer

    ''' <summary>
    ''' Zoekt elementkandidaten voor de ontvangen tekst (het inputveld): op het begin van de code (call_id, en bij materiaal, materieel en elementen ook call_id2)
    ''' of op de woorden van de omschrijving (descr_l1 bevat elk woord, tot 5 termen).
    ''' Gezocht wordt in materiaal, arbeid, materieel, onderaanneming en elementen.
    ''' </summary>
    ''' <remarks>
    ''' Per soort en zoekwijze hoogstens 8 resultaten; dubbels vallen weg en het resultaat is gesorteerd op soort en code.
    ''' </remarks>
    ''' <param name="tekst">Ruwe invoertekst uit drop-down</param>
    ''' <param name="annuleer">Token waarmee de oproeper de zoekopdracht kan annuleren.</param>
    Public Async Function ElementKandidatenAsync(tekst As String, Optional annuleer As CancellationToken = Nothing) As Task(Of List(Of ElementKandidaat)) Implements IBeheer.ElementKandidatenAsync
      Dim term = (If(tekst, String.Empty)).Trim()
      ' Null or blank input returns an empty list without opening a connection.
      If term = String.Empty Then
        Return New List(Of ElementKandidaat)
      End If

      Dim parameters As DynamicParameters = New DynamicParameters()
      parameters.Add("begin", Patroon(term) & "%")
      Dim woorden = term.Split({" "c}, StringSplitOptions.RemoveEmptyEntries).Take(5).ToList()
      For i = 0 To woorden.Count - 1
        parameters.Add("w" & i, "%" & Patroon(woorden(i)) & "%")
      Next
      ' Every word must appear in the description. The term is trimmed and non-empty here, so
      ' there is at least one word and this condition is never empty.
      Dim whereMetTermen = String.Join(" AND ", woorden.Select(Function(w, i) $"x.descr_l1 LIKE @w{i}"))

      Dim selecties As New List(Of String)
      For Each soort As (type As Integer, tabel As String, kost As String, call_id2 As Boolean) In {
          (1, "TALTENIX.material", "ISNULL(x.costprice, 0)", True),
          (2, "TALTENIX.labor", "ISNULL(x.labor_c_price, 0) * ISNULL(x.norm, 0)", False),
          (3, "TALTENIX.equipment", "ISNULL(x.costprice, 0)", True),
          (4, "TALTENIX.subcontract", "ISNULL(x.costprice, 0)", False),
          (5, "TALTENIX.element", "ISNULL(x.costprice, 0)", True)
          }
        ' Labour has no cost price; its cost is rate times norm, e.g. 40 × 0.5 = 20. Unit is
        ' converted to nvarchar so every UNION member has the same column types.
        Dim kolommen = $"{soort.type} AS Type, x.id AS Id, ISNULL(x.call_id, N'') AS Code, ISNULL(x.descr_l1, N'') AS Omschrijving, ISNULL(CONVERT(nvarchar(10), x.unit), N'') AS Eenheid, {soort.kost} AS Kostprijs"
        ' The TOP (8) query sits in a derived table so it can keep its own ORDER BY inside the
        ' UNION ALL.
        selecties.Add($"SELECT * FROM (SELECT TOP (8) {kolommen} FROM {soort.tabel} AS x WHERE x.call_id LIKE @begin ORDER BY x.call_id) AS a{soort.type}")
        If soort.call_id2 Then
          selecties.Add($"SELECT * FROM (SELECT TOP (8) {kolommen} FROM {soort.tabel} AS x WHERE x.call_id2 LIKE @begin ORDER BY x.call_id) AS b{soort.type}")
        End If
        ' This query has no ORDER BY, so which 8 matches are returned is not fixed.
        selecties.Add($"SELECT * FROM (SELECT TOP (8) {kolommen} FROM {soort.tabel} AS x WHERE {whereMetTermen}) AS c{soort.type}")
      Next

      ' One subquery per code, code2 and word search per kind gives 13 subqueries and at most 104
      ' rows. DISTINCT merges an item found by both its code and its words into one row.
      Dim sql As String = "SELECT DISTINCT * FROM (" & String.Join(" UNION ALL ", selecties) & ") AS k ORDER BY Type, Code"

      Using con = Await _db.OpenAsync(annuleer)
        Dim elementen = Await con.QueryAsync(Of ElementKandidaat)(New CommandDefinition(sql, parameters, commandTimeout:=60, cancellationToken:=annuleer))
        Dim resultaat = elementen.ToList()
        For Each r In resultaat
          r.TypeNaam = BeheerDefinities.TypeNaam(r.Type)
          ' The code is trimmed only after SQL has sorted on it.
          r.Code = r.Code.Trim()
        Next
        Return resultaat
      End Using
    End Function

    ''' <summary>
    ''' Voegt een artikel toe aan een element als kindobject, en breidt zo de techn. fiche van 'elementId' uit.
    ''' </summary>
    ''' <remarks>
    ''' Verboden:
    ''' * een element invoegen in zichzelf.
    ''' * een artikel (key = type + id) dat al in de samenstelling staat een tweede keer invoeren (dan moet het aantal daar aangepast worden).
    ''' * een element invoegen dat zelf elementen bevat, of een element invoegen in een element dat zelf al in een ander element zit (één niveau).
    ''' </remarks>
    Public Async Function LijnToevoegenAsync(elementId As Integer, type As Integer, id As Integer, aantal As Double) As Task(Of BewaarResultaat) Implements IBeheer.LijnToevoegenAsync
      ' Kinds 1 to 5 are the same kinds the candidate search returns.
      If type < 1 OrElse type > 5 Then Return SqlBeheer.Fout(elementId, "Onbekende soort.")
      If type = Element AndAlso id = elementId Then Return SqlBeheer.Fout(elementId, "Een element kan niet in zichzelf.")

      Using con = Await _db.OpenAsync(CancellationToken.None)
        Dim parameters = New With {.elementId = elementId, .type = type, .id = id}
        ' Type and id together form the key, so the same id under another kind is not a duplicate.
        If Await con.ExecuteScalarAsync(Of Integer)("SELECT COUNT(*) FROM TALTENIX.element_tree WHERE element_id = @elementId AND child_id = @id AND type = @type", parameters) > 0 Then Return SqlBeheer.Fout(elementId, "Dat staat al in de samenstelling; pas daar het aantal aan.")

        If type = Element Then
          ' The element being added must not contain elements itself.
          If Await con.ExecuteScalarAsync(Of Integer)("SELECT COUNT(*) FROM TALTENIX.element_tree WHERE element_id = @id AND type = 5", parameters) > 0 Then Return SqlBeheer.Fout(elementId, "Dat element bevat zelf elementen. TALTENIX laat maar één niveau toe: enkel elementen met materiaal, arbeid, materieel of onderaanneming.")

          ' The receiving element must not itself be a child of another element.
          If Await con.ExecuteScalarAsync(Of Integer)("SELECT COUNT(*) FROM TALTENIX.element_tree WHERE child_id = @elementId AND type = 5", parameters) > 0 Then Return SqlBeheer.Fout(elementId, "Dit element zit zelf al in een ander element; daaronder kunnen geen elementen meer (één niveau, zoals in TALTENIX).")
        End If

        Dim sql = SqlBeheer.ArtikelSql(type)
        Dim artikel = Await con.QueryFirstOrDefaultAsync(Of ArtikelWaarden)(sql, parameters)
        If artikel Is Nothing Then Return SqlBeheer.Fout(elementId, "Dat artikel bestaat niet (meer).")
        ' Twelve markups in four groups of three: material (0–2), labour (3–5), equipment (6–8)
        ' and subcontracting (9–11).
        Dim opslag = SqlBeheer.Opslag(type, artikel.Kost, artikel.Norm, artikel.Loonkost, {artikel.Vk1, artikel.Vk2, artikel.Vk3})

        Using tx = con.BeginTransaction()
          Await con.ExecuteAsync("
INSERT INTO TALTENIX.element_tree (element_id, child_id, type, quantity, child_norm, labor_c_price, costprice, fl_fixed_quantity,
    sales_price_1, sales_price_2, sales_price_3,
    fct_material1, fct_material2, fct_material3, fct_labor1, fct_labor2, fct_labor3,
    fct_equipment1, fct_equipment2, fct_equipment3, fct_subcontract1, fct_subcontract2, fct_subcontract3,
    ts_crea, user_crea, ts_modif, user_modif)
VALUES (@elementId, @id, @type, @aantal, @norm, @loonkost, @kost, 0, @vk1, @vk2, @vk3,
    @m1, @m2, @m3, @l1, @l2, @l3, @e1, @e2, @e3, @s1, @s2, @s3,
    GETDATE(), @gebruiker, GETDATE(), @gebruiker)", New With {.elementId = elementId, .id = id, .type = type, .aantal = aantal,
                                                              .Norm = artikel.Norm, .Loonkost = artikel.Loonkost, .Kost = artikel.Kost,
                                                              .Vk1 = artikel.Vk1, .Vk2 = artikel.Vk2, .Vk3 = artikel.Vk3,
                                                              .m1 = opslag(0), .m2 = opslag(1), .m3 = opslag(2),
                                                              .l1 = opslag(3), .l2 = opslag(4), .l3 = opslag(5),
                                                              .e1 = opslag(6), .e2 = opslag(7), .e3 = opslag(8),
                                                              .s1 = opslag(9), .s2 = opslag(10), .s3 = opslag(11),
                                                              .gebruiker = _db.Gebruiker}, tx)
          ' This runs inside the same transaction, so it sees the new line. If it fails, the line
          ' is not committed.
          Await HerberekenAsync(con, tx, elementId)
          tx.Commit()
        End Using
      End Using

      Return New BewaarResultaat With {.Id = elementId}
    End Function

  End Class
End Namespace
