' Holds Peppol service endpoints: a main URL, an error-parsing URL and an empty token URL.
Namespace Peppol
Public Class PeppolVerbinding

    Public Property Url As String = "https://api.example/api/ibanityflowin/"
    Public Property FoutUrl As String = "https://api.example/api/ibanityflowin/parsepeppolerror"
    Public Property TokenUrl As String = ""

End Class
End Namespace
