' Handles edits to a record's composition lines and refreshes the screen afterwards.
' VerwijderLijnAsync asks for confirmation and then passes the deletion as a deferred action to
' SamenstellingWijzigAsync. That method runs the action, fetches the record again and copies the
' cost-price columns into _fiche and their controls. It can also reload the lines and lock or
' unlock the cost inputs. PrijzenVernieuwenAsync refreshes the price, date and supplier fields in
' the same way. Both methods retake the _bewaard snapshot only when the form had no pending edits,
' so edits the user already made still show as changed.
Imports PrivoNix.Beheer
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Controls.Primitives
Imports Avalonia.Data.Converters
Imports Avalonia.Input
Imports Avalonia.Layout
Imports Avalonia.Markup.Xaml.Styling
Imports Avalonia.Media
Imports AvaloniaEdit
Imports Avalonia.Styling
Imports PrivoNix.Afdrukken
Imports PrivoNix.Relaties

Partial Public Class BeheerPaneel
    Inherits UserControl

    ''' <summary>
    ''' A null row does nothing, and only an answer of 1 from the dialog leads to the deletion.
    ''' </summary>
    Private Async Function VerwijderLijnAsync(r As ElementLijnRij) As Task
        If r Is Nothing Then Return
        Dim antwoord = Await Dialoog.VraagAsync(Me, "Lijn verwijderen?",
            VtF($"{r.Code} – {r.Omschrijving} gaat uit de samenstelling."),
            "Annuleren", "Verwijderen")
        ' The deletion is wrapped in a lambda so it runs only after SamenstellingWijzigAsync has
        ' checked the record and the permission.
        If antwoord = 1 Then Await SamenstellingWijzigAsync(Function() _diensten.Beheer.LijnVerwijderenAsync(_fiche.Id, r.Lijn.Type, r.Lijn.Id))
    End Function

    ' Voert een wijziging aan de samenstelling uit en haalt daarna de fiche
    ' opnieuw op, zodat de veranderde kostprijzen op het scherm komen.
    ' Waren er nog geen wijzigingen, dan blijft de fiche ongewijzigd.
    Private Async Function SamenstellingWijzigAsync(actie As Func(Of Task(Of BewaarResultaat)), Optional herlaadLijnen As Boolean = True,
                                                    Optional verkoop As Boolean = False) As Task
        ' An unsaved record (Id 0) or missing permission stops the action before it runs.
        If _fiche Is Nothing OrElse _fiche.Id = 0 OrElse Not MagSamenstelling() Then Return
        Try
            Dim bewaarResultaat = Await actie()
            ' A non-empty Fout is shown and ends the method before any refresh.
            If bewaarResultaat.Fout <> "" Then
                Melding(bewaarResultaat.Fout) : Return
            End If
            Melding("")
            ' Read before the refresh, since copying new prices into _fiche would change what
            ' IsGewijzigd compares.
            Dim wasGewijzigd = IsGewijzigd()
            Dim opnieuw = Await _diensten.Beheer.HaalAsync(_definitie.Soort, _fiche.Id)
            If opnieuw Is Nothing Then Return
            ' Only these columns are overwritten; other values in _fiche, including unsaved edits,
            ' stay as they are.
            Dim velden As New List(Of String) From {
                "costprice_material", "costprice_labor", "costprice_equipment", "costprice_subcontract", "costprice", "norm", "labor_c_price"}
            ' Bij een verkoop-samenstelling veranderen ook de verkoopprijzen.
            If verkoop Then velden.AddRange({"sales_price_1", "sales_price_2", "sales_price_3"})
            _vullen = True
            For Each v In velden
                _fiche.Waarden(v) = opnieuw.Waarden.GetValueOrDefault(v)
                Dim ctl As Control = Nothing, vd = _definitie.Veld(v)
                ' Fields without a definition or without a TextBox still get their new value in
                ' _fiche; only their display is skipped.
                If vd IsNot Nothing AndAlso _velden.TryGetValue(v, ctl) AndAlso TypeOf ctl Is TextBox Then
                    DirectCast(ctl, TextBox).Text = Formatteer(vd, _fiche.Getal(v))
                End If
            Next
            _vullen = False
            _fiche.GewijzigdOp = opnieuw.GewijzigdOp
            _fiche.GewijzigdDoor = opnieuw.GewijzigdDoor
            ' A form that was unchanged gets a new snapshot that includes the refreshed prices, so
            ' it stays unchanged; a changed form keeps its old snapshot.
            If Not wasGewijzigd Then _bewaard = Momentopname()
            ToonGewijzigd()
            ' De lijnen opnieuw laden; zolang er lijnen zijn, volgen de
            ' kostprijzen uit de samenstelling en zijn ze niet in te vullen.
            If herlaadLijnen Then
                Dim lijnen = Await _diensten.Beheer.SamenstellingAsync(_fiche.Id)
                ' With zero lines the editable cost-price inputs are enabled again.
                _metSamenstelling = lijnen.Count > 0
                ' Read-only columns are skipped, so this never enables them; the prefix matches
                ' plain costprice as well as the costprice_ columns.
                For Each v In _definitie.Velden.Where(Function(x) x.Kolom.StartsWith("costprice", StringComparison.OrdinalIgnoreCase) AndAlso
                                                        Not x.AlleenLezen)
                    Dim ctl As Control = Nothing
                    If _velden.TryGetValue(v.Kolom, ctl) Then DirectCast(ctl, InputElement).IsEnabled = Not _metSamenstelling
                Next
                _samenKaart.Child = SamenstellingInhoud(_fiche, lijnen)
            End If
        Catch ex As Exception
            Melding(Vt("De samenstelling bewaren lukte niet: ") & ex.Message)
        End Try
    End Function

    ' Haalt de fiche opnieuw op en werkt de prijs-, datum- en
    ' leveranciersvelden bij zonder de wijzigingsstatus te verliezen.
    Private Async Function PrijzenVernieuwenAsync() As Task
        If _fiche Is Nothing OrElse _fiche.Id = 0 Then Return
        Try
            Dim wasGewijzigd = IsGewijzigd()
            Dim opnieuw = Await _diensten.Beheer.HaalAsync(_definitie.Soort, _fiche.Id)
            If opnieuw Is Nothing Then Return
            _vullen = True
            For Each veld In {"catalog_price", "discount", "costprice", "sales_price_1", "sales_price_2", "sales_price_3", "date", "supplier_id"}
                _fiche.Waarden(veld) = opnieuw.Waarden.GetValueOrDefault(veld)
                Dim ctl As Control = Nothing, vd = _definitie.Veld(veld)
                ' Fields without a definition or a control only get their new value in _fiche.
                If vd Is Nothing OrElse Not _velden.TryGetValue(veld, ctl) Then Continue For
                If TypeOf ctl Is TextBox Then
                    ' TextBoxes of any other kind fall through to the date-picker check and so
                    ' keep their text.
                    If vd.Soort = VeldSoort.Percentage OrElse vd.Soort = VeldSoort.Getal Then
                        DirectCast(ctl, TextBox).Text = Formatteer(vd, _fiche.Getal(veld)) : Continue For
                    End If
                ElseIf TypeOf ctl Is ComboBox AndAlso vd.Soort = VeldSoort.Sleutel Then
                    ' The ComboBox is refilled from _fiche, which already holds the new key.
                    Await VulKeuzeAsync(DirectCast(ctl, ComboBox), vd, _fiche) : Continue For
                End If
                If TypeOf ctl Is CalendarDatePicker Then
                    Dim w As Object = _fiche.Waarden.GetValueOrDefault(veld)
                    ' A value that is not a DateTime clears the picker.
                    DirectCast(ctl, CalendarDatePicker).SelectedDate = If(TypeOf w Is DateTime, CType(w, DateTime?), Nothing)
                End If
            Next
            _vullen = False
            _fiche.GewijzigdOp = opnieuw.GewijzigdOp
            _fiche.GewijzigdDoor = opnieuw.GewijzigdDoor
            If Not wasGewijzigd Then _bewaard = Momentopname()
            ToonGewijzigd()
        Catch ex As Exception
            ' Reset here as well, so an error partway through the loop does not leave the flag
            ' raised.
            _vullen = False
            Melding(Vt("De prijzen bovenaan bijwerken lukte niet: ") & ex.Message)
        End Try
    End Function

End Class
