' Reads and writes company and program options, folder settings, VAT rates, company activities and
' user lists for a settings screen, against SQL Server through Dapper. Option values travel as
' strings keyed by option Id. LeesAsync turns typed column values into text with Tekst, and
' BewaarAsync turns text back into typed parameters with Waarde before one transactional update
' per storage place plus key-value upserts. Every public method opens its own connection from _db
' and disposes it before returning. No state is kept between calls beyond the injected database
' and the static tables.
Imports System.IO
Imports PrivoNix.Beheer
Imports PrivoNix.Documenten
Imports Dapper
Imports Microsoft.Data.SqlClient

Namespace Beheer

    ''' <summary>
    ''' Bewaart de bedrijfs- en programma-opties: de kolommen van [system] (één rij per databank)
    ''' en de sleutel-waarde-rijen van TALTENIX.settings.
    ''' </summary>
    Public Class SqlBedrijfsinstellingen
        Implements IBedrijfsinstellingen

        ''' <summary>
        ''' Source of connections, the schema prefix and the current user name. Every method opens a
        ''' fresh connection through it rather than holding one.
        ''' </summary>
        Private ReadOnly _db As TaltenixDatabase

        ''' <summary>
        ''' Invariant culture, so numbers are written with a dot as decimal separator whatever the
        ''' PC's regional settings are.
        ''' </summary>
        Private Shared ReadOnly Inv As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture

        ' Tabel, kolom en omschrijving van alles wat naar een btw-tarief kan verwijzen
        Private Shared ReadOnly BtwGebruik As (String, String, String)() = {
            ("relation", "vat_code", "relaties"),
            ("relation", "vat_code_supplier", "relaties"),
            ("relation_delivery", "vat_code", "leveringsadressen"),
            ("relation_invoices", "vat_code", "facturatieadressen"),
            ("material", "vat_code", "artikels"),
            ("labor", "vat_code", "arbeid"),
            ("element", "vat_code", "elementen"),
            ("equipment", "vat_code", "materieel"),
            ("subcontract", "vat_code", "onderaanneming"),
            ("estimate", "vat_code", "offertes"),
            ("estimate_item", "vat_code", "offertes"),
            ("sales_estimate", "vat_code", "verkoopoffertes"),
            ("sales_estimate_line", "vat_code", "verkoopoffertes"),
            ("order_customer", "vat_code", "orderbevestigingen"),
            ("order_line_customer", "vat_code", "orderbevestigingen"),
            ("workdoc", "vat_code", "werkbonnen"),
            ("workdoc_material", "vat_code", "werkbonnen"),
            ("workdoc_labor", "vatcode", "werkbonnen"),
            ("delivery", "vat_code", "leveringsbonnen"),
            ("delivery_line", "vat_code", "leveringsbonnen"),
            ("invoice", "vat_code", "facturen"),
            ("invoice_line", "vat_code", "facturen"),
            ("order", "vat_code", "bestelbonnen"),
            ("order_line", "vat_code", "bestelbonnen"),
            ("purchase_order_line", "vat_code", "bestelbonnen"),
            ("purchase", "vat_code", "aankoopfacturen"),
            ("purchase_account_line", "vat_code", "aankoopfacturen"),
            ("purchase_account_line_division", "vat_code", "aankoopfacturen"),
            ("project", "vat_code", "projecten"),
            ("maintenance", "vat_code", "onderhoudscontracten"),
            ("maintenance_content", "vat_code", "onderhoudscontracten"),
            ("followup_cost", "vat_code", "nacalculatie"),
            ("followup_labor_analytical", "vat_code", "nacalculatie")
        }

        Public Sub New(db As TaltenixDatabase)
            _db = db
        End Sub

        ''' <summary>
        ''' Both storage places hold a single row, and LeesAsync and BewaarAsync address that row
        ''' through this name without a WHERE clause.
        ''' </summary>
        Private Function Tabel(opslag As Optieopslag) As String
            ' Systeem options live in [system] under the database's schema prefix; all other
            ' options live in TALTENIX.[system].
            Return If(opslag = Optieopslag.Systeem, _db.SchemaPrefix & "[system]", "TALTENIX.[system]")
        End Function

        ''' <summary>
        ''' Tekst voor opslag in TALTENIX.settings uit een typed waarde van de soort.
        ''' </summary>
        Private Shared Function Tekst(v As Object, soort As Optiesoort) As String
            ' The result must be readable back by Waarde, because LeesAsync hands it out and
            ' BewaarAsync later parses it again.
            Select Case soort
                Case Optiesoort.JaNee
                    ' Any non-zero number converts to True, so a stored 2 is shown as "1".
                    Return If(Convert.ToBoolean(v, Inv), "1", "0")
                Case Optiesoort.Decimaal
                    ' At most four decimals, with trailing zeros dropped: 1.23456 gives "1.2346"
                    ' and 2.0 gives "2".
                    Return Convert.ToDouble(v, Inv).ToString("0.####", Inv)
                Case Optiesoort.Getal, Optiesoort.Bedrag
                    ' Convert.ToInt64 rounds to the nearest integer, with halves going to the even
                    ' neighbour, so a stored 12.5 is shown as "12".
                    Return Convert.ToInt64(v, Inv).ToString(Inv)
                Case Else
                    Return Convert.ToString(v, Inv)
            End Select
        End Function

        ''' <summary>
        ''' Waarde als object, volgens de soort en maximale lengte van de optie. Lege velden NULL.
        ''' </summary>
        Private Shared Function Waarde(o As Optie, invoer As String) As Object
            ' Nothing and whitespace are treated as the empty string, which becomes NULL for
            ' numbers and an empty text for text options.
            Dim t As String = (If(invoer, "")).Trim()
            Select Case o.Soort
                Case Optiesoort.JaNee
                    ' Only the exact text "1" is true; "true", "ja" or "2" all give False.
                    Return t = "1"
                Case Optiesoort.Decimaal
                    If t = "" Then Return DBNull.Value
                    Dim d As Double
                    ' A comma is accepted as decimal separator: "1,5" gives 1.5. When TryParse
                    ' fails, d keeps its default, so unreadable input is stored as 0 rather than
                    ' rejected.
                    Double.TryParse(t.Replace(","c, "."c), Globalization.NumberStyles.Float, Inv, d)
                    Return d
                Case Optiesoort.Getal, Optiesoort.Bedrag
                    If t = "" Then Return DBNull.Value
                    Dim g As Double
                    ' The text is parsed as a double first, so "2,6" is accepted for a
                    ' whole-number option and rounded below.
                    Double.TryParse(t.Replace(","c, "."c), Globalization.NumberStyles.Float, Inv, g)
                    ' CInt rounds halves to even ("2,5" gives 2 and "3,5" gives 4). A value beyond
                    ' the Integer range throws an OverflowException.
                    Return CInt(g)
                Case Else
                    ' Text longer than the column allows is cut instead of refused: with MaxLengte
                    ' 5, "abcdefg" becomes "abcde". A MaxLengte of zero or less means no limit.
                    If o.MaxLengte > 0 AndAlso t.Length > o.MaxLengte Then t = t.Substring(0, o.MaxLengte)
                    Return t
            End Select
        End Function

        ''' <summary>
        ''' User name written to user_crea and user_modif, cut to 30 characters. A missing user is
        ''' written as an empty string.
        ''' </summary>
        Private Function Wie() As String
            Dim u As String = If(_db.Gebruiker, "")
            Return If(u.Length > 30, u.Substring(0, 30), u)
        End Function

