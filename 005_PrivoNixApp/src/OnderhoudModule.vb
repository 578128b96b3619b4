' Describes the maintenance-contracts screen through IModule: fixed properties supply its key,
' group, title, icon, sort order and menu id, Zichtbaar asks Diensten whether the view right
' exists for menu id 74, and MaakScherm builds the OnderhoudView from the same Diensten.
Imports Avalonia.Controls
Imports PrivoNix.Aanmelding

''' <summary>Module voor het onderhoud van onderhoudscontracten.</summary>
Public Class OnderhoudModule
    Implements IModule

    ''' <summary>
    ''' Used for the access check, while MenuId returns its own literal 74, so both must be changed
    ''' together.
    ''' </summary>
    Private Const MenuIdModule As Integer = 74

    Public ReadOnly Property Sleutel As String Implements IModule.Sleutel
        Get
            Return "Onderhoud"
        End Get
    End Property

    Public ReadOnly Property Groep As String Implements IModule.Groep
        Get
            Return "ONDERHOUD"
        End Get
    End Property

    Public ReadOnly Property Titel As String Implements IModule.Titel
        Get
            Return "Onderhoudscontracten"
        End Get
    End Property

    Public ReadOnly Property Icoon As String Implements IModule.Icoon
        Get
            Return "werkbon"
        End Get
    End Property

    Public ReadOnly Property Volgorde As Integer Implements IModule.Volgorde
        Get
            Return 42
        End Get
    End Property

    Public ReadOnly Property MenuId As Integer Implements IModule.MenuId
        Get
            Return 74
        End Get
    End Property

    Public Function Zichtbaar(diensten As Diensten) As Boolean Implements IModule.Zichtbaar
        ' Only the Bekijken level is consulted here.
        Return diensten.Mag(MenuIdModule, Toegang.Bekijken)
    End Function

    Public Function MaakScherm(diensten As Diensten) As Control Implements IModule.MaakScherm
        ' Each call creates a new view.
        Return New OnderhoudView(diensten)
    End Function

End Class
