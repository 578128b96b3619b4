' Wraps a PrijsafspraakPaneel in a screen with a back button in the left Auto column and the panel
' filling the rest. The constructor takes the return screen from the services, then the back
' handler asks for confirmation when the panel reports unsaved changes.
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Layout

Public Class PrijsafspraakView
    Inherits UserControl

    Private ReadOnly _diensten As Diensten
    Private ReadOnly _terugNaar As Control
    Private ReadOnly _paneel As PrijsafspraakPaneel
    Public Sub New(diensten As Diensten, nummer As String, Optional relatieId As Integer = 0)
        _diensten = diensten
        ' Taken once at construction; when it is Nothing, going back opens a new
        ' PrijsafsprakenView.
        _terugNaar = diensten.NeemTerug()
        _paneel = New PrijsafspraakPaneel(diensten, nummer, relatieId, False, Nothing)
        Dim terugButton = New Button With {.Content = Lijstschermen.TerugTekst(_terugNaar), .VerticalAlignment = VerticalAlignment.Top, .Margin = New Thickness(0, 0, 12, 0)}
        terugButton.Classes.Add("Terug")
        AddHandler terugButton.Click, Async Sub(s, e)
                                          If _paneel.IsGewijzigd Then
                                              ' Only answer 1, the second button "Niet bewaren",
                                              ' discards the changes; any other answer keeps the
                                              ' user here.
                                              If Await Dialoog.VraagAsync(Me, "Niet bewaard", "Je wijzigingen aan deze prijsafspraak zijn nog niet bewaard.", "Blijven", "Niet bewaren") <> 1 Then
                                                  Return
                                              End If
                                          End If
                                          _diensten.Ga(If(_terugNaar, New PrijsafsprakenView(_diensten)))
                                      End Sub
        Dim hoofd = New Grid With {.ColumnDefinitions = New ColumnDefinitions("Auto,*")}
        hoofd.Children.Add(terugButton)
        Grid.SetColumn(_paneel, 1)
        hoofd.Children.Add(_paneel)
        Content = hoofd
    End Sub
End Class
