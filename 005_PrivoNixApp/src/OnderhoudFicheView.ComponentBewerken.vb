' Shows a dialog for editing one maintenance component and, on save, writes the entered values
' back to that component, stores it through the maintenance service and reloads the view. A
' ComponentFormData object holds the code, description, price and search fields, and the element
' id and type it holds when the dialog closes are copied back to the component. Fields go into a
' three-column grid through a local helper that calls ZetVeld. LaadAsync loads the choice lists
' before it fetches or creates the contract and builds the view, and it always signals completion
' through _klaar.
Imports Avalonia.Controls
Imports Avalonia.Layout
Imports Avalonia.Threading
Imports PrivoNix.Onderhoud

Partial Public Class OnderhoudFicheView : Inherits UserControl : Implements IHerkenbaar, ILaadbaar

#Region "Componenten"

    Private Async Function ComponentBewerkenAsync(m As OnderhoudComponent) As Task
        Dim elementId = m.ChildId
        Dim elementType = m.Type
        Dim form As New ComponentFormData With {.Culture = Globalization.CultureInfo.GetCultureInfo("nl-BE"), .ElementId = elementId, .ElementType = elementType}
        Dim bewerkCode As TextBox = FieldFactory.Instance.CreateTextBox(m.Code)
        Dim bewerkOmschrijving As TextBox = FieldFactory.Instance.CreateTextBox(m.Omschrijving)
        Dim bewerkAantal As TextBox = form.CreateAmountBox(m.Aantal, "0.###")
        Dim bewerkKostprijs As TextBox = form.CreateAmountBox(m.Kostprijs, "0.00")
        Dim bewerkVerkoopprijs As TextBox = form.CreateAmountBox(m.Verkoopprijs, "0.00")
        Dim zoekVak As New ZoekVak() With {.Watermark = "Artikel zoeken (materiaal of materieel), of hieronder vrij invullen…"}
        zoekVak.Snel = AddressOf FilterKandidatenAsync
        zoekVak.Weergave = AddressOf BuildCandidate
        form.CodeBox = bewerkCode : form.DescriptionBox = bewerkOmschrijving : form.PriceBox = bewerkKostprijs : form.SearchBox = zoekVak
        AddHandler zoekVak.Gekozen, AddressOf form.LoadCandidate
        AddHandler bewerkCode.TextChanged, AddressOf form.OnCodeChanged

        ' Keuzevelden.
        Dim bewerkBtwCode As ComboBox = FieldFactory.Instance.CreateChoiceComboBox(_keuzes.BtwCodes, m.BtwCode)
        Dim bewerkBtwType As ComboBox = FieldFactory.Instance.CreateChoiceComboBox(_keuzes.BtwTypes, m.BtwType)

        ' Datumvelden.
        Dim bewerkAankoop As CalendarDatePicker = FieldFactory.Instance.CreateDatePicker(m.Aankoopdatum)
        Dim bewerkNazicht As CalendarDatePicker = FieldFactory.Instance.CreateDatePicker(m.Nazicht)
        Dim bewerkVervangenOp As CalendarDatePicker = FieldFactory.Instance.CreateDatePicker(m.VervangenOp)

        ' Planningsvelden.
        Dim bewerkFrequentie As TextBox = form.CreateAmountBox(m.Frequentie, "0.##")
        Dim bewerkBuffer As TextBox = form.CreateAmountBox(m.Buffer, "0.##")
        Dim bewerkGarantie As TextBox = form.CreateAmountBox(m.Garantie, "0.##")

        ' Identificerende en tekstvelden.
        Dim bewerkSerienummer As TextBox = FieldFactory.Instance.CreateTextBox(m.Serienummer)
        Dim bewerkErkenning As TextBox = FieldFactory.Instance.CreateTextBox(m.Erkenningsnummer)
        Dim bewerkOpmerking As TextBox = FieldFactory.Instance.CreateTextBox(m.Opmerking)

        ' Aanduidingen.
        Dim bewerkWerkbon As New CheckBox() With {.Content = "Opnemen in werkbon", .IsChecked = m.Werkbon}
        ToolTip.SetTip(bewerkWerkbon, "Gaat altijd mee naar de werkbon van een onderhoudsbeurt.")
        Dim bewerkWisselstuk As New CheckBox() With {.Content = "Wisselstuk", .IsChecked = m.Wisselstuk}

        Dim nieuw As Boolean = m.Nieuw
        Dim vorm As New Grid() With {.ColumnDefinitions = New ColumnDefinitions("*,12,*,12,*")}
        Dim rij As Integer = -1
        ' Each field placed in column 0 starts a new form row. Every row except the first gets an
        ' 18-point gap above its label. For example, "Code" is the third column-0 field, so rij
        ' becomes 2, its label goes in grid row 4 and its box in grid row 5.
        Dim voegVeldToe = Sub(tekst As String, invoer As Control, kolom As Integer, breed As Boolean)
                             If kolom = 0 Then rij += 1
                             ZetVeld(vorm, tekst, If(rij = 0, 0, 18), rij, kolom, invoer, breed)
                         End Sub

        Dim element As String = If(m.ElementId = 0 AndAlso m.ElementCode = "", "geen (los middel)", m.Element)
        voegVeldToe("Element", Kaart.CreateTextBlock(element, New String() {""}), 0, True)
        voegVeldToe("Middel", zoekVak, 0, True)
        voegVeldToe("Code", bewerkCode, 0, False)
        ' Spanning 3 grid columns from column 2 fills field columns 1 and 2 and the gap between
        ' them.
        voegVeldToe("Omschrijving", bewerkOmschrijving, 1, False) : Grid.SetColumnSpan(bewerkOmschrijving, 3)
        voegVeldToe("Aantal", bewerkAantal, 0, False)
        ' When cost prices are hidden, the box is not placed in the form but is still parsed and
        ' written back on save.
        If Not _diensten.KostprijzenVerborgen Then voegVeldToe("Kostprijs", bewerkKostprijs, 1, False)
        voegVeldToe("Verkoopprijs", bewerkVerkoopprijs, 2, False)
        voegVeldToe("Btw-tarief", bewerkBtwCode, 0, False)
        voegVeldToe("Btw-type", bewerkBtwType, 1, False)
        voegVeldToe("Garantie (maanden)", bewerkGarantie, 2, False)
        voegVeldToe("Aankoopdatum", bewerkAankoop, 0, False)
        voegVeldToe("Nazicht op", bewerkNazicht, 1, False)
        voegVeldToe("Te vervangen op", bewerkVervangenOp, 2, False)
        voegVeldToe("Vervangen om de (maanden)", bewerkFrequentie, 0, False)
        voegVeldToe("Buffer (maanden)", bewerkBuffer, 1, False)
        voegVeldToe("Serienummer", bewerkSerienummer, 2, False)
        voegVeldToe("Erkenningsnummer", bewerkErkenning, 0, False)
        voegVeldToe("Opmerking", bewerkOpmerking, 1, False) : Grid.SetColumnSpan(bewerkOpmerking, 3)
        Dim aanduidingen As New StackPanel With {
            .Orientation = Orientation.Horizontal, .Spacing = 16.0
        }
        aanduidingen.Children.Add(bewerkWerkbon)
        aanduidingen.Children.Add(bewerkWisselstuk)
        voegVeldToe("", aanduidingen, 0, True)

        ' Only button index 1 ("Bewaren") continues. Cancelling or closing the dialog leaves the
        ' component untouched.
        If Await Dialoog.ToonAsync(Me, If(nieuw, "Nieuw middel", VtF($"Component {m.Middel}")), vorm, 760,
                                   {"Annuleren", "Bewaren"}) <> 1 Then Exit Function
        Dim aantal, kostprijs, verkoopprijs, frequentie, buffer, garantie As Double
        ' All six numbers are parsed before any field of m is assigned, so a single bad entry
        ' saves nothing and changes nothing.
        If Not LeesGetal(bewerkAantal, aantal) OrElse
                Not LeesGetal(bewerkKostprijs, kostprijs) OrElse
                Not LeesGetal(bewerkVerkoopprijs, verkoopprijs) OrElse
                Not LeesGetal(bewerkFrequentie, frequentie) OrElse
                Not LeesGetal(bewerkBuffer, buffer) OrElse
                Not LeesGetal(bewerkGarantie, garantie) Then
            Melding("Aantal, prijzen, frequentie, buffer en garantie moeten getallen zijn. Niets bewaard.") : Exit Function
        End If

        m.ChildId = form.ElementId
        m.Type = form.ElementType
        m.Code = If(bewerkCode.Text, "").Trim()
        m.Omschrijving = If(bewerkOmschrijving.Text, "").Trim()
        m.Aantal = aantal : m.Kostprijs = kostprijs : m.Verkoopprijs = verkoopprijs
        m.Frequentie = frequentie : m.Buffer = buffer : m.Garantie = garantie
        ' If no Keuze is selected, the earlier BTW value is kept.
        m.BtwCode = If(TryCast(bewerkBtwCode.SelectedItem, Relaties.Keuze)?.Waarde, m.BtwCode)
        m.BtwType = If(TryCast(bewerkBtwType.SelectedItem, Relaties.Keuze)?.Waarde, m.BtwType)
        m.Aankoopdatum = bewerkAankoop.SelectedDate : m.Nazicht = bewerkNazicht.SelectedDate
        m.VervangenOp = bewerkVervangenOp.SelectedDate
        m.Serienummer = If(bewerkSerienummer.Text, "").Trim()
        m.Erkenningsnummer = If(bewerkErkenning.Text, "").Trim()
        ' Unlike the other text fields, the remark is stored without trimming.
        m.Opmerking = If(bewerkOpmerking.Text, "")
        m.Werkbon = bewerkWerkbon.IsChecked.GetValueOrDefault()
        m.Wisselstuk = bewerkWisselstuk.IsChecked.GetValueOrDefault()
        If nieuw AndAlso m.ElementId = 0 Then m.ElementCode = "0" : m.ElementOmschrijving = "leeg"
        ' The contract must be saved first. If that fails, the function stops, but m already holds
        ' the edited values in memory.
        If Not Await EerstBewarenAsync() Then Exit Function
        Try
            ' On success the view is reloaded with a confirmation. Any exception from the save or
            ' the reload is only reported to the user.
            Await _diensten.Onderhoud.ComponentBewaarAsync(_contract.Id, m)
            Await HerlaadAsync(VtF($"{m.Middel} bewaard."))
        Catch ex As Exception : Melding(Vt("Component bewaren lukte niet: ") & Vt(ex.Message)) : End Try
    End Function

    ''' <summary>
    ''' Zet een veld in het raster van het bewerkvenster: het label met <paramref name="marge"/>
    ''' erboven en het invoerveld eronder, in kolom kolom*2 van formulierrij <paramref name="rij"/>
    ''' (twee rasterrijen per formulierrij). Een breed veld loopt over alle kolommen.
    ''' </summary>
    Private Shared Sub ZetVeld(vorm As Grid, tekst As String, marge As Double, rij As Integer, kolom As Integer,
                                  invoer As Control, breed As Boolean)
        ' Each form row uses two grid rows, label and input, so form row rij needs rij*2+2
        ' definitions. For rij 3 that is 8. Only missing rows are added, so a second field in the
        ' same row adds none.
        While vorm.RowDefinitions.Count < rij * 2 + 2
            vorm.RowDefinitions.Add(New RowDefinition(GridLength.Auto))
        End While
        Dim label = Kaart.CreateTextBlock(tekst, "FieldLabel")
        label.Margin = New Avalonia.Thickness(0, marge, 0, 2)
        Grid.SetRow(label, rij * 2) : Grid.SetColumn(label, kolom * 2)
        vorm.Children.Add(label)
        Grid.SetRow(invoer, rij * 2 + 1) : Grid.SetColumn(invoer, kolom * 2)
        ' A span of 5 covers all three field columns and both 12-point gaps. The label itself is
        ' not spanned.
        If breed Then Grid.SetColumnSpan(invoer, 5)
        vorm.Children.Add(invoer)
    End Sub


#End Region

#Region "Laden"


    Private Async Function LaadAsync(Optional relatieId As Integer = 0) As Task
        Try
            ' The choice lists are loaded first because the component edit form builds its BTW
            ' combo boxes from _keuzes.
            _keuzes = Await _diensten.Onderhoud.KeuzesAsync
            ' An empty _id means a new contract. Without a relation, the customer picker is shown
            ' instead and loading stops here.
            If _id = "" Then
                If relatieId = 0 Then
                    KiesKlant() : Exit Function
                End If
                _contract = Await _diensten.Onderhoud.NieuwAsync(relatieId)
            Else
                _contract = Await _diensten.Onderhoud.HaalAsync(_id)
            End If
            ' A missing contract replaces the whole view with a notice instead of building it.
            If _contract Is Nothing Then
                Content = Kaart.CreateTextBlock(VtF($"Onderhoudscontract {_id} bestaat niet (meer)."), New String() {"Muted"}) : Exit Function
            End If
            Await BouwAsync()
        Catch ex As Exception
            ' A load failure also replaces the view's content with the error text.
            Content = Kaart.CreateTextBlock(Vt("Laden mislukt: ") & ex.Message, New String() {"Muted"})
        Finally
            ' The completion source is set on every path, including the early exits and failures.
            ' TrySetResult does not throw if it was already completed.
            _klaar.TrySetResult(True)
        End Try
    End Function

#End Region

End Class
