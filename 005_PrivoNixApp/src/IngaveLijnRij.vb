' Wraps one IngaveLijn as a read-only display row and turns its numeric codes into text by looking
' them up in the shared IngaveKeuzes lists. Other values pass straight through, and the row stores
' no copies of them. After the line changes, call Ververs so bound views read the properties
' again.
Imports System.ComponentModel
Imports System.Globalization
Imports PrivoNix.Aankoop
Imports PrivoNix.Relaties

Public Class IngaveLijnRij
    Implements INotifyPropertyChanged

    Private ReadOnly _keuzes As IngaveKeuzes
    Private _Lijn As IngaveLijn
    Public ReadOnly Property Lijn As IngaveLijn
        Get
            Return _Lijn
        End Get
    End Property

    Public Event PropertyChanged As PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    Public Sub New(l As IngaveLijn, k As IngaveKeuzes)
        _Lijn = l
        _keuzes = k
    End Sub

    Public Sub Ververs()
        ' An empty property name signals that every property changed, so one event refreshes the
        ' whole row.
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(String.Empty))
    End Sub
    Public ReadOnly Property Rekening As String
        Get
            Return Lijn.Rekening
        End Get
    End Property
    Public ReadOnly Property Omschrijving As String
        Get
            Return Lijn.Omschrijving
        End Get
    End Property
    Public ReadOnly Property Bedrag As Double
        Get
            Return Lijn.Bedrag
        End Get
    End Property
    Public ReadOnly Property Tarief As String
        Get
            ' A matching rate shows its ToString; with no match, a nonzero code shows as "code 7"
            ' and zero shows empty.
            Return If(_keuzes.BtwTarieven.FirstOrDefault(Function(t) t.Id = Lijn.BtwCode)?.ToString, If(Lijn.BtwCode <> 0, $"code {Lijn.BtwCode}", ""))
        End Get
    End Property
    Public ReadOnly Property Btw As Double
        Get
            Return Lijn.Btw
        End Get
    End Property
    Public ReadOnly Property Project As String
        Get
            Return Lijn.ProjectId
        End Get
    End Property
    Public ReadOnly Property Fase As String
        Get
            ' Zero means no phase and shows empty; an unknown nonzero phase falls back to its
            ' number in the current culture.
            Return If(Lijn.Fase <> 0, If(_keuzes.Fasen.FirstOrDefault(Function(k) k.Waarde = Lijn.Fase)?.Tekst, Lijn.Fase.ToString(CultureInfo.CurrentCulture)), "")
        End Get
    End Property
    Public ReadOnly Property Kostsoort As String
        Get
            ' Same rule as Fase: zero shows empty, and an unmatched code shows its number.
            Return If(Lijn.Kostsoort <> 0,
                If(_keuzes.Kostsoorten.FirstOrDefault(Function(k) k.Waarde = Lijn.Kostsoort)?.Tekst, Lijn.Kostsoort.ToString(CultureInfo.CurrentCulture)), "")
        End Get
    End Property
    Public ReadOnly Property Toestand As String
        Get
            ' Checks run in priority order, so a posted line shows "Doorgeboekt" even when it is
            ' also split or new.
            Return If(Lijn.Doorgeboekt <> 0, "Doorgeboekt",
                   If(Lijn.Verdeeld, "Verdeeld",
                   If(Lijn.IsNieuw, "Nieuw", "")))
        End Get
    End Property
End Class
