' Holds sales documents for posting to bookkeeping: a row with amounts, customer and the outcome
' of the last send, and a key that pairs a document number with its kind. Kind 2 means a credit
' note, and any other value means an invoice.
Namespace Boekhouding
Public Class VerkoopRij
    Public Property Id As String = ""
    Public Property Soort As Integer = 1
    Public Property Datum As Date?
    Public Property Vervaldatum As Date?
    Public Property RelatieId As Integer
    Public Property Klant As String = ""
    Public Property Klantnummer As String = ""
    Public Property Btw As String = ""
    Public Property Bedrag As Double
    Public Property Excl As Double
    Public Property Bedrijf As Integer
    Public Property Doorgeboekt As Boolean
    Public Property Probleem As String = ""
    Public Property LaatsteStatus As String = ""
    Public Property LaatsteMelding As String = ""
    Public Property LaatsteTijd As Date?

    Public ReadOnly Property SoortTekst As String
        Get
            Return If(Soort = 2, "Creditnota", "Factuur")
        End Get
    End Property

    ''' <summary>
    ''' Checks run in priority order: a posted row reads Doorgeboekt even with a Probleem text, and
    ''' Probleem outranks the last status. Only the exact statuses Fout and Proef are mapped;
    ''' anything else gives Nog niet.
    ''' </summary>
    Public ReadOnly Property Toestand As String
        Get
            If Doorgeboekt Then Return "Doorgeboekt"
            If Probleem <> "" Then Return "Probleem"
            If LaatsteStatus = "Fout" Then Return "Fout"
            If LaatsteStatus = "Proef" Then Return "Proef"
            Return "Nog niet"
        End Get
    End Property
End Class


Public Structure Documentsleutel
    ''' <summary>Factuurnummer.</summary>
    Public Id As String
    Public Soort As Integer

    Public Sub New(id As String, soort As Integer)
        Me.Id = id
        Me.Soort = soort
    End Sub
    Public Overrides Function ToString() As String
        ' Kind 2 gets the prefix CN, so Id 1001 with kind 2 prints CN 1001.
        Return If(Soort = 2, "CN ", "") & Id
    End Function
End Structure

End Namespace  ' PrivoNix.Boekhouding
