' Checks in the background whether the company has a running maintenance contract, and ends the
' process after a warning dialog when the result is NietGeldig. StartOpAchtergrond starts the
' check once per process on a pool thread. ControleerAsync reads the login data from an embedded
' resource through LeesAanmelding and Ontwar. It treats listed development servers and exception
' companies as valid, and otherwise defers to Onderhoudscontract.ControleerAsync. An Onbekend
' result with a reason, or an exception during the check, is only written to Foutvanger, and the
' application keeps running.
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Controls.ApplicationLifetimes
Imports Avalonia.Threading
Imports PrivoNix.Data.Beheer

' Controle dat voor dit bedrijf een lopend onderhoudscontract bestaat. Wordt geen
' geldig contract gevonden, dan wordt de gebruiker gewaarschuwd en sluit de
' toepassing zichzelf af.
'
' De aanmeldgegevens staan in een ingebed bestand, verhuld met een XOR op een vaste
' sleutel: dat is geen beveiliging tegen wie de code onderzoekt.
Public Module Licentiecontrole

    Private Const Sleutel As String = "<OBFUSCATION_KEY>"

    ' Op deze ontwikkelservers wordt het onderhoudscontract niet gecontroleerd.
    Private ReadOnly OntwikkelServers() As String = {"ontwikkelserver.example"}

    ''' <summary>
    ''' Set on the first call with a non-null Diensten, so the check never runs a second time in
    ''' this process, even after it failed.
    ''' </summary>
    Private _gedaan As Boolean

    Public Sub StartOpAchtergrond(d As Diensten)
        If _gedaan OrElse d Is Nothing Then Return
        _gedaan = True
        Task.Run(Async Function()
                     Try
                         Dim resultaat = Await ControleerAsync(d)
                         If resultaat.staat = Contractstaat.NietGeldig Then
                             ' StopAsync uses the main window, so it is posted to the Avalonia UI
                             ' thread instead of running on the pool thread.
                             Dispatcher.UIThread.Post(Async Sub() Await StopAsync(resultaat.reden))
                         ElseIf resultaat.staat = Contractstaat.Onbekend AndAlso resultaat.reden <> "" Then
                             Foutvanger.Schrijf(New Exception(resultaat.reden), "Controle onderhoudscontract (onbekend, verder gewerkt)")
                         End If
                     Catch ex As Exception
                         Foutvanger.Schrijf(ex, "Controle onderhoudscontract")
                     End Try
                 End Function)
    End Sub

    ' De aanmeldgegevens (aanmeldcode, btw) uit het ingebedde bestand, of ("", "") als dat ontbreekt of onleesbaar is.
    Private Function LeesAanmelding() As (aanmeldcode As String, btw As String)
        Try
            Using stroom = GetType(Licentiecontrole).Assembly.GetManifestResourceStream("boapi.bin")
                If stroom Is Nothing Then Return ("", "")
                Using mem As New IO.MemoryStream
                    stroom.CopyTo(mem)
                    Dim tekst = System.Text.Encoding.UTF8.GetString(Ontwar(mem.ToArray()))
                    Dim idx = tekst.IndexOf("|"c)
                    ' idx <= 0 rejects both a missing separator and an empty aanmeldcode in front
                    ' of it.
                    If idx <= 0 Then Return ("", "")
                    ' Everything after the first "|" becomes the btw, including any further "|"
                    ' characters, with trailing CR and LF removed.
                    Return (tekst.Substring(0, idx).Trim(), tekst.Substring(idx + 1).TrimEnd(vbCrLf.ToCharArray()))
                End Using
            End Using
        Catch
            Return ("", "")
        End Try
    End Function

    Private Function Ontwar(data() As Byte) As Byte()
        Dim sleutelBytes = System.Text.Encoding.UTF8.GetBytes(Sleutel)
        Dim uit(0 To data.Length - 1) As Byte
        For i = 0 To data.Length - 1
            ' The key repeats cyclically: byte i uses key byte i Mod key length, so with a 4-byte
            ' key, byte 5 uses key byte 1. Applying the same XOR twice restores the input.
            uit(i) = data(i) Xor sleutelBytes(i Mod sleutelBytes.Length)
        Next
        Return uit
    End Function

    ' Bepaalt de staat van het onderhoudscontract van het bedrijf.
    Private Async Function ControleerAsync(d As Diensten) As Task(Of (staat As Contractstaat, reden As String))
        Dim bedrijf = LeesAanmelding()
        ' Without login data the state is Onbekend with an empty reason, which StartOpAchtergrond
        ' neither logs nor acts on.
        If bedrijf.aanmeldcode = "" Then Return (Contractstaat.Onbekend, "")
        ' Keeps only the host, dropping everything from the first backslash or comma and any tcp:
        ' prefix. For example, "tcp:host\inst,1433" becomes "host".
        Dim hoofd = If(Instellingen.Huidig.Server, "").Split(New Char() {"\"c, ","c}, StringSplitOptions.None)(0).Replace("tcp:", "", StringComparison.OrdinalIgnoreCase).Trim()
        If OntwikkelServers.Contains(hoofd, StringComparer.OrdinalIgnoreCase) Then Return (Contractstaat.Geldig, "")
        Dim btw = Await Onderhoudscontract.BedrijfAsync(d.Database)
        If Onderhoudscontract.IsUitzondering(btw.Item1, btw.Item2) Then Return (Contractstaat.Geldig, "")
        ' A btw shorter than 4 characters after GewoonBtw counts as NietGeldig, so the application
        ' stops.
        If Onderhoudscontract.GewoonBtw(btw.Item2).Length < 4 Then Return (Contractstaat.NietGeldig, VertaalFuncties.Vt("Het btw-nummer van het bedrijf ontbreekt (TALTENIX › Instellingen › Bedrijfsgegevens): daarmee wordt het onderhoudscontract nagekeken."))
        Return Await Onderhoudscontract.ControleerAsync(bedrijf.aanmeldcode, bedrijf.btw, btw.Item2, Nothing)
    End Function

    Private Async Function StopAsync(reden As String) As Task
        Try
            Dim venster = TryCast(Application.Current?.ApplicationLifetime, IClassicDesktopStyleApplicationLifetime)?.MainWindow
            If venster IsNot Nothing Then Await Dialoog.VraagAsync(venster, VertaalFuncties.Vt("Geen geldig onderhoudscontract"), VertaalFuncties.Vt("Voor PRIVONIX is een lopend onderhoudscontract voor TALTENIX nodig. Dat werd voor dit bedrijf niet gevonden, dus de ERP stopt nu.") & If(reden <> "", $"{System.Environment.NewLine}{System.Environment.NewLine}{reden}", "") & $"{System.Environment.NewLine}{System.Environment.NewLine}{VertaalFuncties.Vt("Neem contact op met TALTENIX: 012 34 56 78 of support via leverancier.example.")}", New String() {"Sluiten"})
        Finally
            ' Finally makes the process exit with code 0 even when there is no main window or the
            ' dialog throws.
            Environment.Exit(0)
        End Try
    End Function

End Module
