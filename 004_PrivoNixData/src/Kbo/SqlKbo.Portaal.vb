' Links companies to relations as prospects, looks prospects up again, and lists and downloads
' files from the KBO portal through one logged-in session. The session is created on first use and
' kept in _portaal, so later calls reuse it without logging in again. It is disposed and cleared
' when the file page shows no zips, so the next call logs in again.
Option Strict On
Option Explicit On
Option Infer On

Imports System.IO.Compression
Imports Microsoft.Data.SqlClient
Imports Dapper
Imports PrivoNix.Extensies
Imports PrivoNix.Kbo
Imports System.Threading

Namespace Kbo
''' <summary>
''' Zie <see cref="IKbo"/>
''' </summary>
Partial Public Class SqlKbo

    ''' <summary>
    ''' Zie <see cref="IKbo.KoppelRelatieAsync(KboOnderneming, Integer)"/>
    ''' </summary>
    Public Async Function KoppelRelatieAsync(o As KboOnderneming, relatieId As Integer) As Task Implements IKbo.KoppelRelatieAsync
        Using db = Await _db.OpenAsync(Nothing)
            Await db.ExecuteAsync(OpvolgingTabellen)

            ' An empty status on the company is replaced by the first entry of
            ' KboOpvolging.Statussen.
            Await db.ExecuteAsync(ProspectSql(False), ProspectWaarden(o, If(o.Status <> "", o.Status, KboOpvolging.Statussen(0)), o.OpvolgenOp, relatieId))
        End Using
    End Function

    Private Async Function PortaalAsync(annuleer As CancellationToken) As Task(Of KboPortaal)

        ' Returns the cached session, skipping settings lookup and login.
        If _portaal IsNot Nothing Then Return _portaal

        Dim gebruiker = (Await _instellingen.ErpWaardeAsync(LoginSleutel)).Trim()
        Dim wachtwoord = Beheer.Bedrijfsgeheim.Ontsleutel(Await _instellingen.ErpWaardeAsync(WachtwoordSleutel))

        Dim nieuw As New KboPortaal(Await _instellingen.ErpWaardeAsync(UrlSleutel))
        ' A portal whose login fails is disposed and the error rethrown, so only logged-in
        ' sessions reach _portaal.
        Try
            Await nieuw.AanmeldenAsync(gebruiker, wachtwoord, annuleer)
        Catch
            nieuw.Dispose()
            Throw
        End Try

        _portaal = nieuw
        Return nieuw
    End Function


    ''' <summary>
    ''' Zie <see cref="IKbo.BestandenOpPortaalAsync()"/>
    ''' </summary>
    Public Async Function BestandenOpPortaalAsync() As Task(Of List(Of KboBestand)) Implements IKbo.BestandenOpPortaalAsync
        Dim pagina = Await (Await PortaalAsync(CancellationToken.None)).BestandenAsync(CancellationToken.None)
        ' Op de pagina staat niets; onmogelijk om een lijst met zips te verkrijgen
        If pagina.Item1.Count = 0 Then
            ' Dropping the session here makes the next PortaalAsync call log in afresh.
            _portaal?.Dispose()
            _portaal = Nothing
            Throw New InvalidOperationException($"Op de pagina met bestanden van de KBO-portal ({pagina.Item2}) staan geen zips. Links op de pagina: {String.Join(" ", pagina.Item3)}")
        End If
        ' Orders files by Extract first, then by name within each group.
        Return pagina.Item1.OrderBy(Function(b) b.Extract).ThenBy(Function(b) b.Naam).ToList
    End Function

    ''' <summary>
    ''' Zie <see cref="IKbo.DownloadAsync(KboBestand, String, IProgress(Of String), CancellationToken)"/>
    ''' </summary>
    Public Async Function DownloadAsync(bestand As KboBestand, map As String, voortgang As IProgress(Of String), annuleer As CancellationToken) As Task(Of String) Implements IKbo.DownloadAsync
        Return Await (Await PortaalAsync(annuleer)).DownloadAsync(bestand, map, voortgang, annuleer)
    End Function

    ''' <summary>
    ''' Zie <see cref="IKbo.ProspectVanRelatieAsync(Integer, String)"/>
    ''' </summary>
    ''' <returns>Een prospect met opvolging, als ze bestaat.</returns>
    Public Async Function ProspectVanRelatieAsync(relatieId As Integer, btw As String) As Task(Of KboOnderneming) Implements IKbo.ProspectVanRelatieAsync

        Dim nr = Extensiesleutel.NormaliseerBtw(btw)

        Using db = Await _db.OpenAsync(Nothing)
            ' Without the follow-up data there is nothing to query, so the lookup returns Nothing.
            If Not Await OpvolgingBestaatAsync(db) Then Return Nothing

            ' A match on relation id sorts first; the VAT branch is active only for a non-zero
            ' number. For example, an empty btw normalizes to "", so nr becomes 0 and only
            ' relatie_id = 7 can match.
            Dim prospect = Await db.QueryFirstOrDefaultAsync(Of (ondernemingsNummer As Long, naam As String, status As String, wie As String, opvolgenOp As Date?))(
                "
SELECT TOP (1) onderneming, naam, status, ISNULL(wie, N''), opvolgen_op FROM TALTENIX.erp_prospect
WHERE relatie_id = @rel OR (@nr <> 0 AND onderneming = @nr) ORDER BY CASE WHEN relatie_id = @rel THEN 0 ELSE 1 END", New With {.rel = relatieId, .nr = If(nr = "", 0L, CLng(nr))})

            ' With no row, the default tuple has company number 0, which is treated as not found.
            If prospect.ondernemingsNummer = 0 Then Return Nothing
            ' RelatieId is the requested id even when the row matched only on VAT number; null
            ' texts become empty strings.
            Return New KboOnderneming With {.Id = prospect.ondernemingsNummer, .Naam = If(prospect.naam, ""), .Status = If(prospect.status, ""), .Wie = If(prospect.wie, ""), .OpvolgenOp = prospect.opvolgenOp, .RelatieId = relatieId}
        End Using

    End Function

End Class
End Namespace