#Region "Submappen"

        ''' <summary>
        ''' Fully qualified table for a folder kind. It throws when SqlDocumentmappen has no table
        ''' for the kind, so the add, rename and delete methods refuse kinds without fixed
        ''' subfolders.
        ''' </summary>
        Private Shared Function PadTabel(soort As Mapsoort) As String
            Dim t As String = Data.Documenten.SqlDocumentmappen.Tabel(soort)
            If t = "" Then Throw New InvalidOperationException("Geen vaste submappen voor deze soort.")
            Return "TALTENIX." & t
        End Function

        ''' <summary>
        ''' The name becomes a real directory name on disk, so it is trimmed and checked against the
        ''' characters Windows forbids in file names, then cut to 100 characters.
        ''' </summary>
        Private Shared Function GeldigeNaam(naam As String) As String
            Dim n As String = (If(naam, "")).Trim()
            If n = "" Then Throw New InvalidOperationException("Geef een naam voor de map.")
            If n.IndexOfAny(Path.GetInvalidFileNameChars()) >= 0 Then
                Throw New InvalidOperationException("Een mapnaam mag geen \ / : * ? "" < > | bevatten.")
            End If
            If n.Length > 100 Then n = n.Substring(0, 100)
            Return n
        End Function

        ''' <summary>
        ''' Unlike PadTabel, this read path returns an empty list instead of throwing, both for
        ''' kinds without a table and when the table does not exist in this database.
        ''' </summary>
        Public Async Function SubmappenAsync(soort As Mapsoort) As Task(Of List(Of Submap)) Implements IBedrijfsinstellingen.SubmappenAsync
            Dim tabelnaam As String = Data.Documenten.SqlDocumentmappen.Tabel(soort)
            If tabelnaam = "" Then Return New List(Of Submap)()
            Using conn As SqlConnection = Await _db.OpenAsync()
                ' OBJECT_ID with type N'U' checks for a user table, so a database without the
                ' table yields 0 here rather than an error in the query below.
                Dim bestaat As Integer = Await conn.ExecuteScalarAsync(Of Integer)(
                    "SELECT CASE WHEN OBJECT_ID(N'TALTENIX." & tabelnaam & "', N'U') IS NULL THEN 0 ELSE 1 END")
                If bestaat = 0 Then Return New List(Of Submap)()
                ' NULL names become empty strings and a NULL parent becomes 0, which callers can
                ' read as a top-level folder.
                Dim rijen As IEnumerable(Of Submap) = Await conn.QueryAsync(Of Submap)(
                    "SELECT id AS Id, ISNULL(name, N'') AS Naam, ISNULL(parent, 0) AS Ouder FROM TALTENIX." & tabelnaam & " ORDER BY name")
                Return rijen.ToList()
            End Using
        End Function

        Public Async Function SubmapToevoegenAsync(soort As Mapsoort, naam As String, ouder As Integer) As Task(Of Integer) Implements IBedrijfsinstellingen.SubmapToevoegenAsync
            Dim tabelnaam As String = PadTabel(soort)
            Dim n As String = GeldigeNaam(naam)
            Using conn As SqlConnection = Await _db.OpenAsync()
                ' The next id is MAX(id) + 1, or 1 for an empty table. UPDLOCK and HOLDLOCK keep
                ' the table locked until COMMIT, so two users adding at once cannot get the same
                ' id. XACT_ABORT rolls the whole batch back if the INSERT fails.
                Return Await conn.ExecuteScalarAsync(Of Integer)(
                    vbLf & "SET XACT_ABORT ON; BEGIN TRANSACTION;" & vbLf &
                    "DECLARE @id int = (SELECT ISNULL(MAX(id), 0) + 1 FROM " & tabelnaam & " WITH (UPDLOCK, HOLDLOCK));" & vbLf &
                    "INSERT INTO " & tabelnaam & " (id, name, parent, ts_crea, user_crea, ts_modif, user_modif) VALUES (@id, @n, @ouder, GETDATE(), @wie, GETDATE(), @wie);" & vbLf &
                    "COMMIT TRANSACTION;" & vbLf &
                    "SELECT @id;",
                    New With {.n = n, .ouder = ouder, .wie = Wie()})
            End Using
        End Function

        Public Async Function SubmapHernoemenAsync(soort As Mapsoort, id As Integer, naam As String) As Task Implements IBedrijfsinstellingen.SubmapHernoemenAsync
            Dim tabelnaam As String = PadTabel(soort)
            Dim n As String = GeldigeNaam(naam)
            Using conn As SqlConnection = Await _db.OpenAsync()
                ' An unknown id updates no rows and raises no error.
                Await conn.ExecuteAsync(
                    "UPDATE " & tabelnaam & " SET name = @n, ts_modif = GETDATE(), user_modif = @wie WHERE id = @id",
                    New With {.n = n, .id = id, .wie = Wie()})
            End Using
        End Function

        ' Verwijdert de map met al haar ondermappen (recursief).
        Public Async Function SubmapVerwijderenAsync(soort As Mapsoort, id As Integer) As Task Implements IBedrijfsinstellingen.SubmapVerwijderenAsync
            ' PadTabel throws for kinds without a table before any connection is opened.
            Dim tabelnaam As String = PadTabel(soort)
            Using conn As SqlConnection = Await _db.OpenAsync()
                ' The recursive CTE collects the folder and every descendant through parent. A
                ' tree deeper than 50 levels makes the statement fail, and because it is a single
                ' DELETE nothing is removed then.
                Await conn.ExecuteAsync(
                    vbLf & "WITH boom AS (SELECT id FROM " & tabelnaam & " WHERE id = @id UNION ALL SELECT p.id FROM " & tabelnaam & " AS p JOIN boom ON p.parent = boom.id)" & vbLf &
                    "DELETE FROM " & tabelnaam & " WHERE id IN (SELECT id FROM boom) OPTION (MAXRECURSION 50);",
                    New With {.id = id})
            End Using
        End Function

        ''' <summary>
        ''' Returns the number of directories found directly under the main folder, how many
        ''' standard subfolders were missing in them, and the resolved main-folder path. With
        ''' alleenTellen set, the missing folders are only counted and not created.
        ''' </summary>
        Public Async Function OntbrekendeSubmappenAsync(soort As Mapsoort, alleenTellen As Boolean) _
            As Task(Of (Integer, Integer, String)) Implements IBedrijfsinstellingen.OntbrekendeSubmappenAsync

            ' The column of [system] that holds the main folder for this kind.
            Dim kolom As String = Data.Documenten.SqlDocumentmappen.Hoofdmapkolom(soort)
            Dim hoofdmap As String
            Dim submappen As List(Of String)
            Using conn As SqlConnection = Await _db.OpenAsync()
                ' Hoofdmap en de standaard submappen lezen
                hoofdmap = Await conn.ExecuteScalarAsync(Of String)(
                    "SELECT TOP (1) ISNULL(" & kolom & ", N'') FROM " & _db.SchemaPrefix & "[system]")
                ' ExecuteScalarAsync returns Nothing when [system] has no row, and that case must
                ' reach the empty check below.
                If hoofdmap Is Nothing Then hoofdmap = ""
                hoofdmap = Data.Documenten.SqlDocumentmappen.Variabele(hoofdmap.Trim)
                ' Both database reads happen before the connection is closed. The file-system work
                ' afterwards runs without a connection.
                submappen = Await Data.Documenten.SqlDocumentmappen.StandaardAsync(conn, soort)
            End Using

            If hoofdmap = "" Then Throw New InvalidOperationException("Er is geen hoofdmap ingesteld voor deze soort.")
            ' The directory walk runs on the thread pool, because Directory calls on a network
            ' share can block for a long time.
            Return Await Task.Run(Function()
                                      If Not Directory.Exists(hoofdmap) Then _
                                          Throw New InvalidOperationException(VtF($"De map {hoofdmap} is niet bereikbaar vanaf deze pc."))
                                      Dim totaal As Integer = 0, ontbrekend As Integer = 0
                                      ' Only the first level below the main folder is visited.
                                      ' Example: three directories, two standard names, and one
                                      ' directory that lacks both gives (3, 2, hoofdmap).
                                      For Each aanwezig In Directory.EnumerateDirectories(hoofdmap)
                                          totaal += 1
                                          For Each naam In submappen
                                              Dim doel As String = Path.Combine(aanwezig, naam)
                                              If Not Directory.Exists(doel) Then
                                                  ontbrekend += 1
                                                  ' CreateDirectory also creates any missing parent
                                                  ' folders, so a standard name containing a backslash
                                                  ' creates the whole nested path.
                                                  If Not alleenTellen Then Directory.CreateDirectory(doel)
                                              End If
                                          Next
                                      Next
                                      Return (totaal, ontbrekend, hoofdmap)
                                  End Function)
        End Function

