' Plain settings holder; every string starts empty and BestelbonKoppelen starts False.
Namespace Boekhouding

Public Class ExactAankoopOpties
    Public Property Prefix As String = ""
    Public Property HoofdDivisie As String = ""
    Public Property BestelbonKoppelen As Boolean
    Public Property Goedkeurder2 As String = ""
End Class
End Namespace
