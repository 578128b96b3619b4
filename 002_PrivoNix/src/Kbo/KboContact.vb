Namespace Kbo
    ''' <summary>
    ''' Een contactmoment bij een prospect: wanneer, wie, via welk kanaal, wat
    ''' werd afgesproken?
    ''' </summary>
    Public Class KboContact

        ' ReSharper disable InconsistentNaming
        Public Property Id As Integer
        Public Property Onderneming As Long
        ''' <summary>
        ''' Evaluated when the object is created, so a new contact defaults to that local moment.
        ''' </summary>
        Public Property Datum As Date = Date.Now
        Public Property Wie As String = ""
        ''' <summary>
        ''' Both defaults are entries of KboOpvolging.Kanalen and Uitkomsten.
        ''' </summary>
        Public Property Kanaal As String = "Telefoon"
        Public Property Uitkomst As String = "Gesproken"
        Public Property Notitie As String = ""
        Public Property TerugbellenOp As Date?
        ' ReSharper restore InconsistentNaming
    End Class
End Namespace
