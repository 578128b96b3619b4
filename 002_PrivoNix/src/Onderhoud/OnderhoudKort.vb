' Flat contract row for a list view. KlantPlaats and Jaarbedrag format and derive display values
' from the stored fields, and Toestand picks one status label from the flags and dates.
Namespace Onderhoud
''' <summary>Een contract in de lijstweergave</summary>
Public Class OnderhoudKort
    Public Property Id As String = ""
    Public Property RelatieId As Integer
    Public Property Klant As String = ""
    Public Property Gemeente As String = ""
    Public Property Type As String = ""
    Public Property Omschrijving As String = ""
    Public Property Bedrag As Double
    Public Property FacturenPerJaar As Double
    Public Property Datum As Date?
    Public Property VolgendeFactuur As Date?
    Public Property VolgendeBeurt As Date?
    Public Property TeFactureren As Integer
    Public Property Actief As Boolean
    Public Property Geblokkeerd As Boolean
    Public Property Opgezegd As Date?
    Public Property Indexeren As Boolean
    Public Property ProjectId As String = ""

    Public ReadOnly Property KlantPlaats As String
        Get
            ' With an empty Gemeente only the customer name is shown, without empty brackets.
            Return Klant & If(Gemeente = "", "", $" ({Gemeente})")
        End Get
    End Property
    Public ReadOnly Property Jaarbedrag As Double
        Get
            ' Per-invoice amount times invoices per year, rounded to cents with the default
            ' to-even midpoint rule: 125.5 × 4 gives 502.
            Return Math.Round(Bedrag * FacturenPerJaar, 2)
        End Get
    End Property

    ''' <summary>De toestand van het contract in de lijst</summary>
    Public ReadOnly Property Toestand As String
        Get
            ' The checks run in priority order and the first match wins, so a passive contract
            ' that is also cancelled shows "Passief". "Geen planning" needs expected invoices
            ' (FacturenPerJaar > 0) with no next invoice date.
            If Not Actief Then Return "Passief"
            If Opgezegd IsNot Nothing Then Return "Opgezegd"
            If Geblokkeerd Then Return "Geblokkeerd"
            If TeFactureren > 0 Then Return "Te factureren"
            If VolgendeFactuur Is Nothing AndAlso FacturenPerJaar > 0 Then Return "Geen planning"
            Return "Lopend"
        End Get
    End Property
End Class
End Namespace
