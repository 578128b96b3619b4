' Builds the article search box for the offer view and a helper that prints the offer to PDF. The
' search box gets its candidates from the management service, draws each one as a row, and passes
' the chosen candidate to VoegArtikelToeAsync. The PDF helper passes the offer id and print
' options to the print service and returns only the path and the error.
Imports Avalonia
Imports Avalonia.Controls.Shapes
Imports Avalonia.Controls
Imports Avalonia.Data
Imports Avalonia.Layout
Imports Avalonia.Media
Imports PrivoNix.Afdrukken
Imports PrivoNix.Beheer
Imports PrivoNix.Offertes

Partial Public Class OfferteView
    Inherits UserControl

    ''' <summary>
    ''' Shown only when lijnToevoegen is true, but the handlers are wired up either way.
    ''' </summary>
    Private Function ArtikelZoeker(lijnToevoegen As Boolean) As ZoekVak
        Dim zoeker = New ZoekVak With {
                .Watermark = "Artikel of element invoegen: zoek materiaal, arbeid, materieel, onderaanneming of een element…",
                .Margin = New Thickness(0, 0, 0, 6),
                .IsVisible = lijnToevoegen
            }
        ToolTip.SetTip(zoeker, "Materiaal, arbeid, materieel, onderaanneming of een element; een element komt met zijn samenstelling. De post komt onder de gekozen lijn.")
        ' Each search passes the typed text and the cancellation token straight to
        ' ElementKandidatenAsync.
        zoeker.Snel = Async Function(t, annuleer)
                       Return Await _diensten.Beheer.ElementKandidatenAsync(t, annuleer)
                   End Function

        ' Each item is cast to ElementKandidaat, so Snel must supply that type. The row has three
        ' columns: type name at 110 px, the description over the code in the star column, and the
        ' price in the auto column.
        zoeker.Weergave = Function(x)
                           Dim kand = CType(x, ElementKandidaat)
                           Dim rij = New Grid With {.ColumnDefinitions = New ColumnDefinitions("110,*,Auto"), .Margin = New Thickness(4, 2), .MinWidth = 560}
                           rij.Children.Add(New TextBlock With {.Text = kand.TypeNaam, .Foreground = Thema.Borstel("#5F6773"), .VerticalAlignment = VerticalAlignment.Center})
                           Dim midden = New StackPanel
                           midden.Children.Add(New TextBlock With {.Text = kand.Omschrijving, .FontWeight = FontWeight.SemiBold, .TextTrimming = TextTrimming.CharacterEllipsis, .MaxWidth = 380})
                           ' The unit and its dot separator are added only when Eenheid is not
                           ' empty. A code "A1" with unit "m" shows as "A1  ·  m".
                           midden.Children.Add(New TextBlock With {.Text = kand.Code & If(kand.Eenheid <> "", "  ·  " & kand.Eenheid, ""), .FontSize = 11, .Foreground = Thema.Borstel("#5F6773")})
                           Grid.SetColumn(midden, 1)
                           rij.Children.Add(midden)
                           ' When GeenKost is set, the price stays blank so costs are not shown.
                           Dim prijs = New TextBlock With {.Text = If(GeenKost, "", Fmt.Prijs(kand.Kostprijs)), .VerticalAlignment = VerticalAlignment.Center, .Margin = New Thickness(12, 0, 0, 0)}
                           Grid.SetColumn(prijs, 2)
                           rij.Children.Add(prijs)
                           Return rij
                       End Function
        AddHandler zoeker.Gekozen, Async Sub(k)
                                    Dim kand = CType(k, ElementKandidaat)

                                    ' While _schort is set, a choice inserts nothing.
                                    If Not _schort Then
                                        Dim lijn As OfferteLijn = Nothing
                                        Dim doel = TryCast(_grid.SelectedItem, OfferteRij)
                                        If doel IsNot Nothing AndAlso Not doel.Lijn.IsPost Then lijn = doel.Lijn
                                        ' Een enkel materiaal is een kale regel; alleen een zelfstandig arbeidsitem of onderaanneming komt
                                        ' als eigen mini-blok, net als een element. Voor post en calc is dat hetzelfde; het bewaarmoment
                                        ' maakt ze onderscheiden.
                                        Await VoegArtikelToeAsync(kand)
                                    End If
                                    ' The search text is cleared after every choice, even when
                                    ' nothing was inserted.
                                    zoeker.Tekst = ""
                                End Sub
        Return zoeker
    End Function

    ''' <summary>
    ''' Returns the PDF path and the error as a tuple, dropping any other fields of the print
    ''' result.
    ''' </summary>
    Private Async Function PdfAndErrorAsync() As Task(Of (String, String))
        Dim resultaat = Await _diensten.Afdrukken.PdfAsync(DocumentSoort.Offerte, _id, Afdrukopties())
        Return (resultaat.PdfPad, resultaat.Fout)
    End Function

End Class
