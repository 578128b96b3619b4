' Builds the ImportUitvoerder that runs imports, in one of two ways. For a manual import it reuses
' the screen's services, so it shares that database and those repositories. For the automatic
' round it opens a separate database connection and builds fresh SQL repositories on it, tagged
' "ERP-import". Both paths plug in LeesExcel to read spreadsheets and WerkbonStandaard to set
' defaults on new work orders. RondeAsync runs the automatic round and always returns text, even
' when it fails.
Imports PrivoNix.Data
Imports PrivoNix.Data.Importeren
Imports PrivoNix.Documenten
Imports PrivoNix.Eigen
Imports PrivoNix.Importeren
Imports PrivoNix.App.Diensten
Imports PrivoNix.Relaties

Public Module ImportUitvoeren

    ''' <summary>De uitvoerder: een handmatige import werkt met de diensten van het scherm; de automatische ronde krijgt een eigen databaseverbinding.</summary>
    Public Function MaakImportUitvoerder(d As Diensten, Optional automatisch As Boolean = False) As ImportUitvoerder
        ' Manual path: every dependency comes straight from the screen's Diensten, so the import
        ' sees the same connection and signed-in user.
        If Not automatisch Then
            Dim w As New Data.Importeren.ImportDiensten
            w.Database = d.Database
            w.Profielen = d.Importprofielen
            w.Relaties = d.Relaties
            w.RelatieDetails = d.RelatieDetails
            w.Werkbonnen = d.Werkbonnen
            w.Artikelen = d.Artikelen
            w.EigenTabellen = d.EigenTabellen
            w.Projectkoppeling = d.Projectkoppeling
            w.Taken = d.Taken
            w.LeesExcel = AddressOf LeesExcel
            w.NieuweWerkbon = AddressOf WerkbonStandaard
            ' With no signed-in user, Door becomes an empty string rather than Nothing.
            w.Door = If(d.Gebruiker?.Naam, "")

            Return New Data.Importeren.ImportUitvoerder(w)
        Else
            ' Same connection string and system database, but its own TaltenixDatabase object, so
            ' the automatic round does not share the screen's connection; every repository below
            ' is built on it.
            Dim eigenDb As New TaltenixDatabase(d.Database.ConnectionString, "ERP-import", d.Database.SysteemDatabase)
            Dim w As New Data.Importeren.ImportDiensten
            w.Database = eigenDb
            w.Profielen = New Data.Importeren.SqlImportprofielen(eigenDb)
            w.Relaties = New Data.Relaties.SqlRelaties(eigenDb)
            w.RelatieDetails = New Data.Relaties.SqlRelatieDetails(eigenDb)
            w.Werkbonnen = New Data.Documenten.SqlWerkbonnen(eigenDb) With {.GebruikerNaam = "ERP-import"}
            w.Artikelen = New Data.Documenten.SqlArtikelen(eigenDb)
            w.EigenTabellen = New Data.Eigen.SqlEigenTabellen(eigenDb)
            w.Projectkoppeling = New Data.Documenten.SqlProjectkoppeling(eigenDb) With {.GebruikerNaam = "ERP-import"}
            w.Taken = New Data.Taken.SqlTaken(eigenDb) With {.GebruikerNaam = "ERP-import"}
            w.LeesExcel = AddressOf LeesExcel
            w.NieuweWerkbon = AddressOf WerkbonStandaard
            w.Door = "ERP-import"

            Return New ImportUitvoerder(w)
        End If
    End Function

    Public Function LeesExcel(pad As String, werkblad As String) As List(Of String())
        Dim w As List(Of Tabelbestand.Werkblad) = Tabelbestand.Lees(pad)
        ' A blank sheet name never matches; otherwise the name is trimmed and compared
        ' case-insensitively, so " Klanten " finds a sheet named "klanten".
        Dim blad = w.FirstOrDefault(Function(b) werkblad <> "" AndAlso b.Naam.Equals(werkblad.Trim, StringComparison.OrdinalIgnoreCase))
        ' A sheet that was named but not found is an error that lists the sheets in the file.
        If blad Is Nothing AndAlso werkblad.Trim <> "" Then Throw New InvalidOperationException(VtF($"Het werkblad '{werkblad}' staat niet in het bestand ({String.Join(", ", w.Select(Function(b) b.Naam))})."))
        ' With a blank name the first sheet is used; a file with no sheets yields an empty list.
        If blad Is Nothing Then blad = w.FirstOrDefault
        Return If(blad?.Rijen, New List(Of String()))
    End Function

    Private Sub WerkbonStandaard(w As Werkbon)
        Try
            ' One option value drives both StandaardFactureren and KmFactureren; if reading
            ' options fails, the work order keeps the values it already had.
            Dim standaard = Documentopties.Lees(WerkbonBron.WerkbonOpties, "StandardInvoice")
            w.StandaardFactureren = standaard
            w.KmFactureren = standaard
            w.NaarCloud = Documentopties.Lees(WerkbonBron.WerkbonOpties, "StandardFlSent")
        Catch
        End Try
    End Sub

    ''' <summary>De automatische ronde: imports uitvoeren met een eigen databaseverbinding.</summary>
    Public Async Function RondeAsync(d As Diensten) As Task(Of String)
        ' With no services or no database, nothing runs and the result is empty.
        If d?.Database Is Nothing Then Return ""

        Try
            Return Await MaakImportUitvoerder(d, True).RondeAsync
        Catch ex As Exception
            ' Errors come back as text prefixed with "imports: fout: " instead of being thrown.
            Return "imports: fout: " & ex.Message
        End Try
    End Function

End Module
