' Holds five lists of Keuze entries offered as options; each starts empty, so callers can add
' entries without a null check.
Imports PrivoNix.Relaties

Namespace Onderhoud

    Public Class OnderhoudKeuzes

        Public Property Types As New List(Of Keuze)
        Public Property Statussen As New List(Of Keuze)
        Public Property Routes As New List(Of Keuze)
        Public Property BtwCodes As New List(Of Keuze)
        Public Property BtwTypes As New List(Of Keuze)

    End Class


End Namespace
