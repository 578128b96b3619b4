Namespace Kbo
    ''' <summary>
    ''' Een NACE activiteitencode met omschrijving.
    ''' </summary>
    Public Class KboNace

        ' ReSharper disable InconsistentNaming
        Public Property Code As String = ""
        Public Property Omschrijving As String = ""

        ''' <summary>
        ''' De bovenliggende hoofdcategorie: de code zonder laatste cijfer
        ''' ("62021" → "6202", "6202" → "620", "620" → "62").
        ''' </summary>
        Public ReadOnly Property Ouder As String
            Get
                ' Codes of two characters or fewer have no parent and give an empty string, so
                ' "62" is a top level.
                Return If(Code.Length > 2, Code.Substring(0, Code.Length - 1), "")
            End Get
        End Property
        ' ReSharper restore InconsistentNaming
    End Class
End Namespace
