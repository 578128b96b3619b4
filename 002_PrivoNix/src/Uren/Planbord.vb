Namespace Uren
''' <summary>
''' De data voor één planbord — geladen in één keer.
''' </summary>
Public Class Planbord
    Public Property Van As Date
    Public Property Dagen As Integer
    Public Property Medewerkers As New List(Of (Id As Integer, Naam As String))
    Public Property Items As New List(Of PlanbordItem)
    Public Property Afwezig As New Dictionary(Of (Mw As Integer, Datum As Date), String)
    Public Property Feestdagen As New Dictionary(Of Date, String)
    Public Property Dagtaken As New Dictionary(Of (Mw As Integer, Dag As Integer), Double)

    ''' <summary>De items van één medewerker op één dag, chronologisch.</summary>
    Public Function Op(mw As Integer, d As Date) As List(Of PlanbordItem)
        ' Items without a date are skipped, and the time of day is dropped on both sides before
        ' comparing. All-day items sort first. Any other item must have Van set, or Value throws.
        ' Items with the same start fall back to Soort.
        Return Items.Where(Function(i) i.MedewerkerId = mw AndAlso i.Datum.HasValue AndAlso i.Datum.Value.Date = d.Date) _
                    .OrderBy(Function(i) If(i.HeleDag, TimeSpan.Zero, i.Van.Value)) _
                    .ThenBy(Function(i) i.Soort).ToList()
    End Function

    ''' <summary>De dagtaak van een medewerker: de standaard, tenzij anders ingesteld.</summary>
    Public Function DagtaakVan(mw As Integer, d As Date) As Double
        ' DayOfWeek counts Sunday as 0. Adding six and taking Mod 7 makes Monday 0 and Sunday 6,
        ' the numbering Dagtaken keys use. For Sunday: (0 + 6) Mod 7 = 6.
        Dim dag As Integer = CInt(d.DayOfWeek + 6) Mod 7
        Dim uur As Double
        If Dagtaken.TryGetValue((mw, dag), uur) Then Return uur
        ' Without an entry, days 0–4 (Monday to Friday) default to 8 hours and the weekend to 0.
        Return If(dag < 5, 8, 0)
    End Function
End Class

''' <summary>
''' Een planbord met welke medewerkers erop staan — of welke weggelaten worden.
''' </summary>
Public Class PlanbordBord
    ''' <summary>De PlanningCode waarop het bord matcht.</summary>
    Public Property Code As String = ""
    Public Property Naam As String = ""
    ''' <summary>Welke medewerkers erop staan — of net niet, bij AllesBehalve.</summary>
    Public Property Medewerkers As New List(Of Integer)
    ''' <summary>True: alle medewerkers staan erop, behalve deze lijst.</summary>
    Public Property AllesBehalve As Boolean

    ''' <summary>Staat deze medewerker op dit bord?</summary>
    Public Function Toont(medewerker As Integer) As Boolean
        ' True when list membership matches the mode. With AllesBehalve False only listed
        ' employees show; with True everyone except them shows. An empty list therefore shows
        ' nobody or everyone.
        Return Medewerkers.Contains(medewerker) = Not AllesBehalve
    End Function

    Public Overrides Function ToString() As String
        ' Falls back to the bare Code when Naam is empty or just repeats it.
        Return If(Naam = "" OrElse Naam = Code, Code, $"{Code} · {Naam}")
    End Function
End Class

''' <summary>
''' Alle planning in één keer.
''' </summary>
Public Class TaltenixMobilePlanning
    Public Property Items As New List(Of PlanbordItem)
    Public Property Borden As New List(Of PlanbordBord)
    ''' <summary>De ingestelde codes waar geen PlaningListItem aan hangt — ter inspectie.</summary>
    Public Property NietGekoppeld As New List(Of String)
    ''' <summary>De reden(en) dat Borden niet gevuld raakte — leeg als alles klopte.</summary>
    Public Property Meldingen As New List(Of String)
    ''' <summary>De bron van de planning.</summary>
    Public Property Bron As String = ""
End Class

''' <summary>
''' Een afspraak heen en weer via de mobiele app.
''' </summary>
Public Class TaltenixMobileAfspraak
    ''' <summary>PlaningListItem.doc_nr.</summary>
    Public Property Id As Integer
    ''' <summary>De medewerker van de afspraak.</summary>
    Public Property MedewerkerId As Integer
    ''' <summary>De medewerker in de cloud zelf, los van MedewerkerId.</summary>
    Public Property CloudMedewerker As Integer
    Public Property Van As Date
    Public Property Tot As Date
    Public Property HeleDag As Boolean
    Public Property Onderwerp As String = ""
    Public Property Omschrijving As String = ""
    Public Property Locatie As String = ""
    ''' <summary>0 zonder label.</summary>
    Public Property LabelId As Integer
    ''' <summary>Of de afspraak gewijzigd mag worden.</summary>
    Public Property Bewerkbaar As Boolean = True
End Class

''' <summary>
''' De keuzelijsten voor het Afspraak-formulier.
''' </summary>
Public Class TaltenixMobileKeuzes
    Public Property Labels As New List(Of (Id As Integer, Code As String, Naam As String))
    Public Property Medewerkers As New List(Of (Mw As Integer, Id As Integer, Naam As String))
End Class
End Namespace
