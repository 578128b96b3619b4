' Connects the order form's buttons and search fields to the services in _diensten. Both
' confirmation paths, the button and incoming file bytes, get a string from Bevestigingen and pass
' it to NaBevestigingAsync. Save and PDF clicks just await helpers, and searches query
' Bestelbonnen for at most 30 results.
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Controls.ApplicationLifetimes
Imports Avalonia.Controls.Primitives
Imports Avalonia.Input
Imports Avalonia.Interactivity
Imports Avalonia.Layout
Imports AvaloniaEdit
Imports PrivoNix.Aankoop

Partial Public Class BestelbonView
    Inherits UserControl

    ' --- Bevestigen ---

    ''' Event handler van de knop 'Bevestigen'.
    Private Async Sub Bevestigen_Klik(s As Object, e As RoutedEventArgs)

        Dim t As String = Await Bevestigingen.KiesAsync(Me, _diensten, _nummer)

        ' Same follow-up as VerwerkBevestigingAsync, so both confirmation paths finish
        ' identically.
        Await NaBevestigingAsync(t)

    End Sub

    Private Async Function VerwerkBevestigingAsync(inhoud As Byte(), bestandsnaam As String) As Task

        ' Skips processing when no _bon is loaded or its Nummer is empty.
        If _bon Is Nothing OrElse _bon.Nummer = "" Then Return

        Dim t As String = Await Bevestigingen.VerwerkAsync(Me, _diensten, inhoud, bestandsnaam, _nummer)

        Await NaBevestigingAsync(t)

    End Function


    ' --- Bewaren ---

    Private Async Sub Bewaren_Click(s As Object, e As RoutedEventArgs)

        Await BewaarAsync()

    End Sub


    ' --- Afdrukken en pdf ---

    Private Async Sub Pdf_Click(s As Object, e As RoutedEventArgs)

        Await PdfAsync()

    End Sub

    ' --- Zoeklijnen ---

    Private Async Function ZoekProjectenAsync(v As String, ct As Global.System.Threading.CancellationToken) As Task(Of IList)

        Return Await _diensten.Bestelbonnen.ZoekProjectenAsync(v, 30, ct)

    End Function

    Private Async Sub ProjectGekozen(s As Object)
        ' CType throws InvalidCastException unless the chosen item is a BestelProject.
        Await ProjectGekozenAsync(CType(s, BestelProject))
    End Sub

    Private Async Function ZoekArtikelSnelAsync(v As String, ct As Global.System.Threading.CancellationToken) As Task(Of IList)

        ' Filters by the current supplier, so _bon must be set before searching; the slow variant
        ' below does the same.
        Return Await _diensten.Bestelbonnen.ZoekArtikelSnelAsync(v, _bon.LeverancierId, 30, ct)

    End Function


    Private Async Function ZoekArtikelTraagAsync(v As String, ct As Global.System.Threading.CancellationToken) As Task(Of IList)

        Return Await _diensten.Bestelbonnen.ZoekArtikelTraagAsync(v, _bon.LeverancierId, 30, ct)

    End Function

End Class
