Imports System.Collections.ObjectModel
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Interactivity
Imports Avalonia.Layout
Imports Avalonia.Media
Imports Avalonia.Threading
Imports PrivoNix.Aanmelding
Imports PrivoNix.Boekhouding

Partial Public Class BoekhoudingView
    Inherits UserControl

#Region "Toestand"

    Private ReadOnly _bedrijf As New ComboBox With {.MinWidth = 260}
    Private ReadOnly _proefBadge As New Border With {.Padding = New Thickness(10, 4), .CornerRadius = New CornerRadius(6), .Background = Thema.Borstel("#FBE9C8"), .VerticalAlignment = VerticalAlignment.Center, .IsVisible = False}
    Private ReadOnly _tabs As New TabControl With {.Padding = New Thickness(0, 10, 0, 0)}
    Private _koppelingen As New List(Of BoekhoudKoppeling)
    Private _pakketten As New List(Of PakketBeschrijving)

    Private ReadOnly _verkoop As New ObservableCollection(Of KiesRij(Of VerkoopRij))
    Private ReadOnly _vGrid As New DataGrid With {.AutoGenerateColumns = False, .SelectionMode = DataGridSelectionMode.Extended, .CanUserSortColumns = True}
    ''' <summary>
    ''' AddMonths clamps to the last valid day. Three months before the 31st of a month with 31 days
    ''' can land on the 30th or the end of February.
    ''' </summary>
    Private ReadOnly _salesFrom As New CalendarDatePicker With {.SelectedDate = Date.Today.AddMonths(-3), .Width = 150}
    Private ReadOnly _salesTo As New CalendarDatePicker With {.SelectedDate = Date.Today, .Width = 150}
    Private ReadOnly _salesIncludePosted As New CheckBox With {.Content = "Ook wat al doorgeboekt is"}
    Private ReadOnly _vMelding As TextBlock = Kaart.CreateTextBlock("", "Muted")
    Private ReadOnly _salesPostButton As New Button With {.Content = "Doorboeken"}

    Private ReadOnly _aankopen As New ObservableCollection(Of KiesRij(Of PakketAankoop))
    Private ReadOnly _aGrid As New DataGrid With {.AutoGenerateColumns = False, .SelectionMode = DataGridSelectionMode.Extended, .CanUserSortColumns = True}
    Private ReadOnly _purchaseFrom As New CalendarDatePicker With {.SelectedDate = Date.Today.AddMonths(-3), .Width = 150}
    Private ReadOnly _aMelding As TextBlock = Kaart.CreateTextBlock("", "Muted")
    Private ReadOnly _purchaseImportButton As New Button With {.Content = "Binnenhalen in TALTENIX"}
    Private ReadOnly _aVerder As New Button With {.Content = "Goedkeurders toewijzen →", .IsVisible = False}

    Private ReadOnly _rGrid As New DataGrid With {.AutoGenerateColumns = False, .SelectionMode = DataGridSelectionMode.Extended, .IsReadOnly = True, .CanUserSortColumns = True}
    Private ReadOnly _rMelding As TextBlock = Kaart.CreateTextBlock("", "Muted")
    Private ReadOnly _oGrid As New DataGrid With {.AutoGenerateColumns = False, .SelectionMode = DataGridSelectionMode.Extended, .IsReadOnly = True, .CanUserSortColumns = True}
    Private ReadOnly _oMelding As TextBlock = Kaart.CreateTextBlock("", "Muted")

    Private ReadOnly _cGrid As New DataGrid With {.AutoGenerateColumns = False, .SelectionMode = DataGridSelectionMode.Extended, .IsReadOnly = True, .CanUserSortColumns = True}
    ''' <summary>
    ''' The default range starts on the first day of the previous month. For example, any day in
    ''' month 5 gives the first day of month 4.
    ''' </summary>
    Private ReadOnly _compareFrom As New CalendarDatePicker With {.SelectedDate = New Date(Date.Today.Year, Date.Today.Month, 1).AddMonths(-1), .Width = 150}
    Private ReadOnly _compareTo As New CalendarDatePicker With {.SelectedDate = Date.Today, .Width = 150}
    Private ReadOnly _cEnkel As New CheckBox With {.Content = "Enkel wat niet klopt", .IsChecked = True}
    Private ReadOnly _cMelding As TextBlock = Kaart.CreateTextBlock("", "Muted")
    Private _cRijen As New List(Of VergelijkRij)

    Private ReadOnly _lGrid As New DataGrid With {.AutoGenerateColumns = False, .SelectionMode = DataGridSelectionMode.Extended, .IsReadOnly = True}
    Private ReadOnly _lMelding As TextBlock = Kaart.CreateTextBlock("", "Muted")

    Private ReadOnly _iPakket As New ComboBox With {.MinWidth = 260}
    Private ReadOnly _iProef As New CheckBox With {.Content = "Proef: alles klaarmaken en tonen, maar niets naar het pakket sturen en niets aanvinken in TALTENIX"}
    Private ReadOnly _iVelden As New StackPanel With {.Spacing = 8}
    Private ReadOnly _iMelding As TextBlock = Kaart.CreateTextBlock("", "Muted")
    Private ReadOnly _iLink As New Button With {.Content = "Link openen", .IsVisible = False}
    ''' <summary>
    ''' Input keys match case-insensitively, so two keys differing only in case end up in the same
    ''' entry.
    ''' </summary>
    Private ReadOnly _iInvoer As New Dictionary(Of String, Control)(StringComparer.OrdinalIgnoreCase)

