Imports Avalonia
Imports Avalonia.Controls
Imports PrivoNix.Aanmelding
Imports PrivoNix.Beheer

''' <summary>
''' Artikels en elementen: een tabblad per beheerscherm (materiaal, arbeid, elementen, catalogi, ...)
''' met zijn BeheerPaneel, en de boekhoudkoppeling (BoekhoudingView). --beheer TITEL opent het
''' tabblad met die titel (en --id de fiche); een artikel in een samenstelling opent hier zijn fiche.
''' </summary>
Public Class BeheerView
    Inherits UserControl

    Private ReadOnly _diensten As Diensten
    Private ReadOnly _lijsten As Task(Of BeheerKeuzelijsten)
    Private ReadOnly _tabs As New TabControl

    Public Sub New(diensten As Diensten, Optional titel As String = "", Optional openId As Integer = 0)
        _diensten = diensten
        _lijsten = diensten.Beheer.KeuzelijstenAsync()
        For Each d In BeheerDefinities.Alle.Where(Function(x) diensten.Mag(x.MenuId, Toegang.Lezen))
            _tabs.Items.Add(New TabItem With {.Header = d.Titel, .Tag = d, .FontSize = 14})
        Next
        If diensten.Mag(TaltenixMenu.Boekhoudkoppeling, Toegang.Lezen) Then _tabs.Items.Add(New TabItem With {.Header = "Boekhoudkoppeling", .FontSize = 14})
        Dim gevraagd = _tabs.Items.OfType(Of TabItem).FirstOrDefault(Function(t) String.Equals(CStr(t.Header), titel, StringComparison.OrdinalIgnoreCase))
        If gevraagd IsNot Nothing Then Vul(gevraagd, openId) : _tabs.SelectedItem = gevraagd
        AddHandler _tabs.SelectionChanged, Sub() Vul(TryCast(_tabs.SelectedItem, TabItem), 0)
        Vul(TryCast(_tabs.SelectedItem, TabItem), 0)

        Dim raster As New Grid With {.RowDefinitions = New RowDefinitions("Auto,*")}
        raster.Children.Add(Kaart.CreateTextBlock("Artikels en elementen", "PageTitle"))
        Grid.SetRow(_tabs, 1)
        raster.Children.Add(_tabs)
        Content = raster
    End Sub

    ''' <summary>Bouwt een tabblad de eerste keer dat het gekozen wordt, of opnieuw om een fiche te openen.</summary>
    Private Sub Vul(tab As TabItem, openId As Integer)
        If tab Is Nothing OrElse (tab.Content IsNot Nothing AndAlso openId = 0) Then Return
        Dim d = TryCast(tab.Tag, BeheerDefinitie)
        tab.Content = If(d Is Nothing, CType(New BoekhoudingView(_diensten), Control), New BeheerPaneel(_diensten, d, _lijsten, openId))
    End Sub

    ''' <summary>Opent een samenstellingslijn in het tabblad van zijn soort, in het beheerscherm rond <paramref name="vanaf"/>.</summary>
    Public Shared Sub Open(vanaf As Control, lijn As ElementLijn)
        Dim v = Avalonia.VisualTree.VisualExtensions.FindAncestorOfType(Of BeheerView)(vanaf, False)
        Dim tab = v?._tabs.Items.OfType(Of TabItem).FirstOrDefault(Function(t) TryCast(t.Tag, BeheerDefinitie)?.Soort = CType(lijn.Type, BeheerSoort))
        If tab Is Nothing Then Return
        v.Vul(tab, lijn.Id)
        v._tabs.SelectedItem = tab
    End Sub

End Class
