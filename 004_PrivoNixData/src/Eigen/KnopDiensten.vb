' Collects the services a custom button may call into one settable container, and defines who is
' running the button and what a run produces. KnopDiensten holds only properties with no logic of
' its own, so each service is whatever the caller assigned. KnopUitkomst carries counters, log
' lines, file paths and a message. Voeg folds several partial results into one, and Samenvatting
' turns the totals into a single line for the user.
Imports System.Net.Http
Imports PrivoNix.Chat
Imports PrivoNix.Documenten
Imports PrivoNix.Eigen
Imports PrivoNix.Taken

Namespace Eigen

''' <summary>
''' Alles wat een klantknop wil vragen, in één dienstenverzameling.
''' </summary>
Public Class KnopDiensten

    Public Property Database As TaltenixDatabase
    Public Property Tabellen As IEigenTabellen
    Public Property Knoppen As IEigenKnoppen

    Public Property Taken As ITaken
    Public Property Werkbonnen As IWerkbonnen
    Public Property Verkoopoffertes As IVerkoopoffertes
    Public Property Projectkoppeling As IProjectkoppeling
    Public Property Chat As IChat

    Public Property Mail As Func(Of Global.PrivoNix.Afdrukken.MailBericht, IReadOnlyList(Of String), Boolean, String)
    Public Property Excel As Action(Of String, IList(Of String), IList(Of Object())) 'titel, kolommen en rijen
    Public Property Pdf As Func(Of EigenPdfVraag, String, Task(Of String))
    Public Property NieuweWerkbon As Action(Of Global.PrivoNix.Documenten.Werkbon)

    Public Property Http As HttpClient
    Public Property LokaalHttpToegestaan As Boolean

    Public Property Bedrijf As String = ""

End Class

''' <summary>Voor wie de klantknop bedient, zodat de uitkomst zonder die te raadplegen geschreven kan worden.</summary>
Public Class KnopWie
    Public Property Naam As String = ""
    Public Property Login As String = ""
    Public Property Id As Integer
End Class

''' <summary>De uitkomst van een knoppenopdracht: wat gedaan of in proef gedaan werd, met log, bijlagen en een samenvatting voor de gebruiker.</summary>
Public Class KnopUitkomst
    Public Property Gedaan As Integer
    Public Property Proef As Integer
    Public Property Fouten As Integer
    Public Property Overgeslagen As Integer
    Public Property Regels As New List(Of KnopLogRegel)
    Public Property Bestanden As New List(Of String)
    Public Property Melding As String = ""

    ''' <summary>
    ''' Adds the other result's counters to these and appends its log lines and files in order. The
    ''' messages are joined with one space only when both are non-empty, so "" plus "B" gives "B"
    ''' and "A" plus "B" gives "A B".
    ''' </summary>
    Public Sub Voeg(u As KnopUitkomst)
        Gedaan += u.Gedaan
        Proef += u.Proef
        Fouten += u.Fouten
        Overgeslagen += u.Overgeslagen
        Regels.AddRange(u.Regels)
        Bestanden.AddRange(u.Bestanden)
        If u.Melding <> "" Then Melding = If(Melding = "", u.Melding, Melding & " " & u.Melding)
    End Sub

    ''' <summary>
    ''' Zero counters are left out of the summary. For example, Gedaan=2, Fouten=1 and Melding "x"
    ''' give "2 gedaan, 1 fout(en) — x". When every counter is zero, the text "niets te doen"
    ''' replaces the counts, and any message is still appended after the dash.
    ''' </summary>
    Public ReadOnly Property Samenvatting As String
        Get
            Dim stukken As New List(Of String)
            If Gedaan > 0 Then stukken.Add($"{Gedaan} gedaan")
            If Proef > 0 Then stukken.Add($"{Proef} in proefmodus")
            If Overgeslagen > 0 Then stukken.Add($"{Overgeslagen} overgeslagen")
            If Fouten > 0 Then stukken.Add($"{Fouten} fout(en)")
            Return (If(stukken.Count = 0, "niets te doen", String.Join(", ", stukken))) & If(Melding <> "", " — " & Melding, "")
        End Get
    End Property
End Class

End Namespace
