' Registers the Imports screen as a module in the BEHEER group at position 68, visible only to
' administrators. MaakScherm builds an ImportsView on the given services.
Imports Avalonia.Controls

Imports PrivoNix.Importeren

Public Class ImportsModule
    Implements IModule

    Public ReadOnly Property Sleutel As String = "Imports" Implements IModule.Sleutel
    Public ReadOnly Property Groep As String = "BEHEER" Implements IModule.Groep
    Public ReadOnly Property Titel As String = "Imports" Implements IModule.Titel
    Public ReadOnly Property Icoon As String = "bijlage" Implements IModule.Icoon
    Public ReadOnly Property Volgorde As Integer = 68 Implements IModule.Volgorde
    Public ReadOnly Property MenuId As Integer = 0 Implements IModule.MenuId

    Public Function Zichtbaar(diensten As Diensten) As Boolean Implements IModule.Zichtbaar
        ' Hidden when nobody is signed in, and for users who are not administrators.
        Return diensten.Gebruiker IsNot Nothing AndAlso diensten.Gebruiker.IsAdministrator
    End Function

    Public Function MaakScherm(diensten As Diensten) As Control Implements IModule.MaakScherm
        Return New ImportsView(diensten)
    End Function
End Class
