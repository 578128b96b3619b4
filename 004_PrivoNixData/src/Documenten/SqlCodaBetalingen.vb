' Records decisions on CODA bank movements in SQL Server through Dapper: booking a movement
' against chosen invoices, or marking it as ignored. Either way the movement leaves one row in
' TALTENIX.erp_coda, keyed by its sleutel. Writers create that table on demand inside their
' transaction; readers check that it exists first and return empty results when it does not.
' Booking inserts one invoice_payment row per invoice, updates that invoice, and then records the
' movement, all in one transaction per proposal. The class also stores the CODA import folder in
' TALTENIX.settings and lists open customer invoices with their digits-only OGM and normalised
' IBANs.
Imports Dapper
Imports PrivoNix.Documenten
Imports Microsoft.Data.SqlClient

Namespace Documenten

    '''-------------------------------------------------------------------------------
    ''' <summary>
    ''' CODA-betalingen in SQL
    ''' </summary>
    '''-------------------------------------------------------------------------------
    Public Class SqlCodaBetalingen : Implements ICodaBetalingen

        '----------------------------------------------------------------------------
        ' Constanten
        '----------------------------------------------------------------------------

        ' de betaalwijze (paymenttype) voor een overschrijving in invoice_payment
        Private Const Overschrijving As Integer = 7

        ' sleutel in TALTENIX.settings: de CODA-importmap
        Private Const MapSleutel As String = "PrivoNix\Coda\Map"

        '----------------------------------------------------------------------------
        ' Variabelen
        '----------------------------------------------------------------------------

        Private ReadOnly _db As TaltenixDatabase

        '----------------------------------------------------------------------------
        ''' <summary>
        ''' New
        ''' </summary>
        '''-------------------------------------------------------------------------------
        Public Sub New(ByVal db As TaltenixDatabase)
            MyBase.New()
            ' Every method opens its connection through this database object, and the recorded
            ' user name also comes from it.
            _db = db
        End Sub

        '----------------------------------------------------------------------------
        ''' <summary>
        ''' kort s in tot n tekens
        ''' </summary>
        '''-------------------------------------------------------------------------------
        Private Shared Function Kort(ByVal s As String, ByVal n As Integer) As String
            ' Nothing becomes an empty string, so callers always get a non-null value for the NOT
            ' NULL columns; for example, Kort("abcdef", 4) gives "abcd", and Kort("ab", 4) gives
            ' "ab" unchanged.
            s = If(s, "")
            Return If(s.Length <= n, s, s.Substring(0, n))
        End Function

        ' --- boekingsvoorstellen ---

        '----------------------------------------------------------------------------
        ''' <summary>
        ''' Boek elk voorstel: één erp_coda-rij per beweging en de betaling(en) per 
        ''' factuur, alles atomair (rollback bij fout)
        ''' Geeft per voorstel de fout (of lege string) terug
        ''' </summary>
        '''-------------------------------------------------------------------------------
        Public Async Function BoekAsync(ByVal voorstellen As IEnumerable(Of CodaVoorstel)) As Task(Of List(Of (CodaVoorstel, String))) _
            Implements ICodaBetalingen.BoekAsync

            ' The list gets exactly one entry per proposal, in input order; an empty string means
            ' the proposal was booked, and any other text is the reason it was not.
            Dim fouten As New List(Of (Voorstel As CodaVoorstel, Fout As String))

            ' All proposals share one connection, but each gets its own transaction, so a failing
            ' proposal never undoes one that was already committed.
            Using conn As SqlConnection = Await _db.OpenAsync()

                For Each v In voorstellen

                    ' A proposal without invoices is rejected before any database work.
                    If v.Facturen.Count = 0 Then
                        fouten.Add((v, "Geen factuur gekozen."))
                        Continue For
                    End If

                    Try
                        Using tx = conn.BeginTransaction()
                            ' The table is created inside the transaction, so a rollback also
                            ' undoes its creation.
                            Await MaakTabelAsync(conn, tx)

                            ' al eerder geboekt? 
                            Dim bestaat = Await conn.ExecuteScalarAsync(Of Integer)(
                                "SELECT COUNT(*) FROM TALTENIX.erp_coda WHERE sleutel = @s",
                                New With {.s = v.Beweging.Sleutel}, tx)
                            ' The movement is checked again inside the transaction, so a movement
                            ' booked since the list was read gets a readable message instead of a
                            ' primary-key error from OnthoudAsync.
                            If bestaat > 0 Then
                                tx.Rollback()
                                fouten.Add((v, "Deze bankbeweging is intussen al geboekt."))
                                Continue For
                            End If

                            Dim b = v.Beweging
                            ' The remark is "Bank", the date and the message; the counterparty
                            ' name is prepended only when there is no OGM. For a movement on 5
                            ' March 2024 with an OGM, it becomes "Bank 05/03/24 " plus the
                            ' message, where "/" is the current culture's date separator. The
                            ' result is cut to 50 characters. In VB, an Ogm of Nothing compares
                            ' equal to "".
                            Dim mededeling As String = Kort(String.Format("Bank {0:dd/MM/yy} {1}",
                                b.Datum, If(b.Ogm <> "", b.Mededeling, $"{b.TegenNaam} {b.Mededeling}".Trim)).Trim, 50)

                            ' één betaalregel per gekozen factuur 
                            For Each f In v.Facturen
                                ' Each chosen invoice is a tuple: Item1 is the invoice number,
                                ' Item2 its kind (converted to the numeric invoice.type), and
                                ' Item3 the amount paid.
                                Dim soort As Integer = CInt(f.Item2)
                                Dim controle = Await conn.ExecuteScalarAsync(Of Integer)(
                                    "SELECT COUNT(*) FROM TALTENIX.invoice WHERE id = @n AND type = @s",
                                    New With {.n = f.Item1, .s = soort}, tx)
                                ' The exception is caught below; leaving the Using without a
                                ' commit rolls back every payment already inserted for this
                                ' proposal.
                                If controle = 0 Then Throw New InvalidOperationException($"Factuur {f.Item1} bestaat niet.")

                                ' The sequence number is taken inside the same transaction, with
                                ' the same invoice, type and document 0 filter that the insert
                                ' below uses.
                                Dim seqnr As Integer = Await Nummering.MaxPlusEenAsync(conn, tx,
                                "TALTENIX.invoice_payment", "seq_nr", 1,
                                "invoice_id = @n AND type = @s AND document = 0",
                                New With {.n = f.Item1, .s = soort})
                                ' The payment is dated on the movement's date with its time
                                ' removed, and it always uses the transfer payment type.
                                Await conn.ExecuteAsync("
INSERT INTO TALTENIX.invoice_payment (invoice_id, type, document, seq_nr, amount, [date], remark, paymenttype, ts_crea, user_crea, ts_modif, user_modif)
VALUES (@n, @s, 0, @seq, @bedrag, @datum, @opmerking, @wijze, GETDATE(), @wie, GETDATE(), @wie)",
                                New With {.n = f.Item1, .s = soort, .seq = seqnr, .bedrag = f.Item3, .datum = b.Datum.Date,
                                .opmerking = mededeling, .wijze = Overschrijving, .wie = _db.Gebruiker}, tx)

                                ' This runs within the transaction, so the invoice's update
                                ' commits or rolls back together with its payment row.
                                Await SqlFacturen.BetaaldBijwerkenAsync(conn, tx, f.Item1, soort)
                            Next

                            ' de bankbeweging onthouden, samen met de gekozen facturen 
                            Await OnthoudAsync(conn, tx, v.Beweging, String.Join(", ", v.Facturen.Select(Function(f) f.Item1)))
                            ' The erp_coda row and the payments become visible together, so a
                            ' movement counts as done exactly when its payments exist.
                            tx.Commit()
                        End Using
                        fouten.Add((v, ""))
                    Catch ex As Exception
                        ' This covers missing invoices and database errors alike; the transaction
                        ' has already been rolled back by leaving its Using block.
                        fouten.Add((v, ex.Message))
                    End Try

                Next

            End Using

            Return fouten

        End Function

        '----------------------------------------------------------------------------
        ''' <summary>
        ''' Negeer elke beweging: één erp_coda-rij zonder bestemming
        ''' </summary>
        '''-------------------------------------------------------------------------------
        Public Async Function NegeerAsync(ByVal bewegingen As IEnumerable(Of CodaBeweging)) As Task _
            Implements ICodaBetalingen.NegeerAsync

            ' Unlike BoekAsync, all movements share a single transaction, so one failure leaves
            ' none of them marked as ignored.
            Using conn As SqlConnection = Await _db.OpenAsync()
                Using tx = conn.BeginTransaction()
                    Await MaakTabelAsync(conn, tx)

                    For Each b In bewegingen
                        Dim bestaat = Await conn.ExecuteScalarAsync(Of Integer)(
                            "SELECT COUNT(*) FROM TALTENIX.erp_coda WHERE sleutel = @s",
                            New With {.s = b.Sleutel}, tx)
                        ' A movement that is already booked or ignored is skipped without error. A
                        ' movement repeated in the input is also skipped the second time, because
                        ' the first insert is visible within the same transaction.
                        If bestaat <> 0 Then Continue For

                        ' An empty invoice list is what marks the row as ignored, as the table
                        ' definition notes.
                        Await OnthoudAsync(conn, tx, b, "")
                    Next

                    tx.Commit()
                End Using
            End Using
        End Function

        ' --- CODA-importmap bewaren ---

        '----------------------------------------------------------------------------
        ''' <summary>
        ''' De CODA-importmap
        ''' </summary>
        '''-------------------------------------------------------------------------------
        Public Async Function MapAsync() As Task(Of String) Implements ICodaBetalingen.MapAsync

            Using conn As SqlConnection = Await _db.OpenAsync()
                ' ExecuteScalarAsync returns Nothing when the key has no row, which is turned into
                ' an empty string below; the stored value is returned untrimmed.
                Dim map = Await conn.ExecuteScalarAsync(Of String)(
                    "SELECT setting_value FROM TALTENIX.settings WHERE setting_key = @k",
                    New With {.k = MapSleutel})
                Return If(map, "")
            End Using

        End Function

        '----------------------------------------------------------------------------
        ''' <summary>
        ''' De CODA-importmap bijwerken
        ''' </summary>
        '''-------------------------------------------------------------------------------
        Public Async Function BewaarMapAsync(ByVal map As String) As Task Implements ICodaBetalingen.BewaarMapAsync

            Using conn As SqlConnection = Await _db.OpenAsync()
                ' An existing setting is updated in place, keeping its creation stamp; otherwise
                ' it is inserted. The folder is saved trimmed, and Nothing is saved as an empty
                ' string.
                Await conn.ExecuteAsync("
IF EXISTS (SELECT 1 FROM TALTENIX.settings WITH (UPDLOCK, HOLDLOCK) WHERE setting_key = @k)
    UPDATE TALTENIX.settings SET setting_value = @v, ts_modif = GETDATE(), user_modif = @wie WHERE setting_key = @k
ELSE
    INSERT INTO TALTENIX.settings (setting_key, setting_value, ts_crea, user_crea, ts_modif, user_modif) VALUES (@k, @v, GETDATE(), @wie, GETDATE(), @wie)",
                    New With {.k = MapSleutel, .v = If(map, "").Trim, .wie = _db.Gebruiker})
            End Using

        End Function

        '----------------------------------------------------------------------------
        ''' <summary>
        ''' Wanneer laatst werd ingelezen
        ''' </summary>
        '''-------------------------------------------------------------------------------
        Public Async Function LaatsteInlezingAsync() As Task(Of Nullable(Of Date)) Implements ICodaBetalingen.LaatsteInlezingAsync

            Using conn As SqlConnection = Await _db.OpenAsync()
                ' The result is Nothing when the table does not exist yet. MAX over an empty table
                ' is NULL, which also comes back as Nothing.
                If Not Await TabelBestaatAsync(conn) Then Return Nothing
                ' This is the creation time of the most recent booked or ignored movement.
                Return Await conn.ExecuteScalarAsync(Of Nullable(Of Date))(
                    "SELECT MAX(ts_crea) FROM TALTENIX.erp_coda")
            End Using

        End Function

        '----------------------------------------------------------------------------
        ''' <summary>
        ''' De open klantfacturen (type 1) waarop nog iets te betalen valt, met 
        ''' klant, bedrag en OGM, en de mogelijke IBAN's
        ''' </summary>
        '''-------------------------------------------------------------------------------
        Public Async Function OpenFacturenAsync() As Task(Of List(Of OpenFactuur)) Implements ICodaBetalingen.OpenFacturenAsync

            Using conn As SqlConnection = Await _db.OpenAsync()
                ' Only customer invoices (type 1) that are dated, not flagged paid, and have at
                ' least 0.01 still open are listed. The open amount is total_price minus
                ' total_paid. The customer name falls back from the relation to the invoice.
                ' ISNULL keeps every mapped string non-null.
                Dim rijen = Await conn.QueryAsync(Of Rij)("
SELECT f.id AS Nummer, ISNULL(f.relation_id, 0) AS RelatieId, ISNULL(r.name, ISNULL(f.name, N'')) AS Klant, CAST(f.[date] AS date) AS Datum,
       ISNULL(f.OGM, N'') AS Ogm, ISNULL(f.invoice_company, 0) AS Bedrijf,
       ISNULL(f.total_price, 0) - ISNULL(f.total_paid, 0) AS [Open],
       ISNULL(r.iban1, N'') AS Iban1, ISNULL(r.iban2, N'') AS Iban2
FROM TALTENIX.invoice AS f
LEFT JOIN TALTENIX.relation AS r ON r.id = f.relation_id
WHERE f.type = 1 AND ISNULL(f.fl_paid, 0) = 0 AND ISNULL(f.total_price, 0) - ISNULL(f.total_paid, 0) >= 0.01 AND f.[date] IS NOT NULL")
                Return rijen.Select(Function(x)
                                        ' A stored OGM wins when it is not blank; otherwise one is
                                        ' built by FactuurRegels.Ogm from the company, invoice
                                        ' number and date.
                                        Dim ogm As String = If(x.Ogm.Trim <> "", x.Ogm, FactuurRegels.Ogm(x.Bedrijf, x.Nummer, x.Datum))
                                        ' The OGM keeps only its digits, so "+++123/4567/89012+++"
                                        ' becomes "123456789012". The open amount is rounded to 2
                                        ' decimals. Both IBANs pass through
                                        ' CodaKoppeling.Normaliseer, and results shorter than 8
                                        ' characters are dropped.
                                        Return New OpenFactuur With {.Nummer = x.Nummer, .Soort = FactuurSoort.Klant,
                                    .RelatieId = x.RelatieId,
                                    .Klant = x.Klant.Trim, .Datum = x.Datum,
                                    .Ogm = New String(ogm.Where(AddressOf Char.IsDigit).ToArray),
                                    .Open = Math.Round(x.Open, 2),
                                    .Ibans = {x.Iban1, x.Iban2}.Select(AddressOf CodaKoppeling.Normaliseer).Where(Function(i) i.Length >= 8).ToList}
                                    End Function).ToList
            End Using

        End Function

        ' --- erp_coda-tabel ---

        '----------------------------------------------------------------------------
        ''' <summary>
        ''' bestaat TALTENIX.erp_coda ?
        ''' </summary>
        '''-------------------------------------------------------------------------------
        Private Shared Async Function TabelBestaatAsync(ByVal conn As SqlConnection,
                                                        Optional ByVal tx As SqlTransaction = Nothing) As Task(Of Boolean)

            ' OBJECT_ID is NULL for a missing table, so the query yields 0 or 1. The transaction
            ' parameter lets the check run on a connection that has a transaction open; the
            ' callers here pass none.
            Return Await conn.ExecuteScalarAsync(Of Integer)(
                "SELECT CASE WHEN OBJECT_ID(N'TALTENIX.erp_coda') IS NULL THEN 0 ELSE 1 END",
                Nothing, tx) = 1

        End Function

        '----------------------------------------------------------------------------
        ''' <summary>
        ''' bestaat erp_coda, zoniet aanmaken
        ''' </summary>
        '''-------------------------------------------------------------------------------
        Private Shared Async Function MaakTabelAsync(ByVal conn As SqlConnection,
                                                     ByVal tx As SqlTransaction) As Task

            ' Running this is harmless when the table already exists. The column lengths match the
            ' limits that OnthoudAsync applies with Kort: 260, 100, 200, 400 and 50. The sleutel
            ' primary key is what makes a movement recordable only once.
            Await conn.ExecuteAsync("
IF OBJECT_ID(N'TALTENIX.erp_coda') IS NULL
CREATE TABLE TALTENIX.erp_coda (
    sleutel nvarchar(200) NOT NULL PRIMARY KEY,
    bestand nvarchar(260) NOT NULL,
    datum date NOT NULL,
    bedrag decimal(16, 2) NOT NULL,
    tegenpartij nvarchar(100) NOT NULL,
    mededeling nvarchar(200) NOT NULL,
    facturen nvarchar(400) NOT NULL,   -- leeg = genegeerd
    ts_crea datetime NOT NULL,
    user_crea nvarchar(50) NOT NULL)", Nothing, tx)

        End Function

        '----------------------------------------------------------------------------
        ''' <summary>
        ''' welke van de meegegeven bewegingen zijn reeds gedaan?
        ''' </summary>
        '''-------------------------------------------------------------------------------
        Public Async Function GedaanAsync(ByVal sleutels As IEnumerable(Of String)) As Task(Of HashSet(Of String)) Implements ICodaBetalingen.GedaanAsync

            ' The keys are compared case-sensitively and exactly as the database returns them.
            Dim resultaat As New HashSet(Of String)(StringComparer.Ordinal)
            ' Duplicates are removed first, so each key is sent as a parameter only once.
            Dim lijst As List(Of String) = sleutels.Distinct.ToList
            ' With no keys, the method returns without opening a connection.
            If lijst.Count = 0 Then Return resultaat

            Using conn As SqlConnection = Await _db.OpenAsync()
                ' A missing table means no movement has been handled yet.
                If Not Await TabelBestaatAsync(conn) Then Return resultaat

                ' in porties van 1000 (SQL Server kent maximum 2100 parameters)
                For i As Integer = 0 To lijst.Count - 1 Step 1000
                    ' Dapper expands IN @s into one parameter per key. With 1000 per batch the
                    ' query stays under the limit, so 2500 keys run as batches of 1000, 1000 and
                    ' 500 (i = 0, 1000, 2000).
                    For Each s In Await conn.QueryAsync(Of String)(
                        "SELECT sleutel FROM TALTENIX.erp_coda WHERE sleutel IN @s",
                        New With {.s = lijst.Skip(i).Take(1000)})
                        resultaat.Add(s)
                    Next
                Next
            End Using

            Return resultaat

        End Function

        ''' <summary>
        ''' voeg een beweging toe aan erp_coda
        ''' </summary>
        Private Async Function OnthoudAsync(ByVal conn As SqlConnection, ByVal tx As SqlTransaction,
                                            ByVal b As CodaBeweging, ByVal facturen As String) As Task

            ' Only the file name is stored, without its folder, and the amount is rounded to the
            ' table's 2 decimals. The sleutel is not shortened, so a duplicate sleutel fails on
            ' the primary key; both callers check for one first.
            Await conn.ExecuteAsync("
INSERT INTO TALTENIX.erp_coda (sleutel, bestand, datum, bedrag, tegenpartij, mededeling, facturen, ts_crea, user_crea)
VALUES (@sleutel, @bestand, @datum, @bedrag, @tegen, @mededeling, @facturen, GETDATE(), @wie)",
                New With {.sleutel = b.Sleutel, .bestand = Kort(IO.Path.GetFileName(b.Bestand), 260), .datum = b.Datum.Date, .bedrag = Math.Round(b.Bedrag, 2),
                    .tegen = Kort(b.TegenNaam, 100), .mededeling = Kort(b.Mededeling, 200), .facturen = Kort(facturen, 400), .wie = Kort(_db.Gebruiker, 50)}, tx)

        End Function

        '----------------------------------------------------------------------------
        ''' <summary>
        ''' Rij voor Dapper (kent geen anonieme types)
        ''' </summary>
        '''-------------------------------------------------------------------------------
        Private Class Rij
            ''' <summary>
            ''' The property names match the SQL column aliases, because Dapper maps by name. The
            ''' string defaults and the ISNULL calls in the query keep them non-null. Open arrives
            ''' unrounded and is rounded when OpenFactuur is built.
            ''' </summary>
            Public Property Nummer As String = ""
            Public Property RelatieId As Integer
            Public Property Klant As String = ""
            Public Property Datum As Date
            Public Property Ogm As String = ""
            Public Property Bedrijf As Integer
            Public Property Open As Double
            Public Property Iban1 As String = ""
            Public Property Iban2 As String = ""
        End Class

    End Class ' SqlCodaBetalingen

End Namespace
