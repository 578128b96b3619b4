Namespace Boekhouding
    ''' <summary>
    ''' Het resultaat van één boekhoudbewerking, met een melding en
    ''' eventueel de inhoud van het verstuurde document.
    ''' </summary>
    Public Class BoekhoudResultaat
        Public Property Sleutel As String = ""
        Public Property Soort As Integer = 1
        Public Property Ok As Boolean
        Public Property Proef As Boolean
        Public Property ExternId As String = ""
        Public Property Melding As String = ""
        Public Property Inhoud As String = ""

        Public ReadOnly Property Status As String
            Get
                ' Proef only matters for a successful result. A failed one reports "Fout" whether
                ' or not it was a trial.
                If Ok Then Return If(Proef, "Proef", "OK")
                Return "Fout"
            End Get
        End Property
    End Class
End Namespace
