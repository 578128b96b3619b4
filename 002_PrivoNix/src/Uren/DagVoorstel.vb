' Holds one employee's day in the weekly hours processing: the taps, the already booked lines, the
' proposed lines, plus messages, a holiday name and a schedule. The derived properties build on
' each other: Kleur decides both IsKlaar and which total CelTekst shows.
Namespace Uren
Public Class DagVoorstel
    Public Property MedewerkerId As Integer
    Public Property Naam As String = ""
    Public Property Datum As Date
    Public Property Tikkingen As New List(Of Tikking)
    Public Property Bestaand As New List(Of UrenLijn)
    Public Property Voorstel As New List(Of UrenLijn)
    Public Property Meldingen As New List(Of String)
    Public Property Feestdag As String = ""
    Public Property Rooster As Rooster
    ReadOnly Property UrenVoorstel As Double
        Get
            ' If UrenUitTijden gives a value, that value minus Pauze counts for the line;
            ' otherwise the stored Uren counts with no pause taken off. For example, 8.5 from
            ' times with a 0.5 pause counts as 8.
            Return Me.Voorstel.Sum(Function(l) If(l.UrenUitTijden(), l.Uren) - If(l.UrenUitTijden().HasValue, l.Pauze, 0.0))
        End Get
    End Property
    ReadOnly Property UrenBestaand As Double
        Get
            Return Me.Bestaand.Sum(Function(l) l.Uren)
        End Get
    End Property
    ReadOnly Property IsAfwezigheid As Boolean
        Get
            ' At least one line is required, because All is true on an empty list.
            Return Me.Voorstel.Count > 0 AndAlso Me.Voorstel.All(Function(l) l.ProjectId = "" AndAlso l.Van1 Is Nothing)
        End Get
    End Property
    ReadOnly Property Kleur As DagKleur
        Get
            ' The order of checks sets priority: booked hours beat absence, absence beats a
            ' proposal, and weekend or future dates only matter when nothing else exists.
            If Me.Bestaand.Count > 0 Then Return DagKleur.Grijs
            If Me.IsAfwezigheid Then Return DagKleur.Blauw
            If Me.Voorstel.Count > 0 Then Return If(Meldingen.Count = 0, DagKleur.Groen, DagKleur.Oranje)
            If Me.Tikkingen.Count > 0 Then Return DagKleur.Oranje
            If Me.Datum.DayOfWeek = DayOfWeek.Saturday OrElse Me.Datum.DayOfWeek = DayOfWeek.Sunday OrElse Me.Datum > Date.Today Then Return DagKleur.Niets
            Return DagKleur.Leeg
        End Get
    End Property
    ReadOnly Property IsKlaar As Boolean
        Get
            If Me.Kleur = DagKleur.Groen OrElse Me.Kleur = DagKleur.Blauw Then
                ' A project starting with a question mark keeps even a green or blue day
                ' unfinished.
                Return Me.Voorstel.All(Function(l) Not l.ProjectId.StartsWith("?"))
            End If
            Return False
        End Get
    End Property
    ReadOnly Property CelTekst As String
        Get
            Select Case Me.Kleur
                ' The 0.## format drops trailing zeros, so 7.50 shows as 7.5 and 8.00 as 8.
                Case DagKleur.Grijs : Return $"{UrenBestaand:0.##}"
                Case DagKleur.Oranje, DagKleur.Groen : Return If(Me.Voorstel.Count > 0, $"{UrenVoorstel:0.##}", "?")
                Case DagKleur.Blauw : Return If(Me.Feestdag = "", $"{UrenVoorstel:0.##}", "feest")
                Case DagKleur.Leeg : Return "—"
                Case Else : Return ""
            End Select
        End Get
    End Property
End Class
End Namespace
