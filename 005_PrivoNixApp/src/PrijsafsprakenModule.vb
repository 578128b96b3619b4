' Registers the price-agreements screen as a menu module in the VERKOOP group, visible only with
' read access on menu id 51, and builds a fresh PrijsafsprakenView each time its screen is made.
Imports Avalonia.Controls

''' <summary>Module "Prijsafspraken".</summary>
Public Class PrijsafsprakenModule
    Implements IModule

    Public ReadOnly Property Sleutel As String = "Prijsafspraken" Implements IModule.Sleutel
    Public ReadOnly Property Groep As String = "VERKOOP" Implements IModule.Groep
    Public ReadOnly Property Titel As String = "Prijsafspraken" Implements IModule.Titel
    Public ReadOnly Property Icoon As String = "prijskaart" Implements IModule.Icoon
    Public ReadOnly Property Volgorde As Integer = 11 Implements IModule.Volgorde

    Public ReadOnly Property MenuId As Integer = 51 Implements IModule.MenuId
    Public Function Zichtbaar(diensten As Diensten) As Boolean Implements IModule.Zichtbaar
        ' Visibility rests solely on read permission for this module's own MenuId.
        Return diensten.Mag(MenuId, Aanmelding.Toegang.Lezen)
    End Function

    Public Function MaakScherm(diensten As Diensten) As Control Implements IModule.MaakScherm
        Return New PrijsafsprakenView(diensten)
    End Function
End Class
