Imports PrivoNix.Documenten

Namespace Documenten

    ''' <summary>
    ''' Gedeelde onderbouw voor het kopiëren van documentlijnen: de insert/update-tekst
    ''' en de bijbehorende parameters voor een lijn met haar detailvelden.
    ''' </summary>
    Friend NotInheritable Class Lijndetail
        Private Sub New()
        End Sub

        ''' Waardedelen voor een nieuwe lijn: rekening (kort tot 50 tekens), fase en de
        ''' taksen komen van de bron (`@detail = 1`) of anders van het artikel.
        Friend Const NieuwRekening As String = "CASE WHEN @detail = 1 AND @account <> N'' THEN @account ELSE LEFT(ISNULL(m.account_sales, N''), 50) END"
        ''' <summary>
        ''' A stage of 0 from the source falls back to the article's stage, just as an empty account
        ''' does.
        ''' </summary>
        Friend Const NieuwFase As String = "CASE WHEN @detail = 1 AND @fase <> 0 THEN @fase ELSE ISNULL(m.project_stage, 0) END"
        ''' <summary>
        ''' Unlike account and stage, the taxes take the source values whenever detail is set, even
        ''' if they are zero.
        ''' </summary>
        Friend Const NieuwTaksen As String = "CASE WHEN @detail = 1 THEN @recupel ELSE ISNULL(m.recupel_excl, 0) END, " &
                                     "CASE WHEN @detail = 1 THEN @auvibel ELSE ISNULL(m.auvibel, 0) END, " &
                                     "CASE WHEN @detail = 1 THEN @bebat ELSE ISNULL(m.bebat, 0) END"

        ''' Het bij `UPDATE order_line SET ...` te voegen deel.
        Friend Const Bijwerken As String = "vat_type = @vat_type, " &
                                    "account = CASE WHEN @detail = 1 THEN @account ELSE account END, " &
                                    "project_stage = CASE WHEN @detail = 1 THEN @fase ELSE project_stage END, " &
                                    "recupel_excl = CASE WHEN @detail = 1 THEN @recupel ELSE recupel_excl END, " &
                                    "auvibel = CASE WHEN @detail = 1 THEN @auvibel ELSE auvibel END, " &
                                    "bebat = CASE WHEN @detail = 1 THEN @bebat ELSE bebat END"

        ''' Alleen de lot- en serienummers.
        Friend Const BijwerkenLotSerie As String = "lotnumber = CASE WHEN @detail = 1 THEN @lot ELSE lotnumber END, " &
                                                   "serialnumber = CASE WHEN @detail = 1 THEN @serie ELSE serialnumber END"

        ''' Zet de detailvelden (`@detail`, `@recupel`, `@auvibel`, `@bebat`, `@account`,
        ''' `@fase`, `@lot` en `@serie`) als parameter.
        Friend Shared Sub Voeg(lp As Dapper.DynamicParameters, l As DocumentLijn)
            ' Stored as 1 or 0 to match the `@detail = 1` tests in the fragments above.
            lp.Add("detail", If(l.MetDetail, 1, 0))
            lp.Add("recupel", l.Recupel)
            lp.Add("auvibel", l.Auvibel)
            lp.Add("bebat", l.Bebat)
            ' This uses the same 50-character limit that NieuwRekening applies to the article's
            ' account.
            lp.Add("account", Kort(l.Rekening, 50))
            lp.Add("fase", l.Fase)
            lp.Add("lot", Kort(l.Lotnummer, 50))
            lp.Add("serie", Kort(l.Serienummer, 50))
        End Sub

        Private Shared Function Kort(s As String, n As Integer) As String
            ' A null value becomes empty, is trimmed, then cut to n characters. For example, a
            ' 60-character account keeps its first 50.
            s = If(s, "").Trim
            Return If(s.Length <= n, s, s.Substring(0, n))
        End Function
    End Class

    ''' Een tabel in de database die naar `order_line`-rijen verwijst: tabel,
    ''' waar-fragment (met `@nummer`), en kolom waar naar het volgnummer verwezen wordt.
    Public Structure LijnVerwijzing
        Public Tabel As String
        Public Waar As String
        Public Kolom As String

        Public Sub New(tabel As String, waar As String, kolom As String)
            Me.Tabel = tabel
            Me.Waar = waar
            Me.Kolom = kolom
        End Sub
    End Structure

    ''' <summary>
    ''' Hulpen voor het bewaren van de detaillijnvolgorde (het veld `seq_nr`):
    ''' <list type="bullet">
    ''' <item><see cref="Plan"/> — bepaalt welke volgnummers naar welk nieuw volgnummer
    ''' moeten;</item>
    ''' <item><see cref="ZetAsync"/> — zet de nieuwe volgnummers en werkt de verwijzingen
    ''' in andere tabellen bij.</item>
    ''' </list>
    ''' </summary>
    Public NotInheritable Class Lijnvolgorde
        Private Sub New()
        End Sub

        ''' Bepaal de te verrichten verplaatsingen: voor elke positie waar de volgorde
        ''' afwijkt van de gesorteerde volgorde, het oude en het nieuwe volgnummer.
        Public Shared Function Plan(volgorde As IList(Of Integer)) As List(Of (Integer, Integer))
            ' Each position is paired with the number at that position in sorted order. For
            ' example, [3, 1, 2] gives (3→1), (1→2), (2→3). For [1, 3, 2], position 0 already
            ' matches, so only (3→2) and (2→3) are produced.
            Dim goed = (From x In volgorde Order By x).ToList
            Dim verplaatsingen As New List(Of (Integer, Integer))
            For i As Integer = 0 To volgorde.Count - 1
                If volgorde(i) <> goed(i) Then
                    verplaatsingen.Add((volgorde(i), goed(i)))
                End If
            Next
            Return verplaatsingen
        End Function

        ''' De standaardverwijzingen naar lijnen per documentsoort.
        Public Shared ReadOnly Property Factuur As LijnVerwijzing() = New LijnVerwijzing() {
            New LijnVerwijzing("TALTENIX.followup_cost", "transfer_invoice_id = @nummer", "transfer_invoice_seq_nr"),
            New LijnVerwijzing("TALTENIX.followup_labor_analytical", "transfer_invoice_id = @nummer", "transfer_invoice_seq_nr"),
            New LijnVerwijzing("TALTENIX.followup_labor_analytical", "transfer_km_invoice_id = @nummer", "transfer_km_invoice_seq_nr")}

        Public Shared ReadOnly Property Leveringsbon As LijnVerwijzing() = New LijnVerwijzing() {
            New LijnVerwijzing("TALTENIX.followup_cost", "source = 3 AND document_id = @nummer", "document_seq_nr")}

        Public Shared ReadOnly Property WerkbonMateriaal As LijnVerwijzing() = New LijnVerwijzing() {
            New LijnVerwijzing("TALTENIX.order_line", "workdoc_id = @nummer", "workdoc_seqnr"),
            New LijnVerwijzing("TALTENIX.followup_cost", "source = 7 AND document_id = @nummer", "document_seq_nr")}

        Public Shared ReadOnly Property Bestelbon As LijnVerwijzing() = New LijnVerwijzing() {
            New LijnVerwijzing("TALTENIX.purchase_order_line", "invoice_id = @nummer", "order_seq_nr"),
            New LijnVerwijzing("TALTENIX.followup_cost", "source = 2 AND document_id = @nummer", "document_seq_nr")}

        ''' Herbereken de volgnummers en werk alle verwijzingen bij.
        ''' `volgorde` is de huidige volgorde van de volgnummers; de parameter `@lvOud`
        ''' (de te verplaatsen oude volgnummers) wordt aan `p` toegevoegd.
        ''' `kinderen` zijn bijkomende tabellen met een `seq_nr` die meegenomen moeten worden.
        ''' `verwijzingen` kunnen bv uit <see cref="Factuur"/>, <see cref="Leveringsbon"/>,
        ''' <see cref="WerkbonMateriaal"/> of <see cref="Bestelbon"/> komen.
        ''' Geeft het aantal verplaatste lijnen.
        Public Shared Async Function ZetAsync(conn As Microsoft.Data.SqlClient.SqlConnection,
                                              tx As Microsoft.Data.SqlClient.SqlTransaction,
                                              tabel As String, sleutel As String, p As Object,
                                              volgorde As IList(Of Integer),
                                              Optional kinderen As IEnumerable(Of String) = Nothing,
                                              Optional verwijzingen As IEnumerable(Of LijnVerwijzing) = Nothing) As Task(Of Integer)
            ' Duplicate numbers would give one old number two targets and make the negation step
            ' ambiguous. The check throws before anything is written.
            If (From x In volgorde Distinct).Count <> volgorde.Count Then
                Throw New InvalidOperationException("Twee lijnen met hetzelfde volgnummer; de volgorde is niet bewaard.")
            End If

            Dim verplaatsingen = Plan(volgorde)
            ' If the order is already sorted, no statements are run and 0 is returned.
            If verplaatsingen.Count = 0 Then
                Return 0
            End If

            ' Numbers are written straight into the SQL text, so they are formatted as plain
            ' invariant digits.
            Dim cult = Globalization.CultureInfo.InvariantCulture
            Dim lp As New Dapper.DynamicParameters(p)
            ' Dapper expands the list in `IN @lvOud` into one parameter per old number.
            lp.Add("lvOud", (From x In verplaatsingen Select x.Item1).ToList)

            Dim omzettingNegatief = String.Join(" ", From x In verplaatsingen Select $"WHEN {(-x.Item1).ToString(cult)} THEN {x.Item2.ToString(cult)}")
            ' The main table comes first, then each child table. All of them get the same mapping
            ' and the same key filter.
            For Each kind In (New String() {tabel}).Concat(If(kinderen, Enumerable.Empty(Of String)))
                ' Moved rows first get their number negated, so a row's new number never collides
                ' with another row's old number during the renumbering. This relies on the moved
                ' numbers being greater than zero; a zero stays zero and would not be picked up by
                ' the next statement.
                Await Dapper.SqlMapper.ExecuteAsync(conn, $"UPDATE {kind} SET seq_nr = -seq_nr WHERE {sleutel} AND seq_nr IN @lvOud", lp, tx)
                ' The WHEN keys are the negated old numbers, matching the rows flipped by the
                ' statement above. Any other negative row is left unchanged by ELSE.
                Await Dapper.SqlMapper.ExecuteAsync(conn, $"UPDATE {kind} SET seq_nr = CASE seq_nr {omzettingNegatief} ELSE seq_nr END WHERE {sleutel} AND seq_nr < 0", lp, tx)
            Next

            ' Reference tables are not negated first. A single UPDATE with CASE reads every row's
            ' pre-update value, so old and new numbers cannot clash.
            Dim omzetting = String.Join(" ", From x In verplaatsingen Select $"WHEN {x.Item1.ToString(cult)} THEN {x.Item2.ToString(cult)}")
            For Each verwijzing In If(verwijzingen, Enumerable.Empty(Of LijnVerwijzing))
                Await Dapper.SqlMapper.ExecuteAsync(conn, $"UPDATE {verwijzing.Tabel} SET {verwijzing.Kolom} = CASE {verwijzing.Kolom} {omzetting} ELSE {verwijzing.Kolom} END WHERE ({verwijzing.Waar}) AND {verwijzing.Kolom} IN @lvOud", lp, tx)
            Next

            Return verplaatsingen.Count
        End Function
    End Class

End Namespace
