' Holds the data for a quotation calculation. ElementMiddel is one line of a composition tree,
' linked to its parent by ParentSeqNr, with its own costs and three selectable sets of factors.
' OfferteTotalen collects cost and sale amounts and derives profit and margin from them.
Imports PrivoNix.Werven

Namespace Offertes

  Public Class ElementMiddel
    Public Property CompositionId As Integer
    Public Property Niveau As Integer
    Public Property SeqNr As Integer
    Public Property ParentSeqNr As Integer
    Public Property ArtType As Integer
    Public Property ArtId As Integer
    Public Property Code As String = ""
    Public Property Omschrijving As String = ""
    Public Property Aantal As Double?
    Public Property Eenheid As String = ""
    Public Property KostMateriaal As Double?
    Public Property KostMaterieel As Double?
    Public Property KostOnderaanneming As Double?
    Public Property Norm As Double?
    Public Property Uurkost As Double
    Public Property Vast As Boolean
    Public Property FctMateriaal1 As Double
    Public Property FctMateriaal2 As Double
    Public Property FctMateriaal3 As Double
    Public Property FctMaterieel1 As Double
    Public Property FctMaterieel2 As Double
    Public Property FctMaterieel3 As Double
    Public Property FctOnderaanneming1 As Double
    Public Property FctOnderaanneming2 As Double
    Public Property FctOnderaanneming3 As Double
    Public Property IsNieuw As Boolean
    Public Property ArbeidId As Integer

    Public ReadOnly Property KostPerStuk As Double
      Get
        ' Any cost that is not set counts as 0, and labour is Norm times Uurkost. For example,
        ' material 10, norm 0.5, hourly cost 40, equipment 2 and no subcontracting gives 10 + 20 +
        ' 2 + 0 = 32.
        Return KostMateriaal.GetValueOrDefault() + Norm.GetValueOrDefault() * Uurkost + KostMaterieel.GetValueOrDefault() + KostOnderaanneming.GetValueOrDefault()
      End Get
    End Property

    ''' <summary>
    ''' All properties are value types, nullable values or immutable strings, so changing the copy
    ''' does not alter the original.
    ''' </summary>
    Public Function Kopie() As ElementMiddel
      Return CType(Me.MemberwiseClone, ElementMiddel)
    End Function

    ''' <summary>
    ''' Only 1 and 2 map to their own factor; any other value, including 0, returns the third
    ''' factor.
    ''' </summary>
    Public Function FctMateriaal(t As Integer) As Double
      Select Case t
        Case 2 : Return FctMateriaal2
        Case 1 : Return FctMateriaal1
        Case Else : Return FctMateriaal3
      End Select
    End Function

    ''' <summary>
    ''' Uses the same selection rule as FctMateriaal.
    ''' </summary>
    Public Function FctMaterieel(t As Integer) As Double
      Select Case t
        Case 2 : Return FctMaterieel2
        Case 1 : Return FctMaterieel1
        Case Else : Return FctMaterieel3
      End Select
    End Function

    ''' <summary>
    ''' Uses the same selection rule as FctMateriaal.
    ''' </summary>
    Public Function FctOnderaanneming(t As Integer) As Double
      Select Case t
        Case 2 : Return FctOnderaanneming2
        Case 1 : Return FctOnderaanneming1
        Case Else : Return FctOnderaanneming3
      End Select
    End Function
  End Class

  Public Class OfferteTotalen
    Public Property Kost As Double

    Public Property Verkoop As Double

    Public Property KostMateriaal As Double
    Public Property KostArbeid As Double
    Public Property KostMaterieel As Double
    Public Property KostOnderaanneming As Double

    Public Property VerkoopMateriaal As Double
    Public Property VerkoopArbeid As Double
    Public Property VerkoopMaterieel As Double
    Public Property VerkoopOnderaanneming As Double

    Public Property ExtraKost As Double

    Public Property Uren As Double

    Public ReadOnly Property Winst As Double
      Get
        ' Passes both amounts through R with argument 2 before subtracting.
        Return Offerteberekening.R(Verkoop, 2) - Offerteberekening.R(Kost, 2)
      End Get
    End Property

    Public ReadOnly Property WinstPct As Double?
      Get
        ' A zero or negative sale returns Nothing, which avoids dividing by zero. For example,
        ' Verkoop 200 and Winst 50 give 25.
        If Verkoop <= 0 Then Return Nothing
        Return Winst / Verkoop * 100
      End Get
    End Property
  End Class

End Namespace
