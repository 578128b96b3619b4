' Models overdue invoices grouped per customer, the reminder settings per level and the automatic
' reminder run. Nodig decides whether an automatic run is due on a given date. Selectie picks
' which ready customers get a reminder in that run, using each customer's derived total and
' lateness. LaatstUitgevoerd is what links one run to the next.
Option Strict On

Namespace Documenten
Public Class AanmaningFactuur
    Public Property Nummer As String = ""
    Public Property Soort As FactuurSoort = FactuurSoort.Factuur
    Public Property Datum As Date?
    Public Property Vervaldag As Date?
    Public Property Referentie As String = ""
    Public Property Open As Double
    Public Property Niveau As Integer
    Public Property LaatsteAanmaning As Date?

    Public ReadOnly Property DagenTeLaat As Integer
        Get
            If Not Me.Vervaldag.HasValue Then Return 0
            ' Whole days from the due date to today, clamped at 0, so a missing or future due date
            ' gives 0.
            Return Math.Max(0, (Date.Today - Me.Vervaldag.Value.Date).Days)
        End Get
    End Property
End Class

Public Class AanmaningKlant
    Public Property RelatieId As Integer
    Public Property Klant As String = ""
    Public Property Email As String = ""
    Public Property Contactpersoon As String = ""
    Public Property Taal As Integer = 1
    Public Property Facturen As List(Of AanmaningFactuur) = New List(Of AanmaningFactuur)
    Public Property VolgendNiveau As Integer
    Public Property WachtNog As Integer

    Public ReadOnly Property Totaal As Double
        Get
            Return Facturen.Sum(Function(f) f.Open)
        End Get
    End Property

    Public ReadOnly Property MeestTeLaat As Integer
        Get
            ' Guarded because Max on an empty list throws.
            Return If(Facturen.Count = 0, 0, Facturen.Max(Function(f) f.DagenTeLaat))
        End Get
    End Property

    Public ReadOnly Property LaatsteAanmaning As Date?
        Get
            ' Only invoices already reminded (Niveau above 0) count, and a nullable Max skips
            ' Nothing and yields Nothing when none remain.
            Return Facturen.Where(Function(f) f.Niveau > 0).Max(Function(f) f.LaatsteAanmaning)
        End Get
    End Property

    Public ReadOnly Property IsKlaar As Boolean
        Get
            ' Requires more than half a cent open so that Double rounding residue never triggers a
            ' reminder.
            Return Me.WachtNog <= 0 AndAlso Me.Totaal > 0.005
        End Get
    End Property
End Class

Public Class AanmaningInstellingen
    Public Property Termijnen As Integer() = {30, 60, 90, 100, 120}
    Public Property Intresten As Double() = New Double(4) {}
    Public Property Documenten As String()() = New String()() {New String(4) {}, New String(4) {}, New String(4) {}, New String(4) {}}
    Public Property Bestaat As Boolean
End Class

Public Class AanmaningAutomatisch
    Public Property Aan As Boolean
    ''' <summary>
    ''' In Nodig, value 2 means weekly from Weekdag on, and any other value allows a run every
    ''' weekday.
    ''' </summary>
    Public Property Frequentie As Integer = 2
    Public Property Weekdag As Integer = 1
    Public Property MaxNiveau As Integer = 2
    ''' <summary>Drempel onder dewelke een klant wordt overgeslagen.</summary>
    Public Property MinBedrag As Double = 25.0
    Public Property Bijlagen As Boolean = True
    ''' <summary>Bij overschrijding enkel de klanten met de hoogste openstaande
    ''' bedragen.</summary>
    Public Property MaxPerRun As Integer = 25
    Public Property Uitgesloten As HashSet(Of Integer) = New HashSet(Of Integer)
    Public Property Rapport As String = ""
    Public Property TestAdres As String = ""
    Public Property LaatstUitgevoerd As Date?
End Class

Public NotInheritable Class AanmaningRegels
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Never runs on Saturday or Sunday, and never twice on the same date.
    ''' </summary>
    Public Shared Function Nodig(ByVal i As AanmaningAutomatisch, ByVal nu As Date) As Boolean
        If i Is Nothing OrElse Not i.Aan Then Return False
        If nu.DayOfWeek = DayOfWeek.Saturday OrElse CInt(nu.DayOfWeek) = 0 Then Return False
        If i.LaatstUitgevoerd.HasValue AndAlso i.LaatstUitgevoerd.Value.Date = nu.Date _
        Then Return False
        If i.Frequentie <> 2 Then Return True
        Dim dag As Integer = Math.Max(1, Math.Min(5, i.Weekdag))
        ' Weekdag is clamped to 1..5, and nothing runs before that weekday in the week.
        If CInt(nu.DayOfWeek) < dag Then Return False
        ' Start of the allowed window this week: a Thursday (4) with dag 3 gives Wednesday, so a
        ' run last Tuesday is due again, while one on Wednesday is not.
        Dim weekMa As Date = nu.Date.AddDays(CDbl(dag - CInt(nu.DayOfWeek)))
        Return Not (i.LaatstUitgevoerd.HasValue AndAlso
            i.LaatstUitgevoerd.Value.Date >= weekMa)
    End Function

    Public Shared Function Selectie(ByVal lijst As IEnumerable(Of AanmaningKlant),
        ByVal i As AanmaningAutomatisch) As (Selectie As List(Of AanmaningKlant), Manueel As List(Of (AanmaningKlant, String)), Later As Integer)
        Dim vandaag As New List(Of AanmaningKlant)()
        Dim verworpen As New List(Of (AanmaningKlant, String))()

        ' Largest open totals come first, so the cap below keeps the biggest debts.
        For Each obj As AanmaningKlant In lijst _
        .Where(Function(x) x.IsKlaar) _
        .OrderByDescending(Function(x) x.Totaal)
            ' Order of checks decides the reason reported, while customers under MinBedrag are
            ' dropped without one.
            If i.Uitgesloten.Contains(obj.RelatieId) Then
                verworpen.Add((obj, "uitgesloten van automatisch aanmanen"))
            ElseIf obj.Email = "" Then
                verworpen.Add((obj, "geen e-mailadres"))
            ElseIf obj.VolgendNiveau > i.MaxNiveau Then
                verworpen.Add((obj, $"niveau {obj.VolgendNiveau}: manueel (automatisch tot niveau {i.MaxNiveau})"))
            ElseIf obj.Totaal < i.MinBedrag Then
                Continue For
            Else
                vandaag.Add(obj)
            End If
        Next

        ' A MaxPerRun below 1 still lets one customer through. With 30 eligible and a cap of 25,
        ' uit is 5, the five smallest are removed and 5 is returned as Later.
        Dim cap As Integer = Math.Max(1, i.MaxPerRun)
        Dim uit As Integer = Math.Max(0, vandaag.Count - cap)
        If uit > 0 Then vandaag.RemoveRange(cap, uit)

        Return (vandaag, verworpen, uit)
    End Function
End Class

    ''' <summary>
    ''' Pairs a rate code and a country code with a percentage.
    ''' </summary>
    Public Class BtwTarief
        Public Property Code As Integer
        Public Property Land As Integer
        Public Property Percentage As Double
    End Class
End Namespace
