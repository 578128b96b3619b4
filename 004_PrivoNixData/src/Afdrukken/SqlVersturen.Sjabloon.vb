' Builds the mail template for a document kind and language by trying stored settings in a fixed
' order. The public method opens a connection and hands it to the shared overload. That overload
' tries a company-specific template first, then the one keyed with company 0, then a built-in
' appointment default, and finally TALTENIX settings stored as RTF. Settings hold text ids, and
' TxtAsync resolves those ids to text.
Imports Microsoft.Data.SqlClient
Imports Dapper
Imports PrivoNix.Afdrukken

Namespace Afdrukken
Partial Public Class SqlVersturen
    Implements IVersturen

    Private Shared Async Function TxtAsync(conn As SqlConnection, id As String) As Task(Of String)
        Dim i As Integer
        ' An id that is not numeric, is empty, or is zero returns "" without a query. For example,
        ' "15" reads txt_id 15 and "abc" gives "".
        If Integer.TryParse(id, i) AndAlso i <> 0 Then
            Dim txt = Await conn.ExecuteScalarAsync(Of String)("SELECT CAST(txt AS nvarchar(max)) FROM TALTENIX.txt WHERE txt_id = @n", New With {.n = i})
            ' A missing row yields Nothing, which becomes "".
            Return If(txt, "")
        Else
            Return ""
        End If
    End Function

    Public Async Function SjabloonAsync(soort As DocumentSoort, taal As Integer, Optional bedrijf As Integer = Nothing) As Task(Of MailSjabloon) Implements IVersturen.SjabloonAsync
        ' The connection is disposed only after the awaited overload finishes.
        Using conn = Await _db.OpenAsync
            Return Await SjabloonAsync(conn, soort, taal, bedrijf)
        End Using
    End Function

    Private Shared Async Function SjabloonAsync(conn As SqlConnection, soort As DocumentSoort, taal As Integer, Optional bedrijf As Integer = Nothing) As Task(Of MailSjabloon)
        Dim txt As String
        ' An omitted bedrijf is 0, so the company branch is skipped. A negative value also skips
        ' it.
        If bedrijf > 0 Then
            Dim tekstsleutel = EigenSleutel(soort, "Tekst", taal, bedrijf)
            Dim txtid = Await InstellingAsync(conn, tekstsleutel)

            ' Both "" and "0" mean no company template is set, so the code falls through to the
            ' general lookup.
            If txtid <> "" AndAlso txtid <> "0" Then
                Dim s As New MailSjabloon With {.Soort = soort, .Taal = taal, .Bedrijf = bedrijf, .IsEigen = True}
                s.Html = Await TxtAsync(conn, txtid)

                ' The subject setting holds a text id and is resolved the same way as the body. Cc
                ' and Bcc are used as stored.
                s.Onderwerp = Await TxtAsync(conn, Await InstellingAsync(conn, EigenSleutel(soort, "Onderwerp", taal, bedrijf)))
                s.Cc = Await InstellingAsync(conn, EigenSleutel(soort, "Cc", taal, bedrijf))
                s.Bcc = Await InstellingAsync(conn, EigenSleutel(soort, "Bcc", taal, bedrijf))

                Return s
            End If
        End If

        Dim g As New MailSjabloon With {.Soort = soort, .Taal = taal}

        'Eerst oude vorm
        txt = Await InstellingAsync(conn, EigenSleutel(soort, "Tekst", taal, 0))
        If txt <> "" AndAlso txt <> "0" Then

            g.IsEigen = True
            g.Html = Await TxtAsync(conn, txt)

            g.Onderwerp = Await TxtAsync(conn, Await InstellingAsync(conn, EigenSleutel(soort, "Onderwerp", taal, 0)))
            g.Cc = Await InstellingAsync(conn, EigenSleutel(soort, "Cc", taal, 0))
            g.Bcc = Await InstellingAsync(conn, EigenSleutel(soort, "Bcc", taal, 0))

        ElseIf soort = DocumentSoort.Afspraak OrElse soort = DocumentSoort.Afspraakbevestiging Then
            'Dan een STANDAARD
            Dim afspraak = StandaardAfspraak(soort, taal)

            g.Onderwerp = afspraak.Item1
            ' Item1 is the subject. Item2 is plain text converted to HTML. Cc and Bcc stay unset.
            g.Html = TekstNaarHtml(afspraak.Item2)

        Else
            ' These texts are RTF, so they are converted to plain text, and the subject is
            ' trimmed.
            g.Onderwerp = RtfNaarTekst(Await TxtAsync(conn, Await TaltenixInstellingAsync(conn, soort, "Subject", taal))).Trim
            g.Html = TekstNaarHtml(RtfNaarTekst(Await TxtAsync(conn, Await TaltenixInstellingAsync(conn, soort, "Body", taal))))
            g.Cc = Await TaltenixInstellingAsync(conn, soort, "CC", taal)
            g.Bcc = Await TaltenixInstellingAsync(conn, soort, "BCC", taal)

        End If

        Return g

    End Function

End Class

End Namespace
