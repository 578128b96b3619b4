' Route stores meters and seconds between two Plaats values and derives rounded kilometers and
' minutes; RouteFout carries a status that tells callers when to stop.
Namespace Routes
Public Class Route
    Public Property Meters As Double
    Public Property Seconden As Double
    Public Property Van As Plaats
    Public Property Naar As Plaats

    Public ReadOnly Property Km As Double
        Get
            ' Rounds to whole kilometers, with halves going up: 1500 meters gives 2.
            Return Math.Round(Meters / 1000, MidpointRounding.AwayFromZero)
        End Get
    End Property

    Public ReadOnly Property Minuten As Integer
        Get
            ' Whole minutes, with halves going up: 90 seconds gives 2.
            Return CInt(Math.Round(Seconden / 60, MidpointRounding.AwayFromZero))
        End Get
    End Property
End Class

Public Class RouteFout
    Inherits Exception

    ''' <summary>
    ''' Omitting status leaves it 0, so MoetStoppen is False.
    ''' </summary>
    Public Sub New(uitleg As String, Optional status As Integer = Nothing)
        MyBase.New(uitleg)
        _Status = status
    End Sub

    Private _Status As Integer
    Public ReadOnly Property Status As Integer
        Get
            Return _Status
        End Get
    End Property

    Public ReadOnly Property MoetStoppen As Boolean
        Get
            ' True only for these four status codes.
            Return (Status = 401) OrElse (Status = 403) OrElse (Status = 429) OrElse (Status = -1)
        End Get
    End Property
End Class
End Namespace
