Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Layout
Imports Avalonia.Media
Imports PrivoNix.Data.Routes

''' <summary>
''' Compact afstand-veld: een tekstvak (km), een berekenknop en een
''' kaart-knop, met een optionele korte meldingsregel eronder.
''' </summary>
Public Class AfstandVeld
    Inherits UserControl

    Private ReadOnly _km As TextBox
    Private ReadOnly _melding As TextBlock

    Public Sub New(d As Diensten, adres As Func(Of Routeadres))
        _km = New TextBox() With {.Width = 70, .HorizontalContentAlignment = HorizontalAlignment.Right}
        _melding = Kaart.CreateTextBlock("", "Muted")
        _melding.TextWrapping = TextWrapping.Wrap
        _melding.IsVisible = False

        Dim kmRij As New StackPanel() With {.Orientation = Orientation.Horizontal, .Spacing = 6}
        kmRij.Children.Add(New TextBlock() With {.Text = "Afstand", .VerticalAlignment = VerticalAlignment.Center,
                                                .Margin = New Thickness(0, 0, 4, 0)})
        kmRij.Children.Add(_km)
        kmRij.Children.Add(New TextBlock() With {.Text = "km", .VerticalAlignment = VerticalAlignment.Center})
        kmRij.Children.Add(Afstandberekening.Knop(d, adres, _km, _melding))
        ToolTip.SetTip(_km, "Km van je bedrijf naar dit adres, enkele rit. TALTENIX rekent er de verplaatsing mee (werkbonnen, transportkost).")

        ' The address line is built only when the lambda runs, so it follows the current address
        ' rather than the one at construction.
        Dim kaartknop = Kaartlinks.Knoppen(d, Function() Kaartlinks.Adresregel(adres()))
        kaartknop.HorizontalAlignment = HorizontalAlignment.Right
        kaartknop.VerticalAlignment = VerticalAlignment.Center

        ' Km-veld (+ knop) links, de kaartknop rechts en verticaal
        ' gecentreerd. De meldingsregel staat eronder, in één verticale stapel.
        Dim rij As New Grid() With {.ColumnDefinitions = New ColumnDefinitions("Auto,*,Auto")}
        rij.Children.Add(kmRij)
        ' kmRij stays in the default column 0; the star column between them pushes the map button
        ' to the right edge.
        Grid.SetColumn(kaartknop, 2)
        rij.Children.Add(kaartknop)

        Dim stapel As New StackPanel() With {.Spacing = 4}
        stapel.Children.Add(rij)
        stapel.Children.Add(_melding)
        Content = stapel
    End Sub

    ''' <summary>De afstand in km, of niets als leeg/ongeldig.</summary>
    Public Property Km As Double?
        Get
            Dim v As Double
            If Not Fichevelden.LeesGetal(_km.Text, v) Then Return Nothing
            ' A parsed negative such as -3 reads back as 0.
            Return Math.Max(0, v)
        End Get
        Set(value As Double?)
            ' Nothing and 0 both leave the box empty; Value is read only when a nonzero value is
            ' present. For example, 12.5 shows as "12.5" with the current culture's separator, and
            ' 3 shows as "3".
            _km.Text = If(value.GetValueOrDefault() = 0, "",
                          value.Value.ToString("0.##", Globalization.CultureInfo.CurrentCulture))
            ' A new value hides any message left from an earlier calculation.
            _melding.Text = ""
            _melding.IsVisible = False
        End Set
    End Property

    ''' <summary>
    ''' Toont een korte melding onder het veld; een lege tekst verbergt ze.
    ''' </summary>
    Public Sub ToonMelding(tekst As String)
        ' Nothing counts as empty and hides the line.
        _melding.Text = If(tekst, "")
        _melding.IsVisible = _melding.Text <> ""
    End Sub
End Class
