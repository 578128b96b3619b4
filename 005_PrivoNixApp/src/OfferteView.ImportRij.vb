' Wraps a measurement line so an import list can show it and let the user pick its type from four
' fixed codes. SoortIndex translates between a list index and the line's Soort code and writes the
' choice straight into the wrapped line. Each set raises one change notification for all
' properties. Position and description are read-only views of the line.
Imports System.ComponentModel
Imports PrivoNix
Imports PrivoNix.Offertes
Imports PrivoNix.App.Theme
Imports PrivoNix.App.ViewOnderdelen
Imports PrivoNix.Contract
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Controls.Primitives
Imports Avalonia.Input
Imports Avalonia.Layout
Imports Avalonia.Media

Partial Public Class OfferteView
    Inherits UserControl
    Implements IHerkenbaar, ILaadbaar

#Region "Load / import Excel / EDP / werkblad"

    ' Meetstaatlijn in de importlijst; de soort (T, S, P of X) is per lijn te kiezen.
    Partial Friend Class ImportRij
        Implements INotifyPropertyChanged

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        ''' <summary>
        ''' The array order fixes the index mapping: 0 is T, 1 is S, 2 is P and 3 is X.
        ''' </summary>
        Private Shared ReadOnly Soorten As String() = {"T", "S", "P", "X"}

        Public ReadOnly Property Lijn As MeetstaatLijn

        Public Sub New(l As MeetstaatLijn)
            Lijn = l
        End Sub

        Public Property SoortIndex As Integer
            Get
                ' A Soort not in the list makes IndexOf return -1, which is clamped to 0, so it
                ' shows as "T" without changing the line.
                Return Math.Max(0, Array.IndexOf(Soorten, Lijn.Soort))
            End Get
            Set(value As Integer)
                ' An out-of-range index, such as -1, leaves Soort unchanged.
                If value >= 0 AndAlso value < Soorten.Length Then
                    Lijn.Soort = Soorten(value)
                End If
                ' This is raised even when the value was rejected. A name of Nothing tells
                ' bindings that every property changed.
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(Nothing))
            End Set
        End Property

        Public ReadOnly Property Positie As String
            Get
                Return Lijn.Positie
            End Get
        End Property

        Public ReadOnly Property Omschrijving As String
            Get
                ' Only CRLF pairs are replaced, so "a" CRLF "b" becomes "a ⏎ b" and a lone LF
                ' stays. The underlying Omschrijving is not changed.
                Return Lijn.Omschrijving.Replace(vbCrLf, " ⏎ ")
            End Get
        End Property
    End Class

#End Region

End Class
