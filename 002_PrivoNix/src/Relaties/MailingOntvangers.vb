Namespace Relaties
''' <summary>Lijst van mailadressen.</summary>
Public Class MailingOntvangers

    ''' <summary>Adressen waarheen we de mail mogen zenden.</summary>
    Public Property Adressen As New List(Of MailingAdres)

    ''' <summary>Adressen waarheen we de mail niet mogen zenden: soort + adres.</summary>
    Public Property Uitgesloten As New List(Of (Soort As String, Adres As String))

End Class
End Namespace
