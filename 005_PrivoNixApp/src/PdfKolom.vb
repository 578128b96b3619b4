' Builds a reusable DataGrid column whose cells each hold a PDF button for their row. The caller
' passes functions that map a row to a document kind and a number. A click hands these to the
' print service, opens the resulting file with the system's default program, and shows a dialog
' when producing it fails. The constant-kind overload delegates to the per-row overload.
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Controls.Templates
Imports Avalonia.Interactivity
Imports Avalonia.Layout
Imports Avalonia.Media
Imports PrivoNix.Afdrukken

''' <summary>PDF-kolom herbruikbaar maken voor alle lijsten; bijv een facturen-lijst, locaties-lijst, JR-lijst</summary>
Public Module PdfKolom
  ''' <summary>Maak een kolom aan waarmee de PDF van de rij gemaakt kan worden</summary>
  Public Function Maak(Of T As Class)(
      ByVal diensten As Diensten,
      ByVal soort As DocumentSoort,
      ByVal nummer As Func(Of T, String)
  ) As DataGridTemplateColumn
    ' Wraps the fixed kind in a lambda that ignores the row, so one overload holds all the column
    ' logic.
    Return Maak(diensten, Function(r As T) soort, nummer)
  End Function

  ''' <summary>Maak een kolom aan waarmee de PDF van de rij gemaakt kan worden</summary>
  Public Function Maak(Of T As Class)(
      ByVal diensten As Diensten,
      ByVal soort As Func(Of T, DocumentSoort),
      ByVal nummer As Func(Of T, String)
  ) As DataGridTemplateColumn
    Return New DataGridTemplateColumn With {
      .Header = "",
      .Width = New DataGridLength(52),
      .IsReadOnly = True,
      .CellTemplate = New FuncDataTemplate(Of T)(Function(rij As T, ns As INameScope) As Control
                                                   If rij Is Nothing Then
                                                     ' A row with no data gets an empty placeholder
                                                     ' instead of a button.
                                                     Return New TextBlock
                                                   End If

                                                   Dim knop As New Button With {
                                                     .Content = Iconen.Maak("pdf", 16),
                                                     .Padding = New Thickness(8, 4),
                                                     .HorizontalAlignment = HorizontalAlignment.Center,
                                                     .VerticalAlignment = VerticalAlignment.Center
                                                   }
                                                   knop.Classes.Add("Ghost")
                                                   ToolTip.SetTip(knop, "PDF maken en openen")
                                                   AddHandler knop.Click, Async Sub(s As Object, e As RoutedEventArgs)
                                                                            ' Disabling the button and showing an ellipsis
                                                                            ' blocks repeated clicks while the PDF is being
                                                                            ' made.
                                                                            knop.IsEnabled = False
                                                                            knop.Content = "…"
                                                                            Dim fout = ""
                                                                            Try
                                                                              ' The kind and number are read from the row at click
                                                                              ' time, and the print options follow the same kind
                                                                              ' as the document.
                                                                              Dim r = Await diensten.Afdrukken.PdfAsync(soort(rij), nummer(rij),
                                                                                                             Documentopties.Afdrukopties(soort(rij)))
                                                                              ' A non-empty Fout means the service reported a
                                                                              ' failure without throwing, so there is no PDF path
                                                                              ' to open.
                                                                              If r.Fout <> "" Then
                                                                                fout = r.Fout
                                                                              Else
                                                                                ' Shell execution opens the PDF in whatever program
                                                                                ' the system associates with it. Process.Start can
                                                                                ' return Nothing, hence the null-conditional
                                                                                ' Dispose.
                                                                                Process.Start(New ProcessStartInfo(r.PdfPad) With {
                                                                                  .UseShellExecute = True
                                                                                })?.Dispose()
                                                                              End If
                                                                            Catch ex As Exception
                                                                              ' Catching here keeps an exception from escaping the
                                                                              ' Async Sub handler, where no caller could observe
                                                                              ' it.
                                                                              fout = ex.Message
                                                                            End Try
                                                                            ' The button is restored before the dialog is
                                                                            ' awaited, so it is usable again even while the
                                                                            ' error is shown.
                                                                            knop.Content = Iconen.Maak("pdf", 16)
                                                                            knop.IsEnabled = True
                                                                            If fout <> "" Then
                                                                              Await Dialoog.VraagAsync(knop, "PDF maken lukte niet", fout, "Sluiten")
                                                                            End If
                                                                          End Sub
                                                   Return knop
                                                 End Function, False)
    }
  End Function
End Module
