' Holds one code table value: a numeric Soort and Waarde pair with its text in four languages,
' each text defaulting to an empty string.
Namespace Beheer
''' <summary>
''' Representatie van een codetabel waarde.
''' </summary>
Public Class Codewaarde

    Public Property Soort As Integer

    Public Property Waarde As Integer

    Public Property Nederlands As String = ""

    Public Property Frans As String = ""

    Public Property Engels As String = ""

    Public Property Duits As String = ""

End Class

End Namespace
