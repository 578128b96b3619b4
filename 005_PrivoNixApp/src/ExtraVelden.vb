' Builds a row of three free-text fields, each with a caption label and a hidden editor for that
' caption. Vul loads values and names and sets the editing rights, with _vullen raised so that the
' loading does not count as an edit. User edits call the gewijzigd callback, and name edits also
' set NamenGewijzigd. The owner places Paneel in its layout and reads back the trimmed text
' through Waarde, Namen and AantalIngevuld.
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Controls.ApplicationLifetimes
Imports Avalonia.Controls.Primitives
Imports Avalonia.Layout
Imports Avalonia.Media
Imports Avalonia.Platform.Storage
Imports Avalonia.Threading
Imports PrivoNix.Aanmelding
Imports PrivoNix.AppClipboard
Imports PrivoNix.Contract
Imports PrivoNix.Data
Imports PrivoNix.Help
Imports System.Security
Imports System.Security.Cryptography

''' <summary>
''' Drie extra velden (waarde + naam) onder de velden van een dossier, offerte, order of project (zoals in TALTENIX: 255 tekens elk). <see cref="NamenGewijzigd"/> houdt bij of een naam gewijzigd is; dit onderdeel slaat zelf niet op, het hoofdscherm moet de namen bewaren.
''' </summary>
Public Class ExtraVelden
    ''' <summary>
    ''' Three parallel arrays: a VB upper bound of 2 gives indices 0 to 2, and the same index in
    ''' each array belongs to the same extra field.
    ''' </summary>
    Private ReadOnly _waarden(2) As TextBox
    Private ReadOnly _labels(2) As TextBlock
    Private ReadOnly _naamVakken(2) As TextBox
    Private ReadOnly _namenWijzigen As Button
    ''' <summary>
    ''' True only while Vul writes text, so the TextChanged handlers ignore programmatic changes.
    ''' </summary>
    Private _vullen As Boolean

    ''' <summary>
    ''' De waarden staan altijd open (ook zonder naam) en hun breedte is gelijk; de namen bewerkt men, als dat toegestaan is, via een aparte knop.
    ''' </summary>
    Public Sub New(ByVal gewijzigd As Action, ByVal soortMeervoud As String)
        ' The fields sit in columns 0, 2 and 4 with 16-pixel gaps, and the button takes the
        ' auto-sized column 6.
        Dim Raster As New Grid() With {.ColumnDefinitions = New ColumnDefinitions("*,16,*,16,*,16,Auto")}
        Dim Veld As Integer
        For Veld = 0 To 2
            _labels(Veld) = Kaart.CreateTextBlock("", "FieldLabel")
            Dim naamStapel As New StackPanel() With {.Spacing = 6}
            _naamVakken(Veld) = New TextBox() With {.IsVisible = False, .MaxLength = 50, .Watermark = VertaalFuncties.VtF($"Naam van extra veld {Veld + 1}")}
            AddHandler _naamVakken(Veld).TextChanged, Sub()
                                                          If _vullen Then Exit Sub
                                                          ' Only name edits raise NamenGewijzigd; value edits
                                                          ' just call gewijzigd.
                                                          NamenGewijzigd = True
                                                          gewijzigd()
                                                      End Sub
            _waarden(Veld) = New TextBox() With {.MaxLength = 255}
            AddHandler _waarden(Veld).TextChanged, Sub()
                                                       If _vullen Then Exit Sub
                                                       gewijzigd()
                                                   End Sub
            naamStapel.Children.Add(_labels(Veld))
            naamStapel.Children.Add(_naamVakken(Veld))
            naamStapel.Children.Add(_waarden(Veld))
            Grid.SetColumn(naamStapel, Veld * 2)
            Raster.Children.Add(naamStapel)
        Next
        _namenWijzigen = New Button() With {.Content = "✎  Namen wijzigen", .VerticalAlignment = VerticalAlignment.Bottom}
        _namenWijzigen.Classes.Add("Ghost")
        ToolTip.SetTip(_namenWijzigen, VertaalFuncties.VtF($"De namen van de extra velden kiezen. Ze gelden voor alle {soortMeervoud} en iedereen (zoals in TALTENIX), en worden bewaard met dit document."))
        AddHandler _namenWijzigen.Click, Sub()
                                             ' Visibility of the first editor decides the toggle.
                                             ' All three editors are set together, so they stay in
                                             ' step.
                                             Dim tonen As Boolean = Not _naamVakken(0).IsVisible
                                             Dim j As Integer
                                             For j = 0 To 2
                                                 _naamVakken(j).IsVisible = tonen
                                             Next
                                             _namenWijzigen.Content = If(tonen, "✓  Klaar", "✎  Namen wijzigen")
                                             ' Refreshes the captions and hides them while the
                                             ' editors are shown.
                                             ToonNamen()
                                         End Sub
        Grid.SetColumn(_namenWijzigen, 6)
        Raster.Children.Add(_namenWijzigen)
        Paneel = Raster
    End Sub

    Public ReadOnly Property Paneel As Control

    Public Property NamenGewijzigd As Boolean

    Public Sub Vul(ByVal waarden() As String, ByVal namen() As String, ByVal magBewaren As Boolean)
        _vullen = True
        Dim i As Integer
        For i = 0 To 2
            ' A missing, short or Nothing entry gives empty text. For example, a one-element
            ' waarden fills field 1 and clears fields 2 and 3.
            _waarden(i).Text = If(waarden IsNot Nothing AndAlso waarden.Length > i, If(waarden(i), ""), "")
            _naamVakken(i).Text = If(namen IsNot Nothing AndAlso namen.Length > i, If(namen(i), ""), "")
            _naamVakken(i).IsVisible = False
            ' Without magBewaren the values become read-only and the rename button is hidden, so
            ' nothing in the panel can be edited.
            _waarden(i).IsReadOnly = Not magBewaren
        Next
        _namenWijzigen.Content = "✎  Namen wijzigen"
        _namenWijzigen.IsVisible = magBewaren
        ' Reset after loading, so the flag reflects only later user edits. _vullen is cleared last
        ' for the same reason.
        NamenGewijzigd = False
        ToonNamen()
        _vullen = False
    End Sub

    ''' <summary>
    ''' i must be 0, 1 or 2. A Nothing text comes back as an empty string.
    ''' </summary>
    Public Function Waarde(ByVal i As Integer) As String
        Return If(_waarden(i).Text, "").Trim()
    End Function

    ''' <summary>
    ''' Always returns three trimmed entries. A blank entry means the default caption is shown.
    ''' </summary>
    Public Function Namen() As String()
        Return _naamVakken.Select(Function(v) If(v.Text, "").Trim()).ToArray()
    End Function

    Public ReadOnly Property AantalIngevuld As Integer
        Get
            ' Whitespace-only text does not count as filled in.
            Return _waarden.Count(Function(v) (If(v.Text, "").Trim()) <> "")
        End Get
    End Property

    Private Sub ToonNamen()
        Dim i As Integer
        For i = 0 To 2
            Dim naam As String = (If(_naamVakken(i).Text, "")).Trim()
            ' An empty name falls back to a numbered caption counted from 1, so index 0 shows
            ' "Extra veld 1".
            _labels(i).Text = If(naam = "", VertaalFuncties.VtF($"Extra veld {i + 1}"), naam)
            ' The label is hidden while the matching name editor is visible, so the caption never
            ' appears twice.
            _labels(i).IsVisible = Not _naamVakken(i).IsVisible
        Next
    End Sub
End Class
