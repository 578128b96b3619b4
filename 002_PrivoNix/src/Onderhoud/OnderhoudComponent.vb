' Holds one maintenance component with its element, item, pricing, VAT, date and flag fields, and
' derives display texts and a line total from them. The read-only properties compute from the
' stored fields on each read, so they always follow the current values.
Option Strict On
Option Explicit On

Namespace Onderhoud
Public Class OnderhoudComponent

#Region "Fields"

    Public Property Volgnr As Double
    Public Property ElementId As Integer
    Public Property ElementCode As String = ""
    Public Property ElementOmschrijving As String = ""
    Public Property ChildId As Integer
    Public Property Type As Integer
    Public Property Code As String = ""
    Public Property Omschrijving As String = ""
    Public Property Volgorde As Double
    ''' <summary>
    ''' Defaults to 1, so Totaal equals the rounded Verkoopprijs until a quantity is set.
    ''' </summary>
    Public Property Aantal As Double = 1.0
    Public Property Kostprijs As Double
    Public Property Verkoopprijs As Double
    Public Property BtwCode As Integer = 5
    Public Property BtwType As Integer = 2
    Public Property Aankoopdatum As Date?
    Public Property Nazicht As Date?
    Public Property VervangenOp As Date?
    Public Property Frequentie As Double
    Public Property Buffer As Double
    Public Property Garantie As Double
    Public Property Serienummer As String = ""
    Public Property Erkenningsnummer As String = ""
    Public Property Opmerking As String = ""
    Public Property Werkbon As Boolean
    Public Property Wisselstuk As Boolean

    Public Property OudElementId As Integer
    Public Property OudChildId As Integer
    Public Property OudType As Integer

#End Region

#Region "Property procedures"

    ''' <summary>
    ''' True while Volgnr is still its default 0, so a freshly constructed component counts as new.
    ''' </summary>
    Public ReadOnly Property Nieuw As Boolean
        Get
            Return Volgnr = 0
        End Get
    End Property

    Public ReadOnly Property Element As String
        Get
            If ElementId <> 0 OrElse ElementCode <> "" Then
                ' Empty parts are dropped before joining with two spaces, so code A1 with an empty
                ' description gives A1 with no trailing spaces.
                Return String.Join("  ", {ElementCode, ElementOmschrijving}.Where(Function(x) x <> ""))
            Else
                ' Returned when neither id nor code is set, even if ElementOmschrijving has text.
                Return "—"
            End If
        End Get
    End Property

    Public ReadOnly Property Middel As String
        Get
            ' Unlike Element there is no fallback, so an empty code and description yield an empty
            ' string.
            Return String.Join("  ", {Code, Omschrijving}.Where(Function(x) x <> ""))
        End Get
    End Property

    Public ReadOnly Property Totaal As Double
        Get
            ' Rounds to two decimals using Math.Round's default round-half-to-even mode, for
            ' example Aantal 2 and Verkoopprijs 12.345 give 24.69.
            Return Math.Round(Aantal * Verkoopprijs, 2)
        End Get
    End Property

#End Region

End Class
End Namespace
