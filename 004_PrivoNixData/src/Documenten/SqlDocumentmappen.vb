' Works out where a record's documents belong on disk, creates those folders, and stores outgoing
' documents there automatically, reading its SQL Server tables through Dapper on every call.
' MapAsync builds a record folder from four parts: the main folder column of the system table, an
' expanded environment variable, the optional HoofdmapVervangen override, and a per-kind folder
' name. StandaardAsync adds the configured subfolder tree, and AanmakenAsync creates the folders
' from the result. Storage rules live in the settings table as "plaats|submap" values under a
' fixed key prefix. AutomatischBewarenMetUitlegAsync reads those rules, looks up the document's
' dossier, project and relation, then tries candidate folders through MapAsync in order and writes
' the file under a name that is not yet taken. The only instance state is the database object and
' the override callback; every method opens and disposes its own connection.
Imports System.IO
Imports Dapper
Imports PrivoNix.Documenten

Namespace Documenten

    ''' <summary>Documentmappen uit <c>TaltenixDatabase</c>: de hoofdmap per mapsoort, de mapnaam per record, de standaardmappen per soort en de bewaarregels. Leest alles opnieuw bij elke aanvraag: een wijziging in de tabellen of paden is meteen zichtbaar.</summary>
    Public Class SqlDocumentmappen
        Implements PrivoNix.Documenten.IDocumentmappen

        ''' <summary>
        ''' Source of every connection, the schema prefix used for the system table, and the user
        ''' name written to the audit columns; each method opens a fresh connection from it inside a
        ''' Using block.
        ''' </summary>
        Private ReadOnly _db As TaltenixDatabase
        Public Sub New(db As TaltenixDatabase)
            _db = db
        End Sub

        ''' <summary>Vervangt desgewenst de ingestelde hoofdmap van een mapsoort (mapsoort en pad in, nieuw pad uit).</summary>
        Public Property HoofdmapVervangen As Func(Of PrivoNix.Documenten.Mapsoort, String, String)

        ''' <summary>Enkelvoud van een mapsoort, zoals gebruikt in meldingen (<c>geen project op dit document</c>); voor een soort zonder eigen enkelvoud via <c>Naam</c>.</summary>
        Private Shared Function Enkelvoud(soort As PrivoNix.Documenten.Mapsoort) As String
            ' Singular noun used in the reasons built by AutomatischBewarenMetUitlegAsync;
            ' Relaties is worded as "klant" because that is how the fallback is phrased to the
            ' user.
            Select Case soort
                Case PrivoNix.Documenten.Mapsoort.Dossiers : Return "dossier"
                Case PrivoNix.Documenten.Mapsoort.Projecten : Return "project"
                Case PrivoNix.Documenten.Mapsoort.Relaties : Return "klant"
                Case PrivoNix.Documenten.Mapsoort.Werkbonnen : Return "werkbon"
                Case Else : Return Naam(soort)
            End Select
        End Function

        ''' <summary>Naam van de brontabel van een document (met blokhaken waar nodig).</summary>
        Private Shared Function Bronnentabel(bron As PrivoNix.Documenten.Bewaarbron) As String
            ' The returned name is interpolated straight into the lookup query of
            ' AutomatischBewarenMetUitlegAsync, so it must stay a literal from this list; "order"
            ' is bracketed because ORDER is a reserved word in SQL Server, and every unlisted
            ' source, including Werkbon, falls through to the workdoc table.
            Select Case bron
                Case PrivoNix.Documenten.Bewaarbron.Offerte : Return "estimate"
                Case PrivoNix.Documenten.Bewaarbron.Verkoopoffertes : Return "sales_estimate"
                Case PrivoNix.Documenten.Bewaarbron.Verkoopfacturen : Return "invoice"
                Case PrivoNix.Documenten.Bewaarbron.Bestelling : Return "[order]"
                Case PrivoNix.Documenten.Bewaarbron.Klantbestellingen : Return "order_customer"
                Case PrivoNix.Documenten.Bewaarbron.Onderhoud : Return "delivery"
                Case Else : Return "workdoc"
            End Select
        End Function

        ''' <summary>Dezelfde bestandsnaam, tenzij die al bestaat (dan <c> (2)</c>, <c> (3)</c>, tot de eerste vrije).</summary>
        Private Shared Function VrijeNaam(pad As String) As String
            ' Returns the requested path unchanged when nothing is there, so the common case costs
            ' one existence check.
            If Not File.Exists(pad) Then Return pad

            Dim map = Path.GetDirectoryName(pad)
            Dim naam = Path.GetFileNameWithoutExtension(pad)
            Dim extensie = Path.GetExtension(pad)

            ' Tries numbered variants in order; for example, if "a.pdf" and "a (2).pdf" exist, the
            ' result is "a (3).pdf".
            For i = 2 To 999
                Dim kandidaat = Path.Combine(map, $"{naam} ({i}){extensie}")

                If Not File.Exists(kandidaat) Then Return kandidaat
            Next

            ' Reached only when numbers 2 through 999 are all taken; a GUID in "N" format (32 hex
            ' digits, no dashes) makes the name unique without further checks.
            Return Path.Combine(map, $"{naam} ({Guid.NewGuid():N}){extensie}")
        End Function

        ''' <summary>Kolomnaam in tabel <c>system</c> (<c>archive_path</c>...) met de hoofdmap van een mapsoort.</summary>
        Friend Shared Function Hoofdmapkolom(soort As PrivoNix.Documenten.Mapsoort) As String
            ' The returned column name is interpolated into the query in MapAsync, and an empty
            ' result makes MapAsync stop with a reason instead of querying.
            Select Case soort
                Case PrivoNix.Documenten.Mapsoort.Dossiers : Return "archive_path"
                Case PrivoNix.Documenten.Mapsoort.Relaties : Return "relation_path"
                Case PrivoNix.Documenten.Mapsoort.Projecten : Return "project_path"
                Case PrivoNix.Documenten.Mapsoort.Werkbonnen : Return "workdoc_path"
                Case PrivoNix.Documenten.Mapsoort.Werknemers : Return "employee_path"
                Case PrivoNix.Documenten.Mapsoort.Onderhoud : Return "maintenance_path"
                Case PrivoNix.Documenten.Mapsoort.Materieel : Return "equipment_path"
                Case Else : Return ""
            End Select
        End Function

        ''' <summary>
        ''' Plural, lowercase name of a folder kind, used in the "main folder not set" messages;
        ''' unlisted kinds fall back to the enum name in lowercase.
        ''' </summary>
        Private Shared Function Naam(soort As PrivoNix.Documenten.Mapsoort) As String
            Select Case soort
                Case PrivoNix.Documenten.Mapsoort.Dossiers : Return "dossiers"
                Case PrivoNix.Documenten.Mapsoort.Relaties : Return "relaties"
                Case PrivoNix.Documenten.Mapsoort.Projecten : Return "projecten"
                Case PrivoNix.Documenten.Mapsoort.Werkbonnen : Return "werkbonnen"
                Case PrivoNix.Documenten.Mapsoort.Werknemers : Return "werknemers"
                Case PrivoNix.Documenten.Mapsoort.Onderhoud : Return "onderhoudscontracten"
                Case PrivoNix.Documenten.Mapsoort.Materieel : Return "materieel"
                Case Else : Return soort.ToString.ToLowerInvariant
            End Select
        End Function

        ''' <summary>Naam van de tabel met standaardmappen in het schema <c>TALTENIX</c>, of lege tekst als de mapsoort er geen heeft.</summary>
        Friend Shared Function Tabel(soort As PrivoNix.Documenten.Mapsoort) As String
            ' StandaardAsync interpolates this name into its SQL and returns an empty list when it
            ' is empty, so kinds without a table get no standard subfolders.
            Select Case soort
                Case PrivoNix.Documenten.Mapsoort.Dossiers : Return "dossier_paths"
                Case PrivoNix.Documenten.Mapsoort.Relaties : Return "relation_paths"
                Case PrivoNix.Documenten.Mapsoort.Projecten : Return "project_paths"
                Case PrivoNix.Documenten.Mapsoort.Werkbonnen : Return "workdoc_paths"
                Case PrivoNix.Documenten.Mapsoort.Werknemers : Return "employee_paths"
                Case PrivoNix.Documenten.Mapsoort.Onderhoud : Return "maintenance_paths"
                Case PrivoNix.Documenten.Mapsoort.Materieel : Return "equipment_paths"
                Case Else : Return ""
            End Select
        End Function

        ''' <summary>
        ''' Expands only the first %NAME% pair in a path, for example "%DATA%\Archief" with DATA set
        ''' to "D:\Bestanden" becomes "D:\Bestanden\Archief"; a path without two percent signs is
        ''' returned unchanged, and an unset variable contributes an empty string through the
        ''' concatenation.
        ''' </summary>
        Public Shared Function Variabele(pad As String) As String
            Dim v1 = pad.IndexOf("%"c)
            If v1 < 0 Then Return pad

            Dim v2 = pad.IndexOf("%"c, v1 + 1)
            If v2 < 0 Then Return pad

            Dim naam = pad.Substring(v1 + 1, v2 - v1 - 1)
            Return pad.Substring(0, v1) & Environment.GetEnvironmentVariable(naam) & pad.Substring(v2 + 1)
        End Function

        ''' <summary>
        ''' Ensures a trailing separator so MapAsync can append the folder name by plain
        ''' concatenation; either slash counts as already present.
        ''' </summary>
        Private Shared Function MetSlash(p As String) As String
            If Not p.EndsWith("\") AndAlso Not p.EndsWith("/") Then Return p & Path.DirectorySeparatorChar
            Return p
        End Function

        ''' <summary>Geldige mapnaam (zonder illegale tekens, geknipte spaties en geen puntje aan het eind).</summary>
        Private Shared Function Geldig(s As String) As String
            ' The backslash is removed from the forbidden set so that a name may still contain
            ' subfolders; the set is rebuilt on each call.
            Dim verboden = Path.GetInvalidFileNameChars.Where(Function(c) c <> "\"c).ToHashSet
            ' Each forbidden character becomes "_", each backslash becomes the platform separator,
            ' and then surrounding spaces and trailing dots are removed; for example "Bouw\Fase
            ' 1." becomes "Bouw", a separator, and "Fase 1".
            Return New String(s.Select(Function(c) If(verboden.Contains(c), "_"c, If(c = "\"c, Path.DirectorySeparatorChar, c))).ToArray).Trim.TrimEnd("."c)
        End Function

        ''' <summary>
        ''' Dapper fills these properties by the column aliases in ProjectveldenAsync, so a renamed
        ''' alias there leaves the matching property at its default.
        ''' </summary>
        Private Class ProjectRij
            Public Property Id As String = ""
            Public Property Descr As String = ""
            Public Property Datum As Date?
            Public Property Dossier As String = ""
            Public Property DossierNaam As String = ""
            Public Property Ref As String = ""
            Public Property RefKlant As String = ""
            Public Property Projectleider As String = ""
            Public Property Werfleider As String = ""
            Public Property Klant As String = ""
            Public Property Titel As String = ""
            Public Property Straat As String = ""
            Public Property Postcode As String = ""
            Public Property Gemeente As String = ""
            Public Property Tel As String = ""
            Public Property Fax As String = ""
            Public Property Btw As String = ""
        End Class

        ''' <summary>
        ''' Target of the WerknemerveldenAsync query; the dates stay nullable so that missing or
        ''' placeholder dates can be rendered as empty text.
        ''' </summary>
        Private Class WerknemerRij
            Public Property Id As String = ""
            Public Property Code As String = ""
            Public Property Naam As String = ""
            Public Property Straat As String = ""
            Public Property Postcode As String = ""
            Public Property Gemeente As String = ""
            Public Property Email As String = ""
            Public Property Tel As String = ""
            Public Property Gsm As String = ""
            Public Property Functie As String = ""
            Public Property Personeelsnummer As String = ""
            Public Property InDienst As Date?
            Public Property UitDienst As Date?
        End Class

        ''' <summary>
        ''' Target of the RelatieveldenAsync query; property names match the English column aliases
        ''' used there.
        ''' </summary>
        Private Class RelatieRij
            Public Property Id As String = ""
            Public Property Title As String = ""
            Public Property Name As String = ""
            Public Property Street As String = ""
            Public Property Zipcode As String = ""
            Public Property City As String = ""
            Public Property Tel1 As String = ""
            Public Property Tel2 As String = ""
            Public Property Mobile As String = ""
            Public Property Fax As String = ""
            Public Property Email As String = ""
            Public Property Internet As String = ""
            Public Property Vat As String = ""
            Public Property Rpr As String = ""
            Public Property Remark As String = ""
        End Class

        ''' <summary>
        ''' Target of the DossierveldenAsync query; P1 to P5 carry the five free parameter columns.
        ''' </summary>
        Private Class DossierRij
            Public Property Id As String = ""
            Public Property Descr As String = ""
            Public Property Subject As String = ""
            Public Property Datum As Date?
            Public Property Start As Date?
            Public Property Tender As Date?
            Public Property Designer As String = ""
            Public Property P1 As String = ""
            Public Property P2 As String = ""
            Public Property P3 As String = ""
            Public Property P4 As String = ""
            Public Property P5 As String = ""
        End Class

        ''' <summary>
        ''' A settings key is this prefix plus a rule's Sleutel, for example
        ''' "PrivoNix\Bewaren\VerstuurdeFacturen".
        ''' </summary>
        Private Const Voorvoegsel As String = "PrivoNix\Bewaren\"

        ' sleutel, titel, mogelijk
        Private Shared ReadOnly Regels As (String, String, PrivoNix.Documenten.Bewaarplaats())() = {
            ("VerstuurdeOffertes", "Verstuurde offertes en orderbevestigingen", {Bewaarplaats.DossierVanDocument, Bewaarplaats.VerzamelmapVanDocument}),
            ("VerstuurdeFacturen", "Verstuurde facturen", {Bewaarplaats.DossierVanDocument, Bewaarplaats.VerzamelmapVanDocument}),
            ("VerstuurdeBestelbonnen", "Verstuurde bestelbonnen", {Bewaarplaats.DossierVanDocument, Bewaarplaats.VerzamelmapVanDocument}),
            ("VerstuurdeWerkbonnen", "Verstuurde werkbonnen", {Bewaarplaats.DocumentOfDossier, Bewaarplaats.DossierVanDocument, Bewaarplaats.VerzamelmapVanDocument}),
            ("VerstuurdeLeveringsbonnen", "Verstuurde leveringsbonnen", {Bewaarplaats.DossierVanDocument, Bewaarplaats.VerzamelmapVanDocument}),
            ("VerstuurdeOrderbevestigingen", "Verstuurde orderbevestigingen (intracursus)", {Bewaarplaats.DossierVanDocument, Bewaarplaats.VerzamelmapVanDocument}),
            ("Orderbevestigingen", "Ontvangen orderbevestigingen", {Bewaarplaats.DossierVanDocument, Bewaarplaats.VerzamelmapVanDocument}),
            ("GetekendeOffertes", "Getekende offertes", {Bewaarplaats.DossierVanDocument, Bewaarplaats.VerzamelmapVanDocument})
        }

        ''' <summary>Alle vaste koppelingen tussen een bronreferentie en een <c>Bewaarplaats</c>, met de huidige keuze uit <c>settings</c> (zonder opgeslagen keuze de standaard).</summary>
        Public Async Function BewaarregelsAsync() As Task(Of List(Of PrivoNix.Documenten.Bewaarregel)) Implements PrivoNix.Documenten.IDocumentmappen.BewaarregelsAsync
            ' The connection is only held long enough to read the stored values; the rules
            ' themselves come from the fixed Regels list.
            Dim conn = Await _db.OpenAsync
            Dim huidig As Dictionary(Of String, String)

            Using conn
                ' Loads every setting under the prefix and strips the prefix from the key, so the
                ' dictionary is keyed by rule key and matched case-insensitively; two stored keys
                ' that differ only in case would make ToDictionary throw.
                huidig = (Await conn.QueryAsync(Of (String, String))(
                    "SELECT setting_key, ISNULL(setting_value, N'') FROM TALTENIX.settings WHERE setting_key LIKE @v",
                    New With {.v = Voorvoegsel & "%"})).
                    ToDictionary(Function(x) x.Item1.Substring(Voorvoegsel.Length), Function(x) x.Item2, StringComparer.OrdinalIgnoreCase)
            End Using

            Dim lijst As New List(Of PrivoNix.Documenten.Bewaarregel)

            ' Settings keys that match no entry in Regels are ignored, and the returned list keeps
            ' the order of Regels.
            For Each r In Regels
                Dim br As New PrivoNix.Documenten.Bewaarregel With {
                    .Sleutel = r.Item1, .Titel = r.Item2, .Mogelijk = r.Item3.ToList
                }
                Dim stand As String = Nothing

                If huidig.TryGetValue(r.Item1, stand) Then
                    ' A stored value such as "2|Offertes" splits into place "2" and subfolder
                    ' "Offertes"; a value without "|" sets only the place.
                    Dim delen = stand.Split("|"c)

                    Dim plaats As Integer
                    ' A non-numeric or undefined place number leaves Plaats at the value
                    ' Bewaarregel starts with, so a corrupt setting falls back to the default.
                    If Integer.TryParse(delen(0), plaats) AndAlso [Enum].IsDefined(GetType(Bewaarplaats), plaats) Then
                        br.Plaats = CType(plaats, Bewaarplaats)
                    End If

                    If delen.Length > 1 Then br.Submap = delen(1)
                End If

                lijst.Add(br)
            Next

            Return lijst
        End Function

        ''' <summary>Slaat de bewaarregels op als <c>plaats|submap</c> in <c>settings</c>.</summary>
        Public Async Function BewaarBewaarregelsAsync(regels As IEnumerable(Of PrivoNix.Documenten.Bewaarregel)) As Task Implements PrivoNix.Documenten.IDocumentmappen.BewaarBewaarregelsAsync
            Dim conn = Await _db.OpenAsync

            Using conn
                ' All rules are written in one transaction, so either every rule is saved or none
                ' is.
                Using tx = conn.BeginTransaction
                    For Each r In regels
                        ' Leading backslashes and slashes are trimmed because Path.Combine at 348
                        ' would treat "\x" or "/x" as rooted and drop the record folder. Example:
                        ' " \Offertes\ " is stored as "Offertes".
                        Dim sub1 = If(r.Submap, "").Trim.Trim("\"c, "/"c)
                        ' Rejects invalid path characters, ":" and "..", so a subfolder cannot
                        ' name a drive or climb out of the record folder; the exception leaves the
                        ' loop before Commit, and disposing the uncommitted transaction discards
                        ' rules already written in this call.
                        If sub1.IndexOfAny(Path.GetInvalidPathChars) >= 0 OrElse sub1.Contains(":"c) OrElse sub1.Contains("..") Then
                            Throw New InvalidOperationException($"De submap {sub1} kan niet (geen : of ..).")
                        End If

                        ' Upserts one settings row per rule, for example place 1 with subfolder
                        ' "Offertes" is stored as "1|Offertes"; the user name is cut to 15
                        ' characters and a missing user becomes empty text.
                        Await conn.ExecuteAsync("
MERGE TALTENIX.settings AS s USING (VALUES (@k, @w)) AS v (k, w) ON s.setting_key = v.k
WHEN MATCHED THEN UPDATE SET setting_value = v.w, ts_modif = GETDATE(), user_modif = @wie
WHEN NOT MATCHED THEN INSERT (setting_key, setting_value, ts_crea, user_crea, ts_modif, user_modif) VALUES (v.k, v.w, GETDATE(), @wie, GETDATE(), @wie);",
                            New With {.k = Voorvoegsel & r.Sleutel, .w = $"{CInt(r.Plaats)}|{sub1}", .wie = Left(_db.Gebruiker & "", 15)},
                            transaction:=tx)
                    Next

                    tx.Commit()
                End Using
            End Using
        End Function

        ''' <summary>Het pad uit <c>AutomatischBewarenMetUitlegAsync</c>.</summary>
        Public Async Function AutomatischBewarenAsync(sleutel As String, bron As PrivoNix.Documenten.Bewaarbron, nummer As String, bestandsnaam As String, inhoud As Byte()) As Task(Of String) Implements PrivoNix.Documenten.IDocumentmappen.AutomatischBewarenAsync
            ' Discards the explanation and keeps only the written path, which is empty when
            ' nothing was stored.
            Return (Await AutomatischBewarenMetUitlegAsync(sleutel, bron, nummer, bestandsnaam, inhoud)).Item1
        End Function

        ''' <summary>
        ''' Returns the written path and an explanation; the explanation is empty when the file
        ''' landed in the configured first choice, describes the fallback when a later candidate was
        ''' used, and lists the reasons when no candidate worked.
        ''' </summary>
        Public Async Function AutomatischBewarenMetUitlegAsync(sleutel As String, bron As PrivoNix.Documenten.Bewaarbron, nummer As String, bestandsnaam As String, inhoud As Byte()) As Task(Of (String, String)) Implements PrivoNix.Documenten.IDocumentmappen.AutomatischBewarenMetUitlegAsync
            ' Er kan geen document bewaard worden -> ook geen pad (item1 = "") en geen reden (item 2 = "")
            If inhoud Is Nothing OrElse String.IsNullOrWhiteSpace(nummer) Then Return ("", "")

            ' Rules are read from the database each time, so a saved change takes effect on the
            ' next document.
            Dim regels = Await BewaarregelsAsync()
            ' Unknown keys yield Nothing, which is handled the same as NietBewaren.
            Dim rij = regels.FirstOrDefault(Function(r) r.Sleutel.Equals(sleutel, StringComparison.OrdinalIgnoreCase))

            ' NIET BEWAREN
            If rij Is Nothing OrElse rij.Plaats = PrivoNix.Documenten.Bewaarplaats.NietBewaren Then Return ("", "")

            ' Chooses the table of the document type; the name is interpolated into the query
            ' below.
            Dim bronTab = Bronnentabel(bron)

            ' Dossier, project en relatie van het document
            Dim conn = Await _db.OpenAsync

            Dim dossierId, projectId, relatieId As String

            Using conn
                ' Reads the document's dossier (its own dossier_id, or when that is blank the
                ' dossier of its project), its project id, and its relation id as text with 0 for
                ' none; for example a blank dossier_id, project "P7" and project dossier "D3" give
                ' ("D3", "P7", relation).
                Dim documentRij = Await conn.QueryFirstOrDefaultAsync(Of (String, String, String))(
                $"
SELECT TOP (1) LTRIM(RTRIM(COALESCE(NULLIF(LTRIM(RTRIM(ISNULL(d.dossier_id, N''))), N''), p.dossier, N''))), LTRIM(RTRIM(ISNULL(d.project_id, N''))), CAST(ISNULL(d.relation_id, 0) AS nvarchar(20))
FROM TALTENIX.{bronTab} AS d LEFT JOIN TALTENIX.project AS p ON p.id = d.project_id AND ISNULL(d.project_id, N'') <> N''
WHERE d.id = @nummer", New With {.nummer = nummer})

                ' When no document row matches, Dapper returns the default tuple whose items are
                ' Nothing, so the call ends without a path or a reason.
                If documentRij.Item3 Is Nothing Then Return ("", "")

                dossierId = documentRij.Item1
                projectId = documentRij.Item2
                relatieId = documentRij.Item3
            End Using

            Dim soort As PrivoNix.Documenten.Mapsoort
            ' Candidate folders in order of preference; the first one that has an id and a
            ' configured main folder receives the file.
            Dim mogelijk As New List(Of (PrivoNix.Documenten.Mapsoort, String))

            ' Eerste mogelijk pad
            Select Case rij.Plaats
                ' Dossier first, with the project folder as the next choice.
                Case PrivoNix.Documenten.Bewaarplaats.DossierVanDocument, PrivoNix.Documenten.Bewaarplaats.DossierVanProject
                    mogelijk.Add((PrivoNix.Documenten.Mapsoort.Dossiers, dossierId))
                    mogelijk.Add((PrivoNix.Documenten.Mapsoort.Projecten, projectId))

                ' Project folder first, with the dossier as the next choice.
                Case PrivoNix.Documenten.Bewaarplaats.VerzamelmapVanDocument, PrivoNix.Documenten.Bewaarplaats.VerzamelmapVanProject
                    mogelijk.Add((PrivoNix.Documenten.Mapsoort.Projecten, projectId))
                    mogelijk.Add((PrivoNix.Documenten.Mapsoort.Dossiers, dossierId))

                Case PrivoNix.Documenten.Bewaarplaats.DocumentOfDossier
                    ' Only a werkbon document gets its own werkbon folder as first choice, keyed
                    ' by the document number; other sources start with the project.
                    If bron = PrivoNix.Documenten.Bewaarbron.Werkbon Then mogelijk.Add((PrivoNix.Documenten.Mapsoort.Werkbonnen, nummer))
                    mogelijk.Add((PrivoNix.Documenten.Mapsoort.Projecten, projectId))
            End Select

            ' Fall back
            mogelijk.Add((PrivoNix.Documenten.Mapsoort.Relaties, If(relatieId = "0", "", relatieId)))

            ' The kind of the first candidate is the configured intent; the list is never empty
            ' because of the relation fallback.
            soort = mogelijk.FirstOrDefault.Item1

            Dim enkelvoudSoort = Enkelvoud(soort)
            Dim reden As New List(Of String)

            For Each m In mogelijk
                ' A candidate without an id is skipped with a reason, and the dossier reason
                ' mentions that the project was checked as well.
                If If(m.Item2, "").Trim = "" Then
                    reden.Add(If(m.Item1 = PrivoNix.Documenten.Mapsoort.Dossiers, "geen dossier op dit document (ook niet via het project)", $"geen {Enkelvoud(m.Item1)} op dit document"))
                    Continue For
                End If

                ' MapAsync opens its own connection and applies the same folder naming as the
                ' folder screens, so the file lands in the record's regular folder.
                Dim map = Await MapAsync(m.Item1, m.Item2.Trim)

                ' With a non-empty id here, an empty path means the main folder for that kind is
                ' not configured.
                If map.Pad = "" Then
                    reden.Add($"de hoofdmap voor {Naam(m.Item1)} is niet ingesteld")
                    Continue For
                End If

                ' The subfolder was trimmed of leading slashes when it was saved, so Path.Combine
                ' keeps it beneath the record folder.
                Dim doelMap As String = If(rij.Submap <> "", Path.Combine(map.Pad, rij.Submap), map.Pad)

                ' Forbidden file name characters become "_"; unlike Geldig, a backslash is also
                ' replaced because the file name must not create folders.
                Dim bestandsnaam2 = New String(bestandsnaam.Select(Function(c) If(Path.GetInvalidFileNameChars.Contains(c), "_"c, c)).ToArray).Trim

                ' Folder creation and the write run on the thread pool; VrijeNaam prevents
                ' overwriting an earlier copy, and if the work takes longer than 15 seconds,
                ' WaitAsync throws a TimeoutException to the caller.
                Dim pad = Await Task.Run(Function()
                                             Directory.CreateDirectory(doelMap)
                                             Dim pad2 = VrijeNaam(Path.Combine(doelMap, bestandsnaam2))
                                             File.WriteAllBytes(pad2, inhoud)
                                             Return pad2
                                         End Function).WaitAsync(TimeSpan.FromSeconds(15))

                ' Explains a fallback only when a later candidate won after earlier ones failed;
                ' for example with no dossier but project "P12", the text reads "Niet bij het
                ' dossier zoals ingesteld, maar bij het project: geen dossier op dit document (ook
                ' niet via het project)."
                Dim detail = If(m.Item1 = soort OrElse reden.Count = 0, "", $"Niet bij het {enkelvoudSoort} zoals ingesteld, maar bij {If(m.Item1 = PrivoNix.Documenten.Mapsoort.Relaties, "de klant", $"het {Enkelvoud(m.Item1)}")}: {String.Join("; ", reden.Distinct)}.")

                ' Stops at the first successful write, so a document is stored at most once.
                Return (pad, detail)
            Next

            ' Niets mogelijk dus geen pad teruggeven, wel een uitleg waarom het toch niet kan.
            Return ("", If(reden.Count = 0, "", $"Niet automatisch bewaard: {String.Join(", ", reden.Distinct)}."))
        End Function
#Region "Instellingen"

        ''' <summary>
        ''' Combines the path and format columns of the first system row with two naming settings
        ''' and the maintenance flag into one settings object.
        ''' </summary>
        Public Async Function InstellingenAsync() As Task(Of PrivoNix.Documenten.Mapinstellingen) Implements PrivoNix.Documenten.IDocumentmappen.InstellingenAsync
            Dim conn = Await _db.OpenAsync

            Using conn
                Dim m = Await conn.QueryFirstOrDefaultAsync(Of PrivoNix.Documenten.Mapinstellingen)($"
SELECT TOP (1) ISNULL(archive_path, N'') AS Dossiers, ISNULL(relation_path, N'') AS Relaties, ISNULL(project_path, N'') AS Projecten,
       ISNULL(workdoc_path, N'') AS Werkbonnen, ISNULL(employee_path, N'') AS Werknemers, ISNULL(maintenance_path, N'') AS Onderhoud,
       ISNULL(equipment_path, N'') AS Materieel, ISNULL(purchase_path, N'') AS Aankoopfacturen,
       ISNULL(format_dossier_path, N'') AS DossierFormaat, ISNULL(format_relation_path, N'') AS RelatieFormaat,
       ISNULL(format_project_path, N'') AS ProjectFormaat, ISNULL(format_employee_path, N'') AS WerknemerFormaat
FROM {_db.SchemaPrefix}[system]")

                ' An empty system table yields a settings object with its default values instead
                ' of Nothing.
                If m Is Nothing Then m = New PrivoNix.Documenten.Mapinstellingen

                Dim setts = (Await conn.QueryAsync(Of (String, String))(
                    "SELECT setting_key, ISNULL(setting_value, N'') FROM TALTENIX.settings WHERE setting_key IN (N'CreateDirForDossierNameNr', N'CreateDirForDossierNrName')")).
                    ToDictionary(Function(x) x.Item1, Function(x) x.Item2.Trim, StringComparer.OrdinalIgnoreCase)

                ' When both settings are "1", name-number wins, which matches the naming in
                ' MapAsync; when neither is "1", dossier folders are named by number only.
                m.DossierNaam = If(setts.ContainsKey("CreateDirForDossierNameNr") AndAlso setts("CreateDirForDossierNameNr") = "1",
                            Dossiernaam.NaamNummer,
                            If(setts.ContainsKey("CreateDirForDossierNrName") AndAlso setts("CreateDirForDossierNrName") = "1",
                               Dossiernaam.NummerNaam,
                               Dossiernaam.Nummer))

                ' A missing row or null flag reads as False.
                m.OnderhoudNaamNummer = (Await conn.ExecuteScalarAsync(Of Boolean?)("SELECT TOP (1) CAST(ISNULL(fl_maintenance_createdirnamenr, 0) AS bit) FROM TALTENIX.[system]")).GetValueOrDefault

                Return m
            End Using
        End Function

        ''' <summary>Slaat de hoofdmappen, de formaten en de keuze voor de mapnamen van dossiers en onderhoud op.</summary>
        Public Async Function BewaarInstellingenAsync(i As Mapinstellingen) As Task Implements IDocumentmappen.BewaarInstellingenAsync
            ' Paths longer than 150 characters are refused before any database work, so a refused
            ' value changes nothing.
            Dim pad = Function(s As String) As String
                          s = If(s, "").Trim
                          If s.Length > 150 Then Throw New InvalidOperationException($"Het pad {s} is langer dan 150 tekens (TALTENIX bewaart er niet meer).")
                          Return s
                      End Function

            ' Formats are limited to 100 characters in the same way.
            Dim format = Function(s As String) As String
                             s = If(s, "").Trim
                             If s.Length > 100 Then Throw New InvalidOperationException($"Het formaat {s} is langer dan 100 tekens.")
                             Return s
                         End Function

            ' The dossier naming choice is stored as two flags, at most one of which is "1";
            ' Nummer stores both as "0".
            Dim dp = New With
            {
                .dossiers = pad(i.Dossiers), .relaties = pad(i.Relaties), .projecten = pad(i.Projecten), .werkbonnen = pad(i.Werkbonnen),
                .werknemers = pad(i.Werknemers), .onderhoud = pad(i.Onderhoud), .materieel = pad(i.Materieel),
                .aankoop = pad(i.Aankoopfacturen),
                .fd = format(i.DossierFormaat), .fr = format(i.RelatieFormaat), .fp = format(i.ProjectFormaat), .fw = format(i.WerknemerFormaat),
                .nrNaam = If(i.DossierNaam = Dossiernaam.NummerNaam, "1", "0"),
                .naamNr = If(i.DossierNaam = Dossiernaam.NaamNummer, "1", "0"),
                .ohc = i.OnderhoudNaamNummer,
                .wie = Left(_db.Gebruiker & "", 15)
            }

            Dim conn = Await _db.OpenAsync

            Using conn
                Using tx = conn.BeginTransaction
                    ' NULLIF stores empty text as NULL, which InstellingenAsync turns back into
                    ' empty text; the UPDATE has no WHERE, so it sets these columns on every row
                    ' of the system table, and all three statements share one transaction.
                    Await conn.ExecuteAsync($"
UPDATE {_db.SchemaPrefix}[system] SET archive_path = NULLIF(@dossiers, N''), relation_path = NULLIF(@relaties, N''), project_path = NULLIF(@projecten, N''),
       workdoc_path = NULLIF(@werkbonnen, N''), employee_path = NULLIF(@werknemers, N''), maintenance_path = NULLIF(@onderhoud, N''),
       equipment_path = NULLIF(@materieel, N''), purchase_path = NULLIF(@aankoop, N''),
       format_dossier_path = NULLIF(@fd, N''), format_relation_path = NULLIF(@fr, N''), format_project_path = NULLIF(@fp, N''), format_employee_path = NULLIF(@fw, N'');
UPDATE TALTENIX.[system] SET fl_maintenance_createdirnamenr = @ohc;
MERGE TALTENIX.settings AS s USING (VALUES (N'CreateDirForDossierNrName', @nrNaam), (N'CreateDirForDossierNameNr', @naamNr)) AS v (k, w) ON s.setting_key = v.k
WHEN MATCHED THEN UPDATE SET setting_value = v.w, ts_modif = GETDATE(), user_modif = @wie
WHEN NOT MATCHED THEN INSERT (setting_key, setting_value, ts_crea, user_crea, ts_modif, user_modif) VALUES (v.k, v.w, GETDATE(), @wie, GETDATE(), @wie);",
                        dp, transaction:=tx)

                    tx.Commit()
                End Using
            End Using
        End Function

#End Region

#Region "Velden en mappen"

        ''' <summary>Vervangt de variabelen voor een project in het formaat (<c>@PROJECTMANAGER</c>...).</summary>
        Private Shared Async Function ProjectveldenAsync(conn As Microsoft.Data.SqlClient.SqlConnection, formaat As String, id As String) As Task(Of String)
            ' Loads the project together with the names of its customer, project manager, yard
            ' manager and dossier, so that one query fills every placeholder.
            Dim r = Await conn.QueryFirstOrDefaultAsync(Of ProjectRij)("
SELECT p.id AS Id, ISNULL(p.descr, N'') AS Descr, p.[date] AS Datum, ISNULL(p.dossier, N'') AS Dossier, ISNULL(p.ref, N'') AS Ref, ISNULL(p.ref_cust, N'') AS RefKlant,
       ISNULL(pm.name, N'') AS Projectleider, ISNULL(ym.name, N'') AS Werfleider, ISNULL(d.descr, N'') AS DossierNaam,
       ISNULL(r.name, N'') AS Klant, ISNULL(r.title, N'') AS Titel, ISNULL(r.street, N'') AS Straat, ISNULL(r.zipcode, N'') AS Postcode, ISNULL(r.city, N'') AS Gemeente,
       ISNULL(r.tel1, N'') AS Tel, ISNULL(r.fax, N'') AS Fax, ISNULL(r.vat, N'') AS Btw
FROM TALTENIX.project AS p
LEFT JOIN TALTENIX.relation AS r ON r.id = p.relation_id
LEFT JOIN TALTENIX.relation AS pm ON pm.id = p.project_manager
LEFT JOIN TALTENIX.relation AS ym ON ym.id = p.yard_manager
LEFT JOIN TALTENIX.dossier AS d ON d.id = p.dossier
WHERE p.id = @id", New With {.id = id})

            ' For an unknown project id the id itself becomes the folder name.
            If r Is Nothing Then Return id

            Dim p = formaat

            ' Placeholders are replaced one after another, case-sensitively; dates up to and
            ' including year 1900 are treated as empty, and characters in the result that are
            ' forbidden in folder names are later replaced by Geldig in MapAsync.
            For Each v In {
                ("@DATEPROJECT", If(r.Datum.HasValue AndAlso r.Datum.Value.Year > 1900, r.Datum.Value.ToString("dd/MM/yyyy"), "")),
                ("@PROJECTMANAGER", r.Projectleider),
                ("@YARDMANAGER", r.Werfleider),
                ("@PROJECTID", r.Id),
                ("@PROJECTNAME", r.Descr),
                ("@DOSSIERID", r.Dossier),
                ("@DOSSIERNAME", r.DossierNaam),
                ("@RELATIONNAME", r.Klant),
                ("@RELATIONTITLE", r.Titel),
                ("@STREET", r.Straat),
                ("@ZIPCODE", r.Postcode),
                ("@CITY", r.Gemeente),
                ("@TEL", r.Tel),
                ("@FAX", r.Fax),
                ("@VATNUMBER", r.Btw),
                ("@REF", r.Ref),
                ("@RELATIONREF", r.RefKlant)
            }
                p = p.Replace(v.Item1, v.Item2)
            Next

            Return p
        End Function

        ''' <summary>Vervangt de variabelen voor een werknemer.</summary>
        Private Shared Async Function WerknemerveldenAsync(conn As Microsoft.Data.SqlClient.SqlConnection, formaat As String, id As String) As Task(Of String)
            ' The id is compared as text, so the string id from the caller matches the numeric
            ' column without conversion errors.
            Dim r = Await conn.QueryFirstOrDefaultAsync(Of WerknemerRij)("
SELECT CAST(id AS nvarchar(20)) AS Id, ISNULL(call_id, N'') AS Code, ISNULL(name, N'') AS Naam, ISNULL(street, N'') AS Straat, ISNULL(zipcode, N'') AS Postcode,
       ISNULL(city, N'') AS Gemeente, ISNULL(email, N'') AS Email, ISNULL(tel, N'') AS Tel, ISNULL(mobile, N'') AS Gsm, ISNULL(functie, N'') AS Functie,
       ISNULL(pers_registernr, N'') AS Personeelsnummer, in_dienst AS InDienst, uit_dienst AS UitDienst
FROM TALTENIX.employee WHERE CAST(id AS nvarchar(20)) = @id", New With {.id = id})

            If r Is Nothing Then Return id

            ' Dates up to year 1900 count as not set and become empty text; the "/" in the format
            ' is the culture's date separator.
            Dim datum = Function(x As Date?) If(x.HasValue AndAlso x.Value.Year > 1900, x.Value.ToString("dd/MM/yyyy"), "")

            Dim p = formaat

            ' "@ID" is the employee's code, while "@EMPLOYEEID" is the numeric id.
            For Each v In {
                ("@ID", r.Code),
                ("@STREET", r.Straat),
                ("@ZIPCODE", r.Postcode),
                ("@CITY", r.Gemeente),
                ("@EMAIL", r.Email),
                ("@PERSREGISTERNR", r.Personeelsnummer),
                ("@NAME", r.Naam),
                ("@TEL", r.Tel),
                ("@MOBILE", r.Gsm),
                ("@EMPLOYEEID", r.Id),
                ("@INDIENST", datum(r.InDienst)),
                ("@UITDIENST", datum(r.UitDienst)),
                ("@FUNCTIE", r.Functie)
            }
                p = p.Replace(v.Item1, v.Item2)
            Next

            Return p
        End Function

        ''' <summary>De standaardmappen van een mapsoort: elke benoemde rij uit de tabel van die soort, met de namen van haar bovenliggende rijen als pad, alfabetisch gesorteerd. Zonder tabel een lege lijst.</summary>
        Friend Shared Async Function StandaardAsync(conn As Microsoft.Data.SqlClient.SqlConnection, soort As PrivoNix.Documenten.Mapsoort) As Task(Of List(Of String))
            ' The table name comes from the fixed list in Tabel, so it can be interpolated into
            ' the SQL below.
            Dim tab = Tabel(soort)
            Dim lijst As New List(Of String)

            If tab = "" Then Return lijst

            ' Returns an empty list when the table does not exist as a user table, so databases
            ' without that table still work.
            If Await conn.ExecuteScalarAsync(Of Integer)($"SELECT CASE WHEN OBJECT_ID(N'TALTENIX.{tab}', N'U') IS NULL THEN 0 ELSE 1 END") = 0 Then Return lijst

            ' Rows hold id, name and parent, where parent 0 marks a top-level folder.
            Dim r = (Await conn.QueryAsync(Of (Integer, String, Integer))($"SELECT id, ISNULL(name, N''), ISNULL(parent, 0) FROM TALTENIX.{tab}")).ToList
            Dim m = r.ToDictionary(Function(t) t.Item1)

            ' Every named row gets its own path, so a named parent appears both on its own and as
            ' the prefix of its children.
            For Each x In r.Where(Function(t) t.Item2.Trim <> "")
                Dim stap As New List(Of String)
                Dim huidig = x, diepte As Integer = 0

                Do
                    ' Builds the path from the leaf up, for example row 2 "Tekeningen" under row 1
                    ' "Plannen" gives "Plannen" + separator + "Tekeningen".
                    stap.Insert(0, Geldig(huidig.Item2.Trim))

                    ' Stops at a root, at a parent id that is not in the table, or after 22 names,
                    ' which also ends a loop in the parent chain.
                    If huidig.Item3 = 0 OrElse Not m.ContainsKey(huidig.Item3) OrElse diepte > 20 Then Exit Do

                    huidig = m(huidig.Item3)
                    diepte += 1
                Loop

                lijst.Add(String.Join(Path.DirectorySeparatorChar, stap))
            Next

            ' Ordinal case-insensitive sorting places each parent before its children, which keeps
            ' the list readable.
            Return lijst.OrderBy(Function(s) s, StringComparer.OrdinalIgnoreCase).ToList
        End Function

        ''' <summary>Vervangt de variabelen voor een relatie.</summary>
        Private Shared Async Function RelatieveldenAsync(conn As Microsoft.Data.SqlClient.SqlConnection, formaat As String, id As String) As Task(Of String)
            ' The remark is cast to nvarchar(max) so that a text column can go through ISNULL and
            ' be mapped as a string.
            Dim r = Await conn.QueryFirstOrDefaultAsync(Of RelatieRij)("
SELECT CAST(id AS nvarchar(20)) AS Id, ISNULL(title, N'') AS Title, ISNULL(name, N'') AS Name, ISNULL(street, N'') AS Street, ISNULL(zipcode, N'') AS Zipcode,
       ISNULL(city, N'') AS City, ISNULL(tel1, N'') AS Tel1, ISNULL(tel2, N'') AS Tel2, ISNULL(mobile, N'') AS Mobile, ISNULL(fax, N'') AS Fax,
       ISNULL(email, N'') AS Email, ISNULL(internet, N'') AS Internet, ISNULL(vat, N'') AS Vat, ISNULL(commer_register, N'') AS Rpr,
       ISNULL(CAST(remark AS nvarchar(max)), N'') AS Remark
FROM TALTENIX.relation WHERE CAST(id AS nvarchar(20)) = @id", New With {.id = id})

            If r Is Nothing Then Return id

            Dim p = formaat

            ' "@WEBSITE" takes the internet column and "@RPR" takes the commercial register
            ' number.
            For Each v In {
                ("@ID", r.Id), ("@TITLE", r.Title), ("@NAME", r.Name), ("@STREET", r.Street), ("@ZIPCODE", r.Zipcode),
                ("@CITY", r.City), ("@TEL1", r.Tel1), ("@TEL2", r.Tel2), ("@MOBILE", r.Mobile), ("@FAX", r.Fax),
                ("@EMAIL", r.Email), ("@WEBSITE", r.Internet), ("@VAT", r.Vat), ("@RPR", r.Rpr), ("@REMARK", r.Remark)
            }
                p = p.Replace(v.Item1, v.Item2)
            Next

            Return p
        End Function

        ''' <summary>Vervangt de variabelen voor een dossier.</summary>
        Private Shared Async Function DossierveldenAsync(conn As Microsoft.Data.SqlClient.SqlConnection, formaat As String, id As String) As Task(Of String)
            ' Dossier ids are compared directly as text.
            Dim r = Await conn.QueryFirstOrDefaultAsync(Of DossierRij)("
SELECT id AS Id, ISNULL(descr, N'') AS Descr, ISNULL(subject, N'') AS Subject, [date] AS Datum, date_start AS Start, date_tender AS Tender,
       ISNULL(designer3, N'') AS Designer, ISNULL(param1, N'') AS P1, ISNULL(param2, N'') AS P2, ISNULL(param3, N'') AS P3, ISNULL(param4, N'') AS P4, ISNULL(param5, N'') AS P5
FROM TALTENIX.dossier WHERE id = @id", New With {.id = id})

            If r Is Nothing Then Return id

            Dim datum = Function(x As Date?) If(x.HasValue AndAlso x.Value.Year > 1900, x.Value.ToString("dd/MM/yyyy"), "")

            Dim p = formaat

            ' "@D_PROJECT_NAME" takes the dossier description and "@D_PROJECT_DESCR" takes its
            ' subject.
            For Each v In {
                ("@D_NUMBER", r.Id), ("@D_PROJECT_NAME", r.Descr), ("@D_PROJECT_DESCR", r.Subject), ("@D_DATE", datum(r.Datum)),
                ("@D_START_DATE", datum(r.Start)), ("@D_TENDER_DATE", datum(r.Tender)), ("@D_DESIGNER", r.Designer),
                ("@D_EXTRA_1", r.P1), ("@D_EXTRA_2", r.P2), ("@D_EXTRA_3", r.P3), ("@D_EXTRA_4", r.P4), ("@D_EXTRA_5", r.P5)
            }
                p = p.Replace(v.Item1, v.Item2)
            Next

            Return p
        End Function

        ''' <summary>De map van een record: hoofdmap, pad en standaardmappen, of de reden waarom er geen is.</summary>
        Public Async Function MapAsync(soort As PrivoNix.Documenten.Mapsoort, id As String) As Task(Of PrivoNix.Documenten.Recordmap) Implements PrivoNix.Documenten.IDocumentmappen.MapAsync
            ' Returns a Recordmap in which either Pad is filled or Waarom says why not;
            ' AanmakenAsync and AutomatischBewarenMetUitlegAsync rely on an empty Pad to mean "no
            ' folder".
            Dim m As New PrivoNix.Documenten.Recordmap With {.Soort = soort}

            m.Id = If(id, "").Trim

            ' A record without an id has not been saved yet, so it has no folder.
            If m.Id = "" Then
                m.Waarom = "Nog niet bewaard."
                Return m
            End If

            Dim tab = Hoofdmapkolom(soort)

            If tab = "" Then
                m.Waarom = "Bestanden bij deze soort volgen later."
                Return m
            End If

            Dim conn = Await _db.OpenAsync

            Using conn
                ' One query reads the main folder column for this kind and all four name formats;
                ' the column name comes from Hoofdmapkolom.
                Dim r = Await conn.QueryFirstOrDefaultAsync(Of (String, String, String, String, String))($"SELECT TOP (1) ISNULL({tab}, N''), ISNULL(format_dossier_path, N''), ISNULL(format_relation_path, N''), ISNULL(format_project_path, N''), ISNULL(format_employee_path, N'') FROM {_db.SchemaPrefix}[system]")

                ' Environment variable expansion happens before the override, so HoofdmapVervangen
                ' sees the expanded path.
                Dim pad = Variabele(If(r.Item1, "").Trim)

                If HoofdmapVervangen IsNot Nothing Then
                    pad = HoofdmapVervangen.Invoke(soort, pad)
                End If

                If pad = "" Then
                    m.Waarom = VertaalFuncties.VtF($"Er is in TALTENIX geen map ingesteld voor {VertaalFuncties.Vt(Naam(soort), "mapsoort")} (Instellingen › Paden).")
                    Return m
                End If

                ' The trailing separator lets the folder name be appended by plain concatenation
                ' below.
                m.Hoofdmap = MetSlash(pad)

                ' The record id is the folder name unless a kind-specific rule below replaces it.
                Dim a As String = m.Id

                Select Case soort
                    Case PrivoNix.Documenten.Mapsoort.Relaties
                        Dim f = If(r.Item3, "").Trim

                        If f <> "" Then
                            a = Await RelatieveldenAsync(conn, f, m.Id)
                        End If

                    Case PrivoNix.Documenten.Mapsoort.Dossiers
                        Dim f = If(r.Item2, "").Trim

                        ' A dossier format takes precedence; without one, the two naming settings
                        ' decide, for example id "D12" with description "Renovatie" gives
                        ' "Renovatie-D12" or "D12-Renovatie".
                        If f <> "" Then
                            a = Await DossierveldenAsync(conn, f, m.Id)
                        Else
                            Dim setts = (Await conn.QueryAsync(Of (String, String))(
                            "SELECT setting_key, ISNULL(setting_value, N'') FROM TALTENIX.settings WHERE setting_key IN (N'CreateDirForDossierNameNr', N'CreateDirForDossierNrName')")).
                            ToDictionary(Function(x) x.Item1, Function(x) x.Item2.Trim, StringComparer.OrdinalIgnoreCase)

                            Dim naamNr = setts.ContainsKey("CreateDirForDossierNameNr") AndAlso setts("CreateDirForDossierNameNr") = "1"
                            Dim nrNaam = setts.ContainsKey("CreateDirForDossierNrName") AndAlso setts("CreateDirForDossierNrName") = "1"

                            If naamNr OrElse nrNaam Then
                                Dim dossierOmschrijving = Await conn.ExecuteScalarAsync(Of String)("SELECT ISNULL(descr, N'') FROM TALTENIX.dossier WHERE id = @id", New With {.id = m.Id})
                                ' An unknown dossier gives an empty description, so the name
                                ' becomes "-D12" or "D12-".
                                If dossierOmschrijving Is Nothing Then dossierOmschrijving = ""
                                a = If(naamNr, dossierOmschrijving & "-" & m.Id, m.Id & "-" & dossierOmschrijving)
                            Else
                                a = m.Id
                            End If
                        End If


                    Case PrivoNix.Documenten.Mapsoort.Projecten
                        Dim f = If(r.Item4, "").Trim

                        If f <> "" Then
                            a = Await ProjectveldenAsync(conn, f, m.Id)
                        End If

                    Case PrivoNix.Documenten.Mapsoort.Werknemers
                        Dim f = If(r.Item5, "").Trim

                        ' Without a format, the employee folder is "name-id", or just the id when
                        ' the name is empty or unknown.
                        If f <> "" Then
                            a = Await WerknemerveldenAsync(conn, f, m.Id)
                        Else
                            Dim werknemer = Await conn.ExecuteScalarAsync(Of String)("SELECT ISNULL(name, N'') FROM TALTENIX.employee WHERE CAST(id AS nvarchar(20)) = @id", New With {.id = m.Id})
                            If werknemer Is Nothing Then werknemer = ""
                            a = If(werknemer <> "", werknemer & "-" & m.Id, m.Id)
                        End If

                    Case PrivoNix.Documenten.Mapsoort.Onderhoud
                        ' Omgedraaide naamnummer
                        If Await conn.ExecuteScalarAsync(Of Boolean?)("SELECT TOP (1) CAST(ISNULL(fl_maintenance_createdirnamenr, 0) AS bit) FROM TALTENIX.[system]") Then
                            Dim klantnaam = Await conn.ExecuteScalarAsync(Of String)("SELECT ISNULL(rel_name, N'') FROM TALTENIX.maintenance WHERE id = @id", New With {.id = m.Id})
                            If klantnaam Is Nothing Then klantnaam = ""
                            a = klantnaam & "-" & m.Id
                        Else
                            a = m.Id
                        End If

                    Case PrivoNix.Documenten.Mapsoort.Materieel
                        ' Equipment folders are always "id-code", for example "17-K3", and become
                        ' "17-" when the code is missing.
                        Dim t = Await conn.ExecuteScalarAsync(Of String)("SELECT ISNULL(call_id, N'') FROM TALTENIX.equipment WHERE CAST(id AS nvarchar(20)) = @id", New With {.id = m.Id})
                        If t Is Nothing Then t = ""
                        a = m.Id & "-" & t
                    Case Else
                        a = m.Id
                End Select

                ' Geldig cleans the whole name, including characters filled in from record fields,
                ' before it is appended to the main folder, for example "D:\Docs\" +
                ' "Renovatie-D12" gives "D:\Docs\Renovatie-D12\".
                m.Pad = MetSlash(m.Hoofdmap & Geldig(a))
                ' Standard subfolders are loaded on the same connection, relative to Pad.
                m.Standaardmappen = Await StandaardAsync(conn, soort)
            End Using

            Return m
        End Function

        ''' <summary>Maakt map en standaardmappen aan.</summary>
        Public Async Function AanmakenAsync(map As PrivoNix.Documenten.Recordmap) As Task Implements PrivoNix.Documenten.IDocumentmappen.AanmakenAsync
            ' An empty Pad is refused with the reason that MapAsync gave, so the caller can show
            ' why no folder exists.
            If map Is Nothing Then Throw New ArgumentNullException(NameOf(map))
            If map.Pad = "" Then Throw New InvalidOperationException(If(map.Waarom <> "", map.Waarom, "Geen map."))

            ' CreateDirectory also creates missing parent folders and leaves existing ones
            ' untouched, so calling this again on the same folder is harmless.
            Await Task.Run(Sub()
                               Directory.CreateDirectory(map.Pad)

                               For Each standaardmap In map.Standaardmappen
                                   Directory.CreateDirectory(Path.Combine(map.Pad, standaardmap))
                               Next
                           End Sub)
        End Function

#End Region

    End Class

End Namespace
