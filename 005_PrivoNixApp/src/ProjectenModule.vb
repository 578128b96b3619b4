' Supplies fixed module values (key, group, title, icon, order and menu id) through the IModule
' properties, all from fields that no code here changes. Visibility comes from a read-access check
' on the menu id, and each request for a screen builds a new ProjectenView from the Diensten that
' is passed in.
Imports Avalonia.Controls
Imports PrivoNix.Aanmelding
Imports PrivoNix.App.Projecten

''' <summary>Het Projecten-module met de Projecten-forms.</summary>
Public Class ProjectenModule
    Implements IModule

    Private _Sleutel As String = "Projecten"

    Private _Groep As String = "PROJECTEN"

    Private _Titel As String = "Projecten"

    Private _Icoon As String = "project"

    Private _Volgorde As Integer = 40

    ''' <summary>
    ''' Zichtbaar checks access against this number, so changing it changes which permission decides
    ''' whether the module is shown.
    ''' </summary>
    Private _MenuId As Integer = 38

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
        ' Only read access (Toegang.Lezen) is checked.
        Return diensten.Mag(MenuId, Toegang.Lezen)
    End Function

    Public Function MaakScherm(diensten As Diensten) As Control Implements IModule.MaakScherm
        ' A new view is built on every call, and the module keeps no reference to it.
        Return New ProjectenView(diensten)
    End Function
End Class
