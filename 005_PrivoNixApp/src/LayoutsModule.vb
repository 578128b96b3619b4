' Describes a screen in the BEHEER group through its IModule members: fixed key, title, icon and
' order values identify it, Zichtbaar decides from the given Diensten whether it applies, and
' MaakScherm builds its view.
Imports Avalonia.Controls
Imports PrivoNix.Aanmelding

''' <summary>
''' Module met een beheerpaneel voor het bewerken van lay-outs.
''' </summary>
Public Class LayoutsModule
Implements IModule

  Public ReadOnly Property Sleutel As String Implements IModule.Sleutel
    Get
      Return "Layouts"
    End Get
  End Property

  Public ReadOnly Property Groep As String Implements IModule.Groep
    Get
      Return "BEHEER"
    End Get
  End Property

  Public ReadOnly Property Titel As String Implements IModule.Titel
    Get
      Return "Lay-outs"
    End Get
  End Property

  Public ReadOnly Property Icoon As String Implements IModule.Icoon
    Get
      Return "pdf"
    End Get
  End Property

  Public ReadOnly Property Volgorde As Integer Implements IModule.Volgorde
    Get
      Return 62
    End Get
  End Property

  Public ReadOnly Property MenuId As Integer Implements IModule.MenuId
    Get
      Return 0
    End Get
  End Property

  Public Function Zichtbaar(diensten As Diensten) As Boolean Implements IModule.Zichtbaar
    ' Without a logged-in user this returns False before any member of Gebruiker is read. An
    ' administrator passes without the Mag check on number 21.
    Return diensten.Gebruiker IsNot Nothing AndAlso
        (diensten.Gebruiker.IsAdministrator OrElse
         diensten.Mag(21, Toegang.Beheer))
  End Function

  Public Function MaakScherm(diensten As Diensten) As Control Implements IModule.MaakScherm
    ' Each call constructs a new LayoutsView, with an empty string as its second argument.
    Return New LayoutsView(diensten, "")
  End Function

End Class
