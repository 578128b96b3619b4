' Holds the data types for entering and importing hours: single hour lines, a week of lines for
' one employee, and the choice lists used while filling them in. An UrenLijn can derive its hours
' from up to two time windows through UrenUitTijden, and TijdTekst formats those windows for
' display. IsVast combines the source, invoiced and closed flags into one lock test. UrenWeek
' derives week closure and per-day totals from its lines. The other classes are data holders whose
' ToString overrides supply display text.
Namespace Uren
Public Class TikkingImport
    ''' <summary>
    ''' All three lists start empty, so an importer can add to them without null checks.
    ''' </summary>
    Public Property Tikkingen As New List(Of Uren.Tikking)
    Public Property Kolommen As New List(Of String)
    Public Property Meldingen As New List(Of String)
End Class


Public Class UrenLijn
    Public Property Datum As DateTime
    Public Property MedewerkerId As Integer
    Public Property Volgnr As Integer
    Public Property ProjectId As String = ""
    Public Property ProjectNaam As String = ""
    Public Property Fase As Integer
    ''' <summary>
    ''' Tijden zijn optioneel: ontbrekende tijden betekenen dat het cijfer
    ''' handmatig wordt opgegeven in <see cref="Uren"/>.
    ''' </summary>
    Public Property Van1 As TimeSpan?
    Public Property Tot1 As TimeSpan?
    Public Property Van2 As TimeSpan?
    Public Property Tot2 As TimeSpan?
    Public Property Uren As Double
    Public Property Pauze As Double
    Public Property Looncode As Integer
    Public Property Uurcode As Integer
    Public Property Omschrijving As String = ""
    Public Property Validatie As Integer
    Public Property Factureren As Boolean
    Public Property Km As Double
    Public Property Vervoer As Integer
    Public Property KmFactureren As Boolean
    Public Property Kostprijs As Double
    Public Property Verkoopprijs As Double
    Public Property TotaalKost As Double
    Public Property TotaalVerkoop As Double
    Public Property TotaalKmKost As Double
    ''' <summary>
    ''' Defaults to 1, so a new line is not locked by its source; only the value 7 makes
    ''' IsVanWerkbon, and therefore IsVast, true.
    ''' </summary>
    Public Property Bron As Integer = 1
    Public Property Document As String = ""
    Public Property Gefactureerd As Boolean
    Public Property Afgesloten As Boolean

    ''' <summary>
    ''' Som van de tijdsintervallen Van1–Tot1 / Van2–Tot2, als er minstens
    ''' één volledig paar ingevuld is.
    ''' </summary>
    Public Function UrenUitTijden() As Double?
        Dim totaal As Double = 0
        Dim heeftTijd As Boolean = False
        ' A pair with only one side filled is skipped entirely rather than counted as zero, and it
        ' does not set heeftTijd.
        For Each interval In {(Van1, Tot1), (Van2, Tot2)}
            If interval.Item1.HasValue AndAlso interval.Item2.HasValue Then
                Dim duur = (interval.Item2.Value - interval.Item1.Value).TotalHours
                ' Example: 22:00 to 02:00 gives -20 hours, plus 24 gives 4; an end equal to the
                ' start gives 0, never 24.
                If duur < 0 Then duur += 24   ' passage over middernacht
                totaal += duur
                heeftTijd = True
            End If
        Next
        ' Returning Nothing instead of 0 lets callers tell "no complete time pair" apart from a
        ' real zero, such as 08:00 to 08:00.
        If Not heeftTijd Then Return Nothing
        ' Example: 08:00 to 12:20 is 4.333... hours, stored as 4.33.
        Return Math.Round(totaal, 2)
    End Function

    ''' <summary>Lijn afkomstig van een werkbon.</summary>
    Public ReadOnly Property IsVanWerkbon As Boolean
        Get
            Return Bron = 7
        End Get
    End Property

    ''' <summary>
    ''' Lijnen van een werkbon, gefactureerde en afgesloten lijnen liggen vast.
    ''' </summary>
    Public ReadOnly Property IsVast As Boolean
        Get
            Return IsVanWerkbon OrElse Gefactureerd OrElse Afgesloten
        End Get
    End Property

    ''' <summary>Tijdvensters voor weergave, bv. 08:30–12:00  13:00–16:30.</summary>
    Public ReadOnly Property TijdTekst As String
        Get
            ' An incomplete pair yields an empty string, which the Where filter below removes, so
            ' a single window shows without a trailing separator.
            Dim v = Function(van As TimeSpan?, tot As TimeSpan?) If(van.HasValue AndAlso tot.HasValue, $"{van.Value:hh\:mm}–{tot.Value:hh\:mm}", "")
            Return String.Join("  ", {v(Van1, Tot1), v(Van2, Tot2)}.Where(Function(x) x <> ""))
        End Get
    End Property

    ''' <summary>Ondiepe kopie van de lijn.</summary>
    Public Function Kopie() As UrenLijn
        ' Every property is a value type, a nullable or a string, so the copy shares no mutable
        ' state with the original.
        Return DirectCast(MemberwiseClone(), UrenLijn)
    End Function
End Class


Public Class Medewerker
    Public Property Id As Integer
    Public Property Naam As String = ""
    Public Property Code As String = ""
    Public Property StandaardVervoer As Integer

    Public Overrides Function ToString() As String
        Return Naam
    End Function
End Class


Public Class Looncode
    Public Property Id As Integer
    Public Property Naam As String = ""
    Public Property FactorKost As Double
    Public Property FactorVerkoop As Double

    Public Overrides Function ToString() As String
        ' Id 0 is shown as "(geen)"; otherwise the id comes before the name, for example "12
        ' Naam".
        Return If(Id <> 0, $"{Id} {Naam}", "(geen)")
    End Function
End Class


Public Class Keuze
    Public Property Id As Integer
    Public Property Naam As String = ""

    Public Overrides Function ToString() As String
        Return Naam
    End Function
End Class


Public Class Ploeg
    Public Property Id As Integer
    Public Property Naam As String = ""
    Public Property Medewerkers As New List(Of Integer)
End Class


''' <summary>Keuzelijsten voor het invullen van uren.</summary>
Public Class UrenKeuzes
    Public Property Medewerkers As New List(Of Medewerker)
    Public Property Looncodes As New List(Of Looncode)
    Public Property Uurcodes As New List(Of Keuze)
    Public Property Fases As New List(Of Keuze)
    Public Property Ploegen As New List(Of Ploeg)