#End Region

#Region "Programma-opties in TALTENIX.settings"

        ''' <summary>
        ''' Only ErpWaardeAsync and BewaarErpWaardeAsync apply this prefix. The option values read
        ''' and written by LeesAsync and BewaarAsync use the option's Sleutel as it stands.
        ''' </summary>
        Private Shared Function ErpSleutel(sleutel As String) As String
            ' Program keys get this prefix in TALTENIX.settings.
            Return "PrivoNix\" & sleutel
        End Function

        Public Async Function ErpWaardeAsync(sleutel As String) As Task(Of String) Implements IBedrijfsinstellingen.ErpWaardeAsync
            Using conn As SqlConnection = Await _db.OpenAsync()
                Dim w As String = Await conn.ExecuteScalarAsync(Of String)(
                    "SELECT setting_value FROM TALTENIX.settings WHERE setting_key = @k", New With {.k = ErpSleutel(sleutel)})
                ' A missing row and a NULL value both come back as "", the same result as after
                ' saving an empty value.
                Return If(w, "")
            End Using
        End Function

        Public Async Function BewaarErpWaardeAsync(sleutel As String, waarde As String) As Task Implements IBedrijfsinstellingen.BewaarErpWaardeAsync
            Using conn As SqlConnection = Await _db.OpenAsync()
                ' Saving an empty value removes the key instead of storing "", so the table only
                ' holds keys that have a value.
                If String.IsNullOrEmpty(waarde) Then
                    Await conn.ExecuteAsync(
                        "DELETE FROM TALTENIX.settings WHERE setting_key = @k", New With {.k = ErpSleutel(sleutel)})
                Else
                    ' ZetSettingAsync needs a transaction so that its lock lasts until the commit.
                    Using tx As SqlTransaction = conn.BeginTransaction()
                        Await ZetSettingAsync(conn, tx, ErpSleutel(sleutel), waarde)
                        tx.Commit()
                    End Using
                End If
            End Using
        End Function

