' Builds a pre-filled purchase invoice or credit note entry for a supplier, and looks up project
' defaults for cost follow-up. NieuweIngaveAsync opens one connection, loads the supplier and the
' system's country and VAT code, and asks StandaardDagboekAsync for the default ledger and
' VolgendJournaalAsync for the next journal number in that ledger. The helpers take a connection
' and a transaction, and Nothing runs them outside a transaction. The public ProjectStandaardAsync
' opens its own connection and hands off to the shared overload.
Imports Dapper
Imports System.Text.Json
Imports PrivoNix.Aankoop
Imports PrivoNix.Verkoop
Imports PrivoNix.Contacten
Imports PrivoNix.Technisch.Uitzonderingen
Imports PrivoNix.Algemeen
Imports PrivoNix.Bank
Imports Microsoft.Data.SqlClient
Imports PrivoNix.Financieel
Imports PrivoNix.Lijsten
Imports PrivoNix.Hr
Imports PrivoNix.Boek

Namespace Aankoop

    Partial Public Class SqlAankoopfacturen
        Implements IAankoopfacturen

        Implements IWeergavebron

        ' ============================================================================ Bepaal dagboek
        Private Async Function StandaardDagboekAsync(conn As SqlConnection, tx As SqlTransaction, soort As Integer) As Task(Of String)

            ' When the system is not flagged for multiple invoice companies, the ledger code comes
            ' from the system row; otherwise it comes from the lowest-id invoice company with a
            ' nonzero code. Soort 2 picks the credit-note column. COALESCE then tries the code-90
            ' description for that code, then the ledger of the newest purchase of this type (a
            ' NULL type counts as 1), then the lowest-valued code-90 description, then empty.
            Dim dagboek = Await conn.ExecuteScalarAsync(Of String)(
                $"
DECLARE @meer bit = (SELECT TOP (1) CAST(ISNULL(fl_multiple_invoices, 0) AS bit) FROM TALTENIX.[system]);
DECLARE @code int = CASE WHEN ISNULL(@meer, 0) = 0
    THEN (SELECT TOP (1) CASE WHEN @soort = 2 THEN acc_ledger_creditnote ELSE acc_ledger_invoice END FROM TALTENIX.[system])
    ELSE (SELECT TOP (1) CASE WHEN @soort = 2 THEN acc_ledger_creditnote ELSE acc_ledger_invoice END FROM TALTENIX.invoice_companies
          WHERE ISNULL(CASE WHEN @soort = 2 THEN acc_ledger_creditnote ELSE acc_ledger_invoice END, 0) <> 0 ORDER BY id) END;
SELECT COALESCE(
    (SELECT TOP (1) LTRIM(RTRIM(descr_l1)) FROM {_db.Sys}code WHERE code = 90 AND value = @code AND ISNULL(@code, 0) <> 0 AND LTRIM(RTRIM(ISNULL(descr_l1, N''))) <> N''),
    (SELECT TOP (1) LTRIM(RTRIM(acc_ledger)) FROM TALTENIX.purchase WHERE ISNULL(type, 1) = @soort AND LTRIM(RTRIM(ISNULL(acc_ledger, N''))) <> N'' ORDER BY id DESC),
    (SELECT TOP (1) LTRIM(RTRIM(descr_l1)) FROM {_db.Sys}code WHERE code = 90 AND LTRIM(RTRIM(ISNULL(descr_l1, N''))) <> N'' ORDER BY value),
    N'')",
                New With {.soort = soort},
                tx)

            ' A NULL scalar becomes an empty string, so callers always get a string.
            Return If(dagboek, "")

        End Function

        Private Shared Async Function VolgendJournaalAsync(conn As SqlConnection, tx As SqlTransaction, soort As Integer, dagboek As String, slot As Boolean) As Task(Of String)

            ' With slot set, UPDLOCK and HOLDLOCK keep the matching rows locked until the
            ' transaction ends, so concurrent saves cannot read the same maximum.
            ' NieuweIngaveAsync passes False and no transaction, so its number is only a proposal.
            Dim laatste = Await conn.ExecuteScalarAsync(Of String)(
                $"SELECT MAX(acc_journal) FROM TALTENIX.purchase{(If(slot, " WITH (UPDLOCK, HOLDLOCK)", ""))} WHERE type = @soort AND acc_ledger = @dagboek",
                New With {.soort = soort, .dagboek = If(dagboek, "").Trim},
                tx)

            ' When no journal exists yet for this type and ledger, an empty string is passed on.
            Return Journaalnummer.Volgende(If(laatste, ""), Date.MinValue)

        End Function

        Public Async Function NieuweIngaveAsync(leverancierId As Integer, soort As Integer) As Task(Of AankoopIngave) Implements IAankoopfacturen.NieuweIngaveAsync

            ' Every value other than credit note becomes an invoice, so the SQL only ever sees
            ' these two kinds.
            If soort <> Aankoopfactuursoort.Crediteringsnota Then soort = Aankoopfactuursoort.Aankoopfactuur

            Using conn As SqlConnection = Await _db.OpenAsync()

                Dim leverancier = Await LeverancierAsync(conn, Nothing, leverancierId)
                ' An unknown supplier yields Nothing rather than an exception.
                If leverancier Is Nothing Then Return Nothing

                ' Country 0 or NULL is read as 1 and a NULL VAT code as 0. QueryFirstAsync throws
                ' if the system table has no row.
                Dim landsysteem = Await conn.QueryFirstAsync(Of (Land As Integer, BtwCode As Integer))(
                                $"SELECT TOP (1) ISNULL(NULLIF(country, 0), 1), ISNULL(vat_code, 0) FROM {_db.Sys}[system]")
                Dim dagboek = Await StandaardDagboekAsync(conn, Nothing, soort)
                Dim vandaag = Today

                Dim btwCode = leverancier.BtwCode
                ' The system VAT code fills in only when the supplier has none and has no country
                ' or the system's country. For example, with system (1, 21) and a supplier with
                ' land 0 and code 0, the code becomes 21. A supplier with land 3 keeps 0.
                If btwCode = 0 AndAlso (leverancier.Land = 0 OrElse leverancier.Land = landsysteem.Land) Then btwCode = landsysteem.BtwCode

                Dim aankoopfactuur As New AankoopIngave With {
                    .Soort = soort,
                    .LeverancierId = leverancier.Id,
                    .Leverancier = leverancier.Naam.Trim,
                    .LeverancierNummer = leverancier.Nummer.Trim,
                    .LeverancierBtw = leverancier.Btw.Trim,
                    .LeverancierLand = leverancier.Land,
                    .Datum = vandaag,
                    .Boekdatum = vandaag,
                    .Vervaldatum = AankoopIngaveRegels.Vervaldag(vandaag, leverancier.Termijn),
                    .Dagboek = dagboek,
                    .Journaal = Await VolgendJournaalAsync(conn, Nothing, soort, dagboek, False)}

                ' An unknown VAT type defaults to Normaal.
                aankoopfactuur.BtwType = If(leverancier.BtwType <> BtwType.Onbekend, leverancier.BtwType, BtwType.Normaal)
                aankoopfactuur.BtwCode = btwCode
                aankoopfactuur.Betalingskorting = leverancier.Korting
                ' The login is used when the user's display name is empty.
                aankoopfactuur.Medewerker1 = Kort(If(GebruikerNaam <> "", GebruikerNaam, Login), 25)
                aankoopfactuur.StandaardRekening = Kort(leverancier.Rekening, 50)
                aankoopfactuur.StandaardVentilatie = leverancier.Ventilatie
                aankoopfactuur.Termijn = leverancier.Termijn
                aankoopfactuur.Onderaannemer = leverancier.Onderaannemer

                Return aankoopfactuur

            End Using

        End Function

        Public Async Function ProjectStandaardAsync(projectId As String) As Task(Of (String, Integer, Integer)) Implements IAankoopfacturen.ProjectStandaardAsync

            Using conn As SqlConnection = Await _db.OpenAsync()
                Return Await ProjectStandaardAsync(conn, Nothing, projectId)
            End Using

        End Function

        ''' <summary>
        ''' A blank id, or an id with no project row, returns ("", 0, 0). The LEFT JOIN gives phase
        ''' and cost type 0 when no standard values exist. The name falls back to the id when the
        ''' description is blank.
        ''' </summary>
        Private Shared Async Function ProjectStandaardAsync(conn As SqlConnection, tx As SqlTransaction, projectId As String) As Task(Of (Project As String, Fase As Integer, Kostsoort As Integer))

            Dim projectNaam = If(projectId, "").Trim
            If projectNaam = "" Then Return ("", 0, 0)

            Dim rij = Await conn.QueryFirstOrDefaultAsync(Of ProjectRij)(
                "
SELECT TOP (1) ISNULL(NULLIF(LTRIM(RTRIM(pr.descr)), N''), pr.id) AS Naam, ISNULL(s.project_stage, 0) AS Fase, ISNULL(s.art_type, 0) AS Kostsoort
FROM TALTENIX.project AS pr LEFT JOIN TALTENIX.followup_cost_standardvalues AS s ON s.project_id = pr.id WHERE pr.id = @p",
                New With {.p = projectNaam},
                tx)

            If rij Is Nothing Then Return ("", 0, 0)
            Return (rij.Naam, rij.Fase, rij.Kostsoort)

        End Function

    End Class

End Namespace
