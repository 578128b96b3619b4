' Defines one menu module through IModule, with fixed key, group, title, icon, sort order and menu
' id. Visibility comes from Diensten.Mag using that menu id, and the screen is an
' OrderbevestigingenView built with False as its second argument.
Imports Avalonia.Controls

Public Class OrderbevestigingenModule
    Implements IModule

    Public ReadOnly Property Sleutel As String Implements IModule.Sleutel
        Get
            Return "Orderbevestigingen"
        End Get
    End Property

    Public ReadOnly Property Groep As String Implements IModule.Groep
        Get
            Return "VERKOOP"
        End Get
    End Property

    Public ReadOnly Property Titel As String Implements IModule.Titel
        Get
            Return "Orderbevestigingen"
        End Get
    End Property

    Public ReadOnly Property Icoon As String Implements IModule.Icoon
        Get
            Return "orderbevestiging"
        End Get
    End Property

    Public ReadOnly Property Volgorde As Integer Implements IModule.Volgorde
        Get
            Return 12
        End Get
    End Property

    Public ReadOnly Property MenuId As Integer Implements IModule.MenuId
        Get
            Return 36
        End Get
    End Property

    Public Function Zichtbaar(diensten As Diensten) As Boolean Implements IModule.Zichtbaar
        ' MenuId is read through the property, so changing the 36 above also changes which
        ' permission is checked here.
        Return diensten.Mag(Me.MenuId, Aanmelding.Toegang.Blokkeren)
    End Function

    Public Function MaakScherm(diensten As Diensten) As Control Implements IModule.MaakScherm
        ' Every call builds a fresh view; False is the only difference from
        ' WerkvoorbereidingenModule, which builds this same view type with True.
        Return New OrderbevestigingenView(diensten, False)
    End Function
End Class
