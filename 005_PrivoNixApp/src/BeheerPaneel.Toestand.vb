' Part of the management panel: it holds the panel's controls and state, the delete flow and the
' constructor. The constructor builds the layout into Content, wires a 250 ms timer so typing in
' the search box triggers a search only after a pause, and posts StartAsync to the UI thread.
' Deleting confirms with the user, asks the management service to remove the current record, then
' clears the card, reruns the search and shows the outcome in the message banner.
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Controls.Primitives
Imports Avalonia.Input
Imports Avalonia.Interactivity
Imports Avalonia.Layout
Imports Avalonia.Media
Imports Avalonia.Threading
Imports PrivoNix.Beheer

Partial Public Class BeheerPaneel
    Inherits UserControl

#Region "Toestand"

    ' Zoeken debouncet.
    ReadOnly _pauze As New DispatcherTimer With {.Interval = TimeSpan.FromMilliseconds(250)}

#End Region

#Region "Regie – controls"

    ReadOnly _zoek As New TextBox With {.MinHeight = 36, .FontSize = 14}
    ReadOnly _cmbType As New ComboBox With {.MinWidth = 150,
                                            .VerticalAlignment = VerticalAlignment.Stretch}
    ReadOnly _cmbCatalogus As New ComboBox With {.MinWidth = 200,
                                                 .VerticalAlignment = VerticalAlignment.Stretch,
                                                 .HorizontalAlignment = HorizontalAlignment.Stretch}
    ReadOnly _cmbGroep As New ComboBox With {.MinWidth = 200,
                                             .VerticalAlignment = VerticalAlignment.Stretch,
                                             .HorizontalAlignment = HorizontalAlignment.Stretch}
    ReadOnly _aantal As New TextBlock

#End Region

#Region "Lijst- en kaart-controls"

    ''' <summary>
    ''' The grid is read-only and allows one selected row at a time.
    ''' </summary>
    ReadOnly _grid As New DataGrid With {.AutoGenerateColumns = False,
                                         .SelectionMode = DataGridSelectionMode.Single,
                                         .IsReadOnly = True}
    ReadOnly _titel As New TextBlock
    ReadOnly _onder As New TextBlock With {.TextWrapping = TextWrapping.Wrap}
    ReadOnly _melding As New Border With {.IsVisible = False, .Margin = New Thickness(0, 0, 0, 12)}
    ReadOnly _meldingTekst As New TextBlock With {.TextWrapping = TextWrapping.Wrap, .FontWeight = FontWeight.SemiBold}
    ReadOnly _btnNieuw As New Button With {.Content = "+  Nieuw"}
    ReadOnly _btnKopie As New Button With {.Content = "Kopiëren"}
    ReadOnly _btnVerwijder As New Button With {.Content = "Verwijderen"}
    ReadOnly _btnBewaar As New Button With {.Content = "Bewaren"}
    ReadOnly _kaart As New StackPanel With {.Spacing = 16}
    ReadOnly _scroll As New ScrollViewer

    ''' <summary>
    ''' Starts as an empty string rather than Nothing.
    ''' </summary>
    Dim _bewaard As String = ""
    ''' <summary>
    ''' Keys compare ordinal and case-insensitive, so "Call_Id" and "call_id" reach the same field
    ''' control.
    ''' </summary>
    ReadOnly _velden As New Dictionary(Of String, Control)(StringComparer.OrdinalIgnoreCase)

#End Region

#Region "Verwijderen"

    Private Async Function VerwijderAsync() As Task
        ' With no loaded record, or one whose Id is 0, nothing happens and no dialog is shown.
        If _fiche Is Nothing OrElse _fiche.Id = 0 Then Return

        ' In French the singular takes its article form; otherwise it is only capitalised. The
        ' result is the index of the chosen button.
        Dim keuze As Integer = Await Dialoog.VraagAsync(Me,
            VertaalFuncties.VtF($"{If(Vertaling.IsFrans, VertaalFuncties.Vt(_definitie.Enkelvoud, "lidwoord"), Hoofdletter(_definitie.Enkelvoud))} verwijderen?"),
            VertaalFuncties.VtF($"{_fiche.Tekst("call_id")} – {_fiche.Tekst("descr_l1")} wordt definitief verwijderd, ook in TALTENIX."),
            New String() {"Annuleren", "Verwijderen"})
        ' Only index 1 ("Verwijderen") continues; any other result ends here.
        If keuze <> 1 Then Return

        Try
            Dim resultaat = Await _diensten.Beheer.VerwijderAsync(_definitie.Soort, _fiche.Id)
            ' A non-empty Fout is shown as-is and leaves the card and list unchanged.
            If resultaat.Fout <> "" Then
                Melding(resultaat.Fout)
                Return
            End If

            ' call_id is read before Leeg() and the new search run, so the message names the
            ' record that was just removed.
            Dim callId As String = _fiche.Tekst("call_id")
            Leeg()
            Await ZoekAsync(0)
            Melding(VertaalFuncties.VtF($"{callId} is verwijderd."))
        Catch ex As Exception
            ' Exceptions from the service, clearing or searching end up in the banner instead of
            ' propagating.
            Melding(VertaalFuncties.Vt("Verwijderen lukte niet: ") & ex.Message)
        End Try
    End Function

#End Region

#Region "Constructor"

    Public Sub New(diensten As Diensten, definitie As BeheerDefinitie,
                   lijsten As Task(Of BeheerKeuzelijsten), Optional openId As Integer = 0)

        _diensten = diensten
        _definitie = definitie
        ' The list task is only stored here, not awaited, so construction does not wait for it.
        _lijstenTask = lijsten

        Content = Bouw()

        AddHandler _pauze.Tick, Async Sub(s, e)
                                    ' Stopping first makes each pause trigger a single search.
                                    _pauze.Stop()
                                    Await ZoekAsync(0)
                                End Sub

        ' Posting defers startup until after the constructor returns. openId 0 is the default.
        Dispatcher.UIThread.Post(Async Sub() Await StartAsync(openId))
    End Sub

#End Region

End Class
