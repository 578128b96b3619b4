Imports Avalonia.Controls

''' <summary>
''' Registers the user screen in the BEHEER menu group, at order 70.
''' </summary>
Public Class GebruikersModule
    Implements IModule

    ''' <summary>
    ''' The key and the title hold the same text but are separate members, so changing the displayed
    ''' title leaves the key unchanged.
    ''' </summary>
    Public ReadOnly Property Sleutel As String Implements IModule.Sleutel
        Get
            Return "Gebruikers"
        End Get
    End Property

    Public ReadOnly Property Groep As String Implements IModule.Groep
        Get
            Return "BEHEER"
        End Get
    End Property

    Public ReadOnly Property Titel As String Implements IModule.Titel
        Get
            Return "Gebruikers"
        End Get
    End Property

    Public ReadOnly Property Icoon As String Implements IModule.Icoon
        Get
            ' The user screen uses the "relaties" icon name rather than one of its own.
            Return "relaties"
        End Get
    End Property

    Public ReadOnly Property Volgorde As Integer Implements IModule.Volgorde
        Get
            Return 70
        End Get
    End Property

    Public ReadOnly Property MenuId As Integer Implements IModule.MenuId
        Get
            Return 23
        End Get
    End Property

    ''' <summary>
    ''' Shown to any logged-in user. No specific right is checked here.
    ''' </summary>
    Public Function Zichtbaar(diensten As Diensten) As Boolean Implements IModule.Zichtbaar
        ' Only the presence of Gebruiker is tested, and a Nothing diensten argument raises a
        ' NullReferenceException here instead of returning False.
        Return diensten.Gebruiker IsNot Nothing
    End Function

    Public Function MaakScherm(diensten As Diensten) As Control Implements IModule.MaakScherm
        ' Each call builds a new GebruikersView and passes it the given Diensten, so the module
        ' itself keeps no screen state.
        Return New GebruikersView(diensten)
    End Function

End Class
