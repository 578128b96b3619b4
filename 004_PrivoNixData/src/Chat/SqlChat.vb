' Chat conversations, memberships, messages, attachments, read marks, reactions and presence live
' in SQL Server tables, and this part of the class holds the table-creation script, the shared SQL
' fragments and the lookups of users and groups. Every query is built as text, with the database
' object's schema prefix placed directly before each table name, so the fragments
' ActieveGebruikers, BerichtSelect and MijnGesprekken can be nested into larger statements. Each
' lookup opens a connection, runs Dapper queries whose column aliases match the property names of
' the result types, and disposes the connection when the Using block ends.
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Text.Json
Imports System.Text.RegularExpressions
Imports PrivoNix.Chat
Imports Dapper

Namespace Chat

  ''' <summary>
  ''' Chatfunctionaliteit op SQL-server: een gebruiker kan meerdere gesprekken voeren,
  ''' dat zijn 1-op-1-gesprekken en groepsgesprekken met elk een eigen naam. Een
  ''' bericht draagt tekst of een bijlage (die alleen onder een bericht bestaat).
  ''' Iedere lezer houdt eigen leespunt, dus verschilt het aantal ongelezen berichten
  ''' per ontvanger.
  ''' </summary>
  Partial Public Class SqlChat
    Implements IChat

    ''' <summary>Maximale grootte van een bijlage: 10 MB.</summary>
    Public Const MaxBijlage As Integer = 10 * 1024 * 1024

    ''' <summary>De database waarin de berichten staan.</summary>
    Private ReadOnly _db As TaltenixDatabase

    Private _klaar As Boolean

    ''' <summary>
    ''' Each CREATE TABLE is guarded by an OBJECT_ID check, so the script can run repeatedly: it
    ''' only creates tables that are missing and never alters existing ones. The composite keys
    ''' enforce one membership per user per conversation, one read mark per message per reader, and
    ''' one row per user, message and emoji, so a user may add several different reactions but each
    ''' emoji only once.
    ''' </summary>
    Private Const MaakTabellen As String = "
IF OBJECT_ID(N'TALTENIX.erp_chat_gesprek', N'U') IS NULL
CREATE TABLE TALTENIX.erp_chat_gesprek (
    id int IDENTITY(1, 1) NOT NULL CONSTRAINT PK_erp_chat_gesprek PRIMARY KEY,
    soort tinyint NOT NULL, naam nvarchar(100) NULL, door_id int NOT NULL,
    aangemaakt datetime NOT NULL CONSTRAINT DF_erp_chat_gesprek_aangemaakt DEFAULT GETDATE(),
    laatste_id int NOT NULL CONSTRAINT DF_erp_chat_gesprek_laatste DEFAULT 0);
IF OBJECT_ID(N'TALTENIX.erp_chat_lid', N'U') IS NULL
CREATE TABLE TALTENIX.erp_chat_lid (
    gesprek_id int NOT NULL, user_id int NOT NULL,
    sinds datetime NOT NULL CONSTRAINT DF_erp_chat_lid_sinds DEFAULT GETDATE(),
    gelezen_tot int NOT NULL CONSTRAINT DF_erp_chat_lid_gelezen DEFAULT 0,
    beheerder bit NOT NULL CONSTRAINT DF_erp_chat_lid_beheerder DEFAULT 0,
    stil bit NOT NULL CONSTRAINT DF_erp_chat_lid_stil DEFAULT 0,
    actief bit NOT NULL CONSTRAINT DF_erp_chat_lid_actief DEFAULT 1,
    CONSTRAINT PK_erp_chat_lid PRIMARY KEY (gesprek_id, user_id),
    INDEX IX_erp_chat_lid_user (user_id));
IF OBJECT_ID(N'TALTENIX.erp_chat_bijlage', N'U') IS NULL
CREATE TABLE TALTENIX.erp_chat_bijlage (
    id int IDENTITY(1, 1) NOT NULL CONSTRAINT PK_erp_chat_bijlage PRIMARY KEY,
    naam nvarchar(260) NOT NULL, soort varchar(100) NOT NULL, grootte int NOT NULL, hash char(64) NOT NULL,
    data varbinary(max) NOT NULL, door_id int NOT NULL,
    ts datetime NOT NULL CONSTRAINT DF_erp_chat_bijlage_ts DEFAULT GETDATE(),
    INDEX IX_erp_chat_bijlage_hash (hash));
IF OBJECT_ID(N'TALTENIX.erp_chat_bericht', N'U') IS NULL
CREATE TABLE TALTENIX.erp_chat_bericht (
    id int IDENTITY(1, 1) NOT NULL CONSTRAINT PK_erp_chat_bericht PRIMARY KEY,
    gesprek_id int NOT NULL, van_id int NOT NULL, tekst nvarchar(max) NULL,
    verstuurd datetime NOT NULL CONSTRAINT DF_erp_chat_bericht_verstuurd DEFAULT GETDATE(),
    gewijzigd datetime NULL, verwijderd datetime NULL, bijlage_id int NULL, antwoord_op int NULL,
    INDEX IX_erp_chat_bericht_gesprek (gesprek_id, id));
