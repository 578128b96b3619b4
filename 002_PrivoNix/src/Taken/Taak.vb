Namespace Taken

''' <summary>
''' Een taak in TaakBeheer. De taak is eigen aan taakbeheer en verwijst via
''' <see cref="OfferteId"/>, <see cref="OnderhoudId"/> en <see cref="Werkbon"/>
''' losjes naar Tips4Project wanneer ze uit een offerte, onderhoud of werkbon is
''' aangemaakt — maar is op zich een zelfstandige werkeenheid.
''' </summary>
Public Class Taak

    Public Property Id As String = ""
    ''' <summary>
    ''' Defaults to the current date when the object is created.
    ''' </summary>
    Public Property Datum As Date = Date.Today
    Public Property Einddatum As Date?
    Public Property Omschrijving As String = ""
    Public Property Memo As String = ""
    Public Property RelatieId As Integer
    Public Property Klant As String = ""
    Public Property ProjectId As String = ""
    Public Property ProjectNaam As String = ""
    Public Property DossierId As String = ""
    Public Property OfferteId As String = ""
    Public Property OnderhoudId As String = ""
    Public Property Werkbon As String = ""
    Public Property Medewerker1 As String = ""
    Public Property Medewerker2 As String = ""
    Public Property InternId As Integer
    Public Property InternNaam As String = ""
    Public Property Status As Integer
    Public Property StatusTekst As String = ""
    Public Property Prioriteit As Integer
    Public Property PrioriteitTekst As String = ""
    Public Property Categorie As Integer
    Public Property CategorieTekst As String = ""
    Public Property Opvolgen As Boolean
    Public Property Afgewerkt As Boolean
    ''' <summary>
    ''' Vlag-beheer: False betekent verwijderd, en dan verschijnt de taak alleen
    ''' nog in de prullenbak.
    ''' </summary>
    Public Property Actief As Boolean = True
    Public Property Intern As Boolean
    Public Property AangemaaktDoor As String = ""
    Public Property AangemaaktOp As Date?
    Public Property GewijzigdOp As Date?

    ''' <summary>
    ''' True wanneer de taak nog niet afgewerkt is én haar einddatum vóór vandaag
    ''' ligt. Afgewerkte taken worden niet als te laat beschouwd.
    ''' </summary>
    Public ReadOnly Property TeLaat As Boolean
        Get
            ' Only the date part counts: a task due today is not late until tomorrow, and a task
            ' without Einddatum is never late.
            Return Not Afgewerkt AndAlso Einddatum.HasValue AndAlso Einddatum.Value.Date < Date.Today
        End Get
    End Property

    ''' <summary>
    ''' Afgeleide, tekstuele weergave van de taak: de eerste niet-lege regel van de
    ''' omschrijving. De omschrijving hoeft niet ingevuld te zijn, want vaak zijn taken
    ''' niet volledig bekend: toch moet er steeds een taak kunnen aangemaakt worden,
    ''' ook al is de titel nog niet duidelijk.
    ''' </summary>
    Public ReadOnly Property Titel As String
        Get
            ' Carriage returns are removed first so CRLF and LF text split alike; empty lines are
            ' skipped, but a line of only spaces still counts as the first line.
            Dim regel = (If(Omschrijving, "")).Replace(vbCr, "").Split({vbLf}, StringSplitOptions.RemoveEmptyEntries).FirstOrDefault()
            regel = (If(regel, "")).Trim()
            If regel = "" Then Return "(zonder omschrijving)"
            If regel.Length <= 120 Then Return regel
            ' A 200-character line becomes its first 117 characters plus the ellipsis, 118 in
            ' total, so a title never exceeds 120.
            Return regel.Substring(0, 117) & "…"
        End Get
    End Property

End Class
End Namespace
