' Shows the cash book as a read-only grid for a chosen period, and lets the user post free
' receipts and payments, correct the counted balance, remove the newest row and archive old rows.
' The constructor builds the layout and the buttons, then queues LaadAsync on the UI thread. Each
' action opens a dialog, calls a method on _diensten.Kasboek, writes the outcome to the status
' line and then reloads. LaadAsync fills _rijen, which the grid shows wrapped in KasRegel objects
' and which VerwijderAsync also reads to pick its row. Amounts the user types are read by
' LeesBedrag.
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Controls.Primitives
Imports Avalonia.Layout
Imports Avalonia.Media
Imports PrivoNix.Aanmelding
Imports PrivoNix.Data
Imports PrivoNix.Documenten
Imports PrivoNix.Relaties

''' <summary>Het kasboek: een grootboek voor het contante geld. Dit scherm toont de rijen van de gekozen periode
''' en laat toe om vrije ontvangsten en uitgaven (bv. een storting naar de bank) te boeken, het kassaldo na het
''' tellen recht te zetten, de laatste rij te verwijderen en oude rijen te archiveren.</summary>
Public Class KasboekView : Inherits UserControl
    ''' <summary>
    ''' Gives access to the cash-book service and to the permission checks that decide which buttons
    ''' are enabled.
    ''' </summary>
    Private ReadOnly _diensten As Diensten
    Private ReadOnly _tabel As New DataGrid With {.AutoGenerateColumns = False, .IsReadOnly = True, .HeadersVisibility = DataGridHeadersVisibility.Column}
    Private ReadOnly _saldo As TextBlock = Kaart.CreateTextBlock("", "SectionTitle")
    Private ReadOnly _som As TextBlock = Kaart.CreateTextBlock("", "Muted")
    Private ReadOnly _melding As TextBlock = Kaart.CreateTextBlock("", "Muted")
    ''' <summary>
    ''' The selected index decides the start date in LaadAsync: 0 today, 1 this week's Monday, 2 the
    ''' first of the month, and 3 passes no start date.
    ''' </summary>
    Private ReadOnly _periode As ComboBox = New ComboBox() With {.ItemsSource = New List(Of String) From {"Vandaag", "Deze week", "Deze maand", "Alles"}, .SelectedIndex = 0, .MinWidth = 150}
    Private ReadOnly _archief As New CheckBox With {.Content = "Ook gearchiveerd"}
    ''' <summary>
    ''' The raw rows of the last load. The grid shows wrappers of these rows, and VerwijderAsync
    ''' picks its candidate from this list.
    ''' </summary>
    Private _rijen As New List(Of PrivoNix.Documenten.Kasboekrij)
    ''' <summary>
    ''' Payment methods, fetched once and reused by the entry dialog. An empty result is fetched
    ''' again on the next load.
    ''' </summary>
    Private _wijzen As New List(Of PrivoNix.Relaties.Keuze)
    ''' <summary>
    ''' nl-BE culture, in which the comma is the decimal separator and the dot groups thousands. It
    ''' is used for parsing and for prefilling the counted amount.
    ''' </summary>
    Private Shared ReadOnly Be As System.Globalization.CultureInfo = System.Globalization.CultureInfo.GetCultureInfo("nl-BE")

    Public Sub New(ByVal diensten As Diensten)
        _diensten = diensten
        _melding.TextWrapping = TextWrapping.Wrap
        _som.TextWrapping = TextWrapping.Wrap
        _tabel.Classes.Add("EigenBreedte")
        _tabel.Columns.Add(Kolom.Tekst("Datum", "DatumTekst", 130, 0, Nothing))
        _tabel.Columns.Add(Kolom.Tekst("Document", "DocumentTekst", 170, 0, Nothing))
        _tabel.Columns.Add(Kolom.Tekst("Naam", "Naam", 0, 180, Nothing))
        _tabel.Columns.Add(Kolom.Tekst("Betaalwijze", "WijzeNaam", 130, 0, Nothing))
        _tabel.Columns.Add(Kolom.Rechts("In", "InTekst", "", 110, False))
        _tabel.Columns.Add(Kolom.Rechts("Uit", "UitTekst", "", 110, False))
        _tabel.Columns.Add(Kolom.Rechts("Saldo", "SaldoTekst", "", 120, False))
        _tabel.Columns.Add(Kolom.Tekst("Opmerking", "Opmerking", 220, 0, Nothing))
        '
        Dim Kop As New TextBlock With {.Text = "Kasboek", .FontSize = 22, .FontWeight = FontWeight.SemiBold}
        Dim Knoppen As New WrapPanel With {.ItemSpacing = 8, .LineSpacing = 8}
        ' Builds a secondary button, adds it to Knoppen and wraps its action so that an exception
        ' shows its message in the status line instead of escaping the async click handler.
        Dim Aanmaak As Func(Of String, String, Func(Of Task), Boolean, Button) =
            Function(tekst, tip, actie, mag)
                Dim Knop As New Button With {.Content = tekst, .IsEnabled = mag}
                Knop.Classes.Add("Secondary")
                ToolTip.SetTip(Knop, tip)
                AddHandler Knop.Click, Async Sub(s2, e2)
                                           Try
                                               Await actie()
                                           Catch ex As Exception
                                               Melding(ex.Message)
                                           End Try
                                       End Sub
                Knoppen.Children.Add(Knop)
                Return Knop
            End Function
        ' Permissions are checked once here. A disabled button stays disabled until the view is
        ' rebuilt.
        Dim MagMaken As Boolean = _diensten.Mag(98, Toegang.Maken)
        Aanmaak("+ Ontvangst…", "Geld in de kas zonder document (bv. wisselgeld bijgelegd).", Function() IngaveAsync(True), MagMaken)
        Aanmaak("+ Uitgave…", "Geld uit de kas zonder document (bv. storting bank, aankoop contant).", Function() IngaveAsync(False), MagMaken)
        Aanmaak("Kassaldo…", "Het saldo rechtzetten na het tellen (administrator of wie in TALTENIX het kassaldo mag wijzigen).", AddressOf KassaldoAsync, MagMaken)
        Aanmaak("Laatste verwijderen", "Enkel de laatste rij kan weg; anders zet je recht met een nieuwe rij.", AddressOf VerwijderAsync, _diensten.Mag(98, Toegang.Verwijderen))
        Aanmaak("Archiveren…", "Oude rijen archiveren (ze blijven bewaard, maar verdwijnen uit de lijst).", AddressOf ArchiverenAsync, _diensten.Mag(98, Toegang.Archiveren))
        Dim Tussen As StackPanel = New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 10}
        Tussen.Children.Add(_periode)
        Tussen.Children.Add(_archief)
        ' Changing the period or the archive box reloads at once. This is why LaadAsync also runs
        ' when the user is only filtering.
        AddHandler _periode.SelectionChanged, Async Sub(s2, e2) Await LaadAsync()
        AddHandler _archief.IsCheckedChanged, Async Sub(s2, e2) Await LaadAsync()
        Dim Top As StackPanel = New StackPanel With {.Spacing = 10, .Margin = New Thickness(0, 0, 0, 10)}
        Dim Kopregel As New Grid With {.ColumnDefinitions = New ColumnDefinitions("*,Auto")}
        Kopregel.Children.Add(Kop)
        Grid.SetColumn(_saldo, 1)
        Kopregel.Children.Add(_saldo)
        With Top.Children
            .Add(Kopregel)
            .Add(Knoppen)
            .Add(Tussen)
            .Add(_som)
            .Add(_melding)
        End With
        Dim Hoofd As New Grid With {.RowDefinitions = New RowDefinitions("Auto,*"), .Margin = New Thickness(24, 20, 24, 20)}
        Hoofd.Children.Add(Top)
        Grid.SetRow(_tabel, 1)
        Hoofd.Children.Add(_tabel)
        Content = Hoofd
        ' Posted rather than awaited, because a constructor cannot await. The first load runs on
        ' the UI thread after construction finishes.
        Avalonia.Threading.Dispatcher.UIThread.Post(Async Sub() Await LaadAsync())
    End Sub

    ''' <summary>
    ''' The status line is overwritten by every action, so it only shows the latest outcome or
    ''' error.
    ''' </summary>
    Private Sub Melding(ByVal t As String)
        _melding.Text = t
    End Sub

    ''' <summary>Leest een bedrag in Belgische notatie (bv. "1.250,50" of "1250,50") of anders in invariante
    ''' notatie ("1250.5"); iets onleesbaars geeft 0.</summary>
    Private Shared Function LeesBedrag(ByVal t As String) As Double
        ' The euro sign and all spaces are removed first, so "€ 1 250,50" becomes "1250,50". Null
        ' is treated as empty.
        t = (If(t, "")).Replace("€", "").Replace(" ", "").Trim()
        Dim D As Double
        ' Belgian notation is tried first when there is a comma or every dot starts a group of three
        ' digits ("1.250"); otherwise ("12.50"), or when that parse fails, the invariant culture is used.
        If (t.Contains(",") OrElse t.Split("."c).Skip(1).All(Function(g) g.Length = 3)) AndAlso Double.TryParse(t, System.Globalization.NumberStyles.Number, Be, D) Then Return D
        ' Example: "12.50" has no comma and its group after the dot is two digits long, so it is
        ' read here as 12.5. Text without any dot, such as "1250", already matched the Belgian
        ' branch because there is no group to check.
        If Double.TryParse(t, System.Globalization.NumberStyles.Number, System.Globalization.CultureInfo.InvariantCulture, D) Then Return D
        ' Empty or unreadable text returns 0, and the callers pass that 0 on without checking it.
        Return 0
    End Function

    ''' <summary>Een kasrij in de lijst: bedrag in, bedrag uit, overgebleven saldo, de betaalwijze, de
    ''' naam en de oorsprong (welk document, of een vrije rij).</summary>
    Private NotInheritable Class KasRegel
        ''' <summary>
        ''' Wraps one row read-only. The properties below are bound by name to the grid columns.
        ''' </summary>
        Private ReadOnly R As PrivoNix.Documenten.Kasboekrij
        Public Sub New(ByVal x As PrivoNix.Documenten.Kasboekrij)
            R = x
        End Sub

        Public ReadOnly Property DatumTekst As String
            Get
                Return R.Datum.ToString("dd/MM/yyyy HH:mm")
            End Get
        End Property

        Public ReadOnly Property DocumentTekst As String
            Get
                ' A row without a document is labelled "kassaldo" when both in and out are zero,
                ' and "vrij" otherwise.
                If Not R.Document.HasValue Then Return VertaalFuncties.Vt(If(R.In = 0 AndAlso R.Uit = 0, "kassaldo", "vrij"))
                Return $"{DocumentNaam(R.Document.Value)} {R.Nummer}".Trim()
            End Get
        End Property

        ''' <summary>
        ''' Only document codes 0, 1, 3, 5 and 28 get their own name. Any other code is shown as a
        ''' generic document.
        ''' </summary>
        Private Shared Function DocumentNaam(ByVal d As Integer) As String
            Select Case d
                Case 0
                    Return VertaalFuncties.Vt("Factuur", "kas")

                Case 1
                    Return VertaalFuncties.Vt("Leveringsbon", "kas")

                Case 3
                    Return VertaalFuncties.Vt("Orderbevestiging", "kas")

                Case 5
                    Return VertaalFuncties.Vt("Werkbon", "kas")

                Case 28
                    Return VertaalFuncties.Vt("Creditnota", "kas")

                Case Else
                    Return VertaalFuncties.Vt("Document")
            End Select
        End Function

        Public ReadOnly Property Naam As String
            Get
                Return R.Naam
            End Get
        End Property

        Public ReadOnly Property WijzeNaam As String
            Get
                Return R.WijzeNaam
            End Get
        End Property

        Public ReadOnly Property InTekst As String
            Get
                ' Zero amounts are shown as blank cells, so a row shows only its in side or its
                ' out side.
                Return If(R.In = 0, "", Fmt.Prijs(R.In))
            End Get
        End Property

        Public ReadOnly Property UitTekst As String
            Get
                Return If(R.Uit = 0, "", Fmt.Prijs(R.Uit))
            End Get
        End Property

        Public ReadOnly Property SaldoTekst As String
            Get
                Return Fmt.Prijs(R.Saldo)
            End Get
        End Property

        Public ReadOnly Property Opmerking As String
            Get
                Return R.Opmerking
            End Get
        End Property
    End Class

    ''' <summary>Het kasboek van de gekozen periode (standaard vandaag) in de lijst zetten, het saldo en de
    ''' totalen per betaalwijze vermelden; de keuzelijst met betaalwijzen wordt eenmalig geladen.</summary>
    Private Async Function LaadAsync() As Task
        Try
            ' Loaded before the rows so the entry dialog has its choices. The guard skips the call
            ' once the list holds any item.
            If _wijzen.Count = 0 Then _wijzen = Await _diensten.Kasboek.BetaalwijzenAsync()
            Dim Vandaag As Date = Date.Today
            Dim Begin As Date? = Nothing
            Select Case _periode.SelectedIndex
                Case 0
                    Begin = Vandaag

                Case 1
                    ' Moves back to Monday. DayOfWeek counts Sunday as 0, so (d + 6) Mod 7 gives
                    ' Monday 0 and Sunday 6. Example: Wednesday (3) gives 2, which is two days
                    ' back.
                    Begin = Vandaag.AddDays(-((CInt(Vandaag.DayOfWeek) + 6) Mod 7))

                Case 2
                    Begin = New Date(Vandaag.Year, Vandaag.Month, 1)

            End Select
            ' No end date is passed, and archived rows are included only when the box is ticked.
            _rijen = Await _diensten.Kasboek.LijstAsync(Begin, Nothing, _archief.IsChecked.GetValueOrDefault())
            _tabel.ItemsSource = _rijen.Select(Function(r) New KasRegel(r)).ToList()
            ' The balance comes from the service on its own and is not derived from the loaded
            ' rows, so it stays the full cash amount whatever period is chosen.
            Dim Saldo As Double = Await _diensten.Kasboek.SaldoAsync()
            _saldo.Text = VertaalFuncties.VtF($"In kas: {Fmt.Prijs(Saldo)}")
            ' Rows with an empty payment-method name are grouped under "?".
            Dim Per = _rijen.GroupBy(Function(r) If(r.WijzeNaam = "", "?", r.WijzeNaam))
            ' Each group lists its total in and adds the out part only when that total is not
            ' zero. Example: cash rows in 20 and 30, out 10 give "in 50, uit 10" in price format.
            Dim Stukken = Per.Select(Function(gr) VertaalFuncties.VtF($"{gr.Key}: in {Fmt.Prijs(gr.Sum(Function(x) x.In))}") &
                                   If(gr.Sum(Function(x) x.Uit) = 0, "", VertaalFuncties.VtF($", uit {Fmt.Prijs(gr.Sum(Function(x) x.Uit))}"))).ToList()
            _som.Text = If(_rijen.Count = 0, "Geen bewegingen in deze periode.",
                        VertaalFuncties.VtF($"{_rijen.Count} rijen · ") & String.Join(" · ", Stukken))
        Catch ex As Exception
            Melding(VertaalFuncties.Vt("Laden lukte niet: ") & ex.Message)
        End Try
    End Function

    ''' <summary>Een vrije ontvangst of uitgave boeken (bv. wisselgeld bijgelegd, storting naar de bank).</summary>
    Private Async Function IngaveAsync(ByVal ontvangst As Boolean) As Task
        Dim Bedrag As New TextBox With {.Width = 140, .Watermark = "Bedrag", .HorizontalContentAlignment = HorizontalAlignment.Right}
        Dim Wijze As New ComboBox With {.ItemsSource = _wijzen.Select(Function(w) w.Tekst).ToList(), .MinWidth = 180,
                                        .SelectedIndex = Math.Max(0, _wijzen.FindIndex(Function(w) w.Waarde = 1))}
        Dim Naam As New TextBox With {.Width = 320, .Watermark = If(ontvangst, "Van wie (optioneel)", "Aan wie (optioneel)"), .MaxLength = 100}
        Dim Opmerking As New TextBox With {.Width = 320, .Watermark = If(ontvangst, "Opmerking", "Opmerking, bv. storting bank"), .MaxLength = 50}
        Dim Inhoud As New StackPanel With {.Spacing = 8}
        For Each x In New Control() {Bedrag, Wijze, Naam, Opmerking}
            Inhoud.Children.Add(x)
        Next
        ' Anything other than result 1, the "Bewaren" button, returns without saving.
        If Await Dialoog.ToonAsync(
                Me, If(ontvangst, "Ontvangst in de kas", "Uitgave uit de kas"), Inhoud, 420, "Annuleren", "Bewaren") <> 1 Then Return
        ' An empty or unreadable amount becomes 0 and is still sent to the service.
        Dim Geldbedrag As Double = LeesBedrag(Bedrag.Text)
        ' The amount goes to In for a receipt and to Out for a payment. When nothing is selected,
        ' the payment method falls back to code 1, which is also the value the dialog preselects.
        Dim Rij As New Kasboekrij With {.Datum = Date.Now, .Wijze = If(Wijze.SelectedIndex >= 0, _wijzen(Wijze.SelectedIndex).Waarde, 1),
                                        .Naam = If(Naam.Text, ""), .Opmerking = If(Opmerking.Text, ""), .In = If(ontvangst, Geldbedrag, 0), .Uit = If(ontvangst, 0, Geldbedrag)}
        ' An empty string from the service means success. Any other text is shown as the error
        ' message.
        Dim Fout As String = Await _diensten.Kasboek.VrijeIngaveAsync(Rij)
        Me.Melding(If(Fout = "", VertaalFuncties.VtF($"{VertaalFuncties.Vt(If(ontvangst, "Ontvangst", "Uitgave"), "kas")} van {Fmt.Prijs(Geldbedrag)} bewaard."), Fout))
        Await LaadAsync()
    End Function

    ''' <summary>Het kassaldo rechtzetten na het tellen: de werkelijke inhoud van de kassa invullen.</summary>
    Private Async Function KassaldoAsync() As Task
        ' A second permission check made by the service, beyond the create right that enabled the
        ' button.
        Dim MagWijzigen As Boolean = Await _diensten.Kasboek.MagKassaldoAsync()
        If Not MagWijzigen Then
            Melding("Het kassaldo wijzigen mag enkel een administrator of wie in TALTENIX ""Kassaldo wijzigen"" mag.")
            Return
        End If
        Dim Nu As Double = Await _diensten.Kasboek.SaldoAsync()
        ' Prefilled with the current balance in Belgian notation. Example: 1250.5 becomes
        ' "1250,50", so confirming without edits keeps the amount.
        Dim Geteld As New TextBox With {.Width = 160, .Text = Nu.ToString("0.00", Be), .HorizontalContentAlignment = HorizontalAlignment.Right}
        Dim Opmerking As New TextBox With {.Width = 320, .Watermark = "Opmerking (bv. geteld door …)", .MaxLength = 50}
        Dim Inhoud As New StackPanel With {.Spacing = 8}
        Inhoud.Children.Add(Kaart.CreateTextBlock(VertaalFuncties.VtF($"Nu in het kasboek: {Fmt.Prijs(Nu)}. Vul in wat er echt in de kas zit."), "Muted"))
        Inhoud.Children.Add(Geteld)
        Inhoud.Children.Add(Opmerking)
        If Await Dialoog.ToonAsync(Me, "Kassaldo rechtzetten", Inhoud, 440, "Annuleren", "Bewaren") <> 1 Then Return
        Dim Tekst As String = (If(Geteld.Text, "")).Replace("€", "").Replace(" ", "").Trim()
        Dim Gelezen As Double
        ' This only decides whether the text is readable in either culture. The amount that is
        ' sent is read again through LeesBedrag.
        If Not Double.TryParse(Tekst, System.Globalization.NumberStyles.Number, Be, Gelezen) AndAlso
                Not Double.TryParse(Tekst, System.Globalization.NumberStyles.Number, System.Globalization.CultureInfo.InvariantCulture, Gelezen) Then
            Melding("Vul een geldig bedrag in.")
            Return
        End If
        ' Sends the counted total, not a difference. Computing the correction is left to the
        ' service.
        Dim Fout As String = Await _diensten.Kasboek.KassaldoAsync(LeesBedrag(Geteld.Text), If(Opmerking.Text, ""))
        Me.Melding(If(Fout = "", "Kassaldo rechtgezet.", Fout))
        Await LaadAsync()
    End Function

    ''' <summary>De laatste rij in de kas verwijderen, met vraag ter bevestiging.</summary>
    Private Async Function VerwijderAsync() As Task
        ' Enkel de laatste rij mag weg.
        Dim Laatste As PrivoNix.Documenten.Kasboekrij = _rijen.OrderByDescending(Function(r) r.Id).FirstOrDefault()
        ' Nothing is loaded for the current period and filter, so there is nothing to offer for
        ' removal.
        If Laatste Is Nothing Then Return
        ' The row with the highest Id among the loaded rows is the candidate. For a row linked to
        ' a document, the prompt warns that the payment on that document stays.
        If Await Dialoog.VraagAsync(Me, "Laatste rij verwijderen?", VertaalFuncties.VtF($"{Laatste.Datum:dd/MM/yyyy HH:mm} · {If(Laatste.Naam <> "", Laatste.Naam, Laatste.Opmerking)} · in {Fmt.Prijs(Laatste.In)} · uit {Fmt.Prijs(Laatste.Uit)}") &
                                     If(Laatste.Document.HasValue, vbCrLf & vbCrLf & VertaalFuncties.Vt("Let op: de betaling op het document blijft staan; verwijder die bij de factuur (dan komt er een tegenboeking)."), ""),
                                     "Annuleren", "Verwijderen") <> 1 Then Return
        ' The service receives the Id and reports through its returned text whether the removal
        ' succeeded.
        Dim Fout As String = Await _diensten.Kasboek.VerwijderLaatsteAsync(Laatste.Id)
        Melding(If(Fout = "", "Verwijderd.", Fout))
        Await LaadAsync()
    End Function

    ''' <summary>Oude rijen van het kasboek archiveren (ze blijven bewaard, maar verdwijnen uit de lijst tot je
    ''' "Ook gearchiveerd" aanvinkt).</summary>
    Private Async Function ArchiverenAsync() As Task
        ' Defaults to one year ago. Per the dialog text, rows up to and including this date are
        ' archived.
        Dim Tot As New CalendarDatePicker With {.SelectedDate = Date.Today.AddYears(-1), .SelectedDateFormat = CalendarDatePickerFormat.Short, .Width = 160}
        Dim Inhoud As New StackPanel With {.Spacing = 8}
        Inhoud.Children.Add(Kaart.CreateTextBlock("Alle rijen tot en met deze datum archiveren. Ze blijven bewaard (ook in TALTENIX), maar staan niet meer in de lijst, tenzij je ""Ook gearchiveerd"" aanvinkt.", "Muted"))
        Inhoud.Children.Add(Tot)
        ' Also stops when the picker was cleared, since there is no cutoff date to send.
        If Await Dialoog.ToonAsync(Me, "Archiveren", Inhoud, 460, "Annuleren", "Archiveren") <> 1 OrElse
                Not Tot.SelectedDate.HasValue Then Return
        ' The service returns how many rows it archived, and that count is shown unchecked in the
        ' status line.
        Dim Aantal As Integer = Await _diensten.Kasboek.ArchiverenAsync(Tot.SelectedDate.Value)
        Me.Melding(VertaalFuncties.VtF($"{Aantal} rijen gearchiveerd."))
        Await LaadAsync()
    End Function
End Class
