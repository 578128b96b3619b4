Namespace Relaties
''' <summary>Een Slack-kanaal waarlangs meldingen verstuurd worden.</summary>
Public Class SlackKanaal

    ''' <summary>Code van het kanaal. Als leeg geeft, heeft het nog geen geldig kanaal.</summary>
    Public Property Id As String = ""

    ''' <summary>Naam van het kanaal (zonder voorafgaande #).</summary>
    Public Property Naam As String = ""

    ''' <summary>Kanaal is niet openbaar.</summary>
    Public Property IsPrive As Boolean

    ''' <summary>De app is uitgenodigd in dit kanaal. "Niet gelinkt" als die niet lid is.</summary>
    Public Property IsLid As Boolean

    ''' <summary> Naam van het kanaal. Een gesloten kanaal heeft een slotje vooraf.</summary>
    Public Overrides Function ToString() As String
        ' A private channel shows a lock and a space instead of #. Naam is shown as stored.
        Return If(IsPrive, "🔒 ", "#") & Naam
    End Function

End Class
End Namespace
