Imports Avalonia.Controls
Imports Avalonia.Threading
Imports PrivoNix.Chat

''' <summary>
''' Volgt na het aanmelden de chat: kijkt om de paar seconden naar nieuwe berichten, toont een
''' ChatPopup voor elk nieuw bericht van een ander (per gesprek één kaart met het aantal) en meldt het
''' aantal ongelezen berichten (Bijgewerkt). Er is hooguit één melder (Huidig).
''' </summary>
Public Class ChatMelder

    Public Shared ReadOnly Property Huidig As ChatMelder

    ''' <summary>Het aantal ongelezen berichten, na elke ronde.</summary>
    Public Event Bijgewerkt As Action(Of Integer)

    Private ReadOnly _d As Diensten
    Private ReadOnly _venster As MainWindow
    Private ReadOnly _popups As Panel
    Private ReadOnly _klok As New DispatcherTimer With {.Interval = TimeSpan.FromSeconds(5)}
    Private ReadOnly _kaarten As New Dictionary(Of Integer, ChatPopup)
    Private _laatsteId As Integer = -1
    Private _bezig As Boolean

    Private Sub New(d As Diensten, venster As MainWindow, popups As Panel)
        _d = d
        _venster = venster
        _popups = popups
        AddHandler _klok.Tick, Sub(s, e) Nu()
    End Sub

    ''' <summary>Start de melder voor de aangemelde gebruiker (een vorige stopt eerst).</summary>
    Public Shared Sub Start(d As Diensten, venster As MainWindow, popups As Panel)
        Stoppen()
        If d?.Chat Is Nothing OrElse d.Gebruiker Is Nothing Then Return
        _Huidig = New ChatMelder(d, venster, popups)
        _Huidig._klok.Start()
        _Huidig.Nu()
    End Sub

    ''' <summary>Stopt de melder en haalt zijn kaarten weg.</summary>
    Public Shared Sub Stoppen()
        If _Huidig Is Nothing Then Return
        _Huidig._klok.Stop()
        For Each p In _Huidig._kaarten.Values
            _Huidig._popups.Children.Remove(p)
        Next
        _Huidig = Nothing
    End Sub

    ''' <summary>Kijkt meteen naar nieuwe berichten en het aantal ongelezen.</summary>
    Public Async Sub Nu()
        If _bezig OrElse _Huidig IsNot Me Then Return
        _bezig = True
        Try
            Dim mijnId = _d.Gebruiker.Id
            If _laatsteId < 0 Then
                ' Messages from before the start are not shown as cards.
                _laatsteId = Await _d.Chat.LaatsteIdAsync()
            Else
                Dim nieuw = Await _d.Chat.NieuwAsync(mijnId, _laatsteId)
                If nieuw.Count > 0 Then _laatsteId = Math.Max(_laatsteId, nieuw.Max(Function(b) b.Id))
                For Each gesprek In nieuw.Where(Function(b) b.VanId <> mijnId).GroupBy(Function(b) b.GesprekId)
                    Toon(gesprek.Last(), gesprek.Count())
                Next
            End If
            Dim ongelezen = Await _d.Chat.HartslagAsync(mijnId)
            RaiseEvent Bijgewerkt(ongelezen)
        Catch
            ' A failed round is tried again at the next tick.
        Finally
            _bezig = False
        End Try
    End Sub

    ' Eén kaart per gesprek: een oudere kaart van hetzelfde gesprek maakt plaats en telt mee.
    Private Sub Toon(b As ChatBericht, aantal As Integer)
        If _Huidig IsNot Me Then Return
        Dim oud As ChatPopup = Nothing
        If _kaarten.TryGetValue(b.GesprekId, oud) Then
            aantal += oud.Aantal
            _popups.Children.Remove(oud)
        End If
        _kaarten(b.GesprekId) = New ChatPopup(Me, _d, b, aantal)
        _popups.Children.Add(_kaarten(b.GesprekId))
    End Sub

    ''' <summary>Opent het chatscherm op dit gesprek.</summary>
    Public Sub Open(gesprekId As Integer)
        _venster.Toon("Chat")
        TryCast(_venster.FindControl(Of ContentControl)("Inhoud").Content, ChatView)?.Open(gesprekId)
    End Sub

    ''' <summary>Haalt een kaart weg.</summary>
    Public Sub Weg(popup As ChatPopup)
        _popups.Children.Remove(popup)
        For Each k In _kaarten.Where(Function(x) x.Value Is popup).ToList()
            _kaarten.Remove(k.Key)
        Next
    End Sub

End Class
