''' <summary>
''' Describes the Verkoopoffertes screen to the module host with fixed values for key, group, title,
''' icon, sort position and menu id, shows it only when the services grant read access on that menu
''' id, and builds its view on request.
''' </summary>
Public Class VerkoopoffertesModule
    Implements IModule

    Public ReadOnly Property Sleutel As String Implements IModule.Sleutel
        Get
            Return "Verkoopoffertes"
        End Get
    End Property

    Public ReadOnly Property Groep As String Implements IModule.Groep
        Get
            Return "VERKOOP"
        End Get
    End Property

    Public ReadOnly Property Titel As String Implements IModule.Titel
        Get
            Return "Verkoopoffertes"
        End Get
    End Property

    Public ReadOnly Property Icoon As String Implements IModule.Icoon
        Get
            Return "offerte"
        End Get
    End Property

    Public ReadOnly Property Volgorde As Integer Implements IModule.Volgorde
        Get
            Return 11
        End Get
    End Property

    Public ReadOnly Property MenuId As Integer Implements IModule.MenuId
        Get
            Return 51
        End Get
    End Property

    Public Function Zichtbaar(diensten As Diensten) As Boolean Implements IModule.Zichtbaar
        ' Visibility depends on read access for MenuId, so changing MenuId also changes which
        ' permission entry governs this screen.
        Return diensten.Mag(MenuId, PrivoNix.Aanmelding.Toegang.Lezen)
    End Function

    Public Function MaakScherm(diensten As Diensten) As Avalonia.Controls.Control Implements IModule.MaakScherm
        ' Each call builds a new view and hands it the caller's services.
        Return New VerkoopoffertesView(diensten)
    End Function
End Class
