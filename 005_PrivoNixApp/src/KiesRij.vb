Imports System.ComponentModel

''' <summary>
''' Een rij om aan te vinken in een lijst (boekhouding): het item, het vinkje Kiezen en een melding.
''' Ververs laat het rooster alle kolommen van het item opnieuw lezen.
''' </summary>
Public Class KiesRij(Of T)
    Implements INotifyPropertyChanged

    Private _kiezen As Boolean
    Private _melding As String = ""

    Public Sub New(item As T)
        Me.Item = item
    End Sub

    Public ReadOnly Property Item As T

    ''' <summary>Of de rij meedoet met een actie op de gekozen rijen.</summary>
    Public Property Bladerbaar As Boolean = True

    Public Property Kiezen As Boolean
        Get
            Return _kiezen
        End Get
        Set(value As Boolean)
            _kiezen = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(Kiezen)))
        End Set
    End Property

    Public Property Melding As String
        Get
            Return _melding
        End Get
        Set(value As String)
            _melding = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(Melding)))
        End Set
    End Property

    Public Sub Ververs()
        ' An empty property name tells bindings that every property changed.
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(String.Empty))
    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
End Class
