Namespace Kbo

    ''' <summary>
    ''' Loading runs in two steps. LaadVolledigAsync first reads the full dump from a zip file,
    ''' which is described as taking a few minutes. AfwerkenAsync then finishes the load. Both
    ''' return the resulting KboStand.
    ''' </summary>
    Public Interface IKbo

        ''' <summary>Instellingen van de KBO-databank.</summary>
        Function InstellingenAsync() As Task(Of KboInstellingen)

        ''' <summary>Instellingen van de KBO-databank bewaren.</summary>
        Function BewaarInstellingenAsync(database As String, login As String, wachtwoord As String) As Task

        ''' <summary>Toestand van het KBO-register.</summary>
        Function StandAsync() As Task(Of KboStand)

        ''' <summary>De volledige dump inladen op de server (een paar minuten).</summary>
        ''' <param name="zipPad">Pad naar het zip-bestand met de volledige dump.</param>
        ''' <param name="voortgang">Voor gebruiker zichtbare beschrijving van wat er gebeurt.</param>
        ''' <param name="annuleer">Afbreken door de gebruiker.</param>
        Function LaadVolledigAsync(zipPad As String, voortgang As IProgress(Of String),
                                    annuleer As Threading.CancellationToken) _
                            As Task(Of KboStand)

        ''' <summary>Het inladen afwerken.</summary>
        ''' <param name="annuleer">Afbreken door de gebruiker.</param>
        ''' <param name="voortgang">Voor gebruiker zichtbare beschrijving van wat er gebeurt.</param>
        Function AfwerkenAsync(voortgang As IProgress(Of String),
                                    annuleer As Threading.CancellationToken) _
                            As Task(Of KboStand)

        ''' <summary>Code en omschrijving van de nace-activiteitssectoren voor de gevraagde versie.</summary>
        Function NaceCodesAsync(versie As Integer, taal As Integer) As Task(Of List(Of KboNace))

        ''' <summary>Aantal ondernemingen voor de velden in het filter van het kbo-scherm.</summary>
        ''' <param name="filter">Het filter uit de toepassing.</param>
        Function TellingenAsync(filter As KboFilter) As Task(Of Dictionary(Of String, Integer))

        ''' <summary>Ondernemingen opzoeken volgens het gegeven filter.</summary>
        Function OndernemingenAsync(filter As KboFilter) As Task(Of KboResultaat)

        ''' <summary>De nummers opzoeken die bewaard zijn onder deze naam.</summary>
        Function KeuzeAsync(naam As String) As Task(Of List(Of String))

        ''' <summary>Ondernemingsnummers bewaren onder deze naam.</summary>
        Function BewaarKeuzeAsync(naam As String, codes As IEnumerable(Of String)) As Task

        ''' <summary>Beschikbare keuzenamen.</summary>
        Function KeuzenamenAsync() As Task(Of List(Of String))

        ''' <summary>De bewaarde keuze verwijderen.</summary>
        Function WisKeuzeAsync(naam As String) As Task

        ''' <summary>Contacten met deze onderneming opvragen.</summary>
        Function ContactenAsync(onderneming As Long) As Task(Of List(Of KboContact))

        ''' <summary>Een contact met een onderneming noteren.</summary>
        ''' <param name="o">De onderneming.</param>
        ''' <param name="c">De contactpersoon.</param>
        ''' <param name="status">De nieuwe status.</param>
        ''' <param name="opvolgenOp">Opvolgdatum, indien van toepassing.</param>
        Function NoteerContactAsync(o As KboOnderneming, c As KboContact, status As String, opvolgenOp As Date?) As Task

        ''' <summary>De status van een onderneming zetten.</summary>
        Function ZetStatusAsync(o As KboOnderneming, status As String, opvolgenOp As Date?) As Task

        ''' <summary>Een onderneming koppelen aan een relatie.</summary>
        Function KoppelRelatieAsync(o As KboOnderneming, relatieId As Integer) As Task

        ''' <summary>De relaties selecteren om te (her)contacteren.</summary>
        Function TeBellenAsync() As Task(Of (aantal As Integer, naam As String))

        ''' <summary>De onderneming opzoeken die bij een relatie hoort.</summary>
        Function ProspectVanRelatieAsync(relatieId As Integer, btw As String) As Task(Of KboOnderneming)

        ''' <summary>De bestanden die op het portaal beschikbaar zijn.</summary>
        Function BestandenOpPortaalAsync() As Task(Of List(Of KboBestand))

        ''' <summary>Gevraagd bestand downloaden naar de gegeven map.</summary>
        ''' <returns>Het downloadpad.</returns>
        Function DownloadAsync(bestand As KboBestand, map As String, voortgang As IProgress(Of String),
                                    annuleer As Threading.CancellationToken) _
                            As Task(Of String)

    End Interface

End Namespace