#End Region

#Region "Opbouw"

    Public Sub New(diensten As Diensten)
        _diensten = diensten
        ' Rights are read once here, so a change in access only takes effect in a newly created
        ' view.
        _magDoen = diensten.Mag(TaltenixMenu.Boekhoudkoppeling, Toegang.Volledig)

        ' Messages can be long, so every message block wraps instead of widening the layout.
        For Each t In {_vMelding, _aMelding, _rMelding, _oMelding, _cMelding, _lMelding, _iMelding}
            t.TextWrapping = TextWrapping.Wrap
        Next

        Dim kop As New StackPanel With {.Spacing = 4}
        kop.Children.Add(Kaart.CreateTextBlock("Boekhoudkoppeling", "PageTitle"))
        Dim ondertitel = Kaart.CreateTextBlock("Verkoopfacturen en relaties naar het boekhoudpakket, aankoopfacturen en leveranciers terug naar TALTENIX. Per facturatiebedrijf een eigen pakket.", "PageSubtitle")
        ondertitel.TextWrapping = TextWrapping.Wrap
        kop.Children.Add(ondertitel)

        Dim badgeTekst = Kaart.CreateTextBlock("Proef: er vertrekt niets")
        badgeTekst.FontWeight = FontWeight.SemiBold
        _proefBadge.Child = badgeTekst
        ToolTip.SetTip(_proefBadge, "Zet de proef uit in het tabblad Instellingen als alles klopt.")

        Dim rechts As New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 10, .VerticalAlignment = VerticalAlignment.Top}
        rechts.Children.Add(_proefBadge)
        rechts.Children.Add(_bedrijf)

        ' The title takes the remaining width, and the right column sizes to the badge and the
        ' company picker.
        Dim hoofd As New Grid With {.ColumnDefinitions = New ColumnDefinitions("*,Auto"), .Margin = New Thickness(0, 0, 0, 6)}
        hoofd.Children.Add(kop)
        Grid.SetColumn(rechts, 1)
        hoofd.Children.Add(rechts)
        AddHandler _bedrijf.SelectionChanged, Sub() BedrijfGekozen()

        Dim raster As New Grid With {.RowDefinitions = New RowDefinitions("Auto,*")}
        raster.Children.Add(hoofd)
        Grid.SetRow(_tabs, 1)
        raster.Children.Add(_tabs)
        Content = raster

        ' The constructor cannot await, so loading is posted to the UI thread and starts only
        ' after the view is fully built. Async Sub means the constructor returns without waiting
        ' for it.
        Dispatcher.UIThread.Post(Async Sub() Await LaadAsync())
    End Sub

#End Region

#Region "Verkoop"

    ''' <summary>
    ''' Event handlers must be Subs, so Async Sub is the only way to await here.
    ''' </summary>
    Private Async Sub OnSalesFilterChanged(s As Object, e As RoutedEventArgs)
        Await LaadVerkoopAsync()
    End Sub

    Private Async Sub OnSalesFetchRequested(s As Object, e As RoutedEventArgs)
        Await LaadVerkoopAsync()
    End Sub

    Private Async Sub OnPostRequested(s As Object, e As RoutedEventArgs)
        Await DoorboekenAsync()
    End Sub

#End Region

#Region "Aankoopfacturen niet doorgeboekt"

    Private Async Sub OnUnpostedRequested(s As Object, e As RoutedEventArgs)
        Await NietDoorgeboektAsync()
    End Sub

#End Region

#Region "Vergelijken"

    Private Async Sub OnCompareRequested(s As Object, e As RoutedEventArgs)
        ' Comparing reuses the sales tab's date range, so both tabs show the same period. Any
        ' range already set on the compare tab is overwritten.
        _compareFrom.SelectedDate = _salesFrom.SelectedDate
        _compareTo.SelectedDate = _salesTo.SelectedDate
        ' The tab is found by its header text, so it must stay exactly "Vergelijken". If no header
        ' matches, FirstOrDefault gives Nothing and that is what gets assigned.
        _tabs.SelectedItem = _tabs.Items.OfType(Of TabItem)().FirstOrDefault(Function(t) Object.Equals(t.Header, "Vergelijken"))
        Await VergelijkAsync()
    End Sub

#End Region

End Class