End Class


Public Class ProjectKeuze
    Public Property Id As String = ""
    Public Property Naam As String = ""
    Public Property Klant As String = ""
    Public Property Actief As Boolean
    Public Property Vergrendeld As Boolean

    Public Overrides Function ToString() As String
        ' Without an id only the name is shown; the client in parentheses is appended only when
        ' Klant is not empty.
        Return If(Id = "", Naam, $"{Id} · {Naam}" & If(Klant <> "", $" ({Klant})", ""))
    End Function
End Class


Public Class ProjectStandaard
    Public Property Validatie As Integer
    Public Property Factureren As Boolean
    Public Property KmFactureren As Boolean
    Public Property Uurcode As Integer
    Public Property Looncode As Integer
    Public Property Fase As Integer
    Public Property Omschrijving As String = ""
    Public Property Km As Double
End Class


Public Class UrenWeek
    Public Property MedewerkerId As Integer
    Public Property Maandag As Date
    Public Property Lijnen As New List(Of UrenLijn)

    Public ReadOnly Property Afgesloten As Boolean
        Get
            ' A week with no lines counts as not closed, and a single open line makes the whole
            ' week open.
            Return Lijnen.Count > 0 AndAlso Lijnen.All(Function(l) l.Afgesloten)
        End Get
    End Property

    Public Function UrenOp(d As Date) As Double
        ' Only d's date part is used, so a line matches only when its Datum has no time of day;
        ' with no matching lines the sum is 0.
        Return Lijnen.Where(Function(l) l.Datum = d.Date).Sum(Function(l) l.Uren)
    End Function
End Class
End Namespace
