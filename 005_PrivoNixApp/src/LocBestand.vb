''' <summary>
''' Holds the connection settings read from one .loc file. A non-empty password turns sign-in on,
''' and an empty user falls back to the system database name.
''' </summary>
Public Class LocBestand
    Property Pad As String = ""
    Property Server As String = ""
    Property SysteemDatabase As String = ""
    Property Gebruiker As String = ""
    Property Wachtwoord As String = ""
    ReadOnly Property MetAanmelding As Boolean
        Get
            Return Wachtwoord <> ""
        End Get
    End Property
    ReadOnly Property AanmeldGebruiker As String
        Get
            Return If(Gebruiker = "", SysteemDatabase, Gebruiker)
        End Get
    End Property
End Class
