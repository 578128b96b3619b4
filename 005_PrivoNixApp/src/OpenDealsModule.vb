' Defines one menu entry for open deals: a fixed key, group, title, icon and order, a visibility
' check on the Hubspot service and read rights, and a factory that builds the deals view from the
' shared services.
Imports Avalonia.Controls

''' <summary>
''' Openstaande deals uit Hubspot.
''' </summary>
Public Class OpenDealsModule
    Implements IModule

    Public ReadOnly Property Sleutel As String = "OpenDeals" Implements IModule.Sleutel
    Public ReadOnly Property Groep As String = "RELATIES" Implements IModule.Groep
    Public ReadOnly Property Titel As String = "Open deals" Implements IModule.Titel
    Public ReadOnly Property Icoon As String = "offerte" Implements IModule.Icoon
    Public ReadOnly Property Volgorde As Integer = 12 Implements IModule.Volgorde
    ''' <summary>
    ''' Access rights are checked against this id, not Volgorde.
    ''' </summary>
    Public ReadOnly Property MenuId As Integer = 11 Implements IModule.MenuId

    ''' <summary>
    ''' Hidden when no Hubspot service is present; otherwise read access on MenuId decides.
    ''' </summary>
    Public Function Zichtbaar(diensten As Diensten) As Boolean Implements IModule.Zichtbaar
        Return diensten.Hubspot IsNot Nothing AndAlso diensten.Mag(Me.MenuId, Aanmelding.Toegang.Lezen)
    End Function

    Public Function MaakScherm(diensten As Diensten) As Control Implements IModule.MaakScherm
        Return New OpenDealsView(diensten, False, "Open")
    End Function

End Class
