' Reads and writes the three extra-field labels for work orders, loads the work-order list view,
' and lists or fetches stored work-order photos. Each method opens its own connection through _db.
' The label reader and writer share the extra_fields_labels row keyed by ExtraVeldenDocument.
' FotosAsync returns only photo metadata, so a caller picks a sequence number there and passes it
' to FotoAsync to get the bytes.
Imports PrivoNix.Contract
Imports PrivoNix.Data.Lijsten
Imports PrivoNix.Documenten
Imports PrivoNix.Lijsten
Imports Dapper
Imports Microsoft.Data.SqlClient

Namespace Documenten

    Partial Public Class SqlWerkbonnen

        Implements IWerkbonnen

        Public Async Function ExtraVeldNamenAsync() As Task(Of String()) Implements IWerkbonnen.ExtraVeldNamenAsync
            Using conn = Await _db.OpenAsync()
                ' When no row exists for the document, the default tuple holds three Nothing
                ' values, which label turns into empty strings.
                Dim rij = Await conn.QueryFirstOrDefaultAsync(Of (String, String, String))("SELECT ISNULL(param1_descr_l1, N''), ISNULL(param2_descr_l1, N''), ISNULL(param3_descr_l1, N'')
                     FROM TALTENIX.extra_fields_labels WHERE document = @doc",
                    New With {.doc = ExtraVeldenDocument})
                ' Trims each value and blanks out the placeholder text "Wijzig label" in any
                ' letter case, so "  wijzig LABEL " and Nothing both yield "".
                Dim label = Function(s As String) If(Not If(s, "").Trim().Equals("Wijzig label", StringComparison.OrdinalIgnoreCase), If(s, "").Trim(), "")
                Return {label(rij.Item1), label(rij.Item2), label(rij.Item3)}
            End Using
        End Function

        Public Async Function WeergaveAsync(kolommen As IList(Of String), vanaf As DateTime?, maximum As Integer,
                                            Optional annuleer As System.Threading.CancellationToken = Nothing) As Task(Of WeergaveData) Implements IWerkbonnen.WeergaveAsync
            Using conn = Await _db.OpenAsync(annuleer)
                ' Passes the key column, the FROM clause with its lookups, a filter dropping rows
                ' named 'xxx', the date column with vanaf and maximum, and newest-first ordering
                ' with id as tie-breaker. The text joins apply only to non-zero text ids.
                Return Await SqlWeergave.LaadAsync(conn, WeergaveCatalogus(), kolommen, "w.id",
                    $"
FROM TALTENIX.workdoc AS w
LEFT JOIN TALTENIX.txt AS t ON t.txt_id = w.workdescr AND ISNULL(w.workdescr, 0) <> 0
LEFT JOIN TALTENIX.txt AS o ON o.txt_id = w.remark AND ISNULL(w.remark, 0) <> 0
LEFT JOIN {_db.[Sys]}code AS s ON s.code = 57 AND s.value = w.status",
                    "ISNULL(w.name, N'') <> N'xxx'",
                    "w.[date]", "w.[date] DESC, w.id DESC", vanaf, maximum, annuleer)
            End Using
        End Function

        Public Async Function BewaarExtraVeldNamenAsync(namen As String()) As Task Implements IWerkbonnen.BewaarExtraVeldNamenAsync
            Dim waarden = ExtraWaarden(namen)
            Using conn = Await _db.OpenAsync()
                ' A single batch updates the existing label row or inserts one when the document
                ' has none.
                Await conn.ExecuteAsync("
IF EXISTS (SELECT 1 FROM TALTENIX.extra_fields_labels WHERE document = @doc)
    UPDATE TALTENIX.extra_fields_labels SET param1_descr_l1 = @a, param2_descr_l1 = @b, param3_descr_l1 = @c WHERE document = @doc;
ELSE
    INSERT INTO TALTENIX.extra_fields_labels (document, param1_descr_l1, param2_descr_l1, param3_descr_l1) VALUES (@doc, @a, @b, @c);",
                    New With {.doc = ExtraVeldenDocument, .a = waarden(0), .b = waarden(1), .c = waarden(2)})
            End Using
        End Function

        ' De drie labels zoals ze bewaard worden: een ontbrekend label wordt leeg, een langer wordt
        ' afgekapt op 30 tekens (zoals bij de facturen).
        Private Shared Function ExtraWaarden(namen As String()) As String()
            ' Nothing or a short array is padded with "", and extra names past the third are
            ' ignored, so {"Kleur"} becomes {"Kleur", "", ""}.
            Return Enumerable.Range(0, 3).Select(Function(i) Left(If(namen IsNot Nothing AndAlso namen.Length > i, namen(i), ""), 30)).ToArray()
        End Function

        Public Async Function FotosAsync(werkbon As String) As Task(Of List(Of WerkbonFoto)) Implements IWerkbonnen.FotosAsync
            Using conn = Await _db.OpenAsync()
                ' DATALENGTH reports each picture's size without sending its bytes, and a NULL
                ' picture counts as 0.
                Dim rijen = Await conn.QueryAsync(Of WerkbonFoto)("SELECT seq_nr AS Volgnr, ISNULL(filename, N'') AS Bestandsnaam, ISNULL(CAST(DATALENGTH(picture) AS bigint), 0) AS Grootte
                     FROM TALTENIX.workdoc_pictures WHERE workdoc_id = @werkbon ORDER BY seq_nr",
                     New With {.werkbon = werkbon})
                Return rijen.ToList()
            End Using
        End Function

        Public Async Function FotoAsync(werkbon As String, volgnr As Integer) As Task(Of Byte()) Implements IWerkbonnen.FotoAsync
            Using conn = Await _db.OpenAsync()
                ' Returns Nothing when no row matches the work order and sequence number.
                Return Await conn.ExecuteScalarAsync(Of Byte())("SELECT picture FROM TALTENIX.workdoc_pictures WHERE workdoc_id = @werkbon AND seq_nr = @volgnr",
                                                                New With {.werkbon = werkbon, .Volgnr = volgnr})
            End Using
        End Function

    End Class

End Namespace
