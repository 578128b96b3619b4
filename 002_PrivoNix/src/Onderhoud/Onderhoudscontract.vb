' Carries one maintenance contract's data: customer and address, planning, invoicing, cancellation
' and audit fields, plus child lists of invoices, visits and components. A contract counts as new
' while its Id is empty.
Imports System.Text.Json.Serialization
Imports PrivoNix.Relaties

Namespace Onderhoud

    Public Class Onderhoudscontract

        ''' <summary>
        ''' Nieuw reads this, so any non-empty value makes the contract count as existing.
        ''' </summary>
        Public Property Id As String = ""

        ' Cloud
        Public Property IdCloud As String = ""

        ' Contract
        Public Property Type As Integer
        Public Property Soort As Integer = 4
        Public Property Status As Integer
        Public Property ProjectId As String = ""
        Public Property DossierId As String = ""

        ' Relatie
        Public Property RelatieId As Integer
        Public Property Klantnummer As String = ""
        Public Property Naam As String = ""
        Public Property Straat As String = ""
        Public Property Postcode As String = ""
        Public Property Gemeente As String = ""
        Public Property Land As Integer
        Public Property Telefoon As String = ""
        Public Property Taal As Integer = 1
        Public Property Btw As String = ""

        ' Leveringsadres
        Public Property BtwCode As Integer = 5
        Public Property BtwType As Integer = 2
        Public Property LeveringsadresVolgnr As Integer
        Public Property Projectadres As String = ""
        Public Property ContactNaam As String = ""
        Public Property ContactEmail As String = ""
        Public Property ContactGsm As String = ""

        ' Planning
        Public Property Datum As Date = Date.Today
        Public Property StartUitvoering As Date = Date.Today
        Public Property Duurtijd As Integer = 1
        ''' <summary>
        ''' OnderhoudIndexatie.Datum turns 12 into monthly calendar steps, while 5 (2.4 months)
        ''' falls back to 73-day steps; zero or less gives a date 100 years on.
        ''' </summary>
        Public Property BeurtenPerJaar As Double = 1
        Public Property Route As Integer
        Public Property Afstand As Double

        ' Factuur
        Public Property StartFacturatie As Date = Date.Today
        Public Property FacturenPerJaar As Double = 1
        Public Property Bedrag As Double
        Public Property FactuurOmschrijving As String = ""
        Public Property Eenheid As String = ""
        Public Property Rekening As String = ""

        ' Opties
        Public Property MetContractnummer As Boolean
        Public Property MetDatum As Boolean
        Public Property MetPeriode As Boolean = True
        Public Property Indexeren As Boolean
        Public Property Actief As Boolean = True
        Public Property Geblokkeerd As Boolean
        Public Property Statistiek As Boolean = True

        ' Opzeggen
        Public Property Opgezegd As Date?
        Public Property RedenOpzegging As String = ""

        ' Uitvoering
        Public Property Medewerker1 As String = ""
        Public Property Medewerker2 As String = ""
        Public Property Omschrijving As String = ""
        Public Property Installatie As String = ""
        ''' <summary>
        ''' New String(9) {} makes ten slots, indices 0 to 9, each starting as Nothing rather than
        ''' an empty string.
        ''' </summary>
        Public Property ExtraVelden As String() = New String(9) {}

        ' Beheer
        Public Property AangemaaktDoor As String = ""
        Public Property GewijzigdOp As Date?

        ''' <summary>
        ''' VB string equality treats Nothing as equal to "", so an Id of Nothing also counts as
        ''' new.
        ''' </summary>
        Public ReadOnly Property Nieuw As Boolean
            Get
                Return Id = ""
            End Get
        End Property

        ' Children
        Public Property Facturen As New List(Of OnderhoudFactuur)
        Public Property Beurten As New List(Of OnderhoudBeurt)
        Public Property Componenten As New List(Of OnderhoudComponent)

    End Class


End Namespace
