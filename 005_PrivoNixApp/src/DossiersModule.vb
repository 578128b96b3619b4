' Defines the Dossiers entry of the VERKOOP group, which is offered only when Diensten grants read
' access for its MenuId; opening it builds a new DossiersView on the same Diensten.
Imports Avalonia.Controls
Imports PrivoNix.Aanmelding

''' <summary>
''' De module Dossiers in de groep Verkoop; opent het dossieroverzicht.
''' </summary>
Public Class DossiersModule
    Implements IModule

    Public ReadOnly Property Sleutel As String = "Dossiers" Implements IModule.Sleutel
    Public ReadOnly Property Groep As String = "VERKOOP" Implements IModule.Groep
    Public ReadOnly Property Titel As String = "Dossiers" Implements IModule.Titel
    Public ReadOnly Property Icoon As String = "dossier" Implements IModule.Icoon
    Public ReadOnly Property Volgorde As Integer = 9 Implements IModule.Volgorde
    ''' <summary>
    ''' Zichtbaar passes this number to the rights check, so changing it changes which permission
    ''' governs the module.
    ''' </summary>
    Public ReadOnly Property MenuId As Integer = 69 Implements IModule.MenuId

    Public Function Zichtbaar(diensten As Diensten) As Boolean Implements IModule.Zichtbaar
        Return diensten.Mag(MenuId, Toegang.Lezen)
    End Function

    Public Function MaakScherm(diensten As Diensten) As Control Implements IModule.MaakScherm
        ' Each call creates a fresh view.
        Return New DossiersView(diensten)
    End Function
End Class
