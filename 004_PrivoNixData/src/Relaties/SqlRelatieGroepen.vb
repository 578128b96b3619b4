Imports System.Text.RegularExpressions
Imports Dapper
Imports PrivoNix.Relaties

Namespace Relaties
''' <summary>
''' Groepen en mailing-doelgroepen op SQL Server.
''' </summary>
Public Class SqlRelatieGroepen
    Implements IRelatieGroepen

    ''' <summary>Maakt de log van verzonden mailings aan als die nog niet bestaat.</summary>
    Private Const MaakLog As String =
        "
IF OBJECT_ID(N'TALTENIX.erp_mailing', N'U') IS NULL
CREATE TABLE TALTENIX.erp_mailing (id int IDENTITY(1, 1) NOT NULL CONSTRAINT PK_erp_mailing PRIMARY KEY, tijd datetime NOT NULL, door nvarchar(30) NULL,
    onderwerp nvarchar(300) NULL, doelgroep nvarchar(300) NULL, aantal int NOT NULL);"

    ''' <summary>Een geldig e-mailadres.</summary>
    Private Shared ReadOnly Geldig As New Regex("^[^@\s;,<>""]+@[^@\s;,<>""]+\.[A-Za-z]{2,}$")

    Private ReadOnly _db As TaltenixDatabase

    Public Sub New(db As TaltenixDatabase)
        _db = db
    End Sub

    ''' <summary>De gebruiker die groepen maakt of wijzigt en mailings logt.</summary>
    Private ReadOnly Property Wie As String
        Get
            ' Truncated to 30 characters to fit the door column.
            Return Kort(If(_db.Gebruiker, ""), 30)
        End Get
    End Property

    ''' <summary>De relatie-filter "WHERE" van een mailing-doelgroep.</summary>
    ''' <param name="d">De mailing-doelgroep.</param>
    Private Shared Function SoortSql(d As MailingDoelgroep) As String
        ' Any other value, including Nothing, selects customers.
        Select Case d.Soort
            Case "alle"
                Return "1 = 1"
            Case "leveranciers"
                Return "ISNULL(r.tp_supplier, 0) <> 0"
            Case "groepen"
                Return "EXISTS (SELECT 1 FROM TALTENIX.relation_group AS g WHERE g.relation_id = r.id AND g.group_id IN @groepen)"
            Case Else
                Return "ISNULL(r.tp_customer, 0) <> 0"
        End Select
    End Function

    ''' <summary>De verdeling van een relatie- of contactadres in zijn afzonderlijke adressen.</summary>
    ''' <param name="veld">Het relatie- of contactadres.</param>
    Private Shared Function Adressen(veld As String) As IEnumerable(Of String)
        Return If(veld, "").Split({";"c, ","c, " "c}, StringSplitOptions.RemoveEmptyEntries Or StringSplitOptions.TrimEntries).
            Where(Function(a) a <> "")
    End Function

    ''' <summary>Een deel van een tekst, hoogstens zoveel tekens lang.</summary>
    ''' <param name="s">De tekst.</param>
    ''' <param name="n">De maximum-lengte.</param>
    Private Shared Function Kort(s As String, n As Integer) As String
        s = If(s, "")
        ' Nothing becomes "".
        If s.Length <= n Then Return s
        Return s.Substring(0, n)
    End Function

    ''' <summary>Een rij uit relaties en contacten: een relatie of een contact, met de naam van de relatie.</summary>
    Private Class Rij
        Public Property Herkomst As String = ""
        Public Property RelatieId As Integer
        Public Property Relatie As String = ""
        Public Property Naam As String = ""
        Public Property Email As String = ""
        Public Property OptIn As Boolean
        Public Property OptOut As Boolean
    End Class

    ''' <summary>Verwijdert de indicatie op een relatie van een relatiegroep. Ongeldige indicaties (geen indicatie) worden genegeerd.</summary>
    ''' <param name="groepId">De groep.</param>
    ''' <param name="relatieIds">De relaties.</param>
    Public Async Function VerwijderenAsync(groepId As Integer, relatieIds As IEnumerable(Of Integer)) As Task Implements IRelatieGroepen.VerwijderenAsync
        Using con = Await _db.OpenAsync()
            ' Distinct drops repeated ids, and chunks of 500 keep each expanded IN list well under
            ' the SQL Server limit of 2100 parameters per command.
            For Each deel In relatieIds.Distinct().Chunk(500)
                Await con.ExecuteAsync("DELETE FROM TALTENIX.relation_group WHERE group_id = @groepId AND relation_id IN @deel",
                    New With {.groepId = groepId, .deel = deel})
            Next
        End Using
    End Function

    ''' <summary>Levert de gegevens van de groepen waarin een relatie is opgenomen.</summary>
    ''' <param name="relatieId">De relatie.</param>
    Public Async Function GroepenVanAsync(relatieId As Integer) As Task(Of List(Of RelatieGroep)) Implements IRelatieGroepen.GroepenVanAsync
        Using con = Await _db.OpenAsync()
            Return (Await con.QueryAsync(Of RelatieGroep)(
                "
SELECT g.id AS Id, ISNULL(g.call_id, N'') AS Code, COALESCE(NULLIF(g.descr_l1, N''), g.call_id, N'') AS Naam
FROM TALTENIX.relation_group AS x JOIN TALTENIX.relation_groups AS g ON g.id = x.group_id
WHERE x.relation_id = @relatieId ORDER BY Naam", New With {.relatieId = relatieId})).ToList()
        End Using
    End Function

    ''' <summary>De effectieve adressen van een mailing-doelgroep.</summary>
    ''' <param name="d">De doelgroep.</param>
    Public Async Function OntvangersAsync(d As MailingDoelgroep) As Task(Of MailingOntvangers) Implements IRelatieGroepen.OntvangersAsync
        ' Archived relations are never included. Taal 0 means any language, and a relation without
        ' a language counts as language 1. Contacts appear only for relations that pass this
        ' filter.
        Dim sql = $"
WITH r AS (
  SELECT r.id, ISNULL(r.name, N'') AS naam, ISNULL(r.email, N'') AS email
  FROM TALTENIX.relation AS r
  WHERE ISNULL(r.archive, 0) = 0 AND {SoortSql(d)} AND (@taal = 0 OR ISNULL(r.language, 1) = @taal))
SELECT N'relatie' AS Herkomst, r.id AS RelatieId, r.naam AS Relatie, r.naam AS Naam, r.email AS Email, CAST(0 AS bit) AS OptIn, CAST(0 AS bit) AS OptOut FROM r
UNION ALL
SELECT N'contact', r.id, r.naam, ISNULL(c.name, N''), ISNULL(c.email, N''), CAST(ISNULL(c.fl_optin, 0) AS bit), CAST(ISNULL(c.fl_optout, 0) AS bit)
FROM r JOIN TALTENIX.relation_contact AS c ON c.relation_id = r.id"
        Dim groepen As List(Of Rij) = Nothing
        Using con = Await _db.OpenAsync()
            ' An empty group list is sent as the single id -1, so the IN list always has an item.
            ' With no group ids, the "groepen" filter then matches no relation unless a group has
            ' id -1.
            groepen = (Await con.QueryAsync(Of Rij)(New CommandDefinition(sql,
                New With {.taal = d.Taal, .groepen = d.GroepIds.DefaultIfEmpty(-1).ToArray()},
                commandTimeout:=120))).ToList()
        End Using
        Dim uit = New MailingOntvangers()
        Dim verzonden As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        ' Opt-out bij een contact? Dan dat adres ook niet via de relatie:
        Dim afgemeld = New HashSet(Of String)(groepen.Where(Function(x) x.OptOut).
            SelectMany(Function(x) Adressen(x.Email)), StringComparer.OrdinalIgnoreCase)
        Dim bereikt = New HashSet(Of Integer)
        ' Relaties en contacten:
        For Each r In groepen
            ' Relation rows count only with RelatieAdres; contact rows need Contacten and, with
            ' EnkelOptIn, an opt-in.
            If r.Herkomst = "relatie" AndAlso Not d.RelatieAdres Then Continue For
            If r.Herkomst = "contact" AndAlso (Not d.Contacten OrElse (d.EnkelOptIn AndAlso Not r.OptIn)) Then Continue For
            ' Contacts are labelled "contact name (relation name)", the form the suffix test below
            ' relies on.
            Dim relatie = If(r.Herkomst = "contact", $"{r.Naam} ({r.Relatie})", r.Relatie)
            For Each ad In Adressen(r.Email)
                ' Een ongeldig adres is niet te mailen:
                If Not Geldig.IsMatch(ad) Then
                    uit.Uitgesloten.Add((relatie, $"ongeldig adres ""{ad}"""))
                    Continue For
                End If
                ' An opted-out address still goes into verzonden, so later rows with the same
                ' address are not mailed either. Relation rows report the opt-out only if the
                ' address was not seen before, while contact rows always report it under their own
                ' name.
                If afgemeld.Contains(ad) Then
                    ' Het opt-out-contact boven de impliciete relatie:
                    If r.Herkomst = "contact" OrElse Not verzonden.Contains(ad) Then uit.Uitgesloten.Add((relatie, $"afgemeld (opt-out): {ad}"))
                    verzonden.Add(ad)
                ElseIf verzonden.Add(ad) Then
                    uit.Adressen.Add(New MailingAdres With {.Email = ad, .Naam = If(r.Herkomst = "contact", r.Naam, r.Relatie),
                        .Relatie = r.Relatie, .RelatieId = r.RelatieId, .Herkomst = r.Herkomst})
                    ' Marks the relation as reached, whether the address came from the relation
                    ' itself or from one of its contacts.
                    bereikt.Add(r.RelatieId)
                Else
                    ' The address is already mailed via another row, so this relation is reached too.
                    bereikt.Add(r.RelatieId)
                End If
            Next
        Next
        ' Relaties zonder bruikbaar adres die nog niet uitgesloten zijn: geen e-mailadres.
        For Each w In groepen.Where(Function(x) x.Herkomst = "relatie" AndAlso Not bereikt.Contains(x.RelatieId)).
            GroupBy(Function(x) x.RelatieId).Select(Function(gr) gr.First())
            If Not uit.Uitgesloten.Any(Function(u) u.Item1 = w.Relatie OrElse u.Item1.EndsWith($"({w.Relatie})")) Then uit.Uitgesloten.Add((w.Relatie, "geen e-mailadres"))
        Next
        Return uit
    End Function

    ''' <summary>Van het verzenden door de gebruiker bijhouden in de mailing-log.</summary>
    ''' <param name="onderwerp">Het onderwerp.</param>
    ''' <param name="doelgroep">De naam van de doelgroep.</param>
    ''' <param name="aantal">Het aantal ontvangers (te mailen).</param>
    Public Async Function MailingGelogdAsync(onderwerp As String, doelgroep As String, aantal As Integer) As Task Implements IRelatieGroepen.MailingGelogdAsync
        Using con = Await _db.OpenAsync()
            ' Runs before every insert, so the first mailing creates the log table.
            Await con.ExecuteAsync(MaakLog)
            Await con.ExecuteAsync("INSERT INTO TALTENIX.erp_mailing (tijd, door, onderwerp, doelgroep, aantal) VALUES (GETDATE(), @wie, @onderwerp, @doelgroep, @aantal)",
                New With {.wie = Wie, .onderwerp = Kort(onderwerp, 300), .doelgroep = Kort(doelgroep, 300), .aantal = aantal})
        End Using
    End Function

    ''' <summary>De laatste mailings in de mailing-log.</summary>
    ''' <param name="maximum">Het maximum aantal mailings.</param>
    Public Async Function MailingsAsync(maximum As Integer) As Task(Of List(Of MailingLog)) Implements IRelatieGroepen.MailingsAsync
        Using con = Await _db.OpenAsync()
            ' Nog géén log? Dan is er geen tabel:
            If Await con.ExecuteScalarAsync(Of Integer)("SELECT CASE WHEN OBJECT_ID(N'TALTENIX.erp_mailing', N'U') IS NULL THEN 0 ELSE 1 END") = 0 Then Return New List(Of MailingLog)
            ' Newest first, by id.
            Return (Await con.QueryAsync(Of MailingLog)("
SELECT TOP (@maximum) tijd AS Tijd, ISNULL(door, N'') AS Door, ISNULL(onderwerp, N'') AS Onderwerp, ISNULL(doelgroep, N'') AS Doelgroep, aantal AS Aantal
FROM TALTENIX.erp_mailing ORDER BY id DESC", New With {.maximum = maximum})).ToList()
        End Using
    End Function

#Region "Groepen"

    ''' <summary>Alle relatiegroepen.</summary>
    Public Async Function GroepenAsync() As Task(Of List(Of RelatieGroep)) Implements IRelatieGroepen.GroepenAsync
        Using con = Await _db.OpenAsync()
            Return (Await con.QueryAsync(Of RelatieGroep)("
SELECT g.id AS Id, ISNULL(g.call_id, N'') AS Code, COALESCE(NULLIF(g.descr_l1, N''), g.call_id, N'') AS Naam,
       (SELECT COUNT(*) FROM TALTENIX.relation_group AS x JOIN TALTENIX.relation AS r ON r.id = x.relation_id
        WHERE x.group_id = g.id AND ISNULL(r.archive, 0) = 0) AS Aantal
FROM TALTENIX.relation_groups AS g ORDER BY Naam")).ToList()
        End Using
    End Function

    ''' <summary>Een relatiegroep opslaan. De naam levert zo nodig de code. Levert de id van de groep.</summary>
    ''' <param name="g">De groep.</param>
    Public Async Function BewaarGroepAsync(ByVal g As RelatieGroep) As Task(Of Integer) Implements IRelatieGroepen.BewaarGroepAsync
        ' The name is trimmed and truncated to 100 characters, and an empty name is refused.
        Dim naam = Kort(If(g.Naam, "").Trim(), 100)
        If naam = "" Then Throw New InvalidOperationException("Geef de groep een naam.")
        Dim code = Kort(If(g.Code, "").Trim().ToUpperInvariant(), 50)
        ' Without a code, the upper-cased name becomes the code, truncated to 50 characters.
        If code = "" Then code = Kort(naam.ToUpperInvariant(), 50)

        Using con = Await _db.OpenAsync()
            ' The duplicate check and the insert or update run under the same serializable range
            ' locks. Two concurrent saves therefore cannot both pass the check.
            Using tr = con.BeginTransaction(IsolationLevel.Serializable)
                If Await con.ExecuteScalarAsync(Of Integer)(
                    "SELECT COUNT(*) FROM TALTENIX.relation_groups WITH (UPDLOCK, HOLDLOCK) WHERE id <> @id AND (descr_l1 = @naam OR call_id = @code)",
                    New With {.id = g.Id, .naam = naam, .code = code}, tr) > 0 Then Throw New InvalidOperationException("Er is al een groep met die naam of code.")
                Dim id = g.Id
                If id = 0 Then
                    ' The id is assigned here as MAX(id) + 1 under the held lock, so an empty
                    ' table yields 1. The name is written to all four description columns.
                    id = Await con.ExecuteScalarAsync(Of Integer)("
DECLARE @nieuw int = ISNULL((SELECT MAX(id) FROM TALTENIX.relation_groups WITH (UPDLOCK, HOLDLOCK)), 0) + 1;
INSERT INTO TALTENIX.relation_groups (id, call_id, descr_l1, descr_l2, descr_l3, descr_l4, ts_crea, user_crea, ts_modif, user_modif)
VALUES (@nieuw, @code, @naam, @naam, @naam, @naam, GETDATE(), @wie, GETDATE(), @wie);
SELECT @nieuw;", New With {.code = code, .naam = naam, .wie = Wie}, tr)
                Else
                    ' Only descr_l1 changes on rename, so descr_l2 to descr_l4 keep the name the
                    ' group was created with.
                    Await con.ExecuteAsync("UPDATE TALTENIX.relation_groups SET call_id = @code, descr_l1 = @naam, ts_modif = GETDATE(), user_modif = @wie WHERE id = @id",
                        New With {.id = id, .code = code, .naam = naam, .wie = Wie}, tr)
                End If
                tr.Commit()
                Return id
            End Using
        End Using
    End Function

    ''' <summary>Een relatiegroep verwijderen, samen met haar relatie-indicaties.</summary>
    Public Async Function VerwijderGroepAsync(id As Integer) As Task Implements IRelatieGroepen.VerwijderGroepAsync
        Using con = Await _db.OpenAsync()
            ' Members are deleted before the group, in one batch.
            Await con.ExecuteAsync("DELETE FROM TALTENIX.relation_group WHERE group_id = @id; DELETE FROM TALTENIX.relation_groups WHERE id = @id;", New With {.id = id})
        End Using
    End Function

    ''' <summary>De relaties met die indicatie.</summary>
    Public Async Function LedenAsync(groepId As Integer) As Task(Of List(Of RelatieLid)) Implements IRelatieGroepen.LedenAsync
        Using con = Await _db.OpenAsync()
            Return (Await con.QueryAsync(Of RelatieLid)("
SELECT r.id AS RelatieId, ISNULL(r.ref, N'') AS Nummer, ISNULL(r.name, N'') AS Naam, ISNULL(r.city, N'') AS Gemeente, ISNULL(r.email, N'') AS Email,
       CASE WHEN ISNULL(r.tp_customer, 0) <> 0 AND ISNULL(r.tp_supplier, 0) <> 0 THEN N'Klant en leverancier'
            WHEN ISNULL(r.tp_customer, 0) <> 0 THEN N'Klant' WHEN ISNULL(r.tp_supplier, 0) <> 0 THEN N'Leverancier' ELSE N'Andere' END AS Soort
FROM TALTENIX.relation_group AS g JOIN TALTENIX.relation AS r ON r.id = g.relation_id
WHERE g.group_id = @groepId AND ISNULL(r.archive, 0) = 0 ORDER BY r.name", New With {.groepId = groepId})).ToList()
        End Using
    End Function

    ''' <summary>Relaties toevoegen aan een relatiegroep. Bestaande indicatie(s) worden genegeerd. Ongeldige relaties ook. Levert het aantal toegevoegde.</summary>
    ''' <param name="groepId">De groep.</param>
    ''' <param name="relatieIds">De relaties.</param>
    Public Async Function ToevoegenAsync(groepId As Integer, relatieIds As IEnumerable(Of Integer)) As Task(Of Integer) Implements IRelatieGroepen.ToevoegenAsync
        Dim relaties = relatieIds.Distinct().ToList()
        ' Returns 0 without opening a connection.
        If relaties.Count = 0 Then Return 0

        Using con = Await _db.OpenAsync()
            Dim geldig = 0
            ' Same 500-id chunks; the counts of inserted rows are summed across chunks.
            For Each deel In relaties.Chunk(500)
                ' Ids not present in relation, or already in the group, insert nothing and are not
                ' counted.
                geldig += Await con.ExecuteAsync("
INSERT INTO TALTENIX.relation_group (group_id, relation_id, ts_crea, user_crea, ts_modif, user_modif)
SELECT @groepId, r.id, GETDATE(), @wie, GETDATE(), @wie FROM TALTENIX.relation AS r
WHERE r.id IN @deel AND NOT EXISTS (SELECT 1 FROM TALTENIX.relation_group AS g WHERE g.group_id = @groepId AND g.relation_id = r.id)",
                    New With {.groepId = groepId, .deel = deel, .wie = Wie})
            Next
            Return geldig
        End Using
    End Function

#End Region

End Class
End Namespace
