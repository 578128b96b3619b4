' Imports files dropped in a profile's folder and logs each file's outcome. MapAsync first moves
' files left in the in-progress subfolder for over 30 minutes to the error subfolder. It then
' selects matching files, moves each into the in-progress subfolder and passes it to BestandAsync.
' Afterwards it moves the file to the processed or error subfolder, with a ".resultaat.txt" report
' beside it. LogAsync writes one log record per file through _services.Profielen, and MeldAsync is
' called only for failed or interrupted files. The in-progress subfolder is the state shared
' between runs, and its file timestamps decide what counts as abandoned.
Imports System.IO
Imports System.Text
Imports System.Text.Json
Imports PrivoNix.Importeren

Namespace Importeren

    Partial Public Class ImportUitvoerder


        ''' <summary>Schrijf een regel naar het log</summary>
        Private Async Function LogAsync(p As ImportProfiel, bestand As String, bron As String, u As ImportUitkomst,
                                        ms As Integer) As Task
            ' Without a profile service there is nowhere to log, so the call does nothing.
            If _services.Profielen Is Nothing Then Return
            ' Only the first ten rows whose Actie equals MapFout go into the readable message,
            ' which keeps it short.
            Dim rijmeldingen As List(Of String) = u.Rijen.Where(Function(x) x.Actie = MapFout).Take(10).
                    Select(Function(x) $"Rij {x.Nummer}: {x.Melding}").ToList()
            ' The details keep every such row plus at most 2000 others, sorted by row number; with
            ' 5 matching and 3000 other rows, 2005 rows are serialized.
            Dim detailRijen = u.Rijen.Where(Function(x) x.Actie = MapFout).
                Concat(u.Rijen.Where(Function(x) x.Actie <> MapFout).Take(2000)).OrderBy(Function(x) x.Nummer)
            Dim rijendetail As String = JsonSerializer.Serialize(detailRijen.Select(Function(x) New With {x.Nummer, x.Sleutel, x.Actie, x.Wat, x.Melding, x.Id}), JsonOpties)
            Try
                ' The user recorded is Door, or the database user if Door is empty, or an empty
                ' string if that is missing too.
                Await _services.Profielen.LogAsync(New ImportLogRegel With {
                    .Tijd = Date.Now, .ProfielId = p.Id, .Profiel = p.Naam, .Bestand = bestand, .Bron = bron,
                    .Uitkomst = u.Uitkomst, .Nieuw = u.Aantal("nieuw"), .Bijgewerkt = u.Aantal("bijgewerkt"),
                    .Ongewijzigd = u.Aantal("ongewijzigd"), .Overgeslagen = u.Aantal("overgeslagen"), .Fouten = u.Fouten,
                    .Melding = u.Samenvatting & If(rijmeldingen.Count > 0, vbCrLf & String.Join(vbCrLf, rijmeldingen), ""),
                    .Details = rijendetail,
                    .Door = If(_services.Door = "", If(_services.Database.Gebruiker, ""), _services.Door),
                    .Pc = Environment.MachineName, .DuurMs = ms})
            Catch
                'Logging mag nooit de verwerking onderbreken
            End Try
        End Function


#Region "Map inlezen"

        ''' <summary>Lees alle bestanden op het mapje van dit profiel in, verplaats de ingelezen en mislukte.</summary>
        Public Async Function MapAsync(p As ImportProfiel, Optional maximum As Integer = 100) As Task(Of ImportMapUitkomst)

            Dim u As New ImportMapUitkomst
            Dim map = (If(p.Map, "")).Trim()
            ' A blank or missing folder setting ends the run with only a message and zero counts.
            If map = "" Then u.Melding = "Er is geen map ingesteld." : Return u
            Try
                If Not Directory.Exists(map) Then
                    u.Melding = $"De map {map} bestaat niet of is niet bereikbaar vanaf deze pc." : Return u
                End If
            Catch ex As Exception
                u.Melding = $"De map {map} is niet bereikbaar: {ex.Message}" : Return u
            End Try
            Dim padBezig = Path.Combine(map, MapBezig), padVerwerkt = Path.Combine(map, MapVerwerkt),
                padFout = Path.Combine(map, MapFout)

            'Bestanden die vorige keer in MapBezig staan (= crash halverwege): niet nog eens lezen (eventueel een
            '     dubbel van ingelezen) maar gewoon naar fout verplaatsen zodat een gebruiker kan kijken wat er
            '     precies verwerkt is.
            Dim bestanden As List(Of String)
            Try
                If Directory.Exists(padBezig) Then
                    For Each achtergebleven In Directory.GetFiles(padBezig).Where(Function(x) File.GetLastWriteTime(x) < Date.Now.AddMinutes(-30)).ToList()
                        Directory.CreateDirectory(padFout)
                        Dim bestand = Path.GetFileName(achtergebleven), ander = VrijePlaats(padFout, bestand)
                        File.Move(achtergebleven, ander)
                        Dim fout As New ImportUitkomst() With {
                            .Melding = "Het inlezen werd onderbroken (de pc of de ERP stopte). Kijk na wat er al ingelezen is voor je het opnieuw in de map zet."
                        }
                        ' The report is written as UTF-8 with a byte order mark next to the moved
                        ' file.
                        File.WriteAllText(ander & ".resultaat.txt", Resultaattekst(p, bestand, fout), New UTF8Encoding(True))
                        Await LogAsync(p, bestand, "map", fout, 0)
                        Await MeldAsync(p, bestand, ander, fout)
                        u.Bestanden += 1 : u.MetFout += 1
                        u.Uitkomsten.Add((bestand, fout))
                    Next achtergebleven
                End If

                ' Patterns may be separated by semicolons, commas or spaces; an empty pattern
                ' means "*.*", and the case-insensitive Distinct stops overlapping patterns such
                ' as "*.csv;*.CSV" from yielding the same file twice.
                Dim kandidaten = p.Patroon.Split(New Char() {";"c, ","c, " "c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(x) x.Trim()).
                    DefaultIfEmpty("*.*").SelectMany(Function(x) Directory.EnumerateFiles(map, x)).Distinct(StringComparer.OrdinalIgnoreCase)
                ' Earlier reports and hidden files are skipped, and the oldest files go first, up
                ' to maximum per run.
                bestanden = kandidaten.Where(Function(x) Not x.EndsWith(".resultaat.txt", StringComparison.OrdinalIgnoreCase) AndAlso (File.GetAttributes(x) And FileAttributes.Hidden) = 0).
                    OrderBy(Function(x) File.GetLastWriteTime(x)).Take(maximum).ToList()
            Catch ex As Exception
                u.Melding = $"De map {map} kon niet gelezen worden: {ex.Message}" : Return u
            End Try
            For Each b In bestanden
                Dim bestand = Path.GetFileName(b)
                Try
                    ' Files changed less than Rust ago may still be being written, so they wait
                    ' for a later run; if the timestamp cannot be read, the file is skipped as
                    ' well.
                    If Date.Now - File.GetLastWriteTime(b) < Rust Then Continue For
                Catch
                    Continue For
                End Try
                Dim uitkomst As ImportUitkomst
                Dim padInBezig As String
                Try
                    Directory.CreateDirectory(padBezig)
                    padInBezig = Path.Combine(padBezig, bestand)
                    If File.Exists(padInBezig) Then padInBezig = VrijePlaats(padBezig, bestand)
                    File.Move(b, padInBezig) : File.SetLastWriteTime(padInBezig, Date.Now)
                Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException
                    Continue For
                End Try
                uitkomst = Await BestandAsync(p, padInBezig, "map", bestand)
                u.Bestanden += 1 : If uitkomst.IsFout Then u.MetFout += 1
                u.Uitkomsten.Add((bestand, uitkomst))
                ' If the move fails, eindPad stays in the in-progress folder, where a run 30
                ' minutes later moves it to the error folder, and u.Melding keeps only the last
                ' such failure.
                Dim doelMap = If(uitkomst.IsFout, padFout, padVerwerkt)
                Dim eindPad = padInBezig
                Try
                    Directory.CreateDirectory(doelMap)
                    eindPad = VrijePlaats(doelMap, bestand)
                    File.Move(padInBezig, eindPad)
                    File.WriteAllText(eindPad & ".resultaat.txt", Resultaattekst(p, bestand, uitkomst), New UTF8Encoding(True))
                Catch ex As Exception
                    u.Melding = $"{bestand} is ingelezen maar kon niet naar {doelMap}: {ex.Message}"
                End Try
                If Not uitkomst.IsFout Then Continue For
                ' Successful files need no notification; failed ones are reported with their final
                ' path.
                Await MeldAsync(p, bestand, eindPad, uitkomst)
            Next b
            Return u
        End Function

#End Region

    End Class

End Namespace
