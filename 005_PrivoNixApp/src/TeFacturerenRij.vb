' Wraps one maintenance invoicing record so a list can display and select it. Its fields are
' exposed read-only, and the selection flag raises change notifications. A row starts selected
' only when it carries an amount to invoice, and the getter masks the flag for rows without one.
' The remark is offered translated for French by trying a whole-string translation first and then
' a few known prefixes.
Imports Avalonia.Controls
Imports Avalonia.Layout
Imports Avalonia.Media
Imports PrivoNix.Onderhoud

''' <summary>Een rij uit het onderhoudsdossier in de te-factureren-dialoog.
''' Alleen rijen met een te-factureren bedrag kunnen geselecteerd worden.</summary>
Public Class TeFacturerenRij
    Implements System.ComponentModel.INotifyPropertyChanged

    Private ReadOnly _Rij As OnderhoudFactuur
    ''' <summary>
    ''' This raw flag can hold True while KanFactureren is False, and the Gekozen getter hides that.
    ''' </summary>
    Private _gekozen As Boolean
    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    Public Sub New(r As OnderhoudFactuur)
        _Rij = r
        ' A row is preselected exactly when it has an amount to invoice.
        _gekozen = r.TeFactureren.HasValue
    End Sub

    Public ReadOnly Property Rij As OnderhoudFactuur
        Get
            Return _Rij
        End Get
    End Property

    Public ReadOnly Property KanFactureren As Boolean
        Get
            Return Rij.TeFactureren.HasValue
        End Get
    End Property

    Public Property Gekozen As Boolean
        Get
            Return _gekozen AndAlso KanFactureren
        End Get
        Set
            ' Any value is stored and the event is raised on every set, even when nothing changes.
            ' A row without an amount still reads back False after being set to True.
            _gekozen = Value
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(NameOf(Gekozen)))
        End Set
    End Property

    Public ReadOnly Property Datum As Date
        Get
            Return Rij.Datum
        End Get
    End Property

    Public ReadOnly Property Contract As String
        Get
            Return Rij.ContractId
        End Get
    End Property

    Public ReadOnly Property Klant As String
        Get
            Return Rij.Klant
        End Get
    End Property

    Public ReadOnly Property Omschrijving As String
        Get
            Return Rij.Omschrijving
        End Get
    End Property

    Public ReadOnly Property Bedrag As Double
        Get
            Return Rij.Bedrag
        End Get
    End Property

    Public ReadOnly Property TeFactureren As Double?
        Get
            Return Rij.TeFactureren
        End Get
    End Property

    Public ReadOnly Property Opmerking As String
        Get
            Return Rij.Opmerking
        End Get
    End Property

    Public ReadOnly Property OpmerkingTekst As String
        Get
            Dim t = Rij.Opmerking
            ' Outside French, or for an empty or null remark, the text is returned as is.
            If Not Vertaling.IsFrans OrElse String.IsNullOrEmpty(t) Then Return t
            Dim v = Vt(t)
            ' A full-string translation is used when one exists, meaning it differs from the
            ' input.
            If v <> t Then Return v
            ' Otherwise a known prefix and the " (basis)" marker are translated while the variable
            ' tail is kept. For example, "geïndexeerd: X (basis)" becomes the translated prefix,
            ' then X, then the translated marker.
            For Each p In {"geïndexeerd: ", "contract opgezegd op ", "geen loonindex s voor "}
                If t.StartsWith(p, StringComparison.Ordinal) Then Return Vt(p) & t.Substring(p.Length).Replace(" (basis)", Vt(" (basis)"))
            Next
            Return t
        End Get
    End Property

End Class
