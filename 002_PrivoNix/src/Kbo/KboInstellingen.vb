Namespace Kbo

    ''' <summary>
    ''' De KBO-bron-instellingen van de import-wizard: welke database
    ''' (standaard TaltenixKbo), met welk account, en of er een wachtwoord is.
    ''' </summary>
    Public Class KboInstellingen

        Public Const StandaardDatabase As String = "TaltenixKbo"

        Public Property Database As String = ""
        Public Property Login As String = ""
        Public Property HeeftWachtwoord As Boolean

        ''' <summary>
        ''' Een database-naam ingevuld is de aanwijzing dat de gebruiker kiest
        ''' voor de KBO als bron.
        ''' </summary>
        Public ReadOnly Property Aan As Boolean
            Get
                ' Only a filled-in name turns the source on. Database starts empty, and
                ' StandaardDatabase is not applied here.
                Return Database <> ""
            End Get
        End Property

    End Class

End Namespace
