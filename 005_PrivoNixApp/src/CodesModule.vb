''' <summary>
''' Supplies the IModule description of a Codes screen in the BEHEER group: fixed key, title, icon,
''' sort value 75 and menu id 20. Visibility and screen creation both take the caller's Diensten
''' instance.
''' </summary>
Public Class CodesModule
    Implements IModule

    Public ReadOnly Property Sleutel As String Implements IModule.Sleutel
        Get
            Return "Codes"
        End Get
    End Property

    Public ReadOnly Property Groep As String Implements IModule.Groep
        Get
            Return "BEHEER"
        End Get
    End Property

    Public ReadOnly Property Titel As String Implements IModule.Titel
        Get
            Return "Codes"
        End Get
    End Property

    Public ReadOnly Property Icoon As String Implements IModule.Icoon
        Get
            Return "codes"
        End Get
    End Property

    Public ReadOnly Property Volgorde As Integer Implements IModule.Volgorde
        Get
            Return 75
        End Get
    End Property

    Public ReadOnly Property MenuId As Integer Implements IModule.MenuId
        Get
            Return 20
        End Get
    End Property

    Public Function Zichtbaar(diensten As Diensten) As Boolean Implements IModule.Zichtbaar
        ' Uses the MenuId property (20), so changing MenuId also changes which access right
        ' decides visibility.
        Return diensten.Mag(MenuId, Aanmelding.Toegang.Ingeschakeld)
    End Function

    Public Function MaakScherm(diensten As Diensten) As Avalonia.Controls.Control Implements IModule.MaakScherm
        ' Each call builds a new CodesView; nothing is cached here.
        Return New CodesView(diensten)
    End Function

End Class
