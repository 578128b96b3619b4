Imports PrivoNix.Aanmelding
Imports Avalonia.Controls

''' <summary>
''' De module "Taken": de eigen, door een automatisatie gemaakte taken.
''' Enkel logica via Diensten; het scherm staat in <see cref="TakenlijstView"/>.
''' </summary>
Public Class TakenModule
    Implements IModule

    Public ReadOnly Property Sleutel As String = "Taken" Implements IModule.Sleutel
    Public ReadOnly Property Groep As String = "" Implements IModule.Groep
    Public ReadOnly Property Titel As String = "Taken" Implements IModule.Titel
    Public ReadOnly Property Icoon As String = "taken" Implements IModule.Icoon
    Public ReadOnly Property Volgorde As Integer = 2 Implements IModule.Volgorde
    ''' <summary>
    ''' Zichtbaar checks access rights with this id.
    ''' </summary>
    Public ReadOnly Property MenuId As Integer = 93 Implements IModule.MenuId

    Public Function Zichtbaar(diensten As Diensten) As Boolean Implements IModule.Zichtbaar
        ' Read access on MenuId is enough to show the module.
        Return diensten.Mag(MenuId, Toegang.Lezen)
    End Function

    Public Function MaakScherm(diensten As Diensten) As Control Implements IModule.MaakScherm
        Return New TakenlijstView(diensten, "")
    End Function

End Class
