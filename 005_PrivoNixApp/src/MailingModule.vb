''' <summary>
''' Describes the mailing screen as a module in the RELATIES group, reports itself visible only when
''' the services grant admin access for menu 11, and builds a new MailingView on each call.
''' </summary>
Public Class MailingModule
    Implements IModule

    Public ReadOnly Property Sleutel As String = "Mailing" Implements IModule.Sleutel
    Public ReadOnly Property Groep As String = "RELATIES" Implements IModule.Groep
    Public ReadOnly Property Titel As String = "Mailing en groepen" Implements IModule.Titel
    Public ReadOnly Property Icoon As String = "mail" Implements IModule.Icoon
    Public ReadOnly Property Volgorde As Integer = 13 Implements IModule.Volgorde
    Public ReadOnly Property MenuId As Integer = 11 Implements IModule.MenuId

    Public Function Zichtbaar(diensten As Diensten) As Boolean Implements IModule.Zichtbaar
        ' Reads MenuId, so changing that property also changes which permission is checked.
        Return diensten.Mag(MenuId, Aanmelding.Toegang.Admin)
    End Function

    Public Function MaakScherm(diensten As Diensten) As Avalonia.Controls.Control Implements IModule.MaakScherm
        ' Each call returns a fresh view that receives the same services object.
        Return New MailingView(diensten)
    End Function
End Class
