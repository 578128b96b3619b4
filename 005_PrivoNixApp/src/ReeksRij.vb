' Holds one month of a named series as an editable row, keeping its own copy of the value and
' source text instead of wrapping a project object. Waarde reuses the formatting and parsing of
' IndexRij; a successful edit sets the source to "met de hand", marks the row touched and raises
' Gewijzigd and a Bron change. Alsgevonden turns the row back into a Projecten.GevondenIndex.
Option Explicit On
Option Strict On
Imports System.ComponentModel

Public Class ReeksRij : Implements INotifyPropertyChanged

    Private Shared ReadOnly Be As Globalization.CultureInfo = System.Globalization.CultureInfo.GetCultureInfo("nl-BE")

    Private ReadOnly _reeks As String

    Private ReadOnly _jaar As Integer
    Private ReadOnly _maand As Integer

    Private _waarde As Double?
    Private _bron As String
    Private _Aangeraakt As Boolean

    Public Property Aangeraakt As Boolean
        Get
            Return _Aangeraakt
        End Get
        Set(value As Boolean)
            _Aangeraakt = value
        End Set
    End Property

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Public Event Gewijzigd()

    Public Sub New(reeks As String, jaar As Integer, maand As Integer, waarde As Double?, bron As String)

        _reeks = reeks
        _jaar = jaar
        _maand = maand

        _waarde = waarde
        _bron = bron

    End Sub

    Public ReadOnly Property Naam As String
        Get
            Return ProjectTaal.MaandJaar(New Date(_jaar, _maand, 1))
        End Get
    End Property

    Public ReadOnly Property Bron As String
        Get
            ' Without a value the placeholder replaces any source text given to the constructor.
            If _waarde Is Nothing Then
                Return Vt("nog niets")
            Else
                Return _bron
            End If
        End Get
    End Property

    Public Property Waarde As String
        Get
            Return IndexRij.Tekst(_waarde)
        End Get
        Set(value As String)

            ' Starting from the current value means unreadable text changes nothing and raises no
            ' events, while blank text clears the value and still counts as a manual edit.
            Dim w = _waarde

            If IndexRij.Lees(value, w) Then

                _waarde = w
                _bron = "met de hand"

                Aangeraakt = True

                RaiseEvent Gewijzigd()
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(Bron)))

            End If

        End Set
    End Property

    Public Function Alsgevonden() As Projecten.GevondenIndex

        ' Waarde is handed over as a plain number, so an empty row becomes NaN rather than a
        ' missing value.
        Return New Projecten.GevondenIndex With {.Reeks = _reeks,
                                                 .Jaar = _jaar,
                                                 .Maand = _maand,
                                                 .Waarde = _waarde.GetValueOrDefault(Double.NaN),
                                                 .Bron = _bron}
    End Function

End Class
