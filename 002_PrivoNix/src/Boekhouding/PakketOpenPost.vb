Namespace Boekhouding
    ''' <summary>
    ''' Een open post uit het boekhoudpakket. "Saldo" is wat er nog
    ''' afgepunt moet worden.
    ''' </summary>
    Public Class PakketOpenPost
        Public Property Factuurnummer As String = ""
        ''' <summary>
        ''' Soort starts at 1, the same default as VergelijkRij, where only 2 reads as a creditnota.
        ''' </summary>
        Public Property Soort As Integer = 1
        Public Property Klant As String = ""
        Public Property Bedrag As Double
        Public Property Saldo As Double
        Public Property Vervaldatum As Date?
        Public Property BetaaldInTaltenix As Boolean
        Public Property GevondenInTaltenix As Boolean
    End Class
End Namespace
