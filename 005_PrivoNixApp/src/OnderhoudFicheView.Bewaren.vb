' Edits a single maintenance contract. The constructor checks permissions, sets up undo steps and
' a Ctrl+S shortcut, and defers loading to the UI dispatcher. Saving validates the fields, stores
' the contract, then fetches it again and rebuilds the view with a status message. A work order
' can only be made once the contract has saved successfully. Two search helpers share one element
' candidate lookup, and each keeps different types.
Imports Avalonia.Controls
Imports Avalonia.Input
Imports Avalonia.Interactivity
Imports Avalonia.Media
Imports Avalonia.Threading
Imports PrivoNix.Aanmelding
Imports PrivoNix.Documenten
Imports PrivoNix.Onderhoud

Partial Public Class OnderhoudFicheView
    Inherits UserControl

    Private ReadOnly _klaar As New TaskCompletionSource(Of Boolean)
    Private ReadOnly _melding As New TextBlock With {.TextWrapping = TextWrapping.Wrap, .FontWeight = FontWeight.SemiBold}
    Private ReadOnly _meldingKader As New Border With {.IsVisible = False}

    Private _afleveradressen As New List(Of Afleveradres)

    Public Sub New(diensten As Diensten, id As String, Optional relatieId As Integer = 0)
        _diensten = diensten
        _id = id
        _terugNaar = diensten.NeemTerug()
        ' Which right is checked depends on the id: adding when the id is empty, changing
        ' otherwise.
        _mag = diensten.Mag(74, If(id = "", Toegang.Toevoegen, Toegang.Wijzigen))
        ' The setter tolerates a missing project but still marks the view as changed. Steps apply
        ' only while editing is allowed and a contract is loaded.
        _stappen = New Stappen(Function() If(_project?.Tekst, ""),
                               Sub(t)
                                   If _project IsNot Nothing Then
                                       _project.Tekst = t
                                   End If
                                   Gewijzigd()
                               End Sub) With {
            .Mag = Function() _mag AndAlso _contract IsNot Nothing,
            .NaHerstel = AddressOf Me.Melding}
        _stappen.KoppelToetsen(Me)
        _meldingKader.Classes.Add("Uitleg")
        _meldingKader.Child = _melding
        Content = Kaart.Laden("Onderhoudscontract laden…")
        AddHandler KeyDown,
            Async Sub(s, e)
                If e.Key = Key.S AndAlso e.KeyModifiers.HasFlag(KeyModifiers.Control) Then
                    ' The save button is disabled while BewaarAsync runs, so repeated Ctrl+S
                    ' presses during a save are ignored.
                    If _bewaar IsNot Nothing AndAlso _bewaar.IsEnabled Then
                        e.Handled = True : Await BewaarAsync()
                    End If
                End If
            End Sub
        ' Posting defers loading until after construction. A null, empty or "0" id loads by
        ' relatieId instead, so id "0" with relatieId 12 calls LaadAsync(12).
        Dispatcher.UIThread.Post(
            Async Sub()
                If Not String.IsNullOrEmpty(_id) AndAlso Not _id = "0" Then
                    Await LaadAsync()
                Else
                    Await LaadAsync(relatieId)
                End If
            End Sub)
    End Sub

    Private Async Function WerkbonMakenAsync(beurt As Date) As Task
        ' No work order is made unless the save succeeds.
        If Not Await EerstBewarenAsync() Then Return
        Dim werkbonId = Await OnderhoudWerkbon.MaakAsync(Me, _diensten, _contract.Id, beurt, Me)
        ' An empty result means no work order was made, so no message is shown.
        If werkbonId <> "" Then Melding(werkbonId)
    End Function


    Private Async Function BewaarAsync() As Task(Of Boolean)
        Dim fout = LeesVelden()
        If fout <> "" Then Melding(fout) : Return False
        _bewaar.IsEnabled = False
        Try
            ' This flag is read before saving because the reload afterwards replaces _contract.
            Dim nieuw = _contract.Nieuw
            _id = Await _diensten.Onderhoud.BewaarAsync(_contract)
            _gewijzigd = False
            Dim tekst = If(nieuw, VtF($"Contract {_id} aangemaakt. Vul nu de kalenders aan (Geplande facturen en Onderhoudsbeurten onderaan)."), Vt("Bewaard."))
            ' The contract is reloaded so the view shows the stored version, including the id just
            ' assigned to a new contract.
            Await HerlaadAsync(tekst)
            Return True
        Catch ex As Exception
            Melding(Vt("Bewaren lukte niet: ") & Vt(ex.Message))
            Return False
        Finally
            _bewaar.IsEnabled = True
        End Try
    End Function


    Private Async Function HerlaadAsync(tekst As String) As Task
        _contract = Await _diensten.Onderhoud.HaalAsync(_id)
        Await BouwAsync()
        Melding(tekst)
    End Function

    Private Async Sub VoegMiddelToe(sender As Object, e As RoutedEventArgs)
        ' The new component takes the contract's VAT settings and uses today for its purchase and
        ' inspection dates.
        Await ComponentBewerkenAsync(New OnderhoudComponent With {
            .BtwCode = _contract.BtwCode, .BtwType = _contract.BtwType, .Aankoopdatum = Date.Today, .Nazicht = Date.Today})
    End Sub

    Private Async Function ZoekElementenAsync(t As String, annuleer As Threading.CancellationToken) As Task(Of IList)
        ' Only candidates of type 5 are kept.
        Return (Await _diensten.Beheer.ElementKandidatenAsync(t, annuleer)).Where(Function(k) k.Type = 5).ToList()
    End Function

    Private Async Function FilterKandidatenAsync(t As String, annuleer As Threading.CancellationToken) As Task(Of IList)
        ' Only candidates of type 1 or 3 are kept.
        Return (Await _diensten.Beheer.ElementKandidatenAsync(t, annuleer)).Where(Function(k) k.Type = 1 OrElse k.Type = 3).ToList()
    End Function
End Class
