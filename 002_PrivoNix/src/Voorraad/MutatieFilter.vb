' Criteria for narrowing the stock movement list, plus the integer codes for where a movement came
' from. MutatieFilter.Bron holds either 0 or one of the VoorraadBron codes. VoorraadBron.Naam
' turns a code into its display label.
Namespace Voorraad
''' <summary>Filter op de voorraadmutaties-lijst.</summary>
Public Class MutatieFilter
    ''' <summary>
    ''' Both bounds are nullable, so either side of the date range can stay unset on its own.
    ''' </summary>
    Public Property Van As Date?
    Public Property Tot As Date?
    ''' <summary>0=alle.</summary>
    Public Property LocatieId As Integer
    ''' <summary>0=alle; anders één van VoorraadBron.</summary>
    Public Property Bron As Integer
    Public Property Zoek As String = ""
    Public Property Maximum As Integer = 2000
End Class

''' <summary>Bron (oorsprong) van een voorraadbeweging.</summary>
Public Module VoorraadBron
    ''' <summary>
    ''' The codes run consecutively from 1 to 11, so 0 is free to mean "all" in MutatieFilter
    ''' without clashing with a real source.
    ''' </summary>
    Public Const Handmatig As Integer = 1
    Public Const Bestelbon As Integer = 2
    Public Const Leveringsbon As Integer = 3
    Public Const Factuur As Integer = 4
    Public Const InterneBon As Integer = 5
    Public Const Voorraad As Integer = 6
    Public Const Werkbon As Integer = 7
    Public Const Project As Integer = 8
    Public Const TrackAndTrace As Integer = 9
    Public Const Api As Integer = 10
    Public Const Correctie As Integer = 11

    ''' <summary>
    ''' Every code from 1 to 11 maps to a fixed Dutch label. Any other value falls through to
    ''' "(onbekend)", including the 0 used for "all". For example, Naam(9) gives "Track &amp; trace"
    ''' and Naam(12) gives "(onbekend)".
    ''' </summary>
    Public Function Naam(bron As Integer) As String
        Select Case bron
            Case Handmatig : Return "Handmatig"
            Case Bestelbon : Return "Bestelbon (ontvangst)"
            Case Leveringsbon : Return "Leveringsbon"
            Case Factuur : Return "Factuur"
            Case InterneBon : Return "Interne bon"
            Case Voorraad : Return "Voorraad"
            Case Werkbon : Return "Werkbon"
            Case Project : Return "Project"
            Case TrackAndTrace : Return "Track & trace"
            Case Api : Return "App / API"
            Case Correctie : Return "Correctie"
            Case Else : Return "(onbekend)"
        End Select
    End Function
End Module
End Namespace
