''' <summary>
''' Plain data carriers for a report job: CrystalOpdracht bundles its inputs (file paths, connection
''' settings, selection, sorting, formulas, per-subreport formula sets, parameters, QR data), and
''' CrystalResultaat holds its outcome with page count, error text and log lines. CrystalFormule
''' gives named access to one inner dictionary of Subformules.
''' </summary>
Public Class CrystalOpdracht
    Public Property Rpt As String = ""
    Public Property Pdf As String = ""
    Public Property Server As String = ""
    Public Property Database As String = ""
    Public Property SysteemDatabase As String = ""
    Public Property Gebruiker As String = ""
    Public Property Wachtwoord As String = ""
    Public Property Systeemtabellen As New List(Of String)
    Public Property Selectie As String = ""
    Public Property Sortering As String = ""
    Public Property Formules As New Dictionary(Of String, String)
    Public Property Subformules As New Dictionary(Of String, Dictionary(Of String, String))
    Public Property Parameters As New Dictionary(Of String, String)
    Public Property QrTekst As String = ""
    Public Property QrBestand As String = ""
    Public Property LogoRpt As String = ""
End Class

Public Class CrystalResultaat
    Public Property Pdf As String = ""
    Public Property Paginas As Integer
    Public Property Fout As String = ""
    Public Property Logboek As New List(Of String)
End Class

Partial Public Class CrystalOpdracht

    ''' <summary>
    ''' De formules van één subrapport (een waarde uit Subformules), bij naam te lezen en te zetten.
    ''' Schrijft rechtstreeks in de onderliggende lijst.
    ''' </summary>
    Public Class CrystalFormule
        ''' <summary>
        ''' This is the caller's dictionary itself, not a copy, so every change made through Item
        ''' shows up in the owning Subformules.
        ''' </summary>
        Private ReadOnly _formules As Dictionary(Of String, String)

        Public Sub New(formules As Dictionary(Of String, String))
            _formules = formules
        End Sub

        Default Public Property Item(naam As String) As String
            Get
                ' Reading a name that is absent throws KeyNotFoundException, so check HasField
                ' first.
                Return _formules(naam)
            End Get
            Set(value As String)
                ' Setting a name that is absent adds it rather than rejecting it.
                _formules(naam) = value
            End Set
        End Property

        Public Function HasField(naam As String) As Boolean
            Return _formules.ContainsKey(naam)
        End Function

        ''' <summary>
        ''' Lets a Subformules value be used directly where a CrystalFormule is expected, wrapped
        ''' without copying.
        ''' </summary>
        Public Shared Widening Operator CType(formules As Dictionary(Of String, String)) As CrystalFormule
            Return New CrystalFormule(formules)
        End Operator
    End Class

End Class
