' Reads and stores the three custom invoice field labels per language in the single-row
' invoice_extra_fields table. Reading falls back to the language-1 label when the requested one is
' empty; saving updates the row if it exists and inserts it otherwise.
Imports System.Threading
Imports Dapper
Imports PrivoNix.Data.Relaties
Imports PrivoNix.Documenten
Imports PrivoNix.Lijsten

Namespace Documenten


    Partial Public Class SqlFacturen
        Implements IFacturen, IWeergavebron

        ' Aangepaste velden

        Public Async Function ExtraVeldNamenAsync(ByVal taal As Integer) As Task(Of String()) Implements IFacturen.ExtraVeldNamenAsync
            ' Languages outside 1–4 become 1 (taal 7 reads the l1 columns). This matters because l
            ' is interpolated into the column names.
            Dim l = If(taal >= 1 AndAlso taal <= 4, taal, 1)

            Using c = Await _db.OpenAsync(CancellationToken.None)
                ' With no row in the table, the default tuple holds three Nothing values, which
                ' maskeer turns into empty strings.
                Dim rij = Await c.QueryFirstOrDefaultAsync(Of (String, String, String))(
                    $"SELECT TOP (1) COALESCE(NULLIF(param1_descr_l{l}, N''), param1_descr_l1, N''), COALESCE(NULLIF(param2_descr_l{l}, N''), param2_descr_l1, N''),
                             COALESCE(NULLIF(param3_descr_l{l}, N''), param3_descr_l1, N'') FROM TALTENIX.invoice_extra_fields")

                ' Trims each label, and turns null or "Wijzig label" (any case) into an empty
                ' string.
                Dim maskeer = Function(s As String) If(If(s, "").Trim.Equals("Wijzig label", StringComparison.OrdinalIgnoreCase), "", If(s, "").Trim)

                Return {maskeer(rij.Item1), maskeer(rij.Item2), maskeer(rij.Item3)}
            End Using

        End Function

        Public Async Function BewaarExtraVeldNamenAsync(taal As Integer, namen() As String) As Task Implements IFacturen.BewaarExtraVeldNamenAsync
            Dim l = If(taal >= 1 AndAlso taal <= 4, taal, 1)
            ' A null array or a missing index gives an empty name. Each name is cut to 30
            ' characters, so a 35-character name keeps its first 30.
            Dim naam = Function(index As Integer) Left(If(namen IsNot Nothing AndAlso namen.Length > index, namen(index), ""), 30)

            Using c = Await _db.OpenAsync(CancellationToken.None)
                ' Only the chosen language's three columns are written. An insert leaves the other
                ' languages' columns unset.
                Await c.ExecuteAsync(
                    $"
IF EXISTS (SELECT 1 FROM TALTENIX.invoice_extra_fields)
    UPDATE TALTENIX.invoice_extra_fields SET param1_descr_l{l} = @a, param2_descr_l{l} = @b, param3_descr_l{l} = @c, ts_modif = GETDATE(), user_modif = @wie;
ELSE
    INSERT INTO TALTENIX.invoice_extra_fields (param1_descr_l{l}, param2_descr_l{l}, param3_descr_l{l}, ts_crea, user_crea) VALUES (@a, @b, @c, GETDATE(), @wie);",
                    New With {.a = naam(0), .b = naam(1), .c = naam(2), .wie = RelatieHulp.Kort(_db.Gebruiker, 30)})
            End Using
        End Function

    End Class

End Namespace
