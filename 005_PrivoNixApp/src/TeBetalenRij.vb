' Wraps one Aankoop.TeBetalen record as a bindable row, exposing its fields formatted for display
' plus a selection flag. Kiezen refuses True for records that have a problem or already sit in a
' payment file, and raises PropertyChanged on every set so a bound view shows the stored value.
' The other properties read the wrapped record on each access and raise no notifications.
Imports System.ComponentModel
Imports AvaloniaEdit.Document
Imports PrivoNix.Afdrukken
Imports PrivoNix.Componenten
Imports PrivoNix.Contract
Imports PrivoNix.Data
Imports PrivoNix.Util
Imports PrivoNix.Documenten

Public Class TeBetalenRij
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Private _kiezen As Boolean

    ''' <summary>
    ''' The record is fixed for the row's lifetime; Post has no setter.
    ''' </summary>
    Public Sub New(t As Aankoop.TeBetalen)
        _Post = t
    End Sub

    Public ReadOnly Property Post As Aankoop.TeBetalen

    Public Property Kiezen As Boolean
        Get
            Return _kiezen
        End Get
        Set(value As Boolean)
            ' A blocked selection is stored as False, and the event still fires so a checkbox the
            ' user ticked is reset.
            If value Then
                If Post.Probleem <> "" OrElse Post.InBestand <> "" Then
                    value = False
                End If
            End If

            _kiezen = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(Kiezen)))
        End Set
    End Property

    Public ReadOnly Property Journaal As String
        Get
            Return Post.Journaal
        End Get
    End Property

    Public ReadOnly Property Leverancier As String
        Get
            Return Post.Leverancier
        End Get
    End Property

    Public ReadOnly Property Factuurnummer As String
        Get
            ' Credit notes get a "CN " prefix so they stand apart from invoices with the same
            ' number.
            Return If(Post.Soort = FactuurSoort.Creditnota, "CN ", "") & Post.Factuurnummer
        End Get
    End Property

    Public ReadOnly Property Datum As Date
        Get
            Return Post.Datum
        End Get
    End Property

    Public ReadOnly Property Vervaldatum As Date?
        Get
            Return Post.Vervaldatum
        End Get
    End Property


    Public ReadOnly Property Iban As String
        Get
            Return Aankoop.Betaalbestand.IbanOpmaak(Post.Iban)
        End Get
    End Property

    Public ReadOnly Property Bedrag As Double
        Get
            Return Post.Teken
        End Get
    End Property

    Public ReadOnly Property Mededeling As String
        Get
            Dim ogm = Aankoop.Betaalbestand.OgmCijfers(Post.Ogm)

            If ogm = "" Then
                Return ""
            Else
                ' The digits are split 3, 4 and the rest, e.g. "123456789012" becomes
                ' "+++123/4567/89012+++".
                Return String.Format("+++{0}/{1}/{2}+++", ogm.Substring(0, 3), ogm.Substring(3, 4), ogm.Substring(7))
            End If
        End Get
    End Property

    Public ReadOnly Property Toestand As String
        Get
            ' InBestand takes precedence over Probleem, which takes precedence over the due-date
            ' check.
            If Post.InBestand <> "" Then
                Return "In bestand"
            ElseIf Post.Probleem <> "" Then
                ' Problem texts longer than 14 characters are shown only in full through
                ' Opmerking.
                Return If(Post.Probleem.Length <= 14, Post.Probleem, "Probleem")
            Else
                ' A missing due date, or one equal to today, counts as Open.
                Return If(Not Post.Vervaldatum.HasValue OrElse Post.Vervaldatum.Value >= Date.Today, "Open", "Vervallen")
            End If
        End Get
    End Property

    Public ReadOnly Property Opmerking As String
        Get
            If Post.InBestand = "" Then
                Return Post.Probleem
            Else
                Return "Betaalbestand " & Post.InBestand
            End If
        End Get
    End Property
End Class
