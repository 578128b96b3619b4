' Presents one distance address as a bindable row: the read-only values come straight from the
' wrapped source, and the editable values live in the row and raise PropertyChanged each time they
' are set. Bewaard writes the new distance back into the source, clears the take-over flag, sets a
' note and announces Nu.
Imports System.ComponentModel
Imports PrivoNix.Afdrukken
Imports PrivoNix.Data.Relaties
Imports PrivoNix.Data.Routes

Public Class AfstandRegel
    Implements INotifyPropertyChanged

    Event PropertyChanged As PropertyChangedEventHandler _
       Implements INotifyPropertyChanged.PropertyChanged

    Private _Bron As AfstandAdres
    Public ReadOnly Property Bron As AfstandAdres
        Get
            Return _Bron
        End Get
    End Property

    Friend Property Plaats As Plaats

    Sub New(bron As AfstandAdres)
        _Bron = bron
    End Sub

    Public ReadOnly Property Relatie As String
        Get
            Return Bron.Relatie
        End Get
    End Property

    Public ReadOnly Property Waar As String
        Get
            ' Volgnr 0 is shown with a fixed label in place of the source's name.
            If Bron.Volgnr = 0 Then
                Return Vt("Adres van de relatie")
            Else
                Return Bron.Naam
            End If
        End Get
    End Property

    Public ReadOnly Property Adres As String
        Get
            Return Bron.AlsRouteadres().ToString()
        End Get
    End Property

    Public ReadOnly Property Nu As Double?
        Get
            ' A stored distance of 0 counts as unknown and shows as empty, so a true zero distance
            ' never appears.
            Return If(Bron.Afstand = 0, New Double?(), New Double?(Bron.Afstand))
        End Get
    End Property

    Private _nieuw As Double?
    Public Property Nieuw As Double?
        Get
            Return _nieuw
        End Get
        Set(value As Double?)
            _nieuw = value
            Meld("Nieuw")
        End Set
    End Property

    Private _minuten As Integer?
    Public Property Minuten As Integer?
        Get
            Return _minuten
        End Get
        Set(value As Integer?)
            _minuten = value
            Meld("Minuten")
        End Set
    End Property

    Private _gevonden As String = ""
    Public Property Gevonden As String
        Get
            Return _gevonden
        End Get
        Set(value As String)
            _gevonden = value
            Meld("Gevonden")
        End Set
    End Property


    Private _opmerking As String = ""
    Public Property Opmerking As String
        Get
            Return _opmerking
        End Get
        Set(value As String)
            _opmerking = value
            Meld("Opmerking")
        End Set
    End Property

    Private _overnemen As Boolean
    Public Property Overnemen As Boolean
        Get
            Return _overnemen
        End Get
        Set(value As Boolean)
            ' Overnemen can only become True while Nieuw has a value; setting True with Nieuw
            ' empty stores False but still raises the event.
            _overnemen = value AndAlso _nieuw.HasValue
            Meld("Overnemen")
        End Set
    End Property

    Friend Sub Bewaard()
        ' With Nieuw empty this writes 0, which Nu then shows as no distance.
        Bron.Afstand = _nieuw.GetValueOrDefault
        Overnemen = False
        Opmerking = Vt("Bewaard.")
        ' Nu reads Bron directly and has no setter, so its change must be announced by hand after
        ' the write.
        Meld("Nu")
    End Sub

    ''' <summary>
    ''' The name is a plain string, so it must match the property exactly for bindings to refresh.
    ''' </summary>
    Private Sub Meld(naam As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(naam))
    End Sub
End Class
