' Defines one menu module through IModule under the PROJECTEN group, with fixed key, title, icon,
' sort order and menu id. It has no screen of its own: it opens the order-confirmation view with
' True, and its visibility hangs on menu id 89.
Imports Avalonia.Controls

Public Class WerkvoorbereidingenModule
    Implements IModule

    Public ReadOnly Property Sleutel As String Implements IModule.Sleutel
        Get
            Return "Werkvoorbereidingen"
        End Get
    End Property

    Public ReadOnly Property Groep As String Implements IModule.Groep
        Get
            Return "PROJECTEN"
        End Get
    End Property

    Public ReadOnly Property Titel As String Implements IModule.Titel
        Get
            Return "Werkvoorbereiding"
        End Get
    End Property

    Public ReadOnly Property Icoon As String Implements IModule.Icoon
        Get
            ' Shares this icon key with OrderbevestigingenModule.
            Return "orderbevestiging"
        End Get
    End Property

    Public ReadOnly Property Volgorde As Integer Implements IModule.Volgorde
        Get
            Return 40
        End Get
    End Property

    Public ReadOnly Property MenuId As Integer Implements IModule.MenuId
        Get
            Return 89
        End Get
    End Property

    Public Function Zichtbaar(diensten As Diensten) As Boolean Implements IModule.Zichtbaar
        ' Reads MenuId through the property, so the permission checked here is the one for 89,
        ' passed together with the Blokkeren access level.
        Return diensten.Mag(Me.MenuId, Aanmelding.Toegang.Blokkeren)
    End Function

    Public Function MaakScherm(diensten As Diensten) As Control Implements IModule.MaakScherm
        ' Passing True here instead of False is what makes this module differ in behaviour from
        ' OrderbevestigingenModule.
        Return New OrderbevestigingenView(diensten, True)
    End Function
End Class
