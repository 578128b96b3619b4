' Holds one sales document from the accounting package as a flat record with no logic; strings
' start empty, while amounts and date are nullable.
Namespace Boekhouding
    ''' <summary>
    ''' Een verkoopdocument uit het boekhoudpakket (factuur, creditnota).
    ''' </summary>
    Public Class PakketVerkoop
        Public Property Nummer As String = ""
        ''' <summary>
        ''' Defaults to 0, not 1 as in VergelijkRij.
        ''' </summary>
        Public Property Soort As Integer
        Public Property Datum As Date?
        Public Property KlantCode As String = ""
        Public Property Klant As String = ""
        Public Property Incl As Double?
        Public Property Btw As Double?
        Public Property Status As String = ""
        Public Property Dagboek As String = ""
        Public Property ExternId As String = ""
    End Class
End Namespace
