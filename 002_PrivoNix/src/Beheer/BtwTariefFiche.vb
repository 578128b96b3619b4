' Keeps a percentage per land code, valid over an inclusive date range with wide defaults.
Namespace Beheer


Public Class BtwTariefFiche
    Property Id As Integer
    Property Land As Integer
    Property Percentage As Double
    Public Property Van As Date = New Date(1990, 01, 01)
    Public Property Tot As Date = New Date(2100, 12, 31)

    ''' <summary>
    ''' Time of day is dropped from all three dates, so any moment on the Tot day still counts.
    ''' </summary>
    Public Function GeldtOp(datum As Date) As Boolean
        Return datum.Date >= Van.Date AndAlso datum.Date <= Tot.Date
    End Function

End Class

End Namespace
