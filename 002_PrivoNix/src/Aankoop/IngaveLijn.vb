' Holds one row of an entry, with flags that describe its state. The row counts as fixed once it
' is Doorgeboekt or Verdeeld, and as new while it has no old account and no sequence number.
Namespace Aankoop
Public Class IngaveLijn

    Public Property Rekening As String = ""

    Public Property OudeRekening As String = ""

    Public Property SeqNr As Integer

    Public Property Omschrijving As String = ""

    Public Property Bedrag As Double

    Public Property BtwCode As Integer

    Public Property Btw As Double

    Public Property ProjectId As String = ""

    Public Property Fase As Integer

    Public Property Kostsoort As Integer

    Public Property Btwvak As String = ""

    Public Property Ventilatiecode As Integer

    Public Property Opmerking As String = ""

    Public Property Doorgeboekt As Integer

    Public Property Verdeeld As Boolean

    ReadOnly Property Vast As Boolean
        Get
            ' True for any Doorgeboekt value other than 0, and also whenever Verdeeld is set.
            Return Doorgeboekt <> 0 OrElse Verdeeld
        End Get
    End Property

    ReadOnly Property IsNieuw As Boolean
        Get
            ' Both conditions must hold. A row with SeqNr 0 but a non-empty OudeRekening is not
            ' new.
            Return OudeRekening = "" AndAlso SeqNr = 0
        End Get
    End Property

    Public Function Kopie() As IngaveLijn

        ' MemberwiseClone gives a shallow copy. Every field here is a String, number or Boolean,
        ' so changing the copy leaves the original untouched.
        Return CType(MemberwiseClone(), IngaveLijn)

    End Function

End Class
End Namespace