#End Region

#Region "De waarden"

        ''' <summary>
        ''' The result is keyed by option Id. Every option listed in Bedrijfsopties.Alle for the
        ''' three storage places gets an entry, falling back to its Standaard when nothing is
        ''' stored.
        ''' </summary>
        Public Async Function LeesAsync() As Task(Of Dictionary(Of String, String)) Implements IBedrijfsinstellingen.LeesAsync
            Dim waarden As New Dictionary(Of String, String)
            Using conn As SqlConnection = Await _db.OpenAsync()

                ' [system]: per opslagplaats één rij lezen; NULL = het standaardje
                For Each opslag As Optieopslag In {Optieopslag.Systeem, Optieopslag.Bedrijf}
                    ' The copy gives the lambda below its own variable for the current storage
                    ' place.
                    Dim op As Optieopslag = opslag
                    Dim opties As List(Of Optie) = Bedrijfsopties.Alle.Where(Function(o) o.Opslag = op).ToList()
                    ' The columns are selected in the order of opties, so reader index i belongs
                    ' to opties(i).
                    Dim cols As String = String.Join(", ", opties.Select(Function(o) $"[{o.Sleutel}]"))
                    Using lezer As System.Data.Common.DbDataReader = Await conn.ExecuteReaderAsync($"SELECT TOP (1) {cols} FROM {Tabel(op)}")
                        ' Without a row in [system], heeftRij stays False and every option of that
                        ' storage place gets its default.
                        Dim heeftRij As Boolean = lezer.Read()
                        For i As Integer = 0 To opties.Count - 1
                            waarden(opties(i).Id) = If(heeftRij AndAlso Not lezer.IsDBNull(i), Tekst(lezer.GetValue(i), opties(i).Soort), opties(i).Standaard)
                        Next
                    End Using
                Next

                ' TALTENIX.settings: zonder rij geldt het standaardje
                Dim erpOpties As List(Of Optie) = Bedrijfsopties.Alle.Where(Function(o) o.Opslag = Optieopslag.ErpDatabase).ToList()
                ' Dapper expands the array into an IN list with one parameter per key.
                Dim rijen = Await conn.QueryAsync(Of (setting_key As String, setting_value As String)) _
                         ("SELECT setting_key, ISNULL(setting_value, N'') FROM TALTENIX.settings WHERE setting_key IN @sleutels",
                          New With {.sleutels = erpOpties.Select(Function(o) o.Sleutel).ToArray()})
                ' Keys are compared case-insensitively. If the table holds the same key twice in
                ' different case, only the first row returned is used.
                Dim opgehaald = rijen.GroupBy(Function(x) x.setting_key, StringComparer.OrdinalIgnoreCase) _
                                     .ToDictionary(Function(g) g.Key, Function(g) g.First().setting_value, StringComparer.OrdinalIgnoreCase)
                For Each o As Optie In erpOpties
                    Dim w As String = Nothing
                    ' Stored values are trimmed. An existing row with a NULL value yields "" and
                    ' not the default, because ISNULL turned it into an empty string.
                    waarden(o.Id) = If(opgehaald.TryGetValue(o.Sleutel, w), w.Trim(), o.Standaard)
                Next
            End Using
            Return waarden
        End Function

        Public Async Function BewaarAsync(waarden As IDictionary(Of String, String)) As Task Implements IBedrijfsinstellingen.BewaarAsync
            ' Nothing to save means no connection is opened at all.
            If waarden Is Nothing OrElse waarden.Count = 0 Then Return

            ' De te bewaren: alleen wat in waarden staat, en bekend is
            Dim opties As List(Of Optie) = waarden.Keys.Select(Function(k) Bedrijfsopties.Zoek(k)) _
                                                 .Where(Function(o) o IsNot Nothing).ToList()

            Using conn As SqlConnection = Await _db.OpenAsync()
                Using tx As SqlTransaction = conn.BeginTransaction()

                    ' Kolom-opties: per opslagplaats één UPDATE van de ene rij (zonder rij: melden)
                    For Each opslag As Optieopslag In {Optieopslag.Systeem, Optieopslag.Bedrijf}
                        Dim op As Optieopslag = opslag
                        Dim deel As List(Of Optie) = opties.Where(Function(o) o.Opslag = op).ToList()
                        ' Een catalogus-keuze zonder waarde wordt niet bewaard
                        deel.RemoveAll(Function(o) o.Lijst = "Catalogus" AndAlso Val(If(waarden(o.Id), "")) = 0)
                        If deel.Count = 0 Then Continue For
                        Dim p As New DynamicParameters()
                        Dim sets As New List(Of String)
                        For i As Integer = 0 To deel.Count - 1
                            sets.Add($"[{deel(i).Sleutel}] = @p{i}")
                            ' The parameter names p0, p1 and so on follow the position in deel,
                            ' matching the SET clauses built in the same loop.
                            p.Add("p" & i, Waarde(deel(i), waarden(deel(i).Id)))
                        Next
                        ' Wordt afronden op 2 decimalen aangezet terwijl het uit stond, dan de startdatum vastleggen
                        If op = Optieopslag.Bedrijf Then
                            For Each tbl As String In {"invoice", "delivery"}
                                Dim t As String = tbl
                                Dim afrondOptie As Optie = deel.FirstOrDefault(Function(x) x.Sleutel = $"fl_{t}_roundTo2Decimals")
                                If afrondOptie IsNot Nothing AndAlso CBool(Waarde(afrondOptie, waarden(afrondOptie.Id))) Then
                                    ' In an UPDATE, every SET expression sees the row's values
                                    ' from before the update. The CASE therefore tests the old
                                    ' flag. Old 0 or NULL and new 1 stores today's date. Old 1
                                    ' keeps the date. Switching the flag off adds nothing, so the
                                    ' date stays.
                                    sets.Add($"[dt_{t}_roundTo2Decimals] = CASE WHEN ISNULL([fl_{t}_roundTo2Decimals], 0) = 0 THEN CAST(GETDATE() AS date) ELSE [dt_{t}_roundTo2Decimals] END")
                                End If
                            Next
                        End If
                        sets.Add("ts_modif = GETDATE()") : sets.Add("user_modif = @wie")
                        p.Add("wie", Wie())
                        ' The UPDATE has no WHERE clause and changes every row in the table, which
                        ' holds one row per database.
                        Dim aantal As Integer = Await conn.ExecuteAsync(
                            $"UPDATE {Tabel(op)} SET {String.Join(", ", sets)}", p, tx)
                        ' Throwing before Commit disposes the transaction uncommitted, so changes
                        ' already made for the other storage place are rolled back too.
                        If aantal = 0 Then _
                            Throw New InvalidOperationException(
                                $"Er staat geen rij in [system] van de {If(op = Optieopslag.Systeem, "systeemdatabase", "bedrijfsdatabase")}.")
                    Next

                    ' TALTENIX.settings: alle sleutel-waarde-paren van het programma
                    For Each o In opties.Where(Function(x) x.Opslag = Optieopslag.ErpDatabase)
                        ' Values go through Waarde, so they are stored in the same normalised form
                        ' as column options: "1,50" becomes "1.5", and an emptied number becomes
                        ' DBNull.
                        Dim w As Object = Waarde(o, waarden(o.Id))
                        ' Convert.ToString turns DBNull into an empty string, so an emptied
                        ' numeric option is stored as "" instead of its row being deleted.
                        Dim t As String = If(o.Soort = Optiesoort.JaNee,
                                             If(CBool(w), "1", "0"),
                                             Convert.ToString(w, Inv))
                        Await ZetSettingAsync(conn, tx, o.Sleutel, t)
                    Next
                    tx.Commit()
                End Using

            End Using
        End Function

        ''' <summary>
        ''' Upserts one key inside the caller's transaction. UPDLOCK and HOLDLOCK on the existence
        ''' check hold the key range until the commit, so two sessions saving a new key at the same
        ''' time cannot both take the INSERT branch.
        ''' </summary>
        Private Async Function ZetSettingAsync(conn As SqlConnection, tx As SqlTransaction, sleutel As String, inhoud As String) As Task
            Await conn.ExecuteAsync(
                vbLf & "IF EXISTS (SELECT 1 FROM TALTENIX.settings WITH (UPDLOCK, HOLDLOCK) WHERE setting_key = @sleutel)" & vbLf &
                "    UPDATE TALTENIX.settings SET setting_value = @waarde, ts_modif = GETDATE(), user_modif = @wie WHERE setting_key = @sleutel" & vbLf &
                "ELSE" & vbLf &
                "    INSERT INTO TALTENIX.settings (setting_key, setting_value, ts_crea, user_crea, ts_modif, user_modif) VALUES (@sleutel, @waarde, GETDATE(), @wie, GETDATE(), @wie)",
                New With {.sleutel = sleutel, .waarde = inhoud, .wie = Wie()}, tx)
        End Function

