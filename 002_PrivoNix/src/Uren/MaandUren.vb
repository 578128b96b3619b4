' Holds one month of hour lines together with the reference data needed to interpret them, such as
' employees, pay codes, holidays, processing rules and absence code sets, and derives per-employee
' views from it. Every query rescans Lijnen on each call with no caching, so changes to the lists
' show up immediately. Jaar and Maand must form a valid month before Eerste, Dagen, Ontbrekend or
' PerWeek are used. Cel relies on SoortAfwezig, and Ontbrekend relies on IsWerkdag.
Namespace Uren
Public Class MaandUren
    Public Property Jaar As Integer
    Public Property Maand As Integer
    Public Property Medewerkers As New List(Of (Id As Integer, Naam As String))
    Public Property Lijnen As New List(Of UrenLijn)
    Public Property Looncodes As New List(Of Looncode)
    Public Property Feestdagen As New Dictionary(Of Date, String)
    Public Property Regels As New VerwerkRegels
    Public Property Ploegen As New List(Of Ploeg)
    Public Property VerlofCodes As New HashSet(Of Integer)
    Public Property AndereAfwezig As New HashSet(Of Integer)

    ''' <summary>
    ''' The Date constructor throws if Jaar or Maand is out of range, for example when Maand is
    ''' still 0.
    ''' </summary>
    Public ReadOnly Property Eerste As Date
        Get
            Return New Date(Jaar, Maand, 1)
        End Get
    End Property

    Public ReadOnly Property Dagen As Integer
        Get
            Return Date.DaysInMonth(Jaar, Maand)
        End Get
    End Property

    ''' <summary>
    ''' Holidays are looked up by date only, so a time component on d does not hide a holiday.
    ''' </summary>
    Public Function IsWerkdag(d As Date) As Boolean
        Return d.DayOfWeek <> DayOfWeek.Saturday AndAlso d.DayOfWeek <> DayOfWeek.Sunday AndAlso Not Feestdagen.ContainsKey(d.Date)
    End Function

    Public Function Van(mw As Integer) As IEnumerable(Of UrenLijn)
        Return Lijnen.Where(Function(l) l.MedewerkerId = mw)
    End Function

    Public Function UrenOp(mw As Integer, d As Date) As Double
        Return Lijnen.Where(Function(l) l.MedewerkerId = mw AndAlso l.Datum = d.Date).Sum(Function(l) l.Uren)
    End Function

    ''' <summary>
    ''' The checks run in order, so the three rule codes take precedence over both sets and over the
    ''' pay code factor. Code 0 is never treated as an absence. An unknown code returns an empty
    ''' string.
    ''' </summary>
    Public Function SoortAfwezig(looncode As Integer) As String
        If looncode = 0 Then Return ""
        If looncode = Regels.LooncodeVerlof Then Return "V"
        If looncode = Regels.LooncodeZiek Then Return "Z"
        If looncode = Regels.LooncodeFeestdag Then Return "F"
        If VerlofCodes.Contains(looncode) Then Return "V"
        If AndereAfwezig.Contains(looncode) Then Return "A"

        Dim lc = Looncodes.FirstOrDefault(Function(x) x.Id = looncode)
        If lc IsNot Nothing AndAlso lc.FactorKost <= -100 Then Return "A"

        Return ""
    End Function

    ''' <summary>
    ''' A day shows a letter only when every line on it maps to the same non-empty category. Lines
    ''' that mix V with ordinary work fall back to summed hours, so 7.5 and 0.25 give "7.75", using
    ''' the current culture's decimal separator.
    ''' </summary>
    Public Function Cel(mw As Integer, d As Date) As String
        Dim ll = Lijnen.Where(Function(x) x.MedewerkerId = mw AndAlso x.Datum = d.Date).ToList()
        If ll.Count = 0 Then Return ""

        Dim categories = ll.Select(Function(x) SoortAfwezig(x.Looncode)).Distinct().ToList()
        If categories.Count = 1 AndAlso categories(0) <> "" Then Return categories(0)

        Return ll.Sum(Function(x) x.Uren).ToString("0.##")
    End Function

    ''' <summary>
    ''' Counts working days with no line at all for the employee. The loop stops after today, so
    ''' future days in the month are not reported as missing.
    ''' </summary>
    Public Function Ontbrekend(mw As Integer) As Integer
        Dim n As Integer = 0
        For i As Integer = 0 To Dagen - 1
            Dim d = Eerste.AddDays(i)
            If d > Date.Today Then Exit For
            If IsWerkdag(d) AndAlso Not Lijnen.Any(Function(l) l.MedewerkerId = mw AndAlso l.Datum = d) Then n += 1
        Next

        Return n
    End Function

    Public Function GebruikteLooncodes() As List(Of Integer)
        Return Lijnen.Select(Function(l) l.Looncode).Distinct().OrderBy(Function(x) x).ToList()
    End Function

    Public Function LooncodeNaam(id As Integer) As String
        If id = 0 Then Return "Zonder looncode"

        Dim lc = Looncodes.FirstOrDefault(Function(x) x.Id = id)
        Return If(lc Is Nothing, $"Looncode {id}", lc.Naam)
    End Function

    Public Function PerLooncode(mw As Integer) As Dictionary(Of Integer, Double)
        Return Van(mw).GroupBy(Function(l) l.Looncode).ToDictionary(Function(g) g.Key, Function(g) g.Sum(Function(l) l.Uren))
    End Function

    ''' <summary>
    ''' A mw of 0 includes all employees. Naam is the first non-empty project name, or "" when none
    ''' exists. Kost adds kilometre cost to the line cost. Results are sorted by hours, highest
    ''' first.
    ''' </summary>
    Public Function PerProject(Optional mw As Integer = 0) As List(Of (Project As String, Naam As String, Uren As Double, Kost As Double, Verkoop As Double))
        Return Lijnen.Where(Function(l) mw = 0 OrElse l.MedewerkerId = mw) _
            .GroupBy(Function(l) l.ProjectId) _
            .Select(Function(g) (Project:=g.Key, Naam:=g.Select(Function(x) x.ProjectNaam).FirstOrDefault(Function(x) x <> ""), Uren:=g.Sum(Function(x) x.Uren), Kost:=g.Sum(Function(x) x.TotaalKost + x.TotaalKmKost), Verkoop:=g.Sum(Function(x) x.TotaalVerkoop))) _
            .Select(Function(x) (Project:=x.Project, Naam:=If(x.Naam, ""), Uren:=x.Uren, Kost:=x.Kost, Verkoop:=x.Verkoop)) _
            .OrderByDescending(Function(x) x.Uren) _
            .ToList()
    End Function

    ''' <summary>
    ''' Collects the ISO weeks touched by the month in date order. The first days of a month can
    ''' belong to the previous year's week 52 or 53. Each week then sums the employee's lines by
    ''' week number only.
    ''' </summary>
    Public Function PerWeek(mw As Integer) As List(Of (Week As Integer, Uren As Double))
        Dim rv As New List(Of (Week As Integer, Uren As Double))
        Dim d As Date = Eerste
        Do While d.Month = Maand
            Dim w = System.Globalization.ISOWeek.GetWeekOfYear(d)
            If Not rv.Any(Function(x) x.Week = w) Then rv.Add((w, 0))
            d = d.AddDays(1)
        Loop

        Return rv.Select(Function(wk) (Week:=wk.Week, Uren:=Van(mw).Where(Function(l) System.Globalization.ISOWeek.GetWeekOfYear(l.Datum) = wk.Week).Sum(Function(l) l.Uren))).Select(Function(wk) (Week:=wk.Week, Uren:=wk.Uren)).ToList()
    End Function
End Class
End Namespace
