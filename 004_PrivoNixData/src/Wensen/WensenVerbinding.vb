' Bundles a settable endpoint address and key, each with a default value.
Namespace Wensen
  Public Class WensenVerbinding
    Public Property Url As String = "https://www.service.example/Util/Wensen.ashx"
    Public Property Sleutel As String = ""
  End Class

End Namespace
