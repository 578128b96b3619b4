Imports PrivoNix.Contract
Imports PrivoNix.Boekhouding
Imports PrivoNix.Core
Imports PrivoNix.Data.Boekhouding
Imports Dapper
Imports Microsoft.Data.SqlClient
Imports System.Runtime.CompilerServices
Imports System.Threading

Namespace Boekhouding
Partial Public Class SqlBoekhouding
    Implements IBoekhouding

#Region "Koppelen"

    Public Async Function KoppelRelatieAsync(bedrijf As Integer, relatieId As Integer, code As String) As Task(Of String) Implements IBoekhouding.KoppelRelatieAsync
        ' A null code counts as empty, and the trimmed value is the one compared and stored.
        Dim c = If(code, "").Trim()
        If relatieId = 0 OrElse c = "" Then Return "Kies een relatie en een code."
        Using cn = Await _db.OpenAsync()
            Dim huidig = If(Await cn.ExecuteScalarAsync(Of String)(
                "SELECT LTRIM(RTRIM(ISNULL(ref, N''))) FROM TALTENIX.relation WHERE id = @relatieId",
                New With {relatieId}), "")
            ' is de code hetzelfde als die al bij de relatie staat?
            ' dat is geen botsing: toch het bevestigende zinnetje laten
            ' zien. De vergelijking ook buiten de nullen en zonder
            ' hoofdlettergeheim: "007" staat toch echt voor klant 7, dus
            ' niet "van dit naar dit" laten zien als er niets verandert.
            If String.Equals(huidig, c, StringComparison.OrdinalIgnoreCase) _
               OrElse (c.All(AddressOf Char.IsDigit) AndAlso Cijfers(huidig).TrimStart("0"c) = c.TrimStart("0"c) AndAlso c.TrimStart("0"c) <> "") Then
                ' Returning here skips the update, so ts_modif and user_modif stay unchanged.
                Return $"Dit klantnummer ({huidig}) hoort al bij die code; er verandert niets."
            End If
            ' zit de code nog bij een andere relatie vast?
            Dim al = Await cn.ExecuteScalarAsync(Of String)(
                "SELECT TOP (1) name FROM TALTENIX.relation WHERE ref = @c AND id <> @relatieId",
                New With {c, relatieId})
            If al IsNot Nothing Then Return $"Klantnummer {c} staat al bij {al.Trim()}."
            Await cn.ExecuteAsync(
                "UPDATE TALTENIX.relation SET ref = @c, ts_modif = GETDATE(), user_modif = @wie WHERE id = @relatieId",
                New With {c, relatieId, .wie = Wie})
        End Using
        ' Logging runs after the connection is closed, and only when the company has a link to the
        ' package; otherwise the accepted link is stored but not logged.
        Dim eigen = (Await KoppelingenAsync()).FirstOrDefault(Function(k) k.Bedrijf = bedrijf)
        If eigen IsNot Nothing Then
            Await LogAsync(eigen, "Relatie", relatieId.ToString(),
                New BoekhoudResultaat With {.Ok = True, .ExternId = c,
                    .Melding = "Klantnummer overgenomen uit het pakket"})
        End If
        ' An empty string means the link was stored; every other return is a message for the user,
        ' and none of those paths writes or logs anything.
        Return ""
    End Function

#End Region

    Public Async Function AankopenAsync(bedrijf As Integer, vanaf As Date, Optional annuleer As CancellationToken = Nothing) As Task(Of List(Of PakketAankoop)) Implements IBoekhouding.AankopenAsync
        Dim stekker = Await StekkerAsync(bedrijf)
        Dim regels = Await stekker.Item1.AankopenAsync(vanaf, annuleer)
        ' Fills in the business-side details on the same list before it is returned.
        Await VulTaltenixKantAsync(regels)
        Return regels
    End Function

End Class
End Namespace
