Imports System.IO
Imports System.IO.Compression
Imports PrivoNix.Data.Beheer
Imports PrivoNix.Data.Kbo
Imports PrivoNix.Kbo

''' <summary>The KBO register's full load (SqlKbo.LaadVolledigAsync) from a small open-data archive in the register's CSV layout.</summary>
Public Class Part004KboTests

    ''' <summary>
    ''' Builds a temporary zip whose name ends in _Full.zip and that holds one CSV per register
    ''' table, each with the register's header row. meta supplies the ExtractType row, and
    ''' ExtractNumber is fixed at 160.
    ''' </summary>
    Private Shared Function Archief(meta As String) As String
        Dim pad = Path.Combine(Path.GetTempPath(), $"kbo-{Guid.NewGuid():N}_Full.zip")
        Dim bestanden As New Dictionary(Of String, String) From {
            {"meta.csv", "Variable,Value" & vbLf & meta & vbLf & """ExtractNumber"",""160""" & vbLf},
            {"code.csv", "Category,Code,Language,Description" & vbLf & """Nace2025"",""43220"",""NL"",""Installatie van sanitair""" & vbLf},
            {"enterprise.csv", "EnterpriseNumber,Status,JuridicalSituation,TypeOfEnterprise,JuridicalForm,JuridicalFormCAC,StartDate" & vbLf &
                """0200.065.765"",""AC"",""000"",""2"",""014"","""",""01-03-2024""" & vbLf & """0200.068.636"",""AC"",""000"",""1"","""","""",""15-06-2025""" & vbLf},
            {"establishment.csv", "EstablishmentNumber,StartDate,EnterpriseNumber" & vbLf & """2.000.000.735"",""15-06-2025"",""0200.068.636""" & vbLf},
            {"branch.csv", "Id,StartDate,EnterpriseNumber" & vbLf},
            {"denomination.csv", "EntityNumber,Language,TypeOfDenomination,Denomination" & vbLf &
                """0200.065.765"",""2"",""001"",""Dakwerken Peeters""" & vbLf & """2.000.000.735"",""2"",""003"",""Loodgieter Janssens""" & vbLf},
            {"address.csv", "EntityNumber,TypeOfAddress,CountryNL,CountryFR,Zipcode,MunicipalityNL,MunicipalityFR,StreetNL,StreetFR,HouseNumber,Box,ExtraAddressInfo,DateStrikingOff" & vbLf &
                """2.000.000.735"",""BAET"","""","""",""2000"",""Antwerpen"",""Anvers"",""Meir"",""Meir"",""5"","""","""",""""" & vbLf},
            {"contact.csv", "EntityNumber,EntityContact,ContactType,Value" & vbLf},
            {"activity.csv", "EntityNumber,ActivityGroup,NaceVersion,NaceCode,Classification" & vbLf &
                """0200.065.765"",""001"",""2025"",""43910"",""MAIN""" & vbLf & """2.000.000.735"",""001"",""2025"",""43220"",""MAIN""" & vbLf}}
        ' Each entry's writer is disposed before the next entry is created, and disposing the
        ' archive writes its central directory, so the file is complete only after this Using
        ' ends.
        Using z = ZipFile.Open(pad, ZipArchiveMode.Create)
            For Each b In bestanden
                Using w As New StreamWriter(z.CreateEntry(b.Key).Open())
                    w.Write(b.Value)
                End Using
            Next
        End Using
        Return pad
    End Function

    ''' <summary>
    ''' Points the register at catalogue KBOTEST, the catalogue that the interrupted-load test opens
    ''' directly by name.
    ''' </summary>
    Private Shared Async Function KboAsync() As Task(Of SqlKbo)
        Dim db = StandIn.Database("admin")
        Dim kbo As New SqlKbo(db, New SqlBedrijfsinstellingen(db))
        Await kbo.BewaarInstellingenAsync("KBOTEST", "", Nothing)
        Return kbo
    End Function

    ''' <summary>A company known only through its establishment gets that establishment's name, address and activity.</summary>
    <Fact>
    Public Async Function VolledigBestandLaadtOndernemingenMetHunVestiging() As Task
        Dim kbo = Await KboAsync()
        ' Expected results: two enterprises, the two activity rows, and extract number 160 taken
        ' from meta.csv.
        Dim stand = Await kbo.LaadVolledigAsync(Archief("""ExtractType"",""full"""), Nothing, Threading.CancellationToken.None)
        Assert.True(stand.Geladen)
        Assert.Equal((2, 2, 160), (stand.Ondernemingen, stand.Activiteiten, stand.Extract))

        ' The code "4322" matches the establishment's 43220 but not 43910, so a leading part of a
        ' NACE code is enough to match. With EnkelRechtspersonen False the single match is
        ' 0200.068.636.
        Dim r = Await kbo.OndernemingenAsync(New KboFilter With {.Codes = New List(Of String) From {"4322"}, .EnkelRechtspersonen = False})
        Dim o = Assert.Single(r.Ondernemingen)
        ' The Id is the enterprise number with its dots removed, read as a Long: 0200.068.636
        ' becomes 200068636.
        Assert.Equal((200068636L, "Loodgieter Janssens", "2000", "Antwerpen"), (o.Id, o.Naam, o.Postcode, o.Gemeente))
    End Function

    ''' <summary>An update archive is refused before the database is touched: it needs a full load first.</summary>
    <Fact>
    Public Async Function UpdateBestandWordtGeweigerd() As Task
        Dim kbo = Await KboAsync()
        ' The load is passed as a lambda, so the exception has to surface from the returned task
        ' for ThrowsAsync to see it.
        Dim fout = Await Assert.ThrowsAsync(Of InvalidOperationException)(
            Function() kbo.LaadVolledigAsync(Archief("""ExtractType"",""update"""), Nothing, Threading.CancellationToken.None))
        Assert.Contains("geen volledig bestand", fout.Message)
    End Function

    ''' <summary>A full load broken off after every file was read in (its _n tables made, the register tables not for the
    ''' screen dropped, as step 4 of a load leaves them) shows as interrupted, and Laden afwerken finishes it.</summary>
    <Fact>
    Public Async Function OnderbrokenLadingWordtGezienEnAfgewerkt() As Task
        Dim kbo = Await KboAsync()
        ' A complete load runs first, so every register table exists and has rows to copy.
        Await kbo.LaadVolledigAsync(Archief("""ExtractType"",""full"""), Nothing, Threading.CancellationToken.None)
        ' Only the catalogue of StandIn's connection string is changed, to KBOTEST, so this
        ' connection reaches the same tables the loader wrote.
        Using c As New Microsoft.Data.SqlClient.SqlConnection(New Microsoft.Data.SqlClient.SqlConnectionStringBuilder(StandIn.ConnectionString) With {.InitialCatalog = "KBOTEST"}.ConnectionString)
            Await c.OpenAsync()
            ' Every table gets an _n copy. All of them except kbo_meta and kbo_code are then
            ' dropped, so only their _n copies remain.
            For Each t In {"kbo_meta", "kbo_code", "kbo_onderneming", "kbo_vestiging", "kbo_bijkantoor", "kbo_naam", "kbo_adres", "kbo_contact", "kbo_activiteit"}
                Await Dapper.SqlMapper.ExecuteAsync(c, $"SELECT * INTO dbo.{t}_n FROM dbo.{t};")
                If t <> "kbo_meta" AndAlso t <> "kbo_code" Then Await Dapper.SqlMapper.ExecuteAsync(c, $"DROP TABLE dbo.{t};")
            Next
        End Using

        ' StandAsync recognises this combination of tables as an interrupted load.
        Assert.True((Await kbo.StandAsync()).Onderbroken)
        ' AfwerkenAsync finishes the load from the _n tables. Afterwards the state is loaded, no
        ' longer interrupted, and shows both enterprises.
        Dim stand = Await kbo.AfwerkenAsync(Nothing, Threading.CancellationToken.None)
        Assert.Equal((True, False, 2), (stand.Geladen, stand.Onderbroken, stand.Ondernemingen))
    End Function

End Class
