Imports System.Runtime.CompilerServices

Namespace Importeren
' Eén regel in het logboek van geïmporteerde bestanden: wanneer, welk profiel,
' welk bestand en wat eruit kwam.
Public Class ImportLogRegel
    Public Property Id As Long
    Public Property Tijd As DateTime
    Public Property ProfielId As Integer
    Public Property Profiel As String = ""
    Public Property Bestand As String = ""
    ' Waar het bestand vandaan kwam: "hand" (ge-upload) of "map" (map-run).
    Public Property Bron As String = ""
    ' "gedaan", "deels", "fout" of "niets".
    Public Property Uitkomst As String = ""
    Public Property Nieuw As Integer
    Public Property Bijgewerkt As Integer
    Public Property Ongewijzigd As Integer
    Public Property Overgeslagen As Integer
    Public Property Fouten As Integer
    Public Property Melding As String = ""
    Public Property Details As String = ""
    Public Property Door As String = ""
    Public Property Pc As String = ""
    Public Property DuurMs As Integer

    ' Leesbaar label voor de uitkomst.
    Public ReadOnly Property UitkomstTekst As String
        Get
            ' Unknown codes fall through unchanged, so an outcome added elsewhere shows its raw
            ' code instead of failing.
            Select Case Uitkomst
                Case "gedaan" : Return "Gelukt"
                Case "deels" : Return "Deels fout"
                Case "fout" : Return "Fout"
                Case "niets" : Return "Leeg"
                Case Else : Return Uitkomst
            End Select
        End Get
    End Property

    ' Leesbaar label voor de bron.
    Public ReadOnly Property BronTekst As String
        Get
            ' Same fallback as UitkomstTekst: any source other than "map" or "hand", including an
            ' empty one, is shown as stored.
            Select Case Bron
                Case "map" : Return "Uit de map"
                Case "hand" : Return "Met de hand"
                Case Else : Return Bron
            End Select
        End Get
    End Property
End Class

End Namespace
