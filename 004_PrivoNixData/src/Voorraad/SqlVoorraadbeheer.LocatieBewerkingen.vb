' Saves and deletes stock locations inside a transaction that the caller supplies.
' LocatieSaveContext first checks, under range locks, that the name is unique. It then inserts the
' location with the next free id or updates it by id, clears the default flag on every other
' location, and can copy the minimum-stock exemption onto the location's position rows.
' DeleteLocationOperation refuses to delete while stock rows still point at the location, and
' otherwise removes the positions and then the location. Both report success as an empty message,
' with save also returning the id.
Imports System.Text.RegularExpressions
Imports PrivoNix.Voorraad
Imports PrivoNix.Packet
Imports UglyToad.PdfPig
Imports UglyToad.PdfPig.Core
Imports Microsoft.Data.SqlClient
Imports Dapper
Imports PrivoNix.Data.Voorraad

Namespace Voorraad
    Partial Public Class SqlVoorraadbeheer

        Implements IVoorraadbeheer, IBeginvoorraad
        Implements IBibliotheekMatch
        Implements IVoorraadActies

        Partial Friend NotInheritable Class LocatieSaveContext

            ' De te bewaren locatie, haar (getrimde) naam, de eigenaar, en of de vrijstellingsvlag wijzigt.
            Public Location As Locatie
            Public Text As String
            Public Parent As SqlVoorraadbeheer
            Public OokPlaatsen As Boolean

            ' Runs inside a transaction provided by TransactieAsync.
            Friend Async Function SaveAsync(conn As SqlConnection, tx As SqlTransaction) As Task(Of (Id As Integer, Melding As String))
                ' Re-validate uniqueness inside the transaction to avoid TOCTOU races.
                Const sqlUniek = "SELECT COUNT(*) FROM TALTENIX.location WITH (UPDLOCK, HOLDLOCK) WHERE UPPER(LTRIM(RTRIM(location))) = UPPER(@naam) AND id <> @Id"
                ' The match ignores case, and spaces around the stored names, but only UPPER is
                ' applied to the parameter, so Text must already be trimmed. Excluding the
                ' location's own id lets a rename keep the same name; a new location has id 0, so
                ' no existing row is excluded.
                Dim aantal = Await conn.ExecuteScalarAsync(Of Integer)(sqlUniek, New With {.naam = Text, .id = Location.Id}, tx)
                If aantal > 0 Then
                    ' Failure is signalled by id 0 together with a non-empty message.
                    Return (0, $"Er is al een locatie '{Text}'.")
                End If

                Dim id = Location.Id
                Dim wie = Parent._db.Gebruiker
                If id = 0 Then
                    ' The locks stop two concurrent inserts from reading the same maximum. For
                    ' example, ids 1, 2 and 5 give 6, and an empty table gives 1.
                    id = Await conn.ExecuteScalarAsync(Of Integer)("SELECT ISNULL(MAX(id), 0) + 1 FROM TALTENIX.location WITH (UPDLOCK, HOLDLOCK)", Nothing, tx)

                    Await conn.ExecuteAsync(vbLf & "INSERT INTO TALTENIX.location (id, location, fl_default, fl_prefered, fl_exclude_minimum_stock, fl_IsVehicle, ts_crea, user_crea, ts_modif, user_modif)" & vbLf &
                                            "VALUES (@id, @naam, @IsStandaard, @IsVoorkeur, @ZonderMinimum, @IsVoertuig, GETDATE(), @wie, GETDATE(), @wie)",
                            New With {.id = id, .naam = Text, .IsStandaard = Location.IsStandaard, .IsVoorkeur = Location.IsVoorkeur,
                                  .ZonderMinimum = Location.ZonderMinimum, .IsVoertuig = Location.IsVoertuig, .wie = wie}, tx)
                Else
                    ' the update affects no row when the record no longer exists
                    Dim bestaand = Await conn.ExecuteAsync(vbLf & "UPDATE TALTENIX.location SET location = @naam, fl_default = @IsStandaard, fl_prefered = @IsVoorkeur, fl_exclude_minimum_stock = @ZonderMinimum," & vbLf &
                                                           "       fl_IsVehicle = @IsVoertuig, ts_modif = GETDATE(), user_modif = @wie WHERE id = @id",
                            New With {.id = id, .naam = Text, .IsStandaard = Location.IsStandaard, .IsVoorkeur = Location.IsVoorkeur,
                                  .ZonderMinimum = Location.ZonderMinimum, .IsVoertuig = Location.IsVoertuig, .wie = wie}, tx)
                    ' Zero affected rows means another session deleted the record after it was
                    ' loaded.
                    If bestaand = 0 Then Return (0, "Deze locatie bestaat niet meer.")
                End If

                ' If marked as standaard, reset others
                If Location.IsStandaard Then
                    ' Keeps at most one default location. ISNULL makes NULL count as not default,
                    ' so only rows that are currently flagged get rewritten.
                    Await conn.ExecuteAsync("UPDATE TALTENIX.location SET fl_default = 0 WHERE id <> @id AND ISNULL(fl_default, 0) <> 0",
                                        New With {.id = id}, tx)
                End If

                ' Als de vrijstellingsvlag wijzigt, propageer naar bestaande plaatsrijen.
                If OokPlaatsen Then
                    ' Overwrites the flag on every position row of this location, including rows
                    ' that were set one by one.
                    Await conn.ExecuteAsync("UPDATE TALTENIX.location_position SET fl_exclude_minimum_stock = @z WHERE location_id = @id",
                                        New With {.id = id, .z = Location.ZonderMinimum}, tx)
                End If

                ' For a new location this is the id computed above, which the caller needs to
                ' reference the new row.
                Return (id, "")
            End Function

        End Class

        ''' <summary>
        ''' Deletes one location by LocationId, but only when no stock row refers to it.
        ''' </summary>
        Friend NotInheritable Class DeleteLocationOperation

            Public LocationId As Integer

            Public Sub New()
            End Sub

            ' Runs inside a transaction provided by TransactieAsync.
            Friend Async Function DeleteAsync(conn As SqlConnection, tx As SqlTransaction) As Task(Of String)
                ' Hertoets de bezetting strikt onder UPDLOCK,HOLDLOCK: een voorraadrij voor deze
                ' locatie (ook met aantal 0) blokkeert het verwijderen, zodat een gelijktijdige
                ' toevoeging niet tussenglipt.
                Dim voorraadrijen = Await conn.ExecuteScalarAsync(Of Integer)("SELECT COUNT(*) FROM TALTENIX.stock_location WITH (UPDLOCK, HOLDLOCK) WHERE location_id = @id", New With {.id = LocationId}, tx)
                ' Rows with quantity 0 still count, so a location that is empty but still
                ' referenced cannot be removed.
                If voorraadrijen > 0 Then Return $"Locatie nog in gebruik: {voorraadrijen} voorraadrij(en) (ook met aantal 0). Verplaats of verwijder die eerst."

                ' Position rows go first in the same batch, so no position is left pointing at a
                ' location that no longer exists.
                Await conn.ExecuteAsync("DELETE FROM TALTENIX.location_position WHERE location_id = @id; " &
                                    "DELETE FROM TALTENIX.location WHERE id = @id;", New With {.id = LocationId}, tx)
                ' An empty string means success, even when no row with LocationId existed.
                Return ""
            End Function

        End Class

        Partial Friend NotInheritable Class MinimumPriorityFilter

            ' De treffers van één code.
            Private Group As IEnumerable(Of CodeTreffer)

            ''' <summary>
            ''' Shares the other filter's Group reference rather than copying its items; with
            ''' Nothing, Group stays Nothing.
            ''' </summary>
            Public Sub New(other As MinimumPriorityFilter)
                If other IsNot Nothing Then
                    Group = other.Group
                End If
            End Sub

            Private Function IsMinimumPriority(t As CodeTreffer) As Boolean
                ' The minimum is recomputed on every call, and ties mean several hits in one group
                ' can pass. Min throws when Group is Nothing.
                Return t.Prio = Group.Min(Function(x) x.Prio)
            End Function

        End Class

        Partial Friend NotInheritable Class LocationPositionSaver

            ''' <summary>
            ''' The position to save, its name, and the owning instance.
            ''' </summary>
            Public Location As Plaats
            Public Name As String
            Public Owner As SqlVoorraadbeheer

            Public Sub New()
            End Sub

        End Class

    End Class

End Namespace
