' Locks an estimate for editing by storing the current user in its user_open column and in a
' matching estimate_lock row, and unlocks it again. VergrendelAsync reads the holder, refuses or
' claims, then reads again to report what holds.
Imports PrivoNix.Lijsten
Imports PrivoNix.Offertes
Imports Dapper

Namespace Offertes
Partial Public Class SqlOffertes
    Implements IOffertes, IWeergavebron

    Public Async Function VergrendelAsync(id As String, overnemen As Boolean) As Task(Of Vergrendeling) Implements IOffertes.VergrendelAsync
        Using db = Await _db.OpenAsync
            Dim door = Await db.ExecuteScalarAsync(Of String)("SELECT ISNULL(user_open, N'') FROM TALTENIX.estimate WHERE id = @id", New With {.id = id})
            Dim ik = Wie
            Dim naam = ik.Split("@"c)(0)
            ' Holders match by the part before "@", so "jan@pc1" and "jan@pc2" count as the same
            ' user.
            Dim zelfde = door <> "" AndAlso door.Split("@"c)(0).Equals(naam, StringComparison.OrdinalIgnoreCase)
            ' Another holder blocks the lock unless it is the same user and overnemen is True.
            If door <> "" AndAlso Not door.Equals(ik, StringComparison.OrdinalIgnoreCase) AndAlso (Not zelfde OrElse Not overnemen) Then
                Return New Vergrendeling With {.Gelukt = False, .Door = door, .ZelfdeGebruiker = zelfde}
            Else
                ' The @nu check only writes if the holder is still the one read earlier. If it
                ' changed, no row is updated and the lock table is left alone.
                Await db.ExecuteAsync(
                "
UPDATE TALTENIX.estimate SET user_open = @ik WHERE id = @id AND ISNULL(user_open, N'') = @nu;
IF @@ROWCOUNT = 1
BEGIN
    IF EXISTS (SELECT 1 FROM TALTENIX.estimate_lock WHERE estimate_id = @id)
        UPDATE TALTENIX.estimate_lock SET name = @naam, datum = GETDATE(), ts_modif = GETDATE(), user_modif = @naam WHERE estimate_id = @id;
    ELSE
        INSERT INTO TALTENIX.estimate_lock (estimate_id, name, datum, ts_modif, user_modif) VALUES (@id, @naam, GETDATE(), GETDATE(), @naam);
END", New With {.id = id, .ik = ik, .nu = door, .naam = naam})
                ' Reading again makes Gelukt report who really holds the lock.
                door = Await db.ExecuteScalarAsync(Of String)("SELECT ISNULL(user_open, N'') FROM TALTENIX.estimate WHERE id = @id", New With {.id = id})
                Return New Vergrendeling With {.Gelukt = String.Equals(door, ik, StringComparison.OrdinalIgnoreCase), .Door = door}
            End If
        End Using
    End Function

    Public Async Function OntgrendelAsync(id As String) As Task Implements IOffertes.OntgrendelAsync
        Using db = Await _db.OpenAsync
            ' Only the holder's own lock is cleared.
            Await db.ExecuteAsync("UPDATE TALTENIX.estimate SET user_open = N'' WHERE id = @id AND user_open = @ik",
                New With {id, .ik = Wie})
        End Using
    End Function

End Class
End Namespace
