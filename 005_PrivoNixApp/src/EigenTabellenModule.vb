' Describes one administrator-only screen to the application through the IModule contract. Fixed
' values give its key, group, title, icon and the numbers for Volgorde and MenuId. Zichtbaar
' decides per user whether the screen is offered, and MaakScherm builds the view when it is
' needed.
Imports Avalonia.Controls
Imports PrivoNix.Afdrukken

Public Class EigenTabellenModule
    Implements IModule

    Public ReadOnly Property Sleutel As String Implements IModule.Sleutel
        Get
            Return "EigenTabellen"
        End Get
    End Property
    Public ReadOnly Property Groep As String Implements IModule.Groep
        Get
            Return "BEHEER"
        End Get
    End Property
    Public ReadOnly Property Titel As String Implements IModule.Titel
        Get
            Return "Eigen tabellen"
        End Get
    End Property
    Public ReadOnly Property Icoon As String Implements IModule.Icoon
        Get
            Return "database"
        End Get
    End Property
    Public ReadOnly Property Volgorde As Integer Implements IModule.Volgorde
        Get
            Return 67
        End Get
    End Property
    Public ReadOnly Property MenuId As Integer Implements IModule.MenuId
        Get
            Return 0
        End Get
    End Property

    ''' <summary>
    ''' AndAlso short-circuits, so a Diensten without a Gebruiker yields False instead of
    ''' dereferencing Nothing. A present user who is not an administrator also gets False.
    ''' </summary>
    Public Function Zichtbaar(diensten As Diensten) As Boolean Implements IModule.Zichtbaar
        Return diensten.Gebruiker IsNot Nothing AndAlso diensten.Gebruiker.IsAdministrator
    End Function

    Public Function MaakScherm(diensten As Diensten) As Control Implements IModule.MaakScherm
        ' A new view is built on each call and shares the passed Diensten.
        Return New EigenTabellenBeheerView(diensten, 0)
    End Function

End Class
