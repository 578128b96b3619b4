' Describes one screen to the host through IModule: fixed text values for its key, group, title
' and icon, plus fixed numbers for order and menu id. The module is visible only when the current
' user is an administrator. The screen is built from the Diensten passed in.
Imports PrivoNix.App.Helpers
Imports PrivoNix.App.Schermen.Views

Public Class AutomatisatiesModule
    Implements IModule

    Public ReadOnly Property Sleutel As String Implements IModule.Sleutel
        Get
            Return "Automatisaties"
        End Get
    End Property

    Public ReadOnly Property Groep As String Implements IModule.Groep
        Get
            Return "BEHEER"
        End Get
    End Property

    Public ReadOnly Property Titel As String Implements IModule.Titel
        Get
            Return "Automatisaties"
        End Get
    End Property

    Public ReadOnly Property Icoon As String Implements IModule.Icoon
        Get
            Return "klok"
        End Get
    End Property

    Public ReadOnly Property Volgorde As Integer Implements IModule.Volgorde
        Get
            Return 78
        End Get
    End Property

    Public ReadOnly Property MenuId As Integer Implements IModule.MenuId
        Get
            Return 0
        End Get
    End Property

    Public Function Zichtbaar(diensten As Diensten) As Boolean Implements IModule.Zichtbaar
        ' AndAlso short-circuits, so when no user is set the result is False and IsAdministrator
        ' is never read.
        Return diensten.Gebruiker IsNot Nothing AndAlso diensten.Gebruiker.IsAdministrator
    End Function

    Public Function MaakScherm(diensten As Diensten) As Avalonia.Controls.Control Implements IModule.MaakScherm
        ' Every call creates a fresh view; nothing is cached between calls.
        Return New AutomatisatiesView(diensten)
    End Function
End Class
