' Settings for turning taps into hour lines: rounding, pause handling, wage codes, a default
' schedule and a daily hour cap, each with a default.
Namespace Uren
Public Class VerwerkRegels

    Public Property Kwartier As Boolean = True

    Public Property PauzeModus As Integer = 2
    Public Property PauzeMinuten As Integer = 30
    Public Property PauzeVanafUren As Double = 6
    ''' <summary>
    ''' The default pause window, 12:00 to 12:30, matches PauzeMinuten of 30.
    ''' </summary>
    Public Property PauzeVan As TimeSpan = New TimeSpan(12, 0, 0)
    Public Property PauzeTot As TimeSpan = New TimeSpan(12, 30, 0)

    Public Property Ritten As Integer

    Public Property WerkLooncode As Integer = 1
    Public Property StandaardProject As String = ""

    Public Property LooncodeVerlof As Integer = 11
    Public Property LooncodeZiek As Integer = 12
    Public Property LooncodeFeestdag As Integer = 5

    ''' <summary>
    ''' Five entries each, by default 7:00 to 15:30, which is an 8.5 hour span.
    ''' </summary>
    Public Property RoosterBegin As TimeSpan() = {
        New TimeSpan(7, 0, 0), New TimeSpan(7, 0, 0),
        New TimeSpan(7, 0, 0), New TimeSpan(7, 0, 0), New TimeSpan(7, 0, 0)
        }
    Public Property RoosterEinde As TimeSpan() = {
        New TimeSpan(15, 30, 0), New TimeSpan(15, 30, 0),
        New TimeSpan(15, 30, 0), New TimeSpan(15, 30, 0), New TimeSpan(15, 30, 0)
        }

    Public Property MaxUren As Double = 11

End Class
End Namespace
