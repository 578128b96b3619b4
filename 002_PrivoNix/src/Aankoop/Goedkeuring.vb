' Holds one approval step and derives its state; a step counts as rejected only when it is not
' approved and GoedkeurRegels.IsAfkeuring accepts its remark.
Namespace Aankoop
Public Class Goedkeuring
    Public Property Plaats As Integer
    Public Property Naam As String = ""
    Public Property Goed As Boolean
    Public Property Opmerking As String = ""
    Public ReadOnly Property Afgekeurd As Boolean
        Get
            Return Not Me.Goed AndAlso GoedkeurRegels.IsAfkeuring(Me.Opmerking)
        End Get
    End Property
    Public ReadOnly Property Toestand As String
        Get
            ' Without a name the state stays blank, even when Goed is set.
            If Naam = "" Then Return ""
            If Goed Then Return "Goedgekeurd"
            If Afgekeurd Then Return "Afgekeurd"
            Return "Te keuren"
        End Get
    End Property
End Class
End Namespace
