' Loads the option lists for the management screens, and the groups for one type, from SQL Server
' through Dapper. KeuzelijstenAsync sends one batch of twelve SELECT statements over a single
' connection and reads the result sets back in the same order. It stores the first eleven under
' fixed names and the last as the default VAT code. GroepenAsync runs one parameterized query. The
' SELECT order and the names array must stay in step.
Imports PrivoNix.Beheer
Imports PrivoNix.Relaties
Imports Dapper


Namespace Beheer
	Partial Public Class SqlBeheer
		Implements IBeheer

#Region "Keuzelijsten"

	''' <summary>Lijsten met keuze opties.</summary>
	''' <remarks>
	''' <para>Dit omvat alle beheer definities met een keuzelijst en die geen groep zijn.</para>
	''' </remarks>
	Public Async Function KeuzelijstenAsync() As Threading.Tasks.Task(Of BeheerKeuzelijsten) Implements IBeheer.KeuzelijstenAsync

		' The sys prefix is pasted into the SQL text for the system tables, while the other tables
		' use a fixed schema.
		Dim sys As String = _db.Sys

#Region "SQL"

		' VAT text joins the id and the percentage formatted with '0.##', so id 2 at 21 shows as
		' "2  –  21 %", and 9.50 shows as 9.5. A NULL percentage shows as 0. The last query turns
		' a vat_code of 0 or NULL into 1.
		Dim sql As String = $"
SELECT id AS Waarde, CAST(id AS nvarchar(10)) + N'  –  ' + FORMAT(ISNULL(percentage, 0), N'0.##') + N' %' AS Tekst FROM {sys}vat_code ORDER BY id;
SELECT value AS Waarde, LTRIM(RTRIM(descr_l1)) AS Tekst FROM {sys}code WHERE code = 1 AND ISNULL(descr_l1, N'') <> N'' ORDER BY value;
SELECT value AS Waarde, LTRIM(RTRIM(descr_l1)) AS Tekst FROM {sys}code WHERE code = 16 AND ISNULL(descr_l1, N'') <> N'' ORDER BY descr_l1;
SELECT value AS Waarde, LTRIM(RTRIM(descr_l1)) AS Tekst FROM {sys}code WHERE code = 66 AND ISNULL(descr_l1, N'') <> N'' ORDER BY descr_l1;
SELECT value AS Waarde, LTRIM(RTRIM(descr_l1)) AS Tekst FROM {sys}code WHERE code = 29 AND ISNULL(descr_l1, N'') <> N'' ORDER BY value;
SELECT value AS Waarde, LTRIM(RTRIM(descr_l1)) AS Tekst FROM {sys}code WHERE code = 3 ORDER BY value;
SELECT id AS Waarde, LTRIM(RTRIM(name)) AS Tekst FROM TALTENIX.relation WHERE tp_supplier = 1 AND ISNULL(archive, 0) = 0 ORDER BY name;
SELECT id AS Waarde, LTRIM(RTRIM(ISNULL(call_id, N''))) + N'  ' + ISNULL(descr_l1, N'') AS Tekst FROM TALTENIX.labor ORDER BY call_id;
SELECT id AS Waarde, LTRIM(RTRIM(vendor)) AS Tekst FROM TALTENIX.vendor WHERE ISNULL(vendor, N'') <> N'' ORDER BY vendor;
SELECT id AS Waarde, LTRIM(RTRIM(name)) AS Tekst FROM TALTENIX.employee WHERE ISNULL(fl_active, 1) = 1 ORDER BY name;
SELECT id AS Waarde, LTRIM(RTRIM(ISNULL(call_id, N''))) + N'  ' + ISNULL(descr_l1, N'') AS Tekst FROM TALTENIX.[catalog] ORDER BY call_id;
SELECT ISNULL(NULLIF(vat_code, 0), 1) FROM {sys}[system];"

#End Region

		Using conn As Microsoft.Data.SqlClient.SqlConnection = Await _db.OpenAsync

			Using lezer As SqlMapper.GridReader = Await conn.QueryMultipleAsync(sql)
				Dim keuzelijsten As New BeheerKeuzelijsten

				' Each name takes the next result set, so reordering either the names or the
				' SELECTs attaches lists to the wrong names. The twelfth set is left for the
				' default VAT read below.
				For Each naam As String In {"btw", "eenheid", "rek_verkoop", "rek_aankoop", "fase", "arttype", "leverancier", "arbeid", "fabrikant", "werknemer", "catalogus"}
					keuzelijsten.Lijsten(naam) = (Await lezer.ReadAsync(Of Keuze)).ToList
				Next

				' This yields 0 when the system table has no row.
				keuzelijsten.StandaardBtw = Await lezer.ReadFirstOrDefaultAsync(Of Int32)

				' Geef alle Artikelen een type naam.
				For Each soort As Keuze In keuzelijsten.Van("arttype")
					' The code 3 descriptions are replaced by TypeNaam for each value, so that
					' SELECT keeps rows with empty text.
					soort.Tekst = BeheerDefinities.TypeNaam(soort.Waarde)
				Next

				Return keuzelijsten
			End Using
		End Using

	End Function

	''' <summary>Lijst met alle groepen voor een bepaald type.</summary>
	''' <remarks>Leeg voor soorten artikel.</remarks>
	Public Async Function GroepenAsync([type] As Int32, catalogusId As Int32) As Threading.Tasks.Task(Of List(Of Keuze)) Implements IBeheer.GroepenAsync

#Region "SQL"

		' The catalog only filters when @type is 1. For type 2, all groups of type 2 are returned
		' regardless of catalogusId.
		Dim sql As String = "
SELECT id AS Waarde, LTRIM(RTRIM(ISNULL(call_id, N''))) + N'  ' + ISNULL(descr_l1, N'') AS Tekst
FROM TALTENIX.[group] WHERE type_id = @type AND (@type <> 1 OR catalog_id = @cat) ORDER BY call_id"

#End Region

		Using conn = Await _db.OpenAsync
			' The anonymous object's properties bind to @type and @cat by name.
			Return (Await conn.QueryAsync(Of Keuze)(sql, New With {.[type] = [type], .cat = catalogusId})).ToList

		End Using

	End Function

#End Region

	End Class
End Namespace
