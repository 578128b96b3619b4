' Registers the chat screen as a module: a fixed key, empty group, title, icon name, order 1 and
' menu id 0 describe it through IModule. It is visible only while the services hold a user, and
' each request for its screen builds a ChatView around the shared services.
Imports Avalonia.Controls

Public Class ChatModule
    Implements IModule

    Public ReadOnly Property Sleutel As String Implements IModule.Sleutel
        Get
            Return "Chat"
        End Get
    End Property

    Public ReadOnly Property Groep As String Implements IModule.Groep
        Get
            Return ""
        End Get
    End Property

    Public ReadOnly Property Titel As String Implements IModule.Titel
        Get
            Return "Chat"
        End Get
    End Property

    Public ReadOnly Property Icoon As String Implements IModule.Icoon
        Get
            Return "chat"
        End Get
    End Property

    Public ReadOnly Property Volgorde As Integer Implements IModule.Volgorde
        Get
            Return 1
        End Get
    End Property

    Public ReadOnly Property MenuId As Integer Implements IModule.MenuId
        Get
            Return 0
        End Get
    End Property

    Public Function Zichtbaar(diensten As Diensten) As Boolean Implements IModule.Zichtbaar
        ' Reads the services on every call, so visibility follows whatever user is current at that
        ' moment.
        Return diensten.Gebruiker IsNot Nothing
    End Function

    Public Function MaakScherm(diensten As Diensten) As Control Implements IModule.MaakScherm
        ' Each call builds a new view; nothing is kept here between calls.
        Return New ChatView(diensten)
    End Function

End Class
