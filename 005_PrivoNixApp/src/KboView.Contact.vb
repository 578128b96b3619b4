' Records a contact with a KBO company through a modal dialog, and sets one status on every
' company selected in the grid. The contact path loads earlier contacts, builds the form controls,
' shows them with Dialoog.ToonAsync and, on save, turns the inputs into a KboContact with a status
' and callback date before storing it and refreshing the list. The statuses "Klant geworden" and
' "Geen interesse" clear the callback date in both paths. Both paths report success or the error
' message in _aantal.
Imports System.Globalization
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Controls.Primitives
Imports Avalonia.Layout
Imports Avalonia.Media
Imports PrivoNix.Kbo

Partial Public Class KboView
    Inherits UserControl

    ' Contact noteren voor een onderneming, ook de status.
    Private Async Function ContactVensterAsync(o As KboOnderneming, gebeld As Boolean) As Task
        If o Is Nothing Then Return
        Dim vorige As New List(Of KboContact)()
        ' If loading fails, the error is swallowed and the dialog opens without a history section.
        Try
            vorige = Await _services.Kbo.ContactenAsync(o.Id)
        Catch
        End Try

        Dim nu = DateTime.Now
        Dim cDatum = New CalendarDatePicker() With {.SelectedDate = nu.Date, .Width = 150}
        ' The time is plain text in HH:mm, parsed back after the dialog closes.
        Dim cTijd = New TextBox() With {.Text = nu.ToString("HH:mm", CultureInfo.InvariantCulture), .Width = 70}
        ' The combo boxes show translated labels, but their SelectedIndex is mapped back into the
        ' untranslated KboOpvolging arrays on save, so the item order must match those arrays.
        Dim cKanaal = New ComboBox() With {.ItemsSource = KboOpvolging.Kanalen.Select(Function(k) Vt(k)).ToList(), .SelectedIndex = 0, .Width = 150}
        Dim cUitkomst = New ComboBox() With {.ItemsSource = KboOpvolging.Uitkomsten.Select(Function(k) Vt(k)).ToList(), .SelectedIndex = 0, .Width = 180}
        Dim notitie = New TextBox() With {.AcceptsReturn = True, .TextWrapping = Global.Avalonia.Media.TextWrapping.Wrap, .Height = 90, .Watermark = Vt("Wat kwam eruit? Bv. zaakvoerder bereikt, heeft interesse in onderhoud, terugbellen na de verlofperiode…")}
        Dim cVolgen = New CalendarDatePicker() With {.Width = 150}
        ' No initial selection: SelectedIndex stays -1 until the user picks a status.
        Dim cStatus = New ComboBox() With {.ItemsSource = KboOpvolging.Statussen.Select(Function(k) Vt(k)).ToList(), .Width = 180}
        ' Opt-in: dit ene contact ook als relatie in TALTENIX.
        ' Niet elk KBO-contact moet in TALTENIX.
        Dim vinkRelatie = New CheckBox() With {
            .Content = "Ook als relatie in TALTENIX zetten (andere relatie, groep Prospecten KBO)",
            .IsVisible = (o.RelatieId = 0 AndAlso _magRelaties)
        }

        ' Set only by the cStatus SelectionChanged handler; on save it decides whether the
        ' company's existing status is overwritten.
        Dim statusGekozen = False
        ' Nothing hides these fields again, so after the direct call below they stay visible
        ' whatever outcome is chosen.
        Dim voegVolgenEnStatusToe =
            Sub()
                cVolgen.IsVisible = True
                cStatus.IsVisible = True
            End Sub
        AddHandler cUitkomst.SelectionChanged, Sub(sender, args) voegVolgenEnStatusToe()
        AddHandler cStatus.SelectionChanged, Sub(sender, args) statusGekozen = True
        cUitkomst.SelectedIndex = If(gebeld, 0, 0)
        cKanaal.SelectedIndex = 0
        voegVolgenEnStatusToe()

        ' Builds one form row: the label sits in a fixed 130-pixel column and the control goes in
        ' the remaining star column.
        Dim veld =
            Function(label As String, c As Control) As Control
                Dim veldRij = New Grid() With {.ColumnDefinitions = New ColumnDefinitions("130,*"), .Margin = New Thickness(0, 0, 0, 6)}
                Dim labelTekst = Kaart.CreateTextBlock(label, "FieldLabel")
                labelTekst.VerticalAlignment = VerticalAlignment.Center
                veldRij.Children.Add(labelTekst)
                Grid.SetColumn(c, 1)
                veldRij.Children.Add(c)
                Return veldRij
            End Function

        ' Het formulier, daaronder de vorige contacten.
        Dim form = New StackPanel() With {.Orientation = Avalonia.Layout.Orientation.Horizontal, .Spacing = 8}
        form.Children.Add(cDatum)
        form.Children.Add(cTijd)
        Dim inhoud = New StackPanel() With {.Spacing = 2}
        ' Empty parts are skipped together with their separator, e.g. name "A", no municipality,
        ' phone "1" gives "A · 1".
        Dim kop = Kaart.CreateTextBlock(o.Naam & If(o.Gemeente <> "", " · " & o.Gemeente, "") & If(o.Telefoon <> "", " · " & o.Telefoon, ""), "Muted")
        kop.TextWrapping = Global.Avalonia.Media.TextWrapping.Wrap
        kop.Margin = New Thickness(0, 0, 0, 8)
        inhoud.Children.Add(kop)
        inhoud.Children.Add(veld(If(gebeld, Vt("Gebeld op"), Vt("Wanneer")), form))
        inhoud.Children.Add(veld(Vt("Hoe"), cKanaal))
        inhoud.Children.Add(veld(Vt("Uitkomst"), cUitkomst))
        inhoud.Children.Add(veld(Vt("Notitie"), notitie))
        inhoud.Children.Add(veld(Vt("Terugbellen op"), cVolgen))
        inhoud.Children.Add(veld(Vt("Status"), cStatus))
        inhoud.Children.Add(vinkRelatie)
        If vorige.Count > 0 Then
            Dim vorigeKop = Kaart.CreateTextBlock("Vorige contacten", "FieldLabel")
            vorigeKop.Margin = New Thickness(0, 10, 0, 2)
            inhoud.Children.Add(vorigeKop)
            ' At most eight earlier contacts, in the order ContactenAsync returned them.
            For Each c In vorige.Take(8)
                Dim regel = Kaart.CreateTextBlock(String.Format("{0:dd/MM/yyyy HH:mm}  {1}  {2} – {3}", c.Datum, c.Wie, Vt(c.Kanaal), Vt(c.Uitkomst)) & If(c.Notitie <> "", ": " & c.Notitie, ""), "Muted")
                regel.TextWrapping = Global.Avalonia.Media.TextWrapping.Wrap
                inhoud.Children.Add(regel)
            Next
        End If
        Dim titel = If(gebeld, Vt("Gesprek noteren"), Vt("Contact noteren"))
        ' ToonAsync returns the index of the pressed button; only 1 ("Bewaren") continues, and
        ' cancelling or closing returns without saving.
        Dim ok = Await Dialoog.ToonAsync(Me, titel, inhoud, 600, {Vt("Annuleren"), Vt("Bewaren")})
        If ok <> 1 Then Return
        Dim uur As TimeSpan
        ' Unparseable text such as "abc" falls back to the time of day when the dialog opened.
        If Not TimeSpan.TryParse(If(cTijd.Text, "").Trim(), CultureInfo.InvariantCulture, uur) Then uur = nu.TimeOfDay
        ' Datum is the picked day at midnight plus the parsed time, e.g. the picked day plus
        ' "14:30" gives 14:30 on that day; no picked day means today.
        Dim contact As New KboContact() With {
            .Onderneming = o.Id,
            .Datum = (If(cDatum.SelectedDate, nu.Date)).Date.Add(uur),
            .Kanaal = KboOpvolging.Kanalen(Math.Max(0, cKanaal.SelectedIndex)),
            .Uitkomst = KboOpvolging.Uitkomsten(Math.Max(0, cUitkomst.SelectedIndex)),
            .Notitie = If(notitie.Text, "").Trim(),
            .TerugbellenOp = cVolgen.SelectedDate
        }
        ' With no status chosen the company keeps its status; only one without a status gets the
        ' first (Math.Max turns SelectedIndex -1 into 0, so the index never goes out of range).
        Dim gekozenStatus As String = If(statusGekozen OrElse o.Status = "", KboOpvolging.Statussen(Math.Max(0, cStatus.SelectedIndex)), o.Status)
        ' Only the value passed to NoteerContactAsync is cleared here; contact.TerugbellenOp keeps
        ' whatever the picker holds.
        Dim terugbellen As DateTime? = If(gekozenStatus = "Klant geworden" OrElse gekozenStatus = "Geen interesse", Nothing, cVolgen.SelectedDate)
        Try
            ' The relation is created before the contact is stored so that o.RelatieId is already
            ' set; a result of 0 or less leaves it at 0, and the contact is still saved.
            If vinkRelatie.IsChecked AndAlso o.RelatieId = 0 Then
                Dim relatieId As Integer = Await MaakRelatieAsync(o, False, ProspectGroep)
                If relatieId > 0 Then o.RelatieId = relatieId
            End If
            Await _services.Kbo.NoteerContactAsync(o, contact, gekozenStatus, terugbellen)
            Await LijstAsync()
            ' The message is prepended after LijstAsync, so it sits in front of whatever text the
            ' refresh put in _aantal.
            _aantal.Text = VtF($"Contact met {o.Naam} bewaard.") & " " & _aantal.Text
        Catch ex As Exception
            ' Steps already completed, such as a newly created relation, stay in place when a
            ' later step fails.
            _aantal.Text = Vt("Bewaren lukte niet: ") & ex.Message
        End Try
    End Function

    ' Status zetten voor de hele selectie.
    Private Async Function ZetStatusAsync(status As String) As Task
        ' Rows that are not KboOnderneming are ignored; an empty selection does nothing.
        Dim gekozen As List(Of KboOnderneming) = _grid.SelectedItems.OfType(Of KboOnderneming)().ToList()
        If gekozen.Count = 0 Then Return
        Try
            ' Companies are saved one by one; an exception stops the loop, leaves the earlier ones
            ' saved and skips the list refresh.
            For Each o In gekozen
                ' Bij 'Klant geworden' of 'Geen interesse' vervalt het terugbellen.
                Dim terugbellen As DateTime? = If(status = "Klant geworden" OrElse status = "Geen interesse", Nothing, o.OpvolgenOp)
                Await _services.Kbo.ZetStatusAsync(o, status, terugbellen)
            Next
            Await LijstAsync()
        Catch ex As Exception
            _aantal.Text = Vt("Bewaren lukte niet: ") & ex.Message
        End Try
    End Function

End Class
