' Plain data record for one task, holding an integer id, a creation date and text fields that
' start empty rather than Nothing.
Namespace Automatisatie
    Public Class ErpTaak
        Public Property Id As Integer

        Public Property Voor As String = ""
        Public Property Tekst As String = ""

        Public Property Soort As String = ""

        Public Property DocumentId As String = ""

        Public Property Gemaakt As Date

        Public Property Regel As String = ""
    End Class
End Namespace
