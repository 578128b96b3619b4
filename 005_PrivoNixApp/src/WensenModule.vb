' Describes one screen entry through the IModule contract, using fixed metadata properties, a
' visibility check that depends on Diensten having a Gebruiker, and a factory that builds the
' view.
Imports PrivoNix.Contract

Public Class WensenModule
    Implements IModule

    Public ReadOnly Property Sleutel As String = "Wensen" Implements IModule.Sleutel
    Public ReadOnly Property Groep As String = "HULP" Implements IModule.Groep
    Public ReadOnly Property Titel As String = "Wensen en ideeën" Implements IModule.Titel
    Public ReadOnly Property Icoon As String = "lamp" Implements IModule.Icoon
    Public ReadOnly Property Volgorde As Integer = 96 Implements IModule.Volgorde
    Public ReadOnly Property MenuId As Integer = 0 Implements IModule.MenuId

    ''' <summary>
    ''' Returns False when Gebruiker is Nothing; a Nothing diensten argument raises
    ''' NullReferenceException instead.
    ''' </summary>
    Public Function Zichtbaar(diensten As Diensten) As Boolean Implements IModule.Zichtbaar
        Return diensten.Gebruiker IsNot Nothing
    End Function

    Public Function MaakScherm(diensten As Diensten) As Avalonia.Controls.Control Implements IModule.MaakScherm
        ' Each call builds a new WensenView.
        Return New WensenView(diensten, "")
    End Function
End Class
