' Describes the Personeel screen as a module through fixed values: key, group, title, icon, sort
' order and menu id. Zichtbaar decides from the given Diensten whether the module is shown.
' MaakScherm builds its view.
Imports Avalonia.Controls
Imports PrivoNix.Aanmelding

Public Class PersoneelModule
    Implements IModule

    Private _Sleutel As String = "Personeel"
    Private _Groep As String = "PERSONEEL"
    Private _Titel As String = "Personeel"
    Private _Icoon As String = "werknemer"
    ''' <summary>
    ''' Volgorde and MenuId are independent numbers. Only MenuId is used for the permission check in
    ''' Zichtbaar.
    ''' </summary>
    Private _Volgorde As Integer = 44
    Private _MenuId As Integer = 42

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
        ' The module is visible only when the services grant read access (Toegang.Lezen) for
        ' MenuId, which here is 42.
        Return diensten.Mag(MenuId, Toegang.Lezen)
    End Function

    Public Function MaakScherm(diensten As Diensten) As Control Implements IModule.MaakScherm
        ' Returns a new PersoneelView on each call and hands it the same Diensten that was passed
        ' in.
        Return New PersoneelView(diensten)
    End Function

End Class
