Imports Avalonia.Controls
Imports Avalonia.Layout
Imports PrivoNix.Wensen

''' <summary>
''' Teksten, kleuren en etiketten van de wensenlijst, op één plaats, zodat alle schermen
''' de wensenlijst op dezelfde manier tonen. Vertaalbare teksten gaan door Vt.
''' </summary>
Public NotInheritable Class WensenTeksten

    ''' <summary>De vaste onderdelen van ERP.</summary>
    Public Shared ReadOnly Onderdelen As String() = {
        "Algemeen", "Mijn werk", "Dashboards", "Relaties", "Verkoop", "Grote offertes",
        "Werkbonnen", "Projecten", "Aankoop", "Voorraad", "Onderhoud",
        "Planning en uren", "Personeel", "Beheer", "Boekhouding", "Andere"}

    ''' <summary>
    ''' The private constructor keeps this class from being instantiated, so it is used only
    ''' through its shared members.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' De gewone uitleg bij een fout uit de wensenlijst, in de taal van de sessie.
    ''' </summary>
    Public Shared Function Uitleg(ex As WensenFout) As String
        ' Probleem values not listed here fall through to the exception's own message, which
        ' is shown untranslated.
        Select Case ex.Probleem
            Case WensenProbleem.GeenSleutel
                Return VertaalFuncties.VtF(
                    $"Er is nog geen sleutel ingesteld. Vraag er een aan Taltenix ({"support@leverancier.example"}) en vul ze in bij Beheer › Bedrijfsinstellingen › Extensies.")
            Case WensenProbleem.SleutelNietGoed
                Return VertaalFuncties.VtF(
                    $"De sleutel werd geweigerd: ze is fout of ingetrokken. Vraag een nieuwe aan Taltenix ({"support@leverancier.example"}).")
            Case WensenProbleem.NietBereikbaar
                Return VertaalFuncties.Vt(
                    "De wensenlijst van Taltenix is nu niet bereikbaar. Probeer het later opnieuw.") & " (" & ex.Message & ")"
            Case Else
                Return ex.Message
        End Select
    End Function

    ''' <summary>De status, al dan niet met de versie waarin ze gepland of geleverd is.</summary>
    Public Shared Function StatusMetVersie(w As Wens) As String
        ' An empty version gives the bare translated status for every status. A version is
        ' shown after the status for Gepland and Geplaatst, replaces the status text for
        ' Geleverd, and is ignored for all other statuses.
        Dim tekst As String = VertaalFuncties.Vt(w.StatusTekst)
        If w.Versie = "" Then Return tekst
        Select Case w.Status
            Case WensStatus.Gepland, WensStatus.Geplaatst
                Return VertaalFuncties.VtF($"{tekst} · versie {w.Versie}")
            Case WensStatus.Geleverd
                Return VertaalFuncties.VtF($"Klaar in {w.Versie}")
            Case Else
                Return tekst
        End Select
    End Function

    ''' <summary>De kleuren (tekst, zacht vlak) van een status.</summary>
    Public Shared Function Kleuren(s As WensStatus) As (Sterk As String, Zacht As String)
        ' The first colour is for the text and the second for the background. Any status not
        ' listed gets the same grey pair.
        Select Case s
            Case WensStatus.InWacht : Return ("#3182CE", "#E4F0FB")
            Case WensStatus.Bekeken : Return ("#6B46C1", "#EEE8FA")
            Case WensStatus.Gepland : Return ("#0A72C2", "#E1EEF9")
            Case WensStatus.Geplaatst : Return ("#B7791F", "#FDF3DC")
            Case WensStatus.Geleverd : Return ("#4E7A0F", "#EAF5D7")
            Case WensStatus.Geweigerd : Return ("#C53030", "#FCE3E3")
            Case Else : Return ("#6B7280", "#EEF0F3")
        End Select
    End Function

    ''' <summary>Een gewone etiket; krijgt zijn stijl via de klasse Badge.</summary>
    Public Shared Function Badge(tekst As String, sterk As String, zacht As String) As Border
        ' Both colours are hex strings passed to Thema.Borstel. Padding, font and shape come
        ' from the "Badge" class added below, not from code.
        Dim etiket As New Border() With {
            .Background = Thema.Borstel(zacht)
        }
        etiket.Child = New TextBlock() With {
            .Text = tekst,
            .Foreground = Thema.Borstel(sterk)
        }
        etiket.VerticalAlignment = VerticalAlignment.Center
        etiket.Classes.Add("Badge")
        Return etiket
    End Function

    ''' <summary>De statusetiket van een wens, met de versie waarin ze gebeurt.</summary>
    Public Shared Function StatusBadge(w As Wens) As Border
        Dim kleuren = WensenTeksten.Kleuren(w.Status)
        Return Badge(StatusMetVersie(w), kleuren.Sterk, kleuren.Zacht)
    End Function

    ''' <summary>Een neutrale etiket (een onderdeel).</summary>
    Public Shared Function Label(tekst As String) As Border
        ' This uses the same background as the fallback status colour, so an onderdeel label
        ' looks like a neutral status.
        Return Badge(tekst, "#4A5568", "#EEF0F3")
    End Function

    ''' <summary>Wie een reactie schreef, in de taal van de sessie. Voor een beheerder staat er "Taltenix" of het bedrijf.</summary>
    Public Shared Function Van(r As WensReactie, beheerder As Boolean) As String
        ' Only an administrator sees another company's name. Other users see a generic
        ' customer text with Door left out. The comparisons with "taltenix" and "eigen" are
        ' case-sensitive.
        If beheerder Then
            Dim afz As String = If(r.Van = "taltenix", "Taltenix", r.Bedrijf)
            Return If(r.Door <> "", afz & " · " & r.Door, afz)
        Else
            Select Case r.Van
                Case "taltenix" : Return If(r.Door <> "", "Taltenix · " & r.Door, "Taltenix")
                Case "eigen" : Return If(r.Door <> "", VertaalFuncties.Vt("Jullie") & " · " & r.Door, VertaalFuncties.Vt("Jullie"))
                Case Else : Return VertaalFuncties.Vt("Een klant")
            End Select
        End If
    End Function

    ''' <summary>De geschiedenisregel van een reactie.</summary>
    Public Shared Function Geschiedenis(r As WensReactie) As String
        'Soort 2: de wens werd gepubliceerd
        If r.Soort = 2 Then _
            Return VertaalFuncties.Vt("Gepubliceerd: andere klanten zien deze wens nu, zonder naam van de aanvrager.")
        ' A missing status becomes the enum's default value rather than failing.
        Dim status As WensStatus = r.Status.GetValueOrDefault()
        Dim zin As String = VertaalFuncties.Vt(WensStatussen.Tekst(status))
        ' As in StatusMetVersie, the version is added only for Gepland, Geplaatst and
        ' Geleverd, here in parentheses.
        If r.Versie <> "" AndAlso (status = WensStatus.Gepland OrElse
                status = WensStatus.Geplaatst OrElse status = WensStatus.Geleverd) _
            Then zin = zin & " (" & r.Versie & ")"
        Return VertaalFuncties.VtF($"Status: {zin}")
    End Function

    ''' <summary>Een datum kort getoond: vandaag, gisteren, of de datum zelf.</summary>
    Public Shared Function Wanneer(d As Date) As String
        ' An unset Date is Date.MinValue and gives an empty string.
        If d = Nothing Then Return ""
        Dim uur = d.ToString("HH:mm", Globalization.CultureInfo.InvariantCulture)
        ' The date is compared with the local Date.Today as it is, without any time-zone
        ' conversion.
        If d.Date = Date.Today Then _
            Return VertaalFuncties.VtF($"vandaag {uur}")
        If d.Date = Date.Today.AddDays(-1) Then _
            Return VertaalFuncties.VtF($"gisteren {uur}")
        ' The invariant format puts the day without a leading zero and the month with two
        ' digits, so the result does not depend on the session culture.
        Return d.ToString("d/MM/yyyy", Globalization.CultureInfo.InvariantCulture)
    End Function

End Class
