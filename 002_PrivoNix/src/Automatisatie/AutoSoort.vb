' Plain data classes for automation, with no logic beyond the computed IsNieuw flag and a ToString
' override. Every string property starts as an empty string or a fixed default, and every list
' starts empty, so readers need no null checks unless Nothing is assigned.
Namespace Automatisatie
''' <summary>
''' Types of objects that can trigger automation.
''' </summary>
Public Class AutoSoort

    Public Property Sleutel As String = ""

    Public Property Naam As String = ""

    ''' <summary>
    ''' The tuple elements are unnamed, so callers read them as Item1 and Item2, unlike Datums,
    ''' whose elements are named Sleutel and Naam.
    ''' </summary>
    Public Property Statussen As List(Of (Integer, String)) = New List(Of (Integer, String))

    Public Property Toestanden As List(Of String) = New List(Of String)

    Public Property Verwant As List(Of String) = New List(Of String)

    ''' <summary>
    ''' A list created with unnamed (String, String) elements converts to the named tuple type,
    ''' because element names exist only at compile time.
    ''' </summary>
    Public Property Datums As List(Of (Sleutel As String, Naam As String)) = New List(Of (String, String))

    Public Property Acties As List(Of String) = New List(Of String)

    Public Overrides Function ToString() As String
        ' Returns Naam, so a list or combo box holding AutoSoort objects shows the name; an
        ' instance whose Naam was never set shows an empty string.
        Return Me.Naam
    End Function

End Class

''' <summary>
''' Action to be carried out on an object.
''' </summary>
Public Class AutoActie

    ''' <summary>
    ''' A new action defaults to Soort "status" and Doel "zelf", while Dagen and Status start at
    ''' zero.
    ''' </summary>
    Public Property Soort As String = "status"

    Public Property Dagen As Integer

    Public Property Doel As String = "zelf"

    Public Property Status As Integer

    Public Property Aan As String = ""

    Public Property Onderwerp As String = ""

    Public Property Tekst As String = ""

End Class

''' <summary>
''' Automation rule.
''' </summary>
Public Class AutoRegel

    Public Property Id As Integer

    Public Property Naam As String = ""

    Public Property Actief As Boolean = True

    Public Property Proef As Boolean = True

    Public Property Trigger As String = "wijziging"

    ''' <summary>
    ''' Object type that this rule applies to.
    ''' </summary>
    Public Property Soort As String = "werkbon"

    Public Property Veld As String = "status"

    Public Property Naar As String = ""

    Public Property Datum As String = ""

    Public Property Dagen As Integer

    Public Property OokVerleden As Boolean

    Public Property Sinds As Date?

    Public Property Van As String = ""

    Public Property OokNieuw As Boolean

    Public Property Acties As List(Of AutoActie) = New List(Of AutoActie)

    Public Property GewijzigdDoor As String = ""

    Public Property GewijzigdOp As Date?

End Class

''' <summary>
''' Event in object's history. Used to trigger automation rules.
''' </summary>
Public Class AutoGebeurtenis

    Public Property Soort As String = ""

    Public Property Id As String = ""

    ''' <summary>
    ''' IsNieuw tests for Nothing, not zero, so a VanStatus of 0 still counts as a previous status.
    ''' </summary>
    Public Property VanStatus As Integer?

    Public Property NaarStatus As Integer

    Public Property VanToestand As String = ""

    Public Property NaarToestand As String = ""

    Public ReadOnly Property IsNieuw As Boolean
        Get
            ' This is recomputed on each read: VanStatus Nothing with IsTijd False gives True,
            ' VanStatus 3 gives False, and IsTijd True gives False whatever VanStatus holds.
            Return Not Me.VanStatus.HasValue AndAlso Not Me.IsTijd
        End Get
    End Property

    Public Property IsTijd As Boolean

    Public Property RegelId As Integer

    Public Property Datum As Date?

End Class

''' <summary>
''' Snapshot of an object relevant for automation.
''' </summary>
Public Class AutoDocument

    Public Property Soort As String = ""

    Public Property Id As String = ""

    Public Property Klant As String = ""

    Public Property Omschrijving As String = ""

    Public Property Status As String = ""

    Public Property Toestand As String = ""

    Public Property Door As String = ""

    Public Property ProjectId As String = ""

    Public Property DossierId As String = ""

End Class

''' <summary>
''' A journal item noting something that happened in the automation service.
''' </summary>
Public Class AutoLogRegel

    ''' <summary>
    ''' Tijd is a non-nullable Date, so an unset Tijd is Date.MinValue rather than Nothing.
    ''' </summary>
    Public Property Tijd As Date

    Public Property RegelId As Integer

    Public Property Regel As String = ""

    Public Property Soort As String = ""

    Public Property Id As String = ""

    Public Property Wijziging As String = ""

    Public Property Actie As String = ""

    Public Property Uitkomst As String = ""

    Public Property Melding As String = ""

    Public Property Pc As String = ""

End Class

End Namespace
