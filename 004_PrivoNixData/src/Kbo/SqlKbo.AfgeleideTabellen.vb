' Finishes a load by building derived tables from the freshly loaded "_n" tables and then swapping
' every "_n" table in for the current one. The order matters: kbo_ond_act_n must exist before
' kbo_prospect_n, which reads its main activity from it. Progress text goes to meld at each stage.
' A separate routine sets up the persistent selection table and its permissions.
Imports System.Globalization
Imports PrivoNix.Kbo
Imports Dapper
Imports Microsoft.Data.SqlClient

Namespace Kbo
Partial Public Class SqlKbo
    Implements IKbo

#Region "Afwerken van de database"

    ''' <summary>Afgeleide tabellen opbouwen en de nieuwe tabellen ("_n") in de plaats van de vorige stand zetten.</summary>
    Private Shared Async Function AfwerkenInternAsync(conn As SqlConnection, bestand As String, meld As Action(Of String)) As Task
        ' SELECT INTO fails if its target already exists, so derived "_n" tables left over from an
        ' interrupted run are dropped first.
        For Each v In Afgeleid
            Await conn.ExecuteAsync($"IF OBJECT_ID(N'dbo.{v}_n') IS NOT NULL DROP TABLE dbo.{v}_n;")
        Next

        meld.Invoke("Activiteiten per onderneming samenzetten…")
        ' Ids below 2000000000 are used as enterprises directly, while higher ids are
        ' establishments mapped to their enterprise through kbo_vestiging_n. MAX(h) per
        ' enterprise, version and code marks a code as main if any source row was 'MAIN'. For
        ' example, a code that is secondary on the enterprise but main at one establishment gets
        ' hoofd = 1. Establishment rows without an enterprise are dropped by the outer WHERE.
        Await conn.ExecuteAsync("
SELECT x.onderneming, x.versie, x.nace, CAST(MAX(x.h) AS bit) AS hoofd
INTO dbo.kbo_ond_act_n
FROM (
    SELECT a.entiteit AS onderneming, a.versie, a.nace, CASE WHEN a.soort = 'MAIN' THEN 1 ELSE 0 END AS h
    FROM dbo.kbo_activiteit_n AS a
    WHERE a.entiteit < 2000000000 AND a.versie IN (2008, 2025) AND a.nace IS NOT NULL
    UNION ALL
    SELECT v.onderneming, a.versie, a.nace, CASE WHEN a.soort = 'MAIN' THEN 1 ELSE 0 END
    FROM dbo.kbo_activiteit_n AS a INNER JOIN dbo.kbo_vestiging_n AS v ON v.id = a.entiteit
    WHERE a.entiteit >= 2000000000 AND a.versie IN (2008, 2025) AND a.nace IS NOT NULL
) AS x
WHERE x.onderneming IS NOT NULL
GROUP BY x.onderneming, x.versie, x.nace;
CREATE CLUSTERED INDEX cx ON dbo.kbo_ond_act_n (versie, nace, onderneming) WITH (DATA_COMPRESSION = PAGE);
CREATE INDEX ix_ond ON dbo.kbo_ond_act_n (onderneming) INCLUDE (versie, nace, hoofd) WITH (DATA_COMPRESSION = PAGE);", commandTimeout:=0)

        ' Een tabel met een rij per onderneming. Naam en adres worden zo nodig uit de vestigingen gehaald.
        meld.Invoke("Een rij per onderneming (naam, adres, contact, hoofdactiviteit)…")
        ' The enterprise's own name is preferred, ordered by soort 001, 003, 002, then others, and
        ' within that by taal 2, 1, 0. Failing that, the name of the earliest started
        ' establishment is used. Testing ad.entiteit for every address column keeps all address
        ' fields from one row instead of mixing sources. hoofd is the 2025 code flagged main, else
        ' the lowest code.
        Await conn.ExecuteAsync("
SELECT o.id, o.soort, o.rechtsvorm, o.startdatum,
       LEFT(COALESCE(n.naam, nv.naam, N''), 400) AS naam,
       CASE WHEN ad.entiteit IS NOT NULL THEN ad.postcode ELSE av.postcode END AS postcode,
       CASE WHEN ad.entiteit IS NOT NULL THEN ad.gemeente_nl ELSE av.gemeente_nl END AS gemeente_nl,
       CASE WHEN ad.entiteit IS NOT NULL THEN ad.gemeente_fr ELSE av.gemeente_fr END AS gemeente_fr,
       CASE WHEN ad.entiteit IS NOT NULL THEN ad.straat_nl ELSE av.straat_nl END AS straat_nl,
       CASE WHEN ad.entiteit IS NOT NULL THEN ad.straat_fr ELSE av.straat_fr END AS straat_fr,
       CASE WHEN ad.entiteit IS NOT NULL THEN ad.huisnr ELSE av.huisnr END AS huisnr,
       CASE WHEN ad.entiteit IS NOT NULL THEN ad.bus ELSE av.bus END AS bus,
       c.web AS website, c.email, c.tel, h.nace AS hoofd
INTO dbo.kbo_prospect_n
FROM dbo.kbo_onderneming_n AS o
OUTER APPLY (SELECT TOP (1) x.naam FROM dbo.kbo_naam_n AS x WHERE x.entiteit = o.id
             ORDER BY CASE x.soort WHEN '001' THEN 0 WHEN '003' THEN 1 WHEN '002' THEN 2 ELSE 3 END,
                      CASE x.taal WHEN 2 THEN 0 WHEN 1 THEN 1 WHEN 0 THEN 2 ELSE 3 END) AS n
OUTER APPLY (SELECT TOP (1) x.naam FROM dbo.kbo_vestiging_n AS v INNER JOIN dbo.kbo_naam_n AS x ON x.entiteit = v.id
             WHERE v.onderneming = o.id ORDER BY v.startdatum, CASE x.taal WHEN 2 THEN 0 WHEN 1 THEN 1 ELSE 2 END) AS nv
OUTER APPLY (SELECT TOP (1) x.* FROM dbo.kbo_adres_n AS x WHERE x.entiteit = o.id AND x.doorgehaald IS NULL
             ORDER BY CASE x.soort WHEN 'REGO' THEN 0 ELSE 1 END) AS ad
OUTER APPLY (SELECT TOP (1) x.* FROM dbo.kbo_vestiging_n AS v INNER JOIN dbo.kbo_adres_n AS x ON x.entiteit = v.id
             WHERE v.onderneming = o.id AND x.doorgehaald IS NULL ORDER BY v.startdatum) AS av
OUTER APPLY (SELECT MAX(CASE WHEN x.soort = 'WEB' THEN x.waarde END) AS web, MAX(CASE WHEN x.soort = 'EMAIL' THEN x.waarde END) AS email,
                    MAX(CASE WHEN x.soort = 'TEL' THEN x.waarde END) AS tel
             FROM dbo.kbo_contact_n AS x WHERE x.entiteit = o.id) AS c
OUTER APPLY (SELECT TOP (1) x.nace FROM dbo.kbo_ond_act_n AS x WHERE x.onderneming = o.id AND x.versie = 2025 ORDER BY x.hoofd DESC, x.nace) AS h;
CREATE UNIQUE CLUSTERED INDEX cx ON dbo.kbo_prospect_n (id);
CREATE INDEX ix_start ON dbo.kbo_prospect_n (startdatum) INCLUDE (soort);", commandTimeout:=0)

        meld.Invoke("Aantallen per activiteit vooraf berekenen…")
        ' TellingSql is filled in with the "_n" suffix, so its counts are built on the tables of
        ' this load.
        Await conn.ExecuteAsync(String.Format(TellingSql, "_n"), commandTimeout:=0)

        ' The load time is stored as sortable "s" text (yyyy-MM-ddTHH:mm:ss, local time) with the
        ' invariant culture, so the string does not depend on the server's regional settings.
        Await conn.ExecuteAsync(
            "INSERT INTO dbo.kbo_meta_n (variabele, waarde) VALUES (N'GeladenOp', @nu), (N'Bestand', @bestand);",
            New With {.nu = Date.Now.ToString("s", CultureInfo.InvariantCulture), .bestand = bestand}
        )

        meld.Invoke("Wisselen met de vorige stand…")

        ' Drops and renames run in one transaction. If any "_n" table is missing, sp_rename fails,
        ' Commit is never reached, and disposing the transaction rolls back every swap already
        ' done.
        Using tx = conn.BeginTransaction()
            For Each tabel In Tabellen.Select(Function(x) x.Naam).Concat(Afgeleid)
                Await conn.ExecuteAsync($"IF OBJECT_ID(N'dbo.{tabel}') IS NOT NULL DROP TABLE dbo.{tabel}; EXEC sp_rename N'dbo.{tabel}_n', N'{tabel}';", transaction:=tx)
            Next
            tx.Commit()
        End Using
    End Function

#End Region

#Region "Vaste tabellen"

    Private Shared Async Function MaakVasteTabellenAsync(conn As SqlConnection) As Task
        ' This table is created only when absent and is not part of the swap, so saved selections
        ' survive each reload.
        Await conn.ExecuteAsync("
IF OBJECT_ID(N'dbo.kbo_keuze') IS NULL
    CREATE TABLE dbo.kbo_keuze (bedrijf nvarchar(128) NOT NULL, gebruiker nvarchar(50) NOT NULL, naam nvarchar(100) NOT NULL,
                                codes nvarchar(max) NOT NULL, gewijzigd datetime NOT NULL,
                                CONSTRAINT pk_kbo_keuze PRIMARY KEY (bedrijf, gebruiker, naam));")
        ' Each grant runs on its own.
        For Each s In {
            "GRANT CONNECT TO guest;",
            "GRANT SELECT TO public;",
            "GRANT INSERT, UPDATE, DELETE ON dbo.kbo_keuze TO public;"
        }
            ' An SqlException, for example from lacking the right to grant, is swallowed so the
            ' remaining grants still run.
            Try
                Await conn.ExecuteAsync(s)
            Catch ex As SqlException
            End Try
        Next s
    End Function

#End Region

End Class
End Namespace
