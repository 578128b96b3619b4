' Loads a quotation into this view and adds items from the library to its row grid. LaadAsync
' fetches choices, edit rights, a lock and the quotation, turns each line into an OfferteRij wired
' to RijGewijzigd, builds the layout on first load and signals _klaar whatever happens. Library
' inserts go through the grid selection: ZetBibliotheekNeerAsync points the selection at an
' anchor, VoegUitBibliotheekToeAsync adds each item through VoegArtikelToeAsync and reads the new
' row back from the selection. OntgrendelAsync releases the lock taken during loading.
Imports Avalonia.Controls
Imports Avalonia.Threading
Imports PrivoNix.App.UI
Imports PrivoNix.Beheer
Imports PrivoNix.Offertes

Partial Public Class OfferteView
    Inherits UserControl
    Implements IHerkenbaar, ILaadbaar

    ''' <summary>
    ''' Expects VoegArtikelToeAsync to leave the new row selected; the quantity is only written when
    ''' that row's ArtId matches the candidate and the amount is positive and not 1.
    ''' </summary>
    Private Async Function VoegUitBibliotheekToeAsync(k As ElementKandidaat, aantal As Double) As Task
        If k Is Nothing OrElse Not _magToevoegen Then Return

        Await VoegArtikelToeAsync(k)

        ' Het daadwerkelijk toegevoegde rij ophalen
        Dim nieuweRij = TryCast(_grid.SelectedItem, OfferteRij)
        If nieuweRij IsNot Nothing AndAlso nieuweRij.Lijn.ArtId = k.Id AndAlso aantal > 0 AndAlso aantal <> 1 Then _
            nieuweRij.Aantal = aantal.ToString(Globalization.CultureInfo.CurrentCulture)
    End Function

    Private Async Function ZetBibliotheekNeerAsync(lijst As List(Of (Beheer.ElementKandidaat, Double)), doelRij As OfferteRij, onder As Boolean) As Task
        If lijst Is Nothing OrElse lijst.Count = 0 OrElse Not _magToevoegen Then Return

        ' Selectie op doelrij zetten, en één eerder bij "Boven"
        _grid.SelectedItems.Clear()
        If doelRij IsNot Nothing Then
            ' Example: target at index 3 and dropped "Boven" gives i = 2, so items follow row 2
            ' and land above the target; a target at index 0 gives -1 and leaves nothing selected.
            Dim i = _rijen.IndexOf(doelRij) - If(onder, 0, 1)
            If i >= 0 Then _grid.SelectedItem = _rijen(i)
        ElseIf _rijen.Count > 0 Then
            _grid.SelectedItem = _rijen(_rijen.Count - 1)
        End If

        '...waarna we de selektie gebruiken als ankerpunt om de invoer op te voeren.
        Dim bovenaanInvoegen = doelRij IsNot Nothing AndAlso Not onder AndAlso _rijen.IndexOf(doelRij) = 0
        Dim ankerRij As OfferteRij = Nothing
        For Each k In lijst
            Await VoegUitBibliotheekToeAsync(k.Item1, k.Item2)
            ' Only the first added row becomes the anchor, marking where the inserted block
            ' starts.
            If ankerRij Is Nothing Then ankerRij = TryCast(_grid.SelectedItem, OfferteRij)
        Next

        '... waarna deze items, indien ze boven de eerste rij horen, handmatig
        '   "omhoog geschoven" moeten worden...
        If bovenaanInvoegen AndAlso ankerRij IsNot Nothing Then

            ' Takes one row per list entry from the anchor on, then moves that block to indexes 0
            ' to n-1 in the same order.
            Dim items = _rijen.Skip(_rijen.IndexOf(ankerRij)).Take(lijst.Count).ToList()
            ' Numbering state is read before the move and handed to NaWijziging afterwards.
            Dim volgdeNummering = VolgtNummering()

            For Each r As OfferteRij In items : _rijen.Remove(r) : Next
            For n = 0 To items.Count - 1 : _rijen.Insert(n, items(n)) : Next

            NaWijziging(volgdeNummering)
            _grid.SelectedItem = items.Last
        End If

    End Function


    Private Async Function LaadAsync(overnemen As Boolean) As Task
        Try

            _keuzes = Await _diensten.Offertes.KeuzesAsync()

            ' Grouping by key and keeping the first name prevents ToDictionary from failing on
            ' duplicate measure types.
            OfferteRij.MeettypeNamen = (From m In _keuzes.Meettypes
                                        Group By m.Item1 Into g = Group
                                        Select Item1, Value = g.First().Item2).ToDictionary(Function(k) k.Item1, Function(v) v.Value)

            _mag = _diensten.Mag(32, Aanmelding.Toegang.Bewerken)

            Dim vergrendeling As Vergrendeling = Nothing
            If _mag Then
                ' A lock is only requested with edit rights; its result also goes to Bouw.
                vergrendeling = Await _diensten.Offertes.VergrendelAsync(_id, overnemen)
                _vergrendeld = vergrendeling.Gelukt
            End If

            Await LaadBedrijfsoptiesAsync()

            _offerte = Await _diensten.Offertes.HaalAsync(_id)

            If _offerte Is Nothing Then
                Content = Kaart.CreateTextBlock(VtF($"Offerte {_id} bestaat niet (meer)."), "Muted")
                Return

            Else

                Versiegeschiedenis.VastleggenAsync(_diensten, "offerte", _id, "TALTENIX")

                ' Rows are editable only with edit rights, our own lock and an unlocked quotation.
                Dim bewerkbaar = _mag AndAlso _vergrendeld AndAlso Not _offerte.Vergrendeld


                ' Middelen groeperen...
                _middelen = _offerte.Middelen.ToLookup(Function(m) m.CompositionId)

                _rijen.Clear()
                For Each lijn In _offerte.Lijnen
                    Dim rij = New OfferteRij(lijn) With {.MagBewerken = bewerkbaar}
                    AddHandler rij.Gewijzigd, AddressOf RijGewijzigd
                    _rijen.Add(rij)
                Next

                ' The layout is built once; later loads only refill _rijen.
                If Not _gebouwd Then Bouw(bewerkbaar, vergrendeling) : _gebouwd = True

                OnthoudStand()
                Herteken()

                _gewijzigd = False
                BeginStappen()

            End If
        Catch ex As Exception
            Content = Kaart.CreateTextBlock(Vt("Laden mislukt: ") & ex.Message, "Muted")

        Finally
            ' Completes _klaar on success, on a missing quotation and on errors alike.
            _klaar.TrySetResult(True)
        End Try

    End Function

    Private Async Function OntgrendelAsync() As Task

        If Not _vergrendeld Then Return

        ' The flag is cleared before the call, so a repeated call does not unlock again; any
        ' unlock failure is ignored.
        _vergrendeld = False
        Try
            Await _diensten.Offertes.OntgrendelAsync(_id)

        Catch

        End Try

    End Function

End Class
