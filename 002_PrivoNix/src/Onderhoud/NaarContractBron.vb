Option Strict On
Option Explicit On

Namespace Onderhoud
''' <summary>
''' Pure value class: one node from an onderhoud order to be converted into a contract.
''' </summary>
Public Class NaarContractBron

    ''' <summary>
    ''' String fields start empty rather than Nothing, so comparisons with "" work without null
    ''' checks.
    ''' </summary>
    Public Property Soort As String = ""
    Public Property BronId As String = ""

    ' Klant
    Public Property RelatieId As Integer
    Public Property Klant As String = ""
    Public Property ProjectId As String = ""
    Public Property Omschrijving As String = ""

    ' Lines for this node
    Public Property Lijnen As New List(Of NaarContractLijn)

    ''' <summary>Empty string if usable; otherwise the error message.</summary>
    Public Property Fout As String = ""
End Class

End Namespace
