Imports System.Threading
Imports PrivoNix.Lijsten
Imports PrivoNix.Projecten
Imports Dapper
Imports Microsoft.Data.SqlClient

Namespace Projecten
Partial Public Class SqlProjecten : Implements IProjecten, IWeergavebron

    '   *** Gegevensklassen
    Private Class FicheKop
        Public Property KlantNummer As String = ""
        Public Property Adres As String = ""
        Public Property ReferentieKlant As String = ""
        Public Property OnzeReferentie As String = ""

        Public Property AangemaaktDoor As String = ""
        Public Property GewijzigdOp As DateTime?
        Public Property GewijzigdDoor As String = ""
        Public Property ProjectleiderId As Integer
        Public Property WerfleiderId As Integer
        Public Property Afstand As Double

        Public Property MetLeveringsadres As Boolean

        Public Property LevStraat As String = ""
        Public Property LevPostcode As String = ""
        Public Property LevGemeente As String = ""

        Public Property KlantStraat As String = ""
        Public Property KlantPostcode As String = ""
        Public Property KlantGemeente As String = ""
    End Class
    Private Class KostRij
        Public Property Id As Integer
        Public Property Handmatig As Boolean
        Public Property Datum As DateTime?
        Public Property Soort As Integer
        Public Property Bron As Integer
        Public Property Document As String = ""
        Public Property Omschrijving As String = ""
        Public Property Aantal As Double
        Public Property Eenheid As String = ""
        Public Property Kost As Double
        Public Property Verkoop As Double
        Public Property Doorrekenen As Boolean
        Public Property Validatie As Integer
    End Class
    Private Class UurRij
        Public Property Datum As DateTime?
        Public Property Medewerker As String = ""
        Public Property Arbeid As String = ""
        Public Property Uren As Double
        Public Property Kost As Double
        Public Property Verkoop As Double
        Public Property Doorrekenen As Boolean
        Public Property Document As String = ""
        Public Property Validatie As Integer
        Public Property Opmerking As String = ""
    End Class
    Private Class KlantVoorProject
        Public Property Naam As String = ""
        Public Property Tel As String = ""
        Public Property Fax As String = ""
        Public Property Email As String = ""
        Public Property BtwType As Integer
        Public Property BtwCode As Integer
        Public Property Munt As Integer
    End Class

    ''' <summary>
    ''' Loads projects with their figures per cost type: one project when id is given, otherwise all
    ''' projects, all in a single batch of queries.
    ''' </summary>
    Private Async Function LeesAsync(conn As SqlConnection, id As String, annuleer As CancellationToken) As Task(Of List(Of ProjectKort))

        '   Lees projecten en hun kostsoortcijfers
        Dim cmdnvs = Analyse(id IsNot Nothing)
        ' id Nothing selects the all-projects query. A missing own company is sent as an empty
        ' string rather than Nothing. The timeout is 180 seconds.
        Dim definitie As New CommandDefinition(cmdnvs, New With {.id = id, .eigenBedrijf = If(Me.Instellingen.EigenBedrijf, "")},
                commandTimeout:=180, flags:=CommandFlags.Buffered, cancellationToken:=annuleer)
        ' The grid reader is disposed at End Using, so both result sets must be read inside this
        ' block.
        Using resultatenGroep = Await conn.QueryMultipleAsync(definitie)
            ' Result sets are read in the order the batch returns them: projects first, then their
            ' figures.
            Dim lijst As List(Of ProjectKort) = (Await resultatenGroep.ReadAsync(Of ProjectKort)).ToList
            Dim l1 As List(Of Kostsoortcijfers) = (Await resultatenGroep.ReadAsync(Of Kostsoortcijfers)).ToList
            ' Project ids are matched ignoring case.
            Dim l2 As ILookup(Of String, Kostsoortcijfers) = l1.ToLookup(Function(s) s.ProjectId, StringComparer.OrdinalIgnoreCase)

            For Each p In lijst
                ' A project with no figures gets an empty list, never Nothing, because a lookup
                ' returns an empty sequence for a missing key.
                p.Kostsoorten = l2(p.Id).OrderBy(Function(s) s.KostsoortId).ToList
                For Each k In p.Kostsoorten
                    k.Kostsoort = Projectanalyse.KostsoortNaam(k.KostsoortId)
                Next k
            Next p

            Return lijst
        End Using


    End Function


End Class
End Namespace
