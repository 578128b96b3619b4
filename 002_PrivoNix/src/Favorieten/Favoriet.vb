Namespace Favorieten
    ''' <summary>Eén favoriet.</summary>
    Public Class Favoriet
        ''' <summary>Sleutel in de vorm "aard:…".</summary>
        Public Property Sleutel As String = ""
        Public Property Titel As String = ""
        Public Property Onder As String = ""
        Public Property Icoon As String = ""
        Public Property Soort As String = ""
        Public Property Laatst As Date

        ''' <summary>Het deel van de sleutel vóór de eerste dubbele punt.</summary>
        Public ReadOnly Property Aard As String
            Get
                ' For example, "klant:42" gives "klant". A key without a colon is returned whole,
                ' and "" gives "".
                Dim i As Integer = Sleutel.IndexOf(":"c)
                Return If(i >= 0, Sleutel.Substring(0, i), Sleutel)
            End Get
        End Property
    End Class
End Namespace
