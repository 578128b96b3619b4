' Runs three actions of the sales document view, and each hands the real work to _bron. The first
' is the source's main or second action on the whole document. The second is a dialog that edits
' price, discount, VAT and quantity on several grid lines at once. The third passes the chosen
' lines to the source's selection action. The two source actions save first when the document is
' changed and saving is allowed. While they await _bron, they disable their button and then either
' open the returned control through _diensten.Ga or show the returned text.
Imports Avalonia.Controls
Imports Avalonia.Layout
Imports Avalonia.Media
Imports PrivoNix.Aanmelding
Imports PrivoNix.Documenten

''' <summary>
''' Weergave en bewerking van een verkoopdocument of verkooporder.
''' </summary>
Partial Public Class VerkoopdocumentView
    Inherits UserControl

#Region "Actie van de bron (knop Actie en Actie 2)"

    ''' <summary>
    ''' tweede picks both the source call (Actie2Async instead of ActieAsync) and the button that is
    ''' disabled (BtnActie2 instead of BtnActie).
    ''' </summary>
    Private Async Function ActieAsync(Optional tweede As Boolean = False) As Task
        If _bon Is Nothing Then Return

        ' Eerst bewaren als het document gewijzigd of nog niet genummerd is.
        If (_gewijzigd OrElse _bon.Nummer = "") AndAlso _magBewaren Then
            ' A failed save stops the action, so the source does not get a document whose changes
            ' or number were not stored.
            If Not Await BewaarAsync() Then Return
        End If

        ' The button is disabled during the await so a second click cannot start a parallel run;
        ' Finally turns it back on, even after an exception.
        Dim knop = Me.FindControl(Of Button)(If(tweede, "BtnActie2", "BtnActie"))
        knop.IsEnabled = False
        Try
            Dim resultaat As (String, Control) = If(tweede,
                Await _bron.Actie2Async(Me, _bon),
                Await _bron.ActieAsync(Me, _bon))
            ' The result is (text, control): a control takes priority and is navigated to;
            ' otherwise the text is shown, even when it is empty.
            If resultaat.Item2 IsNot Nothing Then
                _diensten.Ga(resultaat.Item2)
            Else
                Melding(resultaat.Item1)
            End If
        Catch ex As Exception
            ' The message combines the translated caption of whichever action ran with the
            ' exception text.
            Melding(VertaalFuncties.VtF($"{VertaalFuncties.Vt(If(tweede, _bron.Actie2Tekst, _bron.ActieTekst))} lukte niet: ") & ex.Message)
        Finally
            knop.IsEnabled = True
        End Try
    End Function

#End Region

#Region "Selectie aanpassen (prijs, korting, btw en aantal van meerdere lijnen)"

    Private Async Function SelectieAanpassenAsync() As Task
        ' Besides a loaded document, write access on lines is required.
        If _bon Is Nothing OrElse Not MagLijn(Toegang.Schrijf) Then Return

        ' Doorgeboekte lijnen en tekstlijnen blijven buiten beschouwing.
        Dim lijnen = Me.FindControl(Of DataGrid)("GridLijnen").SelectedItems.OfType(Of LijnRij)().
            Where(Function(r) Not r.Lijn.IsDoorgeboekt AndAlso Not r.IsTekstlijn).ToList()
        If lijnen.Count = 0 Then
            Melding("Kies eerst de lijnen (Ctrl of Shift voor meer lijnen). Doorgeboekte lijnen en tekstlijnen veranderen niet.")
            Return
        End If

        ' An empty box means "leave unchanged" for that field on every selected line.
        Dim kortingBox As New TextBox With {.Watermark = "niet wijzigen", .Width = 140}
        Dim prijsBox As New TextBox With {.Watermark = "niet wijzigen", .Width = 140}
        Dim aantalBox As New TextBox With {.Watermark = "niet wijzigen", .Width = 140}

        ' The placeholder at index 0 is a string, not a BtwCode, so TryCast later gives Nothing
        ' and the VAT code is left alone.
        Dim btwKeuzes As New List(Of Object) From {"(niet wijzigen)"}
        btwKeuzes.AddRange(_bron.BtwCodes)
        Dim btwBox As New ComboBox With {.ItemsSource = btwKeuzes, .SelectedIndex = 0, .Width = 160}

        ' Column 0 holds labels at a fixed 170 pixels and column 1 the input with its hint; the
        ' four calls below fill rows 0 to 3.
        Dim raster As New Grid With {
            .ColumnDefinitions = New ColumnDefinitions("170,*"),
            .RowDefinitions = New RowDefinitions("Auto,Auto,Auto,Auto,Auto")}
        ' Every voegVeldToe call uses the next row, so the call order sets the row order.
        Dim rij = 0

        ' Een rij met omschrijving, invoervak en uitleg.
        Dim voegVeldToe =
            Sub(label As String, invoer As Control, uitleg As String)
                Dim labelTekst As New TextBlock With {.Text = label, .VerticalAlignment = VerticalAlignment.Center}
                Grid.SetRow(labelTekst, rij)
                Grid.SetColumn(labelTekst, 0)
                raster.Children.Add(labelTekst)

                Dim paneel As New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 8}
                paneel.Children.Add(invoer)
                If uitleg <> "" Then
                    paneel.Children.Add(New TextBlock With {.Text = uitleg, .VerticalAlignment = VerticalAlignment.Center})
                End If
                Grid.SetRow(paneel, rij)
                Grid.SetColumn(paneel, 1)
                raster.Children.Add(paneel)

                rij += 1
            End Sub

        voegVeldToe("Prijs aanpassen", prijsBox, "% (bv. 5 of -3), op de prijs vóór korting")
        voegVeldToe("Korting", kortingBox, "% (0 = geen korting)")
        voegVeldToe("Btw", btwBox, "")
        voegVeldToe("Aantal", aantalBox, "")

        Dim inhoud As New StackPanel With {.Spacing = 10}
        Dim uitlegTekst = Kaart.CreateTextBlock(VertaalFuncties.VtF($"{lijnen.Count} lijn(en). Laat een vak leeg om het niet te wijzigen."), {"Muted"})
        uitlegTekst.TextWrapping = TextWrapping.Wrap
        inhoud.Children.Add(uitlegTekst)
        inhoud.Children.Add(raster)

        ' Index 1 matches "Toepassen" in the button list; any other choice changes nothing.
        Dim keuze = Await Dialoog.ToonAsync(Me, "Selectie aanpassen", inhoud, 520, {"Annuleren", "Toepassen"})
        If keuze = 1 Then
            ' Each box is read into a (value, error) pair, the quantity too. Item1 has no value
            ' for an empty box, and any error in Item2 cancels the whole update.
            Dim prijs = LeesProcent(prijsBox.Text)
            Dim korting = LeesProcent(kortingBox.Text)
            Dim aantal = LeesProcent(aantalBox.Text)
            If prijs.Item2 OrElse korting.Item2 OrElse aantal.Item2 Then
                Melding("Een van de getallen klopt niet; er is niets gewijzigd.")
            Else
                Dim btw = TryCast(btwBox.SelectedItem, BtwCode)
                ' Per line the order is price, discount, VAT, quantity. For example, price 5 with
                ' discount 10 first raises the pre-discount price by 5% and then sets the discount
                ' to 10%.
                For Each lijn In lijnen
                    If prijs.Item1.HasValue Then lijn.PasPrijsAan(prijs.Item1.Value)
                    If korting.Item1.HasValue Then lijn.ZetKorting(korting.Item1.Value)
                    If btw IsNot Nothing Then lijn.BtwCode = btw.Code
                    If aantal.Item1.HasValue Then lijn.ZetAantal(aantal.Item1.Value)
                Next

                ' Grid verversen.
                Dim lijnenGrid = Me.FindControl(Of DataGrid)("GridLijnen")
                ' Clearing and restoring ItemsSource makes the grid rebuild its rows so the
                ' changed line values are displayed.
                Dim bronLijst = lijnenGrid.ItemsSource
                lijnenGrid.ItemsSource = Nothing
                lijnenGrid.ItemsSource = bronLijst

                ' Totals are recalculated and the document is only marked changed; nothing is
                ' saved here.
                Herbereken()
                Gewijzigd()
                Melding(VertaalFuncties.VtF($"{lijnen.Count} lijn(en) aangepast. Klik op Bewaren om het te bewaren."))
            End If
        End If
    End Function

#End Region

#Region "Keuzeactie op gekozen lijnen"

    Private Async Function KeuzeActieAsync() As Task
        If Not KeuzeMogelijk() Then Return

        Dim lijnen = GekozenLijnen()
        If lijnen.Count = 0 Then
            Melding("Kies eerst de lijnen (Ctrl- of Shift-klik in de lijnen).")
            Return
        End If

        If _gewijzigd AndAlso _magBewaren Then
            If Not Await BewaarAsync() Then Return
            ' Na bewaren de gekozen lijnen opnieuw opzoeken.
            Dim sleutels = lijnen.Select(Function(l) (l.IsUren, l.Volgnr)).ToHashSet()
            lijnen = _lijnen.Select(Function(r) r.Lijn).Where(Function(l) sleutels.Contains((l.IsUren, l.Volgnr))).ToList()
        End If

        Dim knop = Me.FindControl(Of Button)("BtnKeuzeActie")
        knop.IsEnabled = False
        Try
            Dim resultaat As (String, Control) = Await _bron.SelectieAsync(Me, _bon, lijnen)
            If resultaat.Item2 IsNot Nothing Then
                _diensten.Ga(resultaat.Item2)
            ElseIf resultaat.Item1 <> "" Then
                Melding(resultaat.Item1)
            End If
        Catch ex As Exception
            Melding(VertaalFuncties.VtF($"{VertaalFuncties.Vt(_bron.SelectieTekst)} lukte niet: ") & ex.Message)
        Finally
            knop.IsEnabled = True
        End Try
    End Function

#End Region

End Class
