''' <summary>Plaatsen op deze computer die de schermen gebruiken.</summary>
Public Module Omgeving

    ''' <summary>De map waarin een bestandsdialoog opent: de persoonlijke map van de gebruiker.</summary>
    Public ReadOnly Property SnelToegang As String = Environment.GetFolderPath(Environment.SpecialFolder.UserProfile)

End Module
