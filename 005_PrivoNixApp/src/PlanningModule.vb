' Registers the planning board as a module in the PERSONEEL group, with its menu position and icon
' key. The host calls Zichtbaar and MaakScherm with the application's services to decide
' visibility and build the screen.
Imports Avalonia.Controls
Imports PrivoNix.Aanmelding

Public Class PlanningModule
    Implements IModule

    Public ReadOnly Property Sleutel As String = "Planning" Implements IModule.Sleutel
    Public ReadOnly Property Groep As String = "PERSONEEL" Implements IModule.Groep
    Public ReadOnly Property Titel As String = "Planning" Implements IModule.Titel
    Public ReadOnly Property Icoon As String = "kalender" Implements IModule.Icoon
    Public ReadOnly Property Volgorde As Integer = 45 Implements IModule.Volgorde
    Public ReadOnly Property MenuId As Integer = 46 Implements IModule.MenuId

    Public Function Zichtbaar(diensten As Diensten) As Boolean Implements IModule.Zichtbaar
        ' Shown only to users with write access on menu 46; each MaakScherm call builds a fresh
        ' PlanbordView.
        Return diensten.Mag(MenuId, Toegang.Schrijf)
    End Function

    Public Function MaakScherm(diensten As Diensten) As Control Implements IModule.MaakScherm
        Return New PlanbordView(diensten)
    End Function

End Class