#End Region

#Region "BTW-tarieven (vat_code)"

        ''' <summary>
        ''' Sorted by country, then percentage, then start date, with id breaking ties. NULL country
        ''' and percentage come back as 0.
        ''' </summary>
        Public Async Function BtwTarievenAsync() As Task(Of List(Of BtwTariefFiche)) Implements IBedrijfsinstellingen.BtwTarievenAsync
            Using conn As SqlConnection = Await _db.OpenAsync()
                Dim rijen As IEnumerable(Of BtwTariefFiche) = Await conn.QueryAsync(Of BtwTariefFiche)(
                    vbLf & "SELECT id AS Id, ISNULL(country, 0) AS Land, ISNULL(percentage, 0) AS Percentage," & vbLf &
                    "       date_valid_from AS Van, date_valid_until AS Tot" & vbLf &
                    "FROM " & _db.SchemaPrefix & "vat_code ORDER BY country, percentage, date_valid_from, id")
                Return rijen.ToList()
            End Using
        End Function

        ''' <summary>
        ''' Bewaart een tarief en geeft de (nieuwe) id terug.
        ''' </summary>
        Public Async Function BewaarBtwTariefAsync(t As BtwTariefFiche) As Task(Of Integer) Implements IBedrijfsinstellingen.BewaarBtwTariefAsync
            ' The checks run before a connection is opened. Only dates are compared, so the time
            ' of day in Van and Tot is ignored.
            If t Is Nothing Then Throw New ArgumentNullException(NameOf(t))
            If t.Land <= 0 Then Throw New InvalidOperationException(Vt("Kies een land."))
            If Double.IsNaN(t.Percentage) OrElse t.Percentage < 0 OrElse t.Percentage > 100 Then _
                Throw New InvalidOperationException(Vt("Het percentage moet tussen 0 en 100 liggen."))
            If t.Van.Date > t.Tot.Date Then Throw New InvalidOperationException(Vt("De datum 'van' ligt na de datum 'tot'."))

            ' Hetzelfde percentage voor hetzelfde land mag in de tijd niet overlappen.
            Dim p = New With {.id = t.Id, .land = t.Land, .pct = Math.Round(t.Percentage, 4),
                              .van = t.Van.Date, .tot = t.Tot.Date, .wie = If(Wie().Length > 15, Wie().Substring(0, 15), Wie())}
            Using conn As SqlConnection = Await _db.OpenAsync()
                ' Serializable isolation together with the lock hints keeps the matching key range
                ' locked, so no other session can insert an overlapping rate between this check
                ' and the INSERT.
                Using tx As SqlTransaction = conn.BeginTransaction(System.Data.IsolationLevel.Serializable)
                    ' Both bounds are inclusive. A rate running from day 1 to day 10 conflicts
                    ' with a new one starting on day 10, but not with one starting on day 11. The
                    ' 0.0001 tolerance treats 21 and 21.00005 as the same percentage.
                    Dim elders As BtwTariefFiche = Await conn.QueryFirstOrDefaultAsync(Of BtwTariefFiche)(
                        vbLf & "SELECT TOP (1) id AS Id, ISNULL(country, 0) AS Land, ISNULL(percentage, 0) AS Percentage, date_valid_from AS Van, date_valid_until AS Tot" & vbLf &
                        "FROM " & _db.SchemaPrefix & "vat_code WITH (UPDLOCK, HOLDLOCK)" & vbLf &
                        "WHERE country = @land AND ABS(ISNULL(percentage, 0) - @pct) < 0.0001 AND id <> @id" & vbLf &
                        "  AND date_valid_from <= @tot AND date_valid_until >= @van" & vbLf &
                        "ORDER BY id", p, tx)
                    ' Disposing the transaction without Commit releases the locks.
                    If elders IsNot Nothing Then _
                        Throw New InvalidOperationException(VtF(
                            $"Er is al een tarief van {elders.Percentage.ToString("0.####", System.Globalization.CultureInfo.CurrentCulture)} % voor dit land in die periode (nr {elders.Id}, {elders.Van:dd/MM/yyyy} – {elders.Tot:dd/MM/yyyy}). Pas dat tarief aan of laat de periodes niet overlappen."))

                    Dim id As Integer
                    ' Id 0 means a new rate. The overlap check above then excluded only id 0, so
                    ' every existing rate was compared.
                    If t.Id = 0 Then
                        ' The new id is MAX(id) + 1, or 1 for an empty table, computed under the
                        ' same transaction and locks as the overlap check.
                        id = Await conn.ExecuteScalarAsync(Of Integer)(
                            vbLf & "DECLARE @nieuw smallint = ISNULL((SELECT MAX(id) FROM " & _db.SchemaPrefix & "vat_code WITH (UPDLOCK, HOLDLOCK)), 0) + 1;" & vbLf &
                            "INSERT INTO " & _db.SchemaPrefix & "vat_code (id, country, percentage, date_valid_from, date_valid_until, ts_crea, user_crea, ts_modif, user_modif)" & vbLf &
                            "VALUES (@nieuw, @land, @pct, @van, @tot, GETDATE(), @wie, GETDATE(), @wie);" & vbLf &
                            "SELECT @nieuw;", p, tx)
                    Else
                        Dim rijen As Integer = Await conn.ExecuteAsync(
                            vbLf & "UPDATE " & _db.SchemaPrefix & "vat_code SET country = @land, percentage = @pct, date_valid_from = @van, date_valid_until = @tot, ts_modif = GETDATE(), user_modif = @wie" & vbLf &
                            "WHERE id = @id", p, tx)
                        ' Zero rows changed means the id no longer exists. The exception skips
                        ' Commit, so nothing is saved.
                        If rijen = 0 Then Throw New InvalidOperationException(Vt("Dit tarief bestaat niet meer (intussen verwijderd?)."))
                        id = t.Id
                    End If
                    tx.Commit()
                    Return id
                End Using
            End Using
        End Function

        ''' <summary>
        ''' Welke onderdelen verwijzen naar dit tarief (leeg = niet: mag worden verwijderd). De mogelijke
        ''' verwijzingen staan in <c>BtwGebruik</c>.
        ''' </summary>
        Public Async Function BtwTariefGebruikAsync(id As Integer) As Task(Of List(Of String)) Implements IBedrijfsinstellingen.BtwTariefGebruikAsync
            Using conn As SqlConnection = Await _db.OpenAsync()
                ' No transaction is passed, so the answer reflects the moment of the query only.
                Return Await BtwGebruikAsync(conn, Nothing, id)
            End Using
        End Function


        ''' <summary>
        ''' Welke onderdelen, binnen de transactie, verwijzen naar dit tarief.
        ''' </summary>
        Private Async Function BtwGebruikAsync(conn As SqlConnection, tx As SqlTransaction, id As Integer) As Task(Of List(Of String))
            ' Returns descriptions, each at most once, in the order of BtwGebruik, preceded by the
            ' settings entry when [system] refers to the rate.
            Dim gevonden As New List(Of String)
            ' Het standaard btw-tarief in [system]
            Dim instellingen As Integer = Await conn.ExecuteScalarAsync(Of Integer)(
                "SELECT COUNT(*) FROM " & _db.SchemaPrefix & "[system] WHERE vat_code = @id", New With {.id = id}, tx)
            If instellingen > 0 Then gevonden.Add("de bedrijfsinstellingen (standaard btw-tarief)")
            ' Enkel de kolommen uit BtwGebruik die in deze databank echt bestaan, komen in de query
            Dim kolommen As IEnumerable(Of (String, String)) = Await conn.QueryAsync(Of (String, String))(
                "SELECT TABLE_NAME, COLUMN_NAME FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_SCHEMA = N'TALTENIX'", Nothing, tx)
            ' Names are lowercased before lookup, so the table and column names in BtwGebruik must
            ' be written in lowercase or they never match. Only columns in the TALTENIX schema are
            ' considered.
            Dim aanwezig As HashSet(Of (String, String)) = kolommen.Select(Function(x) (x.Item1.ToLowerInvariant(), x.Item2.ToLowerInvariant())).ToHashSet()
            ' Each arm of the UNION ALL returns its description only when at least one row uses
            ' the id. EXISTS stops at the first match.
            Dim queries As List(Of String) = (BtwGebruik.Where(Function(b) aanwezig.Contains((b.Item1, b.Item2))) _
                                                        .Select(Function(b) $"SELECT N'{b.Item3}' AS Wat WHERE EXISTS (SELECT 1 FROM TALTENIX.[{b.Item1}] WHERE [{b.Item2}] = @id)")).ToList()
            If queries.Count > 0 Then
                ' All checks run as one batch with a 180-second timeout, because they scan many
                ' document tables.
                Dim gebruikt As HashSet(Of String) = (Await conn.QueryAsync(Of String)(String.Join(vbLf & "UNION ALL" & vbLf, queries), New With {.id = id}, tx, commandTimeout:=180)).ToHashSet()
                ' Several tables share one description ("offertes", "facturen" and others), so the
                ' names are deduplicated here in the order of BtwGebruik.
                For Each wat As String In BtwGebruik.Select(Function(b) b.Item3).Distinct()
                    If gebruikt.Contains(wat) Then gevonden.Add(wat)
                Next
            End If
            Return gevonden
        End Function

        ''' <summary>
        ''' Verwijdert een tarief, enkel als het nergens meer gebruikt wordt; anders meldt het waar.
        ''' </summary>
        Public Async Function VerwijderBtwTariefAsync(id As Integer) As Task Implements IBedrijfsinstellingen.VerwijderBtwTariefAsync
            Using conn As SqlConnection = Await _db.OpenAsync()
                ' The usage check and the DELETE run on the same connection without a transaction.
                Dim gebruikt As List(Of String) = Await BtwGebruikAsync(conn, Nothing, id)
                If gebruikt.Count > 0 Then _
                    Throw New InvalidOperationException(Vt("Dit tarief wordt nog gebruikt in ") & String.Join(", ", gebruikt.Select(Function(g) Vt(g))) & ". " & Vt("Geldt het niet meer, zet dan de datum 'tot' op de laatste dag dat het gold."))
                Await conn.ExecuteAsync($"DELETE FROM {_db.SchemaPrefix}vat_code WHERE id = @id", New With {.id = id})
            End Using
        End Function

#End Region

#Region "De bedrijfsactiviteiten (TALTENIX.activities)"

        Public Async Function ActiviteitenAsync() As Task(Of List(Of Bedrijfsactiviteit)) Implements IBedrijfsinstellingen.ActiviteitenAsync
            Using conn As SqlConnection = Await _db.OpenAsync()
                ' Sorted by id. A NULL activity becomes "" and a NULL employee becomes 0.
                Dim rijen As IEnumerable(Of Bedrijfsactiviteit) = Await conn.QueryAsync(Of Bedrijfsactiviteit)(
                    "SELECT id AS Id, ISNULL(activity, N'') AS Activiteit, ISNULL(employee_id, 0) AS GebruikerId FROM TALTENIX.activities ORDER BY id")
                Return rijen.ToList()
            End Using
        End Function

        ''' <summary>
        ''' Bewaart een activiteit en geeft de (nieuwe) id terug.
        ''' </summary>
        Public Async Function BewaarActiviteitAsync(a As Bedrijfsactiviteit) As Task(Of Integer) Implements IBedrijfsinstellingen.BewaarActiviteitAsync
            If a Is Nothing Then Throw New ArgumentNullException(NameOf(a))
            ' The text is trimmed, and Nothing is stored as an empty string.
            Dim activiteitTekst As String = If(a.Activiteit, "").Trim()
            Using conn As SqlConnection = Await _db.OpenAsync()
                ' An id above 0 means an existing row. If the row has since been deleted, the
                ' UPDATE changes nothing and the id is still returned.
                If a.Id > 0 Then
                    Await conn.ExecuteAsync(
                        "UPDATE TALTENIX.activities SET activity = @tekst, employee_id = @GebruikerId, ts_modif = GETDATE(), user_modif = @wie WHERE id = @Id",
                        New With {.tekst = activiteitTekst, .GebruikerId = a.GebruikerId, .Id = a.Id, .wie = Wie()})
                    Return a.Id
                Else
                    ' Same MAX + 1 scheme under UPDLOCK and HOLDLOCK as for subfolders, declared
                    ' smallint here.
                    Return Await conn.ExecuteScalarAsync(Of Integer)(
                        vbLf & "SET XACT_ABORT ON; BEGIN TRANSACTION;" & vbLf &
                        "DECLARE @id smallint = (SELECT ISNULL(MAX(id), 0) + 1 FROM TALTENIX.activities WITH (UPDLOCK, HOLDLOCK));" & vbLf &
                        "INSERT INTO TALTENIX.activities (id, activity, employee_id, ts_crea, user_crea, ts_modif, user_modif) VALUES (@id, @tekst, @GebruikerId, GETDATE(), @wie, GETDATE(), @wie);" & vbLf &
                        "COMMIT TRANSACTION;" & vbLf &
                        "SELECT @id;",
                        New With {.tekst = activiteitTekst, .GebruikerId = a.GebruikerId, .wie = Wie()})
                End If
            End Using
        End Function

        Public Async Function VerwijderActiviteitAsync(id As Integer) As Task Implements IBedrijfsinstellingen.VerwijderActiviteitAsync
            Using conn As SqlConnection = Await _db.OpenAsync()
                ' Deleting an unknown id changes no rows and raises no error.
                Await conn.ExecuteAsync("DELETE FROM TALTENIX.activities WHERE id = @id", New With {.id = id})
            End Using
        End Function

