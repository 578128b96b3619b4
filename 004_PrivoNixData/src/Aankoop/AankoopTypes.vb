Namespace Aankoop

    ''' <summary>Soort van een aankoopdocument (purchase.type).</summary>
    Friend Enum Aankoopfactuursoort
        Aankoopfactuur = 1
        Crediteringsnota = 2
    End Enum

    ''' <summary>Btw-type van een relatie (relation.vat_type); 0 is niet ingevuld.</summary>
    Friend Enum BtwType
        Onbekend = 0
        Normaal = 1
    End Enum

    ''' <summary>Tabelnamen in het schema TALTENIX.</summary>
    Friend NotInheritable Class Tabel
        ''' <summary>De aankoopdocumenten, met hun lijnen en betalingen in aparte tabellen.</summary>
        Friend Const AankoopMetDetail As String = "purchase"
    End Class

    Friend Module Tekstvergelijking
        ''' <summary>StartsWith zonder onderscheid tussen hoofd- en kleine letters.</summary>
        <Runtime.CompilerServices.Extension>
        Friend Function StartsWithI(tekst As String, begin As String) As Boolean
            Return tekst.StartsWith(begin, StringComparison.OrdinalIgnoreCase)
        End Function
    End Module

End Namespace
