' Inserts, renames and deletes storage positions within a stock location, running every query on
' the caller's connection and transaction so the checks and writes commit or roll back together.
' Saving returns a pair of the position id and a message; a refusal gives id 0 and a non-empty
' text. Deleting returns only a message, which is empty on success. Stock and reservation rows
' point at a position by its name, so a rename also moves those rows to the new name.
Imports Dapper
Imports PrivoNix.Voorraad
Imports Microsoft.Data.SqlClient

Namespace Voorraad
Partial Public Class SqlVoorraadbeheer
	Implements IBeginvoorraad, IBibliotheekMatch, IVoorraadActies, IVoorraadbeheer

	Partial Friend NotInheritable Class LocationPositionSaver
		Public Request As Plaats

		Friend Async Function SavePositionAsync(conn As SqlConnection, tx As SqlTransaction) As Task(Of (Integer, String))
			' Matches names trimmed and case-insensitively within the same location, skipping the
			' position's own id. UPDLOCK with HOLDLOCK keeps the range locked until the
			' transaction ends, so a concurrent save cannot add the same name between this check
			' and the write.
			Const sqlBestaat As String = "SELECT COUNT(*) FROM TALTENIX.location_position WITH (UPDLOCK, HOLDLOCK) WHERE location_id = @LocatieId AND UPPER(LTRIM(RTRIM(descr))) = UPPER(@naam) AND id <> @Id"

			Dim bestaatAl = Await conn.ExecuteScalarAsync(Of Integer)(sqlBestaat, New With {Request.LocatieId, .naam = Name, Request.Id}, tx)

			If bestaatAl > 0 Then
				Return (0, $"Er is al een plaats '{Name}' op deze locatie.")
			End If

			Dim wie = Owner._db.Gebruiker

			If Request.Id = 0 Then

				' Ids come from MAX(id)+1 under a table-range lock, not from an identity column.
				' An empty table gives 1.
				Const sqlNewId As String = "SELECT ISNULL(MAX(id), 0) + 1 FROM TALTENIX.location_position WITH (UPDLOCK, HOLDLOCK)"

				Dim newId = Await conn.ExecuteScalarAsync(Of Integer)(sqlNewId, Nothing, tx)

				Const sqlNieuw As String = "
INSERT INTO TALTENIX.location_position (id, location_id, descr, fl_exclude_minimum_stock, ts_crea, user_crea, ts_modif, user_modif)
VALUES (@id, @LocatieId, @naam, @ZonderMinimum, GETDATE(), @wie, GETDATE(), @wie)"

				Await conn.ExecuteAsync(sqlNieuw, New With {.id = newId, Request.LocatieId, .naam = Name, Request.ZonderMinimum, wie}, tx)

				Return (newId, "")

			Else

				Const sqlHuidigNaam As String = "SELECT LTRIM(RTRIM(ISNULL(descr, N''))), location_id FROM TALTENIX.location_position WITH (UPDLOCK) WHERE id = @Id"

				' With no matching row, Dapper returns the default tuple, so Item1 is Nothing.
				' That is how a position removed in the meantime is detected.
				Dim huidigNaamEnLoc = Await conn.QueryFirstOrDefaultAsync(Of (String, Integer))(sqlHuidigNaam, New With {.id = Request.Id}, tx)

				If huidigNaamEnLoc.Item1 Is Nothing Then
					Return (0, "Deze plaats bestaat niet meer.")
				End If

				Const sqlWijzig As String = "
UPDATE TALTENIX.location_position SET descr = @naam, fl_exclude_minimum_stock = @ZonderMinimum, ts_modif = GETDATE(), user_modif = @wie WHERE id = @Id"

				Await conn.ExecuteAsync(sqlWijzig, New With {Request.Id, .naam = Name, Request.ZonderMinimum, wie}, tx)

				' The old name and location come from the stored row, not from the request.
				Dim verhuisd = huidigNaamEnLoc.Item1 <> Name

				If verhuisd Then

					' Counts articles that already have a stock row under both the old and the new
					' name in this location, since moving would give one article two rows at one
					' position. For example, an article stocked at 'A1' and 'B2', renamed from
					' 'A1' to 'B2', gives 1 and a refusal. This runs after the UPDATE above,
					' inside the same transaction.
					Const sqlBestaatOudenNaam As String = "
