Imports System.Net.Mail
Imports PrivoNix.Afdrukken
Imports Dapper
Imports Microsoft.Data.SqlClient

Namespace Afdrukken
Partial Public Class SqlVersturen
    Implements IVersturen

    ''' <summary>
    ''' Afzender van een specifiek bedrijf. "" als die niet ingesteld is.
    ''' </summary>
    Private Shared Async Function AfzenderAsync(conn As SqlConnection, bedrijf As Integer) As Task(Of String)
        ' Ids of zero or less have no settings key, so no query is run.
        If bedrijf <= 0 Then Return ""

        Dim a = Await InstellingAsync(conn, AfzenderSleutel(bedrijf))

        Return a.Trim()
    End Function

    ''' <summary>
    ''' Data voor de selectielijst van bedrijven die als afzender van facturen
    ''' kunnen gebruikt worden (code 61) - id, naam en afzendadres, in
    ''' volgorde van id. "" als geen afzender gekend is.
    ''' </summary>
    Public Async Function MailBedrijvenAsync() As Task(Of List(Of MailBedrijf)) Implements IVersturen.MailBedrijvenAsync
        Using c = Await _db.OpenAsync()
            ' With only one company there is nothing to choose, so the list stays empty.
            If Not Await MeerdereBedrijvenAsync(c) Then Return New List(Of MailBedrijf)

            Dim lijst = (Await c.QueryAsync(Of MailBedrijf)(
                $"SELECT value AS Id, LTRIM(RTRIM(ISNULL(descr_l1, N''))) AS Naam FROM {_db.Sys}code WHERE code = 61 AND value > 0 ORDER BY value"
            )).ToList()

            For Each b In lijst
                ' A company with a blank description is shown as, for example, "Bedrijf 3".
                If b.Naam = "" Then b.Naam = $"Bedrijf {b.Id}"

                ' This is one settings query per company, all on the same open connection.
                b.Afzender = Await AfzenderAsync(c, b.Id)
            Next

            Return lijst
        End Using
    End Function

    ''' <summary>
    ''' Bewaar de afzender van een bedrijf. Enkel het e-mailadres (geen naam) wordt
    ''' geaccepteerd; "" haalt de instelling terug weg.
    ''' </summary>
    Public Async Function BewaarAfzenderAsync(bedrijf As Integer, afzender As String) As Task Implements IVersturen.BewaarAfzenderAsync
        If bedrijf <= 0 Then Return

        ' A Nothing afzender is treated as "", which removes the setting.
        Dim a As String = If(afzender, "").Trim()

        If a <> "" Then
            Dim m As MailAddress = Nothing

            If Not MailAddress.TryCreate(a, m) OrElse m.Address <> a Then
                Throw New ArgumentException($"""{a}"" is geen geldig e-mailadres. Vul enkel het adres in, bv. facturen@bedrijf.be.")
            End If
        End If

        Dim sleutel = AfzenderSleutel(bedrijf)
        Dim gebruiker = _db.Gebruiker

        Using c = Await _db.OpenAsync()
            ' Clearing deletes the row rather than storing "", so AfzenderAsync falls back to ""
            ' when no key exists.
            If a = "" Then
                Await c.ExecuteAsync("DELETE FROM TALTENIX.settings WHERE setting_key = @sleutel", New With {sleutel})
            Else
                ' This is an upsert. On update only the modif columns change, so ts_crea and
                ' user_crea keep the original creation.
                Await c.ExecuteAsync("
IF EXISTS (SELECT 1 FROM TALTENIX.settings WHERE setting_key = @sleutel)
    UPDATE TALTENIX.settings SET setting_value = @waarde, ts_modif = GETDATE(), user_modif = @gebruiker WHERE setting_key = @sleutel
ELSE
    INSERT INTO TALTENIX.settings (setting_key, setting_value, ts_crea, user_crea, ts_modif, user_modif) VALUES (@sleutel, @waarde, GETDATE(), @gebruiker, GETDATE(), @gebruiker)",
                                     New With {sleutel, .waarde = a, gebruiker})
            End If
        End Using
    End Function

    ''' <summary>
    ''' Zoekt de eerste niet-lege taltenix-instelling bij een van schermen.
    ''' </summary>
    Private Shared Async Function TaltenixInstellingAsync(conn As SqlConnection, soort As DocumentSoort, naam As String, taal As Integer) As Task(Of String)
        For Each scherm In Schermen(soort)
            Dim waarde = Await conn.ExecuteScalarAsync(Of String)(
                "SELECT setting_value FROM TALTENIX.settings WHERE setting_key = @k",
                New With {.k = $"{scherm}\mnuActionEmail{naam}{taal}"}
            )

            ' A value of "0" counts as unset, just like blank. The first screen in Schermen(soort)
            ' with a real value wins, so the order of that list decides.
            If Not String.IsNullOrWhiteSpace(waarde) AndAlso waarde <> "0" Then Return waarde
        Next

        Return ""
    End Function

    ''' <summary>
    ''' Waarde van een instelling binnen een bestaande connectie.
    ''' "" als de instelling niet bestaat.
    ''' </summary>
    Private Shared Async Function InstellingAsync(conn As SqlConnection, sleutel As String) As Task(Of String)
        Dim a = Await conn.ExecuteScalarAsync(Of String)(
            "SELECT setting_value FROM TALTENIX.settings WHERE setting_key = @sleutel",
            New With {sleutel}
        )

        If a Is Nothing Then
            a = ""
        End If

        Return a
    End Function

    Partial Private Class DocRij
        Public Property gemeente As String
        Public Property tel As String
        Public Property btw As String
        Public Property opm1 As String
        Public Property opm2 As String
        Public Property res1 As String
        Public Property res2 As String
        Public Property relref As String
        Public Property Extra As New List(Of (String, String))
    End Class

End Class
End Namespace
