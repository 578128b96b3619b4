' Describes the relations screen as an IModule: fixed properties give its key, group, title, icon,
' order and menu id, Zichtbaar checks the caller's access for that menu id, and MaakScherm builds
' the view from the same Diensten.
Imports PrivoNix.App.Models
Imports Avalonia.Controls

Public Class RelatiesModule
    Implements IModule

    Public ReadOnly Property Sleutel As String Implements IModule.Sleutel
        Get
            Return "Relaties"
        End Get
    End Property

    Public ReadOnly Property Groep As String Implements IModule.Groep
        Get
            Return "RELATIES"
        End Get
    End Property

    Public ReadOnly Property Titel As String Implements IModule.Titel
        Get
            Return "Klanten en leveranciers"
        End Get
    End Property

    Public ReadOnly Property Icoon As String Implements IModule.Icoon
        Get
            Return "relaties"
        End Get
    End Property

    Public ReadOnly Property Volgorde As Integer Implements IModule.Volgorde
        Get
            Return 10
        End Get
    End Property

    Public ReadOnly Property MenuId As Integer Implements IModule.MenuId
        Get
            Return 11
        End Get
    End Property

    Public Function Zichtbaar(diensten As Diensten) As Boolean Implements IModule.Zichtbaar
        ' The check reuses MenuId, so changing that value (now 11) also changes which permission
        ' decides this result.
        Return diensten.Mag(Me.MenuId, Aanmelding.Toegang.Alle)
    End Function

    Public Function MaakScherm(diensten As Diensten) As Control Implements IModule.MaakScherm
        ' Each call creates a new view, because this class caches nothing.
        Return New RelatiesView(diensten)
    End Function
End Class
