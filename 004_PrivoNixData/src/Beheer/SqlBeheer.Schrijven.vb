' Validates and saves maintenance records (BeheerFiche) in the SQL table that a BeheerDefinitie
' names. ControleerAsync returns an empty string when a record passes, or a user-facing message
' for the first check that fails: a missing required field, a call_id already used within its
' scope, or a second arbeidsgroep. WijzigAsync updates only the columns listed in schrijf, and
' guards the update with the ts_modif value the record was read with. VoegToeAsync builds a full
' row from schema defaults, form values and type-specific background fields, then inserts it with
' an id supplied through Nummering.
Imports PrivoNix.Beheer
Imports PrivoNix.Relaties
Imports Dapper
Imports Microsoft.Data.SqlClient

Namespace Beheer

    Partial Public Class SqlBeheer : Implements IBeheer

#Region "Controles"

        ''' <summary>
        ''' Required fields are checked before any connection is opened, so a form with a missing
        ''' field never reaches the database.
        ''' </summary>
        Private Async Function ControleerAsync(d As BeheerDefinitie, f As BeheerFiche, groepType As Integer) As Task(Of String)

            ' Controleer verplichte velden
            For Each v In d.Velden.Where(Function(x) x.Verplicht AndAlso Telt(x, groepType))
                ' A dropdown counts as unfilled when its integer value is 0, and any other field
                ' when its text is empty.
                If (v.Soort = VeldSoort.Keuzelijst AndAlso f.Geheel(v.Kolom) = 0) OrElse
                   (v.Soort <> VeldSoort.Keuzelijst AndAlso f.Tekst(v.Kolom) = "") Then

                    Return VtF($"Vul {Vt(v.Label).ToLowerInvariant()} in.")

                End If
            Next

            Using conn = Await _db.OpenAsync()

                ' Bepaal uitzonderingsvoorwaarde
                Dim uitzondering As String = ""
                ' An empty string makes call_id unique across the whole table. The group or
                ' catalog filters narrow that scope. Nothing skips the uniqueness check for every
                ' other kind.
                Select Case d.Soort
                    Case BeheerSoort.artikelsoort, BeheerSoort.artikelgroep
                        uitzondering = ""
                    Case BeheerSoort.subgroep, BeheerSoort.uitgave
                        uitzondering = " AND group_id = @groep"
                    Case BeheerSoort.arbeidscatalogus
                        uitzondering = " AND catalog_id = @cat AND group_id = @groep"
                    Case Else
                        uitzondering = Nothing
                End Select

                ' Controleer uniek gekenmerkt veld
                If uitzondering IsNot Nothing Then
                    ' The id <> @Id clause excludes the record itself, so saving an existing
                    ' record without changing its code does not report a clash with itself.
                    Dim sql = $"SELECT TOP (1) id FROM {d.Tabel} WHERE call_id = @code AND id <> @Id{uitzondering}"

                    Dim p = New With {
                            .code = f.Tekst("call_id"),
                            .Id = f.Id,
                            .groep = f.Geheel("group_id"),
                            .cat = f.Geheel("catalog_id")
                        }
                    Dim bestaat = Await conn.QueryFirstOrDefaultAsync(Of Integer?)(sql, p)
                    If bestaat.HasValue Then

                        ' The wording follows the scope that was checked. For example, a subgroep
                        ' gives the suffix " in deze groep", and artikelsoort or artikelgroep give
                        ' no suffix.
                        Dim binnen =
                                If(uitzondering = "",
                                    "",
                                    If(d.Soort = BeheerSoort.arbeidscatalogus,
                                        Vt(" in deze catalogus en groep"),
                                        Vt(" in deze groep")
                                    )
                                )
                        Return VtF(
                            $"De code {f.Tekst("call_id")} bestaat al{binnen}.")

                    End If
                End If

                ' Controleer tabel 'arbeidsgroep' 
                If d.Soort = BeheerSoort.arbeidsgroep AndAlso
                   f.Id = 0 AndAlso
                   groepType = ArbeidsGroepType.Normaal Then

                    ' This runs only for a new record (Id 0) of the Normaal group type, and
                    ' refuses it once any TALTENIX.[group] row has type_id 2.
                    Dim aantal = Await conn.ExecuteScalarAsync(Of Integer)(
                        "SELECT COUNT(*) FROM TALTENIX.[group] WHERE type_id = 2")

                    If aantal > 0 Then
                        Return "Er kan maar één arbeidsgroep bestaan, en die is er al."
                    End If

                End If

            End Using

            Return ""

        End Function

