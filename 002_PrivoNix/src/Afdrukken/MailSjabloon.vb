Namespace Afdrukken

    ''' <summary>
    ''' A plain data holder with no validation, and every property can be set freely.
    ''' </summary>
    Public Class MailSjabloon
        Public Property Soort As DocumentSoort
        ''' <summary>
        ''' A new template starts in language 1.
        ''' </summary>
        Public Property Taal As Integer = 1
        ''' <summary>
        ''' These four strings start empty rather than Nothing, so an unfilled template reads as
        ''' empty text.
        ''' </summary>
        Public Property Onderwerp As String = ""
        Public Property Html As String = ""
        Public Property Cc As String = ""
        Public Property Bcc As String = ""
        Public Property IsEigen As Boolean
        Public Property Bedrijf As Integer
    End Class

End Namespace
