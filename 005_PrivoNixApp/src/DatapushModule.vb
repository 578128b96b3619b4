' Offers the Datapush screen as a module in the BEHEER group, visible only to administrators, and
' builds its view from the shared services object when asked.
Imports Avalonia.Controls

Public Class DatapushModule
    Implements IModule

    Public ReadOnly Property Sleutel As String Implements IModule.Sleutel
        Get
            Return "Datapush"
        End Get
    End Property

    Public ReadOnly Property Groep As String Implements IModule.Groep
        Get
            Return "BEHEER"
        End Get
    End Property

    Public ReadOnly Property Titel As String Implements IModule.Titel
        Get
            Return "Datapush"
        End Get
    End Property

    Public ReadOnly Property Icoon As String Implements IModule.Icoon
        Get
            Return "verstuur"
        End Get
    End Property

    Public ReadOnly Property Volgorde As Integer Implements IModule.Volgorde
        Get
            Return 79
        End Get
    End Property

    Public ReadOnly Property MenuId As Integer Implements IModule.MenuId
        Get
            Return 0
        End Get
    End Property

    Public Function Zichtbaar(diensten As Diensten) As Boolean Implements IModule.Zichtbaar
        ' AndAlso short-circuits, so with no user set (Gebruiker is Nothing) this returns False
        ' instead of reading IsAdministrator on a null reference.
        Return diensten.Gebruiker IsNot Nothing AndAlso diensten.Gebruiker.IsAdministrator
    End Function

    Public Function MaakScherm(diensten As Diensten) As Control Implements IModule.MaakScherm
        ' Every call creates a new DatapushView and hands it the same services object; no view is
        ' cached here.
        Return New DatapushView(diensten)
    End Function

End Class
