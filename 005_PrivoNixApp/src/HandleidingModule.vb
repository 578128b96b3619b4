Imports Avalonia.Controls

''' <summary>
''' Menu module that opens the manuals screen.
''' </summary>
Public Class HandleidingModule
    Implements IModule

    ''' <summary>
    ''' Each property of this class returns a constant literal, so the key, group, title, icon,
    ''' order and menu id are the same for every instance and every call.
    ''' </summary>
    Public ReadOnly Property Sleutel As String Implements IModule.Sleutel
        Get
            Return "Handleiding"
        End Get
    End Property

    Public ReadOnly Property Groep As String Implements IModule.Groep
        Get
            Return "HULP"
        End Get
    End Property

    Public ReadOnly Property Titel As String Implements IModule.Titel
        Get
            Return "Handleidingen"
        End Get
    End Property

    Public ReadOnly Property Icoon As String Implements IModule.Icoon
        Get
            Return "boek"
        End Get
    End Property

    Public ReadOnly Property Volgorde As Integer Implements IModule.Volgorde
        Get
            Return 95
        End Get
    End Property

    Public ReadOnly Property MenuId As Integer Implements IModule.MenuId
        Get
            Return 0
        End Get
    End Property

    ''' <summary>
    ''' Visible to every user; diensten is not consulted.
    ''' </summary>
    Public Function Zichtbaar(diensten As Diensten) As Boolean Implements IModule.Zichtbaar
        Return True
    End Function

    ''' <summary>
    ''' A new HandleidingView is constructed on every call, so no screen is cached or shared between
    ''' calls, and diensten is ignored here just as in Zichtbaar.
    ''' </summary>
    Public Function MaakScherm(diensten As Diensten) As Control Implements IModule.MaakScherm
        Return New HandleidingView("")
    End Function

End Class