IF OBJECT_ID(N'TALTENIX.erp_chat_gelezen', N'U') IS NULL
CREATE TABLE TALTENIX.erp_chat_gelezen (
    bericht_id int NOT NULL, user_id int NOT NULL,
    op datetime NOT NULL CONSTRAINT DF_erp_chat_gelezen_op DEFAULT GETDATE(),
    CONSTRAINT PK_erp_chat_gelezen PRIMARY KEY (bericht_id, user_id));
IF OBJECT_ID(N'TALTENIX.erp_chat_reactie', N'U') IS NULL
CREATE TABLE TALTENIX.erp_chat_reactie (
    bericht_id int NOT NULL, user_id int NOT NULL, emoji nvarchar(16) NOT NULL,
    op datetime NOT NULL CONSTRAINT DF_erp_chat_reactie_op DEFAULT GETDATE(),
    CONSTRAINT PK_erp_chat_reactie PRIMARY KEY (bericht_id, user_id, emoji));
IF OBJECT_ID(N'TALTENIX.erp_chat_aanwezig', N'U') IS NULL
CREATE TABLE TALTENIX.erp_chat_aanwezig (
    user_id int NOT NULL CONSTRAINT PK_erp_chat_aanwezig PRIMARY KEY, laatst datetime NOT NULL);"

    Public Sub New(db As TaltenixDatabase)
      _db = db
    End Sub

    ''' <summary>Schema waarin de chattabellen staan.</summary>
    Private ReadOnly Property SchemaPrefix As String
      Get
        ' The prefix is read on each use rather than cached, and it is concatenated straight onto
        ' table names, so it must carry its own trailing separator: "dbo." gives
        ' "dbo.erp_chat_lid".
        Return _db.SchemaPrefix
      End Get
    End Property

    ''' <summary>Subselect met de id's van de niet-geschorste gebruikers (geen TALTENIX-groepen).</summary>
    Private ReadOnly Property ActieveGebruikers As String
      Get
        ' The user table holds both people and groups; a NULL or 0 group flag means a person, a
        ' NULL active flag counts as active, and an empty login excludes the row. The result is a
        ' single id column so it can sit inside IN (...).
        Return $"SELECT id FROM {SchemaPrefix}[user] WHERE ISNULL([group], 0) = 0 AND ISNULL(fl_active, 1) <> 0 AND ISNULL(login, N'') <> N''"
      End Get
    End Property

    ''' <summary>Basis-SELECT voor een bericht met alle velden die de weergave nodig heeft.</summary>
    Private ReadOnly Property BerichtSelect As String
      Get
        ' No WHERE or ORDER BY is included, so callers append their own. Deleted messages return
        ' empty text and no attachment id. GelezenAantal and Ontvangers both leave out the sender,
        ' so 2 and 3 mean two of the three other active members have a read mark. The reply
        ' preview is the first 200 characters of the quoted text, "[bijlage]" when it has only an
        ' attachment, or "Bericht verwijderd" when it was deleted.
        Return $"
SELECT b.id AS Id, b.gesprek_id AS GesprekId, b.van_id AS VanId, LTRIM(RTRIM(ISNULL(NULLIF(u.name, N''), u.login))) AS VanNaam,
       CASE WHEN b.verwijderd IS NULL THEN ISNULL(b.tekst, N'') ELSE N'' END AS Tekst, b.verstuurd AS Verstuurd, b.gewijzigd AS Gewijzigd,
       b.verwijderd AS Verwijderd, CASE WHEN b.verwijderd IS NULL THEN b.bijlage_id END AS BijlageId, ISNULL(j.naam, N'') AS BijlageNaam,
       ISNULL(j.soort, '') AS BijlageSoort, ISNULL(j.grootte, 0) AS BijlageGrootte,
       (SELECT COUNT(*) FROM {SchemaPrefix}erp_chat_gelezen AS r WHERE r.bericht_id = b.id AND r.user_id <> b.van_id) AS GelezenAantal,
       (SELECT COUNT(*) FROM {SchemaPrefix}erp_chat_lid AS l2 WHERE l2.gesprek_id = b.gesprek_id AND l2.actief = 1 AND l2.user_id <> b.van_id) AS Ontvangers,
       b.antwoord_op AS AntwoordOp,
       CASE WHEN a.verwijderd IS NULL THEN LEFT(ISNULL(a.tekst, CASE WHEN a.bijlage_id IS NOT NULL THEN N'[bijlage]' ELSE N'' END), 200) ELSE N'Bericht verwijderd' END AS AntwoordTekst,
       ISNULL(LTRIM(RTRIM(ISNULL(NULLIF(ua.name, N''), ua.login))), N'') AS AntwoordVan,
       ISNULL(g.naam, N'') AS GesprekNaam, g.soort AS GesprekSoort
FROM {SchemaPrefix}erp_chat_bericht AS b
JOIN {SchemaPrefix}erp_chat_gesprek AS g ON g.id = b.gesprek_id
LEFT JOIN {SchemaPrefix}[user] AS u ON u.id = b.van_id
LEFT JOIN {SchemaPrefix}erp_chat_bijlage AS j ON j.id = b.bijlage_id
LEFT JOIN {SchemaPrefix}erp_chat_bericht AS a ON a.id = b.antwoord_op
LEFT JOIN {SchemaPrefix}[user] AS ua ON ua.id = a.van_id"
      End Get
    End Property

    ''' <summary>Gesprekken waarvan een gebruiker lid is.</summary>
    Private ReadOnly Property MijnGesprekken As String
      Get
        ' The caller must supply the @mijnId parameter; memberships with actief = 0 are left out.
        Return $"SELECT gesprek_id FROM {SchemaPrefix}erp_chat_lid WHERE user_id = @mijnId AND actief = 1"
      End Get
    End Property

    ''' <summary>Kapt tekst af op het maximum aantal toegestane tekens.</summary>
    Private Shared Function Kort(s As String, max As Integer) As String
      ' s must not be Nothing; for example, Kort("abcdef", 4) returns "abcd", while a string at or
      ' under the limit is returned unchanged.
      If s.Length <= max Then Return s
      Return s.Substring(0, max)
    End Function

    ''' <summary>Ruwe rij van de gesprekkenlijst vóór omzetting naar het View-model.</summary>
    Private Class GesprekRij
      Public Property Id As Integer
      Public Property Soort As Byte
      Public Property Naam As String
      Public Property DoorId As Integer
      Public Property Aangemaakt As Date
      Public Property Stil As Boolean
      Public Property Ongelezen As Integer
      Public Property Tekst As String
      ''' <summary>
      ''' These nullable properties let Dapper map SQL NULL columns to Nothing.
      ''' </summary>
      Public Property Verstuurd As Date?
      Public Property Verwijderd As Date?
      Public Property BijlageId As Integer?
      Public Property BijlageSoort As String
      Public Property BijlageNaam As String
      Public Property Van As String
    End Class

#Region "Gebruikers en groepen"

    ''' <summary>
    ''' LaatstActief is Nothing for users without a presence row, because of the LEFT JOIN. ORDER BY
    ''' 3 sorts on the third column, the display name, which falls back to the login when the name
    ''' is empty.
    ''' </summary>
    Public Async Function GebruikersAsync() As Task(Of List(Of ChatGebruiker)) Implements IChat.GebruikersAsync
      Using db = Await OpenAsync()
        Dim users = Await db.QueryAsync(Of ChatGebruiker)($"
SELECT u.id AS Id, LTRIM(RTRIM(u.login)) AS Login, LTRIM(RTRIM(ISNULL(NULLIF(u.name, N''), u.login))) AS Naam, ISNULL(u.email, N'') AS Email, a.laatst AS LaatstActief
FROM {SchemaPrefix}[user] AS u LEFT JOIN {SchemaPrefix}erp_chat_aanwezig AS a ON a.user_id = u.id
WHERE u.id IN ({ActieveGebruikers})
ORDER BY 3")

        Return users.ToList

      End Using
    End Function

    Public Async Function TaltenixGroepenAsync() As Task(Of List(Of ChatTaltenixGroep)) Implements IChat.TaltenixGroepenAsync
      Using db = Await OpenAsync()
        ' TALTENIX-groepen ([group] = 1) met hun leden; alleen groepen met leden.
        Dim groepen = (Await db.QueryAsync(Of ChatTaltenixGroep)($"SELECT id AS Id, LTRIM(RTRIM(ISNULL(name, N''))) AS Naam FROM {SchemaPrefix}[user] WHERE ISNULL([group], 0) = 1 AND ISNULL(name, N'') <> N'' ORDER BY name")).ToList
        ' Dapper fills the value tuple by column position, so group_id must stay first and user_id
        ' second. Only memberships of active users are read, which makes deactivated members drop
        ' out of every group.
        Dim leden = Await db.QueryAsync(Of (GroepId As Integer, LidId As Integer))($"SELECT group_id, user_id FROM {SchemaPrefix}user_group WHERE user_id IN ({ActieveGebruikers})")
        For Each g In groepen
          ' The membership rows are scanned again for each group; Distinct removes duplicate group
          ' and user pairs, so each member id appears once.
          g.LidIds = leden.Where(Function(x) x.GroepId = g.Id).Select(Function(x) x.LidId).Distinct.ToList
        Next
        ' Groups left with no active members are dropped: a group whose only members have all been
        ' deactivated does not appear.
        Return groepen.Where(Function(g) g.LidIds.Count > 0).ToList

      End Using
    End Function

#End Region

  End Class

End Namespace
