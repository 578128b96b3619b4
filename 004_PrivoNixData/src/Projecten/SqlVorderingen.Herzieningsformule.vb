Imports Dapper
Imports Microsoft.Data.SqlClient

Imports PrivoNix.Projecten

Namespace Projecten
Partial Public Class SqlVorderingen

    '---------------------------------------------------------
    '           Herzieningsformule R250 
    '---------------------------------------------------------

    ' Laadt de herzieningsformule van project `projectId`, bij voorkeur die van type `code`.
    ' Geeft een nieuw object terug als de formule nog niet bestaat
    Private Shared Async Function LeesFormuleAsync(ByVal conn As SqlConnection, ByVal tx As SqlTransaction, ByVal projectId As String, ByVal code As Integer) As Task(Of Herzieningsformule)
        ' Neutrale formule als er geen rij is
        Dim f As New Herzieningsformule With {.Code = code}

        ' Prefers the row whose type matches code. If none matches, another row of the same
        ' project is read, and which one is not fixed by this ORDER BY.
        Const sqlHeader As String =
            vbLf & "SELECT TOP 1 * FROM TALTENIX.project_revision WHERE project_id = @projectId ORDER BY CASE WHEN type_revision = @code THEN 0 ELSE 1 END"
        Dim r = Await LeesRijAsync(conn, tx, sqlHeader, New With {.projectId = projectId, .code = code})

        If r IsNot Nothing Then
            ' Kopieer alle kolommen in formule.Waarden en formule.Teksten
            If Herzieningsformule.AlleKolommen.Any(Function(k) r.ContainsKey(k)) Then
                ' Only runs when the row has at least one known column. Then every column in
                ' AlleKolommen is assigned, not just the ones present.
                For Each naam In Herzieningsformule.AlleKolommen
                    f.Waarden(naam) = Getal(r, naam)
                Next
            End If
            For Each naam In Herzieningsformule.AlleTekstKolommen
                f.Teksten(naam) = TekstVan(r, naam)
            Next
        End If

        ' Laad de coëfficientenlijst
        If Await TabelBestaatAsync(conn, tx, "project_revision_250") Then
            f.Coefficienten250 = (Await conn.QueryAsync(Of Coefficient250)(
                "SELECT id AS Id, ISNULL(b_coefficient, 0) AS B, ISNULL(x_coefficient, 0) AS X FROM TALTENIX.project_revision_250 WHERE project_id = @projectId ORDER BY id",
                New With {.projectId = projectId}, transaction:=tx)).
                ToList
        End If

        ' Lees de actueel geselecteerde loonindex en bewaar ze als het een
        ' gekende indexreeks is
        Dim sleutel As String = LoonindexSleutel(projectId)
        Dim loonReeks As String = Await conn.ExecuteScalarAsync(Of String)(
            "SELECT setting_value FROM TALTENIX.settings WHERE setting_key = @k",
            New With {.k = sleutel},
            transaction:=tx)
        ' Unknown series codes are ignored and LoonReeks keeps its default.
        If IndexReeks.Alle.Any(Function(x) x.Code = loonReeks) Then
            f.LoonReeks = loonReeks
        End If

        Return f
    End Function

    ' Bewaar de formule voor project `projectId`
    Private Async Function BewaarFormuleAsync(ByVal conn As SqlConnection, ByVal tx As SqlTransaction, ByVal projectId As String, ByVal f As Herzieningsformule) As Task
        ' With code 0 the DELETE below removes every revision row of the project. Any other code
        ' removes the rows of other types, so the upsert leaves at most this type's row.
        Dim code As Integer = f.Code

        ' Zet de `code` in de project-rij
        Await conn.ExecuteAsync(
            vbLf & "UPDATE TALTENIX.project SET revision_formule = @code WHERE id = @projectId;" &
            vbLf & "DELETE FROM TALTENIX.project_revision WHERE project_id = @projectId AND (@code = 0 OR ISNULL(type_revision, -1) <> @code);",
            New With {.projectId = projectId, .code = code},
            transaction:=tx)

        ' Bewaar alle velden in de project_revision-rij voor dit
        ' project + formule-type

        ' Bepaal de modeldefinities die we gaan gebruiken
        Dim velden As List(Of FormuleVeld) = Herzieningsformule.Velden(code)

        ' Bepaal de parameters
        Dim pars As New DynamicParameters
        pars.Add("projectId", projectId)
        pars.Add("code", code)
        pars.Add("wie", Wie)
        Dim kolommen As New List(Of String)
        For Each velddefinitie As FormuleVeld In velden
            ' Parameters are named by position (@p0, @p1, ...), so setLijst and parameterLijst must be built
            ' from the same kolommen order.
            Dim p As String = "p" & kolommen.Count ' @p0, @p1, ...
            If velddefinitie.Soort = FormuleVeldSoort.Tekst Then ' String is beperkt tot 10 tekens
                pars.Add(p, Kort(f.Tekst(velddefinitie.Kolom), 10))
            Else
                pars.Add(p, f.Waarde(velddefinitie.Kolom))
            End If
            kolommen.Add(velddefinitie.Kolom)
        Next

        ' Maak de sql-update- en insert-queries aan
        Dim setLijst As String = String.Join(", ", kolommen.Select(Function(k, i) $"[{k}] = @p{i}"))
        ' Each entry ends in ", " so the fixed audit columns can follow directly. With no fields,
        ' cols and parameterLijst are empty and the INSERT stays valid.
        Dim cols As String = String.Join("", kolommen.Select(Function(k) $"[{k}], "))
        Dim parameterLijst As String = String.Join("", kolommen.Select(Function(k, i) $"@p{i}, "))

        ' Creation stamps are written only on insert; an update touches only the modification
        ' columns.
        Await conn.ExecuteAsync(
            vbLf & "IF EXISTS (SELECT 1 FROM TALTENIX.project_revision WHERE project_id = @projectId AND type_revision = @code)" &
            vbLf & $"    UPDATE TALTENIX.project_revision SET {setLijst}{If(setLijst = "", "", ", ")}ts_modif = GETDATE(), user_modif = @wie WHERE project_id = @projectId AND type_revision = @code" &
            vbLf & "ELSE" &
            vbLf & $"    INSERT INTO TALTENIX.project_revision (project_id, type_revision, {cols}ts_crea, user_crea, ts_modif, user_modif)" &
            vbLf & $"    VALUES (@projectId, @code, {parameterLijst}GETDATE(), @wie, GETDATE(), @wie);",
            pars,
            transaction:=tx)

        ' Coëfficientenlijst voor R250: bewaar de rijen in project_revision_250
        If code = Herzieningsformule.F250 Then
            ' 1. Wis bestaande rijen voor dit project
            Await conn.ExecuteAsync(
                "DELETE FROM TALTENIX.project_revision_250 WHERE project_id = @projectId",
                New With {.projectId = projectId},
                transaction:=tx)

            ' 2. Bepaal het volgende vrije Id binnen de lijst
            Dim nextId As Integer = f.Coefficienten250.Select(Function(c) c.Id).DefaultIfEmpty(0).Max() + 1

            ' 3. Insert de lijst opnieuw (tenzij ze leeg is)
            Dim rijen As New List(Of Object)
            ' New entries (Id <= 0) are numbered after the highest Id in the list. For example,
            ' Ids 3, 0, 5 give the 0 entry Id 6. The assigned Id is written back into the caller's
            ' object.
            For Each c In f.Coefficienten250
                If c.Id <= 0 Then
                    c.Id = nextId
                    nextId += 1
                End If
                rijen.Add(New With {.projectId = projectId, .id = c.Id, .b = c.B, .x = c.X})
            Next
            ' Dapper runs the INSERT once per element of rijen.
            If rijen.Count > 0 Then
                Await conn.ExecuteAsync(
                    "INSERT INTO TALTENIX.project_revision_250 (project_id, id, b_coefficient, x_coefficient) VALUES (@projectId, @id, @b, @x)",
                    rijen,
                    transaction:=tx)
            End If
        End If

    End Function


End Class
End Namespace
