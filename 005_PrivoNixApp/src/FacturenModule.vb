' Describes the invoice module through fixed values for key, group, title, icon, order and menu
' id, shows it only when read access to menu 14 is granted, and builds a fresh invoice view on
' request.
Imports Avalonia.Controls

Public Class FacturenModule
    Implements IModule

    Public ReadOnly Property Sleutel As String = "Facturen" Implements IModule.Sleutel
    Public ReadOnly Property Groep As String = "VERKOOP" Implements IModule.Groep
    Public ReadOnly Property Titel As String = "Facturen" Implements IModule.Titel
    Public ReadOnly Property Icoon As String = "factuur" Implements IModule.Icoon
    Public ReadOnly Property Volgorde As Integer = 30 Implements IModule.Volgorde
    Public ReadOnly Property MenuId As Integer = 14 Implements IModule.MenuId
    '___________________________________________________________________________________________________________
    Public Function Zichtbaar(diensten As Diensten) As Boolean Implements IModule.Zichtbaar
        ' The check uses MenuId, so changing that number changes which permission governs
        ' visibility.
        Return diensten.Mag(MenuId, Aanmelding.Toegang.Lezen)

    End Function

    Public Function MaakScherm(diensten As Diensten) As Control Implements IModule.MaakScherm
        ' Each call returns a new view bound to the given services.
        Return New FacturenView(diensten)
    End Function
End Class
