' Holds the values of one UBL document. The date and the amounts are kept as unparsed strings, and
' Fout holds error text.
Namespace Aankoop
Public Class UblAankoop

    Public Property Pad As String = ""

    Public Property DocumentId As String = ""

    Public Property Leverancier As String = ""

    Public Property LeverancierBtw As String = ""

    Public Property KlantBtw As String = ""

    Public Property Factuurnummer As String = ""

    Public Property Datum As String = ""

    Public Property Excl As String = ""

    Public Property Btw As String = ""

    Public Property Incl As String = ""

    Public Property IsSelfBilling As Boolean

    Public Property IsCreditnota As Boolean

    Public Property Journaal As String = ""

    Public Property LeverancierId As Integer

    Public Property Fout As String = ""

    ReadOnly Property IsGeimporteerd As Boolean
        Get
            ' Becomes true as soon as Journaal is non-empty. LeverancierId and the other fields
            ' play no part in it.
            Return Journaal <> ""
        End Get
    End Property

End Class

End Namespace
