' Posts one workdoc row into an invoice or a delivery note, inside a connection and transaction
' the caller already holds. WerkbonDoorboekenAsync first locks and checks the workdoc row, then
' counts its material and labor lines that have not been posted yet. It either reuses a target
' header already listed in the doelen dictionary for the same customer or creates a new one. It
' then writes those lines as totals or as detail lines, as the options choose, and marks the
' source lines as transferred so later runs skip them. Last it resets the workdoc's status flags,
' rounds and totals the target, and can append the work description to the target's memo.
Imports PrivoNix.Contract.Adressen
Imports PrivoNix.Contract.Documenten
Imports PrivoNix.Contract.Producten
Imports PrivoNix.Contract.Relaties
Imports PrivoNix.Contract.Voorraad
Imports PrivoNix.Data.Adressen
Imports PrivoNix.Data.Documenten
Imports PrivoNix.Data.Producten
Imports PrivoNix.Data.Relaties
Imports PrivoNix.Data.Voorraad
Imports PrivoNix.Documenten
Imports PrivoNix.Documenten.Facturatie
Imports PrivoNix.Export
Imports PrivoNix.Lijsten
Imports PrivoNix.Producten
Imports PrivoNix.Relaties
Imports PrivoNix.Voorraad
Imports Dapper
Imports Microsoft.Data.SqlClient
Imports UglyToad.PdfPig
Imports UglyToad.PdfPig.Content

