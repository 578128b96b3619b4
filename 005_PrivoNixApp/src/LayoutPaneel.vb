' Partial Avalonia user control that keeps fixed lists of colour, font and size choices and builds
' whole-number input fields; which services, layout kind and document kind it uses are fixed once
' set.
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Layout
Imports Avalonia.Media
Imports Avalonia.Media.Imaging
Imports PrivoNix.Afdrukken

Partial Public Class LayoutPaneel
	Inherits UserControl

	Public Event Bewaard As EventHandler

	Private ReadOnly _diensten As Diensten
	Private ReadOnly _soort As Layoutsoort
	Private ReadOnly _docSoort As DocumentSoort
	Private ReadOnly _mag As Boolean

	''' <summary>
	''' Eight colours as hexadecimal #RRGGBB strings, which Avalonia can parse into colours.
	''' </summary>
	Private Shared ReadOnly Kleuren As String() = {
		"#1F4E79", "#0A72C2", "#0F766E", "#4E7A0F", "#B45309", "#B91C1C", "#6D28D9", "#374151"}
	Private Shared ReadOnly Lettertypes As String() = {
		"Segoe UI", "Calibri", "Arial", "Verdana", "Tahoma", "Georgia", "Cambria", "Times New Roman"}
	''' <summary>
	''' Font sizes rise in half steps from 8 to 10.5, then jump to 11 and 12.
	''' </summary>
	Private Shared ReadOnly Groottes As Double() = {8, 8.5, 9, 9.5, 10, 10.5, 11, 12}

	Private _bedrijfKaart As Control
	Private _bedrijfId As Integer
	Private _bedrijfKeuzeKaart As Control

	Private _vullen As Boolean
	Private _gewijzigd As Boolean
	Private _gegevensBedrijf As LayoutBedrijfKeuze

	Private _wacht As System.Threading.CancellationTokenSource

	''' <summary>
	''' Format "0" with increment 1 shows only whole numbers; every field is 110 wide and starts at
	''' 0.
	''' </summary>
	Private Shared Function Getal(minimum As Integer, maximum As Integer) As NumericUpDown
		Dim resultaat As New NumericUpDown With {.Minimum = minimum, .Maximum = maximum, .Increment = 1D, .FormatString = "0"}
		resultaat.Width = 110
		resultaat.Value = 0D
		Return resultaat
	End Function

End Class
