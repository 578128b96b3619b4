' Describes a configurable option and, separately, one selectable choice; the two classes share no
' state.
Namespace Beheer

Public Class Optie
    Public Property Tabblad As String = ""
    Public Property Groep As String = ""
    Public Property Opslag As Optieopslag
    Public Property Sleutel As String = ""
    Public Property Soort As Optiesoort
    Public Property Titel As String = ""
    Public Property Uitleg As String = ""
    Public Property Lijst As String = ""
    Public Property Standaard As String = ""
    Public Property MaxLengte As Integer
    Public Property AlleenAls As String = ""
    Public Property InErp As Boolean

    ''' <summary>
    ''' Joins storage kind and key with a colon, e.g. Opslag X with Sleutel "abc" gives "X:abc", so
    ''' equal keys in different storages stay distinct.
    ''' </summary>
    Public ReadOnly Property Id As String
        Get
            Return String.Concat(Opslag.ToString, ":", Sleutel)
        End Get
    End Property
End Class

Public Class Optiekeuze
    Public Property Waarde As Integer
    Public Property Tekst As String = ""
    ''' <summary>
    ''' Returning Tekst makes the choice display as its text wherever ToString is used.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return Tekst
    End Function
End Class

End Namespace
