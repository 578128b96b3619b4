Namespace Boekhouding
    ''' <summary>
    ''' De uitkomsten van de vergelijking. Een uitkomst is in orde als ze
    ''' gelijk is, of als het document nog niet doorgeboekt was.
    ''' </summary>
    Public NotInheritable Class Vergelijking
        Public Const Gelijk As String = "Gelijk"
        Public Const BedragVerschilt As String = "Bedrag verschilt"
        Public Const BtwVerschilt As String = "Btw verschilt"
        Public Const KlantVerschilt As String = "Klant verschilt"
        Public Const DatumVerschilt As String = "Datum verschilt"
        Public Const NietInPakket As String = "Niet in pakket"
        Public Const NietAangevinkt As String = "Niet aangevinkt"
        Public Const NietInTaltenix As String = "Niet in TALTENIX"
        Public Const Dubbel As String = "Dubbel in pakket"
        Public Const Concept As String = "Concept in pakket"
        Public Const NogNiet As String = "Nog niet doorgeboekt"

        ''' <summary>
        ''' The private constructor means the class is only a holder for constants and the shared
        ''' check.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Only these two outcomes count as in order. Every other string, including an empty one or
        ''' Nothing, gives False.
        ''' </summary>
        Public Shared Function IsInOrde(uitkomst As String) As Boolean
            Return uitkomst = Gelijk OrElse uitkomst = NogNiet
        End Function
    End Class
End Namespace
