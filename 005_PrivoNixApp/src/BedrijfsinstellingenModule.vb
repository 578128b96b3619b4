' Describes one screen to the IModule host by returning fixed key, group, title, icon, order and
' menu values from private fields. The host can call Zichtbaar to decide whether the entry shows,
' and MaakScherm to build a BedrijfsinstellingenView from the same Diensten.
Imports Avalonia.Controls

Public Class BedrijfsinstellingenModule
    Implements IModule

    ''' <summary>
    ''' None of these fields is reassigned in this class, so each property always returns its
    ''' initial value.
    ''' </summary>
    Private _Sleutel As String = "Bedrijfsinstellingen"
    Private _Groep As String = "BEHEER"
    Private _Titel As String = "Bedrijfsinstellingen"
    Private _Icoon As String = "gebouw"
    Private _Volgorde As Integer = 60

    Private _MenuId As Integer = 19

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

    Public Function Zichtbaar(huidigeDiensten As Diensten) As Boolean Implements IModule.Zichtbaar
        ' Read access on either 19 or 21 is enough. These are literals, so editing _MenuId leaves
        ' this check unchanged.
        Return huidigeDiensten.Mag(19, PrivoNix.Aanmelding.Toegang.Lezen) OrElse huidigeDiensten.Mag(21, PrivoNix.Aanmelding.Toegang.Lezen)
    End Function

    Public Function MaakScherm(huidigeDiensten As Diensten) As Control Implements IModule.MaakScherm
        ' Each call builds a new view and passes an empty string as its second argument.
        Return New BedrijfsinstellingenView(huidigeDiensten, "")
    End Function

End Class
