' Holds one contact record as plain settable properties, with no behaviour of its own.
Namespace Boekhouding

    Public Class YukiContact
        ''' <summary>
        ''' Every string property starts as an empty string, so a new instance never returns Nothing
        ''' there, while the two flags start False.
        ''' </summary>
        Public Property Id As String = ""
        Public Property Naam As String = ""
        Public Property Code As String = ""
        Public Property Hid As String = ""
        Public Property Straat As String = ""
        Public Property Postcode As String = ""
        Public Property Gemeente As String = ""
        Public Property Land As String = ""
        Public Property Btw As String = ""
        Public Property Email As String = ""
        Public Property IsKlant As Boolean
        Public Property IsLeverancier As Boolean
    End Class

End Namespace
