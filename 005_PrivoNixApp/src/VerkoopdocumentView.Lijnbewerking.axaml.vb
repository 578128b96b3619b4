Option Strict On
Option Explicit On
Imports Avalonia.Controls
Imports Avalonia.Input
Imports Avalonia.VisualTree
Imports PrivoNix.Aanmelding

Partial Public Class VerkoopdocumentView
    Inherits UserControl

#Region "Toestand"
#End Region

#Region "Ongedaan maken"
    Private Sub Herstel(van As List(Of String), naar As List(Of String), wat As String)
        ' Restoring needs a recorded current state to push onto the other stack, plus
        ' permission to change lines.
        If van.Count = 0 OrElse Me._huidigeStand Is Nothing OrElse Not MagLijn(Toegang.Wijzigen) Then Return
        Dim stand = van(van.Count - 1)
        van.RemoveAt(van.Count - 1)
        ' The state being left goes onto the opposite stack first, so undo and redo can move
        ' back and forth between the same two states.
        naar.Add(Me._huidigeStand)
        Dim grid = Me.FindControl(Of DataGrid)("GridLijnen")
        ' The selected index is read before the rows are cleared, so the same position can be
        ' selected again afterwards.
        Dim plaats = grid.SelectedIndex
        ' The flag is true only while the rows are rebuilt. The Finally block clears it even
        ' when deserialising throws.
        Me._herstellen = True
        Try
            ' The insertion point is cleared because every row object it could refer to is
            ' about to be replaced.
            Me.ZetInvoegpunt(Nothing)
            Me._lijnen.Clear()
            ' A stored state of JSON null deserialises to Nothing and is treated as an empty
            ' list of lines.
            For Each lijn In If(System.Text.Json.JsonSerializer.Deserialize(Of List(Of Documenten.DocumentLijn))(stand), New List(Of Documenten.DocumentLijn))
                Me.VoegRijToe(New LijnRij(lijn) With {
                    .Prijsbron = If(lijn.IsTekstlijn, "tekstlijn", "")
                })
            Next
            Me.Herbereken()
            Me.Gewijzigd()
        Finally
            Me._herstellen = False
        End Try
        ' The restored state becomes the current one only after the rows are rebuilt from it.
        Me._huidigeStand = stand
        If Me._lijnen.Count > 0 Then
            ' The old index is clamped to the new row count. For example, index 7 with 5 rows
            ' selects 4, and -1 (nothing selected) selects 0.
            grid.SelectedIndex = Math.Max(0, Math.Min(plaats, Me._lijnen.Count - 1))
            grid.ScrollIntoView(grid.SelectedItem, Nothing)
        End If
        Dim nietBewaard = Me.FindControl(Of TextBlock)("TxtNietBewaard")
        If nietBewaard IsNot Nothing Then
            ' The arrow is chosen by whether the label starts with "Ongedaan", so the undo
            ' handler's label must keep that prefix.
            nietBewaard.Text = VertaalFuncties.VtF($"niet bewaard · {If(wat.StartsWith("Ongedaan"), "↶", "↷")} {Me._ongedaan.Count} terug, {Me._opnieuw.Count} vooruit")
            nietBewaard.IsVisible = True
        End If
        Me.WerkStapknoppenBij()
    End Sub

    Private Sub ZetNietBewaardTekst()
        Dim nietBewaard = Me.FindControl(Of TextBlock)("TxtNietBewaard")
        If nietBewaard IsNot Nothing Then nietBewaard.Text = "niet bewaard"
    End Sub

    Private Sub WerkStapknoppenBij()
        Dim ongedaan = Me.FindControl(Of Button)("BtnOngedaan")
        Dim opnieuw = Me.FindControl(Of Button)("BtnOpnieuw")
        ' Both buttons stay disabled without a document or without permission to change lines,
        ' whatever the stacks hold.
        Dim heeftKnoppen = Me._bon IsNot Nothing AndAlso Me.MagLijn(Toegang.Wijzigen)
        If ongedaan IsNot Nothing Then
            ongedaan.IsEnabled = heeftKnoppen AndAlso Me._ongedaan.Count > 0
            ToolTip.SetTip(ongedaan, VertaalFuncties.VtF($"Ongedaan maken (Ctrl+Z){If(Me._ongedaan.Count > 0, VertaalFuncties.VtF($": nog {Me._ongedaan.Count} stap{VerkoopTaal.PluralSuffix(Me._ongedaan.Count, "pen")}"), "")}. Tot je bewaart."))
        End If
        If opnieuw IsNot Nothing Then opnieuw.IsEnabled = heeftKnoppen AndAlso Me._opnieuw.Count > 0
    End Sub

    Private Sub KoppelStapknoppen()
        Dim ongedaan = Me.FindControl(Of Button)("BtnOngedaan")
        Dim opnieuw = Me.FindControl(Of Button)("BtnOpnieuw")
        If ongedaan IsNot Nothing Then AddHandler ongedaan.Click, Sub() Me.Herstel(Me._ongedaan, Me._opnieuw, "Ongedaan gemaakt")
        If opnieuw IsNot Nothing Then AddHandler opnieuw.Click, Sub() Me.Herstel(Me._opnieuw, Me._ongedaan, "Opnieuw gedaan")
        Me.WerkStapknoppenBij()
    End Sub
