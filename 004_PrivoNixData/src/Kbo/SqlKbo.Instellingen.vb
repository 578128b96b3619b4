' Keeps the connection settings for a separate database (name, login and encrypted password) in
' the ERP settings store, and lists or deletes the current user's saved choices in that database's
' kbo_keuze table. The table methods first resolve the database name and give an empty result when
' it is blank. They then check that the table exists before running SQL, scoping every row by
' company and user. Reading or saving the settings also refreshes the cached name in _database.
Imports PrivoNix.Contract.Globalisatie
Imports PrivoNix.Data.Globalisatie
Imports PrivoNix.Kbo
Imports UglyToad.PdfPig

Imports System.IO.Compression
Imports System.Net.Http
Imports System.Net.Mail
Imports System.Security
Imports System.Text.Encodings.Web
Imports System.Text.Json
Imports Dapper
Imports Microsoft.Data.SqlClient
Imports UglyToad.PdfPig.Content
Imports UglyToad.PdfPig.Core
Imports UglyToad.PdfPig.DocumentLayoutAnalysis
Imports UglyToad.PdfPig.Fonts.Standard14Fonts
Imports UglyToad.PdfPig.Writer


Namespace Kbo

    Partial Public Class SqlKbo

        ''' <summary>
        ''' De namen van alle opgeslagen keuzes in de database.
        ''' </summary>
        Public Async Function KeuzenamenAsync() As Task(Of List(Of String)) Implements IKbo.KeuzenamenAsync
            Dim naam = Await Me.DatabaseNaamAsync
            If naam = "" Then Return New List(Of String)

            Using conn = Await _db.OpenAsync
                If Not Await Me.KeuzeTabelAsync(conn, naam) Then Return New List(Of String)

                ' The database name can only be spliced into the SQL text because identifiers
                ' cannot be parameters, while company, user and name values go as Dapper
                ' parameters; rows with an empty name are left out of the list.
                Return (Await conn.QueryAsync(Of String)($"SELECT naam FROM {DatabasePrefix(naam)}kbo_keuze WHERE bedrijf = @b AND gebruiker = @g AND naam <> N'' ORDER BY naam", New With {.b = Me.Bedrijf, .g = Me.Wie})).ToList
            End Using
        End Function

        ''' <summary>
        ''' Wis de keuze met opgegeven naam.
        ''' </summary>
        Public Async Function WisKeuzeAsync(ByVal keuze As String) As Task Implements IKbo.WisKeuzeAsync
            Dim naam = Await Me.DatabaseNaamAsync
            ' A null or empty choice name deletes nothing, so rows with an empty name, which the
            ' list above hides, are never touched here.
            If naam = "" OrElse String.IsNullOrEmpty(keuze) Then Return

            Using conn = Await _db.OpenAsync
                If Not Await Me.KeuzeTabelAsync(conn, naam) Then Return

                Await conn.ExecuteAsync($"DELETE FROM {DatabasePrefix(naam)}kbo_keuze WHERE bedrijf = @b AND gebruiker = @g AND naam = @n", New With {.b = Me.Bedrijf, .g = Me.Wie, .n = keuze})
            End Using
        End Function

        Public Async Function InstellingenAsync() As Task(Of KboInstellingen) Implements IKbo.InstellingenAsync
            Dim i = New KboInstellingen

            i.Database = (Await _instellingen.ErpWaardeAsync(DatabaseSleutel)).Trim
            i.Login = (Await _instellingen.ErpWaardeAsync(LoginSleutel)).Trim
            ' Only whether a non-empty password decrypts is reported; the password itself is not
            ' returned.
            i.HeeftWachtwoord = Beheer.Bedrijfsgeheim.Ontsleutel(Await _instellingen.ErpWaardeAsync(WachtwoordSleutel)) <> ""

            _database = i.Database
            Return i
        End Function

        Public Async Function BewaarInstellingenAsync(ByVal database As String, ByVal login As String, ByVal wachtwoord As String) As Task Implements IKbo.BewaarInstellingenAsync
            database = (If(database, "")).Trim
            ' An empty name is accepted and clears the setting; any other name must pass
            ' GeldigeNaam because it is later put straight into SQL text.
            If database <> "" AndAlso Not GeldigeNaam(database) Then Throw New InvalidOperationException($"De naam {database} kan niet als database: enkel letters, cijfers en _, beginnend met een letter.")

            Await _instellingen.BewaarErpWaardeAsync(DatabaseSleutel, database)
            Await _instellingen.BewaarErpWaardeAsync(LoginSleutel, (If(login, "")).Trim)
            ' Nothing keeps the stored password, an empty string clears it, and any other value is
            ' stored encrypted.
            If wachtwoord IsNot Nothing Then Await _instellingen.BewaarErpWaardeAsync(WachtwoordSleutel, If(wachtwoord = "", "", Beheer.Bedrijfsgeheim.Versleutel(wachtwoord)))

            _database = database
        End Function

        Private Enum Veldsoort As Integer
            Nummer = 0
            Datum = 1
            Getal = 2
            Tekst = 3
        End Enum

    End Class

End Namespace
