' Builds three example table definitions in memory, each with its own list of fields. The private
' helper V turns compact arguments into an EigenVeld, so each table lists one call per field. Alle
' creates fresh objects on every call, so a caller can edit the returned tables without affecting
' later calls.
Imports PrivoNix.Eigen

''' <summary>
''' Herbruikbare starttabellen om eigen tabellen mee te vertrekken op een
''' geleegd programma. Ze tonen hoe eigen tabellen, kolommen en gegevensvelden samen werken.
''' </summary>
Public Module EigenVoorbeelden

    ''' <summary>
    ''' Choice options are written separated by semicolons and stored one per line, so "A;B;C"
    ''' becomes A, B and C joined by line feeds. The replacement runs on the string vt returns. By
    ''' default a field is optional and has InLijst True.
    ''' </summary>
    Private Function V(label As String, soort As String, Optional keuzes As String = "", Optional verplicht As Boolean = False,
                       Optional inLijst As Boolean = True) As EigenVeld
        Return New EigenVeld With {.Label = label, .Soort = soort,
                                   .Keuzes = keuzes.Replace(";", vbLf),
                                   .Verplicht = verplicht, .InLijst = inLijst}
    End Function

    Public Function Alle() As List(Of EigenTabel)
        ' Sleutels and Keuringen both set Koppeling to "relatie", and all three tables use the
        ' group EIGEN.
        Dim sleutels = New EigenTabel With {.Naam = vt("Sleutels", "voorbeeld"), .Enkelvoud = vt("Sleutel", "voorbeeld"), .Koppeling = "relatie", .Groep = "EIGEN", .Icoon = "slot",
            .Omschrijving = vt("Sleutels en badges van klanten: wie heeft welke sleutel, en waar ligt hij nu?", "voorbeeld")}
        ' Only Sleutelnummer and the Ligt choice are required. Opmerking is the only field with
        ' InLijst False.
        sleutels.Velden.AddRange(New EigenVeld() {V(vt("Sleutelnummer", "voorbeeld"), "tekst", verplicht:=True), V(vt("Omschrijving", "voorbeeld"), "tekst"),
            V(vt("Aantal", "voorbeeld"), "getal"),
            V(vt("Ligt", "voorbeeld"), "keuze", vt("Op kantoor;Bij een technieker;Terug bij de klant", "voorbeeld"), verplicht:=True),
            V(vt("Bij wie", "voorbeeld"), "tekst"),
            V(vt("Uitgegeven op", "voorbeeld"), "datum"), V(vt("Terug op", "voorbeeld"), "datum"),
            V(vt("Opmerking", "voorbeeld"), "lang", inLijst:=False)})

        Dim keuringen = New EigenTabel With {.Naam = vt("Keuringen", "voorbeeld"), .Enkelvoud = vt("Keuring", "voorbeeld"), .Koppeling = "relatie", .Groep = "EIGEN", .Icoon = "vink",
            .Omschrijving = vt("Keuringen van installaties bij klanten, met de vervaldatum: zo weet je wie je volgend jaar moet bellen.", "voorbeeld")}
        ' Besides text, choice and date fields, this table uses the bedrag and project field
        ' types. Installatie and Soort are required, while the Resultaat choice stays optional.
        keuringen.Velden.AddRange(New EigenVeld() {V(vt("Installatie", "voorbeeld"), "tekst", verplicht:=True),
            V(vt("Soort", "voorbeeld"), "keuze", vt("AREI huishoudelijk;AREI niet-huishoudelijk;Zonnepanelen;Laadpaal;Bliksemafleider;Andere", "voorbeeld"), verplicht:=True),
            V(vt("Keuringsorganisme", "voorbeeld"), "tekst"),
            V(vt("Gekeurd op", "voorbeeld"), "datum"), V(vt("Vervalt op", "voorbeeld"), "datum"),
            V(vt("Resultaat", "voorbeeld"), "keuze", vt("Conform;Niet conform;Herkeuring nodig", "voorbeeld")),
            V(vt("Kost", "voorbeeld"), "bedrag"), V(vt("Project", "voorbeeld"), "project"),
            V(vt("Opmerking", "voorbeeld"), "lang", inLijst:=False)})

        ' This is the only example with an empty Koppeling.
        Dim auto = New EigenTabel With {.Naam = vt("Voertuigen", "voorbeeld"), .Enkelvoud = vt("Voertuig", "voorbeeld"), .Koppeling = "", .Groep = "EIGEN", .Icoon = "werknemer",
            .Omschrijving = vt("De bestelwagens en auto's: bestuurder, kilometerstand, keuring en onderhoud.", "voorbeeld")}
        auto.Velden.AddRange(New EigenVeld() {V(vt("Nummerplaat", "voorbeeld"), "tekst", verplicht:=True), V(vt("Merk en model", "voorbeeld"), "tekst"),
            V(vt("Bestuurder", "voorbeeld"), "tekst"),
            V(vt("Kilometerstand", "voorbeeld"), "getal"),
            V(vt("Volgende keuring", "voorbeeld"), "datum"), V(vt("Volgend onderhoud", "voorbeeld"), "datum"),
            V(vt("Leasing tot", "voorbeeld"), "datum"),
            V(vt("Opmerking", "voorbeeld"), "lang", inLijst:=False)})

        ' The list keeps the declaration order: Sleutels, then Keuringen, then Voertuigen.
        Return New List(Of EigenTabel) From {sleutels, keuringen, auto}
    End Function

End Module
