' Exposes a module with fixed key, group, title, icon and ordering values; Diensten decides its
' visibility, and the same Diensten builds its VoorraadView screen.
Imports PrivoNix.Aanmelding

''' <summary>
''' Module voor de voorraad/inkoopsuggestie-tab onder de groep AANKOOP.
''' Zichtbaar met inzicht in programma 61 (Voorraad) of 54.
''' </summary>
Public Class VoorraadModule
    Implements IModule

    Public ReadOnly Property Sleutel As String Implements IModule.Sleutel
        Get
            Return "Voorraad"
        End Get
    End Property

    Public ReadOnly Property Groep As String Implements IModule.Groep
        Get
            Return "AANKOOP"
        End Get
    End Property

    Public ReadOnly Property Titel As String Implements IModule.Titel
        Get
            Return "Voorraad"
        End Get
    End Property

    Public ReadOnly Property Icoon As String Implements IModule.Icoon
        Get
            Return "voorraad"
        End Get
    End Property

    Public ReadOnly Property Volgorde As Integer Implements IModule.Volgorde
        Get
            Return 37
        End Get
    End Property

    Public ReadOnly Property MenuId As Integer Implements IModule.MenuId
        Get
            ' Zichtbaar checks this same number first, so keep the two aligned.
            Return 61
        End Get
    End Property

    Public Function Zichtbaar(diensten As Diensten) As Boolean Implements IModule.Zichtbaar
        ' OrElse short-circuits, so 54 is queried only when 61 is denied; the module is hidden
        ' only when both checks fail.
        Return diensten.Mag(61, Toegang.Inzicht) OrElse diensten.Mag(54, Toegang.Inzicht)
    End Function

    Public Function MaakScherm(diensten As Diensten) As Avalonia.Controls.Control Implements IModule.MaakScherm
        ' Each call builds a new view; nothing is cached here.
        Return New VoorraadView(diensten)
    End Function
End Class
