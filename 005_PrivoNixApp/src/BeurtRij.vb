' Wraps one OnderhoudBeurt as a row object that a list can bind to. The visit's fields are passed
' through read-only. A separate Gekozen flag, held only in the row, records whether the row is
' selected and notifies bindings when it is set.
Imports System.ComponentModel
Imports PrivoNix.Onderhoud

Public Class BeurtRij
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Kept for the row's lifetime. Each read-only property reads from it on every access rather
    ''' than copying values at construction.
    ''' </summary>
    Private ReadOnly _beurt As OnderhoudBeurt
    Private _gekozen As Boolean

    Public Sub New(b As OnderhoudBeurt)
        _beurt = b
    End Sub

    Public Property Gekozen As Boolean
        Get
            Return _gekozen
        End Get
        Set(value As Boolean)
            _gekozen = value
            ' Raised on every assignment, even when the value is unchanged. The name string must
            ' match the property name exactly, or bound controls will not refresh.
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Gekozen"))
        End Set
    End Property

    Public ReadOnly Property Datum As Date
        Get
            Return _beurt.Datum
        End Get
    End Property

    Public ReadOnly Property ContractId As String
        Get
            Return _beurt.ContractId
        End Get
    End Property

    Public ReadOnly Property Klant As String
        Get
            Return _beurt.Klant
        End Get
    End Property

    Public ReadOnly Property Gemeente As String
        Get
            Return _beurt.Gemeente
        End Get
    End Property

    Public ReadOnly Property Route As String
        Get
            Return _beurt.Route
        End Get
    End Property

    Public ReadOnly Property Omschrijving As String
        Get
            Return _beurt.Omschrijving
        End Get
    End Property

    Public ReadOnly Property Toestand As String
        Get
            Return _beurt.Toestand
        End Get
    End Property

    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) _
        Implements INotifyPropertyChanged.PropertyChanged
End Class