#End Region

#Region "Schrijven"

        Private Async Function WijzigAsync(d As BeheerDefinitie,
                                              schema As Dictionary(Of String, (Type As String, Lengte As Integer)),
                                              f As BeheerFiche,
                                              schrijf As List(Of String)) _
                                          As Task(Of BewaarResultaat)

            Dim p = New DynamicParameters

            ' Datavelden 
            '------------
            Dim sets As New List(Of String)
            ' Parameters are numbered in schrijf order, so schrijf = {"call_id", "descr_l1"} gives
            ' "[call_id] = @p0, [descr_l1] = @p1". A column that is missing from schema throws
            ' here.
            For i = 0 To schrijf.Count - 1
                sets.Add($"[{schrijf(i)}] = @p{i}")
                Param(p, "p" & CStr(i), NaarDb(f.Waarden.GetValueOrDefault(schrijf(i)), schema(schrijf(i)).Type))
            Next

            ' This call receives the same sets list and parameter bag, so anything it appends goes
            ' into the same UPDATE statement.
            AanvullingBijWijzigen(d, f, sets, p)

            ' Id en gebruiker 
            '----------------
            p.Add("Id", f.Id)
            p.Add("gebruiker", _db.Gebruiker)

            ' Vorige wijzigingsdatum
            '-----------------------
            p.Add("vorige", f.GewijzigdOp)
            ' The row is updated only if ts_modif still equals the value read when the form was
            ' opened, or if both are NULL. A save by someone else in the meantime changes
            ' ts_modif, and then no row matches.
            Dim sql = $"UPDATE {d.Tabel} SET {String.Join(", ", sets)}, ts_modif = GETDATE(), user_modif = @gebruiker
