' Runs list actions on a selection of documents (look up their relations, set a status or
' follow-up date, finish them, or make them active or passive) for several document kinds, each
' described by one entry in the shared Defs table. The public methods look up the screen's Def and
' build SQL fragments from it. Every change goes through PerDocumentAsync. It handles each key in
' one transaction: the row is locked, checked for a blocking reason or an already-reached state,
' and then updated. The outcome records how many documents were changed and why the others were
' skipped.
Imports PrivoNix.Lijsten
Imports PrivoNix.Relaties
Imports Dapper
Imports Microsoft.Data.SqlClient

' -----------------------------------------------------------------------------------
'  Acties op een selectie in de lijsten: de relaties van de geselecteerde documenten,
'  de soort-specifieke statussen, de opvolgdatum, afwerken en actief/passief.
' -----------------------------------------------------------------------------------
Namespace Lijsten

Public Class SqlLijstacties
    Implements ILijstacties

    ''' <summary>
    ''' Supplies connections through OpenAsync, the schema prefix for the code table, and the user
    ''' name written to user_modif.
    ''' </summary>
    Private ReadOnly _db As TaltenixDatabase

    Public Sub New(db As TaltenixDatabase)
        _db = db
    End Sub

    ' De schermgegevens van één documentsoort.
    Private Class Def
        ''' <summary>
        ''' Table name, pasted unquoted into every query, so it must be a valid SQL name.
        ''' </summary>
        Public Tabel As String = ""
        ''' <summary>
        ''' Column that ZetStatusAsync writes the chosen status into.
        ''' </summary>
        Public StatusKol As String = "status"
        ''' <summary>
        ''' Selects the rows of the code table that StatussenAsync offers as statuses.
        ''' </summary>
        Public Code As Integer
        ''' <summary>
        ''' Extra predicate on alias d that limits which rows belong to this screen.
        ''' Orderbevestigingen and Werkvoorbereidingen share one table and are told apart only by
        ''' this predicate.
        ''' </summary>
        Public Waar As String = "1 = 1"
        ''' <summary>
        ''' When True, a key's type part must also match d.type.
        ''' </summary>
        Public MetType As Boolean
        ''' <summary>
        ''' SQL expression giving a reason text that blocks every status, follow-up and finish
        ''' change. NULL means the change is allowed.
        ''' </summary>
        Public Slot As String = "CAST(NULL AS nvarchar(100))"
        ''' <summary>
        ''' Follow-up date column; an empty value disables ZetOpvolgdatumAsync and KanOpvolgen.
        ''' </summary>
        Public Opvolg As String = ""
        ''' <summary>
        ''' Flag column set to 1 together with the follow-up date, when not empty.
        ''' </summary>
        Public OpvolgVlag As String = ""
        ''' <summary>
        ''' SET fragment used to finish a document; an empty value disables finishing.
        ''' </summary>
        Public Afwerk As String = ""
        ''' <summary>
        ''' Blocking reason checked only when finishing, after Slot.
        ''' </summary>
        Public AfwerkSlot As String = "CAST(NULL AS nvarchar(100))"
        ''' <summary>
        ''' Predicate that is true when the document is already finished; the default "0 = 1" is
        ''' never true.
        ''' </summary>
        Public AlAfgewerkt As String = "0 = 1"
        ''' <summary>
        ''' Relation column; an empty value means the screen has no relations.
        ''' </summary>
        Public Relatie As String = "relation_id"
        ''' <summary>
        ''' When True, the relations are suppliers rather than customers.
        ''' </summary>
        Public Leverancier As Boolean
    End Class

    ' --- Alle documentsoorten ---------------------------------------------------------

    Private Shared ReadOnly Defs As New Dictionary(Of String, Def)(StringComparer.OrdinalIgnoreCase) From {
        {"Werkbonnen", New Def With {.Tabel = "TALTENIX.workdoc", .Code = 57, .Opvolg = "date_followup",
                                     .Afwerk = "fl_finished = 1",
                                     .AfwerkSlot = "CASE WHEN ISNULL(d.fl_canceled, 0) <> 0 THEN N'geannuleerd' END",
                                     .AlAfgewerkt = "ISNULL(d.fl_finished, 0) <> 0 OR ISNULL(d.fl_invoice, 0) <> 0 OR ISNULL(d.fl_transfered, 0) <> 0"}},
        {"Facturen", New Def With {.Tabel = "TALTENIX.invoice", .Code = 54, .MetType = True,
                                   .Slot = "CASE WHEN ISNULL(d.fl_booked_in_cubic, 0) <> 0 THEN N'al geboekt' " &
                                           "WHEN ISNULL(d.fl_sent_to_peppol, 0) <> 0 OR ISNULL(d.peppol_status, N'') <> N'' THEN N'via Peppol verstuurd' END"}},
        {"Offertes", New Def With {.Tabel = "TALTENIX.estimate", .Code = 21, .Opvolg = "date_followup", .OpvolgVlag = "fl_followup"}},
        {"Verkoopoffertes", New Def With {.Tabel = "TALTENIX.sales_estimate", .Code = 56,
                                          .Afwerk = "fl_finished = 1", .AlAfgewerkt = "ISNULL(d.fl_finished, 0) <> 0"}},
        {"Orderbevestigingen", New Def With {.Tabel = "TALTENIX.order_customer", .StatusKol = "state", .Code = 51,
                                             .Waar = "ISNULL(d.fl_order, 0) <> 0",
                                             .Afwerk = "fl_finished = 1",
                                             .AfwerkSlot = "CASE WHEN ISNULL(d.fl_cancelled, 0) <> 0 THEN N'geannuleerd' END",
                                             .AlAfgewerkt = "ISNULL(d.fl_finished, 0) <> 0"}},
        {"Werkvoorbereidingen", New Def With {.Tabel = "TALTENIX.order_customer", .StatusKol = "state", .Code = 51,
                                              .Waar = "ISNULL(d.fl_jobpreparation, 0) <> 0",
                                              .Afwerk = "fl_finished = 1",
                                              .AfwerkSlot = "CASE WHEN ISNULL(d.fl_cancelled, 0) <> 0 THEN N'geannuleerd' END",
                                              .AlAfgewerkt = "ISNULL(d.fl_finished, 0) <> 0"}},
        {"Leveringsbonnen", New Def With {.Tabel = "TALTENIX.delivery", .Code = 55,
                                          .Afwerk = "fl_finished = 1",
                                          .AfwerkSlot = "CASE WHEN ISNULL(d.fl_cancelled, 0) <> 0 THEN N'geannuleerd' END",
                                          .AlAfgewerkt = "ISNULL(d.fl_finished, 0) <> 0"}},
        {"Dossiers", New Def With {.Tabel = "TALTENIX.dossier", .Code = 60, .Opvolg = "date_followup", .Relatie = ""}},
        {"Projecten", New Def With {.Tabel = "TALTENIX.project", .StatusKol = "state", .Code = 50}},
        {"Bestelbonnen", New Def With {.Tabel = "TALTENIX.[order]", .Code = 22, .Leverancier = True}},
        {"Onderhoud", New Def With {.Tabel = "TALTENIX.maintenance", .Code = 59, .Relatie = "rel_id"}},
        {"Aankoopfacturen", New Def With {.Tabel = "TALTENIX.purchase", .Code = 82, .Relatie = "supplier_id", .Leverancier = True}}
    }

    ' Wie ook in- en uitgeschakeld kunnen worden (fl_active).
    Private Shared ReadOnly MetActief As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "Facturen", "Leveringsbonnen", "Werkbonnen", "Verkoopoffertes",
        "Orderbevestigingen", "Werkvoorbereidingen", "Offertes", "Projecten",
        "Bestelbonnen", "Aankoopfacturen", "Dossiers", "Onderhoud"
    }

    Private Shared Function DefVan(scherm As String) As Def
        Dim d As Def = Nothing
        ' A null screen is looked up as an empty string, which is not a key, so the result is
        ' Nothing. Lookup ignores case.
        If Not Defs.TryGetValue(If(scherm, ""), d) Then Return Nothing
        Return d
    End Function

    ' Een geselecteerde sleutel "Facturen|1" -> ("Facturen", 1); een los nummer geldt als 1.
    Private Shared Function Deel(sleutel As String) As (Tabel As String, [Type] As Integer)
        ' The first part is used everywhere as the document id. "12|3" gives ("12", 3) and "12"
        ' gives ("12", 1). "12|x" gives type 0, because a failed TryParse sets t to 0.
        Dim stukken = If(sleutel, "").Split("|"c)
        Dim t As Integer = 1
        If stukken.Length > 1 Then Integer.TryParse(stukken(1), t)
        Return (stukken(0).Trim(), t)
    End Function

    ' De naam uit een sleutel voor in meldingen.
    Private Shared Function Toon(d As Def, sleutel As String) As String
        ' Shows only the id part of the key; d is not used.
        Return Deel(sleutel).Tabel
    End Function

    Private Function Waar(d As Def) As String
        ' For Facturen this gives "d.id = @id AND d.type = @type AND 1 = 1".
        Return $"d.id = @id{If(d.MetType, " AND d.type = @type", "")} AND {d.Waar}"
    End Function

    Public Function RelatieSoort(scherm As String) As String Implements ILijstacties.RelatieSoort
        Dim d = DefVan(scherm)
        ' Dossiers has no relation column, so it returns an empty string just like an unknown
        ' screen.
        If d Is Nothing OrElse d.Relatie = "" Then Return ""
        Return If(d.Leverancier, "leveranciers", "klanten")
    End Function

    Public Function KanOpvolgen(scherm As String) As Boolean Implements ILijstacties.KanOpvolgen
        Return If(DefVan(scherm)?.Opvolg, "") <> ""
    End Function
    Public Function KanAfwerken(scherm As String) As Boolean Implements ILijstacties.KanAfwerken
        Return If(DefVan(scherm)?.Afwerk, "") <> ""
    End Function
    Public Function KanPassief(scherm As String) As Boolean Implements ILijstacties.KanPassief
        ' Passive is allowed only for screens listed in MetActief that also have a Def.
        Return MetActief.Contains(If(scherm, "")) AndAlso DefVan(scherm) IsNot Nothing
    End Function

    Private Shared Function Kort(s As String, n As Integer) As String
        s = If(s, "")
        ' Cuts to at most n characters. A null becomes an empty string. Used to keep the user name
        ' to 15 characters.
        Return If(s.Length <= n, s, s.Substring(0, n))
    End Function

    ' --- Relaties van een selectie ---------------------------------------------------

    Public Async Function RelatiesVanAsync(scherm As String, sleutels As IEnumerable(Of String)) As Task(Of List(Of Integer)) Implements ILijstacties.RelatiesVanAsync
        Dim d = DefVan(scherm)
        Dim resultaat As New List(Of Integer)
        ' Screens without a relation column return an empty list without opening a connection.
        If d Is Nothing OrElse d.Relatie = "" Then Return resultaat

        ' Keys whose id part is empty after trimming are dropped.
        Dim geselecteerd = (From x In If(sleutels, Enumerable.Empty(Of String)()).Select(AddressOf Deel)
                            Where x.Tabel <> "").ToList()
        ' Removes duplicate relation ids while keeping the order in which they are first found.
        Dim gezien As New HashSet(Of Integer)

        Using db = Await _db.OpenAsync()
            ' Per 900 sleutels ophalen.
            For Each stuk In geselecteerd.Select(Function(x) x.Tabel).Distinct(StringComparer.OrdinalIgnoreCase).Chunk(900)
                ' Returns the id, the type (1 for kinds without a type) and the relation id, with
                ' 0 when the relation is NULL.
                Dim ids = Await db.QueryAsync(Of (String, Integer, Integer))(
                    $"SELECT d.id, {If(d.MetType, "ISNULL(d.type, 1)", "1")}, ISNULL(d.{d.Relatie}, 0) FROM {d.Tabel} AS d WHERE d.id IN @stuk AND {d.Waar}",
                    New With {stuk})
                For Each regel In ids
                    ' One id can exist with several types. A row counts only if the selection held
                    ' that exact id and type. If "5|2" is selected, the rows (5,1) and (5,2) come
                    ' back, and only (5,2) passes.
                    If Not d.MetType OrElse geselecteerd.Any(Function(x) String.Equals(x.Tabel, regel.Item1, StringComparison.OrdinalIgnoreCase) AndAlso x.Item2 = regel.Item2) Then
                        ' A relation id of 0 means no relation and is skipped.
                        If regel.Item3 <> 0 AndAlso gezien.Add(regel.Item3) Then resultaat.Add(regel.Item3)
                    End If
                Next
            Next
        End Using
        Return resultaat
    End Function

    ' --- De statussen en statusveranderingen -----------------------------------------

    Public Async Function StatussenAsync(scherm As String) As Task(Of List(Of Keuze)) Implements ILijstacties.StatussenAsync
        Dim d = DefVan(scherm)
        If d Is Nothing Then Return New List(Of Keuze)()
        Using db = Await _db.OpenAsync()
            ' Only codes with a non-blank description are offered, ordered by value.
            ' Orderbevestigingen and Werkvoorbereidingen both use code 51, so they share a list.
            Dim rijen = Await db.QueryAsync(Of Keuze)(
                $"SELECT value AS Waarde, LTRIM(RTRIM(descr_l1)) AS Tekst FROM {_db.SchemaPrefix}code " &
                "WHERE code = @c AND LTRIM(RTRIM(ISNULL(descr_l1, N''))) <> N'' ORDER BY value",
                New With {.c = d.Code})
            Return rijen.ToList()
        End Using
    End Function

    Public Async Function ZetStatusAsync(scherm As String, sleutels As IEnumerable(Of String), status As Integer) As Task(Of LijstactieUitkomst) Implements ILijstacties.ZetStatusAsync
        Dim d = DefVan(scherm)
        If d Is Nothing Then Throw New ArgumentException("Hier kan de status niet gewijzigd worden.")
        ' Only Slot blocks a status change. The "0 = 1" check means a document is never reported
        ' as already having the status, so it is written again.
        Return Await PerDocumentAsync(d, sleutels, d.Slot, "0 = 1", $"{d.StatusKol} = @waarde", status)
    End Function

    Public Async Function ZetOpvolgdatumAsync(scherm As String, sleutels As IEnumerable(Of String), datum As Date) As Task(Of LijstactieUitkomst) Implements ILijstacties.ZetOpvolgdatumAsync
        Dim d = DefVan(scherm)
        If d Is Nothing OrElse d.Opvolg = "" Then Throw New ArgumentException("Hier is er geen opvolgdatum.")
        ' For Offertes this gives "date_followup = @waarde, fl_followup = 1".
        Dim zet = $"{d.Opvolg} = @waarde{If(d.OpvolgVlag <> "", $", {d.OpvolgVlag} = 1", "")}"
        ' The time part is dropped, so only the date is stored.
        Return Await PerDocumentAsync(d, sleutels, d.Slot, "0 = 1", zet, datum.Date)
    End Function

    Public Async Function AfwerkenAsync(scherm As String, sleutels As IEnumerable(Of String)) As Task(Of LijstactieUitkomst) Implements ILijstacties.AfwerkenAsync
        Dim d = DefVan(scherm)
        If d Is Nothing OrElse d.Afwerk = "" Then Throw New ArgumentException("Hier kan je niet afwerken.")
        ' COALESCE reports Slot's reason first and AfwerkSlot's second. No value is passed because
        ' the Afwerk fragment has no @waarde.
        Return Await PerDocumentAsync(d, sleutels, $"COALESCE({d.Slot}, {d.AfwerkSlot})", d.AlAfgewerkt, d.Afwerk, Nothing)
    End Function

    Public Async Function ZetActiefAsync(scherm As String, sleutels As IEnumerable(Of String), actief As Boolean) As Task(Of LijstactieUitkomst) Implements ILijstacties.ZetActiefAsync
        Dim d = DefVan(scherm)
        If d Is Nothing OrElse Not MetActief.Contains(scherm) Then Throw New ArgumentException("Hier kan je niet passief zetten.")
        ' A NULL fl_active counts as active, so activating such a document reports it as already
        ' active.
        Dim al = If(actief, "ISNULL(d.fl_active, 1) <> 0", "ISNULL(d.fl_active, 1) = 0")
        ' No blocking reason applies here, so documents that Slot would block can still be
        ' switched.
        Return Await PerDocumentAsync(d, sleutels, "CAST(NULL AS nvarchar(100))", al, "fl_active = @waarde", actief, If(actief, "al actief", "al passief"))
    End Function

    ' De gemeenschappelijke kern: elk document wordt vergrendeld, gecontroleerd en
    ' bijgewerkt, alles samen in één transactie.
    ' alTekst: de melding voor een document dat al in die stand staat.
    Private Async Function PerDocumentAsync(d As Def, sleutels As IEnumerable(Of String), slot As String,
                                            al As String, zet As String, waarde As Object,
                                            Optional alTekst As String = "al afgewerkt") As Task(Of LijstactieUitkomst)
        Dim uit As New LijstactieUitkomst()
        Using db = Await _db.OpenAsync()
            Using tx = db.BeginTransaction()
                ' Duplicate keys are dropped by exact, case-sensitive text, so "5" and "5|1" are
                ' both processed.
                For Each sleutel In sleutels.Distinct()
                    Dim stuk = Deel(sleutel)
                    ' The id is passed as the key's text and type is always passed, even for kinds
                    ' whose SQL does not use it.
                    Dim params As New DynamicParameters(New With {.id = stuk.Item1, .type = stuk.Item2, .gebruiker = Kort(_db.Gebruiker, 15)})
                    ' False from ZetActiefAsync is a boxed value, not Nothing, so it is still
                    ' added as @waarde.
                    If waarde IsNot Nothing Then params.Add("waarde", waarde)
                    ' Vergrendelen (UPDLOCK) en nagaan of het document nu al in die stand staat.
                    Dim rij = Await db.QuerySingleOrDefaultAsync(Of (Annulering As String, AlAfgewerkt As Boolean))(
                        $"SELECT {slot}, CAST(CASE WHEN {al} THEN 1 ELSE 0 END AS bit) FROM {d.Tabel} AS d WITH (UPDLOCK) WHERE {Waar(d)}",
                        params, tx)
                    ' A missing row leaves rij at its default (no reason, not finished), which
                    ' would otherwise look updatable. That is why existence is checked first. The
                    ' UPDLOCK from the previous query holds the row until Commit.
                    If Await db.ExecuteScalarAsync(Of Integer)($"SELECT COUNT(*) FROM {d.Tabel} AS d WHERE {Waar(d)}", params, tx) <= 0 Then
                        uit.Overgeslagen.Add($"{Toon(d, sleutel)} (bestaat niet meer)")
                    ElseIf Not String.IsNullOrEmpty(rij.Annulering) Then
                        ' The reason text is shown after the id, for example "5 (geannuleerd)".
                        uit.Overgeslagen.Add($"{Toon(d, sleutel)} ({rij.Annulering})")
                    ElseIf rij.AlAfgewerkt Then
                        uit.Overgeslagen.Add($"{Toon(d, sleutel)} ({alTekst})")
                    Else
                        ' The same Waar predicate targets the row that was just locked. Every
                        ' update also stamps the change time and user.
                        Await db.ExecuteAsync($"UPDATE d SET {zet}, ts_modif = GETDATE(), user_modif = @gebruiker FROM {d.Tabel} AS d WHERE {Waar(d)}", params, tx)
                        uit.Gedaan += 1
                    End If
                Next
                ' Commit is reached only after every key. If a query throws first, disposing the
                ' transaction rolls back all earlier updates.
                tx.Commit()
            End Using
        End Using
        ' Skipped documents do not fail the batch; they only appear in Overgeslagen.
        Return uit
    End Function

End Class

End Namespace
