' Exposes fixed metadata through read-only properties backed by private fields, and implements
' IModule so the module can be listed and opened. Zichtbaar passes MenuId to diensten.Mag with
' Bekijken access to decide whether it shows, and MaakScherm builds its screen.
Imports Avalonia.Controls

Public Class AankoopfacturenModule : Implements IModule

	Public ReadOnly Property Sleutel As String Implements IModule.Sleutel
		Get
			Return _Sleutel
		End Get
	End Property
	Private _Sleutel As String = "Aankoopfacturen"

	Public ReadOnly Property Groep As String Implements IModule.Groep
		Get
			Return _Groep
		End Get
	End Property
	Private _Groep As String = "AANKOOP"

	Public ReadOnly Property Titel As String Implements IModule.Titel
		Get
			Return _Titel
		End Get
	End Property
	Private _Titel As String = "Aankoopfacturen"

	Public ReadOnly Property Icoon As String Implements IModule.Icoon
		Get
			Return _Icoon
		End Get
	End Property
	Private _Icoon As String = "factuur"

	Public ReadOnly Property Volgorde As Integer Implements IModule.Volgorde
		Get
			Return _Volgorde
		End Get
	End Property
	Private _Volgorde As Integer = 36

  Public ReadOnly Property MenuId As Integer Implements IModule.MenuId
    Get
      Return _MenuId
    End Get
  End Property
  ''' <summary>
  ''' Zichtbaar reads this value through MenuId, so changing it changes which permission entry is
  ''' checked.
  ''' </summary>
  Private _MenuId As Integer = 79

  Public Function Zichtbaar(diensten As Diensten) As Boolean Implements IModule.Zichtbaar
    Return diensten.Mag(MenuId, Aanmelding.Toegang.Bekijken)
  End Function

	Public Function MaakScherm(diensten As Diensten) As Control Implements IModule.MaakScherm

		' Each call builds a new view from the given Diensten, and nothing caches it.
		Return New AankoopfacturenView(diensten)

	End Function

End Class