Namespace Documenten
Partial Class SqlFacturen
    Implements IFacturen, IWeergavebron

    ''' <summary>
    ''' Returns (header number, target key, reason). The reason is empty on success; on any refusal
    ''' the number is "" and the key is (0, 0), and nothing has been written yet. The key is the
    ''' same (customer, soort) pair used to look up doelen, so the pair returned can be used to find
    ''' this header again for a later workdoc of the same customer. d supplies the table names,
    ''' filters and transfer type for the target kind.
    ''' </summary>
    Private Async Function WerkbonDoorboekenAsync(conn As SqlConnection, tx As SqlTransaction, wb As String, bedrijfGekozen As Integer, meerdere As Boolean, doelen As Dictionary(Of (Integer, Integer), String), opties As WerkbonFactuurOpties, d As WerkbonDoel) As Task(Of (String, (Integer, Integer), String))
        ' UPDLOCK keeps an update lock on the workdoc row until the transaction ends, so two
        ' postings of the same row are serialized. The LEFT JOIN gives blocked = false when there
        ' is no relation. A language of 0 or NULL counts as 1.
        Dim bon = Await conn.QuerySingleOrDefaultAsync(Of (Integer, Boolean, Boolean, Date, Integer, Integer, Boolean))("SELECT ISNULL(w.relation_id, 0), CAST(ISNULL(w.fl_canceled, 0) AS bit), CAST(ISNULL(w.fl_locked, 0) AS bit), CAST(w.[date] AS date),
                        ISNULL(w.id_identity, 0), ISNULL(NULLIF(w.language, 0), 1), CAST(ISNULL(r.fl_blocked, 0) AS bit)
                 FROM TALTENIX.workdoc AS w WITH (UPDLOCK) LEFT JOIN TALTENIX.relation AS r ON r.id = w.relation_id WHERE w.id = @wb",
                New With {
                    .wb = wb
                },
                tx
            )

            ' When no row matches, QuerySingleOrDefault returns the default tuple, whose date is
            ' Nothing; that is how a missing id is detected. The checks run in this order, so only
            ' the first failing reason is reported.
            If bon.Item4 = Nothing Then Return ("", (0, 0), "bestaat niet")
            If bon.Item2 Then Return ("", (0, 0), "geannuleerd")
            If bon.Item3 Then Return ("", (0, 0), "geblokkeerd in TALTENIX")
            If bon.Item1 = 0 Then Return ("", (0, 0), "geen klant")
            If bon.Item7 Then Return ("", (0, 0), "de klant is geblokkeerd")

            ' d.NogNiet completes the comparison on ISNULL(transfer_type, 0) and keeps lines not
            ' yet posted to this kind of target. d.MateriaalExtra adds further material
            ' conditions. Lines with quantity 0 are never posted.
            Dim materiaalFilter As String = $"workdoc_id = @wb AND ISNULL(transfer_type, 0) {d.NogNiet}{d.MateriaalExtra} AND ISNULL(quantity, 0) <> 0"
            ' A labor line qualifies when it has billable hours, or billable kilometres with a
            ' distance or a fixed transport amount.
            Dim urenFilter As String = $"workdoc_id = @wb AND ISNULL(transfer_type, 0) {d.NogNiet} AND ((ISNULL(fl_invoice, 0) <> 0 AND ISNULL(hours, 0) <> 0)
                               OR (ISNULL(fl_kminvoice, 0) <> 0 AND (ISNULL(distance, 0) <> 0 OR ISNULL(fixtransport, 0) <> 0)))"

            ' Nothing means every qualifying line. An empty list adds "1 = 0", so no lines match.
            ' Otherwise the values are joined into the SQL text, e.g. {3, 5} gives " AND seq_nr IN
            ' (3,5)".
            If opties.Materiaallijnen IsNot Nothing Then materiaalFilter &= If(
                opties.Materiaallijnen.Count = 0,
                " AND 1 = 0",
                $" AND seq_nr IN ({String.Join(",", opties.Materiaallijnen)})"
            )
            If opties.Urenlijnen IsNot Nothing Then urenFilter &= If(
                opties.Urenlijnen.Count = 0,
                " AND 1 = 0",
                $" AND seq_nr IN ({String.Join(",", opties.Urenlijnen)})"
            )
            ' Same selection with the l. prefix, for the queries below that alias the line table
            ' as l. It is empty when the list is Nothing.
            Dim materiaalKeuze As String = If(opties.Materiaallijnen Is Nothing, "", If(
                opties.Materiaallijnen.Count = 0,
                " AND 1 = 0",
                $" AND l.seq_nr IN ({String.Join(",", opties.Materiaallijnen)})"
            ))
            Dim urenKeuze As String = If(opties.Urenlijnen Is Nothing, "", If(
                opties.Urenlijnen.Count = 0,
                " AND 1 = 0",
                $" AND l.seq_nr IN ({String.Join(",", opties.Urenlijnen)})"
            ))

            ' These counts decide which sections are produced. They use the same filter strings
            ' that later drive the sums and the transfer marking, so all three see the same set of
            ' lines.
            Dim aantalMateriaal As Integer = Await conn.ExecuteScalarAsync(Of Integer)($"SELECT COUNT(*) FROM TALTENIX.workdoc_material WHERE {materiaalFilter}",
                New With {
                    .wb = wb
                },
                tx
            )
            Dim aantalUren As Integer = Await conn.ExecuteScalarAsync(Of Integer)($"SELECT COUNT(*) FROM TALTENIX.workdoc_labor WHERE {urenFilter}",
                New With {
                    .wb = wb
                },
                tx
            )

            ' Returns before any header is created, with the message depending on whether the
            ' target is an invoice.
            If aantalMateriaal + aantalUren = 0 Then Return ("", (0, 0), If(d.IsFactuur, "niets meer te factureren", "niets meer door te boeken"))

            ' The document type is fixed at 1, so the target key is (customer, 1); customer 120
            ' gives (120, 1).
            Dim soort As Integer = 1
            Dim doel As (Integer, Integer) = (bon.Item1, soort)
            Dim gebruiker As String = _db.Gebruiker
            ' System settings: Item1 is passed to MaakKopAsync. Item2 allows long descriptions on
            ' invoices. Item3/Item4 and Item5/Item6 are the rounding flag and start date for
            ' invoices and for delivery notes.
            Dim instellingen = Await conn.QuerySingleAsync(Of (Boolean, Boolean, Boolean, Date?, Boolean, Date?))("SELECT TOP (1) CAST(ISNULL(fl_invoice_customerrefrequired, 0) AS bit), CAST(ISNULL(fl_invoice_descrmax, 0) AS bit),
                        CAST(ISNULL(fl_invoice_roundTo2Decimals, 0) AS bit), dt_invoice_roundTo2Decimals,
                        CAST(ISNULL(fl_delivery_roundTo2Decimals, 0) AS bit), dt_delivery_roundTo2Decimals
                 FROM TALTENIX.[system]", Nothing, tx)
            Dim frans As Boolean = (bon.Item6 = Documenttaal.Frans)
            Dim bestaandNummer As String = Nothing
            ' When this customer already has a header from an earlier call, its lines are appended
            ' there and no new header is made.
            Dim bestaandeKop As Boolean = doelen.TryGetValue(doel, bestaandNummer)
            ' Source text passed when the header is created, e.g. "Werkbon" followed by the id and
            ' the date as day, two-digit month and four-digit year.
            Dim memoBron As String = $"{If(frans, "Bon de travail", "Werkbon")} {wb} ({bon.Item4:d/MM/yyyy})"
            Dim kop As String
            Dim seq As Integer
            Dim volgnr As Integer
            Dim kopTekst As String

            If bestaandeKop Then
                kop = bestaandNummer

            Else
                If d.IsFactuur Then
                    ' The number of rows with code 61 decides whether a company must be chosen.
                    ' With one or none the company is 0. With several it is the chosen company, or
                    ' 1 when none was chosen; three rows and bedrijfGekozen 0 give company 1.
                    Dim aantalBedrijven As Integer = Await conn.ExecuteScalarAsync(Of Integer)($"SELECT COUNT(*) FROM {_db.Sys}code WHERE code = 61",
                        Nothing,
                        tx
                    )
                    Dim bedrijf = If(aantalBedrijven <= 1, 0, If(bedrijfGekozen = 0, 1, bedrijfGekozen))

                    ' The number must exist before MaakKopAsync, which writes the header under it.
                    kop = Await VolgendNummerAsync(conn, tx, soort, bedrijf)
                    Await MaakKopAsync(conn, tx, "workdoc", wb, kop, soort, bedrijf, bon.Item1, memoBron, instellingen.Item1, False, meerdere, gebruiker)

                Else
                    ' Delivery notes take their number from MaakLeveringsbonKopAsync itself.
                    kop = Await MaakLeveringsbonKopAsync(conn, tx, wb, bon.Item1, memoBron, gebruiker, "workdoc")
                End If
            End If

            ' Reused by the memo queries below; d.KopWaar refers to @nummer and @soort.
            Dim kopParams As New DynamicParameters(New With {
                .nummer = kop,
                .soort = soort,
                .wb = wb,
                .gebruiker = gebruiker
            })

            Dim kopBtw As (Integer, Integer) = Await conn.QuerySingleAsync(Of (Integer, Integer))($"SELECT ISNULL(vat_type, 0), ISNULL(vat_code, 0) FROM TALTENIX.{d.Tabel} WHERE {d.KopWaar}",
                kopParams,
                tx
            )
            ' Base text for every section and total line written below.
            kopTekst = Await KopTekstAsync(conn, tx, wb, bon.Item4, frans, opties)
            ' Highest seq_nr already on the target: 0 for a new header, higher for a reused one.
            ' New lines go after it.
            seq = Await conn.ExecuteScalarAsync(Of Integer)($"SELECT ISNULL(MAX(seq_nr), 0) FROM TALTENIX.{d.LijnTabel} WHERE {d.LijnWaar}",
                New With {.nummer = kop, .soort = soort},
                tx
            )

            ' Writes a description-only line at MAX + 1 and reads the maximum again on every call,
            ' so it follows whatever this run inserted before. Delivery-note text is cut to 255
            ' characters. It returns the seq_nr it used.
            Dim voegKopLijnToe = Async Function(omschr As String) As Task(Of Integer)
                                     Dim nr As Integer = Await conn.ExecuteScalarAsync(Of Integer)($"SELECT ISNULL(MAX(seq_nr), 0) + 1 FROM TALTENIX.{d.LijnTabel} WHERE {d.LijnWaar}",
                                         New With {.nummer = kop, .soort = soort},
                                         tx
                                     )
                                     Await conn.ExecuteAsync($"INSERT INTO TALTENIX.{d.LijnTabel} ({d.LijnSleutel}, seq_nr, descr, ts_crea, user_crea, ts_modif, user_modif) SELECT {d.LijnWaarden}, @nr, @omschr, GETDATE(), @gebruiker, GETDATE(), @gebruiker",
                                         New With {.nummer = kop, .soort = soort, .nr = nr, .omschr = If(d.IsFactuur, omschr, Left(omschr, 255)), .gebruiker = gebruiker},
                                         tx
                                     )
                                     Return nr
                                 End Function

            ' Item3 is the customer discount in percent, applied to material only and only when
            ' meerdere is set.
            Dim werkbonKop As (Integer, Integer, Double) = Await conn.QuerySingleAsync(Of (Integer, Integer, Double))("SELECT ISNULL(vat_type, 0), ISNULL(vat_code, 0), ISNULL(customer_discount, 0) FROM TALTENIX.workdoc WHERE id = @wb",
                New With {
                    .wb = wb
                },
                tx
            )

            ' Unit for the lump-sum lines written below.
            Dim eenheidTotaal As String = If(frans, "FF", "sog")

            ' Writes one total line after seq, with article id 0 and the lump-sum unit.
            Dim voegTotaalToe = Async Function(omschr As String, lijn1 As Double, lijn2 As Double, lijn3 As Double, lijn4 As Double) As Task
                                    Await VoegTotaalLijnToe(conn, tx, "workdoc", "", soort, kop, omschr,
                                                d.IsFactuur, d.LijnWaarden, seq, lijn1, lijn2, lijn3, lijn4, 0I, eenheidTotaal, gebruiker)
                                End Function
            ' Marks the source lines of tabel that match waar as posted to kop. It must run after
            ' those lines were summed or copied: the filters only select unposted lines, so
            ' marking first would leave nothing to copy.
            Dim voegKopTotaalToe = Async Function(tabel As String, waar As String) As Task
                                       Await VoegKopTotaalLijnToe(conn, tx, tabel, wb, soort, kop, kopTekst,
                                                   waar,
                                                       d.IsFactuur, d.LijnWaarden, seq, eenheidTotaal, gebruiker)
                                   End Function

            ' Keeps the starting position, so the revenue-account update further down only touches
            ' lines added by this run.
            volgnr = seq

            ' One line for the whole workdoc. Material counts quantity minus backorder; labor adds
            ' billable work and the kilometre cost plus the fixed transport amount.
            If opties.AlgemeenTotaal Then
                Dim materiaalSom As (Double, Double, Double, Double) = Await conn.QuerySingleAsync(Of (Double, Double, Double, Double))($"
SELECT ISNULL(SUM(ISNULL(unit_price, 0) * (ISNULL(quantity, 0) - ISNULL(backorder, 0))), 0),
       ISNULL(SUM(ISNULL(auvibel, 0) * (ISNULL(quantity, 0) - ISNULL(backorder, 0))), 0),
       ISNULL(SUM(ISNULL(bebat, 0) * (ISNULL(quantity, 0) - ISNULL(backorder, 0))), 0),
       ISNULL(SUM(ISNULL(recupel_excl, 0) * (ISNULL(quantity, 0) - ISNULL(backorder, 0))), 0)
FROM TALTENIX.workdoc_material WHERE {materiaalFilter}",
                        New With {.wb = wb},
                        tx
                    )
                Dim uren As (Double, Double) = Await conn.QuerySingleAsync(Of (Double, Double))($"
SELECT ISNULL(SUM(CASE WHEN ISNULL(fl_invoice, 0) <> 0 AND ISNULL(hours, 0) <> 0 THEN ISNULL(totalsalesprice, 0) ELSE 0 END), 0),
       ISNULL(SUM(CASE WHEN ISNULL(fl_kminvoice, 0) <> 0 THEN ISNULL(km_totalsalesprice, 0) + ISNULL(fixtransport, 0) ELSE 0 END), 0)
FROM TALTENIX.workdoc_labor WHERE {urenFilter}",
                    New With {.wb = wb},
                    tx
                )

                ' Example: a material total of 200 with a 10 % discount gives 200 × 0.9 = 180. The
                ' discount is not applied to labor.
                Dim mat As Double = If(meerdere AndAlso werkbonKop.Item3 <> 0,
                    materiaalSom.Item1 * (1 - werkbonKop.Item3 / 100),
                    materiaalSom.Item1
                )

                ' The price holds everything; auvibel, bebat and recupel are carried as separate
                ' per-unit amounts on a quantity of 1.
                Await voegTotaalToe(
                    kopTekst, mat + uren.Item1 + uren.Item2, materiaalSom.Item2, materiaalSom.Item3, materiaalSom.Item4
                )

                ' Only sections that had lines are marked.
                If aantalMateriaal > 0 Then Await voegKopTotaalToe(
                    "workdoc_material", materiaalFilter
                )
                If aantalUren > 0 Then Await voegKopTotaalToe(
                    "workdoc_labor", urenFilter
                )

            End If

            ' andere lijnen in de factuur
            If Not opties.AlgemeenTotaal AndAlso aantalMateriaal > 0 AndAlso opties.MateriaalAlsTotaal Then
                ' Material as one total line while labor is handled separately; same sum and
                ' discount as the overall total.
                Dim materiaalSom As (Double, Double, Double, Double) = Await conn.QuerySingleAsync(Of (Double, Double, Double, Double))($"
SELECT ISNULL(SUM(ISNULL(unit_price, 0) * (ISNULL(quantity, 0) - ISNULL(backorder, 0))), 0),
       ISNULL(SUM(ISNULL(auvibel, 0) * (ISNULL(quantity, 0) - ISNULL(backorder, 0))), 0),
       ISNULL(SUM(ISNULL(bebat, 0) * (ISNULL(quantity, 0) - ISNULL(backorder, 0))), 0),
       ISNULL(SUM(ISNULL(recupel_excl, 0) * (ISNULL(quantity, 0) - ISNULL(backorder, 0))), 0)
FROM TALTENIX.workdoc_material WHERE {materiaalFilter}",
                    New With {.wb = wb},
                    tx
                )

                Dim mat As Double = If(meerdere AndAlso werkbonKop.Item3 <> 0,
                    materiaalSom.Item1 * (1 - werkbonKop.Item3 / 100),
                    materiaalSom.Item1
                )

                ' Adds the language-dependent suffix so the line reads as the material part of
                ' this workdoc.
                Await voegTotaalToe(
                    kopTekst & If(frans, " : matériaux", " : materialen"), mat, materiaalSom.Item2, materiaalSom.Item3, materiaalSom.Item4
                )
                Await voegKopTotaalToe(
                    "workdoc_material", materiaalFilter
                )
            End If
            ' Labor as totals: work and transport each get their own line.
            If Not opties.AlgemeenTotaal AndAlso aantalUren > 0 AndAlso opties.UrenAlsTotaal Then

                Dim uren As (Double, Double) = Await conn.QuerySingleAsync(Of (Double, Double))($"
SELECT ISNULL(SUM(CASE WHEN ISNULL(fl_invoice, 0) <> 0 AND ISNULL(hours, 0) <> 0 THEN ISNULL(totalsalesprice, 0) ELSE 0 END), 0),
       ISNULL(SUM(CASE WHEN ISNULL(fl_kminvoice, 0) <> 0 THEN ISNULL(km_totalsalesprice, 0) + ISNULL(fixtransport, 0) ELSE 0 END), 0)
FROM TALTENIX.workdoc_labor WHERE {urenFilter}",
                    New With {.wb = wb},
                    tx
                )

                ' Work is written whenever it is non-zero, while transport below only when
                ' positive. The labor lines are marked as posted even if neither line is written.
                If uren.Item1 <> 0 Then
                    Await voegTotaalToe(
                         kopTekst & If(frans, " : travail", " : werk"), uren.Item1, 0, 0, 0
                     )
                End If
                If uren.Item2 > 0 Then
                    Await voegTotaalToe(
                        kopTekst & If(frans, " : Frais de transport", " : vervoerskosten"), uren.Item2, 0, 0, 0
                    )
                End If
                Await voegKopTotaalToe(
                    "workdoc_labor", urenFilter
                )
            End If

            ' Material copied line by line under a section line.
            If Not opties.AlgemeenTotaal AndAlso aantalMateriaal > 0 AndAlso Not opties.MateriaalAlsTotaal Then
                Dim rubriekNummer As Integer = Await voegKopLijnToe(kopTekst & If(frans, " : matériaux", " : materialen"))
                ' The listed names are the columns the INSERT sets itself. They are passed to
                ' GedeeldeKolommenAsync, and the names it returns are copied column for column as
                ' l.[name].
                Dim velden As List(Of String) = Await GedeeldeKolommenAsync(conn, tx, d.LijnTabel, "workdoc_material",
                    New String() {"invoice_id", "type", "seq_nr", "quantity", "descr", "unit_price", "account", "transfer_type", "transfer_id", "stock", "quantity_delivered", "ts_crea", "user_crea", "ts_modif", "user_modif"}
                )

                Dim kolommen As String = String.Join(", ", velden.Select(Function(k) $"[{k}]"))
                Dim waarden As String = String.Join(", ", velden.Select(Function(k) $"l.[{k}]"))
                ' Only delivery notes get the stock columns: stock is kept when it is 1 or 2,
                ' otherwise 0, and quantity_delivered starts at 0.
                Dim voorraadKolommen As String = If(d.IsFactuur, "", ", stock, quantity_delivered")
                Dim voorraadWaarden As String = If(d.IsFactuur, "", ", CASE WHEN ISNULL(l.stock, 0) IN (1, 2) THEN l.stock ELSE 0 END, 0")
                ' The description stays full length only for invoices with long descriptions
                ' enabled. The price gets the workdoc discount when meerdere is set. An empty or
                ' "0" account falls back to the material's sales account when an article of type 1
                ' is linked. The Replace adds the l. prefix to every "invoice" in
                ' d.MateriaalExtra.
                Dim invoegSql As String = $"
INSERT INTO TALTENIX.{d.LijnTabel} ({d.LijnSleutel}, seq_nr, quantity, descr, unit_price, account, transfer_type, transfer_id, ts_crea, user_crea, ts_modif, user_modif{voorraadKolommen}, {kolommen})
SELECT {d.LijnWaarden}, @start + ROW_NUMBER() OVER (ORDER BY l.seq_nr), l.quantity,
       CASE WHEN @langeOmschr = 1 THEN l.descr ELSE LEFT(l.descr, 255) END,
       CASE WHEN @meerdere = 1 AND ISNULL(w.customer_discount, 0) <> 0 THEN l.unit_price * (1 - w.customer_discount / 100) ELSE l.unit_price END,
       CASE WHEN ISNULL(l.account, N'') IN (N'', N'0') AND ISNULL(l.art_id, 0) <> 0 THEN ISNULL(m.account_sales, l.account) ELSE l.account END,
       0, N'', GETDATE(), @gebruiker, GETDATE(), @gebruiker{voorraadWaarden}, {waarden}
FROM TALTENIX.workdoc_material AS l
INNER JOIN TALTENIX.workdoc AS w ON w.id = l.workdoc_id
LEFT JOIN TALTENIX.material AS m ON m.id = l.art_id AND ISNULL(l.art_type, 1) = 1
WHERE l.workdoc_id = @wb AND ISNULL(l.transfer_type, 0) {d.NogNiet}{d.MateriaalExtra.Replace("invoice", "l.invoice")} AND ISNULL(l.quantity, 0) <> 0{materiaalKeuze}"
                Await conn.ExecuteAsync(
                    invoegSql,
                    New With {.nummer = kop, .soort = soort, .start = rubriekNummer, .wb = wb, .langeOmschr = (instellingen.Item2 AndAlso d.IsFactuur), .meerdere = meerdere, .gebruiker = gebruiker},
                    tx
                )
                Await voegKopTotaalToe(
                    "workdoc_material", materiaalFilter
                )
                ' Records history for the material copied into kop, passing the section line's
                ' number.
                Await GeschiedenisAsync(conn, tx, VanWerkbonMateriaal, wb, bon.Item5, d.TransferType, kop, rubriekNummer)
            End If
            If Not opties.AlgemeenTotaal AndAlso aantalUren > 0 AndAlso Not opties.UrenAlsTotaal Then
                ' The section line's number is not needed here, because each labor line is
                ' appended at the current maximum.
                Await voegKopLijnToe(kopTekst & If(frans, " : travail", " : werk"))

                ' Only Dutch gets "Uur"; every other language gets "Heure".
                Dim eenheidUren As String = If(bon.Item6 = Documenttaal.Nederlands, "Uur", "Heure")

                ' Same selection as urenFilter with the l. prefix, ordered by seq_nr so the target
                ' follows the source order. The description falls back to the labor record's
                ' descr_l1.
                Dim urenlijnen As List(Of UrenLijn) = Enumerable.ToList(Await conn.QueryAsync(Of UrenLijn)($"
SELECT l.seq_nr AS Volgnr, CAST(l.[date] AS date) AS Datum, ISNULL(l.hours, 0) AS Uren, ISNULL(l.salesprice, 0) AS Prijs,
       CAST(ISNULL(l.fl_invoice, 0) AS bit) AS TeFactureren, CAST(ISNULL(l.fl_kminvoice, 0) AS bit) AS KmFactureren,
       ISNULL(l.distance, 0) AS Km, ISNULL(l.km_salesprice, 0) AS KmPrijs, ISNULL(l.fixtransport, 0) AS Forfait,
       l.h_from_1 AS Van1, l.h_to_1 AS Tot1, l.h_from_2 AS Van2, l.h_to_2 AS Tot2,
       COALESCE(NULLIF(l.labor_descr, N''), a.descr_l1, N'') AS Omschrijving,
       CASE WHEN ISNULL(l.fl_printlonglabordescr, 0) <> 0 THEN ISNULL(l.labor_descr_long, N'') ELSE N'' END AS Lang,
       ISNULL(l.vattype, 0) AS VatType, ISNULL(l.vatcode, 0) AS VatCode, ISNULL(l.validation_type, 0) AS Validatie,
       CASE WHEN ISNULL(l.account, N'') IN (N'', N'0') THEN ISNULL(a.account_sales, N'') ELSE l.account END AS Rekening,
       LTRIM(RTRIM(ISNULL(e.name, N''))) AS Medewerker
FROM TALTENIX.workdoc_labor AS l LEFT JOIN TALTENIX.labor AS a ON a.id = l.labor_id LEFT JOIN TALTENIX.employee AS e ON e.id = l.employee_id
WHERE l.workdoc_id = @wb AND ISNULL(l.transfer_type, 0) {d.NogNiet} AND ((ISNULL(l.fl_invoice, 0) <> 0 AND ISNULL(l.hours, 0) <> 0)
      OR (ISNULL(l.fl_kminvoice, 0) <> 0 AND (ISNULL(l.distance, 0) <> 0 OR ISNULL(l.fixtransport, 0) <> 0))){urenKeuze}
ORDER BY l.seq_nr",
    New With {.wb = wb},
    tx
))

                ' Three texts: Dutch, French, and English for any other language.
                Dim omschrVerplaatsing As String = If(bon.Item6 = Documenttaal.Nederlands, "Vervoerskosten", If(frans, "Frais de Déplacement", "Transport Cost"))
                Dim verplaatsingTotaal As Double = 0
                Dim verplaatsingLijn As UrenLijn = Nothing

                ' One source line can produce a work line, a transport line, both, or (when
                ' transport is gathered) a share of a single transport total.
                For Each l In urenlijnen

                    If l.TeFactureren AndAlso l.Uren <> 0 Then
                        Dim arbeidsomschrijving As String = If(opties.ArbeidsomschrijvingPerLijn, l.Omschrijving, "")
                        Dim lang As String = If(opties.ArbeidsomschrijvingPerLijn, l.Lang, "")
                        ' Built from: an optional employee prefix, the date, the first time range,
                        ' and a second range after three spaces. The labor description goes on a
                        ' new line only when a first range precedes it, then the long text on its
                        ' own line. Descriptions appear only when the per-line option is on.
                        Dim volledigeOmschrijving As String =
                            If(opties.MedewerkerPerLijn AndAlso l.Medewerker <> "", l.Medewerker & " - ", "") &
                            $"{l.Datum:d/MM/yyyy} - " &
                            Uren(l.Van1, l.Tot1) &
                            If(Uren(l.Van2, l.Tot2) <> "", $"   {Uren(l.Van2, l.Tot2)}", "") &
                            If(arbeidsomschrijving <> "", If(Uren(l.Van1, l.Tot1) <> "", vbCrLf, "") & arbeidsomschrijving, "") &
                            If(lang <> "", vbCrLf & lang, "")

                        ' Delivery notes cut the description to 255 characters; invoices keep it
                        ' whole.
                        If Not d.IsFactuur Then volledigeOmschrijving = Left(volledigeOmschrijving, 255)
                        Await UrenLijnAsync(conn, tx, d, kop, soort, volledigeOmschrijving, l.Uren, eenheidUren, l.Prijs, l, gebruiker)
                    End If

                    ' Skips transport for lines without billable kilometres, or with neither
                    ' distance nor fixed amount.
                    If Not (l.KmFactureren AndAlso (l.Km <> 0 OrElse l.Forfait <> 0)) Then Continue For

                    ' Gathers transport into one amount, e.g. 40 km at 0.5 plus 10 fixed adds 30.
                    ' The last such line supplies the VAT and account data for the total line.
                    If opties.VerplaatsingAlsTotaal Then
                        verplaatsingTotaal += l.KmPrijs * l.Km + l.Forfait
                        verplaatsingLijn = l

                    ElseIf l.Forfait <> 0 Then
                        ' With a fixed amount, the kilometre cost and the fixed amount go into one
                        ' lump line of quantity 1.
                        Await UrenLijnAsync(conn, tx, d, kop, soort, omschrVerplaatsing, 1, eenheidTotaal, l.KmPrijs * l.Km + l.Forfait, l, gebruiker)

                    Else
                        ' Without a fixed amount, the distance is the quantity at the kilometre
                        ' price, with unit Km.
                        Await UrenLijnAsync(conn, tx, d, kop, soort, omschrVerplaatsing, l.Km, "Km", l.KmPrijs, l, gebruiker)

                    End If
                Next

                ' Writes the gathered transport line only when something was gathered and the sum
                ' is not zero.
                If verplaatsingLijn IsNot Nothing AndAlso verplaatsingTotaal <> 0 Then

                    Await UrenLijnAsync(conn, tx, d, kop, soort, omschrVerplaatsing, 1, eenheidTotaal, verplaatsingTotaal, verplaatsingLijn, gebruiker)
                End If

                Await voegKopTotaalToe(
                    "workdoc_labor", urenFilter
                )

                ' Records history for the labor posted into kop, with 0 in place of a section
                ' number.
                Await GeschiedenisAsync(conn, tx, VanWerkbonUren, wb, bon.Item5, d.TransferType, kop, 0)
            End If

            ' Overrides the account on lines after the starting position that have an article or a
            ' quantity. Description-only section lines are left alone, and so are lines already on
            ' a reused header. The account is cut to 50 characters.
            If opties.Omzetrekening.Trim <> "" Then
                Await conn.ExecuteAsync(
                    $"UPDATE TALTENIX.{d.LijnTabel} SET account = @rek WHERE {d.LijnWaar} AND seq_nr > @startSeq AND (ISNULL(art_id, 0) <> 0 OR ISNULL(quantity, 0) <> 0)",
                    New With {.nummer = kop, .soort = soort, .startSeq = volgnr, .rek = Left(opties.Omzetrekening.Trim, 50)},
                    tx
                )
            End If

            ' Recomputes the workdoc flags from all its lines. fl_invoice becomes 1 when no
            ' billable material or hours remain unposted to an invoice (type 3). fl_transfered
            ' becomes 1 when no material with a quantity and no labor with hours remain
            ' untransferred (type 0).
            Await conn.ExecuteAsync("
UPDATE w SET
    fl_invoice = CASE WHEN NOT EXISTS (SELECT 1 FROM TALTENIX.workdoc_material WHERE workdoc_id = w.id AND ISNULL(invoice, 0) <> 0 AND ISNULL(quantity, 0) <> 0 AND ISNULL(transfer_type, 0) <> 3)
                       AND NOT EXISTS (SELECT 1 FROM TALTENIX.workdoc_labor WHERE workdoc_id = w.id AND ISNULL(fl_invoice, 0) <> 0 AND ISNULL(hours, 0) <> 0 AND ISNULL(transfer_type, 0) <> 3)
                      THEN 1 ELSE 0 END,
    fl_transfered = CASE WHEN NOT EXISTS (SELECT 1 FROM TALTENIX.workdoc_material WHERE workdoc_id = w.id AND ISNULL(quantity, 0) <> 0 AND ISNULL(transfer_type, 0) = 0)
                          AND NOT EXISTS (SELECT 1 FROM TALTENIX.workdoc_labor WHERE workdoc_id = w.id AND ISNULL(hours, 0) <> 0 AND ISNULL(transfer_type, 0) = 0)
                         THEN 1 ELSE 0 END,
    ts_saved = GETDATE(), ts_modif = GETDATE(), user_modif = @gebruiker
FROM TALTENIX.workdoc AS w WHERE w.id = @wb",
                New With {.wb = wb, .gebruiker = gebruiker},
                tx
            )
            If d.IsFactuur Then
                ' The invoice's creation time decides whether the rounding start date applies.
                Dim documentMoment As Date = Await conn.ExecuteScalarAsync(Of Date)("SELECT ts_crea FROM TALTENIX.invoice WHERE id = @nummer AND type = @soort",
                    New With {.nummer = kop, .soort = soort},
                    tx
                )

                ' With no start date the comparison gives Nothing, and If turns that into True. So
                ' rounding is on whenever the flag is set and the start date is absent or on or
                ' before the invoice date.
                Dim afronden As Boolean = (instellingen.Item3 AndAlso (If(instellingen.Item4?.Date <= documentMoment.Date, True)))
                If afronden Then Await conn.ExecuteAsync("UPDATE TALTENIX.invoice_line SET unit_price = ROUND(unit_price, 2), st_sales_price = ROUND(st_sales_price, 2) WHERE invoice_id = @nummer AND type = @soort",
                    New With {.nummer = kop, .soort = soort},
                    tx
                )
                ' Invoice totals excluding and including VAT, written onto the header below.
                Dim bedragen As (Double, Double) = Await TotalenAsync(conn, tx, kop, soort, afronden)

                Await conn.ExecuteAsync("UPDATE TALTENIX.invoice SET total_price_vat_excl = @Excl, total_price = @Incl WHERE id = @nummer AND type = @soort",
                    New With {.Excl = bedragen.Item1, .Incl = bedragen.Item2, .nummer = kop, .soort = soort},
                    tx
                )

            Else
                ' Delivery notes compare the start date with today instead of a creation time.
                Dim afronden As Boolean = (instellingen.Item5 AndAlso (If(instellingen.Item6?.Date <= Date.Today, True)))
                If afronden Then Await conn.ExecuteAsync("UPDATE TALTENIX.delivery_line SET unit_price = ROUND(unit_price, 2), st_sales_price = ROUND(st_sales_price, 2) WHERE invoice_id = @nummer",
                    New With {.nummer = kop},
                    tx
                )
                ' Totals for the delivery note are recalculated after any rounding.
                Await SqlLeveringsbonnen.TotalenAsync(conn, tx, kop, afronden)
                Await conn.ExecuteAsync("UPDATE TALTENIX.delivery SET ts_modif = GETDATE(), user_modif = @gebruiker WHERE id = @nummer",
                    New With {.nummer = kop, .gebruiker = gebruiker},
                    tx
                )
            End If
            ' Appends the workdoc's description text to the target's memo.
            If opties.OmschrijvingNaarMemo Then
                Dim werkomschrijvingId As Integer = Await conn.ExecuteScalarAsync(Of Integer)("SELECT ISNULL(workdescr, 0) FROM TALTENIX.workdoc WHERE id = @wb",
                    New With {.wb = wb},
                    tx
                )
                ' A missing reference or a text of Nothing both become "", so nothing is appended.
                Dim memoBronTekst As String = If(werkomschrijvingId = 0, "", If(Await Teksten.LeesAsync(conn, tx, werkomschrijvingId), ""))
                If memoBronTekst.Trim <> "" Then
                    Dim memoDoel As Integer = Await conn.ExecuteScalarAsync(Of Integer)($"SELECT ISNULL(memo, 0) FROM TALTENIX.{d.Tabel} WHERE {d.KopWaar}",
                        kopParams,
                        tx
                    )
                    ' The existing memo text goes first, then a line break and the workdoc text;
                    ' an empty memo takes the workdoc text alone.
                    Dim memoDoelTekst As String = If(memoDoel = 0, "", If(Await Teksten.LeesAsync(conn, tx, memoDoel), ""))
                    Dim auteur As String = If(gebruiker, "")
                    ' The author name is cut to 30 characters.
                    If auteur.Length > 30 Then auteur = auteur.Substring(0, 30)

                    Dim tekstId As Integer = Await Teksten.BewaarAsync(conn, tx, memoDoel,
                        If(memoDoelTekst.Trim = "", memoBronTekst, memoDoelTekst & vbCrLf & memoBronTekst),
                        auteur
                    )
                    ' The header is only repointed when BewaarAsync returned a different text id
                    ' than the one it already had.
                    If tekstId <> memoDoel Then
                        Dim memoParams As New DynamicParameters(New With {
                            .nummer = kop, .soort = soort, .nieuw = tekstId
                        })
                        Await conn.ExecuteAsync($"UPDATE TALTENIX.{d.Tabel} SET memo = @nieuw WHERE {d.KopWaar}",
                            memoParams,
                            tx
                        )
                    End If
                End If
            End If
            ' Success: the reason is empty, and the number and key describe the header used.
            Return (kop, doel, "")
        End Function

        ''' <summary>
        ''' Voegt na de laatste lijn van het doeldocument een totaallijn toe: aantal 1 aan prijs, met de
        ''' bijdragen (auvibel, bebat, recupel) per stuk en het btw-regime van de kop.
        ''' </summary>
        Private Shared Async Function VoegTotaalLijnToe(conn As SqlConnection, tx As SqlTransaction, bronTabel As String, bron As String,
                                                        soort As Integer, nummer As String, omschrijving As String, isFactuur As Boolean,
                                                        lijnWaarden As String, seq As Integer, prijs As Double, auvibel As Double, bebat As Double,
                                                        recupel As Double, artId As Integer, eenheid As String, gebruiker As String) As Task
            ' The key columns depend on the target: an invoice line carries invoice_id and type, a
            ' delivery line only invoice_id.
            Dim lijnTabel = If(isFactuur, "invoice_line", "delivery_line")
            Dim waar = If(isFactuur, "invoice_id = @nummer AND type = @soort", "invoice_id = @nummer")
            Dim p = New With {nummer, soort}
            ' The VAT regime comes from the header, found by turning invoice_id into id in the
            ' same condition.
            Dim btw = Await conn.QuerySingleAsync(Of (Integer, Integer))(
                $"SELECT ISNULL(vat_type, 0), ISNULL(vat_code, 0) FROM TALTENIX.{If(isFactuur, "invoice", "delivery")} WHERE {waar.Replace("invoice_id", "id")}", p, tx)
            ' The line number is computed by Nummering.MaxPlusEenAsync from the maximum seq_nr
            ' under waar, with seq + 1 passed in.
            Dim nr = Await Nummering.MaxPlusEenAsync(conn, tx, $"TALTENIX.{lijnTabel}", "seq_nr", seq + 1, waar, p)
            ' Quantity is 1, and the unit price and standard sales price both equal prijs. The
            ' line is unposted (transfer_type 0) with an empty transfer_id.
            Await conn.ExecuteAsync($"
INSERT INTO TALTENIX.{lijnTabel} ({If(isFactuur, "invoice_id, type", "invoice_id")}, seq_nr, art_id, art_type, descr, quantity, unit, unit_price, st_sales_price,
    auvibel, bebat, recupel_excl, vat_type, vat_code, transfer_type, transfer_id, ts_crea, user_crea, ts_modif, user_modif)
VALUES ({lijnWaarden}, @nr, @artId, 0, @omschrijving, 1, @eenheid, @prijs, @prijs,
    @auvibel, @bebat, @recupel, @VatType, @VatCode, 0, N'', GETDATE(), @gebruiker, GETDATE(), @gebruiker)",
                New With {nummer, soort, nr, artId, .omschrijving = If(isFactuur, omschrijving, Left(omschrijving, 255)), eenheid, prijs,
                          auvibel, bebat, recupel, .VatType = btw.Item1, .VatCode = btw.Item2, gebruiker}, tx)
        End Function

        ''' <summary>
        ''' Zet de bronlijnen van tabel die aan waar voldoen (waar gebruikt @wb) op doorgeboekt naar
        ''' het doeldocument: transfer_type 3 voor een factuur, 2 voor een leveringsbon.
        ''' </summary>
        Private Shared Async Function VoegKopTotaalLijnToe(conn As SqlConnection, tx As SqlTransaction, tabel As String, wb As String,
                                                           soort As Integer, nummer As String, omschrijving As String, waar As String,
                                                           isFactuur As Boolean, lijnWaarden As String, seq As Integer, eenheid As String,
                                                           gebruiker As String) As Task
            ' waar is the caller's material or labor filter, so exactly the lines that were
            ' counted and summed are marked. Once marked, they no longer satisfy that filter on a
            ' later run.
            Await conn.ExecuteAsync($"UPDATE TALTENIX.{tabel} SET transfer_type = @naar, transfer_id = @nummer, ts_modif = GETDATE(), user_modif = @gebruiker WHERE {waar}",
                New With {wb, .naar = If(isFactuur, Doorboekspoor.Factuur, Doorboekspoor.Leveringsbon), nummer, gebruiker}, tx)
        End Function

End Class
End Namespace
