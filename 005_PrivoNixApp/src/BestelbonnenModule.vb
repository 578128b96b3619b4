' Implements IModule with fixed constant metadata, shows the module only when the given Diensten
' grant read access to its MenuId, and builds a BestelbonnenView for that same Diensten instance.
Imports Avalonia.Controls
Imports PrivoNix.Aanmelding

Public Class BestelbonnenModule
    Implements IModule

    Private Const _Sleutel As String = "Bestelbonnen"
    Private Const _Groep As String = "AANKOOP"
    Private Const _Titel As String = "Bestelbonnen"
    Private Const _Icoon As String = "bestelbon"
    Private Const _Volgorde As Integer = 35
    ''' <summary>
    ''' MenuId equals Volgorde here, but only MenuId feeds the permission check in Zichtbaar, so
    ''' changing it changes which access right decides visibility.
    ''' </summary>
    Private Const _MenuId As Integer = 35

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

    ''' <summary>
    ''' Uses the MenuId property, so the result depends only on whether diensten.Mag grants
    ''' Toegang.Lees for 35.
    ''' </summary>
    Public Function Zichtbaar(diensten As Diensten) As Boolean Implements IModule.Zichtbaar
        Return diensten.Mag(MenuId, Toegang.Lees)
    End Function

    ''' <summary>
    ''' Returns a new view on every call rather than reusing one.
    ''' </summary>
    Public Function MaakScherm(diensten As Diensten) As Control Implements IModule.MaakScherm
        Return New BestelbonnenView(diensten)
    End Function
End Class
