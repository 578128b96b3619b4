' Plain data class with no logic for one dated money row: the date defaults to the moment the
' object is created, Wijze defaults to 1, and incoming, outgoing and balance amounts are stored
' separately.
Namespace Documenten

Public Class Kasboekrij
    Public Property Id As Integer
    Public Property Datum As Date = Date.Now
    Public Property Document As Integer?
    Public Property Nummer As String = ""
    Public Property Soort As Integer
    Public Property Volgnr As Integer
    Public Property RelatieId As Integer
    Public Property Naam As String = ""
    Public Property Wijze As Integer = 1
    Public Property WijzeNaam As String = ""
    Public Property [In] As Double
    Public Property Uit As Double

    Public Property Saldo As Double
    Public Property Opmerking As String = ""
    Public Property Gearchiveerd As Boolean
End Class

End Namespace
