' Stores the JSON settings of each print style under its key soort in TALTENIX.erp_huisstijl, and
' keeps earlier versions in erp_huisstijl_historiek. Each query checks OBJECT_ID first, so a
' missing table gives no rows instead of an error. Deleting or saving first copies the current row
' into history. Saving also trims that history to the newest Versies entries.
Imports System.Text.Json
Imports PrivoNix.Data
Imports Dapper

Partial Public Class SjabloonAfdrukken
    Implements IHuisstijlen

    ''' <summary>Lees huisstijl in database voor afdruksjabloon.</summary>
    Public Async Function LeesAsync(soort As String) As Task(Of Huisstijl) Implements IHuisstijlen.LeesAsync
        Using con = Await _db.OpenAsync()
            ' When the table is absent, the SELECT is skipped, so json is Nothing and is passed on
            ' to UitJson unchanged.
            Dim json As String = Await con.ExecuteScalarAsync(Of String)("IF OBJECT_ID(N'TALTENIX.erp_huisstijl', N'U') IS NOT NULL SELECT instellingen FROM TALTENIX.erp_huisstijl WHERE soort = @soort", New With {.soort = soort})
            Return UitJson(json)
        End Using
    End Function

    ''' <summary>Geef lijst van bedrijf-id's waarvoor huisstijl aangepast is.</summary>
    ''' <param name="soort">Het sjabloontype, déél van toegewezen sleutel.</param>
    Public Async Function EigenBedrijvenAsync(soort As String) As Task(Of List(Of Integer)) Implements IHuisstijlen.EigenBedrijvenAsync
        Dim sleutels As IEnumerable(Of String)

        Using con = Await _db.OpenAsync()
            ' Matches keys made of soort, then @, then anything (for example "factuur" matches
            ' "factuur@12"). The ELSE branch returns an empty typed result when the table is
            ' missing.
            sleutels = Await con.QueryAsync(Of String)("
IF OBJECT_ID(N'TALTENIX.erp_huisstijl', N'U') IS NOT NULL SELECT soort FROM TALTENIX.erp_huisstijl WHERE soort LIKE @p
ELSE SELECT CAST(NULL AS nvarchar(40)) WHERE 1 = 0", New With {.p = soort & "@%"})

            Return sleutels.Select(Function(s) Layoutsoorten.BedrijfUitSleutel(s)) _
                .Where(Function(i) i > 0) _
                .Distinct() _
                .OrderBy(Function(i) i) _
                .ToList()
        End Using
    End Function

    ''' <summary>Wis huisstijl van naam voor specifieke bedrijf, zodat standaard weer gebruikt.</summary>
    Public Async Function VerwijderAsync(soort As String) As Task Implements IHuisstijlen.VerwijderAsync
        Using con = Await _db.OpenAsync()
            ' Returns early, before any history write, when the table is absent (the ELSE gives 0)
            ' or no row has this key.
            If Await con.ExecuteScalarAsync(Of Integer)("IF OBJECT_ID(N'TALTENIX.erp_huisstijl', N'U') IS NOT NULL SELECT COUNT(*) FROM TALTENIX.erp_huisstijl WHERE soort = @soort ELSE SELECT 0", New With {.soort = soort}) = 0 Then Return
            Await con.ExecuteAsync(MaakTabel)
            ' The copy into history runs before the DELETE; a null ts_modif becomes the current
            ' time.
            Await con.ExecuteAsync("
INSERT INTO TALTENIX.erp_huisstijl_historiek (soort, instellingen, ts, user_modif)
    SELECT soort, instellingen, ISNULL(ts_modif, GETDATE()), user_modif FROM TALTENIX.erp_huisstijl WHERE soort = @soort;
DELETE FROM TALTENIX.erp_huisstijl WHERE soort = @soort;", New With {.soort = soort})
        End Using
    End Function

    ''' <summary>Bewaar huisstijl voor afdrukken van gegeven soort en bedrijf.</summary>
    Public Async Function BewaarAsync(soort As String, stijl As Huisstijl) As Task Implements IHuisstijlen.BewaarAsync
        Dim wie As String = If(_db.Gebruiker, "")
        ' user_modif gets at most the first 15 characters of the user name, and an empty string
        ' when the user is null.
        If wie.Length > 15 Then wie = wie.Substring(0, 15)

        Using con = Await _db.OpenAsync()
            Await con.ExecuteAsync(MaakTabel)
            ' History only gets a copy when the stored JSON differs from the new JSON. If
            ' @@ROWCOUNT is 0, the row is inserted. Then only the Versies highest history ids for
            ' this key remain: with Versies = 5 and 7 rows, the 2 oldest go.
            Await con.ExecuteAsync($"
INSERT INTO TALTENIX.erp_huisstijl_historiek (soort, instellingen, ts, user_modif)
    SELECT soort, instellingen, ISNULL(ts_modif, GETDATE()), user_modif FROM TALTENIX.erp_huisstijl WHERE soort = @soort AND instellingen <> @json;
UPDATE TALTENIX.erp_huisstijl SET instellingen = @json, ts_modif = GETDATE(), user_modif = @wie WHERE soort = @soort;
IF @@ROWCOUNT = 0 INSERT INTO TALTENIX.erp_huisstijl (soort, instellingen, ts_modif, user_modif) VALUES (@soort, @json, GETDATE(), @wie);
DELETE FROM TALTENIX.erp_huisstijl_historiek WHERE soort = @soort
    AND id NOT IN (SELECT TOP ({Versies}) id FROM TALTENIX.erp_huisstijl_historiek WHERE soort = @soort ORDER BY id DESC);",
                New With {.soort = soort, .json = JsonSerializer.Serialize(stijl), .wie = wie})
        End Using
    End Function
End Class
