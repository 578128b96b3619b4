' Registers the work-order search screen as a module in the sales menu group. Fixed key, title,
' icon, sort order and menu id describe the module. Its visibility is decided per call from the
' caller's rights, and each call of MaakScherm builds a new view over the given services.
Imports Avalonia.Controls
Imports Avalonia.Interactivity
Imports PrivoNix.Documenten

''' <summary>Module: werkbonnen zoeken/beheren (menu Verkoop).</summary>
Public Class WerkbonnenModule
    Implements IModule

    Public ReadOnly Property Sleutel As String Implements IModule.Sleutel
        Get
            Return "Werkbonnen"
        End Get
    End Property

    Public ReadOnly Property Groep As String Implements IModule.Groep
        Get
            Return "VERKOOP"
        End Get
    End Property

    Public ReadOnly Property Titel As String Implements IModule.Titel
        Get
            Return "Werkbonnen"
        End Get
    End Property

    Public ReadOnly Property Icoon As String Implements IModule.Icoon
        Get
            Return "werkbon"
        End Get
    End Property

    Public ReadOnly Property Volgorde As Integer Implements IModule.Volgorde
        Get
            Return 15
        End Get
    End Property

    Public ReadOnly Property MenuId As Integer Implements IModule.MenuId
        Get
            Return 71
        End Get
    End Property

    Public Function Zichtbaar(diensten As Diensten) As Boolean Implements IModule.Zichtbaar
        ' Visibility requires view rights on the menu id returned by MenuId, so changing that id
        ' also changes which permission hides the module.
        Return diensten.Mag(MenuId, PrivoNix.Aanmelding.Toegang.Bekijken)
    End Function

    Public Function MaakScherm(diensten As Diensten) As Control Implements IModule.MaakScherm
        ' No instance is cached: every call returns a separate WerkbonnenView bound to the
        ' services passed in.
        Return New WerkbonnenView(diensten)
    End Function

End Class
