''' <summary>
''' Reads bank statement files from a folder, matches their movements against open invoices and
''' books the proposals rated certain. Bestanden picks and sorts the files, LeesAsync parses them
''' and asks d.Coda for open invoices and handled keys before StelVoor builds proposals, and
''' BoekZekereAsync runs that on the configured folder.
''' </summary>
Public Module Bankafschriften
    ''' <summary>Alle CODA-bestanden in een map.</summary>
    Public Function Bestanden(ByVal map As String) As List(Of String)
        Return IO.Directory.GetFiles(map).
            Where(Function(f)
                      ' A file that cannot be opened or read is skipped instead of failing the
                      ' whole listing.
                      Try
                          Using leser = New IO.StreamReader(f)
                              Dim eerste = leser.ReadLine()
                              ' A file qualifies only if its first line has at least 120
                              ' characters and starts with "0"; an empty file yields Nothing and
                              ' is excluded.
                              Return eerste IsNot Nothing AndAlso eerste.Length >= 120 AndAlso
                                  eerste.StartsWith("0")
                          End Using
                      Catch
                          Return False
                      End Try
                  End Function).
            OrderBy(Function(f) f).ToList()
    End Function

    ''' <summary>Leest een CODA-map uit.</summary>
    Public Async Function LeesAsync(ByVal d As Diensten, ByVal map As String) As Task(Of (List(Of Documenten.CodaBeweging), List(Of Documenten.CodaVoorstel), List(Of Documenten.OpenFactuur)))
        Dim bewegingen As New List(Of Documenten.CodaBeweging)
        ' Nothing becomes an empty string, and environment variables are expanded before the
        ' existence check.
        map = Environment.ExpandEnvironmentVariables(If(map, "").Trim())
        If map = "" OrElse Not IO.Directory.Exists(map) Then Return (bewegingen, New List(Of Documenten.CodaVoorstel), New List(Of Documenten.OpenFactuur))
        For Each bestand As String In Bestanden(map)
            ' Files are read as Latin-1 in sorted order, appending each file's movements.
            bewegingen.AddRange(Documenten.CodaLezer.Lees(Await IO.File.ReadAllTextAsync(bestand, System.Text.Encoding.Latin1), bestand))
        Next
        Dim openFacturen = Await d.Coda.OpenFacturenAsync()
        Dim gedaan = Await d.Coda.GedaanAsync(bewegingen.Select(Function(b) b.Sleutel))
        Return (bewegingen, Documenten.CodaKoppeling.StelVoor(bewegingen, openFacturen, gedaan), openFacturen)
    End Function

    ''' <summary>Leest de CODA-map en boekt alle zekere overschrijvingen.</summary>
    Public Async Function BoekZekereAsync(ByVal d As Diensten) As Task(Of (Integer, Double, List(Of String)))
        Dim map = Await d.Coda.MapAsync()
        Dim bedragen As New List(Of String)
        If map = "" Then Return (0, 0, bedragen)
        Dim resultaat = Await LeesAsync(d, map)
        Dim zeker = resultaat.Item2.Where(Function(v) v.Zekerheid = Documenten.CodaZekerheid.Zeker AndAlso v.Facturen.Count > 0).ToList()
        If zeker.Count = 0 Then Return (0, 0, bedragen)
        Dim geboekt = Await d.Coda.BoekAsync(zeker)
        ' Entries with non-empty text become "customer: text" lines, while those with empty text
        ' are counted and summed below.
        bedragen.AddRange(geboekt.Where(Function(x) x.Item2 <> "").Select(Function(x) String.Format("{0}: {1}", x.Item1.Klant, x.Item2)))
        Dim resterende = geboekt.Where(Function(x) x.Item2 = "").Select(Function(x) x.Item1).ToList()
        ' For example, two empty-text entries with amounts 100 and 50.5 return (2, 150.5, lines).
        Return (resterende.Count, resterende.Sum(Function(v) v.Beweging.Bedrag), bedragen)
    End Function
End Module
