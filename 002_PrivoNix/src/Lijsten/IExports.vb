Namespace Lijsten

    ''' <summary>De geplande exports.</summary>
    Public Interface IExports

        ''' <summary>De geplande exports, optioneel enkel deze van een scherm.</summary>
        Function LijstAsync(Optional scherm As String = "") As Task(Of List(Of GeplandeExport))

        ''' <summary>Een geplande export bewaren. Zonder id wordt er toegevoegd.</summary>
        ''' <returns>De id van de export.</returns>
        Function BewaarAsync(e As GeplandeExport) As Task(Of Integer)

        ''' <summary>Een geplande export verwijderen.</summary>
        Function VerwijderAsync(id As Integer) As Task

        ''' <summary>De te draaien exports opeisen.</summary>
        Function OpeisenAsync() As Task(Of List(Of GeplandeExport))

        ''' <summary>De uitvoering van een export noteren.</summary>
        ''' <param name="volgende">De eerstvolgende uitvoering.</param>
        ''' <param name="start">Tijdstip waarop aan de export begonnen is.</param>
        ''' <param name="records">Het aantal rijen.</param>
        ''' <param name="verwijderd">Het aantal verwijderde rijen.</param>
        ''' <param name="toestand">De toestand van het bestand, indien voorzien.</param>
        Function GedaanAsync(id As Integer, bestand As String, fout As String, volgende As Date,
                                    Optional records As Integer = 0, Optional verwijderd As Integer = 0,
                                    Optional toestand As Byte() = Nothing, Optional start As Date? = Nothing) As Task

        ''' <summary>Een proefuitvoering in het logboek zetten.</summary>
        Function ProefGelogdAsync(id As Integer, bestand As String, fout As String, records As Integer, start As Date) As Task

        ''' <summary>De bewaarde toestand van een export opvragen.</summary>
        Function ToestandAsync(id As Integer) As Task(Of Byte())

        ''' <summary>De bewaarde toestand van een export wissen.</summary>
        Function ToestandWissenAsync(id As Integer) As Task

        ''' <summary>De uitvoeringen van een bepaalde export of van alle exports verkrijgen.</summary>
        ''' <param name="id">id van een export. Anders wordt het logboek van alle exports gegeven.</param>
        ''' <param name="maximum">Begrenst het aantal resultaten.</param>
        Function LogboekAsync(Optional id As Integer = 0, Optional maximum As Integer = 200) As Task(Of List(Of ExportRun))

    End Interface

End Namespace
