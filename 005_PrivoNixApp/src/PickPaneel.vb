' Shows reserved material as an editable pick list and books the picked amounts off stock through
' the Voorraad service. LaadAsync fills the grid with one PickRij per PickLijn, and the
' constructor does not call it. BoekAsync reads the Pick column of those same rows, checks every
' row, asks for confirmation, sends the positive amounts to PickenAsync, and then reloads. The
' grid's ItemsSource, a List(Of PickRij), is the state that loading, "Alles op 0" and booking
' share. Every result is reported in _melding.
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Interactivity
Imports Avalonia.Layout
Imports Avalonia.Media
Imports PrivoNix.Documenten

''' <summary>
''' Picklijst: gereserveerd materiaal van alle werkbonnen, per locatie en positie. Hier pickt men
''' het en boekt men het van de voorraad af; de reservering wordt mee kleiner. Wat volledig gepickt
''' is, verdwijnt van de lijst.
''' </summary>
Public Class PickPaneel
    Inherits UserControl

    ''' <summary>
    ''' Used for loading and booking, for opening a werkbon and for the rights check on the book
    ''' button.
    ''' </summary>
    Private ReadOnly _diensten As Diensten
    ''' <summary>
    ''' Only the columns added in the constructor appear, and just one row can be selected.
    ''' </summary>
    Private ReadOnly _grid As New DataGrid With {.AutoGenerateColumns = False, .SelectionMode = DataGridSelectionMode.Single}
    ''' <summary>
    ''' The status line; each load or booking overwrites it.
    ''' </summary>
    Private ReadOnly _melding As TextBlock = Kaart.CreateTextBlock("", "Muted")
    ''' <summary>Een picklijn, met het te picken aantal dat bij het boeken wordt ingevuld.</summary>
    Public Class PickRij
        ''' <summary>
        ''' Pick starts at the full remaining amount in the current culture with at most two
        ''' decimals, so 2.5 becomes "2,5" under a Dutch culture and 3 becomes "3".
        ''' </summary>
        Public Sub New(l As PickLijn)
            Lijn = l
            Pick = l.TePicken.ToString("0.##", Globalization.CultureInfo.CurrentCulture)
        End Sub
        Public ReadOnly Property Lijn As PickLijn
        ''' <summary>
        ''' This stays the raw typed text and is only parsed when booking.
        ''' </summary>
        Public Property Pick As String
        Public ReadOnly Property Plaats As String
            Get
                ' Trim drops the separator when one part is empty, so "" and "B3" give "B3".
                Return (Lijn.Locatie & " " & Lijn.Positie).Trim()
            End Get
        End Property
        Public ReadOnly Property Werkbon As String
            Get
                Return Lijn.Werkbon
            End Get
        End Property
        Public ReadOnly Property Klant As String
            Get
                Return Lijn.Klant
            End Get
        End Property
        Public ReadOnly Property Artikel As String
            Get
                Return Lijn.Artikelcode & If(Lijn.Omschrijving <> "", "  ·  " & Lijn.Omschrijving, "")
            End Get
        End Property
        Public ReadOnly Property TePicken As String
            Get
                ' Only for display: 1.234 shows as "1,23", while BoekAsync checks against the
                ' unrounded Lijn.TePicken.
                Return Lijn.TePicken.ToString("0.##", Globalization.CultureInfo.CurrentCulture) & If(Lijn.Eenheid <> "", " " & Lijn.Eenheid, "")
            End Get
        End Property
    End Class
    Private ReadOnly _boek As New Button With {.Content = "Gepickt: van de voorraad afboeken"}

    Public Sub New(diensten As Diensten)
        _diensten = diensten

        _grid.Columns.Add(Kolom.Tekst("Plaats", NameOf(PickRij.Plaats), 150))
        _grid.Columns.Add(Kolom.Lang("Artikel", NameOf(PickRij.Artikel), 220, Nothing, 3))
        _grid.Columns.Add(Kolom.Tekst("Werkbon", NameOf(PickRij.Werkbon), 110))
        _grid.Columns.Add(Kolom.Lang("Klant", NameOf(PickRij.Klant), 140, Nothing, 2))
        _grid.Columns.Add(Kolom.Tekst("Nog te picken", NameOf(PickRij.TePicken), 120))
        ' Pick is the only editable column.
        _grid.Columns.Add(Kolom.Bewerkbaar("Pick", NameOf(PickRij.Pick), 90, True))
        EnterOpent.Aan(_grid)

        ' Dubbelklik: de werkbon openen.
        AddHandler _grid.DoubleTapped, Sub(s, e)
                           ' Taps that come from a TextBox, such as the Pick cell being edited, do
                           ' not open the werkbon.
                           If TypeOf _grid.SelectedItem Is PickRij AndAlso
                               Not (TypeOf e.Source Is TextBox) Then
                               _diensten.Ga(VerkoopdocumentView.Werkbon(_diensten, CType(_grid.SelectedItem, PickRij).Werkbon))
                           End If
                       End Sub

        ' Hier pickt en boekt men het van de voorraad af. De reservering dempt mee.
        _boek.Classes.Add("Primary")
        AddHandler _boek.Click, Async Sub(s, e) Await BoekAsync()

        Dim ververs As New Button With {.Content = "Vernieuwen", .Margin = New Thickness(0, 0, 8, 0)}
        ververs.Classes.Add("Secondary")
        AddHandler ververs.Click, Async Sub(s, e) Await LaadAsync()

        ' Maakt alles 0, zodat men enkel invult wat hij/zij effectief gepickt heeft.
        Dim leeg As New Button With {.Content = "Alles op 0", .Margin = New Thickness(0, 0, 8, 0)}
        leeg.Classes.Add("Secondary")
        ToolTip.SetTip(leeg, "Alle aantallen op 0, om enkel wat je gepickt hebt in te vullen.")
        AddHandler leeg.Click, Sub(s, e)
                           ' Before the first load ItemsSource is Nothing and the button does
                           ' nothing.
                           Dim l = TryCast(_grid.ItemsSource, List(Of PickRij))
                           If l IsNot Nothing Then
                               For Each r In l
                                   r.Pick = "0"
                               Next
                               ' PickRij raises no change notifications, so the grid is rebound to
                               ' show the zeros.
                               _grid.ItemsSource = Nothing
                               _grid.ItemsSource = l
                           End If
                       End Sub

        Dim uitleg As TextBlock = Kaart.CreateTextBlock("Gereserveerd materiaal van alle werkbonnen, per locatie en positie. Pas 'Pick' aan als er minder lag, en boek: dat gaat van de voorraad af en de reservatie wordt kleiner. Wat volledig gepickt is, verdwijnt van de lijst. Dubbelklik opent de werkbon.", "Muted")
        uitleg.TextWrapping = TextWrapping.Wrap
        Dim knoppen As New StackPanel With {.Orientation = Orientation.Horizontal, .HorizontalAlignment = HorizontalAlignment.Right}
        knoppen.Children.Add(ververs)
        knoppen.Children.Add(leeg)
        knoppen.Children.Add(_boek)
        Dim kop As New Grid With {.ColumnDefinitions = New ColumnDefinitions("*,Auto"), .Margin = New Thickness(0, 0, 0, 10)}
        kop.Children.Add(uitleg)
        Grid.SetColumn(knoppen, 1)
        kop.Children.Add(knoppen)
        Dim inhoud As New Grid With {.RowDefinitions = New RowDefinitions("Auto,Auto,*")}
        inhoud.Children.Add(kop)
        Grid.SetRow(_melding, 1)
        _melding.Margin = New Thickness(0, 0, 0, 6)
        inhoud.Children.Add(_melding)
        Grid.SetRow(_grid, 2)
        inhoud.Children.Add(_grid)
        Me.Content = inhoud

        ' Boeken enkel met wijzigrecht.
        _boek.IsVisible = diensten.Mag(71, Aanmelding.Toegang.Wijzigen)
    End Sub

    Public Async Function LaadAsync() As Global.System.Threading.Tasks.Task
        Try
            Dim lijnen = Await _diensten.Voorraad.PicklijstAsync()
            ' Rows are rebuilt, so any Pick values typed earlier are replaced by the full
            ' remaining amounts.
            _grid.ItemsSource = lijnen.Select(Function(l) New PickRij(l)).ToList()
            ' Counts distinct werkbonnen, so three lines from two bons give "3 lijn(en) van 2
            ' werkbon(nen)."
            _melding.Text = If(lijnen.Count <> 0,
                VertaalFuncties.VtF($"{lijnen.Count} lijn(en) van {lijnen.Select(Function(l) l.Werkbon).Distinct().Count()} werkbon(nen)."),
                "Er staat niets op de picklijst: geen gereserveerd materiaal dat nog moet.")
        Catch ex As Exception
            ' On failure the grid keeps the rows it showed before.
            _melding.Text = VertaalFuncties.Vt("Picklijst laden lukte niet: ") & ex.Message
        End Try
    End Function

    Private Async Function BoekAsync() As Global.System.Threading.Tasks.Task
        ' Pushes a cell that is still being edited into Pick before the rows are read.
        _grid.CommitEdit()
        Dim rijen = TryCast(_grid.ItemsSource, List(Of PickRij))
        If rijen Is Nothing Then Return
        Dim pick As New List(Of (Werkbon As String, Volgnr As Integer, Pick As Double))
        For Each r In rijen
            Dim getal As Double
            ' Checking is all-or-nothing: the first row that does not parse stops the booking, and
            ' nothing is sent.
            If Not LijnRij.LeesGetal(r.Pick, getal) Then
                _melding.Text = VertaalFuncties.VtF($"Het aantal bij {r.Artikel} ({r.Werkbon}) is geen getal.")
                Return
            End If
            ' The 0.0001 margin absorbs rounding: with 2.5 reserved, 2.50001 passes and 2.6 is
            ' refused.
            If getal > r.Lijn.TePicken + 0.0001 Then
                _melding.Text = VertaalFuncties.VtF($"Bij {r.Artikel} ({r.Werkbon}) is {r.Pick} meer dan er gereserveerd is ({r.TePicken}).")
                Return
            End If
            ' Zero and negative amounts are left out rather than rejected.
            If getal > 0 Then pick.Add((r.Lijn.Werkbon, r.Lijn.Volgnr, getal))
        Next
        If pick.Count = 0 Then
            _melding.Text = "Vul bij minstens één lijn een aantal in."
            Return
        End If
        ' Only an answer of 1 goes on; any other result returns without booking.
        If Await Dialoog.VraagAsync(Me, "Gepickt boeken?",
                VertaalFuncties.VtF($"{pick.Count} lijn(en) gaan van de voorraad af."), "Annuleren", "Boeken") <> 1 Then Return
        ' Blocks a second click while the booking runs; Finally turns the button back on even
        ' after an error.
        _boek.IsEnabled = False
        Try
            Dim uitkomst = Await _diensten.Voorraad.PickenAsync(pick)
            ' Reloading first lets the success text put the booking count in front of the new line
            ' summary that LaadAsync wrote.
            Await LaadAsync()
            ' A non-empty Item2 is reported as "Niet geboekt" text; otherwise Item1 gives the
            ' number of lines booked.
            _melding.Text = If(uitkomst.Item2 <> "",
                VertaalFuncties.Vt("Niet geboekt: ") & uitkomst.Item2 & ".",
                VertaalFuncties.VtF($"{uitkomst.Item1} lijn(en) gepickt en van de voorraad afgeboekt. ") & _melding.Text)
        Catch ex As Exception
            _melding.Text = VertaalFuncties.Vt("Boeken lukte niet: ") & ex.Message
        Finally
            _boek.IsEnabled = True
        End Try
    End Function
End Class
