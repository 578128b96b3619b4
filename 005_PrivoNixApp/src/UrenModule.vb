' Describes the "Uren" module in the "PERSONEEL" group through fixed metadata. It is shown only
' when the services grant read access for its menu id, and each call to MaakScherm returns a new
' UrenView built from those same services.
Imports Avalonia.Controls

''' <summary>Uren-module.</summary>
Public Class UrenModule
    Implements IModule

    Public ReadOnly Property Sleutel As String Implements IModule.Sleutel
        Get
            Return "Uren"
        End Get
    End Property

    Public ReadOnly Property Groep As String Implements IModule.Groep
        Get
            Return "PERSONEEL"
        End Get
    End Property

    Public ReadOnly Property Titel As String Implements IModule.Titel
        Get
            Return "Uren"
        End Get
    End Property

    Public ReadOnly Property Icoon As String Implements IModule.Icoon
        Get
            Return "klok"
        End Get
    End Property

    Public ReadOnly Property Volgorde As Integer Implements IModule.Volgorde
        Get
            Return 46
        End Get
    End Property

    Public ReadOnly Property MenuId As Integer Implements IModule.MenuId
        Get
            ' Zichtbaar checks rights against this value, so changing it changes which permission
            ' controls visibility.
            Return 46
        End Get
    End Property

    Public Function Zichtbaar(diensten As Diensten) As Boolean Implements IModule.Zichtbaar
        Return diensten.Mag(MenuId, PrivoNix.Aanmelding.Toegang.Lezen)
    End Function

    Public Function MaakScherm(diensten As Diensten) As Control Implements IModule.MaakScherm
        ' Builds a fresh view on every call, passing Nothing as the second constructor argument.
        Return New UrenView(diensten, Nothing)
    End Function
End Class
