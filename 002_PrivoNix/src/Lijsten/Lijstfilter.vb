Namespace Lijsten
Public Class Lijstfilter

    ''' <summary>veld → lijst van waarden; binnen een veld is de aanname OF (minstens één waarde), tussen verschillende velden EN (alle actieve rubrieken)</summary>
    Public Property Enkel As New Dictionary(Of String, List(Of String))(StringComparer.OrdinalIgnoreCase)

    ''' <summary>veld → lijst van waarden die juist uitgesloten worden; binnen een veld is de aanname OF (minstens één uitsluiting), tussen verschillende velden EN</summary>
    Public Property Zonder As New Dictionary(Of String, List(Of String))(StringComparer.OrdinalIgnoreCase)

    ''' <summary>vaste periode (vandaag, week, maand, vorigemaand, jaar, eigen) die elke keer opnieuw berekend wordt; bij eigen gelden de met de hand gezette Van/Tot; leeg = geen datumgrenzen</summary>
    Public Property Periode As String = ""

    '''<summary>startdatum (inclusief); enkel actief bij periode eigen</summary>
    Public Property Van As Date?
    '''<summary>einddatum (inclusief); enkel actief bij periode eigen</summary>
    Public Property Tot As Date?

    ''' <summary>ondergrens van het bedrag</summary>
    Public Property BedragVan As Double?
    ''' <summary>bovengrens van het bedrag</summary>
    Public Property BedragTot As Double?

    Public Property OokPassief As Boolean

    Public ReadOnly Property IsLeeg As Boolean
        Get
            ' OokPassief plays no part here; a fixed period always gives date bounds, so it makes
            ' the filter non-empty, while eigen without Van or Tot does not.
            Return Enkel.Values.All(Function(l) l.Count = 0) AndAlso Zonder.Values.All(Function(l) l.Count = 0) AndAlso Datums(Date.Today).Item1 Is Nothing AndAlso Datums(Date.Today).Item2 Is Nothing AndAlso BedragVan Is Nothing AndAlso BedragTot Is Nothing
        End Get
    End Property

    ''' <summary>de datumgrenzen volgens de periode, berekend vanaf de gegeven dag</summary>
    Public Function Datums(vandaag As Date) As (Van As Date?, Tot As Date?)
        vandaag = vandaag.Date
        Select Case Periode
            Case "vandaag" : Return (vandaag, vandaag)
            Case "week" ' weekstart maandag
                ' DayOfWeek is 0 on Sunday, so (0 + 6) Mod 7 = 6 steps back to Monday; a Wednesday
                ' gives (3 + 6) Mod 7 = 2.
                Dim maandag = vandaag.AddDays(-((CInt(vandaag.DayOfWeek) + 6) Mod 7))
                Return (maandag, maandag.AddDays(6))
            ' the last day is the first of the next month minus one day, e.g. February 2024 ends
            ' on the 29th.
            Case "maand" : Dim maand As New Date(vandaag.Year, vandaag.Month, 1) : Return (maand, maand.AddMonths(1).AddDays(-1))
            ' AddMonths(-1) on 1 January gives 1 December of the previous year.
            Case "vorigemaand" : Dim vorig = (New Date(vandaag.Year, vandaag.Month, 1)).AddMonths(-1) : Return (vorig, vorig.AddMonths(1).AddDays(-1))
            Case "jaar" : Return (New Date(vandaag.Year, 1, 1), New Date(vandaag.Year, 12, 31))
            ' the time of day is dropped; a missing Van or Tot leaves that side open.
            Case "eigen" : Return (Van?.Date, Tot?.Date)
            Case Else : Return (Nothing, Nothing)
        End Select
    End Function

    Public Function Kopie() As Lijstfilter
        Dim k As New Lijstfilter With {.Periode = Periode, .Van = Van, .Tot = Tot, .BedragVan = BedragVan, .BedragTot = BedragTot, .OokPassief = OokPassief}
        ' each list is copied, so changing the copy leaves the original alone; the new
        ' dictionaries again ignore case in field names.
        For Each paar In Enkel : k.Enkel(paar.Key) = New List(Of String)(paar.Value) : Next
        For Each paar In Zonder : k.Zonder(paar.Key) = New List(Of String)(paar.Value) : Next
        Return k
    End Function

    Public Sub ZetEnkel(veld As String, waarde As String, aan As Boolean)
        Zet(Enkel, veld, waarde, aan)
        ' a value is never both included and excluded for one field; switching it on here removes
        ' it from the other side.
        If aan Then Zet(Zonder, veld, waarde, False)
    End Sub

    Public Sub ZetZonder(veld As String, waarde As String, aan As Boolean)
        Zet(Zonder, veld, waarde, aan)
        If aan Then Zet(Enkel, veld, waarde, False)
    End Sub

    Private Shared Sub Zet(lijst As Dictionary(Of String, List(Of String)), veld As String, waarde As String, aan As Boolean)
        Dim l As List(Of String) = Nothing
        Dim idx As Integer
        If Not lijst.TryGetValue(veld, l) Then
            ' switching off a value in an unknown field does nothing and adds no empty entry.
            If Not aan Then Return
            l = New List(Of String)
            lijst(veld) = l
        End If
        idx = l.FindIndex(Function(x) String.Equals(x, waarde, StringComparison.OrdinalIgnoreCase))
        ' a value already present under any case is not added twice.
        If aan AndAlso idx < 0 Then l.Add(waarde)
        If Not aan AndAlso idx >= 0 Then l.RemoveAt(idx)
        ' an empty list is removed, so Enkel and Zonder only hold fields with values.
        If l.Count = 0 Then lijst.Remove(veld)
    End Sub

End Class

''' <summary>een mogelijke waarde van een veld, met het aantal rijen dat die waarde heeft</summary>
Public Class FilterKeuze
    Public Property Veld As String = ""
    Public Property Waarde As String = ""
    Public Property Aantal As Integer
End Class
End Namespace
