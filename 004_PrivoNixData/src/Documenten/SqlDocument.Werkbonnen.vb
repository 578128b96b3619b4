' Copies a work order inside a connection and transaction that the caller has already opened. The
' copy is either a follow-up order, with a chosen or derived number, or a plain copy, with a newly
' issued number. The source row is read under an update lock, and its four linked texts are
' duplicated so the copy has its own. The header row is then cloned with audit, status and flag
' columns overridden. Material and labour lines are cloned one at a time, and totals are
' recalculated last. Validation problems come back as a result with an error message rather than
' an exception.
Imports Dapper
Imports Microsoft.Data.SqlClient
Imports PrivoNix.Documenten

Namespace Documenten
Partial Public Class SqlWerkbonnen
    Implements IWerkbonnen

    ''' <summary>
    ''' Kopieer werkbon <paramref name="werkbon"/> naar een nieuwe werkbon
    ''' naar gelang van welke velden in <paramref name="kopie"/> aangevinkt zijn
    ''' </summary>
    ''' <param name="werkbon">Werkbonnummer</param>
    ''' <param name="kopie">Velden die gekopieerd moeten worden</param>
    ''' <param name="conn">Geopende verbinding</param>
    ''' <param name="tx">Actieve transactie</param>
    Private Async Function KopieerInTransactieAsync(conn As SqlConnection, tx As SqlTransaction, werkbon As String, kopie As WerkbonKopie) As Task(Of DocumentResultaat)
        ' The current user is captured once and stamped on the header, the copied lines and the
        ' duplicated texts.
        Dim gebruiker$ = _db.Gebruiker

        ' Eerst de gegevens van de bestaande werkbon ophalen
        Dim bestaande = Await conn.QuerySingleOrDefaultAsync(Of (Integer, Integer, Integer, Integer, Integer, Boolean))(
         "SELECT 1, ISNULL(project_address, 0), ISNULL(workdescr, 0), ISNULL(remark, 0), ISNULL(internal_remark, 0), CAST(ISNULL(fl_sent, 0) AS bit)
                 FROM TALTENIX.workdoc WITH (UPDLOCK) WHERE id = @werkbon",
         New With {Key .werkbon = werkbon}, tx)

        ' The query selects a constant 1, so when no row matches, QuerySingleOrDefault returns the
        ' default tuple and Item1 is 0. The UPDLOCK keeps the source row from changing until the
        ' transaction ends.
        If bestaande.Item1 = 0 Then
            Return New DocumentResultaat With {.Fout = $"Werkbon {werkbon} bestaat niet meer."}
        End If

        Dim nummer$
        If kopie.AlsVervolgbon Then
            ' Standaardnummer als ???_0 en nummering automatisch laten opvolgen
            nummer = If(kopie.Nummer, "").Trim
            ' A missing number (Nothing) and an all-blank number both count as empty and get a
            ' derived follow-up number.
            If nummer = "" Then
                nummer = Await SqlWerkbonnen.VervolgnummerAsync(conn, tx, werkbon)
            End If

            ' These checks apply to typed-in and derived numbers alike.
            If nummer.Length > 15 Then
                Return New DocumentResultaat With {.Fout = "Een werkbonnummer heeft hoogstens 15 tekens."}
            End If
            If nummer.Contains("'"c) Then
                Return New DocumentResultaat With {.Fout = "Een werkbonnummer mag geen ' bevatten."}
            End If

            ' Test of werkbon al bestaat
            Dim bestaat% = Await conn.ExecuteScalarAsync(Of Integer)(
                "SELECT COUNT(*) FROM TALTENIX.workdoc WITH (UPDLOCK, HOLDLOCK) WHERE id = @nummer",
                New With {Key .nummer = nummer},
                tx
            )
            ' UPDLOCK with HOLDLOCK keeps a range lock until the transaction ends, so no other
            ' transaction can insert this number between this check and the copy below.
            If bestaat > 0 Then
                Return New DocumentResultaat With {.Fout = $"Werkbon {nummer} bestaat al. Kies een ander nummer."}
            End If
        Else
            ' Nummering standaard laten wijzigen
            nummer = Await SqlWerkbonnen.NieuwNummerAsync(conn, tx)
        End If

        ' Nieuw id opgeven wegens UNIQUE op ander veld
        Dim identiteit% = Await VolgendeIdentiteitAsync(conn, tx, "workdoc", "TALTENIX.workdoc")

        ' Teksten kopiëren zodat de nieuwe werkbon eigen teksten heeft
        Dim kopieerTekst = Function(tekstId As Integer) KopieerTekstAsync(conn, tx, tekstId, gebruiker)

        ' AndAlso binds tighter than OrElse, so cloud is NaarCloudStandaard OR (not a follow-up
        ' AND the source was sent). For example, a follow-up of a sent order without
        ' NaarCloudStandaard gives False, while a plain copy of the same order gives True.
        Dim p = New DynamicParameters(New With {.werkbon = werkbon,
                                                .nummer = nummer,
                                                .identiteit = identiteit,
                                                .gebruiker = gebruiker,
                                                .vandaag = Date.Today,
                                                .resource = Afgekapt(GebruikerNaam, 25),
                                                .vervolg = kopie.AlsVervolgbon,
                                                .cloud = kopie.NaarCloudStandaard OrElse Not kopie.AlsVervolgbon AndAlso bestaande.Item6
                                                })
        ' The four texts are duplicated one after another on the same connection and transaction.
        ' Each returned id becomes the parameter for the new header, and a source id of 0 stays 0.
        p.Add("adres", Await kopieerTekst(bestaande.Item2))
        p.Add("werk", Await kopieerTekst(bestaande.Item3))
        p.Add("opmerking", Await kopieerTekst(bestaande.Item4))
        p.Add("intern", Await kopieerTekst(bestaande.Item5))

        ' Keys are column names of the copy and values are the SQL expressions or parameters used
        ' for them. The comparer makes column matching case-insensitive. The source row is picked
        ' by w.id = @werkbon.
        Await KopieerRijenAsync(conn, tx, "workdoc",
             New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
                 {"id", "@nummer"},
                 {"id_identity", "@identiteit"},
                 {"date", "@vandaag"},
                 {"date_end", "@vandaag"},
                 {"date_followup", "@vandaag"},
                 {"project_address", "@adres"},
                 {"workdescr", "@werk"},
                 {"remark", "@opmerking"},
                 {"internal_remark", "@intern"},
                 {"fl_demand", "0"},
                 {"fl_paid", "0"},
                 {"fl_prepaid", "0"},
                 {"fl_docin", "0"},
                 {"fl_inorder", "0"},
                 {"fl_finished", "0"},
                 {"fl_invoice", "0"},
                 {"fl_transfered", "0"},
                 {"fl_continuation", "@vervolg"},
                 {"fl_sent", "@cloud"},
                 {"fl_active", "1"},
                 {"fl_statistics", "1"},
                 {"fl_locked", "0"},
                 {"fl_stockbooked", "0"},
                 {"resource_1", "@resource"},
                 {"total_paid", "0"},
                 {"transfer_id", "N''"},
                 {"signature", "NULL"},
                 {"signature_name", "N''"},
                 {"scanned_workdoc_loc", "''"},
                 {"ts_sync", "NULL"},
                 {"ts_crea", "GETDATE()"},
                 {"user_crea", "@gebruiker"},
                 {"ts_modif", "GETDATE()"},
                 {"user_modif", "@gebruiker"},
                 {"ts_saved", "GETDATE()"}
             },
             "w.id = @werkbon",
             p)

        ' Velden in werkbonlijnen kopiëren
        Dim vast As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
            {"workdoc_id", "@nummer"},
            {"id_workdoc", "@identiteit"},
            {"id_identity", "@lijnId"},
            {"seq_nr", "@nieuw"},
            {"transfer_type", "0"},
            {"transfer_id", "N''"},
            {"ts_crea", "GETDATE()"},
            {"user_crea", "@gebruiker"},
            {"ts_modif", "GETDATE()"},
            {"user_modif", "@gebruiker"}
        }

        ' The material map starts as a copy of vast plus columns that reset stock, reservation and
        ' ordering, so vast itself stays unchanged for labour lines. A key already present in vast
        ' would make Add throw.
        If kopie.Materiaal Then
            ' Gegevens materiaal overnemen
            ' Identiteit opvragen
            Dim velden As New Dictionary(Of String, String)(vast, StringComparer.OrdinalIgnoreCase) From {
                {"stock", "0"},
                {"fl_reserved", "0"},
                {"quantity_to_reserve", "0"},
                {"quantity_picked", "0"},
                {"quantity_delivered", "0"},
                {"backorder", "0"},
                {"fl_loaded_for_use", "0"},
                {"fl_ordered", "0"},
                {"order_id", "N''"},
                {"order", "0"},
                {"quantity_to_order", "0"}
            }

            Await KopieerLijnenAsync(conn, tx, "workdoc_material", velden, werkbon, p)
        End If

        If kopie.Uren Then
            ' Uren overnemen
            ' Identiteit opvragen
            Await KopieerLijnenAsync(conn, tx, "workdoc_labor", vast, werkbon, p)
        End If

        ' Totalen herberekenen
        Await TotaalAsync(conn, tx, nummer)

        ' Totals were recalculated above for the new number, after its lines existed. The result
        ' carries only that number.
        Return New DocumentResultaat With {.Nummer = nummer}
    End Function

    Private Async Function KopieerLijnenAsync(conn As SqlConnection, tx As SqlTransaction, tabel$, vast As Dictionary(Of String, String), werkbon$, p As DynamicParameters) As Task
        ' Source sequence numbers are read in ascending order, so the copied lines keep their
        ' order.
        Dim oude = Await conn.QueryAsync(Of Integer)($"SELECT seq_nr FROM TALTENIX.{tabel} WHERE workdoc_id = @werkbon ORDER BY seq_nr", New With {.werkbon = werkbon}, tx)
        Dim teller As Integer = 0
        For Each oud In oude.ToList
            teller += 1
            ' A new parameter set per line, seeded from p, keeps the header parameters available.
            ' It also keeps oud, nieuw and lijnId from one line out of the next.
            Dim pd = New DynamicParameters(p)
            pd.Add($"oud", oud)
            pd.Add("nieuw", teller)
            ' Each copied line gets its own identity, requested inside the same transaction.
            pd.Add("lijnId", Await VolgendeIdentiteitAsync(conn, tx, tabel, "TALTENIX." & tabel))
            ' The filter on the source order and its sequence number picks the line or lines to
            ' clone for this iteration.
            Await KopieerRijenAsync(conn, tx, tabel, vast, "w.workdoc_id = @werkbon AND w.seq_nr = @oud", pd)
        Next
    End Function

    ' Een tekst dupliceren; geen tekst (0) geeft 0.
    Private Shared Async Function KopieerTekstAsync(conn As SqlConnection, tx As SqlTransaction, tekstId As Integer, gebruiker As String) As Task(Of Integer)
        ' The text read for tekstId is passed to BewaarAsync with id 0, and the id it returns is
        ' what the copy refers to.
        Return Await Teksten.BewaarAsync(conn, tx, 0, Await Teksten.LeesAsync(conn, tx, tekstId), gebruiker)
    End Function

End Class
End Namespace
