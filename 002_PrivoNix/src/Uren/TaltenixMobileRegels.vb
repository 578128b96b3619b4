Option Strict On
Option Explicit On
Option Infer Off

Imports System.Collections.Generic
Imports System.Linq
Imports System.Text

Namespace Uren
''' <summary>
'''     De back-up en het terugzetten van de <b>clouddatabase van TaltenixMobile</b> rond
'''     het ophalen. Deze klasse maakt enkel T-SQL-skripts aan; ze voert ze zelf niet uit.
'''     <list type="bullet">
'''         <item>Eerst het skript <see cref="VoorbereidSql(String,String)" />: het bewaart
'''               de open tijdsregistraties en de synchronisatielijnen van het bedrijf in
'''               back-uptabellen met de stempel in hun naam.</item>
'''         <item>Dan het ophalen uitvoeren zoals anders.</item>
'''         <item>Het tweede skript <see cref="TerugzetSql(OphaalResultaat,String,String)" /> zet
'''               na het ophalen de tijdsregistraties en synchronisatielijnen terug zoals in
'''               de back-up, en wist de synchronisatielijnen die het ophalen nieuw aanmaakte.</item>
'''     </list>
''' </summary>
Public NotInheritable Class TaltenixMobileRegels
    ''' <summary>
    ''' Only shared members: the class is never instantiated.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>De tabellen in de clouddatabase van TaltenixMobile die het ophalen gebruikt.</summary>
    Private Const Tabellen As String = "N'JobRegistrations', N'TimeClocks', N'BO_JobRegistrations', N'BO_TimeClocks'"

    ''' <summary>Zoekt het actieve bedrijf op en stopt het skript als het niet gevonden wordt.</summary>
    Private Shared Function Bedrijf(ByVal bedrijfscode As String) As String
        ' Nothing becomes empty. Single quotes are doubled so the code stays inside the N'...'
        ' literals of both the lookup and the RAISERROR message.
        Dim c As String = If(bedrijfscode, "").Replace("'", "''")
        ' If no active company matches, @C stays NULL. RAISERROR with severity 16 and RETURN then
        ' end the batch before any table is created or changed.
        Return "DECLARE @C int = (SELECT TOP (1) CompanyID FROM Companys WHERE CompanyCode = N'" & c & "' AND CompanyActive = 1);" & vbCrLf &
               "IF @C IS NULL BEGIN RAISERROR(N'Bedrijf " & c & " niet gevonden in Companys: niets gedaan.', 16, 1); RETURN; END" & vbCrLf &
               "SELECT @C AS CompanyID, N'" & c & "' AS Bedrijf;"
    End Function

    ''' <summary>Houdt enkel letters, cijfers en '_' van de stempel over, voor gebruik in een tabelnaam.</summary>
    Private Shared Function SchoneStempel(ByVal stempel As String) As String
        ' Everything else is dropped so the stamp can go into a table name unquoted. For example,
        ' "a-b c" becomes "abc". Stamps that differ only in dropped characters give the same table
        ' names.
        Return New String(If(stempel, "").Where(Function(ch) Char.IsLetterOrDigit(ch) OrElse ch = "_"c).ToArray())
    End Function

    ''' <summary>
    '''     Het skript vóór het ophalen: de tijdsregistraties en de synchronisatielijnen die
    '''     het ophalen raakt, worden bewaard in de tabellen
    '''     'ERP_Backup_TimeClocks_&lt;stempel&gt;' en 'ERP_Backup_Syncronisations_&lt;stempel&gt;'.
    ''' </summary>
    Public Shared Function VoorbereidSql(ByVal bedrijfscode As String, ByVal stempel As String) As String
        ' Must use the same cleaning as TerugzetSql, or step 2 would look for other table names.
        stempel = SchoneStempel(stempel)
        Dim s As New StringBuilder
        s.AppendLine($"-- STAP 1 — VÓÓR het ophalen met het ERP uit te voeren op de clouddatabase van TaltenixMobile ({stempel}).")
        s.AppendLine("-- Bewaart wat GetTable BO_TimeClocks / BO_JobRegistrations gaat wijzigen, zodat stap 2 alles exact kan terugzetten.")
        s.AppendLine(Bedrijf(bedrijfscode))
        ' SELECT INTO creates the backup table and fails if it already exists, so each stamp can
        ' be used once. Bewaard is the lower bound for the delete in step 2.
        s.AppendLine("SELECT TimeClockID, TimeClockCompanyID, TimeClockIsSynced, TimeClockCallingIDEdit, TimeClockCallingSourceEdit, TimeClockDateEdit, GETDATE() AS Bewaard")
        s.AppendLine($"INTO ERP_Backup_TimeClocks_{stempel}")
        ' NULL flags count as 0. Only active rows marked for sync and not yet synced are saved.
        s.AppendLine("FROM TimeClocks WHERE TimeClockCompanyID = @C AND TimeClockActive = 1 AND ISNULL(TimeClockIsSync, 0) = 1 AND ISNULL(TimeClockIsSynced, 0) = 0;")
        ' All columns are copied, so step 2 can restore the four fields by SyncronisationID.
        s.AppendLine($"SELECT *, GETDATE() AS Bewaard INTO ERP_Backup_Syncronisations_{stempel}")
        s.AppendLine($"FROM Syncronisations WHERE SyncronisationCompanyID = @C AND SyncronisationTableName IN ({Tabellen});")
        ' Compare these counts with the TerugOpen count of step 2.
        s.AppendLine($"SELECT (SELECT COUNT(*) FROM ERP_Backup_TimeClocks_{stempel}) AS TijdsregistratiesBewaard, (SELECT COUNT(*) FROM ERP_Backup_Syncronisations_{stempel}) AS SyncDatumsBewaard;")
        Return s.ToString()
    End Function

    ''' <summary>
    '''     Het skript ná het ophalen: zet de clouddatabase terug zoals in de back-up, met
    '''     daarnaast de opgehaalde tijdsregistraties en jobregistraties voor het geval
    '''     er geen back-up is.
    ''' </summary>
    Public Shared Function TerugzetSql(ByVal r As OphaalResultaat, ByVal bedrijfscode As String, ByVal stempel As String) As String
        ' Cleaned the same way as in VoorbereidSql, so the same stamp finds the same backup
        ' tables.
        stempel = SchoneStempel(stempel)
        Dim s As New StringBuilder
        ' r must not be Nothing; its members are read here.
        s.AppendLine($"-- STAP 2 — NA het ophalen met het ERP, vóór de synctool opnieuw synchroniseert (opgehaald {r.Opgehaald:dd/MM/yyyy HH:mm:ss}).")
        s.AppendLine($"-- Zet de clouddatabase terug zoals in de back-up van stap 1 ({stempel}); de synctool krijgt dan dezelfde lijnen nog.")
        s.AppendLine(Bedrijf(bedrijfscode))
        ' With XACT_ABORT a runtime error rolls back the whole transaction, so the updates and the
        ' delete apply together or not at all.
        s.AppendLine("SET XACT_ABORT ON;")
        s.AppendLine("BEGIN TRANSACTION;")
        ' Tijdsregistraties en synchronisatielijnen zoals in de back-up.
        s.AppendLine("UPDATE t SET t.TimeClockIsSynced = b.TimeClockIsSynced, t.TimeClockCallingIDEdit = b.TimeClockCallingIDEdit,")
        s.AppendLine("             t.TimeClockCallingSourceEdit = b.TimeClockCallingSourceEdit, t.TimeClockDateEdit = b.TimeClockDateEdit")
        ' Only the four saved fields are restored, and only for rows in the backup that still
        ' belong to @C.
        s.AppendLine($"FROM TimeClocks AS t JOIN ERP_Backup_TimeClocks_{stempel} AS b ON b.TimeClockID = t.TimeClockID WHERE t.TimeClockCompanyID = @C;")
        s.AppendLine("UPDATE s SET s.SyncronisationDate = b.SyncronisationDate, s.SyncronisationDateEdit = b.SyncronisationDateEdit,")
        s.AppendLine("             s.SyncronisationCallingIDEdit = b.SyncronisationCallingIDEdit, s.SyncronisationCallingSourceEdit = b.SyncronisationCallingSourceEdit")
        s.AppendLine($"FROM Syncronisations AS s JOIN ERP_Backup_Syncronisations_{stempel} AS b ON b.SyncronisationID = s.SyncronisationID WHERE s.SyncronisationCompanyID = @C;")
        ' De synchronisatielijnen die het ophalen zelf aanmaakte, en die er toen nog niet waren.
        s.AppendLine("-- Rijen die het ophalen nieuw aanmaakte (bestonden nog niet in de back-up):")
        ' This removes lines of the four tables that are absent from the backup and were appended
        ' at or after the earliest Bewaard. Older lines missing from the backup stay.
        s.AppendLine($"DELETE s FROM Syncronisations AS s WHERE s.SyncronisationCompanyID = @C AND s.SyncronisationTableName IN ({Tabellen})")
        s.AppendLine($"  AND NOT EXISTS (SELECT 1 FROM ERP_Backup_Syncronisations_{stempel} AS b WHERE b.SyncronisationID = s.SyncronisationID)")
        ' If both backup tables are empty, MIN gives NULL, the comparison is never true, and
        ' nothing is deleted.
        s.AppendLine($"  AND s.SyncronisationDateAppend >= (SELECT MIN(x.Bewaard) FROM (SELECT Bewaard FROM ERP_Backup_TimeClocks_{stempel} UNION ALL SELECT Bewaard FROM ERP_Backup_Syncronisations_{stempel}) AS x);")
        s.AppendLine("-- Controle: deze tijdsregistraties staan nu terug open voor de synctool.")
        ' After a full restore, this matches TijdsregistratiesBewaard from step 1.
        s.AppendLine($"SELECT COUNT(*) AS TerugOpen FROM TimeClocks AS t JOIN ERP_Backup_TimeClocks_{stempel} AS b ON b.TimeClockID = t.TimeClockID WHERE t.TimeClockCompanyID = @C AND ISNULL(t.TimeClockIsSynced, 0) = 0;")
        s.AppendLine("COMMIT;")
        ' The DROP is left commented out, so the backup stays until it is removed by hand.
        s.AppendLine($"-- Opruimen als alles klopt: DROP TABLE ERP_Backup_TimeClocks_{stempel}; DROP TABLE ERP_Backup_Syncronisations_{stempel};")
        s.AppendLine()
        s.AppendLine("-- ZONDER back-up (stap 1 niet uitgevoerd): enkel de tijdsregistraties die het ERP kreeg terug open zetten.")
        ' Every fallback statement is written as a comment and runs only if uncommented by hand.
        If r.TijdsregistratieIds.Count > 0 Then
            ' Ids are deduplicated, sorted and split by index \ 500. For example, 1200 ids give
            ' three statements of 500, 500 and 200.
            For Each grootte As IGrouping(Of Integer, (Patch As Integer, Deel As Integer)) In _
                r.TijdsregistratieIds.Distinct.OrderBy(Function(x) x).Select(Function(x, i) (Patch:=x, Deel:=i \ 500)).GroupBy(Function(x) x.Deel)
                s.AppendLine($"-- UPDATE TimeClocks SET TimeClockIsSynced = 0 WHERE TimeClockCompanyID = @C AND TimeClockID IN ({String.Join(", ", grootte.Select(Function(x) x.Patch))});")
            Next
        Else
            s.AppendLine("-- (geen tijdsregistraties opgehaald)")
        End If
        ' Jobregistraties hebben geen eigen vlag voor de synchronisatie; zonder back-up
        ' moet de synchronisatiedatum van 'JobRegistrations' met de hand teruggezet worden.
        s.AppendLine("-- Jobregistraties hebben geen eigen vlag: de synctool werkt met SyncronisationDate van 'JobRegistrations' (CallingID 0, CallingSource 0);")
        s.AppendLine("-- zonder back-up moet je die datum zelf terugzetten naar vóór het ophalen.")
        If r.JobregistratieIds.Count > 0 Then
            ' The count covers all distinct ids, but only the first 50 are listed. With 120 ids,
            ' it shows 120 and lists 50.
            s.AppendLine($"-- (deze keer {r.JobregistratieIds.Distinct.Count} jobregistraties: {String.Join(", ", r.JobregistratieIds.Distinct.Take(50))})")
        End If
        Return s.ToString()
    End Function
End Class
End Namespace
