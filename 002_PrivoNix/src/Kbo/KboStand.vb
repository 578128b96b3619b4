Namespace Kbo
    ''' <summary>
    ''' De toestand van het geladen KBO-bestand.
    ''' </summary>
    Public Class KboStand

        ' ReSharper disable InconsistentNaming
        Public Property Database As String = ""
        ''' <summary>
        ''' Initialised to an empty string so readers never see Nothing unless a caller assigns it.
        ''' </summary>
        Public Property Bestaat As Boolean
        Public Property Geladen As Boolean
        Public Property Extract As Integer
        Public Property Gegevensdatum As Date?
        Public Property GeladenOp As Date?
        Public Property Ondernemingen As Integer
        Public Property Activiteiten As Integer
        Public Property Onderbroken As Boolean
        Public Property Fout As String = ""
        ' ReSharper restore InconsistentNaming
    End Class
End Namespace
