Imports System.Threading
Imports PrivoNix.Dashboards

Namespace Dashboards
''' <summary>
''' Beschrijving van een dataset. Elke dataset is èèn van twee soorten,
''' een <b>SQL dataset</b> of een <b>Geheugen dataset</b>.<para/>
''' Een SQL dataset kent een SQL-tabel als bron, de informatie voor elke veld of maat
''' is wat SQL daarvoor gebruikt, en de query die alle gevraagde velden en maten ophaalt.
''' <para/>
''' Een Geheugen dataset wordt niet uit SQL opgehaald, maar uit willevekeurig
''' gegevens, meestal uit een <see cref="IErpService"/>, opgehaald. Hier zit geen
''' opbouw van een query aan vast; de dataset als geheel is het <see cref="Rijen"/> gegeven
''' </summary>
Friend Class DatasetDef
    ''' <summary>
    ''' De informatie over deze dataset
    ''' </summary>
    Public Info As New DashboardDataset
    ''' <summary>
    ''' Wat komt er na FROM in een query. Dit is een SQL tabel naam of alias
    ''' </summary>
    Public Bron As String = ""
    ''' <summary>
    ''' De afbeelding van velden naar sql snippets die als voorzet kunnen worden gebruikt,
    ''' inclusif AS-alias
    ''' </summary>
    Public ReadOnly Velden As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' De afbeelding van maten naar sql snippets die als berekening kunnen worden gebruikt,
    ''' excl AS-alias. Een maat wordt meestel berekend mbv SUM, COUNT of andere
    ''' berekeningen die de veel-naar-weinig relatie veroorzaken
    ''' </summary>
    Public ReadOnly Maten As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' De beperking die overal voor deze dataset moet gelden. Meestal Organisatie = '[OId]'.
    ''' '[OId]' wordt door de server ersetzt door de juiste organisatie of vestiging wegens
    ''' rechten. Indien een dataset geen beperking op [Organisatie] mag hebben moet hij
    ''' hem noodzakelijk, ongeacht velden of maten, zelf opgeven
    ''' </summary>
    Public Server As String = ""
    ''' <summary>
    ''' De database waar SQL uit moet worden geneerd
    ''' </summary>
    Public Database As String = ""
    ''' <summary>
    ''' De query timeout voor de sql-dataset
    ''' </summary>
    Public Timeout As Integer = 60
    ''' <summary>
    ''' In sommige gevallen kunnen gegevens niet op een bruikbare manier met sql
    ''' worden opgehaald en dient de bron de gewenste records op andere wijze te
    ''' genieren. Dat maakt dit een geheugendataset, en de regeling van de
    ''' dataset en zijn opbouw lopen via <see cref="GeheugenMaten"/>,
    ''' <see cref="GeheugenMijn"/> en <see cref="Rijen"/>
    ''' </summary>
    Public ReadOnly Property IsGeheugen As Boolean
        Get
            ' Only the presence of Rijen decides the kind, so fields and measures added with Veld
            ' or Maat do not make it a SQL dataset.
            Return Rijen IsNot Nothing
        End Get
    End Property
    ''' <summary>
    ''' Het rekenblad van een geheugendataset. Als de bron geen sql-query kan opstellen
    ''' die alle gewenste gegevens snel ophaalt, kan hij in plaats hiervan dit blad maken.
    ''' Het wordt door de server gebruikt nadat de filters zijn uitgevoerd, waarna
    ''' aggregatie en de uitgang worden afgehandeld. Een rij is uit
    ''' gemak een <b>dictionary</b> van <b>object</b>
    ''' </summary>
    Public Rijen As Func(Of CancellationToken, Task(Of List(Of Dictionary(Of String, Object))))
    ''' <summary>
    ''' De afbeelding van maten van een geheugendataset naar rekeningen die ze bepalen.
    ''' Een rekening resulteert in een getal uit het <see cref="Rijen"/>-rekenblad.
    ''' </summary>
    Public ReadOnly GeheugenMaten As New Dictionary(Of String, Func(Of List(Of Dictionary(Of String, Object)), Double?))(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' De beperking van een geheugendataset, zoals <see cref="Server"/> die van een
    ''' SQL-dataset is
    ''' </summary>
    Public GeheugenMijn As String = ""

    ''' <summary>
    ''' Maak het veld met de gegeven sleutel, naam, sql, soort, lijstveld
    ''' en optionele uitleg in deze dataset
    ''' </summary>
    Public Function Veld(sleutel As String, naam As String, sql As String, Optional soort As String = "tekst", Optional lijstVeld As String = "", Optional uitleg As String = "") As DatasetDef
        ' Info.Velden is appended to, so calling Veld twice with the same key lists the field
        ' twice in Info.
        Info.Velden.Add(New DatasetVeld With {.Sleutel = sleutel, .Naam = naam, .Soort = soort, .LijstVeld = lijstVeld, .Uitleg = uitleg})
        ' The snippet is overwritten instead, ignoring case, so the last call for a key wins;
        ' "Datum" and "datum" share one entry.
        Velden(sleutel) = sql
        ' Returning the dataset itself allows chained definitions such as def.Veld(...).Maat(...).
        Return Me
    End Function

    ''' <summary>
    ''' Maak de maat met de gegeven sleutel, naam, sql,
    ''' formaat, uitleg, optelbaarheid en kostsoort in deze dataset
    ''' </summary>
    Public Function Maat(sleutel As String, naam As String, sql As String, formaat As String, Optional uitleg As String = "", Optional optelbaar As Boolean = True, Optional kost As Boolean = False) As DatasetDef
        ' Info.Maten is shared with GMaat, so a key given to both Maat and GMaat appears twice in
        ' the measure list.
        Info.Maten.Add(New DatasetMaat With {.Sleutel = sleutel, .Naam = naam, .Formaat = formaat, .Uitleg = uitleg, .Optelbaar = optelbaar, .Kost = kost})
        ' Overwrites any earlier snippet for the same key, ignoring case, while Info.Maten keeps
        ' every added entry.
        Maten(sleutel) = sql
        Return Me
    End Function

    ''' <summary>
    ''' Maak de geheugenmaat met de gegeven sleutel,
    ''' naam, rekening, formaat, uitleg, optelbaarheid en kostsoort in deze geheugendataset
    ''' </summary>
    Public Function GMaat(sleutel As String, naam As String, rekening As Func(Of List(Of Dictionary(Of String, Object)), Double?), formaat As String, Optional uitleg As String = "", Optional optelbaar As Boolean = True, Optional kost As Boolean = False) As DatasetDef
        ' The description goes into the same Info.Maten as SQL measures; only the calculation is
        ' stored apart.
        Info.Maten.Add(New DatasetMaat With {.Sleutel = sleutel, .Naam = naam, .Formaat = formaat, .Uitleg = uitleg, .Optelbaar = optelbaar, .Kost = kost})
        ' Double? lets a calculation return Nothing instead of a number; a repeated key replaces
        ' the earlier calculation.
        GeheugenMaten(sleutel) = rekening
        Return Me
    End Function
End Class
End Namespace
