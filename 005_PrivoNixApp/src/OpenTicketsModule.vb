''' <summary>
''' Describes the open-tickets menu entry through IModule: read-only properties expose the fixed
''' values set in the private fields, Zichtbaar decides whether the entry is shown, and MaakScherm
''' builds its screen from the same Diensten object.
''' </summary>
Public Class OpenTicketsModule
    Implements IModule

    Private _Sleutel As String = "OpenTickets"
    Private _Groep As String = "RELATIES"
    Private _Titel As String = "Open tickets"
    Private _Icoon As String = "ticket"
    Private _Volgorde As Integer = 11
    ''' <summary>
    ''' MenuId is the key passed to diensten.Mag in Zichtbaar, so changing it changes which access
    ''' right governs this entry.
    ''' </summary>
    Private _MenuId As Integer = 11

    Public ReadOnly Property Sleutel As String Implements IModule.Sleutel
        Get
            Return _Sleutel
        End Get
    End Property

    Public ReadOnly Property Groep As String Implements IModule.Groep
        Get
            Return _Groep
        End Get
    End Property

    Public ReadOnly Property Titel As String Implements IModule.Titel
        Get
            Return _Titel
        End Get
    End Property

    Public ReadOnly Property Icoon As String Implements IModule.Icoon
        Get
            Return _Icoon
        End Get
    End Property

    Public ReadOnly Property Volgorde As Integer Implements IModule.Volgorde
        Get
            Return _Volgorde
        End Get
    End Property

    Public ReadOnly Property MenuId As Integer Implements IModule.MenuId
        Get
            Return _MenuId
        End Get
    End Property

    'Zichtbaar als de gebruiker module-toegang heeft en Hubspot is ingeschakeld
    Public Function Zichtbaar(diensten As Diensten) As Boolean Implements IModule.Zichtbaar
        ' AndAlso short-circuits, so Mag is only consulted once a Hubspot service is present.
        Return diensten.Hubspot IsNot Nothing AndAlso diensten.Mag(MenuId, Aanmelding.Toegang.Module_)
    End Function

    Public Function MaakScherm(diensten As Diensten) As Avalonia.Controls.Control Implements IModule.MaakScherm
        ' Returns a new view on every call, so no screen state carries over between calls.
        Return New OpenTicketsView(diensten, False)
    End Function
End Class
