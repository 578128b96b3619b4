' Loads the invoice list view and changes invoices in the SQL database. The view query pairs each
' invoice with its status code text and passes paging and column selection to
' SqlWeergave.LaadAsync. The VAT change runs in one transaction: it locks the invoice header,
' refuses booked or Peppol-sent invoices, updates only lines that still hold the expected old
' rate, then recomputes the header totals. Posting work orders to an existing invoice first checks
' that invoice against the first work order's customer and project, then hands off to
' DoorboekenNaarAsync.
Imports PrivoNix.Documenten
Imports PrivoNix.Lijsten
Imports Dapper
Imports Microsoft.Data.SqlClient

Namespace Documenten

    Partial Public Class SqlFacturen
        Implements IFacturen, IWeergavebron

        Public Async Function WeergaveAsync(kolommen As IList(Of String), vanaf As Date?, maximum%, Optional annuleer As Threading.CancellationToken = Nothing) As Task(Of WeergaveData) Implements IWeergavebron.WeergaveAsync

            Using verb As SqlConnection = Await _db.OpenAsync(annuleer)

                ' The row key joins id and type with a bar, with a null type counted as 1, so
                ' invoice F100 of type 2 gives "F100|2". Rows sort newest date first, and id
                ' descending breaks ties between invoices on the same date.
                Return Await Lijsten.SqlWeergave.LaadAsync(verb, WeergaveCatalogus, kolommen,
                                                           "f.id + N'|' + CAST(ISNULL(f.type, 1) AS nvarchar(5))",
                                                           $"FROM TALTENIX.invoice AS f " &
                                                               "LEFT JOIN " & _db.Sys & "code AS st ON st.code = 54 AND st.value = f.status",
                                                           "",
                                                           "f.[date]", "f.[date] DESC, f.id DESC",
                                                           vanaf, maximum, annuleer)

            End Using

        End Function

        ''' <summary>Wijzigt de BTW-tarieven van de lijnen van een factuur en herberekent de totaalbedragen op de factuurkop.</summary>
        Public Async Function BtwOvernemenAsync(nummer$, soort As FactuurSoort, lijnen As IEnumerable(Of BtwAfwijking)) As Task(Of String) Implements IFacturen.BtwOvernemenAsync

            Dim soortNr% = CInt(soort)
            Dim gewijzigd = lijnen.ToList()
            ' An empty change list returns success without opening a connection. An empty string
            ' always means success, and any other text is a message for the user.
            If gewijzigd.Count = 0 Then Return ""

            Using verb As SqlConnection = Await _db.OpenAsync()
                ' The early returns below leave this Using without Commit, so the transaction is
                ' rolled back and the UPDLOCK on the header is released.
                Using trx As SqlTransaction = verb.BeginTransaction()

                    ' Controleer de factuurstatus en de Peppol-verzendstatus, zodat we een verboden wijziging kunnen weigeren.
                    Dim status = Await verb.QuerySingleOrDefaultAsync(Of (Doorgeboekt As Boolean, PeppolVerzonden As Boolean, TsCrea As Date?)) _
                        ($"
SELECT CAST(ISNULL(fl_booked_in_cubic, 0) AS bit), CAST(CASE WHEN ISNULL(fl_sent_to_peppol, 0) <> 0 OR ISNULL(peppol_status, N'') <> N'' THEN 1 ELSE 0 END AS bit), ts_crea
FROM TALTENIX.invoice WITH (UPDLOCK) WHERE id = @nummer AND type = @s", New With {nummer, .s = soortNr}, trx)
                    ' If no invoice matches, the default tuple is all False and Nothing, so both
                    ' checks pass. The updates then touch zero rows, and rounding stays off
                    ' because there is no creation date.
                    If status.Doorgeboekt Then Return "Deze factuur is al doorgeboekt naar de boekhouding."
                    If status.PeppolVerzonden Then Return "Deze factuur is al via Peppol verstuurd."

                    ' Update de BTW-tarieven van de factuurlijnen
                    For Each wijziging In gewijzigd
                        ' The old type and code in the WHERE clause make this a guarded update. A
                        ' line whose rate has changed since the proposal is left untouched without
                        ' error. ISNULL lets an old value of 0 match a null column.
                        Await verb.ExecuteAsync("
UPDATE TALTENIX.invoice_line SET vat_type = @t, vat_code = @c, ts_modif = GETDATE(), user_modif = @gebruiker
WHERE invoice_id = @nummer AND type = @s AND seq_nr = @seq AND ISNULL(vat_type, 0) = @oudT AND ISNULL(vat_code, 0) = @oudC",
                            New With {.t = wijziging.VoorstelType, .c = wijziging.VoorstelCode,
                                      .gebruiker = _db.Gebruiker, nummer, .s = soortNr, .seq = wijziging.Volgnr, .oudT = wijziging.HuidigType, .oudC = wijziging.HuidigCode}, trx)
                    Next

                    ' Haal de instellingen op voor het afronden van BTW-bedragen op de factuurkoppen
                    Dim afronding = Await verb.QuerySingleOrDefaultAsync(Of (AfrondenActief As Boolean?, VanafDatum As Date?)) _
                        ("SELECT TOP (1) CAST(fl_invoice_roundTo2Decimals AS bit), dt_invoice_roundTo2Decimals FROM TALTENIX.[system]",
                        Nothing, trx)

                    ' Gebruik afgeronde BTW-bedragen voor nieuwere facturen, en onafgeronde BTW-bedragen voor oudere facturen
                    Dim gebruikAfgerond = afronding.AfrondenActief.GetValueOrDefault() AndAlso status.TsCrea.HasValue AndAlso
                                          (Not afronding.VanafDatum.HasValue OrElse status.TsCrea.Value.Date >= afronding.VanafDatum.Value.Date)

                    ' Haal het totaalbedrag op en schrijf dit naar de factuurkop
                    Dim totalen = Await TotalenAsync(verb, trx, nummer, soortNr, gebruikAfgerond)
                    ' Rounding applies only when the system flag is set and the invoice has a
                    ' creation date on or after the start date, or when no start date is set.
                    ' Item1 holds the amount excluding VAT and Item2 the amount including VAT.
                    Await verb.ExecuteAsync("UPDATE TALTENIX.invoice SET total_price_vat_excl = @Excl, total_price = @Incl, ts_modif = GETDATE(), user_modif = @gebruiker WHERE id = @nummer AND type = @s",
                        New With {.Excl = totalen.Item1, .Incl = totalen.Item2, .gebruiker = _db.Gebruiker, nummer, .s = soortNr}, trx)

                    ' Committing only after the header update keeps the line rates and header
                    ' totals in step, because an exception before this point discards both.
                    trx.Commit()

                End Using
            End Using
            Return ""

        End Function

        ''' <summary>
        ''' Boekt werkbonnen door naar een factuur, desgewenst naar een bestaande factuur.
        ''' </summary>
        Public Async Function WerkbonnenDoorboekenAsync(werkbonnen As IEnumerable(Of String), facturatiebedrijf%, Optional opties As WerkbonFactuurOpties = Nothing,
                                                        Optional bestaandeFactuur As String = "") _
            As Task(Of DoorboekResultaat) _
            Implements IFacturen.WerkbonnenDoorboekenAsync

            ' Bevraag eerst de nodige informatie voor het doorboeken via SQL
            Dim doelen As New Dictionary(Of (Integer, Integer), String)
            Dim bestaand$ = bestaandeFactuur
            If bestaand Is Nothing Then bestaand = ""
            ' A null or whitespace-only value means no existing target invoice.
            bestaand = bestaand.Trim()

            If bestaand <> "" Then
                ' Customer and project come from the first work order only. With no work orders
                ' this value is Nothing.
                Dim eersteBon$ = werkbonnen.FirstOrDefault()
                Using verb As SqlConnection = Await _db.OpenAsync()
                    Dim klantEnProject = Await KlantEnProjectAsync(verb, Nothing, "workdoc", eersteBon)
                    Dim doelFout = Await OpenDoelFoutAsync(verb, Nothing, OpFactuur, bestaand, klantEnProject.Item1, klantEnProject.Item2)
                    ' When the target is invalid, nothing is posted and only the first work order
                    ' is reported as skipped, with the reason.
                    If doelFout <> "" Then
                        Dim resultaat As New DoorboekResultaat()
                        resultaat.Overgeslagen.Add((eersteBon, doelFout))
                        Return resultaat
                    End If
                    ' The existing invoice is registered under the customer from Item1 and the
                    ' constant 1.
                    doelen((klantEnProject.Item1, 1)) = bestaand
                End Using
            End If

            ' When no existing invoice was given, the targets dictionary is empty. Null options
            ' are replaced by defaults.
            Return Await DoorboekenNaarAsync(werkbonnen, facturatiebedrijf, If(opties, New WerkbonFactuurOpties()), NaarFactuur, doelen)

        End Function

    End Class

End Namespace
