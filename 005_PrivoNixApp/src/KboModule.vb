' Supplies the fixed settings that present the KBO prospection screen as a module (key, group,
' title, icon, order and menu id). Zichtbaar decides whether the module is offered, and MaakScherm
' builds its screen.
Imports Avalonia.Controls

Public Class KboModule
    Implements IModule

    Private _Sleutel As String = "Kbo"
    Private _Groep As String = "RELATIES"
    Private _Titel As String = "Prospectie (KBO)"
    Private _Icoon As String = "gebouw"
    Private _Volgorde As Integer = 14
    ''' <summary>
    ''' Zichtbaar passes this value to diensten.Mag, so changing it changes which access right is
    ''' checked.
    ''' </summary>
    Private _MenuId As Integer = 11

    Public ReadOnly Property Sleutel As String Implements IModule.Sleutel
        Get
            Return _Sleutel
        End Get
    End Property

    Public ReadOnly Property Groep As String Implements IModule.Groep
        Get
            Return _Groep
        End Get
    End Property

    Public ReadOnly Property Titel As String Implements IModule.Titel
        Get
            Return _Titel
        End Get
    End Property

    Public ReadOnly Property Icoon As String Implements IModule.Icoon
        Get
            Return _Icoon
        End Get
    End Property

    Public ReadOnly Property Volgorde As Integer Implements IModule.Volgorde
        Get
            Return _Volgorde
        End Get
    End Property

    Public ReadOnly Property MenuId As Integer Implements IModule.MenuId
        Get
            Return _MenuId
        End Get
    End Property

    Public Function Zichtbaar(diensten As Diensten) As Boolean Implements IModule.Zichtbaar
        ' AndAlso skips the Mag check when KboActief is false. Both conditions must hold, together
        ' with Admin access for MenuId.
        Return diensten.KboActief AndAlso diensten.Mag(MenuId, Aanmelding.Toegang.Admin)
    End Function

    Public Function MaakScherm(diensten As Diensten) As Control Implements IModule.MaakScherm
        ' Each call builds a new KboView for the given services; nothing is cached here.
        Return New KboView(diensten)
    End Function

End Class
