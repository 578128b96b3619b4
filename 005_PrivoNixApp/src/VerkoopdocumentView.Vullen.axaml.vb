' Fills the sales-document view from the document in _bon, delegating kind-specific texts, actions
' and extra fields to _bron. VulAsync sets the header, customer block, delivery address, contacts,
' fields, lines, access rights and buttons. It then recalculates and, in its Finally, posts
' ResetNietBewaard at Background priority, so it runs after higher-priority UI work queued while
' filling. BibliotheekAsync and LijnKnopAsync add lines to the same document. Both need a loaded
' _bon and line write access, and new rows go through VoegRijToe.
Imports System.Text.Json
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Controls.Primitives
Imports Avalonia.Input
Imports Avalonia.Threading
Imports Avalonia.VisualTree
Imports AvaloniaEdit
Imports PrivoNix.Documenten
Imports PrivoNix.Relaties

Partial Public Class VerkoopdocumentView
    Inherits UserControl
    Implements IHerkenbaar

    Private Async Function VulAsync() As Task
        _vullen = True
        Try
            Dim bon = _bon

            ' An empty Nummer marks a document that has never been saved, so the title falls back
            ' to the translated "Nieuwe" plus the source name.
            Me.FindControl(Of TextBlock)("TxtTitel").Text =
                If(bon.Nummer = "",
                VertaalFuncties.Vt("Nieuwe " & _bron.Naam),
                $"{_bron.TitelTaal} {bon.Nummer}")
            Me.FindControl(Of ContentControl)("Toestand").Content =
                If(bon.Nummer = "",
                Nothing,
                ToestandMetVinkjes(bon))
            ' The lock or read-only suffix is concatenated after the whole first If, so it is
            ' appended to new documents as well as to saved ones.
            Me.FindControl(Of TextBlock)("TxtOnder").Text =
                If(bon.Nummer = "",
                "Het nummer volgt bij het eerste bewaren.",
                VertaalFuncties.VtF($"Aangemaakt door {bon.AangemaaktDoor}") &
                If(bon.GewijzigdOp.HasValue, VertaalFuncties.VtF($" · laatst gewijzigd {bon.GewijzigdOp:dd/MM/yyyy HH:mm} door {bon.GewijzigdDoor}"), "")) &
                If(bon.Vergrendeld <> "", " · " & VertaalFuncties.Vt(bon.Vergrendeld), If(_magBewaren, "", VertaalFuncties.Vt(" · enkel lezen (rechten in TALTENIX)")))

            ' The number is captured now and compared in a later dispatcher pass. Only when the
            ' same document object is still current and its number went from blank to set, or grew
            ' from the old value as a case-insensitive prefix ("A1" to "a1-2"), is _doelgetroffen
            ' cleared. A change from "A1" to "A2" leaves it alone.
            Dim nummerTevoren = bon.Nummer
            Dispatcher.UIThread.Post(Sub()
                                         If _bon Is bon AndAlso _bon IsNot Nothing AndAlso
                                         nummerTevoren <> _bon.Nummer AndAlso
                                         (String.IsNullOrWhiteSpace(nummerTevoren) OrElse
                                         _bon.Nummer.StartsWith(nummerTevoren, StringComparison.OrdinalIgnoreCase)) Then
                                             _doelgetroffen = Nothing
                                         End If
                                     End Sub)

            Me.FindControl(Of ZoekVak)("KlantZoeker").IsVisible = False
            Me.FindControl(Of Grid)("KlantGekozen").IsVisible = True
            Me.FindControl(Of TextBlock)("TxtKlant").Text = $"{bon.Naam}{If(bon.Klantnummer <> "", $"  ·  {bon.Klantnummer}", "")}"
            ' Blank parts are dropped and postcode plus municipality are trimmed together. A
            ' street of "" and a postcode of "9000" with no municipality yield just "9000",
            ' followed by the VAT part if present.
            Me.FindControl(Of TextBlock)("TxtKlantAdres").Text = String.Join(" · ", {
                    bon.Straat,
                    (bon.Postcode & " " & bon.Gemeente).Trim,
                    bon.Btw}.
                Where(Function(x) Not String.IsNullOrWhiteSpace(x)))
            ' Changing the customer is only offered before the first save, and only to users who
            ' may save.
            Me.FindControl(Of Button)("BtnAndereKlant").IsVisible = bon.Nummer = "" AndAlso _magBewaren

            Await ToonProjectknopAsync()

            ToonPrijsbepaling()
            ToonTaal()

            Dim adressen = Await _diensten.Leveringsbonnen.AfleveradressenAsync(bon.RelatieId)
            Dim cmbAdres = Me.FindControl(Of ComboBox)("CmbAdres")
            cmbAdres.ItemsSource = adressen
            ' Prefers the address with the stored sequence number and otherwise takes the first.
            ' With no addresses the selection stays empty.
            cmbAdres.SelectedItem =
                    If(adressen.FirstOrDefault(Function(v) v.Volgnr = bon.LeveringsadresVolgnr),
                    adressen.FirstOrDefault())
            Me.FindControl(Of StackPanel)("PanelAdres").IsVisible = True

            _contacten = (Await _diensten.RelatieDetails.ContactpersonenAsync(bon.RelatieId))

            ' The leading empty entry lets "no contact" be selected. A stored contact that is no
            ' longer in the relation's list is appended so SelectedItem can still match it.
            Dim contacten = New List(Of String) From {""}
            contacten.AddRange(_contacten.Select(Function(p) p.Naam))
            If bon.Contactpersoon <> "" AndAlso Not contacten.Contains(bon.Contactpersoon) Then
                contacten.Add(bon.Contactpersoon)
            End If
            Dim cmbContact = Me.FindControl(Of ComboBox)("CmbContact")
            cmbContact.ItemsSource = contacten
            cmbContact.SelectedItem = bon.Contactpersoon
            Velden.Zet(Me, "TxtEmail", bon.Email)
            Me.FindControl(Of CalendarDatePicker)("DatDatum").
                SelectedDate = bon.Datum
            Velden.Zet(Me, "TxtReferentie", bon.ReferentieKlant)

            Velden.Zet(Me, "TxtOpmerking1", bon.Opmerking1)
            Velden.Zet(Me, "TxtOpmerking2", bon.Opmerking2)

            Dim cmbStatus = Me.FindControl(Of ComboBox)("CmbStatus")
            ' Assumes the status combo already holds Keuze items. A status without a match leaves
            ' nothing selected.
            cmbStatus.SelectedItem = cmbStatus.ItemsSource.
                    Cast(Of PrivoNix.Relaties.Keuze).
                    FirstOrDefault(Function(k) k.Waarde = bon.Status)

            _bron.VulExtra(bon, _magBewaren)

            ZetInvoegpunt(Nothing)

            _lijnen.Clear()
            ' Toon deze lijn eerst op scherm, nog geen berekeningen!
            ' Wordt dan tijdens berekeningen recht getrokken.
            For Each lijn In bon.Lijnen
                VoegRijToe(New LijnRij(lijn))
            Next

            ' Origin markings are applied only when they were gathered for this very document
            ' number.
            If _herkomstVan = bon.Nummer AndAlso _herkomst.Count > 0 Then MarkeerHerkomstPerLijn(_herkomst)

            Me.FindControl(Of Grid)("Toevoegbalk").IsVisible =
                MagLijn(Aanmelding.Toegang.Schrijven)
            Me.FindControl(Of DataGrid)("GridLijnen").IsReadOnly =
                Not MagLijn(Aanmelding.Toegang.Lezen)

            For Each naam In {"TxtReferentie", "TxtOpmerking1", "TxtOpmerking2", "TxtEmail"}
                Me.FindControl(Of TextBox)(naam).IsReadOnly =
                    Not _magBewaren
            Next
            For Each element In New Control() {
                cmbAdres, cmbContact, cmbStatus,
                Me.FindControl(Of CalendarDatePicker)("DatDatum")
            }
                element.IsEnabled = _magBewaren
            Next
            Me.FindControl(Of Button)("BtnBewaar").IsEnabled = _magBewaren
            ' Unsaved documents can still produce a PDF when the user has save rights.
            Me.FindControl(Of Button)("BtnPdf").IsEnabled = bon.Nummer <> "" OrElse _magBewaren

            Me.FindControl(Of Button)("BtnVersturen").IsVisible = _bron.PdfSoort.HasValue AndAlso
                bon.Nummer <> ""
            ' Customer signing exists only for saved documents whose source prints as a Werkbon.
            Dim klantBij = (_bron.PdfSoort.HasValue AndAlso _bron.PdfSoort.Value = Afdrukken.DocumentSoort.Werkbon AndAlso bon.Nummer <> "")
            Me.FindControl(Of Button)("BtnTekenen").IsVisible = klantBij

            Me.FindControl(Of Button)("BtnBestanden").IsVisible = Bronsoort = "WerkbonBron" AndAlso
                    bon.Nummer <> ""

            Me.FindControl(Of ContentControl)("Tekenbalk").Content = If(klantBij, Ondertekenen.Balk(_diensten, Afdrukken.DocumentSoort.Werkbon, bon.Nummer, Nothing), Nothing)

            Dim btnActie = Me.FindControl(Of Button)("BtnActie")
            btnActie.Content = _bron.ActieTekst
            ToolTip.SetTip(btnActie, _bron.ActieUitleg)
            btnActie.IsVisible = _bron.ActieTekst <> "" AndAlso _bron.ActieZichtbaar(bon)

            Dim btnActie2 = Me.FindControl(Of Button)("BtnActie2")
            btnActie2.Content = _bron.Actie2Tekst
            ToolTip.SetTip(btnActie2, _bron.Actie2Uitleg)
            btnActie2.IsVisible = _bron.Actie2Tekst <> "" AndAlso _bron.Actie2Zichtbaar(bon) AndAlso _magBewaren

            ' Totals are recalculated after all rows are present. WerkBladerenBijAsync is started
            ' without being awaited.
            Herbereken()
            ToonBegeleiding()
            BeginStappen()
            WerkBladerenBijAsync()

            If _bron.CompacteKop Then
                ' Openingspaneel kiezen
                If Not _startpaneelGekozen Then
                    _startpaneelGekozen = True
                    ' The opening panel is chosen once per view. Saved documents reopen the
                    ' remembered tab, or none when nothing is remembered, while new documents open
                    ' on "teksten".
                    _tabs.Open = If(bon.Nummer <> "", If(_tabs.Onthouden(), ""), "teksten")
                End If
                _tabs.Toon()
            End If
        Finally
            Dispatcher.UIThread.Post(AddressOf ResetNietBewaard,
                    DispatcherPriority.Background)
        End Try
    End Function
    Private Async Function BibliotheekAsync() As Task

        ' Without a document, line write access or a hosting Window, the dialog is not shown.
        If _bon Is Nothing Then Return

        If Not MagLijn(Aanmelding.Toegang.Schrijven) Then Return

        Dim venster = TryCast(TopLevel.GetTopLevel(Me), Window)

        If venster Is Nothing Then Return

        ' The dialog gets the relation, pricing method and language of the document. Chosen
        ' articles come back through VoegArtikelToeGevraagd.
        Dim bron As New Bibliotheek(_diensten, _bon.RelatieId, _bon.Prijsbepaling, AddressOf VoegArtikelToeGevraagd) With {.Taal = _bon.Taal}

        Await bron.ShowDialog(venster)
    End Function

    Private Async Function LijnKnopAsync() As Task

        If _bon Is Nothing Then Return
        If Not MagLijn(Aanmelding.Toegang.Schrijven) Then Return

        Dim rij As DocumentLijn

        ' The picker's date is copied into the document before _bron builds the line, so
        ' date-dependent logic sees the edited date. An empty picker keeps the stored date.
        _bon.Datum = If(Me.FindControl(Of CalendarDatePicker)("DatDatum").
            SelectedDate,
            _bon.Datum)

        rij = (Await _bron.LijnKnopAsync(Me, _bon))

        ' A Nothing result from _bron adds no row and skips NaToevoegen.
        If rij IsNot Nothing Then
            VoegRijToe(New LijnRij(rij))
            NaToevoegen()
        End If
    End Function

End Class
