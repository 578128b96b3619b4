' Models for building a payment file: payable items, a company bank account, file generation
' options, and the outgoing transfer itself. Amounts on payables are Double with a sign derived
' from Soort, while a transfer holds a Decimal amount and the list of ids it covers.
Namespace Aankoop
Public Class TeBetalen
    Public Property Id As Integer
    Public Property Soort As Integer = 1
    Public Property Journaal As String = ""
    Public Property Factuurnummer As String = ""
    Public Property Datum As Date
    Public Property Vervaldatum As Date?
    Public Property LeverancierId As Integer
    Public Property Leverancier As String = ""
    Public Property Iban As String = ""
    Public Property Bic As String = ""
    Public Property Bedrag As Double
    Public Property Ogm As String = ""
    Public Property InBestand As String = ""
    Public Property Probleem As String = ""

    Public Property Status As Integer

    ''' <summary>
    ''' Soort 2 is negated and every other value, including the default 1, keeps its sign. For
    ''' example, Bedrag 100 with Soort 2 gives -100.
    ''' </summary>
    Public ReadOnly Property Teken As Double
        Get
            Return If(Me.Soort = 2, Me.Bedrag * -1, Me.Bedrag)
        End Get
    End Property
End Class

Public Class Bankrekening
    Public Property Bedrijf As Integer
    Public Property BedrijfNaam As String = ""
    Public Property Iban As String = ""
    Public Property Bic As String = ""

    ''' <summary>
    ''' The IBAN is formatted through Betaalbestand.IbanOpmaak, and the BIC part is added only when
    ''' Bic is not empty.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return $"{Me.BedrijfNaam} · {Betaalbestand.IbanOpmaak(Me.Iban)}" &
               If(Me.Bic <> "", $" · BIC {Me.Bic}", "")
    End Function
End Class

Public Class BetaalbestandOpties
    Public Property Rekening As Bankrekening
    ''' <summary>
    ''' Date.Today is read when the options object is created, not when the file is written. Versie
    ''' names an ISO 20022 pain.001 credit transfer message version. Rekening has no default and
    ''' stays Nothing until set.
    ''' </summary>
    Public Property Uitvoeringsdatum As Date = Date.Today
    Public Property Versie As String = "pain.001.001.09"
    Public Property Verrekenen As Boolean = True
End Class

Public Class Overschrijving
    Public Property EindeTotEinde As String = ""
    Public Property Leverancier As String = ""
    Public Property Iban As String = ""
    Public Property Bic As String = ""
    Public Property Bedrag As Decimal
    Public Property Ogm As String = ""
    Public Property Mededeling As String = ""
    ''' <summary>
    ''' Starts as an empty list so that one transfer can collect several ids.
    ''' </summary>
    Public Property AankoopIds As New List(Of Integer)
End Class
End Namespace
