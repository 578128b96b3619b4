' Holds one contact person of a relation, with every text field defaulting to empty and the
' language to 1.
Namespace Relaties
Public Class Contactpersoon

    Property RelatieId As Integer
    Property Volgnr As Integer
    Property Naam As String = ""
    Property Titel As String = ""
    Property Functie As String = ""
    Property Afdeling As String = ""
    Property TelefoonWerk As String = ""
    Property TelefoonPrive As String = ""
    Property Gsm As String = ""
    Property Email As String = ""
    Property EmailPrive As String = ""
    Property Taal As Integer = 1
    Property Opmerking As String = ""
    Property GewijzigdOp As Date?

    ReadOnly Property Telefoon As String
        Get
            ' Returns the first non-empty number in the order Gsm, TelefoonWerk, TelefoonPrive,
            ' and falls back to TelefoonPrive as it stands.
            If Gsm = "" Then
                If TelefoonWerk = "" Then
                    Return TelefoonPrive
                Else
                    Return TelefoonWerk
                End If
            Else
                Return Gsm
            End If
        End Get
    End Property

End Class
End Namespace
