Namespace Projecten
    ''' <summary>
    ''' Reeks and MaandVerschuiving have the same names and types as on TermDefinitie. Uitleg holds
    ''' the term as text.
    ''' </summary>
    Public Class FormuleVeld

#Region "Properties"

        Public Property Kolom As String = ""
        Public Property Label As String = ""
        Public Property Soort As FormuleVeldSoort
        Public Property Groep As String = ""
        Public Property Rij As Integer

        ''' <summary>
        ''' Term gebruiken om dit veld te berekenen
        ''' </summary>
        Public Property Uitleg As String = ""

        ''' <summary>
        ''' Reeks van termen
        ''' </summary>
        Public Property Reeks As String = ""

        ''' <summary>
        ''' Verschuiving in maanden: 0, 6, 12, ...
        ''' </summary>
        Public Property MaandVerschuiving As Integer

#End Region

    End Class
End Namespace
