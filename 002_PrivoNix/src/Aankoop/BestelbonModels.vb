' Data carriers for purchase orders: a project choice with its active and blocked flags, a
' dashboard summary of open and late orders with monthly and grouped totals, and a received
' quantity per sequence number.
Namespace Aankoop
Public Class BestelProject
    Public Property Id As String = ""
    Public Property Omschrijving As String = ""
    Public Property Klant As String = ""
    Public Property Actief As Boolean
    Public Property Geblokkeerd As Boolean
End Class

Public Class BestelbonOverzicht
    Public Property OpenAantal As Integer
    Public Property OpenWaarde As Double
    Public Property TeLaatAantal As Integer
    Public Property TeLaatWaarde As Double
    Public Property DezeMaand As Double
    Public Property VorigeMaand As Double
    ''' <summary>
    ''' The lists start empty, so a caller can Add without a null check. Aantal is a Double per
    ''' month but an Integer per supplier and per project.
    ''' </summary>
    Public Property Maanden As New List(Of (Maand As Date, Aantal As Double, Waarde As Double))
    Public Property PerLeverancier As New List(Of (LeverancierId As String, Aantal As Integer, Waarde As Double))
    Public Property PerProject As New List(Of (ProjectId As String, Aantal As Integer, Waarde As Double))
    Public Property OudsteTeLaat As New List(Of BestelbonKort)
End Class

''' <summary>
''' Pairs a SeqNr with the quantity received against it.
''' </summary>
Public Class Ontvangst
    Public Property SeqNr As Integer
    Public Property Aantal As Double
End Class
End Namespace
