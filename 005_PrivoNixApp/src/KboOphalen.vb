' Meldt zich aan op de KBO-portal en haalt de lijst bestanden op. Schrijft naar het
' KBO-logboek met welke extensiesleutel en KBO-instellingen aangemeld werd, en een
' regel per bestand (naam, soort, extract, datum).
' Geeft exitcode 0 bij succes, 1 bij fout.

Public Module KboOphalen
    ''' <summary>
    ''' The log file lives in the same folder as the Automatisaties log, under the fixed name
    ''' kbo.log.
    ''' </summary>
    Public ReadOnly Property Logbestand As String =
        IO.Path.Combine(IO.Path.GetDirectoryName(Automatisaties.Logbestand), "kbo.log")

    ''' <summary>
    ''' An empty server or database argument keeps the loaded setting. A non-empty one overrides it
    ''' in Instellingen.Huidig for the rest of the run.
    ''' </summary>
    Public Function Opdracht(server As String, database As String) As Integer
        Dim regels As New List(Of String)
        Dim exit_code = 0
        Try
            Instellingen.Laad()
            If server <> "" Then Instellingen.Huidig.Server = server
            If database <> "" Then Instellingen.Huidig.Database = database
            Dim d = New Diensten(Instellingen.Huidig)
            ' Each async call is blocked on with GetAwaiter().GetResult(), so the command runs
            ' synchronously. Any exception lands in the Catch below, which adds a FOUT line and
            ' makes the result 1.
            d.LaadExtensiesleutelAsync().GetAwaiter().GetResult()
            ' A missing company (BedrijfAsync(0)) or a null Btw gives an empty btw in the log
            ' line.
            Dim btw = If(d.Huisstijlen.BedrijfAsync(0).GetAwaiter().GetResult()?.Btw, "")
            Dim kboInstellingen = d.Kbo.InstellingenAsync().GetAwaiter().GetResult()
            ' Only whether the login and password are filled in is logged, never their values.
            regels.Add($"btw {btw}, extensiesleutel " &
                       If(d.HeeftExtensie("KBO"), "geldig voor KBO",
                          If(d.ExtensiesleutelReden <> "", $"ongeldig: {d.ExtensiesleutelReden}", "geen")) &
                       $", database {If(kboInstellingen.Database = "", "(leeg)", kboInstellingen.Database)}, " &
                       $"login {If(kboInstellingen.Login = "", "(leeg)", "ingevuld")}, wachtwoord " &
                       $"{If(kboInstellingen.HeeftWachtwoord, "ingevuld", "(leeg)")}")
            Dim bestanden = d.Kbo.BestandenOpPortaalAsync().GetAwaiter().GetResult()
            regels.Add($"aangemeld op de KBO-portal, {bestanden.Count} bestanden:")
            For Each b In bestanden
                ' The kind is "volledig" if IsVolledig, otherwise "update" if IsUpdate, otherwise
                ' "?".
                regels.Add($"   {b.Naam}  ({If(b.IsVolledig, "volledig", If(b.IsUpdate, "update", "?"))}, extract {b.Extract}, {b.Datum:dd/MM/yyyy})")
            Next
        Catch ex As Exception
            regels.Add($"FOUT: {ex.Message}")
            exit_code = 1
        End Try
        ' Failures while writing the log are swallowed, so they never change the exit code.
        Try
            IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(Logbestand))
            ' Only the first line gets the timestamp and database prefix. The following lines are
            ' appended unchanged.
            IO.File.AppendAllLines(Logbestand, {$"{Date.Now:yyyy-MM-dd HH:mm} {Instellingen.Huidig.Database}: " &
                regels.FirstOrDefault()}.Concat(regels.Skip(1)))
        Catch
        End Try
        Return exit_code
    End Function
End Module
