' Implements IModule with fixed metadata, is visible in every case, and builds a fresh
' MijnWerkView from the supplied services each time a screen is requested.
Option Strict On
Option Explicit On

Imports Avalonia.Controls
Imports PrivoNix.Contract.Merkblok

''' <summary>
''' Standaard "Mijn werk"-werkbladmodule.
''' </summary>
Public Class MijnWerkModule
    Implements IModule

    ''' <summary>
    ''' None of these fields is assigned after initialisation, so each property below always returns
    ''' the value set here.
    ''' </summary>
    Private _Sleutel As String = "Start"
    Private _Groep As String = ""
    Private _Titel As String = "Mijn werk"
    Private _Icoon As String = "start"
    ''' <summary>
    ''' Order and menu id are both zero for this module.
    ''' </summary>
    Private _Volgorde As Integer = 0
    Private _MenuId As Integer = 0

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
    ''' The services argument is not inspected, so no configuration can hide this module.
    ''' </summary>
    Public Function Zichtbaar(diensten As Diensten) As Boolean Implements IModule.Zichtbaar
        Return True
    End Function

    ''' <summary>
    ''' Each call returns a new view instance that receives the same services object passed in.
    ''' </summary>
    Public Function MaakScherm(diensten As Diensten) As Control Implements IModule.MaakScherm
        Return New MijnWerkView(diensten)
    End Function
End Class
