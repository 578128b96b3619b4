Option Strict On

Namespace Aankoop
''' <summary>
''' Holds one received confirmation as a plain property bag; the string properties start as "" so
''' they are not Nothing unless a caller assigns Nothing.
''' </summary>
Public Class BevestigingHistoriek

    Public Property Id As Integer
    Public Property Bestelbon As String = ""
    Public Property Leverancier As String = ""
    Public Property Ontvangen As Date
    Public Property Soort As String = ""
    Public Property Bestandsnaam As String = ""
    Public Property NummerLeverancier As String = ""
    Public Property Antwoord As Bevestigingsantwoord
    ''' <summary>
    ''' Nullable, so a confirmation without a delivery date stays Nothing instead of taking Date's
    ''' default value.
    ''' </summary>
    Public Property Leverdatum As Date?
    Public Property Samenvatting As String = ""
    Public Property Door As String = ""
    Public Property MetBestand As Boolean

    ''' <summary>
    ''' The label is worked out from Antwoord on every read and is never stored, so it always
    ''' follows the current answer.
    ''' </summary>
    Public ReadOnly Property AntwoordTekst As String
        Get
            ' Any answer other than accepted, changed or refused shows as "Ontvangen", so unknown
            ' values still get a readable label.
            Return If(Me.Antwoord = Bevestigingsantwoord.Aanvaard, "Aanvaard",
                If(Me.Antwoord = Bevestigingsantwoord.Gewijzigd, "Met wijzigingen",
                If(Me.Antwoord = Bevestigingsantwoord.Geweigerd, "Geweigerd", "Ontvangen")))
        End Get
    End Property

End Class
End Namespace
