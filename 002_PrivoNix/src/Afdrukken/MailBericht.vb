' Plain data holder for one outgoing message: recipients, subject, HTML body, file names,
' language, company and sender, with no behaviour of its own.
Namespace Afdrukken

    Public Class MailBericht
        ''' <summary>
        ''' Every string property starts as an empty string rather than Nothing.
        ''' </summary>
        Public Property Aan As String = ""
        Public Property Cc As String = ""
        Public Property Bcc As String = ""
        Public Property Onderwerp As String = ""
        Public Property Html As String = ""
        Public Property Bestandsnaam As String = ""
        ''' <summary>
        ''' Starts as an empty list, so callers can add without a null check.
        ''' </summary>
        Public Property ExtraBijlagen As New List(Of String)
        Public Property Taal As Integer
        Public Property TaalMelding As String = ""
        Public Property Bedrijf As Integer
        Public Property Afzender As String = ""
        Public Property AfzenderUitleg As String = ""
    End Class

End Namespace
