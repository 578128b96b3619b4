' Wraps one UblAankoop as a bindable row that turns its fields into display strings and tracks a
' per-row choice, journal, message and failure flag. The Journaal, Melding and Mislukt setters
' also raise PropertyChanged for the derived Toestand, so a bound status column refreshes with
' them. The row's own journal and message override the wrapped record's values only once they are
' set.
Imports PrivoNix.Aankoop

Public Class UblRij : Implements ComponentModel.INotifyPropertyChanged
    Private _Ubl As UblAankoop
    Private _kiezen As Boolean
    Private _journaal As String
    Private _melding As String = ""
    Private _Mislukt As Boolean

    Public Sub New(ByVal u As UblAankoop)
        _Ubl = u
        ' A row starts ticked only when the purchase is not yet imported and has no error text.
        _kiezen = Not u.IsGeimporteerd AndAlso u.Fout = ""
    End Sub
    Public ReadOnly Property Ubl As UblAankoop
        Get
            Return _Ubl
        End Get
    End Property
    Public Property Kiezen As Boolean
        Get
            Return _kiezen
        End Get
        Set(value As Boolean)
            ' Ticking an imported or faulty record is forced back to False, but the event still
            ' fires, so a bound checkbox snaps back.
            If value Then
                If Ubl.IsGeimporteerd OrElse Ubl.Fout <> "" Then
                    value = False
                End If
            End If
            _kiezen = value
            RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs(NameOf(Kiezen)))
        End Set

    End Property
    Public ReadOnly Property Leverancier As String
        Get

            ' With an empty supplier name, LeverancierId 0 and no error, this yields the
            ' translated "(onbekend)" followed by " · nieuw".
            Return (If(Ubl.Leverancier <> "", Ubl.Leverancier, Vt("(onbekend)"))) & If(Ubl.LeverancierId = 0 AndAlso Ubl.Fout = "", Vt(" · nieuw"), "")
        End Get
    End Property
    Public ReadOnly Property Factuurnummer As String
        Get

            Return (If(Ubl.IsCreditnota, "CN ", "")) & Ubl.Factuurnummer
        End Get
    End Property
    Public ReadOnly Property Datum As String
        Get

            Return Ubl.Datum
        End Get
    End Property
    Public ReadOnly Property Excl As String
        Get
            Return Ubl.Excl
        End Get
    End Property
    Public ReadOnly Property Btw As String
        Get
            Return Ubl.Btw
        End Get
    End Property
    Public ReadOnly Property Incl As String
        Get
            Return Ubl.Incl
        End Get
    End Property
    Public Property Journaal As String
        Get
            ' Only Nothing falls back to the record's journal; an explicitly set empty string is
            ' kept and counts as no journal.
            Return If(_journaal, Ubl.Journaal)
        End Get
        Set(value As String)
            _journaal = value
            RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs(NameOf(Journaal)))
            RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs(NameOf(Toestand)))
        End Set

    End Property
    Public Property Melding As String
        Get
            ' The initial empty message shows the record's error text instead.
            Return If(_melding = "", Ubl.Fout, _melding)
        End Get
        Set(value As String)
            _melding = value
            RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs(NameOf(Melding)))
            RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs(NameOf(Toestand)))
        End Set

    End Property
    Public Property Mislukt As Boolean
        Get
            Return _Mislukt
        End Get
        Set(value As Boolean)
            _Mislukt = value
            RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs(NameOf(Mislukt)))
            RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs(NameOf(Toestand)))
        End Set
    End Property

    Public ReadOnly Property Toestand As String
        Get
            ' Failure or error wins over everything; otherwise a non-empty journal means
            ' "Afgewerkt", else "Open".
            Return If(Mislukt OrElse Ubl.Fout <> "", "Probleem", If(Journaal <> "", "Afgewerkt", "Open"))
        End Get
    End Property

    Public Event PropertyChanged As ComponentModel.PropertyChangedEventHandler Implements ComponentModel.INotifyPropertyChanged.PropertyChanged
End Class