#End Region

#Region "De gebruikers ([user])"

        ' Als keuzelijst, met bovenaan '(niemand)'.
        Public Async Function GebruikersAsync() As Task(Of List(Of Optiekeuze)) Implements IBedrijfsinstellingen.GebruikersAsync
            Using conn As SqlConnection = Await _db.OpenAsync()
                ' The display text is the name, falling back to the login when the name is NULL,
                ' with spaces trimmed. The sort is by name, so users without a name sort first.
                Dim gebruikers As IEnumerable(Of Optiekeuze) = Await conn.QueryAsync(Of Optiekeuze)(
                    $"SELECT id AS Waarde, LTRIM(RTRIM(ISNULL(name, login))) AS Tekst FROM {_db.SchemaPrefix}[user] ORDER BY name")
                Dim lijst As List(Of Optiekeuze) = gebruikers.ToList()
                ' Value 0 stands for no user, matching the 0 that ActiviteitenAsync returns for a
                ' NULL employee.
                lijst.Insert(0, New Optiekeuze With {.Waarde = 0, .Tekst = "(niemand)"})
                Return lijst
            End Using
        End Function

#End Region

#Region "Keuzelijsten"

        ' Een query per keuzelijst, samen in één GridReader; elk met een eigen titel.
        Public Async Function KeuzelijstenAsync() As Task(Of Dictionary(Of String, List(Of Optiekeuze))) Implements IBedrijfsinstellingen.KeuzelijstenAsync

            ' The batch holds one SELECT per entry of titels, in the same order. Adding, removing
            ' or moving a query means changing titels at the same place. Only the first list sorts
            ' values 10 and below ahead of the rest, then by text. The rate list keeps only rates
            ' of the first [system] row's country (1 when NULL) that are valid today, treating a
            ' missing from or until date as open.
            Dim q As String = $"