#End Region

#Region "Rijen, plakken en dupliceren"
    ''' <summary>Of een toetsaanslag voor de lijntabel bedoeld is: niet in een tekstvak of een keuzelijst, en binnen het rooster
    ''' van de lijnen.</summary>
    Private Function InDeLijnen(e As KeyEventArgs) As Boolean
        ' Keys typed in a text box or combo box are left to that control and are not treated
        ' as table commands.
        If TypeOf e.Source Is TextBox OrElse TypeOf e.Source Is ComboBox Then Return False
        Dim rooster = Me.FindControl(Of DataGrid)("GridLijnen")
        Dim bron = TryCast(e.Source, Avalonia.Visual)
        Return rooster IsNot Nothing AndAlso bron IsNot Nothing AndAlso
            (bron Is rooster OrElse bron.GetVisualAncestors().Contains(rooster))
    End Function

    ''' <summary>De gekozen rijen die in het document staan, in de volgorde waarin ze in het document staan, of een lege lijst.</summary>
    Private Function GekozenRijen() As List(Of LijnRij)
        Dim rooster = Me.FindControl(Of DataGrid)("GridLijnen")
        ' Selected items no longer in the collection are dropped. Sorting by position gives
        ' document order, whatever order the rows were clicked in.
        Return rooster.SelectedItems.OfType(Of LijnRij)().Where(Function(r) Me._lijnen.Contains(r)).OrderBy(Function(r) Me._lijnen.IndexOf(r)).ToList
    End Function

    ''' <summary>Dupliceert de gekozen regel(s), met dezelfde prijsbron, vlak eronder, en kiest die.</summary>
    Private Sub DupliceerGekozen()
        If Me._bon Is Nothing OrElse Not Me.MagLijn(Toegang.Toevoegen) Then Return
        Dim geselecteerd = Me.GekozenRijen()
        If geselecteerd.Count = 0 Then Return
        ' A pending cell edit is committed first so the duplicated lines include it.
        Me.FindControl(Of DataGrid)("GridLijnen").CommitEdit()
        Me.ZetNieuweLijnen(geselecteerd.Select(Function(r) (r.Lijn, r.Prijsbron)).ToList, Me._lijnen.IndexOf(geselecteerd.Last) + 1)
    End Sub

    ''' <summary>Zet de doorgegeven lijnen als nieuwe rijen achter elkaar in op <paramref name="plaats"/>, begrensd tot de lengte
    ''' van de tabel, rekent het totaal opnieuw, markeert het document als gewijzigd, kiest de nieuwe rijen en scrolt naar de
    ''' laatste. Dupliceren en plakken delen deze routine.</summary>
    Private Sub ZetNieuweLijnen(lijnen As List(Of (Lijn As Documenten.DocumentLijn, Prijsbron As String)), plaats As Integer)
        If lijnen.Count = 0 Then Return
        Dim rooster = Me.FindControl(Of DataGrid)("GridLijnen")
        Dim naarWerkbon = TypeOf Me._bron Is WerkbonBron
        ' The position is clamped to 0..Count. For example, -1 from IndexOf on an insertion
        ' point that is no longer in the table inserts at the top.
        plaats = Math.Max(0, Math.Min(plaats, Me._lijnen.Count))
        Dim nieuwe As New List(Of LijnRij)
        For Each item As (Lijn As Documenten.DocumentLijn, Prijsbron As String) In lijnen
            Dim lijn = Lijnklembord.NieuweLijn(item.Lijn, naarWerkbon)
            Dim rij = New LijnRij(lijn) With {
                .Prijsbron = If(lijn.IsTekstlijn, "tekstlijn", item.Prijsbron)
            }
            ' Each new row recalculates the totals and marks the document changed whenever it
            ' changes.
            AddHandler rij.Gewijzigd, Sub()
                                          Me.Herbereken()
                                          Me.Gewijzigd()
                                      End Sub
            Me._lijnen.Insert(plaats, rij)
            ' Advancing the position keeps the inserted rows in the same order as the input
            ' list.
            plaats += 1
            nieuwe.Add(rij)
        Next
        If Me._invoegVoor IsNot Nothing Then Me.ZetInvoegpunt(Me._invoegVoor)
        Me.Herbereken()
        Me.Gewijzigd()
        rooster.SelectedItems.Clear()
        For Each rij In nieuwe
            rooster.SelectedItems.Add(rij)
        Next
        rooster.ScrollIntoView(nieuwe.Last, Nothing)
    End Sub

    ''' <summary>Plakt de lijnen van het klembord onder de laatst gekozen rij; is er geen rij gekozen, dan vóór het invoegpunt,
    ''' of anders achteraan. Buiten een werkbon meldt het hoeveel urenlijnen gewone lijnen werden.</summary>
    Private Sub PlakLijnen()
        If Me._bon Is Nothing OrElse Not Me.MagLijn(Toegang.Toevoegen) Then Return
        Dim lijnen = Lijnklembord.Lees
        If lijnen.Count = 0 Then
            Me.Melding("Er zijn nog geen lijnen gekopieerd. Kies lijnen in een document en druk op Ctrl+C.")
            Return
        End If
        Dim geselecteerd = Me.GekozenRijen()
        ' Priority order: below the last selected row, then before the insertion point, then
        ' at the end.
        Dim plaats = If(geselecteerd.Count > 0, Me._lijnen.IndexOf(geselecteerd.Last) + 1,
            If(Me._invoegVoor IsNot Nothing, Me._lijnen.IndexOf(Me._invoegVoor), Me._lijnen.Count))
        ' Hour lines are only counted for the message when the source is not a work order.
        Dim uren = If(TypeOf Me._bron IsNot WerkbonBron, lijnen.Where(Function(l) l.IsUren).Count, 0)
        ' Pasted lines start with an empty price source. Text lines get "tekstlijn" in
        ' ZetNieuweLijnen.
        Me.ZetNieuweLijnen(lijnen.Select(Function(l) (l, "")).ToList, plaats)
        Me.Melding(VertaalFuncties.VtF($"{lijnen.Count} lijn{VerkoopTaal.PluralSuffix(lijnen.Count, "en")} geplakt uit {Lijnklembord.Bron}, met de prijzen van daar.") &
            If(uren > 0,
            If(uren = 1,
                VertaalFuncties.VtF($" {uren} urenlijn werd een gewone lijn (werknemer, datum en km horen enkel op een werkbon)."),
                VertaalFuncties.VtF($" {uren} urenlijnen werden gewone lijnen (werknemer, datum en km horen enkel op een werkbon).")),
            ""))
    End Sub

    ''' <summary>Zet het invoegpunt op de gekozen rij en zet de focus in de artikelzoeker.</summary>
    Private Sub InvoegenBovenGekozen()
        If Me._bon Is Nothing OrElse Not Me.MagLijn(Toegang.Toevoegen) Then Return
        Dim rooster = Me.FindControl(Of DataGrid)("GridLijnen")
        Dim geselecteerd = TryCast(rooster.SelectedItem, LijnRij)
        If geselecteerd Is Nothing Then Return
        Me.ZetInvoegpunt(geselecteerd)
        Me.FindControl(Of ZoekVak)("ArtikelZoeker").Focus2()
    End Sub

    ''' <summary>De sleutel waaronder de weergavekeuze van de lijntabel bewaard wordt: per bronsoort en per gebruiker.</summary>
    Private Function WeergaveSleutel() As String
        ' With no services or no user, the login part is empty, giving a key ending in a
        ' backslash that all such sessions share.
        Return $"Lijnweergave\{Me.Bronsoort}\{Me._diensten?.Gebruiker?.Login}"
    End Function

    ''' <summary>De kolomsleutels die voor deze bron en deze gebruiker beschikbaar zijn: de standaardsleutels (<c>aanvulling</c>
    ''' enkel als de bron een aanvullingskolom heeft), gevolgd door de extra sleutels die zichtbaar zijn.</summary>
    Private Function BeschikbareSleutels() As List(Of String)
        ' Without services, cost prices count as hidden, so cost price and margin are left
        ' out.
        Dim kostVerborgen = If(Me._diensten?.KostprijzenVerborgen, True)
        ' Lot and serial number columns are only offered for invoices, credit notes and
        ' delivery notes.
        Dim metLotEnSerie = ((Me._bron?.Naam = "factuur") OrElse (Me._bron?.Naam = "creditnota") OrElse (Me._bron?.Naam = "leveringsbon"))
        ' Standard keys come first, in their own order, followed by the visible extra keys.
        Return StandaardSleutels.Where(Function(s) s <> "aanvulling" OrElse Me._bron?.AanvullingKolom <> "").Concat(
            ExtraSleutels.Where(Function(s) Not (kostVerborgen AndAlso (s = "kostprijs" OrElse s = "marge")) AndAlso
                                    (metLotEnSerie OrElse (s <> "lot" AndAlso s <> "serie")))).ToList
    End Function

    ''' <summary>De kolomtitel voor een sleutel; voor <c>aanvulling</c> geeft de bron de titel, een onbekende sleutel blijft
    ''' zichzelf.</summary>
    Private Function KolomTitel(sleutel As String) As String
        Select Case sleutel
            Case "code" : Return "Code"
            Case "omschrijving" : Return "Omschrijving"
            Case "aantal" : Return "Aantal"
            Case "eenheid" : Return "Eenheid"
            Case "aanvulling" : Return Me._bron.AanvullingKolom
            Case "prijs" : Return "Prijs"
            Case "korting" : Return "Korting %"
            Case "btw" : Return "Btw"
            Case "totaal" : Return "Totaal"
            Case "spoor" : Return "Van / naar"
            Case "btwtype" : Return "Btw-type (Medecontractant, …)"
            Case "kostprijs" : Return "Kostprijs"
            Case "marge" : Return "Marge %"
            Case "catalogusprijs" : Return "Catalogusprijs"
            Case "standaardprijs" : Return "Prijs vóór korting"
            Case "bijdragen" : Return "Bijdragen (Recupel, Bebat…)"
            Case "recupel" : Return "Recupel"
            Case "auvibel" : Return "Auvibel"
            Case "bebat" : Return "Bebat"
            Case "rekening" : Return "Verkooprekening"
            Case "fase" : Return "Projectfase"
            Case "lot" : Return "Lotnummer"
            Case "serie" : Return "Serienummer"
            Case "leverancier" : Return "Leverancier"
            Case "groep" : Return "Artikelgroep"
            Case Else : Return sleutel
        End Select
    End Function
#End Region

End Class
