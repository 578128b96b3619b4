' Reads one record of a given kind from the table its definition names, and supplies the helpers
' that clean, convert and extend record values on their way to and from the database. HaalAsync
' looks up the definition, fetches the table's column schema, and lets Gelezen pick the columns
' the current user may see. It then selects those columns plus the create and modify metadata.
' NaarApp turns each value into its application form according to the column's SQL type.
' Opgekuist, AanvullingBijWijzigen, NaarDb, Param and LegeWaarde prepare values and SET clauses
' for writing, while ArtikelSql and Opslag derive price margins.
Imports System.Collections.Concurrent
Imports System.Globalization
Imports PrivoNix.Beheer
Imports Dapper

Namespace Beheer

	''' <summary>
	''' Algemene beheer-DAO. Leest/schrijft fiches op basis van <see cref="BeheerDefinities"/>.
	''' </summary>
	Partial Public Class SqlBeheer
		Implements IBeheer

		Private ReadOnly _db As TaltenixDatabase
		''' <summary>
		''' Keys compare without regard to case. Each value maps a column name to its SQL type name
		''' and length, the same shape SchemaAsync returns.
		''' </summary>
		Private ReadOnly _schema As New ConcurrentDictionary(Of String, Dictionary(Of String, (Type As String, Lengte As Integer)))(StringComparer.OrdinalIgnoreCase)

		''' <summary>
		''' Type number that Opslag answers with an all-zero array and ArtikelSql covers in its Case
		''' Else.
		''' </summary>
		Private Const Element As Integer = 5

		''' <summary>
		''' Property names match the column aliases produced by ArtikelSql, so a row from those
		''' queries maps onto it by name.
		''' </summary>
		Private Class ArtikelWaarden
			Public Property Kost As Double
			Public Property Loonkost As Double
			Public Property Norm As Double
			Public Property Vk1 As Double
			Public Property Vk2 As Double
			Public Property Vk3 As Double
		End Class

		Private Shared ReadOnly NL As CultureInfo = CultureInfo.GetCultureInfo("nl-BE")

		''' <summary>
		''' Null and DBNull give an empty string. Amounts use nl-BE separators with a true minus
		''' sign, so 1234.5 becomes "€ 1.234,50" and -1234.5 becomes "−€ 1.234,50". Other values are
		''' converted with nl-BE and trimmed.
		''' </summary>
		Private Shared Function Toon(v As Object, bedrag As Boolean) As String
			If v Is Nothing OrElse TypeOf v Is DBNull Then
				Return ""
			ElseIf bedrag Then
				Return Convert.ToDouble(v, CultureInfo.InvariantCulture).ToString("€ #,##0.00;−€ #,##0.00;€ 0.00", NL)
			Else
				Return Convert.ToString(v, NL).Trim
			End If
		End Function

		Public Sub New(db As TaltenixDatabase)
			_db = db
		End Sub

		''' <summary>Geeft een string terug met LIKE-wildcards uitgeschakeld, zodat de naam zelf gezocht wordt.</summary>
		Private Shared Function Patroon(s As String) As String
			' "[" must be replaced first, or the brackets added around % and _ would be escaped
			' again; "50%_a" becomes "50[%][_]a".
			Return s.Replace("[", "[[]").Replace("%", "[%]").Replace("_", "[_]")
		End Function

		''' <summary>De te lezen kolomnamen: alle velden die de gebruiker zien mag, zonder dubbels; bij elementen ook fl_has_children, bij relaties ook type_id.</summary>
		Private Shared Function Gelezen(d As BeheerDefinitie, schema As Dictionary(Of String, (Type As String, Lengte As Integer)), geenKost As Boolean) As List(Of String)
			' A field is kept only if all three checks pass: it is not a cost field or costs are
			' shown, it needs no superuser or the user is one, and it needs no admin or the user
			' is one.
			Dim k = d.Velden.Where(Function(v) ((Not v.Kost OrElse Not geenKost) AndAlso (Not v.SuperGebruikerVereist OrElse GebruikerssessieBeheerder.Huidige.SuperGebruiker)) AndAlso (Not v.AdminVereist OrElse GebruikerssessieBeheerder.Huidige.Admin)).Select(Function(v) v.Kolom).ToList
			If d.Soort = BeheerSoort.Element Then k.Add("fl_has_children")
			If d.Soort = BeheerSoort.Relatie Then k.Add("type_id")
			' Duplicates are dropped case-insensitively. Columns the table lacks are silently left
			' out, including the added flag or type column.
			Return k.Distinct(StringComparer.OrdinalIgnoreCase).Where(Function(kol) schema.ContainsKey(kol)).ToList
		End Function

		''' <summary>
		''' A field counts when no group type is given (0), when it lists no types, or when it lists
		''' this one. For example, VoorTypes {1, 3} with groepType 2 gives False.
		''' </summary>
		Private Shared Function Telt(v As BeheerVeld, groepType As Integer) As Boolean
			Return groepType = 0 OrElse v.VoorTypes.Length = 0 OrElse v.VoorTypes.Contains(groepType)
		End Function

		''' <summary>Kuist de opgegeven fiche op: trimmen, hoofdletters indien opgelegd, en afkappen op de database-lengte.</summary>
		Private Shared Function Opgekuist(d As BeheerDefinitie, schema As Dictionary(Of String, (Type As String, Lengte As Integer)), f As BeheerFiche) As BeheerFiche
			' Builds a new record, so the input is left untouched; only Id and GewijzigdOp are
			' carried over besides the values.
			Dim fiche As New BeheerFiche With {.Id = f.Id, .GewijzigdOp = f.GewijzigdOp}
			For Each kvp In f.Waarden
				Dim v = kvp.Value
				If TypeOf v Is String Then
					Dim tekst = CStr(v).Trim
					' Veld may return Nothing for a key without a definition; such text is still
					' trimmed and truncated, just not upper-cased.
					Dim veld = d.Veld(kvp.Key)
					Dim vorm As (Type As String, Lengte As Integer)
					If veld IsNot Nothing AndAlso veld.Hoofdletters Then tekst = tekst.ToUpperInvariant
					vorm = Nothing
					' Truncation happens only when the schema gives a positive length. With length
					' 10, "  abcdefghijkl " trims to 12 characters and is cut to "abcdefghij".
					' Non-string values are copied unchanged.
					If schema.TryGetValue(kvp.Key, vorm) AndAlso vorm.Lengte > 0 AndAlso tekst.Length > vorm.Lengte Then tekst = tekst.Substring(0, vorm.Lengte)
					v = tekst
				End If
				fiche.Waarden(kvp.Key) = v
			Next
			Return fiche
		End Function

		''' <summary>Voegt soortspecifieke velden toe aan het setlijstje: datum (materialen) en talen-omschrijvingen (valuta).</summary>
		Private Shared Sub AanvullingBijWijzigen(d As BeheerDefinitie, f As BeheerFiche, sets As List(Of String), p As DynamicParameters)
			Select Case d.Soort
				Case BeheerSoort.Materiaal
					' The date moves to today only if norm, a sales price, or (when given) the
					' cost differs after rounding to 4 decimals, with a stored NULL counting as 0.
					' A stored norm of 1.23451 against a new 1.2345 is therefore no change.
					sets.Add("[date] = CASE WHEN (@pk IS NOT NULL AND ROUND(ISNULL(costprice, 0), 4) <> ROUND(@pk, 4)) OR ROUND(ISNULL(norm, 0), 4) <> ROUND(@pn, 4)" & vbLf &
							 "  OR ROUND(ISNULL(sales_price_1, 0), 4) <> ROUND(@pv1, 4) OR ROUND(ISNULL(sales_price_2, 0), 4) <> ROUND(@pv2, 4) OR ROUND(ISNULL(sales_price_3, 0), 4) <> ROUND(@pv3, 4)" & vbLf &
							 "  THEN CAST(GETDATE() AS date) ELSE [date] END")
					' Without a costprice value, @pk is a typed NULL, which makes the CASE skip
					' the cost comparison.
					p.Add("pk", If(f.Waarden.ContainsKey("costprice"), f.Getal("costprice"), CType(Nothing, Double?)), DbType.Double)
					p.Add("pn", f.Getal("norm"))
					p.Add("pv1", f.Getal("sales_price_1"))
					p.Add("pv2", f.Getal("sales_price_2"))
					p.Add("pv3", f.Getal("sales_price_3"))
				Case BeheerSoort.Valuta
					VulTalenAan(sets, p, f.Tekst("descr_l1"))
			End Select
		End Sub

		Private Shared Sub VulTalenAan(sets As List(Of String), p As DynamicParameters, omschrijving As String)
			For Each kolom In {"descr_l2", "descr_l3", "descr_l4"}
				sets.Add($"[{kolom}] = CASE WHEN ISNULL([{kolom}], N'') = N'' THEN @omschr ELSE [{kolom}] END")
			Next
			p.Add("omschr", omschrijving)
		End Sub

		''' <summary>
		''' One-based: Choose(2, "a", "b", "c") gives "b", while 0 or a value past the end gives
		''' Nothing.
		''' </summary>
		Private Shared Function Choose(i As Integer, ParamArray namen() As String) As String
			If i < 1 OrElse i > namen.Length Then Return Nothing
			Return namen(i - 1)
		End Function

		Friend Shared Function IsTekst(type As String) As Boolean
			' Any type ending in "char" counts (char, varchar, nchar, nvarchar), plus text and
			' ntext.
			Return type.EndsWith("char", StringComparison.OrdinalIgnoreCase) OrElse type.Equals("ntext", StringComparison.OrdinalIgnoreCase) OrElse type.Equals("text", StringComparison.OrdinalIgnoreCase)
		End Function

		Friend Shared Function IsGeheel(type As String) As Boolean
			Return {"int", "smallint", "tinyint", "bigint"}.Contains(type.ToLowerInvariant)
		End Function

		''' <summary>
		''' Null becomes a non-null default per type ("" , False, 0 or 0.0), except date types,
		''' which stay Nothing. A Date value is returned as is whatever the type; any other
		''' non-integer type becomes Double.
		''' </summary>
		Friend Shared Function NaarApp(v As Object, type As String) As Object
			If v Is Nothing OrElse TypeOf v Is DBNull Then
				If IsTekst(type) Then
					Return ""
				ElseIf type = "bit" Then
					Return False
				ElseIf type.Contains("date") Then
					Return Nothing
				Else
					Return If(IsGeheel(type), CObj(0), CObj(0.0))
				End If
			ElseIf IsTekst(type) Then
				Return Convert.ToString(v, CultureInfo.InvariantCulture).Trim
			ElseIf type = "bit" Then
				Return Convert.ToBoolean(v)
			ElseIf TypeOf v Is Date Then
				Return v
			ElseIf IsGeheel(type) Then
				Return Convert.ToInt32(v)
			Else
				Return Convert.ToDouble(v, CultureInfo.InvariantCulture)
			End If
		End Function

		''' <summary>
		''' Counterpart of NaarApp. Null text becomes "", null bit becomes False, and non-Date
		''' values for date types become DBNull. For numbers, null or "" becomes 0.
		''' </summary>
		Friend Shared Function NaarDb(v As Object, type As String) As Object
			If IsTekst(type) Then
				Return If(v Is Nothing, "", Convert.ToString(v, CultureInfo.InvariantCulture))
			ElseIf type = "bit" Then
				Return v IsNot Nothing AndAlso Convert.ToBoolean(v)
			ElseIf type.Contains("date") Then
				Return If(TypeOf v Is Date, v, DBNull.Value)
			Else
				If v Is Nothing OrElse (TypeOf v Is String AndAlso CStr(v) = "") Then v = 0
				If IsGeheel(type) Then
					' Goes through Double so strings like "2.5" parse; CInt then rounds half to
					' even, so 2.5 gives 2 and 3.5 gives 4.
					Return CInt(Convert.ToDouble(v, CultureInfo.InvariantCulture))
				ElseIf type = "real" Then
					Return Convert.ToSingle(v, CultureInfo.InvariantCulture)
				Else
					Return Convert.ToDouble(v, CultureInfo.InvariantCulture)
				End If
			End If
		End Function

		''' <summary>
		''' A null is added with an explicit DbType so the provider still has a type for it; other
		''' values let Dapper infer the type.
		''' </summary>
		Friend Shared Sub Param(p As DynamicParameters, naam As String, v As Object)
			If v Is Nothing OrElse TypeOf v Is DBNull Then
				p.Add(naam, Nothing, DbType.DateTime)
				Return
			End If
			p.Add(naam, v)
		End Sub

		''' <summary>
		''' Date, timestamp, binary and uniqueidentifier columns get DBNull. Real gets a Single
		''' zero, matching what NaarDb produces for that type.
		''' </summary>
		Friend Shared Function LegeWaarde(type As String) As Object
			If IsTekst(type) Then
				Return ""
			ElseIf type = "bit" Then
				Return False
			ElseIf type.Contains("date") OrElse type = "timestamp" OrElse type = "image" OrElse type = "varbinary" OrElse type = "uniqueidentifier" Then
				Return DBNull.Value
			ElseIf IsGeheel(type) Then
				Return 0
			ElseIf type = "real" Then
				Return 0.0F
			Else
				Return 0.0
			End If
		End Function

		Private Shared Function AlsDatum(v As Object) As Date?
			If Not TypeOf v Is Date Then Return Nothing
			Return DirectCast(v, Date)
		End Function

		Private Shared Function AlsTekst(v As Object) As String
			If v IsNot Nothing AndAlso Not TypeOf v Is DBNull Then Return Convert.ToString(v).Trim
			Return ""
		End Function

		''' <summary>
		''' For type 1, each sales price adds norm times the joined labor price. For example,
		''' sales_price_1 10, norm 2 and labor price 15 give Vk1 = 40. The join only matches when
		''' norm is nonzero.
		''' </summary>
		Private Shared Function ArtikelSql(type As Integer) As String
			Select Case type
				Case 1
					Return vbCrLf & "SELECT ISNULL(m.costprice, 0) AS Kost, ISNULL(m.labor_c_price, 0) AS Loonkost, ISNULL(m.norm, 0) AS Norm," & vbCrLf &
						   "       ISNULL(m.sales_price_1, 0) + ISNULL(m.norm, 0) * ISNULL(l.sales_price_1, 0) AS Vk1," & vbCrLf &
						   "       ISNULL(m.sales_price_2, 0) + ISNULL(m.norm, 0) * ISNULL(l.sales_price_2, 0) AS Vk2," & vbCrLf &
						   "       ISNULL(m.sales_price_3, 0) + ISNULL(m.norm, 0) * ISNULL(l.sales_price_3, 0) AS Vk3" & vbCrLf &
						   "FROM TALTENIX.material AS m LEFT JOIN TALTENIX.labor AS l ON l.id = m.labor_id AND ISNULL(m.norm, 0) <> 0" & vbCrLf &
						   "WHERE m.id = @id"
				Case 2
					Return "SELECT 0.0 AS Kost, ISNULL(labor_c_price, 0) AS Loonkost, ISNULL(norm, 0) AS Norm, ISNULL(sales_price_1, 0) AS Vk1, ISNULL(sales_price_2, 0) AS Vk2, ISNULL(sales_price_3, 0) AS Vk3 FROM TALTENIX.labor WHERE id = @id"
				Case 3
					Return "SELECT ISNULL(costprice, 0) AS Kost, 0.0 AS Loonkost, 0.0 AS Norm, ISNULL(sales_price_1, 0) AS Vk1, ISNULL(sales_price_2, 0) AS Vk2, ISNULL(sales_price_3, 0) AS Vk3 FROM TALTENIX.equipment WHERE id = @id"
				Case 4
					Return "SELECT ISNULL(costprice, 0) AS Kost, ISNULL(labor_c_price, 0) AS Loonkost, ISNULL(norm, 0) AS Norm, ISNULL(sales_price_1, 0) AS Vk1, ISNULL(sales_price_2, 0) AS Vk2, ISNULL(sales_price_3, 0) AS Vk3 FROM TALTENIX.subcontract WHERE id = @id"
				Case Else
					Return "SELECT ISNULL(costprice, 0) AS Kost, ISNULL(labor_c_price, 0) AS Loonkost, ISNULL(norm, 0) AS Norm, ISNULL(sales_price_1, 0) AS Vk1, ISNULL(sales_price_2, 0) AS Vk2, ISNULL(sales_price_3, 0) AS Vk3 FROM TALTENIX.element WHERE id = @id"
			End Select
		End Function

		''' <summary>
		''' Twelve slots, three per type, starting at (type - 1) * 3. The base is norm times labor
		''' cost for type 2 and cost otherwise, and a zero base leaves all zeros instead of
		''' dividing. Type 3 with cost 80 and Vk1 100 puts 25 in slot 6.
		''' </summary>
		Private Shared Function Opslag(type As Integer, kost As Double, norm As Double, loonkost As Double, vk() As Double) As Double()
			Dim opslagen(11) As Double
			If type = Element Then Return opslagen
			Dim basis = If(type = 2, norm * loonkost, kost)
			If basis = 0 Then Return opslagen
			Dim start = (type - 1) * 3
			For j = 0 To 2
				opslagen(start + j) = (vk(j) - basis) / basis * 100
			Next
			Return opslagen
		End Function

		Private Shared Function Fout(id As Integer, tekst As String) As PrivoNix.Relaties.BewaarResultaat
			Return New PrivoNix.Relaties.BewaarResultaat With {.Id = id, .Fout = tekst}
		End Function

		Private Function ColumnSql(k As BeheerLijstKolom, i As Integer) As String
			' Hidden cost columns are selected as NULL so their values never leave the database;
			' with i = 3 this gives "NULL AS x3".
			Return String.Format("{0} AS x{1}", If(k.Kost AndAlso _db.KostprijzenVerborgen, "NULL", k.Sql), i)
		End Function

		''' <summary>
		''' Returns Nothing when no row has this id.
		''' </summary>
		Public Async Function HaalAsync(soort As BeheerSoort, id As Integer) As Task(Of BeheerFiche) Implements IBeheer.HaalAsync
			Dim d = BeheerDefinities.Van(soort)
			Dim schema = Await SchemaAsync(d.Tabel)
			Dim kolommen = Gelezen(d, schema, _db.KostprijzenVerborgen)
			Dim sql = String.Format("SELECT id, ts_crea, user_crea, ts_modif, user_modif, {0} FROM {1} WHERE id = @id", String.Join(", ", kolommen.Select(Function(k) "[" & k & "]")), d.Tabel)
			Using cn = Await _db.OpenAsync(Nothing)
				' Dapper's dynamic rows implement IDictionary(Of String, Object), which allows
				' lookup by column name.
				Dim rij = DirectCast(Await cn.QueryFirstOrDefaultAsync(sql, New With {.id = id}), IDictionary(Of String, Object))
				If rij Is Nothing Then Return Nothing
				Dim fiche As New BeheerFiche With {
					.Id = id,
					.AangemaaktOp = AlsDatum(rij("ts_crea")),
					.AangemaaktDoor = AlsTekst(rij("user_crea")),
					.GewijzigdOp = AlsDatum(rij("ts_modif")),
					.GewijzigdDoor = AlsTekst(rij("user_modif"))}
				For Each k In kolommen
					' schema(k) cannot fail here, because Gelezen kept only columns present in the
					' schema.
					fiche.Waarden(k) = NaarApp(rij(k), schema(k).Type)
				Next
				Return fiche
			End Using
		End Function

	End Class

End Namespace
