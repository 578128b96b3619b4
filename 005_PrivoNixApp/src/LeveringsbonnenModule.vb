' Describes the Leveringsbonnen module through the IModule contract with fixed key, group, title,
' icon and ordering values, shows it only when the services grant read access to its menu id, and
' builds its view on request.
Imports PrivoNix.Aanmelding

''' <summary>
''' Leveringsbonnen-module.
''' </summary>
Public Class LeveringsbonnenModule
    Implements IModule

    Public ReadOnly Property Sleutel As String Implements IModule.Sleutel
        Get
            Return "Leveringsbonnen"
        End Get
    End Property

    Public ReadOnly Property Groep As String Implements IModule.Groep
        Get
            Return "VERKOOP"
        End Get
    End Property

    Public ReadOnly Property Titel As String Implements IModule.Titel
        Get
            Return "Leveringsbonnen"
        End Get
    End Property

    Public ReadOnly Property Icoon As String Implements IModule.Icoon
        Get
            Return "leveringsbon"
        End Get
    End Property

    Public ReadOnly Property Volgorde As Integer Implements IModule.Volgorde
        Get
            Return 20
        End Get
    End Property

    Public ReadOnly Property MenuId As Integer Implements IModule.MenuId
        Get
            Return 34
        End Get
    End Property

    Public Function Zichtbaar(diensten As Diensten) As Boolean Implements IModule.Zichtbaar
        ' Visibility depends on MenuId, so changing 34 changes which permission entry gates this
        ' module.
        Return diensten.Mag(MenuId, Toegang.Lezen)
    End Function

    Public Function MaakScherm(diensten As Diensten) As Avalonia.Controls.Control Implements IModule.MaakScherm
        ' Each call creates a new view and hands it the services object it was given.
        Return New LeveringsbonnenView(diensten)
    End Function
End Class
