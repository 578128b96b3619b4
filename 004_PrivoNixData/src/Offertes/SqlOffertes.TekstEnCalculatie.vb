' Saves an offer's begin and end texts, its price flags and its calculation row inside a
' transaction the caller supplies, and reads which offer lines are already transferred and which
' standard texts exist. Text is stored apart from the offer, and the offer row keeps the text ids.
' Calculation columns are discovered at runtime from the database catalog, so the code follows
' whatever columns the table has.
Imports PrivoNix.Data.Gedeeld
Imports PrivoNix.Offertes
Imports Dapper

Namespace Offertes
Partial Public Class SqlOffertes
    Implements IOffertes

    ''' <summary>
    ''' Geeft terug hoeveel van de opgegeven regels van een offerte al
    ''' zijn doorgeboekt
    ''' </summary>
    Public Async Function DoorgeboektAsync(offerteId As String, seqNrs As IEnumerable(Of Integer)) As Task(Of Integer) Implements IOffertes.DoorgeboektAsync
        ' Negative and duplicate sequence numbers are dropped, so {3, 3, -1, 5} becomes {3, 5}.
        Dim nrs = seqNrs.Where(Function(s) s >= 0).Distinct.ToArray
        ' With nothing left to look up, 0 is returned without opening a connection.
        If nrs.Length = 0 Then Return 0
        Using conn = Await _db.OpenAsync
            ' Dapper expands @nrs into one parameter per number. A line counts as transferred when
            ' transfer_id is neither NULL nor empty.
            Return Await conn.ExecuteScalarAsync(Of Integer)(
                "SELECT COUNT(*) FROM TALTENIX.estimate_item WHERE estimate_id = @offerteId " &
                "AND seq_nr IN @nrs AND ISNULL(transfer_id, N'') <> N''", New With {offerteId, nrs})
        End Using
    End Function

    ''' <summary>
    ''' Runs on the caller's connection and transaction, so every write here commits or rolls back
    ''' together with the rest of the save.
    ''' </summary>
    Private Async Function BewaarTekstEnCalculatieAsync(conn As Microsoft.Data.SqlClient.SqlConnection, tr As Microsoft.Data.SqlClient.SqlTransaction, o As Offerte) As Task
        ' The explicit user name wins, and the connection's user is used when it is empty.
        Dim wie = If(GebruikerNaam <> "", GebruikerNaam, _db.Gebruiker)
        wie = Kort(wie, 30)

        ' ::: teksten bewaren
        ' grote tekstobjecten worden los bewaard
        ' =====================================
        Dim ids = Await conn.QuerySingleAsync(Of (Integer, Integer))(
            "SELECT ISNULL(textstart, 0), ISNULL(textend, 0) FROM TALTENIX.estimate WHERE id = @Id", New With {o.Id}, tr)
        Dim begId = ids.Item1
        Dim eindId = ids.Item2
        ' Appending "" turns Nothing into an empty string. Text is only stored again when its
        ' trimmed value differs from the saved one; otherwise the existing id is kept, which is 0
        ' when the column is NULL.
        If (o.BeginTekst & "").Trim <> (o.BeginTekstBewaard & "").Trim Then
            ' The current id is passed in and the returned id is written back to the offer below.
            begId = Await Teksten.BewaarAsync(conn, tr, ids.Item1, (o.BeginTekst & "").Trim, wie)
        End If
        If (o.EindTekst & "").Trim <> (o.EindTekstBewaard & "").Trim Then
            eindId = Await Teksten.BewaarAsync(conn, tr, ids.Item2, (o.EindTekst & "").Trim, wie)
        End If

        ' standaardverkoopprijs bewaren
        ' =====================================
        Await conn.ExecuteAsync(
            "
UPDATE TALTENIX.estimate SET textstart = @b, textend = @e, word_text_start = @wb, word_text_end = @we,
       fl_apply_salesprice = @VerkoopprijsToepassen, standard_salesprice = @StandaardVerkoopprijs, fl_apply_pricetype_relation = @PrijstypeKlant,
       fl_lock_price = @PrijsBlokkeren, fl_print_pics = @FotosAfdrukken
WHERE id = @Id", New With {
                .b = begId, .e = eindId, .wb = Kort((o.WordBegin & "").Trim, 100), .we = Kort((o.WordEind & "").Trim, 100), o.VerkoopprijsToepassen,
                o.StandaardVerkoopprijs, o.PrijstypeKlant, o.PrijsBlokkeren, o.FotosAfdrukken, o.Id
            }, tr)

        ' ::: calculatieregels bewaren
        ' dit is tricky, want de set kolommen kan verschillen
        ' =====================================
        If o.CalculatieGewijzigd Then

            ' bewaar alle kolommen behalve de sleutel en de auditvelden
            Dim kol = (Await conn.QueryAsync(Of String)(
                "SELECT name FROM sys.columns WHERE object_id = OBJECT_ID('TALTENIX.estimate_calculation')",
                transaction:=tr)
            ).Where(Function(k) Not {"estimate_id", "ts_crea", "ts_modif", "user_crea", "user_modif"}.Contains(k)).ToList
            ' Parameters are named c0, c1 and so on by column position, so column names never
            ' become parameter names.
            Dim pcalc = New Dapper.DynamicParameters
            pcalc.Add("Id", o.Id)
            pcalc.Add("wie", wie)
            For k = 0 To kol.Count - 1
                ' Every remaining table column must be a key in the calculation dictionary; a
                ' missing key throws KeyNotFoundException.
                pcalc.Add("c" & k, DirectCast(o.Calculatie, Dictionary(Of String, Object))(kol(k)))
            Next
            ' When there is no calculation row for the offer yet, a new one is inserted instead of
            ' updated.
            Dim nieuw = Not (Await conn.ExecuteScalarAsync(Of Integer)(
                "SELECT COUNT(*) FROM TALTENIX.estimate_calculation WHERE estimate_id = @Id", New With {o.Id}, tr) > 0)

            If Not nieuw Then
                ' bestaande regel bijwerken
                If kol.Count = 0 Then
                    ' This is the last step, so returning here only skips an update that would set
                    ' nothing.
                    Exit Function
                Else
                    ' The index i from Select matches the cN numbering above. Column names are
                    ' bracketed because they come from the catalog.
                    Await conn.ExecuteAsync(
                        $"UPDATE TALTENIX.estimate_calculation SET {String.Join(", ", kol.Select(Function(k, i) $"[{k}] = @c{i}"))}, ts_modif = GETDATE(), user_modif = @wie WHERE estimate_id = @Id", pcalc, tr)
                End If
            Else
                ' nieuwe regel toevoegen
                Await conn.ExecuteAsync(
                    $"INSERT INTO TALTENIX.estimate_calculation (estimate_id, {String.Join(", ", kol.Select(Function(k) $"[{k}]"))}, ts_crea, user_crea) VALUES (@Id, {String.Join(", ", kol.Select(Function(k, i) $"@c{i}"))}, GETDATE(), @wie)", pcalc, tr)
            End If
        End If
    End Function

    Public Async Function StandaardtekstenAsync(eind As Boolean) As Task(Of List(Of Standaardtekst)) Implements IOffertes.StandaardtekstenAsync

        Using conn = Await _db.OpenAsync
            ' The table comes from TekstTabel(eind). NULL descriptions and texts become empty
            ' strings, and the list is sorted by description.
            Return (Await conn.QueryAsync(Of Standaardtekst)($"SELECT id AS Id, ISNULL(descr, N'') AS Omschrijving, ISNULL(CAST(text AS nvarchar(max)), N'') AS Tekst FROM {TekstTabel(eind)} ORDER BY descr")).ToList
        End Using
    End Function

End Class
End Namespace