SELECT value AS Waarde, LTRIM(RTRIM(descr_l1)) AS Tekst FROM {_db.SchemaPrefix}code WHERE code = 6 AND ISNULL(descr_l1, N'') <> N'' ORDER BY CASE WHEN value <= 10 THEN 0 ELSE 1 END, descr_l1;
SELECT value AS Waarde, LTRIM(RTRIM(descr_l1)) AS Tekst FROM {_db.SchemaPrefix}code WHERE code = 4 AND ISNULL(descr_l1, N'') <> N'' ORDER BY value;
SELECT value AS Waarde, LTRIM(RTRIM(descr_l1)) AS Tekst FROM {_db.SchemaPrefix}code WHERE code = 2 AND ISNULL(descr_l1, N'') <> N'' ORDER BY value;
SELECT value AS Waarde, LTRIM(RTRIM(descr_l1)) AS Tekst FROM {_db.SchemaPrefix}code WHERE code = 14 AND ISNULL(descr_l1, N'') <> N'' ORDER BY value;
SELECT value AS Waarde, LTRIM(RTRIM(descr_l1)) AS Tekst FROM {_db.SchemaPrefix}code WHERE code = 23 AND ISNULL(descr_l1, N'') <> N'' ORDER BY value;
SELECT value AS Waarde, LTRIM(RTRIM(descr_l1)) AS Tekst FROM {_db.SchemaPrefix}code WHERE code = 45 AND ISNULL(descr_l1, N'') <> N'' ORDER BY value;
SELECT id AS Waarde, LTRIM(RTRIM(descr_l1)) AS Tekst FROM {_db.SchemaPrefix}vat_type WHERE ISNULL(descr_l1, N'') <> N'' ORDER BY id;
SELECT v.id AS Waarde, FORMAT(v.percentage, N'0.##', 'nl-BE') + N' %' AS Tekst
FROM {_db.SchemaPrefix}vat_code AS v
WHERE v.country = (SELECT TOP (1) ISNULL(country, 1) FROM {_db.SchemaPrefix}[system]) AND CAST(GETDATE() AS date) BETWEEN ISNULL(v.date_valid_from, '19000101') AND ISNULL(v.date_valid_until, '29991231')
ORDER BY v.percentage, v.id;
SELECT id AS Waarde, LTRIM(RTRIM(ISNULL(call_id, N'') + N' ' + ISNULL(descr_l1, N''))) AS Tekst FROM TALTENIX.labor ORDER BY call_id;
SELECT id AS Waarde, LTRIM(RTRIM(ISNULL(descr_l1, call_id))) AS Tekst FROM TALTENIX.catalog ORDER BY descr_l1;"
            ' The GridReader returns result sets in batch order, so titels(i) names the i-th
            ' SELECT.
            Dim titels As String() = {"Land", "Taal", "Munt", "Prijsbepaling", "Betalingstermijn", "Kortinggroep", "BtwType", "BtwCode", "Arbeid", "Catalogus"}
            Dim lijsten As New Dictionary(Of String, List(Of Optiekeuze))
            Using conn As SqlConnection = Await _db.OpenAsync
                Using gr As Dapper.SqlMapper.GridReader = Await conn.QueryMultipleAsync(q)
                    ' Each result set must be read in turn before the reader and the connection
                    ' are disposed. True asks Dapper for a buffered list.
                    For Each t As String In titels : lijsten(t) = (Await gr.ReadAsync(Of Optiekeuze)(True)).ToList() : Next
                End Using
            End Using
            For Each o In lijsten("Taal")
                ' Language names get one leading capital and lower case after it: "NEDERLANDS"
                ' becomes "Nederlands".
                If o.Tekst <> "" Then o.Tekst = Char.ToUpper(o.Tekst(0)) & o.Tekst.Substring(1).ToLower()
            Next
            ' Value 0 means no choice. BewaarAsync treats a 0 the same way for options whose Lijst
            ' is "Catalogus".
            lijsten("Kortinggroep").Insert(0, New Optiekeuze() With {.Waarde = 0, .Tekst = "(geen)"})
            lijsten("Arbeid").Insert(0, New Optiekeuze() With {.Waarde = 0, .Tekst = "(geen)"})
            Return lijsten

        End Function

#End Region

    End Class

End Namespace