SELECT COUNT(*) FROM TALTENIX.stock_location AS a JOIN TALTENIX.stock_location AS b ON b.art_id = a.art_id AND b.art_type = a.art_type AND b.location_id = a.location_id
WHERE a.location_id = @loc AND a.[position] = @oud AND b.[position] = @naam AND b.[position] <> a.[position]"

					Dim aantalDoublureRecords = Await conn.ExecuteScalarAsync(Of Integer)(sqlBestaatOudenNaam, New With {.loc = huidigNaamEnLoc.Item2, .oud = huidigNaamEnLoc.Item1, .naam = Name}, tx)

					If aantalDoublureRecords > 0 Then
						Return (0, $"Er ligt al voorraad op een plaats '{Name}' voor {aantalDoublureRecords} artikel(s) van deze locatie.")
					End If

					Const sqlVerhuisPlaats As String = "
UPDATE TALTENIX.stock_location SET [position] = @naam WHERE location_id = @loc AND [position] = @oud;
UPDATE TALTENIX.stock_reservation SET [position] = @naam WHERE location_id = @loc AND [position] = @oud;"

					Await conn.ExecuteAsync(sqlVerhuisPlaats, New With {.loc = huidigNaamEnLoc.Item2, .oud = huidigNaamEnLoc.Item1, .naam = Name}, tx)
				End If


				Return (Request.Id, "")

			End If

		End Function
	End Class

	Friend NotInheritable Class PlaatsDeleteContext
		Public PositionId As Integer

		Friend Async Function DeletePositionAsync(conn As SqlConnection, tx As SqlTransaction) As Task(Of String)

			Const sqlNietLeeg As String = "
SELECT (SELECT COUNT(*) FROM TALTENIX.stock_location WHERE location_id = @loc AND [position] = @naam AND ISNULL(qty_on_stock, 0) <> 0)
     + (SELECT COUNT(*) FROM TALTENIX.stock_reservation WHERE location_id = @loc AND [position] = @naam)"

			Const SqlLoc As String = "SELECT LTRIM(RTRIM(ISNULL(descr, N''))), location_id FROM TALTENIX.location_position WITH (UPDLOCK) WHERE id = @id"

			' A position that no longer exists returns an empty message, the same as a successful
			' delete.
			Dim huidigNaamEnLoc = Await conn.QueryFirstOrDefaultAsync(Of (String, Integer))(SqlLoc, New With {Key .id = PositionId}, tx)

			If huidigNaamEnLoc.Item1 Is Nothing Then
				Return ""
			End If

			' Stock rows with zero or NULL quantity do not block deletion, but any reservation on
			' the position does.
			Dim aantalVoorraadRecords = Await conn.ExecuteScalarAsync(Of Integer)(sqlNietLeeg, New With {Key .loc = huidigNaamEnLoc.Item2, Key .naam = huidigNaamEnLoc.Item1}, tx)

			If aantalVoorraadRecords > 0 Then
				Return $"Op plaats '{huidigNaamEnLoc.Item1}' ligt nog voorraad of een reservatie ({aantalVoorraadRecords}). Verplaats die eerst."
			End If

			Const SqlDeleter As String = "DELETE FROM TALTENIX.location_position WHERE id = @id"

			Await conn.ExecuteAsync(SqlDeleter, New With {Key .id = PositionId}, tx)

			Return ""
		End Function
	End Class

	Partial Friend NotInheritable Class MoveLocationContext
		Public Id24 As Integer
		Public LocationId As Integer
		Public Number As Integer
		Public Description As String
		Public OldDescription As String
		Public Owner As SqlVoorraadbeheer
	End Class

End Class
End Namespace
