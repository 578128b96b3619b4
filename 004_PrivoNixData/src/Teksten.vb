' Saves and reads free texts in TALTENIX.txt by integer id, where id 0 means no text. Saving
' inserts when the id is 0 and updates otherwise, returning the id the caller should keep. Reading
' returns an empty string instead of null.
Imports Microsoft.Data.SqlClient

Public NotInheritable Class Teksten

    Private Sub New()
    End Sub

    ' ══════════════════════════════════════════════════════════════
    '  Teksten (TALTENIX.txt)
    ' ══════════════════════════════════════════════════════════════

    Public Shared Async Function BewaarAsync(conn As SqlConnection, tx As SqlTransaction, txtId As Integer, tekst As String, gebruiker As String) As Task(Of Integer)

        ' Null text becomes empty, so the blank check below never sees Nothing.
        tekst = If(tekst, "")

        If txtId = 0 Then
            ' Blank new text creates no row and keeps 0, but an existing id is updated even with
            ' blank text.
            If tekst.Trim = "" Then Return 0
            Dim nieuwId = Await Nummering.MaxPlusEenAsync(conn, tx, "TALTENIX.txt", "txt_id", 101, "", Nothing)
            ' The counter only moves forward: new id 105 with value_lng 103 becomes 106, but with
            ' 110 it stays.
            Await Dapper.SqlMapper.ExecuteAsync(conn, "INSERT INTO TALTENIX.txt (txt_id, txt, user_crea, ts_crea) VALUES (@id, @tekst, @gebruiker, GETDATE());
                 UPDATE TALTENIX.parameter SET value_lng = @id + 1 WHERE [key] = N'txt' AND ISNULL(value_lng, 0) <= @id;", New With {.id = nieuwId, tekst, gebruiker}, tx)
            Return nieuwId
        Else
            Await Dapper.SqlMapper.ExecuteAsync(conn, "UPDATE TALTENIX.txt SET txt = @tekst, user_modif = @gebruiker, ts_modif = GETDATE() WHERE txt_id = @txtId", New With {txtId, tekst, gebruiker}, tx)
            Return txtId
        End If

    End Function

    Public Shared Async Function LeesAsync(conn As SqlConnection, txtId As Integer) As Task(Of String)

        If txtId = 0 Then Return ""

        Dim tekst = Await Dapper.SqlMapper.ExecuteScalarAsync(Of String)(conn, "SELECT txt FROM TALTENIX.txt WHERE txt_id = @txtId", New With {.txtId = txtId})
        Return If(tekst, "")

    End Function

    ''' <summary>
    ''' Runs the same read inside the given transaction, for rows written earlier in it.
    ''' </summary>
    Public Shared Async Function LeesAsync(conn As SqlConnection, tx As SqlTransaction, txtId As Integer) As Task(Of String)

        If txtId = 0 Then Return ""

        Dim tekst = Await Dapper.SqlMapper.ExecuteScalarAsync(Of String)(conn, "SELECT txt FROM TALTENIX.txt WHERE txt_id = @txtId", New With {.txtId = txtId}, tx)
        Return If(tekst, "")

    End Function

End Class
