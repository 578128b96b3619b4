' Holds connection settings for the mobile web service, starting from the fixed default URL.
Namespace Uren
    ''' <summary>
    ''' De verbindingsgegevens voor de mobiele webservice, met de
    ''' standaard url als beginwaarde.
    ''' </summary>
    Public Class TaltenixMobileVerbinding
        Public Const StandaardUrl As String = "http://www.urenservice.example/TaltenixOfflineServiceV2/TaltenixCloudOfflineService.asmx"
        Public Const ExportUrl As String = "https://www.urenservice.example/Util/ErpExport.ashx"

        Public Property Url As String = StandaardUrl
        Public Property Bedrijf As String = ""
        Public Property Sleutel As String = ""
        Public Property Gebruiker As String = ""
        Public Property Wachtwoord As String = ""

        Public ReadOnly Property IsVolledig As Boolean
            Get
                ' Url is not part of the check; only the four credential fields must each be
                ' non-empty, and Nothing also fails since it equals an empty string in VB.
                Return Bedrijf <> "" AndAlso Sleutel <> "" AndAlso Gebruiker <> "" AndAlso Wachtwoord <> ""
            End Get
        End Property
    End Class
End Namespace
