' Ties the layout panel's control events to asynchronous work. Most handlers just await one
' matching task. The briefpapier handler also stores a chosen image in the shared _stijl and then
' refreshes the display and records the change.
Imports Avalonia.Controls
Imports Avalonia.Interactivity

Partial Public Class LayoutPaneel
    Inherits UserControl

#Region "Afhandeling"

    ''' <summary>
    ''' Event handlers must be Subs, so Async Sub is used. Awaiting keeps the UI thread responsive
    ''' while the company switch runs.
    ''' </summary>
    Private Async Sub BedrijfKeuze_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        Await WisselBedrijfAsync()
    End Sub

    Private Async Sub EigenVoorBedrijf_Changed(sender As Object, e As RoutedEventArgs)
        Await EigenVoorBedrijfGewijzigdAsync()
    End Sub

    Private Async Sub BewerkSjabloon_Click(sender As Object, e As RoutedEventArgs)
        Await BewerkSjabloonAsync()
    End Sub

    Private Async Sub Bewaar_Click(sender As Object, e As RoutedEventArgs)
        Await BewaarAsync()
    End Sub

    Private Async Sub Versies_Click(sender As Object, e As RoutedEventArgs)
        Await VersiesAsync()
    End Sub

    Private Async Sub StandaardHerstellen_Click(sender As Object, e As RoutedEventArgs)
        Await StandaardHerstellenAsync()
    End Sub

    Private Async Sub NeemHuisstijlOver_Click(sender As Object, e As RoutedEventArgs)
        Await NeemHuisstijlOverAsync()
    End Sub

    Private Async Sub OpenPdf_Click(sender As Object, e As RoutedEventArgs)
        Await OpenPdfAsync()
    End Sub

    Private Async Sub KiesBriefpapier_Click(sender As Object, e As RoutedEventArgs)
        Dim afbeelding = Await KiesAfbeeldingAsync("Briefpapier (een afbeelding van een volledige A4)", 8388608)
        ' When no image comes back, the style, the display and the change state all stay as they
        ' were.
        If afbeelding IsNot Nothing Then
            ' The image is stored before ToonBriefpapier and Gewijzigd run, so both are called
            ' only once the style holds it.
            _stijl.Briefpapier = afbeelding
            ToonBriefpapier()
            Gewijzigd()
        End If
    End Sub

#End Region

End Class