WHERE id = @Id AND (ts_modif = @vorige OR (ts_modif IS NULL AND @vorige IS NULL))"

            Using conn = Await _db.OpenAsync()

                Dim aantal = Await conn.ExecuteAsync(sql, p)
                ' Exactly one affected row means the save succeeded. Zero rows means the row is
                ' gone or was changed, and the query below tells those two cases apart.
                If aantal = 1 Then
                    Return New BewaarResultaat With {.Id = f.Id}
                End If

                ' Optimistic locking info
                Dim controleSql = $"SELECT ISNULL(user_modif, N''), ts_modif FROM {d.Tabel} WHERE id = @Id"
                ' ISNULL guarantees that an existing row yields a non-Nothing user, so a Nothing
                ' user together with a Nothing date can only be the default tuple for a missing
                ' row.
                Dim gegevens = Await conn.QueryFirstOrDefaultAsync(Of (gebruiker As String, gewijzigdOp As Date?))(controleSql, New With {.id = f.Id})
                If Not gegevens.gewijzigdOp.HasValue AndAlso gegevens.gebruiker Is Nothing Then
                    Return New BewaarResultaat With {
                        .Id = f.Id,
                        .Fout = "Deze fiche bestaat niet meer (verwijderd in TALTENIX?)."
                    }
                End If

                ' Reports who made the competing change and when, so the user reopens the record
                ' instead of overwriting that change.
                Return New BewaarResultaat() With {.Id = f.Id,
                    .Fout = VtF(
                $"Deze fiche werd intussen gewijzigd door {gegevens.gebruiker} om {gegevens.gewijzigdOp:dd/MM/yyyy HH:mm}. Open ze opnieuw en breng je wijziging dan aan.")}

            End Using

        End Function

        Private Async Function VoegToeAsync(d As BeheerDefinitie,
                                                   schema As Dictionary(Of String, (Type As String, Lengte As Integer)),
                                                   f As BeheerFiche,
                                                   schrijf As List(Of String),
                                                   groepType As Integer) _
                                               As Task(Of BewaarResultaat)

            ' Keys are case-insensitive, so a form column overwrites its schema default even when
            ' the casing differs.
            Dim waarden As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

            ' Id en auditvelden niet overnemen
            Dim uitzonderingen = {"id", "ts_crea", "user_crea", "ts_modif", "user_modif"}

            ' Lege waarden voor velden uit schema
            For Each waarde In schema
                ' The id and audit columns are set explicitly in the INSERT below, and copying
                ' them here would list them twice.
                If uitzonderingen.Contains(waarde.Key, StringComparer.OrdinalIgnoreCase) Then Continue For
                Dim leeg = LegeWaarde(waarde.Value.Type)
                ' Columns whose empty value is DBNull are left out of the INSERT entirely.
                If leeg IsNot DBNull.Value Then waarden(waarde.Key) = leeg
            Next

            ' Velden uit beheerfiche
            For Each kolom In schrijf
                ' Form values overwrite the defaults set in the loop above.
                waarden(kolom) = NaarDb(f.Waarden.GetValueOrDefault(kolom), schema(kolom).Type)
            Next

            ' Instelling achtergrond velden
            Select Case d.Soort
                Case BeheerSoort.arbeidscatalogus
                    ' Datum invullen
                    waarden("date") = Date.Today

                ' The descr_l1 text is copied into every other language column present in the
                ' schema, replacing any form value for those columns.
                Case BeheerSoort.artikelsoort
                    ' Geen groep, omschrijving in alle talen
                    waarden("group_id") = 0
                    Dim naam = f.Tekst("descr_l1")
                    For Each veld In {"descr_l2", "descr_l3", "descr_l4"}
                        If schema.ContainsKey(veld) Then
                            waarden(veld) = naam
                        End If
                    Next

                Case BeheerSoort.arbeidsgroep, BeheerSoort.Groep
                    ' type_id is stored as a Single, and catalog_id is forced to 0 unless
                    ' groepType is 1.
                    waarden("type_id") = CSng(groepType)
                    If groepType <> 1 Then waarden("catalog_id") = 0

            End Select

            ' Insert query
            Dim velden = waarden.Keys.ToList
            ' The column list and the placeholders are both built from velden, so column i always
            ' pairs with @p i.
            Dim p = New DynamicParameters
            For i = 0 To velden.Count - 1
                Param(p, "p" & CStr(i), waarden(velden(i)))
            Next
            p.Add("gebruiker", _db.Gebruiker)

            Dim sql =
                $"INSERT INTO {d.Tabel} (id, {String.Join(", ", velden.Select(Function(k) "[" & k & "]"))}, ts_crea, user_crea, ts_modif, user_modif)
VALUES (@id, {String.Join(", ", velden.Select(Function(k, i) "@p" & CStr(i)))}, GETDATE(), @gebruiker, GETDATE(), @gebruiker)"

            ' The callback receives the connection, the transaction and the candidate id. It adds
            ' that id as @id and runs the INSERT inside that transaction.
            Dim nieuwId = Await Nummering.VoegToeMetMaxPlusEenAsync(_db, d.Tabel, "id", 1,
                Async Function(conn, tx, id)

                    p.Add("id", id)
                    Await conn.ExecuteAsync(sql, p, tx)

                End Function)

            ' The id that was actually used for the insert is returned.
            Return New BewaarResultaat() With {.Id = nieuwId}

        End Function

#End Region

    End Class

End Namespace
